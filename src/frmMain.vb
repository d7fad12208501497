Imports System.IO
Imports System.Xml

Public Class frmMain
  ' ==========================================================================================
  ' Name:     frmMain
  ' Goal:     The main window: the menus for each job, the text editor, the tree, the report
  '             and error pages, the log boxes and the status bar
  ' ==========================================================================================

  Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    modUtil.InitSettings()
  End Sub

  Private Sub mnuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileExit.Click
    Me.Close()
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuDict*_Click
  ' Goal:   The dictionary conversions; each reads and writes the fixed files its code names
  ' ------------------------------------------------------------------------------------
  Private Sub mnuDictSfmToXml_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDictSfmToXml.Click
    DictJobDone("OE dictionary from SFM to XML", modMorph.MorphDictSfmToXml(),
                "d:\data files\corpora\dictionaries\OEdict_input.sfm")
  End Sub

  Private Sub mnuDictMakeSfm_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDictMakeSfm.Click
    DictJobDone("OE dictionary text to SFM", modMorph.MorphMakeDict(),
                "d:\data files\corpora\dictionaries\2013_OEdict_db.txt")
  End Sub

  Private Sub mnuDictAnalyzer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDictAnalyzer.Click
    DictJobDone("OE analyzer SQL dump", modMorph.ReadMorphOEanalyzer(), "d:\xampp\htdocs\analyzer.sql")
  End Sub

  Private Sub mnuDictWebster_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDictWebster.Click
    DictJobDone("Webster to modern English dictionary", modLemmatize.MorphDictWebsterToTdl(),
                "D:\Data files\Corpora\Dictionaries\GCIDE\CIDE.?.txt")
  End Sub

  Private Sub mnuDictMedExtend_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDictMedExtend.Click
    ' On success the job shows its report of what it could not place
    If Not modLemmatize.MEDextend(Me.wbReport) Then
      DictJobDone("Extend the MED lexicon", False, "d:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml")
    End If
  End Sub

  Private Sub mnuDictMedVerbs_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDictMedVerbs.Click
    Dim strPeriod As String = Trim(InputBox("Period (e.g. ME):", "MED verbs into MorphDict<period>.xml", "ME"))

    If (strPeriod = "") Then Exit Sub
    DictJobDone("MED verbs into MorphDict" & strPeriod, modLemmatize.MorphDictXmlToTdlMED(strPeriod),
                "U:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml")
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   DictJobDone
  ' Goal:   Tell in the log how a dictionary job ended, and name its input when it failed
  ' ------------------------------------------------------------------------------------
  Private Sub DictJobDone(ByVal strJob As String, ByVal bDone As Boolean, ByVal strInput As String)
    If (bDone) Then
      Logging(strJob & ": done", True)
    Else
      Logging(strJob & ": stopped (input " & strInput & "; see the log)", True)
    End If
    TabControl1.SelectedTab = tpLog
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   SetDirty
  ' Goal:   Mark the open text as changed (or saved): the title shows a "*" while it is
  ' ------------------------------------------------------------------------------------
  Public Sub SetDirty(ByVal bDirty As Boolean)
    bEdtDirty = bDirty
    Me.Text = "Cesax" & If(strCurrentFile = "", "", " - " & Path.GetFileName(strCurrentFile)) & If(bDirty, " *", "")
  End Sub

  Public Function LoadPsdx(ByVal strFile As String, ByVal bShow As Boolean, ByVal intSection As Integer) As Boolean
    Throw New NotImplementedException()
  End Function

  Public Sub CheckRecent()
    Throw New NotImplementedException()
  End Sub

  Public Sub GotoTransLine(ByVal intLine As Integer)
    Throw New NotImplementedException()
  End Sub

  Public Sub SectionText(ByVal strText As String)
    Throw New NotImplementedException()
  End Sub

  Public Sub litTreeKey(ByVal e As KeyEventArgs)
    Throw New NotImplementedException()
  End Sub
End Class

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
  ' Name:   SetDirty
  ' Goal:   Mark the open text as changed (or saved): the title shows a "*" while it is
  ' ------------------------------------------------------------------------------------
  Public Sub SetDirty(ByVal bDirty As Boolean)
    bEdtDirty = bDirty
    Me.Text = "Cesax" & If(strCurrentFile = "", "", " - " & Path.GetFileName(strCurrentFile)) & If(bDirty, " *", "")
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphDictOpen
  ' Goal:   Make sure a MorphDict is open: when none is, let the user choose one in the
  '           documents folder (where MorphDictIni looks for it)
  ' ------------------------------------------------------------------------------------
  Private Function MorphDictOpen() As Boolean
    Dim strFile As String = ""

    If (tdlMorphDict IsNot Nothing) Then Return True
    If (Not GetFileName(Me.OpenFileDialog1, GetDocDir(), strFile, "MorphDict (MorphDict*.xml)|MorphDict*.xml")) Then Return False
    If (Not String.Equals(Path.GetDirectoryName(strFile), GetDocDir(), StringComparison.OrdinalIgnoreCase)) Then
      MsgBox("The MorphDict must lie in " & GetDocDir())
      Return False
    End If
    MorphDictIni(False, Path.GetFileName(strFile))
    Return (tdlMorphDict IsNot Nothing)
  End Function

  ' Lemma menu: reconcile the open MorphDict with MED, step by step (verbs only or all)
  Private Sub mnuLemmaMedAdapt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaMedAdapt.Click
    Dim strType As String

    If (Not MorphDictOpen()) Then Exit Sub
    Select Case MsgBox("Adapt the MorphDict to MED for the verbs only (Yes) or for all entries (No)?", MsgBoxStyle.YesNoCancel)
      Case MsgBoxResult.Yes : strType = "verbs"
      Case MsgBoxResult.No : strType = "all"
      Case Else : Exit Sub
    End Select
    Me.TabControl1.SelectedTab = Me.tpLog
    If (Not MorphDictAdaptMed(strType)) Then Status("The MorphDict was not fully adapted to MED")
  End Sub

  ' Lemma menu: build the [VernPos] table of the open MorphDict from its [Morph] table
  Private Sub mnuLemmaVernPosCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaVernPosCreate.Click
    If (Not MorphDictOpen()) Then Exit Sub
    Me.TabControl1.SelectedTab = Me.tpLog
    If (MorphDictCreateVernPos()) Then
      Logging("[VernPos] has " & tdlMorphDict.Tables("VernPos").Rows.Count & " rows, saved in " & strMorphDictFile, True)
    Else
      Status("Could not create [VernPos]")
    End If
  End Sub

  ' Lemma menu: give the texts of a folder the lemmas and features of [VernPos]
  Private Sub mnuLemmaVernPosSpread_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaVernPosSpread.Click
    Dim strDirIn As String
    Dim strDirOut As String
    Dim strLng As String
    Dim strTags As String

    If (Not MorphDictOpen()) Then Exit Sub
    Using dlgDir As New FolderBrowserDialog
      dlgDir.Description = "Folder with the .psdx texts"
      dlgDir.SelectedPath = GetDocDir()
      If (dlgDir.ShowDialog() <> DialogResult.OK) Then Exit Sub
      strDirIn = dlgDir.SelectedPath
      dlgDir.Description = "Folder for the texts with lemmas"
      If (dlgDir.ShowDialog() <> DialogResult.OK) Then Exit Sub
      strDirOut = dlgDir.SelectedPath
    End Using
    strLng = InputBox("Language of the texts (OE, ME, eModE)", "Spread VernPos", "ME")
    If (strLng = "") Then Exit Sub
    strTags = InputBox("Tags to do (e.g. VB*|N*; * for all)", "Spread VernPos", "*")
    If (strTags = "") Then Exit Sub
    Me.TabControl1.SelectedTab = Me.tpLog
    If (MorphSpreadVernPos(strDirIn, strDirOut, strLng, strTags)) Then
      Status("Texts with lemmas written to " & strDirOut)
    End If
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

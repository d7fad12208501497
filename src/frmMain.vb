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
  ' Name:   mnuLemma..._Click
  ' Goal:   The lemmatizing jobs of the Lemma menu. They work on the morphology dictionary
  '           (MorphDictOE.xml in the documents folder) and its remaining words (the
  '           remains file MorphDictOE_Remain.xml beside it); a job that changed the
  '           dictionary saves it.
  ' ------------------------------------------------------------------------------------
  Private Sub mnuLemmaByDict_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaByDict.Click
    If LemmaJobStart() AndAlso modMorph.MorphLemmatizeByDict() Then LemmaDictSave()
    TabControl1.SelectedTab = tpSource
  End Sub

  Private Sub mnuLemmaBestMatch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaBestMatch.Click
    Dim intNum As Integer = 0

    If LemmaJobStart() Then modMorph.MorphLemmatizeBestMatch(intNum)
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuLemmaRewrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaRewrite.Click
    If LemmaJobStart() AndAlso modMorph.MorphLemmatizeRewrite() Then LemmaDictSave()
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuLemmaSweep_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaSweep.Click
    If LemmaJobStart() AndAlso modMorph.MorphSweep() Then LemmaDictSave()
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuLemmaResolveBT_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaResolveBT.Click
    Dim bChanged As Boolean = False

    If LemmaJobStart() Then
      If Not modMorph.MorphResolveVernPosBT("OE", bChanged) Then Logging("Could not resolve the [VernPos] lemmas from Bosworth-Toller", True)
      If Not modMorph.MorphResolveBT("OE", bChanged) Then Logging("Could not resolve the remaining words from Bosworth-Toller", True)
      If bChanged Then LemmaDictSave()
    End If
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuLemmaVernposReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaVernposReport.Click
    Dim strLang As String = LemmaAskLanguage("VernPos report")
    Dim strFile As String = ""

    If (strLang <> "") AndAlso modMorph.MakeVernposReport(strLang, strFile) Then Logging("VernPos report: " & strFile, True)
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuLemmaDictReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaDictReport.Click
    Dim strLang As String = LemmaAskLanguage("Dictionary report")
    Dim strFile As String = ""

    If (strLang <> "") AndAlso modMorph.MakeDictReport(strLang, strFile) Then
      Logging("Dictionary report: " & strFile, True)
      wbReport.DocumentText = File.ReadAllText(strFile)
      TabControl1.SelectedTab = tpReport
    Else
      TabControl1.SelectedTab = tpLog
    End If
  End Sub

  Private Sub mnuLemmaAsk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuLemmaAsk.Click
    Dim strVern As String
    Dim strLemma As String = ""
    Dim strAlt As String = ""
    Dim dtrRemain() As DataRow

    If Not LemmaJobStart() Then Exit Sub
    strVern = Trim(InputBox("The remaining word to give a lemma:", "Ask for a lemma"))
    If (strVern = "") Then Exit Sub
    dtrRemain = tdlRemain.Tables("Remain").Select("Vern='" & strVern.Replace("'", "''") & "'", "Freq DESC")
    If (dtrRemain.Length = 0) Then
      Logging("Not among the remaining words: " & strVern, True)
    Else
      With dtrRemain(0)
        If modMorph.AskOEdictEntry(strVern, .Item("Pos").ToString, .Item("File").ToString, CInt(.Item("forestId")), CInt(.Item("eTreeId")), strLemma) Then
          Logging(strVern & " (" & .Item("Pos").ToString & ") l=" & strLemma, True)
          If modMorph.GetOEdictEntryAlt(strVern, strLemma, .Item("Pos").ToString, 4, strAlt) Then Logging("Alternative dictionary lemma: " & strAlt, True)
        End If
      End With
    End If
    TabControl1.SelectedTab = tpLog
  End Sub

  ' Start a lemmatizing job: no interrupt yet, and the (OE) dictionary with its remains loaded
  Private Function LemmaJobStart() As Boolean
    LemmaDictLoad(strMorphDictName)
    Return (tdlMorphDict IsNot Nothing)
  End Function

  ' Load the dictionary strName from the documents folder, unless it is the one loaded
  Private Sub LemmaDictLoad(ByVal strName As String)
    bInterrupt = False
    If (Not strMorphDictFile.EndsWith("\" & strName)) Then tdlMorphDict = Nothing
    modMain.MorphDictIni(False, strName)
  End Sub

  ' Save the dictionary when a job changed it
  Private Sub LemmaDictSave()
    If (Not tdlMorphDict.HasChanges()) Then Exit Sub
    tdlMorphDict.WriteXml(strMorphDictFile)
    tdlMorphDict.AcceptChanges()
    Logging("Saved the dictionary: " & strMorphDictFile, True)
  End Sub

  ' Ask for the language of a report and load its dictionary (MorphDict<lang>.xml); "" when
  '   the user gives none
  Private Function LemmaAskLanguage(ByVal strTitle As String) As String
    Dim strLang As String = Trim(InputBox("Language (OE, ME, eModE, LmodE):", strTitle, "OE"))

    If (strLang = "") Then Return ""
    LemmaDictLoad("MorphDict" & strLang & ".xml")
    Return strLang
  End Function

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

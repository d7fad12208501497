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
  ' Name:   mnuCorpus..._Click
  ' Goal:   The Corpus menu: open, extend, order, renumber and save a corpus results
  '           database, and prepare Timbl files from it
  ' ------------------------------------------------------------------------------------
  Private Const CRP_FILTER As String = "Corpus results database (*.xml)|*.xml|All files (*.*)|*.*"

  Private Sub mnuCorpusLoad_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusLoad.Click
    Dim strFile As String = ""

    If (Not GetFileName(OpenFileDialog1, strCrpDir, strFile, CRP_FILTER)) Then Exit Sub
    CorpusOpen(strFile)
  End Sub

  Private Sub mnuCorpusRecent1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusRecent1.Click
    CorpusOpen(strCrpLast)
  End Sub

  Private Sub CorpusOpen(ByVal strFile As String)
    If (Not CorpusLoad(strFile)) Then Exit Sub
    mnuCorpusRecent1.Text = "&1 " & Path.GetFileName(strCrpLast)
    mnuCorpusRecent1.Visible = True
    TabControl1.SelectedTab = tpLog
  End Sub

  ' The other corpus jobs work on the database opened with Corpus/Load
  Private Function CorpusLoaded() As Boolean
    If (tdlResults IsNot Nothing) Then Return True
    Status("First use Corpus/Load to open a corpus results database")
    Return False
  End Function

  Private Sub mnuCorpusAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusAdd.Click
    Dim strFile As String = ""

    If (Not CorpusLoaded()) OrElse (Not GetFileName(OpenFileDialog1, strCrpDir, strFile, CRP_FILTER)) Then Exit Sub
    If (CorpusAddFile(strFile)) Then
      Logging("Added " & strFile & ": the database now holds " & tdlResults.Tables("Result").Rows.Count & " results")
    Else
      Logging("Could not add " & strFile)
    End If
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuCorpusOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusOrder.Click
    If (Not CorpusLoaded()) Then Exit Sub
    If (CorpusOrderBy()) Then Logging("The results are ordered by period, text and forest and renumbered")
  End Sub

  Private Sub mnuCorpusReOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusReOrder.Click
    Dim strFile As String = ""

    If (Not GetFileName(OpenFileDialog1, strCrpDir, strFile, CRP_FILTER)) Then Exit Sub
    If (CorpusReOrder(strFile)) Then Logging("Renumbered the results in " & strFile)
  End Sub

  Private Sub mnuCorpusSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusSave.Click
    If (Not CorpusLoaded()) Then Exit Sub
    Using dlgSave As New SaveFileDialog
      dlgSave.Filter = CRP_FILTER
      dlgSave.InitialDirectory = Path.GetDirectoryName(strResultDb)
      dlgSave.FileName = Path.GetFileName(strResultDb)
      If (dlgSave.ShowDialog() <> DialogResult.OK) Then Exit Sub
      If (TrySaveResDb(dlgSave.FileName)) Then Logging("Saved the results database as " & dlgSave.FileName)
    End Using
  End Sub

  Private Sub mnuCorpusTimbl_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorpusTimbl.Click
    Dim strMethod As String
    Dim strTrain As String = "70"
    Dim strPeriods As String
    Dim strReport As String = ""

    If (Not CorpusLoaded()) Then Exit Sub
    strMethod = InputBox("one = split, ten = tenfold, pla = plain", "Timbl method", "ten")
    If (strMethod = "") Then Exit Sub
    If (strMethod = "one") Then
      strTrain = InputBox("Percentage for the training set", "Timbl", strTrain)
      If (Not IsNumeric(strTrain)) Then Exit Sub
    End If
    strPeriods = InputBox("Periods to take (separated by ;)", "Timbl",
                          Join(GetResFieldValues(tdlResults.Tables("Result").Select(), "Period", True), ";"))
    If (strPeriods = "") Then Exit Sub
    Using dlgSave As New SaveFileDialog
      dlgSave.Title = "Name of the Timbl files (.train, .test or .timbl are added)"
      dlgSave.InitialDirectory = Path.GetDirectoryName(strResultDb)
      If (dlgSave.ShowDialog() <> DialogResult.OK) Then Exit Sub
      If (Not CorpusPrepareTimbl(dlgSave.FileName, strMethod, CInt(strTrain), Split(strPeriods, ";"), strReport)) Then Exit Sub
    End Using
    wbReport.DocumentText = strReport
    TabControl1.SelectedTab = tpReport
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
  ' Name:   mnuAdaptTagged_Click
  ' Goal:   Import the morphology of the tagged OE corpus into the open text: each forest
  '           after a CODE leaf <T0...> gets the features of the tagged files that the
  '           TorCam rows (OEtagpos.xml.txt) give for that code; remarks go to the log
  ' ------------------------------------------------------------------------------------
  Private Sub mnuAdaptTagged_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptTagged.Click
    Dim bChanged As Boolean = False

    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    bInterrupt = False
    If modAdapt.OneTaggedFeaturesPdx(pdxCurrentFile, bChanged) Then
      Logging("Tagged OE morphology: " & If(bChanged, "features added", "no features added (see the TorCam rows in OEtagpos.xml.txt)"), True)
    Else
      Logging("Tagged OE morphology: stopped (see the log)", True)
    End If
    If bChanged Then SetDirty(True)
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

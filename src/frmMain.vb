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
  ' Name:   mnuAdapt..._Click
  ' Goal:   The Adapt menu: propagate the lemmas of the morphology dictionary into the
  '           texts the user chooses, check and fill the lemmas of the open text, and the
  '           reports of a folder of texts
  ' ------------------------------------------------------------------------------------
  Private Sub mnuAdaptPropaVerb_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptPropaVerb.Click
    Dim arFiles() As String = AdaptAskTexts("Texts whose verbs get their lemma")

    If (arFiles Is Nothing) OrElse (Not LemmaJobStart()) Then Exit Sub
    For Each strFile As String In arFiles
      If bInterrupt Then Exit For
      AdaptLog("Lemmas of the verbs", strFile, modAdapt.OneMorphPropaVerb(strFile))
    Next
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuAdaptPropaText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptPropaText.Click
    Dim arFiles() As String = AdaptAskTexts("Texts whose words get their lemma")
    Dim bDataset As Boolean = False
    Dim bChanged As Boolean = False

    If (arFiles Is Nothing) OrElse (Not LemmaJobStart()) Then Exit Sub
    For Each strFile As String In arFiles
      If bInterrupt Then Exit For
      AdaptLog("Lemmas of the words", strFile, modAdapt.OneMorphPropaText(strFile, bDataset))
      bChanged = bChanged OrElse bDataset
    Next
    If bChanged Then LemmaDictSave()
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuAdaptPropaDict_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptPropaDict.Click
    Dim arFiles() As String = AdaptAskTexts("Texts whose words get their lemma from the MorphDict")
    Dim strDirOut As String
    Dim strOut As String
    Dim bAsk As Boolean
    Dim bDone As Boolean

    If (arFiles Is Nothing) Then Exit Sub
    strDirOut = AdaptAskFolder("Folder for the adapted texts")
    If (strDirOut = "") OrElse (Not LemmaJobStart()) Then Exit Sub
    bAsk = (MsgBox("Ask which entry to take when a word has more than one?", MsgBoxStyle.YesNo, "Propagate lemmas") = MsgBoxResult.Yes)
    For Each strFile As String In arFiles
      If bInterrupt Then Exit For
      strOut = Path.Combine(strDirOut, Path.GetFileName(strFile))
      bDone = modAdapt.OneMorphPropaFile(strFile, strOut, bAsk)
      If bDone AndAlso (Not File.Exists(strOut)) Then
        Logging("No lemma to add in " & strFile, True)
      Else
        AdaptLog("Lemmas from the MorphDict", strOut, bDone)
      End If
    Next
    LemmaDictSave()
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuAdaptLemmaCheck_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptLemmaCheck.Click
    Dim strLang As String
    Dim intDone As Integer = 0
    Dim intNeed As Integer = 0

    If (Not AdaptTextOpen()) Then Exit Sub
    strLang = AdaptAskLanguage("Check and fill the lemmas")
    If (strLang = "") Then Exit Sub
    If modAdapt.OneTaggedCheckPdx(pdxCurrentFile, intDone, intNeed, "", strLang) Then
      Logging("Lemmas (" & strLang & ") of " & strCurrentFile & ": " & intDone & " words had one, " & intNeed & " had none", True)
      LemmaDictSave()
    Else
      Logging("Could not check the lemmas of " & strCurrentFile, True)
    End If
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuAdaptLemmaEmpty_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptLemmaEmpty.Click
    Dim bChanged As Boolean = False

    If (Not AdaptTextOpen()) Then Exit Sub
    If (Not modAdapt.OneEmptyLemmaCheck(pdxCurrentFile, bChanged)) Then
      Logging("Could not remove the lemmas from " & strCurrentFile, True)
    ElseIf bChanged Then
      SetDirty(True)
      Logging("Removed the lemmas of the run of 25-4-2013 from " & strCurrentFile & " (not saved yet)", True)
    Else
      Logging("No lemmas of the run of 25-4-2013 in " & strCurrentFile, True)
    End If
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuAdaptCatReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptCatReport.Click
    Dim strDir As String = AdaptAskFolder("Folder of texts for the categories report")
    Dim strFile As String = ""

    If (strDir = "") OrElse (Not LemmaJobStart()) Then Exit Sub
    AdaptReport("Categories report", modAdapt.MorphCategories(strDir, strFile), strFile)
  End Sub

  Private Sub mnuAdaptTagReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptTagReport.Click
    Dim strDir As String = AdaptAskFolder("Folder of texts for the tagging report (their lemmas are checked and filled)")
    Dim strLang As String
    Dim strLabels As String = ""
    Dim strFile As String = ""

    If (strDir = "") Then Exit Sub
    strLang = AdaptAskLanguage("Tagging report")
    If (strLang = "") Then Exit Sub
    Select Case MsgBox("Only the verbs?", MsgBoxStyle.YesNoCancel, "Tagging report")
      Case MsgBoxResult.Yes : strLabels = strVerbAffirm
      Case MsgBoxResult.Cancel : Exit Sub
    End Select
    AdaptReport("Tagging report", modAdapt.MakeTaggingReport(strDir, strFile, strLabels, strLang), strFile)
  End Sub

  Private Sub mnuAdaptRemainReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptRemainReport.Click
    Dim strDir As String = AdaptAskFolder("Folder of texts for the remain report")
    Dim strLang As String
    Dim strFile As String = ""

    If (strDir = "") Then Exit Sub
    strLang = AdaptAskLanguage("Remain report")
    If (strLang = "") Then Exit Sub
    AdaptReport("Remain report", modAdapt.MakeRemainReport(strDir, strFile, strLang), strFile)
  End Sub

  ' The texts (.psdx) the user chooses, or Nothing
  Private Function AdaptAskTexts(ByVal strTitle As String) As String()
    With OpenFileDialog1
      .Title = strTitle
      .InitialDirectory = strWorkDir
      .Filter = "Texts (*.psdx)|*.psdx|All files (*.*)|*.*"
      .FileName = ""
      .Multiselect = True
      Try
        If (.ShowDialog() <> DialogResult.OK) Then Return Nothing
        Return .FileNames
      Finally
        .Multiselect = False
        .Title = ""
      End Try
    End With
  End Function

  ' The folder the user chooses, or ""
  Private Function AdaptAskFolder(ByVal strTitle As String) As String
    Using dlgFolder As New FolderBrowserDialog
      dlgFolder.Description = strTitle
      dlgFolder.SelectedPath = strWorkDir
      If (dlgFolder.ShowDialog() <> DialogResult.OK) Then Return ""
      Return dlgFolder.SelectedPath
    End Using
  End Function

  ' Ask for the dictionary of the lemmas (OEB, OED or MED) and load the MorphDict they are
  '   looked up in: MorphDictME.xml for MED, the OE dictionary for the others; "" for none
  Private Function AdaptAskLanguage(ByVal strTitle As String) As String
    Dim strLang As String = UCase(Trim(InputBox("Dictionary of the lemmas (OEB, OED or MED):", strTitle, "OEB")))

    If (strLang = "") Then Return ""
    If (strLang <> "OEB") AndAlso (strLang <> "OED") AndAlso (strLang <> "MED") Then
      Status("The dictionary is OEB, OED or MED")
      Return ""
    End If
    LemmaDictLoad(If(strLang = "MED", "MorphDictME.xml", strMorphDictName))
    If (tdlMorphDict Is Nothing) Then Return ""
    Return strLang
  End Function

  ' The jobs on the open text need one
  Private Function AdaptTextOpen() As Boolean
    If (pdxCurrentFile IsNot Nothing) AndAlso (strCurrentFile <> "") Then Return True
    Status("First open a text")
    Return False
  End Function

  ' Log how a job on a text ended
  Private Sub AdaptLog(ByVal strJob As String, ByVal strFile As String, ByVal bDone As Boolean)
    Logging(strJob & If(bDone, ": done in ", ": stopped in ") & strFile, True)
  End Sub

  ' Log the report file and show the report
  Private Sub AdaptReport(ByVal strJob As String, ByVal bDone As Boolean, ByVal strFile As String)
    If (bDone) Then
      Logging(strJob & ": " & strFile, True)
      wbReport.DocumentText = File.ReadAllText(strFile)
      TabControl1.SelectedTab = tpReport
    Else
      Logging(strJob & ": stopped (see the log)", True)
      TabControl1.SelectedTab = tpLog
    End If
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

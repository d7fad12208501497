Imports System.IO
Imports System.Xml

Public Class frmMain
  ' ==========================================================================================
  ' Name:     frmMain
  ' Goal:     The main window: the menus for each job, the text editor, the tree, the report
  '             and error pages, the log boxes and the status bar
  ' ==========================================================================================

  Private bLoadBusy As Boolean = False ' LoadPsdx is filling the section list

  Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    modUtil.InitSettings()
    CheckRecent()
  End Sub

  ' File/Open: a text (.psdx)
  Private Sub mnuFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileOpen.Click
    Dim strFile As String = ""

    If Not GetFileName(OpenFileDialog1, If(strCurrentFile = "", strWorkDir, Path.GetDirectoryName(strCurrentFile)), strFile,
                       "Texts (*.psdx)|*.psdx|XML files (*.xml)|*.xml|All files (*.*)|*.*") Then Exit Sub
    LoadOneFile(strFile)
  End Sub

  ' File/Save: the open text to its own file
  Private Sub mnuFileSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileSave.Click
    SavePsdx()
  End Sub

  ' File/1..5: open a recent text again
  Private Sub mnuFileRecent_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileRecent1.Click, mnuFileRecent2.Click,
    mnuFileRecent3.Click, mnuFileRecent4.Click, mnuFileRecent5.Click
    Dim strFile As String = CType(sender, ToolStripMenuItem).Tag

    If strFile <> "" Then LoadOneFile(strFile)
  End Sub

  ' Choosing a section in the list shows it
  Private Sub lboSection_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lboSection.SelectedIndexChanged
    If bLoadBusy OrElse (lboSection.SelectedIndex < 0) OrElse (lboSection.SelectedIndex = intCurrentSection) Then Exit Sub
    ShowSection(tbEdtMain, lboSection.SelectedIndex)
  End Sub

  ' The caret's line, its place and its translation in the status bar
  Private Sub tbEdtMain_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tbEdtMain.SelectionChanged
    ' While a section is built (the box is hidden then) or coloured, the caret is not the user's
    If bColoring OrElse (Not tbEdtMain.Visible) Then Exit Sub
    Status(EdtCaretInfo())
  End Sub

  ' The tree tab shows the tree of the caret's line; the translation tab shows its line again
  ' (colours given while a box was never shown are not kept)
  Private Sub TabControl1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TabControl1.SelectedIndexChanged
    If TabControl1.SelectedTab Is tpTree Then ShowForestTree(litTree, GetForest(GetEdtLine()))
    If TabControl1.SelectedTab Is tpTrans Then GotoTransLine(intLastTransLine)
  End Sub

  Private Sub litTree_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles litTree.AfterSelect
    ndxCurrentTreeNode = e.Node.Tag
    Status(NodeInfo(ndxCurrentTreeNode))
  End Sub

  ' Translation/Read translation file: its layer of the chosen language goes into the text
  Private Sub mnuTransRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransRead.Click
    Dim strFile As String = ""

    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    If Not GetFileName(OpenFileDialog1, Path.GetDirectoryName(strCurrentFile), strFile,
                       "Translations (*.psdx;*.xml)|*.psdx;*.xml|All files (*.*)|*.*") Then Exit Sub
    If ReadTranslation(strFile) Then SetDirty(True)
    TabControl1.SelectedTab = tpReport
  End Sub

  ' Translation/Show translation table
  Private Sub mnuTransShow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransShow.Click
    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    ShowTranslation(True)
    TabControl1.SelectedTab = tpReport
  End Sub

  ' Translation/Edit: the caret's line with the lines around it on the translation tab
  Private Sub mnuTransEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransEdit.Click
    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    TabControl1.SelectedTab = tpTrans
    GotoTransLine(GetEdtLine() + intSectFirst)
    tbTransEdit.Focus()
  End Sub

  ' Translation/Store (or Enter in the edit box): store the edited translation, go to the next line
  Private Sub mnuTransStore_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransStore.Click
    If pdxCurrentFile Is Nothing OrElse intLastTransLine < 0 Then Status("First choose a line to edit") : Exit Sub
    If Not AddLastTrans(tbTransEdit.Text) Then Exit Sub
    SetDirty(True)
    GotoTransLine(intLastTransLine + 1)
  End Sub

  Private Sub tbTransEdit_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tbTransEdit.KeyDown
    If e.KeyCode <> Keys.Enter Then Exit Sub
    e.SuppressKeyPress = True
    mnuTransStore.PerformClick()
  End Sub

  Private Sub cboTransLang_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboTransLang.SelectedIndexChanged
    If cboTransLang.SelectedIndex >= 0 Then strCurrentTransLang = cboTransLang.SelectedItem
  End Sub

  ' Translation/Add missing org/eng layers (and re-derive the org text from the trees)
  Private Sub mnuTransCheck_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransCheck.Click
    Dim bChanged As Boolean = False

    If Not TransLangCheck(bChanged) Then Exit Sub
    TransLangInit(cboTransLang)
    If bChanged Then
      SetDirty(True)
      ShowSection(tbEdtMain, intCurrentSection)
    End If
    Status(If(bChanged, "The layers have been checked: the text has changed", "The layers have been checked: no changes"))
  End Sub

  ' Translation/Save translation without trees
  Private Sub mnuTransSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransSave.Click
    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    With SaveFileDialog1
      .InitialDirectory = Path.GetDirectoryName(strCurrentFile)
      .FileName = Path.GetFileNameWithoutExtension(strCurrentFile) & "-trans.psdx"
      .Filter = "Translations (*.psdx)|*.psdx|All files (*.*)|*.*"
      If .ShowDialog() <> DialogResult.OK Then Exit Sub
      DoTransSave(.FileName)
    End With
  End Sub

  ' Translation/Export language layer as HTML: the chosen language, beside the text
  Private Sub mnuTransHtml_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTransHtml.Click
    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    ViewFileContent(strCurrentTransLang)
    TabControl1.SelectedTab = tpReport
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
    Dim arFiles() As String = AskTexts("Texts whose verbs get their lemma")

    If (arFiles Is Nothing) OrElse (Not LemmaJobStart()) Then Exit Sub
    For Each strFile As String In arFiles
      If bInterrupt Then Exit For
      AdaptLog("Lemmas of the verbs", strFile, modAdapt.OneMorphPropaVerb(strFile))
    Next
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuAdaptPropaText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptPropaText.Click
    Dim arFiles() As String = AskTexts("Texts whose words get their lemma")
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
    Dim arFiles() As String = AskTexts("Texts whose words get their lemma from the MorphDict")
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
    LemmaDictSave()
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
  Private Function AskTexts(ByVal strTitle As String) As String()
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
  ' Name:   mnuAdaptAnimacy_Click
  ' Goal:   Animacy along the coreference chains of the open text: inferred, or asked for
  '           chain by chain (frmAnimacy), and written as the NP feature anim
  ' ------------------------------------------------------------------------------------
  Private Sub mnuAdaptAnimacy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptAnimacy.Click
    Dim mbrSbj As MsgBoxResult

    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    mbrSbj = MsgBox("Only the chains that start with a subject?", MsgBoxStyle.YesNoCancel, "Animacy")
    If (mbrSbj = MsgBoxResult.Cancel) Then Exit Sub
    bInterrupt = False
    bNeedSaving = False
    If Not modAdapt.ChainAnimText(mbrSbj = MsgBoxResult.Yes) Then Logging("Animacy along the chains: stopped (see the log)", True)
    If bNeedSaving Then SetDirty(True)
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuAdaptCatTrack_Click
  ' Goal:   Report on the pronouns or adverbs of the open text or of the texts chosen: the
  '           categories of the settings used, with their variants, and the words missing
  '           from the settings
  ' ------------------------------------------------------------------------------------
  Private Sub mnuAdaptCatTrack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptCatTrack.Click
    Dim mbrCat, mbrOpen As MsgBoxResult
    Dim arFiles() As String = {}
    Dim strHtml As String

    mbrCat = MsgBox("Report on the pronouns? (No: on the adverbs)", MsgBoxStyle.YesNoCancel, "Categories")
    If (mbrCat = MsgBoxResult.Cancel) Then Exit Sub
    mbrOpen = If(pdxCurrentFile Is Nothing, MsgBoxResult.No, MsgBox("Only the open text? (No: choose texts)", MsgBoxStyle.YesNoCancel, "Categories"))
    If (mbrOpen = MsgBoxResult.Cancel) Then Exit Sub
    If (mbrOpen = MsgBoxResult.No) Then
      arFiles = AskTexts("Texts for the category report")
      If (arFiles Is Nothing) Then Exit Sub
    End If
    bInterrupt = False
    strHtml = modAdapt.CategoryReport(arFiles, If(mbrCat = MsgBoxResult.Yes, CAT_NP, CAT_ADV))
    If (strHtml <> "") Then
      wbReport.DocumentText = strHtml
      TabControl1.SelectedTab = tpReport
    End If
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuAdaptPeriod_Click
  ' Goal:   The period of the open text from the period definitions; where none fits, the
  '           user chooses one, which is stored in the period file
  ' ------------------------------------------------------------------------------------
  Private Sub mnuAdaptPeriod_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdaptPeriod.Click
    Dim strPeriod As String

    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    strPeriod = modAdapt.GetPeriod(pdxCurrentFile, True)
    If (strPeriod = "") Then
      Status("No period for " & Path.GetFileName(strCurrentFile))
    Else
      Status("Period of " & Path.GetFileName(strCurrentFile) & ": " & strPeriod)
    End If
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuChart..._Click
  ' Goal:   The Chart menu: the word order or the slot chart of the open text (or of the
  '           section shown), written beside the text and shown on the report tab
  ' ------------------------------------------------------------------------------------
  Private Sub mnuChartWordOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChartWordOrder.Click
    ChartJob("WordOrder")
  End Sub

  Private Sub mnuChartChart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChartChart.Click
    ChartJob("Chart")
  End Sub

  ' Ask what MakeChart takes (the percentages only for the slot chart, which alone uses them)
  Private Sub ChartJob(ByVal strOutType As String)
    Dim mbrAll, mbrSub As MsgBoxResult
    Dim arPtc() As String = {"0", "0", "0"}

    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    mbrAll = MsgBox("Chart the whole text? (No: only the section shown)", MsgBoxStyle.YesNoCancel, strOutType)
    If (mbrAll = MsgBoxResult.Cancel) Then Exit Sub
    mbrSub = MsgBox("Chart the subclauses as clauses of their own?", MsgBoxStyle.YesNoCancel, strOutType)
    If (mbrSub = MsgBoxResult.Cancel) Then Exit Sub
    If (strOutType = "Chart") Then
      arPtc = Split(InputBox("Cut-off % of the V1, V2 and S slots (a;b;c):", strOutType, "50;50;50"), ";")
      If (arPtc.Length <> 3) OrElse (Not arPtc.All(Function(s) IsNumeric(s))) Then Exit Sub
    End If
    If MakeChart(mbrSub = MsgBoxResult.Yes, mbrAll = MsgBoxResult.Yes, strOutType, CInt(arPtc(0)), CInt(arPtc(1)), CInt(arPtc(2))) Then
      TabControl1.SelectedTab = tpReport
    End If
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuCoref..._Click
  ' Goal:   The Coreference menu: resolve the coreference of the open text automatically,
  '           or with questions on doubtful antecedents; the report goes to the log, and the
  '           editor shows the links in the colours of their RefType
  ' ------------------------------------------------------------------------------------
  Private Sub mnuCorefAuto_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorefAuto.Click
    CorefJob(True)
  End Sub

  Private Sub mnuCorefAsk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorefAsk.Click
    CorefJob(False)
  End Sub

  Private Sub CorefJob(ByVal bFullyAuto As Boolean)
    Dim bDone As Boolean

    If pdxCurrentFile Is Nothing Then Status("First open a text") : Exit Sub
    If bAutoBusy Then Exit Sub
    bDone = modAuto.AutoPopulate(bFullyAuto)
    ShowSection(tbEdtMain, intCurrentSection)
    TabControl1.SelectedTab = tpEdit
    Status(If(bDone, "Coreference resolved (the report is in the log)", "Coreference resolution stopped (see the log)"))
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuCorefTraining_Click
  ' Goal:   Make coreference training data of the texts the user chooses, with the small
  '           or the full feature vector, in the file the user names; the log says how
  '           many lines each text gave
  ' ------------------------------------------------------------------------------------
  Private Sub mnuCorefTraining_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorefTraining.Click
    Dim arFile() As String = AskTexts("Texts for the training data")
    Dim mbrSmall As MsgBoxResult
    Dim strFile As String

    If (arFile Is Nothing) Then Exit Sub
    mbrSmall = MsgBox("The small feature vector (6 features)?" & vbCrLf & "(No: the full vector of 26)", MsgBoxStyle.YesNoCancel, "Training data")
    If (mbrSmall = MsgBoxResult.Cancel) Then Exit Sub
    strFile = AskTrainingFile(Path.GetDirectoryName(arFile(0)))
    If (strFile = "") Then Exit Sub
    TabControl1.SelectedTab = tpLog
    If Not modAuto.MakeTrainingData(arFile, mbrSmall = MsgBoxResult.Yes, strFile) Then Status("Training data: stopped (see the log)")
  End Sub

  ' The training data file the user names, starting in [strDir], or ""
  Private Function AskTrainingFile(ByVal strDir As String) As String
    Using dlgSave As New SaveFileDialog
      dlgSave.Title = "Training data file (the candidate lines go beside it, with -coref)"
      dlgSave.InitialDirectory = strDir
      dlgSave.FileName = "training.csv"
      dlgSave.Filter = "Training data (*.csv)|*.csv|All files (*.*)|*.*"
      If (dlgSave.ShowDialog() = DialogResult.OK) Then Return dlgSave.FileName
    End Using
    Return ""
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuCorefCollect_Click
  ' Goal:   Switch the collecting of training data on or off (modAuto.bTraining): while it
  '           is on, a resolution appends the lines of the nodes that carry a link to the
  '           training file, which is asked for when none is set yet
  ' ------------------------------------------------------------------------------------
  Private Sub mnuCorefCollect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCorefCollect.Click
    If mnuCorefCollect.Checked AndAlso (modAuto.strTrainingFile = "") Then
      modAuto.strTrainingFile = AskTrainingFile("")
      If (modAuto.strTrainingFile = "") Then mnuCorefCollect.Checked = False
    End If
    modAuto.bTraining = mnuCorefCollect.Checked
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   mnuToolsFeatDict_Click
  ' Goal:   Load one category of the feature dictionary (Verb and VbType from a file of
  '           vern;src;type lines, PrepNorm from vern;type lines, Adverb from the settings'
  '           Adv-* categories) and show in the log what it holds for the words asked
  ' ------------------------------------------------------------------------------------
  Private Sub mnuToolsFeatDict_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuToolsFeatDict.Click
    Dim strCat As String = Trim(InputBox("Category (Verb, VbType, PrepNorm or Adverb):", "Feature dictionary", CAT_VB))
    Dim strFile As String = ""
    Dim strWord As String

    If (strCat = "") Then Exit Sub
    If (strCat <> CAT_ADV) AndAlso (Not GetFileName(OpenFileDialog1, strWorkDir, strFile,
                                                     "Text files (*.txt)|*.txt|All files (*.*)|*.*")) Then Exit Sub
    TabControl1.SelectedTab = tpLog
    If Not MakeFeatDict(strCat, strFile) Then Logging("Could not load the feature dictionary " & strCat & " " & strFile) : Exit Sub
    Logging("Feature dictionary " & strCat & ": " & tblFeatDict.Rows.Count & " entries " & strFile)
    Do
      strWord = Trim(InputBox("Word to look up (none to stop):", "Feature dictionary " & strCat))
      If (strWord = "") Then Exit Do
      Logging(strWord & ": entry """ & GetFeatEntry(strCat, strWord) & """, like:" & vbCrLf & GetFeatLike(strCat, strWord), False)
    Loop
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

  ' ------------------------------------------------------------------------------------
  ' Name:   LoadPsdx
  ' Goal:   Open the text (.psdx): it becomes pdxCurrentFile/strCurrentFile, its forests,
  '           ids and sections are set up (ShowPsdx), the translation languages listed,
  '           and with [bShow] the sections are listed and section [intSection] is shown
  ' ------------------------------------------------------------------------------------
  Public Function LoadPsdx(ByVal strFile As String, ByVal bShow As Boolean, ByVal intSection As Integer) As Boolean
    Dim pdxThis As XmlDocument = Nothing
    Dim bChanged As Boolean = False

    Try
      Status("Loading " & strFile)
      If Not ReadPsdxDoc(strFile, pdxThis) Then Return False
      pdxCurrentFile = pdxThis
      strCurrentFile = strFile
      intLastTransLine = -1
      intCurrentSection = -1
      litTree.Nodes.Clear()
      SetDirty(False)
      If Not ShowPsdx(tbEdtMain, bChanged) Then Return False
      If bChanged Then SetDirty(True)
      ' The translation language: "eng" where the text has it
      TransLangInit(cboTransLang)
      strCurrentTransLang = If(cboTransLang.SelectedIndex >= 0, cboTransLang.SelectedItem, "eng")
      If bShow Then
        If (intSection < 0) OrElse (intSection >= pdxSection.Count) Then intSection = 0
        bLoadBusy = True
        SectionsLoad(lboSection)
        lboSection.SelectedIndex = intSection
        bLoadBusy = False
        If Not ShowSection(tbEdtMain, intSection) Then Return False
        TabControl1.SelectedTab = tpEdit
      End If
      Status("Loaded: " & strFile)
      Return True
    Catch ex As Exception
      HandleErr("frmMain/LoadPsdx error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      bLoadBusy = False
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CheckRecent
  ' Goal:   Show the recent texts (settings Recent1..Recent5) as the File menu's items 1..5
  ' ------------------------------------------------------------------------------------
  Public Sub CheckRecent()
    Dim arMenu() As ToolStripMenuItem = {mnuFileRecent1, mnuFileRecent2, mnuFileRecent3, mnuFileRecent4, mnuFileRecent5}
    Dim strFile As String

    Try
      mnuFileSepRecent.Visible = False
      For intI As Integer = 1 To 5
        strFile = GetTableSetting(tdlSettings, "Recent" & intI, "")
        With arMenu(intI - 1)
          .Visible = (strFile <> "")
          .Text = "&" & intI & " " & Path.GetFileName(strFile)
          .ToolTipText = strFile
          .Tag = strFile
        End With
        If strFile <> "" Then mnuFileSepRecent.Visible = True
      Next intI
    Catch ex As Exception
      HandleErr("frmMain/CheckRecent error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   GotoTransLine
  ' Goal:   Show line [intLine] (of the whole text) on the translation tab: the lines before,
  '           the line and the lines after (of the section only when mnuTransSection is
  '           checked), in the original and translated, with the translation to edit
  ' ------------------------------------------------------------------------------------
  Public Sub GotoTransLine(ByVal intLine As Integer)
    Dim strPrevOrg As String = "", strPrevTrn As String = ""
    Dim strThisOrg As String = "", strThisTrn As String = ""
    Dim strNextOrg As String = "", strNextTrn As String = ""

    Try
      If (pdxList Is Nothing) OrElse (intLine < 0) OrElse (intLine >= pdxList.Count) Then Exit Sub
      If mnuTransSection.Checked AndAlso ((intLine < intSectFirst) OrElse (intLine > intSectLast)) Then Exit Sub
      tbTransEdit.Text = GetTextTrans(intLine, mnuTransSection.Checked, strPrevOrg, strPrevTrn, strThisOrg, strThisTrn, strNextOrg, strNextTrn)
      TransLinesShow(tbTransOrg, strPrevOrg, strThisOrg, strNextOrg)
      TransLinesShow(tbTransTrn, strPrevTrn, strThisTrn, strNextTrn)
    Catch ex As Exception
      HandleErr("frmMain/GotoTransLine error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   SectionText
  ' Goal:   Show which section is shown ("Section n/m") in the status bar
  ' ------------------------------------------------------------------------------------
  Public Sub SectionText(ByVal strText As String)
    tslSection.Text = strText
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   litTreeKey
  ' Goal:   Move through the tree on the tree tab: Up to the parent, Down to the first
  '           child, Left and Right to the previous and next sister, Escape to the top
  ' ------------------------------------------------------------------------------------
  Public Sub litTreeKey(ByVal e As KeyEventArgs)
    Dim tnThis As TreeNode = litTree.SelectedNode
    Dim tnNew As TreeNode = Nothing

    Try
      If litTree.Nodes.Count = 0 Then Exit Sub
      If tnThis Is Nothing Then
        tnNew = litTree.Nodes(0)
      Else
        Select Case e.KeyCode
          Case Keys.Up
            tnNew = tnThis.Parent
          Case Keys.Down
            If tnThis.Nodes.Count > 0 Then tnNew = tnThis.Nodes(0)
          Case Keys.Left
            tnNew = tnThis.PrevNode
          Case Keys.Right
            tnNew = tnThis.NextNode
          Case Keys.Escape
            tnNew = litTree.Nodes(0)
        End Select
      End If
      If tnNew IsNot Nothing Then litTree.SelectedNode = tnNew
      e.Handled = True
    Catch ex As Exception
      HandleErr("frmMain/litTreeKey error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   ChainsReady
  ' Goal:   The chain jobs work on the open text: make its chains (tdlRefChain) when they
  '           are not there yet or [bRenew] asks for it
  ' ------------------------------------------------------------------------------------
  Private Function ChainsReady(ByVal bRenew As Boolean) As Boolean
    If (pdxCurrentFile Is Nothing) OrElse (strCurrentFile = "") Then
      Status("Open a text first")
      Return False
    End If
    If (Not bRenew) AndAlso (tdlRefChain IsNot Nothing) AndAlso
       (GetTableSetting(tdlRefChain, "File", "") = strCurrentFile) Then Return True
    Return RefChainMake(strCurrentFile)
  End Function

  Private Sub mnuChainsReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsReport.Click
    Dim colHtml As New StringColl

    If (ChainsReady(True)) AndAlso (RefListHTML(colHtml, tdlRefChain)) Then
      wbReport.DocumentText = colHtml.Text
      TabControl1.SelectedTab = tpReport
    End If
  End Sub

  Private Sub mnuChainsSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsSave.Click
    If (ChainsReady(False)) Then RefChainSave()
  End Sub

  Private Sub mnuChainsText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsText.Click
    Dim strChain As String

    If (Not ChainsReady(False)) Then Return
    strChain = GetName("Which chain (number)?", "1")
    If (Not IsNumeric(strChain)) Then Return
    Logging("Chain " & strChain & ":" & vbCrLf & GetRefChain(CInt(strChain)), False)
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuChainsSummary_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsSummary.Click
    Dim arFile() As String = AskTexts("Texts for the summary of chains")
    Dim strHtml As String

    If (arFile Is Nothing) Then Exit Sub
    strHtml = RefListSummary(arFile)
    If (strHtml <> "") Then
      wbReport.DocumentText = strHtml
      TabControl1.SelectedTab = tpReport
    End If
  End Sub

  Private Sub mnuChainsOverlap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsOverlap.Click
    Dim bAuto As Boolean

    ' The check looks at the chains as the text has them now
    If (Not ChainsReady(True)) Then Return
    Select Case MsgBox("Link the overlapping chains automatically?" & vbCrLf &
                       "(No: select the next overlap, to resolve it by hand)", MsgBoxStyle.YesNoCancel, "Overlap")
      Case MsgBoxResult.Yes : bAuto = True
      Case MsgBoxResult.No : bAuto = False
      Case Else : Return
    End Select
    If (Not CheckOverlap(bAuto)) Then Return
    If (bAuto) Then
      ' The links changed, so the chains are made anew by the next job
      tdlRefChain = Nothing
      Status("The overlapping chains are linked")
    End If
  End Sub

  Private Sub mnuChainsAnimacy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsAnimacy.Click
    Dim strChain As String
    Dim strAnim As String

    If (Not ChainsReady(False)) Then Return
    strChain = GetName("Which chain (number)?", "1")
    If (Not IsNumeric(strChain)) Then Return
    strAnim = GetName("Animacy of chain " & strChain & ": a (animate), i (inanimate) or - (unknown)?", "a")
    bNeedSaving = False
    If (Not AnimacyPerculate(CInt(strChain), strAnim)) Then
      Status("The animacy is a, i or -")
    ElseIf (bNeedSaving) Then
      SetDirty(True)
      Status("Animacy " & strAnim & " is set along chain " & strChain)
    End If
  End Sub
End Class

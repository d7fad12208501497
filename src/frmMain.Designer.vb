<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
    Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileSave = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileSepRecent = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuFileRecent1 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileRecent2 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileRecent3 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileRecent4 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileRecent5 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuFileSepExit = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpus = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusRecent1 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusLoad = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusAdd = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusOrder = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusReOrder = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusSave = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusTimbl = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorpusSep1 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuTrans = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransSection = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransRead = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransShow = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransEdit = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransStore = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransCheck = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransSave = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransHtml = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemma = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdapt = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptPropaVerb = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptPropaText = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptPropaDict = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptLemmaCheck = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptLemmaEmpty = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptCatReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptTagReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptRemainReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDict = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDictSfmToXml = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDictMakeSfm = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDictAnalyzer = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDictWebster = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDictMedExtend = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuDictMedVerbs = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChart = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChartWordOrder = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChartChart = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCoref = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorefAuto = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorefAsk = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorefTraining = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuCorefCollect = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuToolsFeatDict = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaByDict = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaBestMatch = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaRewrite = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaSweep = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaResolveBT = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaVernposReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaDictReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaAsk = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaMedAdapt = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaVernPosCreate = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaVernPosSpread = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptTagged = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptAnimacy = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptCatTrack = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdaptPeriod = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChains = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChainsReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChainsSave = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChainsText = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChainsSummary = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChainsOverlap = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuChainsAnimacy = New System.Windows.Forms.ToolStripMenuItem()
    Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
    Me.tslStatus = New System.Windows.Forms.ToolStripStatusLabel()
    Me.tspProgress = New System.Windows.Forms.ToolStripProgressBar()
    Me.tslSection = New System.Windows.Forms.ToolStripStatusLabel()
    Me.TabControl1 = New Cesax.TabArrow()
    Me.tpEdit = New System.Windows.Forms.TabPage()
    Me.tbEdtMain = New System.Windows.Forms.RichTextBox()
    Me.lboSection = New System.Windows.Forms.ListBox()
    Me.tpTree = New System.Windows.Forms.TabPage()
    Me.litTree = New System.Windows.Forms.TreeView()
    Me.tpTrans = New System.Windows.Forms.TabPage()
    Me.tbTransTrn = New System.Windows.Forms.RichTextBox()
    Me.tbTransOrg = New System.Windows.Forms.RichTextBox()
    Me.tbTransEdit = New System.Windows.Forms.TextBox()
    Me.cboTransLang = New System.Windows.Forms.ComboBox()
    Me.tpReport = New System.Windows.Forms.TabPage()
    Me.wbReport = New System.Windows.Forms.WebBrowser()
    Me.tpError = New System.Windows.Forms.TabPage()
    Me.wbError = New System.Windows.Forms.WebBrowser()
    Me.tpLog = New System.Windows.Forms.TabPage()
    Me.tbGenLog = New System.Windows.Forms.RichTextBox()
    Me.tpSource = New System.Windows.Forms.TabPage()
    Me.tbGenSource = New System.Windows.Forms.RichTextBox()
    Me.tpRevision = New System.Windows.Forms.TabPage()
    Me.tbGenRevision = New System.Windows.Forms.RichTextBox()
    Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
    Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
    Me.MenuStrip1.SuspendLayout()
    Me.StatusStrip1.SuspendLayout()
    Me.TabControl1.SuspendLayout()
    Me.tpEdit.SuspendLayout()
    Me.tpTree.SuspendLayout()
    Me.tpTrans.SuspendLayout()
    Me.tpReport.SuspendLayout()
    Me.tpError.SuspendLayout()
    Me.tpLog.SuspendLayout()
    Me.tpSource.SuspendLayout()
    Me.tpRevision.SuspendLayout()
    Me.SuspendLayout()
    '
    'MenuStrip1
    '
    Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuTrans, Me.mnuChart, Me.mnuChains, Me.mnuCoref, Me.mnuAdapt, Me.mnuLemma, Me.mnuDict, Me.mnuCorpus, Me.mnuTools})
    Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
    Me.MenuStrip1.Name = "MenuStrip1"
    Me.MenuStrip1.Size = New System.Drawing.Size(900, 24)
    Me.MenuStrip1.TabIndex = 0
    '
    'mnuFile
    '
    Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileOpen, Me.mnuFileSave, Me.mnuFileSepRecent, Me.mnuFileRecent1, Me.mnuFileRecent2, Me.mnuFileRecent3, Me.mnuFileRecent4, Me.mnuFileRecent5, Me.mnuFileSepExit, Me.mnuFileExit})
    Me.mnuFile.Name = "mnuFile"
    Me.mnuFile.Text = "&File"
    '
    'mnuFileOpen
    '
    Me.mnuFileOpen.Name = "mnuFileOpen"
    Me.mnuFileOpen.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
    Me.mnuFileOpen.Text = "&Open..."
    '
    'mnuFileSave
    '
    Me.mnuFileSave.Name = "mnuFileSave"
    Me.mnuFileSave.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
    Me.mnuFileSave.Text = "&Save"
    '
    'mnuFileSepRecent
    '
    Me.mnuFileSepRecent.Name = "mnuFileSepRecent"
    Me.mnuFileSepRecent.Visible = False
    '
    'mnuFileRecent1
    '
    Me.mnuFileRecent1.Name = "mnuFileRecent1"
    Me.mnuFileRecent1.Text = "&1"
    Me.mnuFileRecent1.Visible = False
    '
    'mnuFileRecent2
    '
    Me.mnuFileRecent2.Name = "mnuFileRecent2"
    Me.mnuFileRecent2.Text = "&2"
    Me.mnuFileRecent2.Visible = False
    '
    'mnuFileRecent3
    '
    Me.mnuFileRecent3.Name = "mnuFileRecent3"
    Me.mnuFileRecent3.Text = "&3"
    Me.mnuFileRecent3.Visible = False
    '
    'mnuFileRecent4
    '
    Me.mnuFileRecent4.Name = "mnuFileRecent4"
    Me.mnuFileRecent4.Text = "&4"
    Me.mnuFileRecent4.Visible = False
    '
    'mnuFileRecent5
    '
    Me.mnuFileRecent5.Name = "mnuFileRecent5"
    Me.mnuFileRecent5.Text = "&5"
    Me.mnuFileRecent5.Visible = False
    '
    'mnuFileSepExit
    '
    Me.mnuFileSepExit.Name = "mnuFileSepExit"
    '
    'mnuFileExit
    '
    Me.mnuFileExit.Name = "mnuFileExit"
    Me.mnuFileExit.Text = "E&xit"
    '
    'mnuCorpus
    '
    Me.mnuCorpus.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCorpusLoad, Me.mnuCorpusAdd, Me.mnuCorpusOrder, Me.mnuCorpusReOrder, Me.mnuCorpusSave, Me.mnuCorpusTimbl, Me.mnuCorpusSep1, Me.mnuCorpusRecent1})
    Me.mnuCorpus.Name = "mnuCorpus"
    Me.mnuCorpus.Text = "&Corpus"
    '
    'mnuCorpusLoad
    '
    Me.mnuCorpusLoad.Name = "mnuCorpusLoad"
    Me.mnuCorpusLoad.Text = "&Load..."
    '
    'mnuCorpusAdd
    '
    Me.mnuCorpusAdd.Name = "mnuCorpusAdd"
    Me.mnuCorpusAdd.Text = "&Add results file..."
    '
    'mnuCorpusOrder
    '
    Me.mnuCorpusOrder.Name = "mnuCorpusOrder"
    Me.mnuCorpusOrder.Text = "&Order by period, text and forest"
    '
    'mnuCorpusReOrder
    '
    Me.mnuCorpusReOrder.Name = "mnuCorpusReOrder"
    Me.mnuCorpusReOrder.Text = "Re&number results file..."
    '
    'mnuCorpusSave
    '
    Me.mnuCorpusSave.Name = "mnuCorpusSave"
    Me.mnuCorpusSave.Text = "&Save..."
    '
    'mnuCorpusTimbl
    '
    Me.mnuCorpusTimbl.Name = "mnuCorpusTimbl"
    Me.mnuCorpusTimbl.Text = "Prepare &Timbl files..."
    '
    'mnuCorpusSep1
    '
    Me.mnuCorpusSep1.Name = "mnuCorpusSep1"
    '
    'mnuCorpusRecent1
    '
    Me.mnuCorpusRecent1.Name = "mnuCorpusRecent1"
    Me.mnuCorpusRecent1.Text = "&1"
    Me.mnuCorpusRecent1.Visible = False
    '
    'mnuTrans
    '
    Me.mnuTrans.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTransRead, Me.mnuTransShow, Me.mnuTransSection, Me.mnuTransEdit, Me.mnuTransStore, Me.mnuTransCheck, Me.mnuTransSave, Me.mnuTransHtml})
    Me.mnuTrans.Name = "mnuTrans"
    Me.mnuTrans.Text = "T&ranslation"
    '
    'mnuTransSection
    '
    Me.mnuTransSection.CheckOnClick = True
    Me.mnuTransSection.Name = "mnuTransSection"
    Me.mnuTransSection.Text = "Current &section only"
    '
    'mnuTransRead
    '
    Me.mnuTransRead.Name = "mnuTransRead"
    Me.mnuTransRead.Text = "&Read translation file..."
    '
    'mnuTransShow
    '
    Me.mnuTransShow.Name = "mnuTransShow"
    Me.mnuTransShow.Text = "Show translation &table"
    '
    'mnuTransEdit
    '
    Me.mnuTransEdit.Name = "mnuTransEdit"
    Me.mnuTransEdit.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
    Me.mnuTransEdit.Text = "&Edit translation of the caret's line"
    '
    'mnuTransStore
    '
    Me.mnuTransStore.Name = "mnuTransStore"
    Me.mnuTransStore.Text = "St&ore the edited line (Enter)"
    '
    'mnuTransCheck
    '
    Me.mnuTransCheck.Name = "mnuTransCheck"
    Me.mnuTransCheck.Text = "&Add missing org/eng layers"
    '
    'mnuTransSave
    '
    Me.mnuTransSave.Name = "mnuTransSave"
    Me.mnuTransSave.Text = "Save translation &without trees..."
    '
    'mnuTransHtml
    '
    Me.mnuTransHtml.Name = "mnuTransHtml"
    Me.mnuTransHtml.Text = "E&xport language layer as HTML"
    '
    'mnuLemma
    '
    Me.mnuLemma.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLemmaByDict, Me.mnuLemmaBestMatch, Me.mnuLemmaRewrite, Me.mnuLemmaSweep, Me.mnuLemmaResolveBT, Me.mnuLemmaVernposReport, Me.mnuLemmaDictReport, Me.mnuLemmaAsk, Me.mnuLemmaMedAdapt, Me.mnuLemmaVernPosCreate, Me.mnuLemmaVernPosSpread})
    Me.mnuLemma.Name = "mnuLemma"
    Me.mnuLemma.Text = "&Lemma"
    '
    'mnuLemmaByDict
    '
    Me.mnuLemmaByDict.Name = "mnuLemmaByDict"
    Me.mnuLemmaByDict.Text = "Lemmatize remaining words by the &OE dictionary"
    '
    'mnuLemmaBestMatch
    '
    Me.mnuLemmaBestMatch.Name = "mnuLemmaBestMatch"
    Me.mnuLemmaBestMatch.Text = "&Best-match report of the remaining words"
    '
    'mnuLemmaRewrite
    '
    Me.mnuLemmaRewrite.Name = "mnuLemmaRewrite"
    Me.mnuLemmaRewrite.Text = "Lemmatize remaining words by suffix &rewrite"
    '
    'mnuLemmaSweep
    '
    Me.mnuLemmaSweep.Name = "mnuLemmaSweep"
    Me.mnuLemmaSweep.Text = "S&weep the remaining words through the dictionary"
    '
    'mnuLemmaResolveBT
    '
    Me.mnuLemmaResolveBT.Name = "mnuLemmaResolveBT"
    Me.mnuLemmaResolveBT.Text = "Resolve lemmas from Bosworth-&Toller"
    '
    'mnuLemmaVernposReport
    '
    Me.mnuLemmaVernposReport.Name = "mnuLemmaVernposReport"
    Me.mnuLemmaVernposReport.Text = "&VernPos report..."
    '
    'mnuLemmaDictReport
    '
    Me.mnuLemmaDictReport.Name = "mnuLemmaDictReport"
    Me.mnuLemmaDictReport.Text = "&Dictionary report..."
    '
    'mnuLemmaAsk
    '
    Me.mnuLemmaAsk.Name = "mnuLemmaAsk"
    Me.mnuLemmaAsk.Text = "&Ask for the lemma of a remaining word..."
    '
    'mnuLemmaMedAdapt
    '
    Me.mnuLemmaMedAdapt.Name = "mnuLemmaMedAdapt"
    Me.mnuLemmaMedAdapt.Text = "Adapt MorphDict to &MED..."
    '
    'mnuLemmaVernPosCreate
    '
    Me.mnuLemmaVernPosCreate.Name = "mnuLemmaVernPosCreate"
    Me.mnuLemmaVernPosCreate.Text = "Create &VernPos from Morph"
    '
    'mnuLemmaVernPosSpread
    '
    Me.mnuLemmaVernPosSpread.Name = "mnuLemmaVernPosSpread"
    Me.mnuLemmaVernPosSpread.Text = "&Spread VernPos lemmas over texts..."
    '
    'mnuAdapt
    '
    Me.mnuAdapt.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdaptPropaVerb, Me.mnuAdaptPropaText, Me.mnuAdaptPropaDict, Me.mnuAdaptLemmaCheck, Me.mnuAdaptLemmaEmpty, Me.mnuAdaptCatReport, Me.mnuAdaptTagReport, Me.mnuAdaptRemainReport, Me.mnuAdaptTagged, Me.mnuAdaptAnimacy, Me.mnuAdaptCatTrack, Me.mnuAdaptPeriod})
    Me.mnuAdapt.Name = "mnuAdapt"
    Me.mnuAdapt.Text = "&Adapt"
    '
    'mnuAdaptTagged
    '
    Me.mnuAdaptTagged.Name = "mnuAdaptTagged"
    Me.mnuAdaptTagged.Text = "Import &morphology from the tagged OE corpus"
    '
    'mnuAdaptAnimacy
    '
    Me.mnuAdaptAnimacy.Name = "mnuAdaptAnimacy"
    Me.mnuAdaptAnimacy.Text = "A&nimacy along the coreference chains..."
    '
    'mnuAdaptCatTrack
    '
    Me.mnuAdaptCatTrack.Name = "mnuAdaptCatTrack"
    Me.mnuAdaptCatTrack.Text = "Categories &used and missing in the settings..."
    '
    'mnuAdaptPeriod
    '
    Me.mnuAdaptPeriod.Name = "mnuAdaptPeriod"
    Me.mnuAdaptPeriod.Text = "&Period of the open text..."
    '
    'mnuAdaptPropaVerb
    '
    Me.mnuAdaptPropaVerb.Name = "mnuAdaptPropaVerb"
    Me.mnuAdaptPropaVerb.Text = "Propagate lemmas into texts: &verbs..."
    '
    'mnuAdaptPropaText
    '
    Me.mnuAdaptPropaText.Name = "mnuAdaptPropaText"
    Me.mnuAdaptPropaText.Text = "Propagate lemmas into texts: &all words..."
    '
    'mnuAdaptPropaDict
    '
    Me.mnuAdaptPropaDict.Name = "mnuAdaptPropaDict"
    Me.mnuAdaptPropaDict.Text = "Propagate lemmas into texts from the Morph&Dict..."
    '
    'mnuAdaptLemmaCheck
    '
    Me.mnuAdaptLemmaCheck.Name = "mnuAdaptLemmaCheck"
    Me.mnuAdaptLemmaCheck.Text = "&Check and fill the lemmas of the open text..."
    '
    'mnuAdaptLemmaEmpty
    '
    Me.mnuAdaptLemmaEmpty.Name = "mnuAdaptLemmaEmpty"
    Me.mnuAdaptLemmaEmpty.Text = "&Remove the lemmas of the run of 25-4-2013 from the open text"
    '
    'mnuAdaptCatReport
    '
    Me.mnuAdaptCatReport.Name = "mnuAdaptCatReport"
    Me.mnuAdaptCatReport.Text = "Cate&gories report of a folder..."
    '
    'mnuAdaptTagReport
    '
    Me.mnuAdaptTagReport.Name = "mnuAdaptTagReport"
    Me.mnuAdaptTagReport.Text = "&Tagging report of a folder..."
    '
    'mnuAdaptRemainReport
    '
    Me.mnuAdaptRemainReport.Name = "mnuAdaptRemainReport"
    Me.mnuAdaptRemainReport.Text = "R&emain report of a folder..."
    '
    'mnuDict
    '
    Me.mnuDict.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDictSfmToXml, Me.mnuDictMakeSfm, Me.mnuDictAnalyzer, Me.mnuDictWebster, Me.mnuDictMedExtend, Me.mnuDictMedVerbs})
    Me.mnuDict.Name = "mnuDict"
    Me.mnuDict.Text = "&Dictionary"
    '
    'mnuDictSfmToXml
    '
    Me.mnuDictSfmToXml.Name = "mnuDictSfmToXml"
    Me.mnuDictSfmToXml.Text = "OE dictionary from &SFM to XML"
    '
    'mnuDictMakeSfm
    '
    Me.mnuDictMakeSfm.Name = "mnuDictMakeSfm"
    Me.mnuDictMakeSfm.Text = "OE dictionary 2013 text to S&FM"
    '
    'mnuDictAnalyzer
    '
    Me.mnuDictAnalyzer.Name = "mnuDictAnalyzer"
    Me.mnuDictAnalyzer.Text = "OE &analyzer SQL dump to XML and CSV"
    '
    'mnuDictWebster
    '
    Me.mnuDictWebster.Name = "mnuDictWebster"
    Me.mnuDictWebster.Text = "&Webster (GCIDE) to modern English dictionary"
    '
    'mnuDictMedExtend
    '
    Me.mnuDictMedExtend.Name = "mnuDictMedExtend"
    Me.mnuDictMedExtend.Text = "&Extend the MED lexicon"
    '
    'mnuDictMedVerbs
    '
    Me.mnuDictMedVerbs.Name = "mnuDictMedVerbs"
    Me.mnuDictMedVerbs.Text = "MED &verbs into a MorphDict..."
    '
    'mnuChart
    '
    Me.mnuChart.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuChartWordOrder, Me.mnuChartChart})
    Me.mnuChart.Name = "mnuChart"
    Me.mnuChart.Text = "C&hart"
    '
    'mnuChartWordOrder
    '
    Me.mnuChartWordOrder.Name = "mnuChartWordOrder"
    Me.mnuChartWordOrder.Text = "&Word order..."
    '
    'mnuChartChart
    '
    Me.mnuChartChart.Name = "mnuChartChart"
    Me.mnuChartChart.Text = "&Chart..."
    '
    'mnuCoref
    '
    Me.mnuCoref.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCorefAuto, Me.mnuCorefAsk, Me.mnuCorefTraining, Me.mnuCorefCollect})
    Me.mnuCoref.Name = "mnuCoref"
    Me.mnuCoref.Text = "C&oreference"
    '
    'mnuCorefAuto
    '
    Me.mnuCorefAuto.Name = "mnuCorefAuto"
    Me.mnuCorefAuto.Text = "Resolve &automatically"
    '
    'mnuCorefAsk
    '
    Me.mnuCorefAsk.Name = "mnuCorefAsk"
    Me.mnuCorefAsk.Text = "Resolve with &questions"
    '
    'mnuCorefTraining
    '
    Me.mnuCorefTraining.Name = "mnuCorefTraining"
    Me.mnuCorefTraining.Text = "Make &training data..."
    '
    'mnuCorefCollect
    '
    Me.mnuCorefCollect.CheckOnClick = True
    Me.mnuCorefCollect.Name = "mnuCorefCollect"
    Me.mnuCorefCollect.Text = "&Collect training data"
    '
    'mnuTools
    '
    Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuToolsFeatDict})
    Me.mnuTools.Name = "mnuTools"
    Me.mnuTools.Text = "&Tools"
    '
    'mnuToolsFeatDict
    '
    Me.mnuToolsFeatDict.Name = "mnuToolsFeatDict"
    Me.mnuToolsFeatDict.Text = "&Feature dictionary..."
    '
    'mnuChains
    '
    Me.mnuChains.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuChainsReport, Me.mnuChainsSave, Me.mnuChainsText, Me.mnuChainsSummary, Me.mnuChainsOverlap, Me.mnuChainsAnimacy})
    Me.mnuChains.Name = "mnuChains"
    Me.mnuChains.Text = "Chai&ns"
    '
    'mnuChainsReport
    '
    Me.mnuChainsReport.Name = "mnuChainsReport"
    Me.mnuChainsReport.Text = "Chain &report"
    '
    'mnuChainsSave
    '
    Me.mnuChainsSave.Name = "mnuChainsSave"
    Me.mnuChainsSave.Text = "&Save chains"
    '
    'mnuChainsText
    '
    Me.mnuChainsText.Name = "mnuChainsText"
    Me.mnuChainsText.Text = "Chain &text..."
    '
    'mnuChainsSummary
    '
    Me.mnuChainsSummary.Name = "mnuChainsSummary"
    Me.mnuChainsSummary.Text = "S&ummary over texts..."
    '
    'mnuChainsOverlap
    '
    Me.mnuChainsOverlap.Name = "mnuChainsOverlap"
    Me.mnuChainsOverlap.Text = "Check &overlap..."
    '
    'mnuChainsAnimacy
    '
    Me.mnuChainsAnimacy.Name = "mnuChainsAnimacy"
    Me.mnuChainsAnimacy.Text = "&Animacy along a chain..."
    '
    'StatusStrip1
    '
    Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tslStatus, Me.tspProgress, Me.tslSection})
    Me.StatusStrip1.Name = "StatusStrip1"
    Me.StatusStrip1.TabIndex = 2
    '
    'tslStatus
    '
    Me.tslStatus.Name = "tslStatus"
    Me.tslStatus.Spring = True
    Me.tslStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'tspProgress
    '
    Me.tspProgress.Name = "tspProgress"
    Me.tspProgress.Size = New System.Drawing.Size(150, 16)
    Me.tspProgress.Visible = False
    '
    'tslSection
    '
    Me.tslSection.Name = "tslSection"
    '
    'TabControl1
    '
    Me.TabControl1.Controls.Add(Me.tpEdit)
    Me.TabControl1.Controls.Add(Me.tpTree)
    Me.TabControl1.Controls.Add(Me.tpTrans)
    Me.TabControl1.Controls.Add(Me.tpReport)
    Me.TabControl1.Controls.Add(Me.tpError)
    Me.TabControl1.Controls.Add(Me.tpLog)
    Me.TabControl1.Controls.Add(Me.tpSource)
    Me.TabControl1.Controls.Add(Me.tpRevision)
    Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TabControl1.Name = "TabControl1"
    Me.TabControl1.SelectedIndex = 0
    Me.TabControl1.TabIndex = 1
    '
    'tpEdit
    '
    Me.tpEdit.Controls.Add(Me.tbEdtMain)
    Me.tpEdit.Controls.Add(Me.lboSection)
    Me.tpEdit.Name = "tpEdit"
    Me.tpEdit.Text = "Text"
    '
    'tbEdtMain
    '
    Me.tbEdtMain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tbEdtMain.HideSelection = False
    Me.tbEdtMain.Name = "tbEdtMain"
    Me.tbEdtMain.WordWrap = False
    '
    'lboSection
    '
    Me.lboSection.Dock = System.Windows.Forms.DockStyle.Left
    Me.lboSection.Name = "lboSection"
    Me.lboSection.Width = 200
    '
    'tpTree
    '
    Me.tpTree.Controls.Add(Me.litTree)
    Me.tpTree.Name = "tpTree"
    Me.tpTree.Text = "Tree"
    '
    'litTree
    '
    Me.litTree.Dock = System.Windows.Forms.DockStyle.Fill
    Me.litTree.HideSelection = False
    Me.litTree.Name = "litTree"
    '
    'tpTrans
    '
    Me.tpTrans.Controls.Add(Me.tbTransTrn)
    Me.tpTrans.Controls.Add(Me.tbTransOrg)
    Me.tpTrans.Controls.Add(Me.tbTransEdit)
    Me.tpTrans.Controls.Add(Me.cboTransLang)
    Me.tpTrans.Name = "tpTrans"
    Me.tpTrans.Text = "Translation"
    '
    'tbTransTrn
    '
    Me.tbTransTrn.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tbTransTrn.HideSelection = False
    Me.tbTransTrn.Name = "tbTransTrn"
    Me.tbTransTrn.ReadOnly = True
    Me.tbTransTrn.WordWrap = False
    '
    'tbTransOrg
    '
    Me.tbTransOrg.Dock = System.Windows.Forms.DockStyle.Left
    Me.tbTransOrg.HideSelection = False
    Me.tbTransOrg.Name = "tbTransOrg"
    Me.tbTransOrg.ReadOnly = True
    Me.tbTransOrg.Width = 440
    Me.tbTransOrg.WordWrap = False
    '
    'tbTransEdit
    '
    Me.tbTransEdit.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.tbTransEdit.Name = "tbTransEdit"
    '
    'cboTransLang
    '
    Me.cboTransLang.Dock = System.Windows.Forms.DockStyle.Top
    Me.cboTransLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboTransLang.Name = "cboTransLang"
    '
    'tpReport
    '
    Me.tpReport.Controls.Add(Me.wbReport)
    Me.tpReport.Name = "tpReport"
    Me.tpReport.Text = "Report"
    '
    'wbReport
    '
    Me.wbReport.Dock = System.Windows.Forms.DockStyle.Fill
    Me.wbReport.Name = "wbReport"
    '
    'tpError
    '
    Me.tpError.Controls.Add(Me.wbError)
    Me.tpError.Name = "tpError"
    Me.tpError.Text = "Errors"
    '
    'wbError
    '
    Me.wbError.Dock = System.Windows.Forms.DockStyle.Fill
    Me.wbError.Name = "wbError"
    '
    'tpLog
    '
    Me.tpLog.Controls.Add(Me.tbGenLog)
    Me.tpLog.Name = "tpLog"
    Me.tpLog.Text = "Log"
    '
    'tbGenLog
    '
    Me.tbGenLog.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tbGenLog.Name = "tbGenLog"
    '
    'tpSource
    '
    Me.tpSource.Controls.Add(Me.tbGenSource)
    Me.tpSource.Name = "tpSource"
    Me.tpSource.Text = "Source"
    '
    'tbGenSource
    '
    Me.tbGenSource.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tbGenSource.Name = "tbGenSource"
    '
    'tpRevision
    '
    Me.tpRevision.Controls.Add(Me.tbGenRevision)
    Me.tpRevision.Name = "tpRevision"
    Me.tpRevision.Text = "Revision"
    '
    'tbGenRevision
    '
    Me.tbGenRevision.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tbGenRevision.Name = "tbGenRevision"
    '
    'OpenFileDialog1
    '
    Me.OpenFileDialog1.FileName = ""
    '
    'frmMain
    '
    Me.ClientSize = New System.Drawing.Size(900, 600)
    Me.Controls.Add(Me.TabControl1)
    Me.Controls.Add(Me.StatusStrip1)
    Me.Controls.Add(Me.MenuStrip1)
    Me.MainMenuStrip = Me.MenuStrip1
    Me.Name = "frmMain"
    Me.Text = "Cesax"
    Me.MenuStrip1.ResumeLayout(False)
    Me.MenuStrip1.PerformLayout()
    Me.StatusStrip1.ResumeLayout(False)
    Me.StatusStrip1.PerformLayout()
    Me.TabControl1.ResumeLayout(False)
    Me.tpEdit.ResumeLayout(False)
    Me.tpTree.ResumeLayout(False)
    Me.tpTrans.ResumeLayout(False)
    Me.tpTrans.PerformLayout()
    Me.tpReport.ResumeLayout(False)
    Me.tpError.ResumeLayout(False)
    Me.tpLog.ResumeLayout(False)
    Me.tpSource.ResumeLayout(False)
    Me.tpRevision.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()
  End Sub

  Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
  Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileOpen As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileSave As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileSepRecent As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuFileRecent1 As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileRecent2 As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileRecent3 As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileRecent4 As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileRecent5 As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFileSepExit As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuCorpus As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusRecent1 As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusLoad As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusAdd As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusOrder As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusReOrder As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusSave As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusTimbl As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorpusSep1 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuTrans As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransSection As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransRead As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransShow As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransEdit As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransStore As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransCheck As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransSave As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransHtml As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemma As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdapt As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptPropaVerb As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptPropaText As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptPropaDict As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptLemmaCheck As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptLemmaEmpty As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptCatReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptTagReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptRemainReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDict As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDictSfmToXml As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDictMakeSfm As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDictAnalyzer As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDictWebster As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDictMedExtend As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDictMedVerbs As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChart As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChartWordOrder As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChartChart As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCoref As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorefAuto As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorefAsk As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorefTraining As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCorefCollect As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuToolsFeatDict As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaByDict As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaBestMatch As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaRewrite As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaSweep As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaResolveBT As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaVernposReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaDictReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaAsk As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaMedAdapt As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaVernPosCreate As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaVernPosSpread As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptTagged As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptAnimacy As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptCatTrack As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdaptPeriod As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChains As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChainsReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChainsSave As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChainsText As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChainsSummary As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChainsOverlap As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuChainsAnimacy As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
  Friend WithEvents tslStatus As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents tspProgress As System.Windows.Forms.ToolStripProgressBar
  Friend WithEvents tslSection As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents TabControl1 As Cesax.TabArrow
  Friend WithEvents tpEdit As System.Windows.Forms.TabPage
  Friend WithEvents tbEdtMain As System.Windows.Forms.RichTextBox
  Friend WithEvents lboSection As System.Windows.Forms.ListBox
  Friend WithEvents tpTree As System.Windows.Forms.TabPage
  Friend WithEvents litTree As System.Windows.Forms.TreeView
  Friend WithEvents tpTrans As System.Windows.Forms.TabPage
  Friend WithEvents tbTransTrn As System.Windows.Forms.RichTextBox
  Friend WithEvents tbTransOrg As System.Windows.Forms.RichTextBox
  Friend WithEvents tbTransEdit As System.Windows.Forms.TextBox
  Friend WithEvents cboTransLang As System.Windows.Forms.ComboBox
  Friend WithEvents tpReport As System.Windows.Forms.TabPage
  Friend WithEvents wbReport As System.Windows.Forms.WebBrowser
  Friend WithEvents tpError As System.Windows.Forms.TabPage
  Friend WithEvents wbError As System.Windows.Forms.WebBrowser
  Friend WithEvents tpLog As System.Windows.Forms.TabPage
  Friend WithEvents tbGenLog As System.Windows.Forms.RichTextBox
  Friend WithEvents tpSource As System.Windows.Forms.TabPage
  Friend WithEvents tbGenSource As System.Windows.Forms.RichTextBox
  Friend WithEvents tpRevision As System.Windows.Forms.TabPage
  Friend WithEvents tbGenRevision As System.Windows.Forms.RichTextBox
  Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
  Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
End Class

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
    Me.mnuLemmaByDict = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaBestMatch = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaRewrite = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaSweep = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaResolveBT = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaVernposReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaDictReport = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaAsk = New System.Windows.Forms.ToolStripMenuItem()
    Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
    Me.tslStatus = New System.Windows.Forms.ToolStripStatusLabel()
    Me.tspProgress = New System.Windows.Forms.ToolStripProgressBar()
    Me.TabControl1 = New Cesax.TabArrow()
    Me.tpEdit = New System.Windows.Forms.TabPage()
    Me.tbEdtMain = New System.Windows.Forms.RichTextBox()
    Me.lboSection = New System.Windows.Forms.ListBox()
    Me.tpTree = New System.Windows.Forms.TabPage()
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
    Me.MenuStrip1.SuspendLayout()
    Me.StatusStrip1.SuspendLayout()
    Me.TabControl1.SuspendLayout()
    Me.tpEdit.SuspendLayout()
    Me.tpReport.SuspendLayout()
    Me.tpError.SuspendLayout()
    Me.tpLog.SuspendLayout()
    Me.tpSource.SuspendLayout()
    Me.tpRevision.SuspendLayout()
    Me.SuspendLayout()
    '
    'MenuStrip1
    '
    Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuCorpus, Me.mnuTrans, Me.mnuLemma, Me.mnuAdapt, Me.mnuDict})
    Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
    Me.MenuStrip1.Name = "MenuStrip1"
    Me.MenuStrip1.Size = New System.Drawing.Size(900, 24)
    Me.MenuStrip1.TabIndex = 0
    '
    'mnuFile
    '
    Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileExit})
    Me.mnuFile.Name = "mnuFile"
    Me.mnuFile.Text = "&File"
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
    Me.mnuTrans.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTransSection})
    Me.mnuTrans.Name = "mnuTrans"
    Me.mnuTrans.Text = "T&ranslation"
    '
    'mnuTransSection
    '
    Me.mnuTransSection.CheckOnClick = True
    Me.mnuTransSection.Name = "mnuTransSection"
    Me.mnuTransSection.Text = "Current &section only"
    '
    'mnuLemma
    '
    Me.mnuLemma.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLemmaByDict, Me.mnuLemmaBestMatch, Me.mnuLemmaRewrite, Me.mnuLemmaSweep, Me.mnuLemmaResolveBT, Me.mnuLemmaVernposReport, Me.mnuLemmaDictReport, Me.mnuLemmaAsk})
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
    'mnuAdapt
    '
    Me.mnuAdapt.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAdaptPropaVerb, Me.mnuAdaptPropaText, Me.mnuAdaptPropaDict, Me.mnuAdaptLemmaCheck, Me.mnuAdaptLemmaEmpty, Me.mnuAdaptCatReport, Me.mnuAdaptTagReport, Me.mnuAdaptRemainReport})
    Me.mnuAdapt.Name = "mnuAdapt"
    Me.mnuAdapt.Text = "&Adapt"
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
    Me.mnuAdaptPropaDict.Text = "Propagate lemmas into texts from the &MorphDict..."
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
    'StatusStrip1
    '
    Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tslStatus, Me.tspProgress})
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
    'TabControl1
    '
    Me.TabControl1.Controls.Add(Me.tpEdit)
    Me.TabControl1.Controls.Add(Me.tpTree)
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
    Me.tpTree.Name = "tpTree"
    Me.tpTree.Text = "Tree"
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
  Friend WithEvents mnuLemmaByDict As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaBestMatch As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaRewrite As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaSweep As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaResolveBT As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaVernposReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaDictReport As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaAsk As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
  Friend WithEvents tslStatus As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents tspProgress As System.Windows.Forms.ToolStripProgressBar
  Friend WithEvents TabControl1 As Cesax.TabArrow
  Friend WithEvents tpEdit As System.Windows.Forms.TabPage
  Friend WithEvents tbEdtMain As System.Windows.Forms.RichTextBox
  Friend WithEvents lboSection As System.Windows.Forms.ListBox
  Friend WithEvents tpTree As System.Windows.Forms.TabPage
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
End Class

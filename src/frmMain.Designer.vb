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
    Me.mnuTrans = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuTransSection = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemma = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaMedAdapt = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaVernPosCreate = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuLemmaVernPosSpread = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuAdapt = New System.Windows.Forms.ToolStripMenuItem()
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
    Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuCorpus, Me.mnuTrans, Me.mnuLemma, Me.mnuAdapt})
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
    Me.mnuCorpus.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCorpusRecent1})
    Me.mnuCorpus.Name = "mnuCorpus"
    Me.mnuCorpus.Text = "&Corpus"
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
    Me.mnuLemma.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuLemmaMedAdapt, Me.mnuLemmaVernPosCreate, Me.mnuLemmaVernPosSpread})
    Me.mnuLemma.Name = "mnuLemma"
    Me.mnuLemma.Text = "&Lemma"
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
    Me.mnuAdapt.Name = "mnuAdapt"
    Me.mnuAdapt.Text = "&Adapt"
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
  Friend WithEvents mnuTrans As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTransSection As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemma As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaMedAdapt As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaVernPosCreate As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLemmaVernPosSpread As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAdapt As System.Windows.Forms.ToolStripMenuItem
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

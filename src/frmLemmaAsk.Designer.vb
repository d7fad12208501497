<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmLemmaAsk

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
    Me.lblWord = New System.Windows.Forms.Label()
    Me.tbWord = New System.Windows.Forms.TextBox()
    Me.lblPos = New System.Windows.Forms.Label()
    Me.tbPos = New System.Windows.Forms.TextBox()
    Me.lblContext = New System.Windows.Forms.Label()
    Me.tbContext = New System.Windows.Forms.RichTextBox()
    Me.lblMorphLemma = New System.Windows.Forms.Label()
    Me.lboLemma = New System.Windows.Forms.ListBox()
    Me.lblLemma = New System.Windows.Forms.Label()
    Me.tbLemma = New System.Windows.Forms.TextBox()
    Me.cmdOk = New System.Windows.Forms.Button()
    Me.cmdSkip = New System.Windows.Forms.Button()
    Me.cmdSaveStop = New System.Windows.Forms.Button()
    Me.cmdCancel = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'lblWord
    '
    Me.lblWord.AutoSize = True
    Me.lblWord.Location = New System.Drawing.Point(12, 15)
    Me.lblWord.Name = "lblWord"
    Me.lblWord.Text = "Word:"
    '
    'tbWord
    '
    Me.tbWord.Location = New System.Drawing.Point(70, 12)
    Me.tbWord.Name = "tbWord"
    Me.tbWord.ReadOnly = True
    Me.tbWord.Size = New System.Drawing.Size(200, 20)
    Me.tbWord.TabStop = False
    '
    'lblPos
    '
    Me.lblPos.AutoSize = True
    Me.lblPos.Location = New System.Drawing.Point(290, 15)
    Me.lblPos.Name = "lblPos"
    Me.lblPos.Text = "POS:"
    '
    'tbPos
    '
    Me.tbPos.Location = New System.Drawing.Point(340, 12)
    Me.tbPos.Name = "tbPos"
    Me.tbPos.ReadOnly = True
    Me.tbPos.Size = New System.Drawing.Size(120, 20)
    Me.tbPos.TabStop = False
    '
    'lblContext
    '
    Me.lblContext.AutoSize = True
    Me.lblContext.Location = New System.Drawing.Point(12, 45)
    Me.lblContext.Name = "lblContext"
    Me.lblContext.Text = "Context:"
    '
    'tbContext
    '
    Me.tbContext.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.tbContext.Location = New System.Drawing.Point(12, 62)
    Me.tbContext.Name = "tbContext"
    Me.tbContext.ReadOnly = True
    Me.tbContext.Size = New System.Drawing.Size(576, 100)
    Me.tbContext.TabStop = False
    '
    'lblMorphLemma
    '
    Me.lblMorphLemma.AutoSize = True
    Me.lblMorphLemma.Location = New System.Drawing.Point(12, 172)
    Me.lblMorphLemma.Name = "lblMorphLemma"
    Me.lblMorphLemma.Text = "Lemmas to choose from:"
    '
    'lboLemma
    '
    Me.lboLemma.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
    Me.lboLemma.Location = New System.Drawing.Point(12, 190)
    Me.lboLemma.Name = "lboLemma"
    Me.lboLemma.Size = New System.Drawing.Size(258, 160)
    Me.lboLemma.TabIndex = 1
    '
    'lblLemma
    '
    Me.lblLemma.AutoSize = True
    Me.lblLemma.Location = New System.Drawing.Point(290, 172)
    Me.lblLemma.Name = "lblLemma"
    Me.lblLemma.Text = "Lemma:"
    '
    'tbLemma
    '
    Me.tbLemma.Location = New System.Drawing.Point(290, 190)
    Me.tbLemma.Name = "tbLemma"
    Me.tbLemma.Size = New System.Drawing.Size(298, 20)
    Me.tbLemma.TabIndex = 0
    '
    'cmdOk
    '
    Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.cmdOk.Location = New System.Drawing.Point(290, 230)
    Me.cmdOk.Name = "cmdOk"
    Me.cmdOk.Size = New System.Drawing.Size(145, 25)
    Me.cmdOk.TabIndex = 2
    Me.cmdOk.Text = "&Accept the lemma"
    '
    'cmdSkip
    '
    Me.cmdSkip.DialogResult = System.Windows.Forms.DialogResult.Ignore
    Me.cmdSkip.Location = New System.Drawing.Point(443, 230)
    Me.cmdSkip.Name = "cmdSkip"
    Me.cmdSkip.Size = New System.Drawing.Size(145, 25)
    Me.cmdSkip.TabIndex = 3
    Me.cmdSkip.Text = "S&kip this word"
    '
    'cmdSaveStop
    '
    Me.cmdSaveStop.DialogResult = System.Windows.Forms.DialogResult.Yes
    Me.cmdSaveStop.Location = New System.Drawing.Point(290, 263)
    Me.cmdSaveStop.Name = "cmdSaveStop"
    Me.cmdSaveStop.Size = New System.Drawing.Size(145, 25)
    Me.cmdSaveStop.TabIndex = 4
    Me.cmdSaveStop.Text = "&Save and stop"
    '
    'cmdCancel
    '
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(443, 263)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(145, 25)
    Me.cmdCancel.TabIndex = 5
    Me.cmdCancel.Text = "&Cancel the run"
    '
    'frmLemmaAsk
    '
    Me.AcceptButton = Me.cmdOk
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(600, 362)
    Me.Controls.Add(Me.lblWord)
    Me.Controls.Add(Me.tbWord)
    Me.Controls.Add(Me.lblPos)
    Me.Controls.Add(Me.tbPos)
    Me.Controls.Add(Me.lblContext)
    Me.Controls.Add(Me.tbContext)
    Me.Controls.Add(Me.lblMorphLemma)
    Me.Controls.Add(Me.lboLemma)
    Me.Controls.Add(Me.lblLemma)
    Me.Controls.Add(Me.tbLemma)
    Me.Controls.Add(Me.cmdOk)
    Me.Controls.Add(Me.cmdSkip)
    Me.Controls.Add(Me.cmdSaveStop)
    Me.Controls.Add(Me.cmdCancel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmLemmaAsk"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Lemma of a word"
    Me.ResumeLayout(False)
    Me.PerformLayout()
  End Sub

  Friend WithEvents lblWord As System.Windows.Forms.Label
  Friend WithEvents tbWord As System.Windows.Forms.TextBox
  Friend WithEvents lblPos As System.Windows.Forms.Label
  Friend WithEvents tbPos As System.Windows.Forms.TextBox
  Friend WithEvents lblContext As System.Windows.Forms.Label
  Friend WithEvents tbContext As System.Windows.Forms.RichTextBox
  Friend WithEvents lblMorphLemma As System.Windows.Forms.Label
  Friend WithEvents lboLemma As System.Windows.Forms.ListBox
  Friend WithEvents lblLemma As System.Windows.Forms.Label
  Friend WithEvents tbLemma As System.Windows.Forms.TextBox
  Friend WithEvents cmdOk As System.Windows.Forms.Button
  Friend WithEvents cmdSkip As System.Windows.Forms.Button
  Friend WithEvents cmdSaveStop As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMorph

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
    Me.lblSentence = New System.Windows.Forms.Label()
    Me.tbSentence = New System.Windows.Forms.RichTextBox()
    Me.lblChoices = New System.Windows.Forms.Label()
    Me.lboChoices = New System.Windows.Forms.ListBox()
    Me.gbScope = New System.Windows.Forms.GroupBox()
    Me.rbFull = New System.Windows.Forms.RadioButton()
    Me.rbRestr = New System.Windows.Forms.RadioButton()
    Me.rbWord = New System.Windows.Forms.RadioButton()
    Me.tbFeat = New System.Windows.Forms.TextBox()
    Me.cmdOk = New System.Windows.Forms.Button()
    Me.cmdSkip = New System.Windows.Forms.Button()
    Me.cmdCancel = New System.Windows.Forms.Button()
    Me.gbScope.SuspendLayout()
    Me.SuspendLayout()
    '
    'lblSentence
    '
    Me.lblSentence.AutoSize = True
    Me.lblSentence.Location = New System.Drawing.Point(12, 12)
    Me.lblSentence.Name = "lblSentence"
    Me.lblSentence.Text = "Clause:"
    '
    'tbSentence
    '
    Me.tbSentence.Location = New System.Drawing.Point(12, 30)
    Me.tbSentence.Name = "tbSentence"
    Me.tbSentence.ReadOnly = True
    Me.tbSentence.Size = New System.Drawing.Size(576, 90)
    Me.tbSentence.TabStop = False
    '
    'lblChoices
    '
    Me.lblChoices.AutoSize = True
    Me.lblChoices.Location = New System.Drawing.Point(12, 130)
    Me.lblChoices.Name = "lblChoices"
    Me.lblChoices.Text = "Dictionary entries to choose from (lemma, features, parent, frequency):"
    '
    'lboChoices
    '
    Me.lboChoices.Location = New System.Drawing.Point(12, 148)
    Me.lboChoices.Name = "lboChoices"
    Me.lboChoices.Size = New System.Drawing.Size(576, 108)
    Me.lboChoices.TabIndex = 0
    '
    'gbScope
    '
    Me.gbScope.Controls.Add(Me.rbFull)
    Me.gbScope.Controls.Add(Me.rbRestr)
    Me.gbScope.Controls.Add(Me.rbWord)
    Me.gbScope.Controls.Add(Me.tbFeat)
    Me.gbScope.Location = New System.Drawing.Point(12, 266)
    Me.gbScope.Name = "gbScope"
    Me.gbScope.Size = New System.Drawing.Size(576, 100)
    Me.gbScope.TabIndex = 1
    Me.gbScope.TabStop = False
    '
    'rbFull
    '
    Me.rbFull.AutoSize = True
    Me.rbFull.Location = New System.Drawing.Point(10, 20)
    Me.rbFull.Name = "rbFull"
    Me.rbFull.TabIndex = 0
    Me.rbFull.Text = "&Full: always take the lemma and features of the entry"
    '
    'rbRestr
    '
    Me.rbRestr.AutoSize = True
    Me.rbRestr.Location = New System.Drawing.Point(10, 44)
    Me.rbRestr.Name = "rbRestr"
    Me.rbRestr.TabIndex = 1
    Me.rbRestr.Text = "&Restricted: always take the lemma only"
    '
    'rbWord
    '
    Me.rbWord.AutoSize = True
    Me.rbWord.Location = New System.Drawing.Point(10, 68)
    Me.rbWord.Name = "rbWord"
    Me.rbWord.TabIndex = 2
    Me.rbWord.Text = "This &word only, with the features:"
    '
    'tbFeat
    '
    Me.tbFeat.Location = New System.Drawing.Point(260, 66)
    Me.tbFeat.Name = "tbFeat"
    Me.tbFeat.Size = New System.Drawing.Size(306, 20)
    Me.tbFeat.TabIndex = 3
    '
    'cmdOk
    '
    Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.cmdOk.Location = New System.Drawing.Point(140, 376)
    Me.cmdOk.Name = "cmdOk"
    Me.cmdOk.Size = New System.Drawing.Size(145, 25)
    Me.cmdOk.TabIndex = 2
    Me.cmdOk.Text = "&Take this entry"
    '
    'cmdSkip
    '
    Me.cmdSkip.DialogResult = System.Windows.Forms.DialogResult.Ignore
    Me.cmdSkip.Location = New System.Drawing.Point(293, 376)
    Me.cmdSkip.Name = "cmdSkip"
    Me.cmdSkip.Size = New System.Drawing.Size(145, 25)
    Me.cmdSkip.TabIndex = 3
    Me.cmdSkip.Text = "S&kip this word"
    '
    'cmdCancel
    '
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(446, 376)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(145, 25)
    Me.cmdCancel.TabIndex = 4
    Me.cmdCancel.Text = "&Cancel the run"
    '
    'frmMorph
    '
    Me.AcceptButton = Me.cmdOk
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(600, 413)
    Me.Controls.Add(Me.lblSentence)
    Me.Controls.Add(Me.tbSentence)
    Me.Controls.Add(Me.lblChoices)
    Me.Controls.Add(Me.lboChoices)
    Me.Controls.Add(Me.gbScope)
    Me.Controls.Add(Me.cmdOk)
    Me.Controls.Add(Me.cmdSkip)
    Me.Controls.Add(Me.cmdCancel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmMorph"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Dictionary entry of a word"
    Me.gbScope.ResumeLayout(False)
    Me.gbScope.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()
  End Sub

  Friend WithEvents lblSentence As System.Windows.Forms.Label
  Friend WithEvents tbSentence As System.Windows.Forms.RichTextBox
  Friend WithEvents lblChoices As System.Windows.Forms.Label
  Friend WithEvents lboChoices As System.Windows.Forms.ListBox
  Friend WithEvents gbScope As System.Windows.Forms.GroupBox
  Friend WithEvents rbFull As System.Windows.Forms.RadioButton
  Friend WithEvents rbRestr As System.Windows.Forms.RadioButton
  Friend WithEvents rbWord As System.Windows.Forms.RadioButton
  Friend WithEvents tbFeat As System.Windows.Forms.TextBox
  Friend WithEvents cmdOk As System.Windows.Forms.Button
  Friend WithEvents cmdSkip As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class

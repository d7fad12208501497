<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmTagSync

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
    Me.lblLoc = New System.Windows.Forms.Label()
    Me.tbLoc = New System.Windows.Forms.TextBox()
    Me.lblOEfile = New System.Windows.Forms.Label()
    Me.tbOEfile = New System.Windows.Forms.TextBox()
    Me.lblHelp = New System.Windows.Forms.Label()
    Me.lblTagged = New System.Windows.Forms.Label()
    Me.lboTagged = New System.Windows.Forms.ListBox()
    Me.lblYcoe = New System.Windows.Forms.Label()
    Me.lboYcoe = New System.Windows.Forms.ListBox()
    Me.lblForest = New System.Windows.Forms.Label()
    Me.nudForest = New System.Windows.Forms.NumericUpDown()
    Me.cmdOk = New System.Windows.Forms.Button()
    Me.cmdSkipWord = New System.Windows.Forms.Button()
    Me.cmdSkipForest = New System.Windows.Forms.Button()
    Me.cmdGoto = New System.Windows.Forms.Button()
    Me.cmdStopFile = New System.Windows.Forms.Button()
    Me.cmdCancel = New System.Windows.Forms.Button()
    CType(Me.nudForest, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'lblLoc
    '
    Me.lblLoc.AutoSize = True
    Me.lblLoc.Location = New System.Drawing.Point(12, 15)
    Me.lblLoc.Name = "lblLoc"
    Me.lblLoc.Text = "Text:forest:"
    '
    'tbLoc
    '
    Me.tbLoc.Location = New System.Drawing.Point(110, 12)
    Me.tbLoc.Name = "tbLoc"
    Me.tbLoc.ReadOnly = True
    Me.tbLoc.Size = New System.Drawing.Size(250, 20)
    Me.tbLoc.TabStop = False
    '
    'lblOEfile
    '
    Me.lblOEfile.AutoSize = True
    Me.lblOEfile.Location = New System.Drawing.Point(380, 15)
    Me.lblOEfile.Name = "lblOEfile"
    Me.lblOEfile.Text = "Tagged file(s):"
    '
    'tbOEfile
    '
    Me.tbOEfile.Location = New System.Drawing.Point(480, 12)
    Me.tbOEfile.Name = "tbOEfile"
    Me.tbOEfile.ReadOnly = True
    Me.tbOEfile.Size = New System.Drawing.Size(208, 20)
    Me.tbOEfile.TabStop = False
    '
    'lblHelp
    '
    Me.lblHelp.Location = New System.Drawing.Point(12, 40)
    Me.lblHelp.Name = "lblHelp"
    Me.lblHelp.Size = New System.Drawing.Size(676, 30)
    Me.lblHelp.Text = "The word does not match. Select the tagged line of the highlighted leaf, or the leaf of the highlighted tagged line, and press Shift; or skip."
    '
    'lblTagged
    '
    Me.lblTagged.AutoSize = True
    Me.lblTagged.Location = New System.Drawing.Point(12, 75)
    Me.lblTagged.Name = "lblTagged"
    Me.lblTagged.Text = "Tagged corpus:"
    '
    'lboTagged
    '
    Me.lboTagged.Location = New System.Drawing.Point(12, 93)
    Me.lboTagged.Name = "lboTagged"
    Me.lboTagged.Size = New System.Drawing.Size(400, 303)
    Me.lboTagged.TabIndex = 0
    '
    'lblYcoe
    '
    Me.lblYcoe.AutoSize = True
    Me.lblYcoe.Location = New System.Drawing.Point(424, 75)
    Me.lblYcoe.Name = "lblYcoe"
    Me.lblYcoe.Text = "Leaves of the forest:"
    '
    'lboYcoe
    '
    Me.lboYcoe.Location = New System.Drawing.Point(424, 93)
    Me.lboYcoe.Name = "lboYcoe"
    Me.lboYcoe.Size = New System.Drawing.Size(264, 303)
    Me.lboYcoe.TabIndex = 1
    '
    'lblForest
    '
    Me.lblForest.AutoSize = True
    Me.lblForest.Location = New System.Drawing.Point(12, 408)
    Me.lblForest.Name = "lblForest"
    Me.lblForest.Text = "Forest to go to:"
    '
    'nudForest
    '
    Me.nudForest.Location = New System.Drawing.Point(110, 405)
    Me.nudForest.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
    Me.nudForest.Name = "nudForest"
    Me.nudForest.Size = New System.Drawing.Size(80, 20)
    Me.nudForest.TabIndex = 2
    '
    'cmdOk
    '
    Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.cmdOk.Location = New System.Drawing.Point(12, 437)
    Me.cmdOk.Name = "cmdOk"
    Me.cmdOk.Size = New System.Drawing.Size(106, 25)
    Me.cmdOk.TabIndex = 3
    Me.cmdOk.Text = "&Shift"
    '
    'cmdSkipWord
    '
    Me.cmdSkipWord.DialogResult = System.Windows.Forms.DialogResult.No
    Me.cmdSkipWord.Location = New System.Drawing.Point(124, 437)
    Me.cmdSkipWord.Name = "cmdSkipWord"
    Me.cmdSkipWord.Size = New System.Drawing.Size(106, 25)
    Me.cmdSkipWord.TabIndex = 4
    Me.cmdSkipWord.Text = "Skip &word"
    '
    'cmdSkipForest
    '
    Me.cmdSkipForest.DialogResult = System.Windows.Forms.DialogResult.Retry
    Me.cmdSkipForest.Location = New System.Drawing.Point(236, 437)
    Me.cmdSkipForest.Name = "cmdSkipForest"
    Me.cmdSkipForest.Size = New System.Drawing.Size(106, 25)
    Me.cmdSkipForest.TabIndex = 5
    Me.cmdSkipForest.Text = "Skip &forest"
    '
    'cmdGoto
    '
    Me.cmdGoto.DialogResult = System.Windows.Forms.DialogResult.Ignore
    Me.cmdGoto.Location = New System.Drawing.Point(348, 437)
    Me.cmdGoto.Name = "cmdGoto"
    Me.cmdGoto.Size = New System.Drawing.Size(106, 25)
    Me.cmdGoto.TabIndex = 6
    Me.cmdGoto.Text = "&Go to forest"
    '
    'cmdStopFile
    '
    Me.cmdStopFile.DialogResult = System.Windows.Forms.DialogResult.Abort
    Me.cmdStopFile.Location = New System.Drawing.Point(460, 437)
    Me.cmdStopFile.Name = "cmdStopFile"
    Me.cmdStopFile.Size = New System.Drawing.Size(116, 25)
    Me.cmdStopFile.TabIndex = 7
    Me.cmdStopFile.Text = "Stop &tagged file"
    '
    'cmdCancel
    '
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(582, 437)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(106, 25)
    Me.cmdCancel.TabIndex = 8
    Me.cmdCancel.Text = "&Cancel the run"
    '
    'frmTagSync
    '
    Me.AcceptButton = Me.cmdOk
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(700, 474)
    Me.Controls.Add(Me.lblLoc)
    Me.Controls.Add(Me.tbLoc)
    Me.Controls.Add(Me.lblOEfile)
    Me.Controls.Add(Me.tbOEfile)
    Me.Controls.Add(Me.lblHelp)
    Me.Controls.Add(Me.lblTagged)
    Me.Controls.Add(Me.lboTagged)
    Me.Controls.Add(Me.lblYcoe)
    Me.Controls.Add(Me.lboYcoe)
    Me.Controls.Add(Me.lblForest)
    Me.Controls.Add(Me.nudForest)
    Me.Controls.Add(Me.cmdOk)
    Me.Controls.Add(Me.cmdSkipWord)
    Me.Controls.Add(Me.cmdSkipForest)
    Me.Controls.Add(Me.cmdGoto)
    Me.Controls.Add(Me.cmdStopFile)
    Me.Controls.Add(Me.cmdCancel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmTagSync"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Align with the tagged corpus"
    CType(Me.nudForest, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()
  End Sub

  Friend WithEvents lblLoc As System.Windows.Forms.Label
  Friend WithEvents tbLoc As System.Windows.Forms.TextBox
  Friend WithEvents lblOEfile As System.Windows.Forms.Label
  Friend WithEvents tbOEfile As System.Windows.Forms.TextBox
  Friend WithEvents lblHelp As System.Windows.Forms.Label
  Friend WithEvents lblTagged As System.Windows.Forms.Label
  Friend WithEvents lboTagged As System.Windows.Forms.ListBox
  Friend WithEvents lblYcoe As System.Windows.Forms.Label
  Friend WithEvents lboYcoe As System.Windows.Forms.ListBox
  Friend WithEvents lblForest As System.Windows.Forms.Label
  Friend WithEvents nudForest As System.Windows.Forms.NumericUpDown
  Friend WithEvents cmdOk As System.Windows.Forms.Button
  Friend WithEvents cmdSkipWord As System.Windows.Forms.Button
  Friend WithEvents cmdSkipForest As System.Windows.Forms.Button
  Friend WithEvents cmdGoto As System.Windows.Forms.Button
  Friend WithEvents cmdStopFile As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPeriod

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
    Me.lblFile = New System.Windows.Forms.Label()
    Me.tbFile = New System.Windows.Forms.TextBox()
    Me.lblPeriod = New System.Windows.Forms.Label()
    Me.cboPeriod = New System.Windows.Forms.ComboBox()
    Me.cmdOk = New System.Windows.Forms.Button()
    Me.cmdCancel = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'lblFile
    '
    Me.lblFile.AutoSize = True
    Me.lblFile.Location = New System.Drawing.Point(12, 15)
    Me.lblFile.Name = "lblFile"
    Me.lblFile.Text = "Text:"
    '
    'tbFile
    '
    Me.tbFile.Location = New System.Drawing.Point(70, 12)
    Me.tbFile.Name = "tbFile"
    Me.tbFile.ReadOnly = True
    Me.tbFile.Size = New System.Drawing.Size(418, 20)
    Me.tbFile.TabStop = False
    '
    'lblPeriod
    '
    Me.lblPeriod.AutoSize = True
    Me.lblPeriod.Location = New System.Drawing.Point(12, 47)
    Me.lblPeriod.Name = "lblPeriod"
    Me.lblPeriod.Text = "Period:"
    '
    'cboPeriod
    '
    Me.cboPeriod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cboPeriod.Location = New System.Drawing.Point(70, 44)
    Me.cboPeriod.Name = "cboPeriod"
    Me.cboPeriod.Size = New System.Drawing.Size(418, 21)
    Me.cboPeriod.TabIndex = 0
    '
    'cmdOk
    '
    Me.cmdOk.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.cmdOk.Enabled = False
    Me.cmdOk.Location = New System.Drawing.Point(262, 80)
    Me.cmdOk.Name = "cmdOk"
    Me.cmdOk.Size = New System.Drawing.Size(110, 25)
    Me.cmdOk.TabIndex = 1
    Me.cmdOk.Text = "&OK"
    '
    'cmdCancel
    '
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(378, 80)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(110, 25)
    Me.cmdCancel.TabIndex = 2
    Me.cmdCancel.Text = "&Cancel"
    '
    'frmPeriod
    '
    Me.AcceptButton = Me.cmdOk
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(500, 117)
    Me.Controls.Add(Me.lblFile)
    Me.Controls.Add(Me.tbFile)
    Me.Controls.Add(Me.lblPeriod)
    Me.Controls.Add(Me.cboPeriod)
    Me.Controls.Add(Me.cmdOk)
    Me.Controls.Add(Me.cmdCancel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmPeriod"
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Period of a text"
    Me.ResumeLayout(False)
    Me.PerformLayout()
  End Sub

  Friend WithEvents lblFile As System.Windows.Forms.Label
  Friend WithEvents tbFile As System.Windows.Forms.TextBox
  Friend WithEvents lblPeriod As System.Windows.Forms.Label
  Friend WithEvents cboPeriod As System.Windows.Forms.ComboBox
  Friend WithEvents cmdOk As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class

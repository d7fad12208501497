' ----------------------------------------------------------------------------------------
' Name:   frmPeriod
' Goal:   Asks the user for the period of a text: FileName is the text shown, Period is
'           the name chosen from the period definitions (tdlPeriods); OK or Cancel closes it
' ----------------------------------------------------------------------------------------
Public Class frmPeriod
  Inherits Form

  Private lblFile As New Label
  Private cboPeriod As New ComboBox
  Private cmdOk As New Button
  Private cmdCancel As New Button
  Private strFileName As String = ""

  Public Sub New()
    lblFile.SetBounds(12, 12, 360, 36)
    cboPeriod.SetBounds(12, 52, 200, 21)
    cboPeriod.DropDownStyle = ComboBoxStyle.DropDownList
    With cmdOk
      .Text = "OK"
      .DialogResult = DialogResult.OK
      .SetBounds(216, 84, 75, 25)
    End With
    With cmdCancel
      .Text = "Cancel"
      .DialogResult = DialogResult.Cancel
      .SetBounds(297, 84, 75, 25)
    End With
    Me.Controls.AddRange(New Control() {lblFile, cboPeriod, cmdOk, cmdCancel})
    Me.AcceptButton = cmdOk
    Me.CancelButton = cmdCancel
    Me.ClientSize = New Size(384, 120)
    Me.FormBorderStyle = FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.ShowInTaskbar = False
    Me.StartPosition = FormStartPosition.CenterParent
    Me.Text = "Period"
  End Sub

  ' The periods are those of the period definitions as they are when the form shows
  Protected Overrides Sub OnLoad(ByVal e As EventArgs)
    MyBase.OnLoad(e)
    cboPeriod.Items.Clear()
    If (modMain.tdlPeriods IsNot Nothing) Then
      For Each dtrThis As DataRow In modMain.tdlPeriods.Tables("Period").Select("", "PeriodId ASC")
        cboPeriod.Items.Add(dtrThis.Item("Name").ToString)
      Next
    End If
    If (cboPeriod.Items.Count > 0) Then cboPeriod.SelectedIndex = 0
  End Sub

  Public Property FileName() As String
    Get
      Return strFileName
    End Get
    Set(ByVal value As String)
      strFileName = value
      lblFile.Text = "Which period does this text belong to?" & vbCrLf & IO.Path.GetFileName(value)
    End Set
  End Property

  Public Property Period() As String
    Get
      Return If(cboPeriod.SelectedItem, "").ToString
    End Get
    Set(ByVal value As String)
      cboPeriod.SelectedItem = value
    End Set
  End Property

End Class

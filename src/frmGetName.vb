' ----------------------------------------------------------------------------------------
' Name:   frmGetName
' Goal:   Asks the user for a name or value: the question is the Text of the form (also
'           shown above the answer box), DefaultValue fills the box, ElementName is the
'           answer; OK or Cancel closes it
' ----------------------------------------------------------------------------------------
Public Class frmGetName
  Inherits Form

  Private lblQuestion As New Label
  Private tbAnswer As New TextBox
  Private cmdOk As New Button
  Private cmdCancel As New Button
  Private strDefault As String = ""

  Public Sub New()
    lblQuestion.SetBounds(12, 12, 360, 36)
    tbAnswer.SetBounds(12, 52, 360, 20)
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
    Me.Controls.AddRange(New Control() {lblQuestion, tbAnswer, cmdOk, cmdCancel})
    Me.AcceptButton = cmdOk
    Me.CancelButton = cmdCancel
    Me.ClientSize = New Size(384, 120)
    Me.FormBorderStyle = FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.ShowInTaskbar = False
    Me.StartPosition = FormStartPosition.CenterParent
  End Sub

  ' The question may be longer than the title bar shows
  Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
    MyBase.OnTextChanged(e)
    lblQuestion.Text = Me.Text
  End Sub

  ' The answer box starts with the whole default value selected
  Protected Overrides Sub OnShown(ByVal e As EventArgs)
    MyBase.OnShown(e)
    tbAnswer.SelectAll()
    tbAnswer.Focus()
  End Sub

  Public Property DefaultValue() As String
    Get
      Return strDefault
    End Get
    Set(ByVal value As String)
      strDefault = value
      tbAnswer.Text = value
    End Set
  End Property

  Public Property ElementName() As String
    Get
      Return tbAnswer.Text
    End Get
    Set(ByVal value As String)
      tbAnswer.Text = value
    End Set
  End Property

End Class

' ----------------------------------------------------------------------------------------
' Name:   frmMorph
' Goal:   Lets the user choose among the candidate dictionary rows of a word
' ----------------------------------------------------------------------------------------
Public Class frmMorph
  Inherits Form

  Private strSentenceHtml As String = ""  ' The clause as HTML, as it was given
  Private arRowsNow() As DataRow          ' The candidate rows shown

  ' The clause as HTML; it is shown as plain text, the words of the node (bold) in brackets
  Public Property Sentence() As String
    Get
      Return strSentenceHtml
    End Get
    Set(ByVal value As String)
      strSentenceHtml = value
      tbSentence.Text = HtmlToText(value)
    End Set
  End Property

  ' The candidate rows (MorphDict Morph rows: l, f, Label, Freq), the first one chosen; the
  '   question of the scope is not asked until AskScope
  Public Sub SetChoices(ByRef arRows() As DataRow)
    arRowsNow = arRows
    lboChoices.Items.Clear()
    For Each dtrThis As DataRow In arRows
      lboChoices.Items.Add(dtrThis("l").ToString & "   [" & dtrThis("f").ToString & "]   (under " &
                           dtrThis("Label").ToString & ", " & dtrThis("Freq").ToString & "x)")
    Next
    If (lboChoices.Items.Count > 0) Then lboChoices.SelectedIndex = 0
    ShowScope(False)
  End Sub

  ' The index of the row chosen, -1 for none
  Public Property Choice() As Integer
    Get
      Return lboChoices.SelectedIndex
    End Get
    Set(ByVal value As Integer)
      lboChoices.SelectedIndex = value
    End Set
  End Property

  ' Ask also what goes for tag strPos under a parent strLabel: the entries of strVern are
  '   under other parents only
  Public Sub AskScope(ByVal strVern As String, ByVal strPos As String, ByVal strLabel As String)
    gbScope.Text = "[" & strVern & "] is in the dictionary under other parents only. For tag " & strPos & " under " & strLabel & ":"
    rbWord.Checked = True
    ShowScope(True)
  End Sub

  ' The scope chosen: "full", "restr" or "word"
  Public Property Scope() As String
    Get
      If (rbFull.Checked) Then Return "full"
      If (rbRestr.Checked) Then Return "restr"
      Return "word"
    End Get
    Set(ByVal value As String)
      rbFull.Checked = (value = "full")
      rbRestr.Checked = (value = "restr")
      rbWord.Checked = (value <> "full") AndAlso (value <> "restr")
    End Set
  End Property

  ' The features of this word only (scope "word"): those of the row chosen, as the user left them
  Public Property Feat() As String
    Get
      Return tbFeat.Text.Trim()
    End Get
    Set(ByVal value As String)
      tbFeat.Text = value
    End Set
  End Property

  ' Show or hide the question of the scope, the buttons below what is shown
  Private Sub ShowScope(ByVal bShow As Boolean)
    Dim intTop As Integer = If(bShow, gbScope.Bottom, lboChoices.Bottom) + 10

    gbScope.Visible = bShow
    cmdOk.Top = intTop : cmdSkip.Top = intTop : cmdCancel.Top = intTop
    Me.ClientSize = New Size(Me.ClientSize.Width, intTop + cmdOk.Height + 12)
  End Sub

  Private Sub lboChoices_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lboChoices.SelectedIndexChanged
    If (lboChoices.SelectedIndex >= 0) AndAlso (arRowsNow IsNot Nothing) Then tbFeat.Text = arRowsNow(lboChoices.SelectedIndex)("f").ToString
  End Sub

  Private Sub lboChoices_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lboChoices.DoubleClick
    If (lboChoices.SelectedIndex >= 0) Then Me.DialogResult = DialogResult.OK
  End Sub

  Private Sub rbWord_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rbWord.CheckedChanged
    tbFeat.Enabled = rbWord.Checked
  End Sub

  Private Sub frmMorph_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
    lboChoices.Focus()
  End Sub
End Class

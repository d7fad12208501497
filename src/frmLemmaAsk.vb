' ----------------------------------------------------------------------------------------
' Name:   frmLemmaAsk
' Goal:   Asks the user for the lemma of a word in its context
' ----------------------------------------------------------------------------------------
Public Class frmLemmaAsk
  Inherits Form

  Private strContextHtml As String = ""  ' The clause as HTML, as it was given

  ' The word asked about; giving a new word starts a new question (no lemma, no choices)
  Public Property Word() As String
    Get
      Return tbWord.Text
    End Get
    Set(ByVal value As String)
      tbWord.Text = value
      tbLemma.Text = ""
      lboLemma.Items.Clear()
    End Set
  End Property

  Public Property Pos() As String
    Get
      Return tbPos.Text
    End Get
    Set(ByVal value As String)
      tbPos.Text = value
    End Set
  End Property

  ' The clause as HTML; it is shown as plain text, the words of the node (bold) in brackets
  Public Property Context() As String
    Get
      Return strContextHtml
    End Get
    Set(ByVal value As String)
      strContextHtml = value
      tbContext.Text = HtmlToText(value)
    End Set
  End Property

  ' The lemmas to choose from
  Public Property MorphLemma() As String()
    Get
      Return lboLemma.Items.Cast(Of String).ToArray()
    End Get
    Set(ByVal value As String())
      lboLemma.Items.Clear()
      For Each strLemma As String In value
        If (strLemma <> "") Then lboLemma.Items.Add(strLemma)
      Next
    End Set
  End Property

  ' The lemma the user gives
  Public Property Lemma() As String
    Get
      Return tbLemma.Text.Trim()
    End Get
    Set(ByVal value As String)
      tbLemma.Text = value
    End Set
  End Property

  Private Sub lboLemma_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lboLemma.SelectedIndexChanged
    If (lboLemma.SelectedItem IsNot Nothing) Then tbLemma.Text = lboLemma.SelectedItem.ToString
  End Sub

  Private Sub lboLemma_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lboLemma.DoubleClick
    If (lboLemma.SelectedItem IsNot Nothing) Then Me.DialogResult = DialogResult.OK
  End Sub

  Private Sub frmLemmaAsk_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
    tbLemma.Focus()
  End Sub
End Class

' ----------------------------------------------------------------------------------------
' Name:   frmAnimacy
' Goal:   Asks the user for the animacy of a chain: Chain is the chain as HTML (shown as
'           plain text), Percentage the share of the chains done, Animacy the answer (a or
'           i). OK takes the answer, Skip (Ignore) leaves the chain, Cancel stops the run.
' ----------------------------------------------------------------------------------------
Public Class frmAnimacy
  Inherits Form

  Private lblChain As New Label
  Private tbChain As New RichTextBox
  Private lblPercentage As New Label
  Private rbAnimate As New RadioButton
  Private rbInanimate As New RadioButton
  Private cmdOk As New Button
  Private cmdSkip As New Button
  Private cmdCancel As New Button
  Private strChainHtml As String = ""   ' The chain as HTML, as it was given
  Private intPercentage As Integer = 0

  Public Sub New()
    ' The size comes first, since the anchors keep the distances to the edges it gives
    Me.ClientSize = New Size(584, 349)
    lblChain.SetBounds(12, 9, 300, 16)
    lblChain.Text = "Chain:"
    With tbChain
      .SetBounds(12, 28, 560, 220)
      .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
      .ReadOnly = True
      .TabStop = False
    End With
    With lblPercentage
      .SetBounds(12, 258, 200, 16)
      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
    End With
    With rbAnimate
      .Text = "&Animate (a)"
      .SetBounds(12, 282, 120, 20)
      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
    End With
    With rbInanimate
      .Text = "&Inanimate (i)"
      .SetBounds(140, 282, 120, 20)
      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
    End With
    With cmdOk
      .Text = "OK"
      .DialogResult = DialogResult.OK
      .Enabled = False
      .SetBounds(335, 312, 75, 25)
      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    End With
    With cmdSkip
      .Text = "&Skip"
      .DialogResult = DialogResult.Ignore
      .SetBounds(416, 312, 75, 25)
      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    End With
    With cmdCancel
      .Text = "Cancel"
      .DialogResult = DialogResult.Cancel
      .SetBounds(497, 312, 75, 25)
      .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    End With
    AddHandler rbAnimate.CheckedChanged, AddressOf Choice_Changed
    AddHandler rbInanimate.CheckedChanged, AddressOf Choice_Changed
    Me.Controls.AddRange(New Control() {lblChain, tbChain, lblPercentage, rbAnimate, rbInanimate, cmdOk, cmdSkip, cmdCancel})
    Me.AcceptButton = cmdOk
    Me.CancelButton = cmdCancel
    Me.MinimumSize = New Size(400, 260)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.ShowInTaskbar = False
    Me.StartPosition = FormStartPosition.CenterParent
    Me.Text = "Animacy of the chain"
  End Sub

  ' The chain as HTML; giving a new chain starts a new question (no answer yet)
  Public Property Chain() As String
    Get
      Return strChainHtml
    End Get
    Set(ByVal value As String)
      strChainHtml = value
      tbChain.Text = HtmlToText(value)
      Animacy = ""
    End Set
  End Property

  ' The share of the chains done, in percent
  Public Property Percentage() As Integer
    Get
      Return intPercentage
    End Get
    Set(ByVal value As Integer)
      intPercentage = value
      lblPercentage.Text = "Chains done: " & value & "%"
    End Set
  End Property

  ' The answer: a (animate), i (inanimate) or "" (none chosen)
  Public Property Animacy() As String
    Get
      If rbAnimate.Checked Then Return "a"
      If rbInanimate.Checked Then Return "i"
      Return ""
    End Get
    Set(ByVal value As String)
      rbAnimate.Checked = (value = "a")
      rbInanimate.Checked = (value = "i")
      cmdOk.Enabled = (Animacy <> "")
    End Set
  End Property

  Private Sub Choice_Changed(ByVal sender As Object, ByVal e As EventArgs)
    cmdOk.Enabled = (Animacy <> "")
  End Sub

End Class

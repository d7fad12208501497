' ----------------------------------------------------------------------------------------
' Name:   frmTagSync
' Goal:   Shows the tagged corpus tokens beside the leaves of a forest so that the user can realign them
'           Buttons: Shift (OK: take the selected line/leaf), Skip word (No), Skip forest (Retry),
'           Go to forest (Ignore: go on at forest ForestId), Stop tagged file (Abort), Cancel
' ----------------------------------------------------------------------------------------
Public Class frmTagSync
  Inherits Form

  Private intTagFirst As Integer = 0    ' Index in the tagged lines of the first line shown
  Private intTagCurrent As Integer = 0  ' Index in the tagged lines of the current tag
  Private intYcoeCurrent As Integer = 0 ' Index of the leaf that did not match

  ' Show the tagged lines from [intStart] (the tag of the forest's first leaf) on, up to
  '   [intCount] words (lines other than _bos/_eos) past the current tag [intCurrent], with
  '   the current tag selected
  Public Sub OEtagged(ByRef arTagged() As String, ByVal intStart As Integer, ByVal intCount As Integer, ByVal intCurrent As Integer)
    Dim intI As Integer
    Dim intWords As Integer = 0

    lboTagged.Items.Clear()
    intTagFirst = Math.Max(0, intStart)
    intTagCurrent = intCurrent
    intI = intTagFirst
    Do While intI < arTagged.Length AndAlso (intI <= intCurrent OrElse intWords < intCount)
      lboTagged.Items.Add(If(arTagged(intI), ""))
      If intI > intCurrent AndAlso Strings.Left(arTagged(intI), 1) <> "_" AndAlso arTagged(intI) <> "" Then intWords += 1
      intI += 1
    Loop
    OEtagOffset = 0
  End Sub

  ' Show the leaves of the forest, with leaf [intLeaf] selected
  Public Sub YCOE(ByRef ndxList As System.Xml.XmlNodeList, ByVal intLeaf As Integer)
    Dim intI As Integer

    lboYcoe.Items.Clear()
    intYcoeCurrent = intLeaf
    For intI = 0 To ndxList.Count - 1
      lboYcoe.Items.Add(ndxList(intI).Attributes("Text").Value & "  [" & ndxList(intI).ParentNode.Attributes("Label").Value & "]")
    Next intI
    YcoeOffset = 0
  End Sub

  ' The location as "file:forestId"; the forest to go to starts as this forest
  Public Property LocShow() As String
    Get
      Return tbLoc.Text
    End Get
    Set(ByVal value As String)
      Dim strId As String = Mid(value, InStrRev(value, ":") + 1)

      tbLoc.Text = value
      If IsNumeric(strId) Then ForestId = CInt(strId)
    End Set
  End Property

  ' The tagged file(s) in use, separated by ";"
  Public Property OEfile() As String
    Get
      Return tbOEfile.Text
    End Get
    Set(ByVal value As String)
      tbOEfile.Text = value
    End Set
  End Property

  ' The forest to go on with (Go to forest)
  Public Property ForestId() As Integer
    Get
      Return CInt(nudForest.Value)
    End Get
    Set(ByVal value As Integer)
      nudForest.Value = Math.Max(nudForest.Minimum, Math.Min(nudForest.Maximum, value))
    End Set
  End Property

  ' The selected tagged line, counted from the current tag (0 = no shift)
  Public Property OEtagOffset() As Integer
    Get
      If lboTagged.SelectedIndex < 0 Then Return 0
      Return intTagFirst + lboTagged.SelectedIndex - intTagCurrent
    End Get
    Set(ByVal value As Integer)
      Dim intSel As Integer = intTagCurrent + value - intTagFirst

      If intSel >= 0 AndAlso intSel < lboTagged.Items.Count Then lboTagged.SelectedIndex = intSel Else lboTagged.SelectedIndex = -1
    End Set
  End Property

  ' The selected leaf, counted from the leaf that did not match (0 = no shift)
  Public Property YcoeOffset() As Integer
    Get
      If lboYcoe.SelectedIndex < 0 Then Return 0
      Return lboYcoe.SelectedIndex - intYcoeCurrent
    End Get
    Set(ByVal value As Integer)
      Dim intSel As Integer = intYcoeCurrent + value

      If intSel >= 0 AndAlso intSel < lboYcoe.Items.Count Then lboYcoe.SelectedIndex = intSel Else lboYcoe.SelectedIndex = -1
    End Set
  End Property

End Class

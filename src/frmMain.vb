Imports System.IO
Imports System.Xml

Public Class frmMain
  ' ==========================================================================================
  ' Name:     frmMain
  ' Goal:     The main window: the menus for each job, the text editor, the tree, the report
  '             and error pages, the log boxes and the status bar
  ' ==========================================================================================

  Private Sub frmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    modUtil.InitSettings()
  End Sub

  Private Sub mnuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileExit.Click
    Me.Close()
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   SetDirty
  ' Goal:   Mark the open text as changed (or saved): the title shows a "*" while it is
  ' ------------------------------------------------------------------------------------
  Public Sub SetDirty(ByVal bDirty As Boolean)
    bEdtDirty = bDirty
    Me.Text = "Cesax" & If(strCurrentFile = "", "", " - " & Path.GetFileName(strCurrentFile)) & If(bDirty, " *", "")
  End Sub

  Public Function LoadPsdx(ByVal strFile As String, ByVal bShow As Boolean, ByVal intSection As Integer) As Boolean
    Throw New NotImplementedException()
  End Function

  Public Sub CheckRecent()
    Throw New NotImplementedException()
  End Sub

  Public Sub GotoTransLine(ByVal intLine As Integer)
    Throw New NotImplementedException()
  End Sub

  Public Sub SectionText(ByVal strText As String)
    Throw New NotImplementedException()
  End Sub

  Public Sub litTreeKey(ByVal e As KeyEventArgs)
    Throw New NotImplementedException()
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   ChainsReady
  ' Goal:   The chain jobs work on the open text: make its chains (tdlRefChain) when they
  '           are not there yet or [bRenew] asks for it
  ' ------------------------------------------------------------------------------------
  Private Function ChainsReady(ByVal bRenew As Boolean) As Boolean
    If (pdxCurrentFile Is Nothing) OrElse (strCurrentFile = "") Then
      Status("Open a text first")
      Return False
    End If
    If (Not bRenew) AndAlso (tdlRefChain IsNot Nothing) AndAlso
       (GetTableSetting(tdlRefChain, "File", "") = strCurrentFile) Then Return True
    Return RefChainMake(strCurrentFile)
  End Function

  Private Sub mnuChainsReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsReport.Click
    Dim colHtml As New StringColl

    If (ChainsReady(True)) AndAlso (RefListHTML(colHtml, tdlRefChain)) Then
      wbReport.DocumentText = colHtml.Text
      TabControl1.SelectedTab = tpReport
    End If
  End Sub

  Private Sub mnuChainsSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsSave.Click
    If (ChainsReady(False)) Then RefChainSave()
  End Sub

  Private Sub mnuChainsText_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsText.Click
    Dim strChain As String

    If (Not ChainsReady(False)) Then Return
    strChain = GetName("Which chain (number)?", "1")
    If (Not IsNumeric(strChain)) Then Return
    Logging("Chain " & strChain & ":" & vbCrLf & GetRefChain(CInt(strChain)), False)
    TabControl1.SelectedTab = tpLog
  End Sub

  Private Sub mnuChainsSummary_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsSummary.Click
    Dim strHtml As String

    With OpenFileDialog1
      .Title = "Texts for the summary of chains"
      .Filter = "Texts (*.psdx)|*.psdx"
      .FileName = ""
      .Multiselect = True
      If (.ShowDialog() <> DialogResult.OK) Then .Multiselect = False : Return
      .Multiselect = False
      strHtml = RefListSummary(.FileNames)
    End With
    If (strHtml <> "") Then
      wbReport.DocumentText = strHtml
      TabControl1.SelectedTab = tpReport
    End If
  End Sub

  Private Sub mnuChainsOverlap_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsOverlap.Click
    Dim bAuto As Boolean

    ' The check looks at the chains as the text has them now
    If (Not ChainsReady(True)) Then Return
    Select Case MsgBox("Link the overlapping chains automatically?" & vbCrLf &
                       "(No: select the next overlap, to resolve it by hand)", MsgBoxStyle.YesNoCancel, "Overlap")
      Case MsgBoxResult.Yes : bAuto = True
      Case MsgBoxResult.No : bAuto = False
      Case Else : Return
    End Select
    If (Not CheckOverlap(bAuto)) Then Return
    If (bAuto) Then
      ' The links changed, so the chains are made anew by the next job
      tdlRefChain = Nothing
      Status("The overlapping chains are linked")
    End If
  End Sub

  Private Sub mnuChainsAnimacy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChainsAnimacy.Click
    Dim strChain As String
    Dim strAnim As String

    If (Not ChainsReady(False)) Then Return
    strChain = GetName("Which chain (number)?", "1")
    If (Not IsNumeric(strChain)) Then Return
    strAnim = GetName("Animacy of chain " & strChain & ": a (animate), i (inanimate) or - (unknown)?", "a")
    bNeedSaving = False
    If (Not AnimacyPerculate(CInt(strChain), strAnim)) Then
      Status("The animacy is a, i or -")
    ElseIf (bNeedSaving) Then
      SetDirty(True)
      Status("Animacy " & strAnim & " is set along chain " & strChain)
    End If
  End Sub
End Class

Imports System.Windows.Forms
Imports Cesax

' Test helpers: each test gets its own, empty documents folder, and answers the message boxes
' of a job
Public Module TestEnv
  Public Function NewDocDir() As String
    modUtil.strDocDir = Path.Combine(Path.GetTempPath(), "cesax-test-" & Guid.NewGuid.ToString("N"))
    Return modUtil.GetDocDir()
  End Function

  ' Answer the message boxes the job shows, in turn, by clicking the button with that text
  Public Sub AnswerMessageBoxes(ByVal ParamArray arAnswer() As String)
    Dim intNext As Integer = 0
    Dim tmrAnswer As New Timer With {.Interval = 200}

    AddHandler tmrAnswer.Tick,
      Sub()
        If (intNext >= arAnswer.Length) Then tmrAnswer.Stop() : Exit Sub
        For Each frmOpen As Form In Application.OpenForms
          For Each ctlThis As Control In frmOpen.Controls
            If (TypeOf ctlThis Is Button) AndAlso (ctlThis.Text.Replace("&", "") = arAnswer(intNext)) Then
              intNext += 1
              CType(ctlThis, Button).PerformClick()
              Exit Sub
            End If
          Next
        Next
      End Sub
    tmrAnswer.Start()
  End Sub
End Module

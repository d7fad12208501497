Module modAux
  ' ------------------------------------------------------------------------------------
  ' Name:   Status
  ' Goal:   Show the message in the status bar, with the progress bar at [intPercent]
  '           (hidden when it is -1)
  ' ------------------------------------------------------------------------------------
  Public Sub Status(ByVal strMsg As String, Optional ByVal intPercent As Integer = -1)
    Try
      With frmMain
        .tslStatus.Text = strMsg
        If (intPercent < 0) Then
          .tspProgress.Visible = False
        Else
          .tspProgress.Value = Math.Min(100, intPercent)
          .tspProgress.Visible = True
        End If
        .StatusStrip1.Refresh()
      End With
    Catch ex As Exception
      HandleErr("modAux/Status error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
End Module

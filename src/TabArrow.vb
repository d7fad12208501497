''' <summary>
''' Tab control that, while the tab named "tpTree" is selected, claims arrow and Escape keys as
''' input keys and hands each key-down to frmMain.litTreeKey instead of the base handling; any other
''' tab behaves normally.
''' </summary>
Public Class TabArrow
    Inherits TabControl

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Try
            Select Case keyData
                Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Escape
                    ' Returning True makes WinForms deliver these keys to OnKeyDown rather than
                    ' using them to switch tabs.
                    If Me.SelectedTab.Name = "tpTree" Then Return True
            End Select

            Return MyBase.IsInputKey(keyData)
        Catch ex As Exception
            HandleErr("tabArrow/IsInputKey error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try

    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Try
            If Me.SelectedTab.Name = "tpTree" Then
                frmMain.litTreeKey(e)
            Else
                MyBase.OnKeyDown(e)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class

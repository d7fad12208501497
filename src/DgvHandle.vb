' ----------------------------------------------------------------------------------------
' Name:   DgvHandle
' Goal:   Handle of one of the program's DataGridView editors. modMain declares one per
'           editor; nothing in the program uses a member of it.
' ----------------------------------------------------------------------------------------
Public Class DgvHandle
End Class

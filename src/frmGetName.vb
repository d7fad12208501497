' ----------------------------------------------------------------------------------------
' Name:   frmGetName
' Goal:   Asks the user for a name or value
' ----------------------------------------------------------------------------------------
Public Class frmGetName
  Inherits Form

  Public Property DefaultValue() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property ElementName() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

End Class

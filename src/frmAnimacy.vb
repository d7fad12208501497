' ----------------------------------------------------------------------------------------
' Name:   frmAnimacy
' Goal:   Asks the user for the animacy of a chain
' ----------------------------------------------------------------------------------------
Public Class frmAnimacy
  Inherits Form

  Public Property Chain() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property Percentage() As Integer
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As Integer)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property Animacy() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

End Class

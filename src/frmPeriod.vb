' ----------------------------------------------------------------------------------------
' Name:   frmPeriod
' Goal:   Asks the user for the period of a text
' ----------------------------------------------------------------------------------------
Public Class frmPeriod
  Inherits Form

  Public Property FileName() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property Period() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

End Class

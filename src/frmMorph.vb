' ----------------------------------------------------------------------------------------
' Name:   frmMorph
' Goal:   Lets the user choose among the candidate dictionary rows of a word
' ----------------------------------------------------------------------------------------
Public Class frmMorph
  Inherits Form

  Public Property Sentence() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Sub SetChoices(ByRef arRows() As DataRow)
    Throw New NotImplementedException()
  End Sub

  Public Property Choice() As Integer
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As Integer)
      Throw New NotImplementedException()
    End Set
  End Property

End Class

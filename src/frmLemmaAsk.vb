' ----------------------------------------------------------------------------------------
' Name:   frmLemmaAsk
' Goal:   Asks the user for the lemma of a word in its context
' ----------------------------------------------------------------------------------------
Public Class frmLemmaAsk
  Inherits Form

  Public Property Word() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property Pos() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property Context() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property MorphLemma() As String()
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String())
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property Lemma() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

End Class

' ----------------------------------------------------------------------------------------
' Name:   frmTagSync
' Goal:   Shows the tagged corpus tokens beside the leaves of a forest so that the user can realign them
' ----------------------------------------------------------------------------------------
Public Class frmTagSync
  Inherits Form

  Public Sub OEtagged(ByRef arTagged() As String, ByVal intStart As Integer, ByVal intCount As Integer, ByVal intCurrent As Integer)
    Throw New NotImplementedException()
  End Sub

  Public Sub YCOE(ByRef ndxList As System.Xml.XmlNodeList, ByVal intLeaf As Integer)
    Throw New NotImplementedException()
  End Sub

  Public Property LocShow() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property OEfile() As String
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As String)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property ForestId() As Integer
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As Integer)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property OEtagOffset() As Integer
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As Integer)
      Throw New NotImplementedException()
    End Set
  End Property

  Public Property YcoeOffset() As Integer
    Get
      Throw New NotImplementedException()
    End Get
    Set(ByVal value As Integer)
      Throw New NotImplementedException()
    End Set
  End Property

End Class

' Stand-in for the maker's Lithium utility library, which is not to be had: NodeColl, a set of
' XML nodes, with only the members the program calls.
Imports System.Xml

Public Class NodeColl
  Private lstNode As New List(Of XmlNode)

  Public Sub AddUnique(ByVal ndxThis As XmlNode)
    If (Not lstNode.Contains(ndxThis)) Then lstNode.Add(ndxThis)
  End Sub

  Public Function Exists(ByVal ndxThis As XmlNode) As Boolean
    Return lstNode.Contains(ndxThis)
  End Function
End Class

Imports System.Xml

Module modEditor
  ' The text editor: sections, lines and the caret

  Public Function GetSectionLineNum(ByVal intPos As Integer, ByVal intLow As Integer, ByVal intHigh As Integer) As Integer
    Throw New NotImplementedException()
  End Function

  Public Function GetEdtLine() As Integer
    Throw New NotImplementedException()
  End Function

  Public Sub LineItalic(ByRef rtbThis As RichTextBox, ByVal intLine As Integer, ByVal bItalic As Boolean)
    Throw New NotImplementedException()
  End Sub

  Public Function GetForest(ByVal intLine As Integer) As XmlNode
    Throw New NotImplementedException()
  End Function

  Public Sub SectionCalculate()
    Throw New NotImplementedException()
  End Sub

  Public Function HasStartSection() As Boolean
    Throw New NotImplementedException()
  End Function

  Public Function AutoAddSections() As Boolean
    Throw New NotImplementedException()
  End Function

  Public Function AddStartSection() As Boolean
    Throw New NotImplementedException()
  End Function

  Public Sub SelectNode(ByRef ndxThis As XmlNode, ByVal strRole As String)
    Throw New NotImplementedException()
  End Sub
End Module

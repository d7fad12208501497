Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl

' ----------------------------------------------------------------------------------------
' Name:   CustomContext
' Goal:   XPath context that the program passes where an XmlNamespaceManager is taken, so
'           that its queries can call tb:matches(value, patterns) and tb:Like(value, patterns).
'           Both test the value against DoLike's "|"-separated Like patterns.
'           The prefix is bound to TREEBANK_EXTENSIONS by DoMainInit.
' ----------------------------------------------------------------------------------------
Public Class CustomContext
  Inherits XsltContext

  Public Sub New()
    MyBase.New(New NameTable)
  End Sub

  Public Overrides Function ResolveFunction(ByVal prefix As String, ByVal name As String,
                                            ByVal ArgTypes() As XPathResultType) As IXsltContextFunction
    If (LookupNamespace(prefix) = TREEBANK_EXTENSIONS) AndAlso (name = "matches" OrElse name = "Like") Then
      Return New LikeFunction
    End If
    Return Nothing
  End Function

  Public Overrides Function ResolveVariable(ByVal prefix As String, ByVal name As String) As IXsltContextVariable
    Return Nothing
  End Function

  Public Overrides ReadOnly Property Whitespace() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Function PreserveWhitespace(ByVal node As XPathNavigator) As Boolean
    Return True
  End Function

  Public Overrides Function CompareDocument(ByVal baseUri As String, ByVal nextbaseUri As String) As Integer
    Return 0
  End Function

  ' tb:matches and tb:Like: the first argument is a string or a node-set (its first node counts)
  Private Class LikeFunction
    Implements IXsltContextFunction

    Public ReadOnly Property ArgTypes() As XPathResultType() Implements IXsltContextFunction.ArgTypes
      Get
        Return New XPathResultType() {XPathResultType.Any, XPathResultType.String}
      End Get
    End Property

    Public ReadOnly Property Maxargs() As Integer Implements IXsltContextFunction.Maxargs
      Get
        Return 2
      End Get
    End Property

    Public ReadOnly Property Minargs() As Integer Implements IXsltContextFunction.Minargs
      Get
        Return 2
      End Get
    End Property

    Public ReadOnly Property ReturnType() As XPathResultType Implements IXsltContextFunction.ReturnType
      Get
        Return XPathResultType.Boolean
      End Get
    End Property

    Public Function Invoke(ByVal xsltContext As XsltContext, ByVal args() As Object,
                           ByVal docContext As XPathNavigator) As Object Implements IXsltContextFunction.Invoke
      Return DoLike(ArgText(args(0)), ArgText(args(1)))
    End Function

    Private Function ArgText(ByVal oArg As Object) As String
      If (TypeOf oArg Is XPathNodeIterator) Then
        Dim itThis As XPathNodeIterator = CType(oArg, XPathNodeIterator)
        If (itThis.MoveNext()) Then Return itThis.Current.Value
        Return ""
      End If
      Return Convert.ToString(oArg)
    End Function
  End Class
End Class

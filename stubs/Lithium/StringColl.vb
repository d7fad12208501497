' Stand-in for the maker's Lithium utility library, which is not to be had: StringColl, a list of
' item/example string pairs, with only the members the program calls.
Imports System.IO
Imports System.Text

Public Class StringColl
  Private lstItem As New List(Of String)
  Private lstExmp As New List(Of String)

  ' Add one item with its example; Integer or DataRow cells come in as Object
  Public Sub Add(ByVal oItem As Object, Optional ByVal oExmp As Object = "")
    lstItem.Add(Convert.ToString(oItem))
    lstExmp.Add(Convert.ToString(oExmp))
  End Sub

  ' Add the item only when it is not there yet
  Public Sub AddUnique(ByVal oItem As Object, Optional ByVal oExmp As Object = "")
    If (Not Exists(oItem)) Then Add(oItem, oExmp)
  End Sub

  ' Add each part of a semicolon-separated list as an item
  Public Sub AddSemi(ByVal strSemi As String, Optional ByVal oExmp As Object = "")
    For Each strPart As String In Split(strSemi, ";")
      Add(strPart, oExmp)
    Next
  End Sub

  Public Sub Clear()
    lstItem.Clear()
    lstExmp.Clear()
  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return lstItem.Count
    End Get
  End Property

  Default Public Property Item(ByVal intI As Integer) As String
    Get
      Return lstItem(intI)
    End Get
    Set(ByVal value As String)
      lstItem(intI) = value
    End Set
  End Property

  Public Function Exmp(ByVal intI As Integer) As String
    Return lstExmp(intI)
  End Function

  Public Function Exists(ByVal oItem As Object) As Boolean
    Return lstItem.Contains(Convert.ToString(oItem))
  End Function

  Public Sub DelItem(ByVal intI As Integer)
    lstItem.RemoveAt(intI)
    lstExmp.RemoveAt(intI)
  End Sub

  ' The items, one per line
  Public ReadOnly Property Text() As String
    Get
      Return String.Join(vbCrLf, lstItem)
    End Get
  End Property

  ' The items, separated by semicolons
  Public ReadOnly Property Semi() As String
    Get
      Return String.Join(";", lstItem)
    End Get
  End Property

  ' An HTML page with one line per item, followed by its example (when there is one) after strSep
  Public Function Html(ByVal strSep As String) As String
    Dim sbThis As New StringBuilder("<html><body>" & vbCrLf)

    For intI As Integer = 0 To lstItem.Count - 1
      sbThis.Append(System.Net.WebUtility.HtmlEncode(lstItem(intI)))
      If (lstExmp(intI) <> "") Then sbThis.Append(" " & strSep & " " & System.Net.WebUtility.HtmlEncode(lstExmp(intI)))
      sbThis.Append("<br>" & vbCrLf)
    Next intI
    sbThis.Append("</body></html>")
    Return sbThis.ToString
  End Function

  ' Append the items to the file, each on a line of its own (LF)
  Public Sub Flush(ByVal strFile As String)
    Dim sbThis As New StringBuilder

    For Each strItem As String In lstItem
      sbThis.Append(strItem & vbLf)
    Next
    File.AppendAllText(strFile, sbThis.ToString, Encoding.UTF8)
  End Sub
End Class

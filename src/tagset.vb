' Loads tab-separated tag rules from a schema file when constructed and matches XML "eTree" nodes
' against them. The constructor files each rule into the full list and into a delete, "end" or
' "phrase" list. action gathers the node's Label, its first child's and first grandchild's label
' or lowercased leaf text, and its parent's label. It returns the first rule whose src equals the
' label and whose child, grandchild and parent patterns pass DoLike.
Imports System.IO
Imports System.Windows.Forms.Application
Imports System.Xml

Public Class tagset
    Private loc_strTagset As String = "tagset-stanford.txt"
    ''' <summary>
    ''' If this path does not exist, the constructor returns early and every list stays empty.
    ''' </summary>
    Private loc_strTagsetFile As String = SchemaPath(loc_strTagset)

    Private loc_lstTagset As New List(Of tagItem) ' includes delete, end nodes, ...
    Private loc_lstDelete As New List(Of tagItem)
    Private loc_lstNdEnd As New List(Of tagItem)
    Private loc_lstNdCns As New List(Of tagItem)

    Public Sub New()

        Try
            If File.Exists(loc_strTagsetFile) = False Then Exit Sub
            Dim arLines() As String = File.ReadAllLines(loc_strTagsetFile)
            ' Starting at 1 skips the file's first line.
            For I As Integer = 1 To arLines.Length - 1
                Dim t As New tagItem(arLines(I))
                ' Blank lines and lines with fewer than six fields leave src as Nothing, which VB
                ' treats as equal to "", so they are dropped here.
                If t.src = "" Then Continue For

                loc_lstTagset.Add(t)

                ' Delete rules stay in the full list but are not also filed by node type.
                If t.action = "delete" Then
                    loc_lstDelete.Add(t)
                    Continue For
                End If

                Select Case t.ndtype
                    Case "end"
                        loc_lstNdEnd.Add(t)
                    Case "phrase"
                        loc_lstNdCns.Add(t)
                End Select
            Next

        Catch ex As Exception
            HandleErr("tagset/New Error: ", ex)
        End Try
    End Sub
    Public Function action(ByRef ndThis As XmlNode) As tagItem

        Dim strSrc As String = ""
        Dim strChild As String = ""
        Dim strGrandChild As String = ""
        Dim strParent As String = ""

        Try

            ' Only "eTree" nodes are matched; every other name returns Nothing.
            Select Case ndThis.Name
                Case "forest", "eLeaf"
                    Return Nothing
                Case "eTree"
                    'go ahead
                Case Else
                    Return Nothing
            End Select

            ' current
            strSrc = ndThis.Attributes("Label").Value

            ' child
            Dim ndChild As XmlNode = ndThis.FirstChild
            If ndChild IsNot Nothing Then
                Select Case ndChild.Name
                    Case "eLeaf"
                        ' Leaf text is lowercased, while tree labels keep their case.
                        strChild = ndChild.Attributes("Text").Value.ToLower
                    Case "eTree"
                        strChild = ndChild.Attributes("Label").Value
                End Select
            End If

            ' grandchild
            Dim ndGrandChild As XmlNode = Nothing
            ' The grandchild is taken only along the first-child chain.
            If ndChild IsNot Nothing Then ndGrandChild = ndChild.FirstChild
            If ndGrandChild IsNot Nothing Then
                Select Case ndGrandChild.Name
                    Case "eLeaf"
                        strGrandChild = ndGrandChild.Attributes("Text").Value.ToLower
                    Case "eTree"
                        strGrandChild = ndGrandChild.Attributes("Label").Value
                End Select
            End If

            ' parent
            Dim ndParent As XmlNode = ndThis.ParentNode
            ' A parent that is not an "eTree", such as the "forest" root, leaves strParent empty.
            If ndParent IsNot Nothing Then
                Select Case ndParent.Name
                    Case "eTree"
                        strParent = ndParent.Attributes("Label").Value
                End Select
            End If

            ' The first matching rule in file order wins, so earlier lines take priority.
            For Each t As tagItem In loc_lstTagset
                ' This parses as (t.src = strSrc) = False, skipping rules for other labels.
                If t.src = strSrc = False Then Continue For

                Dim doAction As Boolean = True

                If t.child <> "" Then
                    ' An empty rule field means no constraint, while a non-empty one fails when
                    ' the node has no such child.
                    If strChild = "" OrElse DoLike(strChild, t.child) = False Then doAction = False
                End If
                If t.grandchild <> "" Then
                    If strGrandChild = "" OrElse DoLike(strGrandChild, t.grandchild) = False Then doAction = False
                End If
                If doAction Then
                    If t.parent <> "" Then
                        If strParent = "" Then
                            ' A parent pattern of "null" matches only a node without an eTree
                            ' parent. For example, a top eTree under "forest" has strParent "", so
                            ' that rule still applies.
                            If t.parent <> "null" Then doAction = False
                        ElseIf DoLike(strParent, t.parent) = False Then
                            doAction = False
                        End If
                    End If
                End If

                If doAction Then Return t


            Next

            Return Nothing
        Catch ex As Exception
            HandleErr("tagset/action: ", ex)
            Return Nothing
        End Try

    End Function

    Public Class tagItem
        Public src As String
        Public ndtype As String
        Public action As String
        Public dst As String
        Public child As String
        Public grandchild As String
        Public parent As String
        Public Sub New(sLine As String)
            Try

                sLine = Trim(sLine)
                If sLine = "" Then Exit Sub
                ' Trim strips only spaces, so empty trailing tab fields survive and count toward
                ' the six required.
                Dim arTabs() As String = sLine.Split(vbTab.ToCharArray)
                If arTabs.Length >= 6 Then
                    src = arTabs(0)
                    ndtype = arTabs(1)
                    action = arTabs(2)
                    dst = arTabs(3)
                    child = arTabs(4)
                    grandchild = arTabs(5)
                    ' The optional seventh field defaults to "", meaning any parent.
                    If arTabs.Length >= 7 Then parent = arTabs(6) Else parent = ""

                End If
            Catch ex As Exception
                HandleErr("tagItem/New error: ", ex)
            End Try
        End Sub

    End Class
End Class

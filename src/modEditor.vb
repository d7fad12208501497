Imports System.IO
Imports System.Xml

Module modEditor
  ' The text editor: sections, lines and the caret

  ' ------------------------------------------------------------------------------------
  ' Name:   GetSectionLineNum
  ' Goal:   The line of the shown section that holds character position [intPos]: the
  '           highest index in arLeft(intLow..intHigh) whose line start is not beyond it
  ' ------------------------------------------------------------------------------------
  Public Function GetSectionLineNum(ByVal intPos As Integer, ByVal intLow As Integer, ByVal intHigh As Integer) As Integer
    Dim intMid As Integer

    Try
      If (arLeft Is Nothing) OrElse (intPos <= arLeft(intLow)) Then Return intLow
      ' Binary search: arLeft(intLow) <= intPos holds all the way
      Do While intLow < intHigh
        intMid = (intLow + intHigh + 1) \ 2
        If arLeft(intMid) <= intPos Then
          intLow = intMid
        Else
          intHigh = intMid - 1
        End If
      Loop
      Return intLow
    Catch ex As Exception
      HandleErr("modEditor/GetSectionLineNum error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return 0
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetEdtLine
  ' Goal:   The line of the caret in the editor, counted from 0 within the shown section;
  '           -1 when no section is shown
  ' ------------------------------------------------------------------------------------
  Public Function GetEdtLine() As Integer
    Dim intLine As Integer = 0

    Try
      If (arLeft Is Nothing) OrElse (intSectSize <= 0) Then Return -1
      If Not GetRtfLineNumber(frmMain.tbEdtMain, frmMain.tbEdtMain.SelectionStart, intLine) Then Return -1
      ' The caret after the last character still belongs to the last line
      Return Math.Max(0, Math.Min(intLine, intSectSize - 1))
    Catch ex As Exception
      HandleErr("modEditor/GetEdtLine error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   LineItalic
  ' Goal:   Show line [intLine] of the shown section in italics (or upright)
  ' ------------------------------------------------------------------------------------
  Public Sub LineItalic(ByRef rtbThis As RichTextBox, ByVal intLine As Integer, ByVal bItalic As Boolean)
    Try
      If (rtbThis Is Nothing) OrElse (arLeft Is Nothing) OrElse (intLine < 0) OrElse (intLine >= UBound(arLeft)) Then Exit Sub
      With rtbThis
        .SelectionStart = arLeft(intLine)
        ' arLeft(intLine + 1) lies one past the line break
        .SelectionLength = arLeft(intLine + 1) - arLeft(intLine) - 1
        .SelectionFont = New Font(.Font, If(bItalic, FontStyle.Italic, FontStyle.Regular))
      End With
    Catch ex As Exception
      HandleErr("modEditor/LineItalic error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   GetForest
  ' Goal:   The <forest> of line [intLine] of the shown section, or Nothing
  ' ------------------------------------------------------------------------------------
  Public Function GetForest(ByVal intLine As Integer) As XmlNode
    Try
      If (pdxList Is Nothing) OrElse (intLine < 0) OrElse (intLine >= intSectSize) Then Return Nothing
      If (intSectFirst + intLine >= pdxList.Count) Then Return Nothing
      Return pdxList(intSectFirst + intLine)
    Catch ex As Exception
      HandleErr("modEditor/GetForest error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SectionCalculate
  ' Goal:   List the forests that start a section (those with @Section) in pdxSection
  ' ------------------------------------------------------------------------------------
  Public Sub SectionCalculate()
    Try
      pdxSection = pdxCurrentFile.SelectNodes("//forest[@Section]")
    Catch ex As Exception
      HandleErr("modEditor/SectionCalculate error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   HasStartSection
  ' Goal:   Whether the text starts with a section: its first forest has @Section
  ' ------------------------------------------------------------------------------------
  Public Function HasStartSection() As Boolean
    Try
      If (pdxList Is Nothing) OrElse (pdxList.Count = 0) Then Return False
      Return (pdxList(0).Attributes("Section") IsNot Nothing)
    Catch ex As Exception
      HandleErr("modEditor/HasStartSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AutoAddSections
  ' Goal:   Start a section at each forest with a <heading> entry (a CODE leaf "<heading>"),
  '           and at the first forest, so that every line lies in a section.
  '         Returns False when the text has no headings (nothing is changed then)
  ' ------------------------------------------------------------------------------------
  Public Function AutoAddSections() As Boolean
    Dim intNum As Integer = 0 ' Number of the next section

    Try
      If (pdxList Is Nothing) OrElse (pdxList.Count = 0) Then Return False
      If (pdxCurrentFile.SelectSingleNode("//forest[descendant::eTree[@Label='CODE']/eLeaf[@Text='<heading>']]") Is Nothing) Then Return False
      For intI As Integer = 0 To pdxList.Count - 1
        If (intI = 0) OrElse (pdxList(intI).SelectSingleNode("./descendant::eTree[@Label='CODE']/eLeaf[@Text='<heading>']") IsNot Nothing) OrElse
           (pdxList(intI).Attributes("Section") IsNot Nothing) Then
          AddXmlAttribute(pdxCurrentFile, pdxList(intI), "Section", intNum)
          intNum += 1
        End If
      Next intI
      Return True
    Catch ex As Exception
      HandleErr("modEditor/AutoAddSections error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddStartSection
  ' Goal:   Let the first forest start section <0>
  ' ------------------------------------------------------------------------------------
  Public Function AddStartSection() As Boolean
    Try
      If (pdxList Is Nothing) OrElse (pdxList.Count = 0) Then Return False
      Return AddXmlAttribute(pdxCurrentFile, pdxList(0), "Section", "0")
    Catch ex As Exception
      HandleErr("modEditor/AddStartSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SelectNode
  ' Goal:   Show the node to the user as the [strRole] ("source" or "target") of a manual
  '           decision: its section in the editor, the caret on its line, its words
  '           highlighted, its tree on the tree tab, and its description in the log
  ' ------------------------------------------------------------------------------------
  Public Sub SelectNode(ByRef ndxThis As XmlNode, ByVal strRole As String)
    Dim ndxForest As XmlNode
    Dim intForestId As Integer
    Dim intSection As Integer
    Dim intLine As Integer

    Try
      If (ndxThis Is Nothing) OrElse (pdxSection Is Nothing) Then Exit Sub
      ndxForest = ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]")
      If (ndxForest Is Nothing) Then Exit Sub
      intForestId = CInt(ndxForest.Attributes("forestId").Value)
      ' Show the section of the node when another one is shown
      intSection = LineToSection(intForestId)
      If (intSection <> intCurrentSection) Then
        frmMain.lboSection.SelectedIndex = intSection
        If (intSection <> intCurrentSection) Then ShowSection(frmMain.tbEdtMain, intSection)
      End If
      intLine = intForestId - 1 - intSectFirst
      If (intLine < 0) OrElse (intLine >= intSectSize) Then Exit Sub
      ' Highlight the words of the node, then put the caret at the start of its line
      ShowOneEtree(frmMain.tbEdtMain, ndxThis, Color.White)
      frmMain.tbEdtMain.SelectionStart = arLeft(intLine)
      frmMain.tbEdtMain.SelectionLength = 0
      ShowForestTree(frmMain.litTree, ndxForest, ndxThis)
      ndxCurrentTreeNode = ndxThis
      Logging(strRole & ": " & NodeInfo(ndxThis))
    Catch ex As Exception
      HandleErr("modEditor/SelectNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   ReadPsdxDoc
  ' Goal:   Read a psdx (TEI) file. The elements of a <TEI xmlns=...> file are taken out
  '           of that default namespace, so that the XPath of the program (without
  '           prefixes) finds them; the xmlns attribute stays and is saved again.
  ' ------------------------------------------------------------------------------------
  Public Function ReadPsdxDoc(ByVal strFile As String, ByRef pdxThis As XmlDocument) As Boolean
    Dim pdxNoNs As XmlDocument
    Dim strNs As String

    Try
      pdxThis = New XmlDocument
      pdxThis.Load(strFile)
      strNs = pdxThis.DocumentElement.NamespaceURI
      If (strNs <> "") AndAlso (pdxThis.DocumentElement.Prefix = "") Then
        pdxNoNs = New XmlDocument
        For Each ndxChild As XmlNode In pdxThis.ChildNodes
          pdxNoNs.AppendChild(CopyNoNs(pdxNoNs, ndxChild, strNs))
        Next
        pdxThis = pdxNoNs
      End If
      Return True
    Catch ex As Exception
      HandleErr("modEditor/ReadPsdxDoc error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' A copy of the node in [pdxNew], where the elements of default namespace [strNs] have none
  Private Function CopyNoNs(ByRef pdxNew As XmlDocument, ByRef ndxThis As XmlNode, ByVal strNs As String) As XmlNode
    Dim ndxNew As XmlNode

    If (ndxThis.NodeType <> XmlNodeType.Element) OrElse (ndxThis.NamespaceURI <> strNs) OrElse (ndxThis.Prefix <> "") Then
      Return pdxNew.ImportNode(ndxThis, True)
    End If
    ndxNew = pdxNew.CreateElement(ndxThis.LocalName)
    For Each atxThis As XmlAttribute In ndxThis.Attributes
      ndxNew.Attributes.Append(pdxNew.ImportNode(atxThis, True))
    Next
    For Each ndxChild As XmlNode In ndxThis.ChildNodes
      ndxNew.AppendChild(CopyNoNs(pdxNew, ndxChild, strNs))
    Next
    Return ndxNew
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SavePsdx
  ' Goal:   Write the open text back to its file
  ' ------------------------------------------------------------------------------------
  Public Function SavePsdx() As Boolean
    Try
      If (pdxCurrentFile Is Nothing) OrElse (strCurrentFile = "") Then
        Status("There is no text to save")
        Return False
      End If
      pdxCurrentFile.Save(strCurrentFile)
      frmMain.SetDirty(False)
      Status("Saved: " & strCurrentFile)
      Return True
    Catch ex As Exception
      HandleErr("modEditor/SavePsdx error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   EdtCaretInfo
  ' Goal:   Where the caret is: "[Location] line l, char c: translation"
  ' ------------------------------------------------------------------------------------
  Public Function EdtCaretInfo() As String
    Dim intLine As Integer = 0
    Dim intChar As Integer = 0
    Dim intLeft As Integer = 0

    Try
      If (arLeft Is Nothing) OrElse (intSectSize <= 0) Then Return ""
      If Not GetRtfPosition(frmMain.tbEdtMain.SelectionStart, intLine, intChar, intLeft) Then Return ""
      If (intLine >= intSectSize) Then Return ""
      Return "[" & GetAttrValue(GetForest(intLine), "Location") & "] line " & (intLine + 1) & ", char " & (intChar + 1) &
        ": " & GetPde(intLine)
    Catch ex As Exception
      HandleErr("modEditor/EdtCaretInfo error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ShowForestTree
  ' Goal:   Show the syntax tree of the forest in the tree view: a node per eTree (its label)
  '           and per eLeaf (its text); the node of [ndxSelect] (or the top) is selected.
  '           Each tree node keeps its XML node in its Tag.
  ' ------------------------------------------------------------------------------------
  Public Function ShowForestTree(ByRef tvwThis As TreeView, ByRef ndxForest As XmlNode, Optional ByVal ndxSelect As XmlNode = Nothing) As Boolean
    Dim tnSelect As TreeNode = Nothing

    Try
      If (tvwThis Is Nothing) Then Return False
      tvwThis.BeginUpdate()
      tvwThis.Nodes.Clear()
      If (ndxForest IsNot Nothing) Then
        For Each ndxChild As XmlNode In ndxForest.SelectNodes("./eTree")
          TreeAddNode(tvwThis.Nodes, ndxChild, ndxSelect, tnSelect)
        Next
      End If
      tvwThis.ExpandAll()
      tvwThis.EndUpdate()
      If (tnSelect Is Nothing) AndAlso (tvwThis.Nodes.Count > 0) Then tnSelect = tvwThis.Nodes(0)
      If (tnSelect IsNot Nothing) Then tvwThis.SelectedNode = tnSelect
      Return True
    Catch ex As Exception
      HandleErr("modEditor/ShowForestTree error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' One eTree or eLeaf, and below it its children
  Private Sub TreeAddNode(ByRef colNodes As TreeNodeCollection, ByRef ndxThis As XmlNode, ByVal ndxSelect As XmlNode, ByRef tnSelect As TreeNode)
    Dim tnThis As TreeNode

    If (ndxThis.Name = "eLeaf") Then
      tnThis = colNodes.Add(VernToEnglish(GetAttrValue(ndxThis, "Text")))
    Else
      tnThis = colNodes.Add(GetAttrValue(ndxThis, "Label"))
      For Each ndxChild As XmlNode In ndxThis.SelectNodes("./eTree|./eLeaf")
        TreeAddNode(tnThis.Nodes, ndxChild, ndxSelect, tnSelect)
      Next
    End If
    tnThis.Tag = ndxThis
    If (ndxThis Is ndxSelect) Then tnSelect = tnThis
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   TransLinesShow
  ' Goal:   Fill the translation view with the lines before, the line itself (in red) and
  '           the lines after, and scroll to that line
  ' ------------------------------------------------------------------------------------
  Public Sub TransLinesShow(ByRef rtbThis As RichTextBox, ByVal strPrev As String, ByVal strThis As String, ByVal strNext As String)
    Dim intStart As Integer

    Try
      With rtbThis
        .Clear()
        If (strPrev <> "") Then .AppendText(strPrev & vbLf)
        intStart = .TextLength
        .AppendText(strThis)
        If (strNext <> "") Then .AppendText(vbLf & strNext)
        .SelectionStart = intStart
        .SelectionLength = Len(strThis)
        .SelectionColor = Color.Red
        .SelectionLength = 0
        .ScrollToCaret()
      End With
    Catch ex As Exception
      HandleErr("modEditor/TransLinesShow error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
End Module

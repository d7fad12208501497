Imports System.Xml
Imports System.IO
Imports Lithium

Partial Module modMain

  Public Function GetRefChain(ByVal intChainId As Integer) As String
    ' ------------------------------------------------------------------
    ' Purpose:      Retrieve the referenced chain, sort by ItemId
    ' Parameters:   int index in RC
    ' Returns:      String with ItemId's
    ' Note:
    ' See also:     Tables RefChain in DataSet
    ' ------------------------------------------------------------------
    Dim strBack As String
    Dim dtdRel() As DataRow
    Dim XnThis As XmlNode, intTreeIdLast As Integer
    Dim intItem As Integer
    ' tdlReChain is defined in modMain
    Dim slThis As StringColl = New StringColl()

    ' Initialisations
    strBack = ""

    ' A negative intChainId, or a chain with no rows, ends with an empty string. An empty chain
    ' fails on the last-row index, and the Catch returns "".
    Try
      ' Investigate the current reference chain (tdlRefChain)
      If tdlRefChain Is Nothing Then Return ""

      ' Check whether there are selected items in RC
      If intChainId >= 0 Then
        ' Yes: select them by ChainId and sort them by ItemId
        dtdRel = tdlRefChain.Tables("Item").Select("ChainId=" & intChainId, "ItemId ASC")

        ' Retrieve the ROOT node on the last ItemId in the list
        intTreeIdLast = dtdRel(dtdRel.Length - 1).Item("eTreeid")

        ' A negative eTreeid means there is no tree node, so the ROOT line is left out.
        If intTreeIdLast >= 0 Then
          XnThis = IdToNode(intTreeIdLast)

          ' Make sure the ROOT node is explicitely shown
          slThis.Add("ROOT--[" & NodeText(GetRootNode(XnThis), False) & "]", "")
        End If

        ' Add every item in this chain to the list
        For intItem = 0 To dtdRel.Length - 1
          With dtdRel(intItem)
            slThis.Add(.Item("Loc") _
              & " [" & .Item("Syntax") _
              & " " & .Item("Node") _
              & "]", "")
          End With
        Next intItem

        ' Show the text
        strBack = slThis.Text
      End If

      ' Return this value
      Return strBack
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/GetRefChain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' This only sets the once-only flag. It returns True unless an exception occurs.
  ''' </summary>
  Public Function InitXresult() As Boolean
    ' ------------------------------------------------------------------
    ' Purpose:      Initialise the Data set for XResult
    ' Parameters:   -
    ' Returns:      Success or not
    ' ------------------------------------------------------------------

    Try
      ' Do this only once
      If bInitXresult Then Return True

      ' Indicate this is finished
      bInitXresult = True

      ' Return positively
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/InitXresult error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function InitChart() As Boolean
    ' ------------------------------------------------------------------
    ' Purpose:      Initialise the constituents chart data
    ' Parameters:   -
    ' Returns:      Success or not
    ' ------------------------------------------------------------------

    Try
      ' The first call builds the DataSet from the schema. Later calls only empty its two tables,
      ' so the same DataSet object stays in use.
      If tdlChart Is Nothing Then
        If Not CreateDataSet("Chart.xsd", tdlChart) Then Return False
      Else
        ClearTable(tdlChart.Tables("Const"))
        ClearTable(tdlChart.Tables("Clause"))
      End If

      ' Return positively
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/InitChart error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function FindControl(ByRef ctlThis As Control, ByVal strName As String) As Control
    ' ------------------------------------------------------------------
    ' Purpose:      Try to find control having name strName in ctlThis
    ' Parameters:   ctlThis - a given control, strName - the name we look for
    ' Returns:      The control that we needed
    ' Note:         Use recursion to search through the control.Controls() array
    ' ------------------------------------------------------------------
    Try
      ' Check the current one first
      For Each ctlLook As Control In ctlThis.Controls
        ' Does it have the name we need?
        If strName = ctlLook.Name Then Return (ctlLook)

        ' If we haven't found it yet and ctlFind has children, look at them.
        If ctlThis.HasChildren Then
          ' The search is depth-first. A match inside an earlier child is returned before a later
          ' sibling is checked.
          Dim ctlFind As Control = FindControl(ctlLook, strName)
          ' FindControl will return something if it locates the control. 
          If Not ctlFind Is Nothing Then Return (ctlFind)
        End If
      Next
      ' Wasn't found
      Return Nothing
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/FindControl error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  Public Function XmlFileType(ByVal strFile As String) As String
    '------------------------------------------------------------------
    ' Purpose:   Get the first element after the <?xml> element
    ' Parameters: strFile - Name and path of the file
    ' Returns:      Name of the first element, or empty
    ' Created:      010617
    '------------------------------------------------------------------
    Dim strFirst As String, objThis As StreamReader
    Dim ipStart As Integer, ipEnd As Integer
    ' Get the document element of the sentence
    Try
      If Not File.Exists(strFile) Then
        ' A missing file gives the same empty result as a file without an element, apart from the
        ' log line.
        Logging("File not found: " & strFile, True)
        Return ""
      End If

      ' Get the first line of the file
      objThis = New StreamReader(strFile)
      strFirst = objThis.ReadLine
      ' Only one leading "<?xml" line is skipped. The element must start on the next line.
      If InStr(strFirst, "<?xml") > 0 Then strFirst = objThis.ReadLine
      objThis.Close()

      ' Get the string between "<" and ">"
      ipStart = InStr(strFirst, "<")
      ' An empty file makes ReadLine return Nothing. InStr then gives 0, so the result is empty.
      If ipStart = 0 Then Return ""
      ipEnd = InStr(strFirst, ">")
      If ipEnd = 0 Then Return ""
      ' For the line "<TEI>", ipStart = 1 and ipEnd = 5, so Mid(s, 2, 3) gives "TEI".
      Return Mid(strFirst, ipStart + 1, ipEnd - ipStart - 1)
    Catch ex As System.Exception
      ' Error in XMLFileType
      HandleErr("modMain/XmlFileType error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  Public Function TransLangCheck(ByRef bChanged As Boolean) As Boolean
    ' --------------------------------------------------------------------------------
    ' Purpose:      Make sure that the @lang attributes are correct
    ' Parameters:   -
    ' Returns:      Success or not
    ' Note:         Every sentence should have a <div> per allowed language
    ' --------------------------------------------------------------------------------
    Dim XnForest As XmlNode = Nothing
    Dim intI As Integer, intJ As Integer, strLang As String = ""
    ' "org" comes first, so the original layer is added before the re-analysis that uses the
    ' forest.
    Dim arLang() As String = {"org", "eng"}

    Try
      'Check input
      If pdxCurrentFile Is Nothing Then Status("TransLangCheck: first load a text", -1) : Return False
      If Not GetFirstForest(pdxCurrentFile, XnForest) Then Status("TransLangCheck: could not find <forest>", -1) : Return False

      ' Walk through all the languages
      For intI = 0 To arLang.Length - 1
        strLang = arLang(intI)
        ' Make sure the language is present
        If XnForest.SelectNodes("./child::div[@lang = '" & strLang & "']").Count = 0 Then
          ' The language is not there - we need to add it
          If Not AddTransLang(strLang, bChanged) Then Status("TransLangCheck: could not add language @" & strLang, -1) : Return False
        End If
        ' The original language is a special case: re-analyse the sentence and recalculate sentence
        If strLang = "org" Then
          ' Re-analysis runs on every call, even when the "org" layer already existed. With an
          ' empty pdxList the loop is skipped, so there is no division by zero.
          For intJ = 0 To pdxList.Count - 1
            ' Integer division gives whole percentages that end at exactly 100. With 4 sentences,
            ' intJ = 0 gives 25 and intJ = 3 gives 100.
            Dim intPerc As Integer = ((intJ + 1) * 100) \ pdxList.Count
            Status("Re-analyzing " & intPerc & "%", intPerc)
            ' bChanged is only ever set to True here, never reset, so the caller must start it at
            ' False.
            If eTreeSentence(pdxList(intJ), XnForest, True, False, True) Then bChanged = True
          Next intJ
        End If
      Next intI

      ' Appreciate the efforts
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/TransLangCheck error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function TransLangInit(ByRef cboThis As System.Windows.Forms.ComboBox) As Boolean
    ' --------------------------------------------------------------------------------
    ' Purpose:      Initialize the combobox [cboThis]
    ' Parameters:   cboThis - combobox to initialize
    ' Returns:      Success or not
    ' --------------------------------------------------------------------------------
    Dim XnForest As XmlNode = Nothing, xnlThis As XmlNodeList
    Dim intI As Integer, intEndIndex As Integer

    Try
      'Check input
      If pdxCurrentFile Is Nothing Then Status("TransLangInit: first load a text", -1) : Return False
      If Not GetFirstForest(pdxCurrentFile, XnForest) Then Status("TransLangInit: could not find <forest>", -1) : Return False

      ' Walk through all the DIV elements with @lang except 'org'
      xnlThis = XnForest.SelectNodes("./child::div[@lang != 'org']")

      ' Initialise the combobox
      With cboThis
        .Items.Clear()
        intEndIndex = 0
        For intI = 0 To xnlThis.Count - 1
          .Items.Add(xnlThis(intI).Attributes("lang").Value)
          ' Is this English?
          If xnlThis(intI).Attributes("lang").Value = "eng" Then intEndIndex = intI
        Next intI
        ' Set the right index
        If .Items.Count > 0 Then .SelectedIndex = intEndIndex
      End With

      ' Return positively
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/TransLangInit error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

End Module

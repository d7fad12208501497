Imports System.IO
Imports System.Xml

Partial Module modMain
  ' Translation

  ' Progress
  ' Corpus array

  ''' <summary>
  ''' Merges translations from pdxThis into pdxCurrentFile for the current translation language.
  ''' Returns False on a null document or when the segment counts differ.
  ''' </summary>
  Public Function DoTransRead(ByRef pdxThis As System.XML.XmlDocument) As Boolean

    Try
      If pdxThis Is Nothing Then Return False

      ' Segments are matched by position, so both documents must list the same segments in the
      ' same order.
      Dim pdxTransNodes As XmlNodeList = pdxThis.SelectNodes("//seg[parent::div[@lang='" & strCurrentTransLang & "']]")
      Dim pdxCurrentNodes As XmlNodeList = pdxCurrentFile.SelectNodes("//seg[parent::div[@lang='" & strCurrentTransLang & "']]")
      If pdxTransNodes.Count <> pdxCurrentNodes.Count Then
        MsgBox("modMain/DoTransRead: cannot read the file, since the numbers don't match the currently loaded file")
        Return False
      End If
      For n As Integer = 0 To pdxTransNodes.Count - 1
        ' An empty translation in the file being read never overwrites an existing one.
        If pdxTransNodes(n).InnerText <> "" Then
          If pdxTransNodes(n).InnerText <> pdxCurrentNodes(n).InnerText Then pdxCurrentNodes(n).InnerText = pdxTransNodes(n).InnerText
        End If
      Next n
      Return True

    Catch ex As Exception
      HandleErr("modMain/DoTransSave error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Returns the index of the first segment whose current-language translation is empty, or -1 when
  ''' every segment is filled in.
  ''' </summary>
  Public Function GetFirstTrans() As Integer
    Dim tloTrans = New StringColl, tloPsd = New StringColl
    Dim intPercentage As Integer

    Try
      If pdxList Is Nothing Then Return ""
      For n As Integer = 0 To pdxList.Count - 1
        ' Example: at n=0 of 4 segments this gives (1*100)\4 = 25%.
        intPercentage = ((n + 1) * 100) \ pdxList.Count
        Status("Translation part 1 (" & intPercentage & "%)", intPercentage)
        If pdxList(n).SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']").InnerText = "" Then Return n
      Next n

      Return -1 ' All translations are provided

    Catch ex As Exception
      HandleErr("modMain/GetFirstTrans error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Splits the range into text before intLine, the line itself, and text after it. If intLine is
  ''' outside the range, the Prev and This outputs are not assigned, and all lines go into Next.
  ''' </summary>
  Public Function GetTextTrans(intLine As Integer, bSection As Boolean, ByRef strPrevOrg As String, ByRef strPrevTrn As String,
                               ByRef strThisOrg As String, ByRef strThisTrn As String,
                               ByRef strNextOrg As String, ByRef strNextTrn As String) As String

    Dim tloTrans = New StringColl, tloPsd = New StringColl, pdxThis As XmlNode
    Dim strTrans As String = "", strPsd As String = "", strLine As String = ""
    Dim strThisTrans As String = ""
    Dim strXml As String = "", strThisPsd As String = ""
    Dim parts(2) As String, intFirst As Integer, intLast As Integer, intPercentage As Integer

    Try
      If pdxList Is Nothing Then Return ""

      If bSection Then
        intFirst = intSectFirst
        intLast = intSectLast
      Else
        intFirst = 0
        intLast = pdxList.Count - 1
      End If
      For n As Integer = intFirst To intLast
        intPercentage = ((n + 1 - intFirst) * 100) \ (intLast - intFirst + 1)
        Status("Reading text (" & intPercentage & "%)", intPercentage)
        pdxThis = pdxList(n)
        strLine = pdxThis.Attributes("Location").Value
        strPsd = pdxThis.SelectSingleNode("./div[@lang='org']").InnerText
        ' A segment without a div for the current language gets one here, so the read on the next
        ' line finds a node.
        If pdxThis.SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']") Is Nothing Then
          SetXmlDocument(pdxCurrentFile, "")
          AddXmlChild(pdxThis, "div", "lang", strCurrentTransLang, "attribute", "seg", "", "child")
        End If
        strTrans = pdxThis.SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']").InnerText
        strXml = strLine & ": " & strPsd
        strThisPsd = strLine & ": " & strTrans
        If n < intLine Then
          tloTrans.Add(strXml, "")
          tloPsd.Add(strThisPsd, "")
        ElseIf n = intLine Then
          ' AddLastTrans writes into this line, so it must be the line shown to the user.
          intLastTransLine = intLine    ' Remember the last line processed
          strThisTrans = strTrans
          strThisOrg = strXml
          strThisTrn = strThisPsd
          strPrevOrg = tloTrans.Text
          strPrevTrn = tloPsd.Text
          ' The buffer is emptied so that from here on it collects only the lines after intLine.
          tloTrans.Clear()
          tloPsd.Clear()
        Else
          tloTrans.Add(strXml, "")
          tloPsd.Add(strThisPsd, "")
        End If
      Next n
      strNextOrg = tloTrans.Text
      strNextTrn = tloPsd.Text
      Status("Translation ready", -1)

      Return strThisTrans
    Catch ex As Exception
      HandleErr("modMain/GetTextTrans error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' With the default intLine of -1 no row is highlighted, because n never equals -1.
  ''' </summary>
  Public Function GetTransHtml(bSection As Boolean, Optional intLine As Integer = -1) As String

    Dim tloTrans = New StringColl
    Dim strPsd As String = "", strTrans As String = "", strLine As String = ""
    Dim intFirst As Integer, intLast As Integer, intPercentage As Integer

    Try
      If pdxList Is Nothing Then Return ""

      If bSection Then
        intFirst = intSectFirst
        intLast = intSectLast
      Else
        intFirst = 0
        intLast = pdxList.Count - 1
      End If
      ' Start table
      tloTrans.Add("<html><body><p><h2>" & IO.Path.GetFileNameWithoutExtension(strCurrentFile) _
                   & "</h2><p><table>", "")
      For n As Integer = intFirst To intLast
        intPercentage = ((n + 1 - intFirst) * 100) \ (intLast - intFirst + 1)
        Status("Reading text (" & intPercentage & "%)", intPercentage)
        With pdxList(n)
          strLine = .Attributes("Location").Value
          strPsd = .SelectSingleNode("./div[@lang='org']").InnerText
          strTrans = .SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']").InnerText
          If intLine = n Then
            tloTrans.Add("<tr><td  valign=top>" & strLine & "</td><td  valign=top><font color='red'>" &
                         strPsd & "</font></td><td  valign=top><font color='blue'>" & strTrans & "</font></td></tr>", "")
          Else
            tloTrans.Add("<tr><td  valign=top>" & strLine & "</td><td  valign=top>" & strPsd & "</td><td  valign=top>" & strTrans & "</td></tr>", "")
          End If
        End With
      Next n
      tloTrans.Add("</table></body></html>", "")
      Status("The translation also is available in the [Report] tabpage", -1)
      Return tloTrans.Text

    Catch ex As Exception
      HandleErr("modMain/GetTransHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' Writes strText into the segment last shown by GetTextTrans. Returns False when that line is
  ''' out of range or has no div for the current language.
  ''' </summary>
  Public Function AddLastTrans(strText As String) As Boolean
    ' Vars
    Dim ndThis As XmlNode

    Try
      ' Validate
      If pdxList Is Nothing Then Return False
      If intLastTransLine >= pdxList.Count Then Return False
      ' Add the translation
      ndThis = pdxList(intLastTransLine)
      If ndThis IsNot Nothing Then
        ndThis = ndThis.FirstChild
        Do While ndThis IsNot Nothing
          If ndThis.Name = "div" AndAlso ndThis.Attributes("lang").Value = strCurrentTransLang Then
            ' Creates the seg child on demand, so FirstChild below is never Nothing.
            If ndThis.ChildNodes.Count = 0 Then
              SetXmlDocument(pdxCurrentFile, "")
              AddXmlChild(ndThis, "seg")
            End If
            ndThis.FirstChild.InnerText = strText
            Return True
          End If
          ndThis = ndThis.NextSibling
        Loop
      End If
      Return False

    Catch ex As Exception
      HandleErr("modMain/GetFirstTrans error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function


  Public Function DoTransSave(strFile As String) As Boolean
    Dim pdxBackup As New XmlDocument

    Try
      Dim ndxForest As XmlNodeList
      Dim ndxChild As XmlNode
      Dim intI As Integer, intJ As Integer
      ' Indicate what is happening
      Status("Copying the translation file...", -1)
      ' XmlDocument.Clone is deep. Removing eTree nodes from the copy leaves the loaded document
      ' untouched.
      pdxBackup = pdxCurrentFile.Clone
      ' Explaining what's going on
      Status("Saving the translation file...", -1)
      ' Reduce the size - temporarily - of this backup
      ' Remove all "eTree" data (because we haven't got the "forest" now)
      ndxForest = pdxBackup.SelectNodes("//forest")
      ' Both loops run backwards because RemoveChild shifts the indexes of the later children.
      For intI = ndxForest.Count - 1 To 0 Step -1
        For intJ = ndxForest(intI).ChildNodes.Count - 1 To 0 Step -1
          ndxChild = ndxForest(intI).ChildNodes(intJ)
          If ndxChild.Name = "eTree" Then ndxForest(intI).RemoveChild(ndxChild)
        Next intJ
      Next intI
      pdxBackup.Save(strFile)
      Status("Translation file has been saved: " & strFile & " (" & Now & ")", -1)
      pdxBackup = Nothing
      Return True

    Catch ex As Exception
      HandleErr("modMain/DoTransSave error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Strips CR, LF, tab, space and non-breaking space (ChrW 160) before the final Trim.
  ''' </summary>
  Public Function MyTrim(strIn As String) As String
    ' Trim 160 = "\xA0"
    Dim tcsTrim As String = vbCrLf & vbTab & " " & ChrW(160)
    Dim intI As Integer = 1

    Try
      ' Mid is 1-based. The intI < Length bound always leaves at least the last character.
      Do While InStr(tcsTrim, Mid(strIn, intI, 1), vbBinaryCompare) > 0 AndAlso intI < strIn.Length
        intI += 1
      Loop
      strIn = Mid(strIn, intI)
      intI = strIn.Length()
      Do While intI > 1 AndAlso (InStr(tcsTrim, Mid(strIn, intI - 1, 1), vbBinaryCompare) > 0 AndAlso intI <= strIn.Length)
        intI -= 1
      Loop
      strIn = Left(strIn, intI)
      Return Trim(strIn)

    Catch ex As Exception
      HandleErr("modMain/MyTrim error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return strIn
    End Try
  End Function

  Public Function TrySaveResDb(strFile As String) As Boolean

    Try
      ' The check is on the DataSet, but what gets written is pdxCrpDbase.
      If tdlResults Is Nothing Then Return False
      pdxCrpDbase.Save(strFile)
      Status("Saved results database " & strFile & " at: " & Format(Now, "g"), -1)
      Return True

    Catch ex As Exception
      HandleErr("modMain/TrySaveResDb error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function GetResFieldValues(ByRef dtrFound() As DataRow, strField As String, Optional bSort As Boolean = False) As String()
    ' Calculations
    Dim strValue As String = ""
    Dim intI As Integer
    Dim strList() As String

    Try
      ' Validate
      If dtrFound Is Nothing Then Return Nothing
      If dtrFound.Length = 0 Then Return Nothing
      ' Collect from the table using the list of row numbers
      For intI = 0 To dtrFound.Length - 1
        ' Semicolons inside values become underscores here so Split on ";" does not break them up.
        ' The loop below turns them back.
        AddSemiStack(strValue, dtrFound(intI)(strField).ToString.Replace(";", "_"), True, ";")
      Next intI
      strList = Split(strValue, ";")
      ' The sort runs while values still hold underscores, so the order follows that form.
      If bSort = True Then Array.Sort(strList)
      ' Also replace underscores by semicolons in the array
      For intI = 0 To UBound(strList)
        strList(intI) = strList(intI).Replace("_", ";")
      Next intI
      Return strList
    Catch ex As Exception
      HandleErr("modMain/GetResFieldValues error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' A linear search that returns the index of strPeriod in arPeriod. Returns -1 for a null array,
  ''' an empty name, or no match.
  ''' </summary>
  Public Function GetPerVal(ByRef arPeriod() As String, strPeriod As String) As Integer

    Try
      If arPeriod Is Nothing Then Return -1
      If strPeriod = "" Then Return -1
      For n As Integer = 0 To UBound(arPeriod)
        If arPeriod(n) = strPeriod Then Return n
      Next n
      Return -1

    Catch ex As Exception
      HandleErr("modMain/GetPerVal error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  Public Function CorpusReOrder(strFile As String) As Boolean
    ' Calculations
    Dim pdxThis As XmlDocument = Nothing
    Dim pdxItem As XmlNode
    Dim intId As Integer = 1

    Try
      ' Validate
      If strFile = "" Then Return False
      ' Make sure the file exists
      If Not File.Exists(strFile) Then Return False
      ' Read the content
      If Not ReadXmlDoc(strFile, pdxThis, "") Then Return False
      ' Renumber
      pdxItem = pdxThis.SelectSingleNode("//Result")
      ' Numbers the first Result and its following siblings 1, 2, 3… in document order, then
      ' overwrites the same file.
      Do While pdxItem IsNot Nothing
        pdxItem.Attributes("ResId").Value = intId
        intId += 1
        pdxItem = pdxItem.NextSibling
      Loop
      ' Save the file
      pdxThis.Save(strFile)
      ' Return positive
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusReOrder error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  Public Function CorpusOrderBy() As Boolean
    Dim pdxItem As XmlNode     ' Any result item node from the XML files
    Dim intResId As Integer = 1

    Try
      If tdlResults Is Nothing OrElse tdlResults.Tables("Result") Is Nothing Then Return False
      If tdlResults.Tables("Result").Rows.Count = 0 Then Return False

      ' Add period no to the Database
      pdxItem = pdxCrpDbase.SelectSingleNode("./descendant::Result")
      Do While pdxItem IsNot Nothing
        AddXmlAttribute(pdxCrpDbase, pdxItem, "PeriodNo", GetPeriodId(GetAttrValue(pdxItem, "Period")))
        pdxItem = pdxItem.NextSibling
      Loop

      ' Reorder the items in pdxCrpDbase
      Status("Sorting XmlDocument...", -1)
      If Not SortResultsXml(pdxCrpDbase) Then Return False

      ' Renumber
      pdxItem = pdxCrpDbase.SelectSingleNode("./descendant::Result")
      intResId = 1
      Do While pdxItem IsNot Nothing
        pdxItem.Attributes("ResId").Value = intResId
        intResId += 1
        pdxItem = pdxItem.NextSibling
      Loop

      Status("Ready", -1)
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusOrderBy error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Starts at the document element. For an XmlDocument argument this overload is chosen over the
  ''' XmlNode one.
  ''' </summary>
  Private Function SortResultsXml(ByRef pdxIn As XmlDocument) As Boolean
    Dim ndRoot As XmlNode ' Root node

    Try
      ' Start with the <Result> item node set
      ndRoot = pdxIn.DocumentElement
      ' Call the recursive sorting routine
      If Not SortResultsXml(ndRoot) Then Return False
      ' Return positively
      Return True

    Catch ex As Exception
      HandleErr("modMain/SortResultsXml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Sorts the children of this node first and only then recurses into them. Sorting a child's own
  ''' children never reorders this node's ChildNodes, so the For Each below walks a stable list.
  ''' </summary>
  Private Function SortResultsXml(ByRef ndRoot As XmlNode) As Boolean
    Dim ndItem As XmlNode

    Try
      ' First sort the *direct* children of ndRoot
      If Not SortResultElements(ndRoot) Then Return False
      ' Then treat all the children of ndRoot in recursive manner
      For Each ndItem In ndRoot.ChildNodes
        If Not SortResultsXml(ndItem) Then Return False
      Next
      ' Return positively
      Return True

    Catch ex As Exception
      HandleErr("modMain/SortResultsXml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function SortResultElements(ByRef ndThis As XmlNode) As Boolean
    Dim n As Integer, intPercentage As Integer
    Dim ndCurr As XmlNode, ndPrev As XmlNode, ndIns As XmlNode, ndTmp As XmlNode
    Dim intCount As Integer
    Dim bChanges As Boolean = True  ' TRUE as long as sorting means changes

    Try
      ' Keep on sorting until we have had a clean run
      Do While bChanges
        bChanges = False
        intCount = 0
        For n = 1 To ndThis.ChildNodes.Count - 1
          ' Show the percentage of progress
          intPercentage = (n * 100) \ ndThis.ChildNodes.Count
          Status("Sorting after [" & intCount & "] changes " & intPercentage & "%", intPercentage)
          ' An interrupt returns False with the children left partly sorted.
          If bInterrupt Then Return False
          ' Check the two nodes
          ndCurr = ndThis.ChildNodes(n)         ' Current one
          ndPrev = ndThis.ChildNodes(n - 1)     ' previous one
          ' Only adjacent pairs that are both Result elements are compared, so other nodes between
          ' Results are never moved.
          If ndCurr.Name = "Result" AndAlso ndPrev.Name = "Result" AndAlso SortResultCompare(ndCurr, ndPrev) Then
            ' Move this node forward in the sequence
            ndTmp = ndPrev.PreviousSibling
            ndIns = ndPrev
            ' Find the point where this node needs to be inserted
            Do While ndTmp IsNot Nothing AndAlso SortResultCompare(ndCurr, ndTmp)
              ndIns = ndTmp
              ndTmp = ndTmp.PreviousSibling
            Loop
            ' Insert this one
            ndThis.InsertBefore(ndCurr, ndIns)
            ' Indicate that there have been changes
            bChanges = True
            ' Increment the counter
            intCount += 1
          End If
        Next n
      Loop
      ' Return positive
      Return True

    Catch ex As Exception
      HandleErr("modMain/SortResultElements error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns True when ndxCurr belongs before ndxPrev. The keys are PeriodNo as a number, then
  ''' TextId as a string, then forestId as a number. TextId is compared by characters, so "T10"
  ''' sorts before "T9".
  ''' </summary>
  Private Function SortResultCompare(ByRef ndxCurr As XmlNode, ByRef ndxPrev As XmlNode) As Boolean
    Dim bGtr As Boolean = False

    Try
      If CInt(GetAttrValue(ndxCurr, "PeriodNo")) < CInt(GetAttrValue(ndxPrev, "PeriodNo")) Then
        bGtr = True
      ElseIf CInt(GetAttrValue(ndxCurr, "PeriodNo")) = CInt(GetAttrValue(ndxPrev, "PeriodNo")) Then
        If GetAttrValue(ndxCurr, "TextId") < GetAttrValue(ndxPrev, "TextId") Then
          bGtr = True
        ElseIf GetAttrValue(ndxCurr, "TextId") = GetAttrValue(ndxPrev, "TextId") Then
          If CInt(GetAttrValue(ndxCurr, "forestId")) < CInt(GetAttrValue(ndxPrev, "forestId")) Then bGtr = True
        End If
      End If
      Return bGtr

    Catch ex As Exception
      HandleErr("modMain/SortResultCompare error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' A PeriodNo or forestId that CInt cannot convert lands here, and the pair then counts as
      ' already in order.
      Return False
    End Try
  End Function

  Public Function CorpusAddFile(strFile As String) As Boolean
    Dim pdxThis As XmlDocument = Nothing, pdxItem As XmlNode, intTotal As Integer, intPt As Integer
    Dim intPer As Integer, intCount As Integer
    Dim strMsg As String
    Dim tdrNew() As DataRow

    Try
      ' Validate
      If strFile = "" Then Return False
      ' Is there anything in the current corpus?
      If tdlResults Is Nothing OrElse tdlResults.Tables("Result").Rows.Count = 0 Then Return False
      ' Read the current file, two-step process with message
      If Not File.Exists(strFile) Then Return False
      If Not ReadXmlDoc(strFile, pdxThis, "") Then Return False
      ' Go span the nodes to be added with a percentage indication
      pdxItem = pdxThis.SelectSingleNode("//Result")
      ' Counts every child of the Results' parent, so the percentage is only approximate if other
      ' nodes sit between the Results.
      intTotal = pdxItem.ParentNode.ChildNodes.Count
      intPt = 1
      Do While pdxItem IsNot Nothing
        ' Calculate the percentage progress
        intPer = (intPt * 100) \ intTotal
        intPt += 1
        strMsg = "Adding [" & pdxItem.Attributes("Period").Value & "-" &
             pdxItem.Attributes("TextId").Value & "] " & intPer & "%"
        Status(strMsg, intPer)
        ' Items whose Status is "Remove" are skipped. Items with no Status attribute are added.
        If pdxItem.Attributes("Status") Is Nothing OrElse pdxItem.Attributes("Status").Value <> "Remove" Then
          If Not CorpusAddLine(pdxItem) Then Return False
        End If
        pdxItem = pdxItem.NextSibling
      Loop
      ' Renumber all the entries in RESULT according to their new order
      tdrNew = tdlResults.Tables("Result").Select("", "ResId ASC")
      For intCount = 0 To tdrNew.Length - 1
        ' Calculate the percentage progress
        intPer = ((intCount + 1) * 100) \ tdrNew.Length
        strMsg = "Renumbering " & intPer & "%"
        Status(strMsg, intPer)
        tdrNew(intCount).Item("ResId") = intCount + 1
      Next intCount
      strMsg = STATUS_DONE
      Status(strMsg, -1)
      ' Return success
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusAddFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function CorpusAddLine(ByRef ndxThis As XmlNode) As Boolean
    ' Calculations
    Dim intPeriod As Integer
    Dim strTextId As String, strFeatName As String, strFeatValue As String
    Dim intResId As Integer = 1         ' ResId counter
    Dim intI As Integer                 ' Counter: insertion point in Results
    Dim intJ As Integer                 ' Counter: general counter
    Dim intM As Integer                 ' Counter to what's passed on in result
    Dim intRowPeriod As Integer         ' Period id of the row being compared
    Dim drxResRow As DataRow = Nothing  ' Row object
    Dim drxFeatRow As DataRow = Nothing ' Row object
    Dim drxOview As DataRow = Nothing
    Dim drxRow As DataRow
    Dim ndxFld As XmlNode
    Dim tcsResId() As String = {"OviewId", "File", "Search", "TextId", "Cat", "forestId", "eTreeId", "Period",
                                "Notes", "Select", "Status"}   ' Result level data fields
    Dim tcsRes() As String = {"Text", "Psd"}  ' Result children


    Try
      ' Validate
      If ndxThis Is Nothing Then Return False
      ' Is there anything in the current corpus?
      If tdlResults Is Nothing OrElse tdlResults.Tables("Result").Rows.Count = 0 Then Return False
      intPeriod = GetPeriodId(ndxThis.Attributes("Period").Value)
      ' An unknown period makes CorpusAddFile stop. Lines added before this one stay in the table.
      If intPeriod < 0 Then
        Status("Cannot find period", -1) : Return False
      End If
      strTextId = ndxThis.Attributes("TextId").Value
      Dim intForestId = CInt(ndxThis.Attributes("forestId").Value)  ' NOTE: don't actually need this variable
      ' Make sure we walk the Results array in the right sequence
      With tdlResults.Tables("Result")
        ' Find the parent row - if there are no rows yet
        If .Rows.Count = 0 Then
          drxOview = tdlResults.Tables("CrpOview").Rows(0)
        Else
          ' The new row hangs under the same CrpOview parent as the first existing row.
          drxOview = .Rows(0).GetParentRow("CrpOview_Result")
        End If
        ' Sort the row in the right sequence
        For intI = 0 To .Rows.Count - 1
          drxRow = .Rows(intI)
          intRowPeriod = GetPeriodId(drxRow("Period"))
          If intRowPeriod >= intPeriod AndAlso
             (intRowPeriod <> intPeriod OrElse drxRow("TextId") > strTextId) Then Exit For
          drxRow = Nothing
        Next intI
        ' Insert a new Result row at this point
        intJ = .Rows.Count
        If Not CreateNewRow(tdlResults, "Result", "ResId", intResId, drxResRow) Then Return False
        drxResRow.SetParentRow(drxOview)
        ' Add attributes
        For intM = 0 To UBound(tcsResId)
          If ndxThis.Attributes(tcsResId(intM)) Is Nothing Then
            ' Missing attributes are stored as empty strings, so every listed column is filled.
            drxResRow(tcsResId(intM)) = ""
          Else
            drxResRow(tcsResId(intM)) = ndxThis.Attributes(tcsResId(intM)).Value
          End If
        Next intM
        ' Add children
        For intM = 0 To UBound(tcsRes)
          ' Text and Psd children are required. A Result without one throws, and the method
          ' returns False.
          drxResRow(tcsRes(intM)) = ndxThis.SelectSingleNode("./" & tcsRes(intM)).InnerText
        Next intM
        ' Set a status
        If drxResRow("Status").ToString = STATUS_DONE Then drxResRow("Status") = "DoneImp"
        ' The ResId will become - oh, they're still in order: 1, 2, 3, 4, 5, ...
        If intI < .Rows.Count Then
          intResId = .Rows(intI)("ResId") - 1
        Else
          intResId = .Rows.Count
        End If
        drxResRow("ResId") = intResId
        ' All *features* need to be added now
        ndxFld = ndxThis.FirstChild
        Do While ndxFld IsNot Nothing
          If ndxFld.Name = "Feature" Then
            If ndxFld.Attributes("Value") Is Nothing Then
              strFeatValue = ""
            Else
              strFeatValue = ndxFld.Attributes("Value").Value
            End If
            strFeatName = ndxFld.Attributes("Name").Value
            ' Add this row
            If Not CreateNewRow(tdlResults, "Feature", "", intResId, drxFeatRow, strFeatName, strFeatValue) Then Return False
            ' Set the correct parent row
            drxFeatRow.SetParentRow(drxResRow)
          End If
          ndxFld = ndxFld.NextSibling
        Loop
        ' Commit all changes made to the tdlResults
        tdlResults.AcceptChanges()
      End With
      ' Return success
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusAddLine error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

End Module

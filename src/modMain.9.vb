Imports System.IO
Imports System.Xml

Partial Module modMain

  ' Calculate the percentage of referential ties from a core-ref list depending on the file
  Public Function RefListGlobal(ByRef tdlThis As DataSet, strFile As String, ByRef colThis As StringColl, ByRef colProt As StringColl) As Boolean
    ' tdlThis contains the coref lists
    ' strFile is the name of the file

    Dim arThis() As DataRow
    Dim arItem() As DataRow
    Dim strPeriod As String = ""
    Dim rowThis As DataRow
    Dim intC As Integer
    Dim strText As String = ""

    Try

      If tdlThis Is Nothing OrElse strFile = "" Then Return False

      ' Adapt the filename
      If Not HasPeriod(strFile, strPeriod, False) Then
        ' Get the period from the file's contents
        strPeriod = GetFileSubType(pdxCurrentFile)
        ' A file whose period cannot be found is still reported, under "unknown".
        If strPeriod = "" Then
          Logging("Could not determine subtype/period", True)
          strPeriod = "unknown"
        End If
      End If
      ' Get the file name without extensions
      strFile = Path.GetFileNameWithoutExtension(strFile)

      ' Walk all the NPtypes that are available - from the table of statistics
      arThis = tdlThis.Tables("Stat").Select("Type='Global'", "Name DESC")
      ' Header tables are added only while colThis has fewer entries than there are global
      ' statistics, so the first file creates them and later files only append rows.
      If colThis.Count() < arThis.Length Then
        For intC = 0 To arThis.Length - 1
          ' Show the percentage for this 
          colThis.Add("<h4>" & arThis(intC)("Name") & "</h4>" & _
                      "<table><tr><td>Period</td><td>File</td><td align='middle'>Count</td><td align='middle'>Total</td>" & _
                      "<td align='middle'>Percentage</td></tr>", "")
        Next intC
        ' Table for protagonists
        colProt.Add("<h4>Protagonists</h4><table>" & _
                 "<tr><td>Period</td><td>File</td><td>ChainId</td><td>ProtIsSbj</td><td>ProtSwSbj</td>" & _
                  "<td>SbjCount</td><td>Pro</td><td>SbjPro</td><td>SbjNme</td><td>SbjZero</td>" & _
                  "<td>Length</td><td>Protagonist</td></tr>", "")
      End If
      For intC = 0 To arThis.Length - 1
        ' Get this row
        rowThis = arThis(intC)
        ' Calculate percentage
        strText = "<tr><td>" & strPeriod & "</td><td>" & strFile & "</td><td align='middle'>" & rowThis("Count") & _
                 "</td><td align='middle'>" & rowThis("Total") & "</td><td align='middle'>" & _
                 Format(rowThis("Count") / rowThis("Total"), "p") & "</td></tr>"
        ' Rows are appended by position, so every file must yield the same global names in the
        ' same Name DESC order, or rows land under the wrong heading.
        colThis(intC) += strText & vbCrLf
        rowThis = Nothing
      Next intC

      ' Table of the top-10 protagonists
      arThis = tdlThis.Tables("Chain").Select("PGN='3s' OR PGN='3fs' OR PGN='3ms' OR PGN='3ns' OR PGN='3'", "Len DESC")
      ' When no third-person chain exists, the upper bound is -1 and no protagonist row is added.
      For intC = 0 To Math.Min(10, arThis.Length - 1)
        ' Get this row
        rowThis = arThis(intC)
        ' Create info
        arItem = tdlThis.Tables("Item").Select("ChainId=" & rowThis("ChainId"), "eTreeId ASC")
        strText = "<tr><td>" & strPeriod & "</td><td>" & strFile & "</td><td align='middle'>" & rowThis("ChainId") & _
                  "</td><td align='middle'>" & rowThis("SbjIsProt") & "</td><td align='middle'>" & rowThis("SbjSwProtX") & "</td><td align='middle'>" & rowThis("SbjCount") & _
                  "</td><td align='middle'>" & rowThis("ProAll") & "</td><td align='middle'>" & rowThis("ProSbj") & _
                  "</td><td align='middle'>" & rowThis("NmeSbj") & "</td><td align='middle'>" & rowThis("SbjZero") & _
                  "</td><td align='middle'>" & rowThis("Len") & "</td><td align='left'>" & arItem(0)("Node") & "</td></tr>"
        colProt.Add(strText, "")
        rowThis = Nothing
      Next intC

      ' Return positively
      Return True
    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/RefListGlobal error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function

  ' Convert the list of referents to HTML
  Public Function RefListHTML(ByRef colThis As StringColl, ByRef tdlThis As DataSet) As Boolean
    ' Declarations
    Dim arThis() As DataRow
    Dim colChGram As New NodeColl
    Dim colChGrText As New StringColl
    Dim colSubSum As StringColl = New StringColl
    Dim colIndex As StringColl = New StringColl    ' Index
    Dim strIndex As String         ' One row of index text
    Dim intC, intR, intP As Integer
    Dim intNumRows As Integer = 0
    Dim intStFr As Integer
    Dim intStLen As Integer = 0
    Dim intStPerC As Integer = 0
    Dim intS1 As Integer = 0
    Dim intPg, intCm As Integer


    Try

      ' Check
      If tdlThis Is Nothing Then Return False
      ' Both checks run before anything is added, so an empty dataset leaves colThis untouched.
      If tdlThis.Tables("ChainList").Rows.Count = 0 Then Return False
      If tdlThis.Tables("Chain").Rows.Count = 0 Then Return False

      ' First show general information
      strIndex = "<html><body><h3>Coreferential chain list</h3>" & _
                 "<table>" & _
                 "<tr><td>File:</td><td>" & System.IO.Path.GetFileNameWithoutExtension(GetTableSetting(tdlThis, "File", "")) & "</td></tr>" & _
                 "<tr><td>Date:</td><td>" & GetTableSetting(tdlThis, "Date", "") & "</td></tr>" & _
                 "<tr><td>Period:</td><td>" & GetTableSetting(tdlThis, "Period", "") & "</td></tr>" & _
                 "</table><p>"
      colThis.Add(strIndex, "")

      ' Show all the results
      intChainNum = 0

      ' Add global statistics
      colThis.Add("<h4>" & "General statistics</h4>" & _
                        "<table>", "")
      arThis = tdlThis.Tables("Stat").Select("Type='Global'", "Name ASC")
      colThis.Add("<tr><td>Name</td><td align='middle'>Count</td><td align='middle'>Total</td><td align='middle'>Percentage</td></tr>", "")
      For intR = 0 To arThis.Length - 1
        colThis.Add("<tr><td>" & arThis(intR)("Name") & _
                    "</td><td align='middle'>" & arThis(intR)("Count") & _
                    "</td><td align='middle'>" & arThis(intR)("Total") & _
                    "</td><td align='middle'>" & Format(arThis(intR)("Count") / arThis(intR)("Total"), "p") & _
                    "</td></tr>", "")
      Next intR
      colThis.Add("</table>", "")

      ' Add statistics over intervals
      colThis.Add("<h4>Statistics over intervals (logbase=" & intLogBase & ")</h4>" & _
                  "<table><tr><td></td><td></td>", "")
      ' Rows are sorted by Column, so all rows of one column are adjacent. A header cell is added
      ' each time the Name changes.
      arThis = tdlThis.Tables("Stat").Select("Type='Interval'", "Column ASC, StatId ASC")
      strIndex = ""
      For intR = 0 To arThis.Length - 1
        If arThis(intR)("Name") <> strIndex Then
          strIndex = arThis(intR)("Name")
          colThis.Add("<td align='middle' colspan='3'>" & strIndex & "</td>", "")
        End If
      Next intR
      colThis.Add("</tr><tr><td>From</td><td>Until</td>", "")
      strIndex = ""
      For intR = 0 To arThis.Length - 1
        If arThis(intR)("Name") <> strIndex Then
          strIndex = arThis(intR)("Name")
          colThis.Add("<td align='middle'>Count</td><td align='middle'>Total</td><td align='middle'>Perc</td>", "")
        End If
      Next intR
      colThis.Add("</tr>", "")

      ' Process input
      arThis = tdlThis.Tables("Stat").Select("Type='Interval'", "Column DESC")
      ' Highest column number. It throws when there are no Interval rows, and the function then
      ' returns False.
      intS1 = arThis(0)("Column")
      ' The loop below stops once every Interval row has been placed in a table row.
      intNumRows = tdlThis.Tables("Stat").Select("Type='Interval'").Length

      intStFr = 0
      intStLen = 1
      intStPerC = 1
      ' If intLogBase is below 2, the intervals never grow past the stored ones and this loop does
      ' not end.
      Do While intStFr < intNumRows
        ' Get this row from the current chain-length 
        arThis = tdlThis.Tables("Stat").Select("Type='Interval' AND From >= " & intStLen & " AND Until <= " & intStPerC, "StatId ASC")
        intCm = arThis.Length
        colThis.Add("<tr><td>" & intStLen & "</td><td>" & intStPerC & "</td>", "")
        ' Walk through all the columns in the row
        intP = 0
        For intC = 1 To intS1
          ' intP moves only on a match, so rows in StatId order must also be in Column order. A
          ' column without a row gets dashes.
          If intP < arThis.Length AndAlso arThis(intP)("Column") = intC Then
            With arThis(intP)
              ' Show this item
              colThis.Add("<td align='middle'>" & .Item("Count") & "</td><td align='middle'>" & .Item("Total") & "</td>" & _
                          "<td align='middle'>" & Format(.Item("Count") / .Item("Total"), "p") & "</td>", "")
            End With
            intP += 1
          Else
            ' Nothing to show here
            colThis.Add("<td align='middle'>-</td><td align='middle'>-</td><td align='middle'>-</td>", "")
          End If
        Next intC

        ' Finishing this row
        colThis.Add("</tr>", "")

        ' Calculate the start and end of chainlengths
        intStFr += intCm
        ' Same interval rule as ChainStatSbj. With logbase 2 this gives 1-1, 2-2, 3-4, 5-8, 9-16.
        ' With logbase 10 it gives 1-1, 2-10, 11-100.
        intStPerC *= intLogBase
        intStLen = intStPerC \ intLogBase + 1
      Loop

      ' Close the table
      colThis.Add("</table>", "")

      ' Add statistics for the totals count and totals
      arThis = tdlThis.Tables("Stat").Select("Type='One'", "Name ASC, StatId ASC")
      strIndex = ""
      For intR = 0 To arThis.Length - 1
        ' Rows are sorted by Name, so each Name gets one table. The previous table is closed
        ' before the next one opens.
        If arThis(intR)("Name") <> strIndex Then
          If strIndex <> "" Then colThis.Add("</table>", "")
          strIndex = arThis(intR)("Name")
          colThis.Add("<h4>" & strIndex & "</h4>" & _
                      "<table><tr><td>From</td><td>Until</td><td>Count</td><td>Total</td><td>Percentage</td></tr>", "")
        End If
        colThis.Add("<tr><td>" & arThis(intR)("From") & _
                    "</td><td>" & arThis(intR)("Until") & _
                    "</td><td>" & arThis(intR)("Count") & _
                    "</td><td>" & arThis(intR)("Total") & _
                    "</td><td>" & Format(arThis(intR)("Count") / arThis(intR)("Total"), "p") & _
                    "</td></tr>", "")
      Next intR
      ' Close the table
      colThis.Add("</table>", "")

      ' Walk the chains
      arThis = tdlThis.Tables("Chain").Select("", "Len DESC, ChainId ASC")
      For intC = 0 To arThis.Length - 1
        ' Progress in percent, e.g. 50 chains and intC=24 gives 25*100\50 = 50.
        intPg = (intC + 1) * 100 \ arThis.Length
        Status("RefListHtml " & intPg, intPg)
        ' Returning here leaves a partial report in colThis.
        If bInterrupt Then Return False
        ' Show one chain
        If Not ShowOneChain(tdlThis, arThis(intC)("ChainId"), colSubSum, colIndex) Then
          ' Return failure
          Return False
        End If
      Next intC
      ' Add the list of chains and the index
      colThis.Add("<h4>List of chains</h4>", "")
      colThis.Add(colSubSum.Text, "")
      ' Add the index
      colThis.Add("<h4>Index</h4>" & _
                  "<table><tr><td>Length</td><td>Chain number</td></tr>", "")
      For intC = 0 To colIndex.Count() - 1
        colThis.Add("<tr><td>" & colIndex(intC) & "</td><td>" & colIndex.Exmp(intC) & "</td></tr>", "")
      Next intC
      colThis.Add("</table>", "")

      ' Add list of subject referents
      colThis.Add("<p>Here are several lists of subject-referents in main clauses." & vbCrLf & _
                  "<p>The first list is for <i>all</i> subjects, <br>" & _
                  "The second list is for all <i>main</i> clause subjects, <br>" & _
                  "the third one for <i>3rd person</i> main clause subjects.<p>" & _
                  "Each list only gives the <i>first</i> occurrance of a subject-referent.", "")
      ' The three lists follow the order given in the text just above.
      colThis.Add(SbjRefList(tdlThis, "SbjRefAll"), "")
      colThis.Add(SbjRefList(tdlThis, "SbjRefMat"), "")
      colThis.Add(SbjRefList(tdlThis, "SbjRefMat3"), "")

      ' Closing
      colThis.Add("</body></html>", "")

      strIndex = "Ready"
      Status(strIndex, -1)

      ' Return positive result
      Return True
    Catch ex As Exception
      HandleErr("modMain/RefListHTML error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' Convert the list of subject referents in the main clauses to HTML
  Private Function SbjRefList(ByRef tdlThis As DataSet, strType As String) As String
    ' Declarations
    Dim arThis() As DataRow
    Dim intC As Integer
    Dim colBuffer As New StringColl
    Dim nodLeaf As XmlNode
    Dim nodText As String

    Try
      ' Check
      If tdlThis Is Nothing Then Return ""

      ' Index subject-referents in main clauses
      arThis = tdlThis.Tables("Item").Select("GrRole='Subject' AND " & strType & "='True'", "forestId ASC")
      colBuffer.Add("<h4>" & strType & "</h4><table>" & _
                    "<tr><td>Loc</td><td>ChainId</td><td>PGN</td><td>RefType</td><td>NPtype</td><td>Node</td></tr>", "")
      For intC = 0 To arThis.Length - 1
        With arThis(intC)
          ' Get the root node from the text node
          nodLeaf = GetRootNode(IdToNode(arThis(intC)("eTreeId")))
          ' Convert to HTML
          nodText = NodeText(nodLeaf, False)
          ' Add to collection
          colBuffer.Add("<tr><td>" & .Item("Loc") & "</td>" & _
                        "<td>" & .Item("ChainId") & "</td>" & _
                        "<td>" & .Item("PGN") & "</td>" & _
                        "<td>" & .Item("RefType") & "</td>" & _
                        "<td>" & .Item(CAT_NPTYPE) & "</td>" & _
                        "<td>" & nodText & "</td></tr>", "")
        End With
      Next intC
      ' Closing
      colBuffer.Add("</table>", "")

      ' Return positive
      Return (colBuffer.Text)

    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/SbjRefList error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try

  End Function

  ' Chain stat of subjects
  Private Function ChainStatSbj(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String, bTrace As Boolean) As Boolean
    ' Declarations
    Dim arThis() As DataRow
    Dim intC, ndxLeaf As Integer
    Dim intSumSbj As Integer = 0
    Dim intFrom, intUntil, intNumRows As Integer
    Dim intSbjCount, intRefCount, intLenCount As Integer
    Dim intSbjTotal As Integer = 0
    Dim intRefTotal As Integer = 0

    Try
      ' Check
      If tdlThis Is Nothing Then Return False

      ' Initializaitons
      intFrom = 1
      intUntil = 1
      intNumRows = tdlThis.Tables("Item").Rows.Count
      ' Walk the stages
      Do
        ' Chains with a length inside the current interval. The first interval is always 1-1.
        arThis = tdlThis.Tables("Chain").Select("Len >= " & intFrom & " AND Len <= " & intUntil)
        intLenCount = 0
        intSbjCount = 0
        intRefCount = 0
        For intC = 0 To arThis.Length - 1
          intLenCount += arThis(intC)("Len")
          ndxLeaf = arThis(intC)("ChainId")
          ' With bTrace set, Trace items count as references and as subjects. Without it, they are
          ' left out of both.
          If bTrace Then
            intRefCount += tdlThis.Tables("Item").Select("ChainId=" & ndxLeaf).Length
          Else
            intRefCount += tdlThis.Tables("Item").Select("ChainId=" & ndxLeaf & " AND NPtype<>'Trace'").Length
          End If
          If bTrace Then
            intSbjCount += tdlThis.Tables("Item").Select("ChainId=" & ndxLeaf & " AND GrRole='Subject'").Length
          Else
            intSbjCount += tdlThis.Tables("Item").Select("ChainId=" & ndxLeaf & " AND GrRole='Subject' AND NPtype<>'Trace'").Length
          End If
        Next intC
        intSbjTotal += intSbjCount
        intRefTotal += intRefCount
        ' Add row for this chainsize
        If Not AddStatRow(tdlThis, strFile, intColumn, intFrom, intUntil, strName, intSbjCount, intRefCount, "Interval") Then
          ' Return failure
          Return False
        End If

        ' Preparations for next round
        intSumSbj += intLenCount
        intUntil *= intLogBase
        ' e.g. logbase 3: 1-1, 2-3, 4-9, 10-27.
        intFrom = intUntil \ intLogBase + 1
      Loop While intSumSbj < intNumRows

      ' Add row for global chainsize
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, strName, intSbjTotal, intRefTotal, "Global") Then
        ' Return failure
        Return False
      End If

      ' Return positive result
      Return True

    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/ChainStatSbj error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function


  ' Chain stat protagonists
  Private Function ChainStatPro(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String) As Boolean
    ' Declarations
    Dim arThis() As DataRow
    Dim intC, ndxLeaf As Integer
    Dim intSumSbj As Integer = 0
    Dim intNumRef As Integer      ' The number of items in a chain that are not traces
    Dim intNumPro As Integer
    Dim intFrom, intUntil As Integer
    Dim intRefCountChain As Integer = 0
    Dim intRefCount As Integer = 0
    Dim intProCount As Integer
    Dim intNumRows As Integer

    Try
      ' Check
      If tdlThis Is Nothing Then Return False

      ' Initializations
      intFrom = 1
      intUntil = 1
      intNumRows = tdlThis.Tables("Item").Rows.Count

      ' Walk the stages
      Do
        ' Collect the chains 
        arThis = tdlThis.Tables("Chain").Select("Len >= " & intFrom & " AND Len <= " & intUntil)
        ' Initialize counters
        intProCount = 0
        intNumPro = 0
        intNumRef = 0
        ' Walk chains
        For intC = 0 To arThis.Length - 1
          ' First summarize the length of all the chains
          intNumPro += arThis(intC)("Len")

          ' Determine what is a subject per chain
          ndxLeaf = arThis(intC)("ChainId")
          ' Then all the non-traces in total
          intNumRef += tdlThis.Tables("Item").Select("ChainId=" & ndxLeaf & " AND NPtype<>'Trace'").Length
          ' Per chain, the count of non-trace and "pronominal" that could refer back
          intProCount += tdlThis.Tables("Item").Select("ChainId=" & ndxLeaf & " AND (NPtype='Pro' OR NPtype='PossPro' OR NPtype='ZeroSbj' OR NPtype='Dem')").Length
        Next intC

        ' Add chainsize row
        intRefCount += intProCount
        intSumSbj += intNumRef
        If Not AddStatRow(tdlThis, strFile, intColumn, intFrom, intUntil, strName, intProCount, intNumRef, "Interval") Then
          ' Return failure
          Return False
        End If

        ' Preparations for next round
        intRefCountChain += intNumPro
        intUntil *= intLogBase
        intFrom = intUntil \ intLogBase + 1
      Loop While intRefCountChain < tdlThis.Tables("Item").Rows.Count

      ' Add row for global chainsize
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, strName, intRefCount, intSumSbj, "Global") Then
        ' Return failure
        Return False
      End If
      ' Counted over the whole Item table and without ZeroSbj. The denominator is still the
      ' non-trace count summed over the intervals.
      intRefCount = tdlThis.Tables("Item").Select("NPtype='Pro' OR NPtype='PossPro' OR NPtype='Dem'").Length
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "NonZero" & strName, intRefCount, intSumSbj, "Global") Then
        ' Return failure
        Return False
      End If
      intRefCount = tdlThis.Tables("Item").Select("(NPtype='Pro' OR NPtype='PossPro' OR NPtype='Dem') AND GrRole='Subject'").Length
      ' Here the denominator is every non-trace subject in the table, not only those in walked
      ' chains.
      intSumSbj = tdlThis.Tables("Item").Select("NPtype<>'Trace' AND GrRole='Subject'").Length
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "NonZeroSbj" & strName, intRefCount, intSumSbj, "Global") Then
        ' Return failure
        Return False
      End If


      ' Return positive result
      Return True
    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/ChainStatPro error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function

End Module

Option Explicit On

Imports System.IO

Partial Module modMain

    Private Function ChainStatProDist(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String,
                                      strDistType As String) As Boolean
        'Purpose : Chain statistics based on Dist values; strDistType = 1 to 4
        Dim dtbChain() As DataRow
        ' Selects third-person singular pronouns, possessive pronouns, zero subjects and
        ' demonstratives by NPtype and PGN.
        Const cstrProSb = "(NPtype='Pro' OR NPtype='PossPro' OR NPtype='ZeroSbj' OR NPtype='Dem') AND (PGN='3s' OR PGN='3ms' OR PGN='3fs' OR PGN='3ns')"
        Dim intStep As Integer, intInt1 As Integer, intInt2 As Integer, intMax As Integer, intTotal As Integer
        Dim intSum As Integer, intCount As Integer
        Dim i As Integer, intCountItem As Integer, intCountChain As Integer, intResi As Integer

        Try
            If tdlThis Is Nothing Then Return False

            intInt1 = 1
            intInt2 = 1
            intCountItem = 0
            intCountChain = 0
            ' count the pronouns with a Dist value that refer to subjects
            dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & ">0 AND " & cstrProSb)
            intMax = dtbChain.Length
            Do
                dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & " >= " & intInt1 & " AND Dist" &
                                                         strDistType & " <= " & intInt2 & " AND " & cstrProSb, "Dist" &
                                                         strDistType & " ASC")
                intCountChain = dtbChain.Length
                intCountItem += intCountChain
                If Not AddStatRow(tdlThis, strFile, intColumn, intInt1, intInt2, strName & strDistType, intCountChain,
                                  intMax, "Interval") Then Return False
                ' Intervals grow geometrically. With intLogBase 2 they are [1,1], [2,2], [3,4],
                ' [5,8], [9,16]. With base 10 they are [1,1], [2,10], [11,100]. The Do loop runs
                ' at least once, so an empty selection still writes one row with count 0.
                intInt2 *= intLogBase
                intInt1 = intInt2 \ intLogBase + 1
            Loop Until intCountItem >= intMax
            ' find the biggest Dist value and its chain
            If intCountChain > 0 Then
                ' dtbChain still holds the last interval, sorted ascending, so its final row has
                ' the largest Dist overall. intMax is reused to carry that row's ChainId. This
                ' interval is never empty when any pronoun matched, because it is the one that
                ' brought intCountItem up to intMax.
                intResi = dtbChain(intCountChain - 1)("Dist" & strDistType)
                intMax = dtbChain(intCountChain - 1)("ChainId")
            Else
                intResi = 0
                intMax = 1
            End If
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, strName & strDistType, intResi, intMax, "Global") Then
                Return False
            End If
            ' get the avg Dist value of all pronouns referred to subjects
            dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & ">0 AND " & cstrProSb)
            ' Sum and count go to AddStatRow separately, so an empty selection passes 0 and 0 with
            ' no division here.
            intTotal = 0 : intMax = dtbChain.Length
            For i = 0 To dtbChain.Length - 1
                intTotal += dtbChain(i)("Dist" & strDistType)
            Next
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "Avg" & strName & strDistType, intTotal, intMax, "Global") Then _
                Return False
            ' get the avg Dist value of subject-referring pronouns
            dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & ">0 AND " & cstrProSb & " AND GrRole='Subject'")
            intTotal = 0 : intMax = dtbChain.Length
            For i = 0 To dtbChain.Length - 1
                intTotal += dtbChain(i)("Dist" & strDistType)
            Next
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "AvgSbj" & strName & strDistType, intTotal, intMax, "Global") _
                Then Return False
            Return True
        Catch ex As Exception
            HandleErr("modMain/ChainStatProDist error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function DoChainSbjSwitch(ByRef tdlThis As DataSet, ByRef intCount As Integer) As Boolean
        'Purpose:   Count switches in subject function within chains
        Dim dtbChain() As DataRow, dtbItem() As DataRow
        Dim i As Integer, j As Integer, intChain As Integer

        Try
            If tdlThis Is Nothing Then Return False
            intCount = 0
            dtbChain = tdlThis.Tables("Chain").Select("Len > 1")
            For i = 0 To dtbChain.Length - 1
                intChain = dtbChain(i)("ChainId")
                ' Traces are dropped first, so a trace between two items neither breaks nor
                ' creates a switch. ItemId order decides which items are neighbours.
                dtbItem = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND NPtype <> 'Trace'", "ItemId ASC")
                For j = 1 To dtbItem.Length - 1
                    ' Only a step from subject to non-subject counts, not the step back. Roles
                    ' Subject, Object, Subject, Object give 2.
                    If dtbItem(j)(CAT_GR) <> "Subject" AndAlso dtbItem(j - 1)(CAT_GR) = "Subject" Then
                        intCount = intCount + 1
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            HandleErr("modMain/DoChainSbjSwitch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function DoProtSbjRatio(ByRef tdlThis As DataSet, ByRef intCount As Integer) As Boolean
        'Purpose:   Calculate prot / total ratio, switch / total ratio
        Const cstrPro = "(NPtype='Pro' OR NPtype='PossPro')"
        Dim dtbChain() As DataRow, dtbItem() As DataRow
        Dim i As Integer, j As Integer, intChain As Integer
        Dim intPro As Integer, intIsProt As Integer, intTotal As Integer, intSwitch As Integer
        Dim intFirstForestId As Integer, intLastForestId As Integer, intChainId As Integer
        Dim dblProt As Double, dblTot As Double
        Dim intProAll As Integer, intProSbj As Integer, intNmeSbj As Integer, intSbjZero As Integer

        Try
            If tdlThis Is Nothing Then Return False
            ' intCount returns the number of chains processed.
            intCount = 0 : dblProt = 0 : dblTot = 0
            ' look at each chain
            dtbChain = tdlThis.Tables("Chain").Select("NoTraceLen > 1")
            For i = 0 To dtbChain.Length - 1
                intChain = dtbChain(i)("ChainId")
                dtbItem = tdlThis.Tables("Item").Select("ChainId=" & intChain, "ItemId ASC")
                ' NoTraceLen > 1 is relied on to give at least one item row here. A chain without
                ' items throws and ends the method with False.
                intFirstForestId = dtbItem(0)("forestId")
                intLastForestId = dtbItem(dtbItem.Length - 1)("forestId")
                ' how many items of the chain are subjects
                intIsProt = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND GrRole='Subject'").Length
                ' total prot in between first and last occurance of chain, within each forest (=sum of separate chains)
                intTotal = tdlThis.Tables("Item").Select("forestId>=" & intLastForestId & " AND forestId<=" &
                                                         intFirstForestId & " AND GrRole='Subject'").Length
                dtbItem = tdlThis.Tables("Item").Select("forestId>=" & intLastForestId & " AND forestId<=" &
                                                        intFirstForestId & " AND GrRole='Subject'", "forestId ASC")
                ' Counts changes of ChainId between subjects taken in forestId order; ChainIds 5,
                ' 5, 7, 5 give 2. Subjects within one forest have no set order among themselves.
                intSwitch = 0
                If dtbItem.Length > 0 Then
                    intChainId = dtbItem(0)("ChainId")
                    For j = 1 To dtbItem.Length - 1
                        If intChainId <> dtbItem(j)("ChainId") Then
                            intChainId = dtbItem(j)("ChainId")
                            intSwitch += 1
                        End If
                    Next
                End If
                ' count number of pronouns and Proper Names and Zeros
                intProAll = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND " & cstrPro).Length
                ' ProAll counts Pro and PossPro in any role, while ProSbj counts only plain Pro
                ' subjects. SbjZero counts ZeroSbj regardless of GrRole.
                intProSbj = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND GrRole='Subject' AND NPtype='Pro'").Length
                intNmeSbj = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND GrRole='Subject' AND NPtype='Proper'").Length
                intSbjZero = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND NPtype='ZeroSbj'").Length
                ' Save values
                With dtbChain(i)
                    .Item("SbjIsProt") = intIsProt
                    .Item("SbjCount") = intTotal
                    .Item("SbjSwProtX") = intSwitch
                    .Item("ProAll") = intProAll
                    .Item("ProSbj") = intProSbj
                    .Item("NmeSbj") = intNmeSbj
                    .Item("SbjZero") = intSbjZero
                    ' back to averaging
                    dblProt += intIsProt : dblTot += intTotal
                    intCount += 1
                End With
            Next
            Return True
        Catch ex As Exception
            HandleErr("modMain/DoProtSbjRatio error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function DoSbjRefSwitch(ByRef tdlThis As DataSet, ByRef intCount As Integer, strDomain As String,
                                    ByRef intMaxId As Integer) As Boolean
        'Purpose:   Count switches in subject reference, only to forests in which subj pro occurs
        '           (strDomain = "chunk" / "forest" / "ipcls" / "ipmat" / "ipmat3" / "CountIpAll" / "CountIpMat" / "CountIpMat3")
        Dim dtbItem() As DataRow, strPGN As String
        Dim i As Integer, intCurrent As Integer, intForestId As Integer
        Dim colSeen As StringColl, intMaxCount As Integer = 0

        colSeen = New StringColl()
        Try
            If tdlThis Is Nothing Then Return False
            intCount = 0
            intCurrent = -1
            ' An unknown strDomain matches no case and returns True, with intCount 0 and intMaxId
            ' unchanged.
            Select Case strDomain
                Case "chunk"
                    ' find max ipnum value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPnum DESC")(0)("IPnum")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPnum=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            ' Only the first subject row of a unit is used when it holds several.
                            ' Units without a subject are skipped and do not reset intCurrent, so
                            ' each unit is compared with the previous one that had a subject.
                            ' intMaxId returns the highest id here.
                            intForestId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intForestId
                            ElseIf intCurrent <> intForestId Then
                                intCurrent = intForestId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                Case "forest"
                    ' find max forestId value
                    intMaxId = tdlThis.Tables("Item").Select("", "forestId DESC")(0)("forestId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("forestId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            intForestId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intForestId
                            ElseIf intCurrent <> intForestId Then
                                intCurrent = intForestId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                Case "ipcls"
                    ' find max IPclsId value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPclsId DESC")(0)("IPclsId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPclsId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            intMaxCount += 1
                            intForestId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intForestId
                            ElseIf intCurrent <> intForestId AndAlso intForestId >= 0 Then
                                intCurrent = intForestId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                    ' From here on intMaxId returns the number of units that had a subject, not
                    ' the highest id.
                    intMaxId = intMaxCount
                Case "ipmat"
                    ' find max IPmatId value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPmatId DESC")(0)("IPmatId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPmatId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            intMaxCount += 1
                            intForestId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intForestId
                            ElseIf intCurrent <> intForestId AndAlso intForestId >= 0 Then
                                intCurrent = intForestId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                    intMaxId = intMaxCount
                Case "ipmat3"
                    ' find max IPmatId value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPmatId DESC")(0)("IPmatId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPmatId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            ' PGN comes from the parent Chain row. An item without one makes
                            ' GetParentRow return Nothing, and the method ends with False. Only
                            ' PGN values starting with "3" take part.
                            strPGN = dtbItem(0).GetParentRow("Chain_Item")("PGN").ToString
                            If strPGN <> "" AndAlso Left(strPGN, 1) = "3" Then
                                intMaxCount += 1
                                intForestId = dtbItem(0)("ChainId")
                                If intCurrent < 0 Then
                                    intCurrent = intForestId
                                ElseIf intCurrent <> intForestId AndAlso intForestId >= 0 Then
                                    intCurrent = intForestId ' switch
                                    intCount = intCount + 1
                                End If
                            End If
                        End If
                    Next
                    intMaxId = intMaxCount
                Case "CountIpAll"
                    dtbItem = tdlThis.Tables("Item").Select("GrRole='Subject'", "IPmatId DESC")
                    intMaxCount = dtbItem.Length
                    For i = 0 To dtbItem.Length - 1 ' each clause
                        intForestId = dtbItem(i)("ChainId")
                        If Not colSeen.Exists(intForestId) Then
                            ' Rows come sorted by IPmatId descending, so the flag lands on each
                            ' chain's first subject row in that order. intCount is the number of
                            ' distinct chains serving as subject; intMaxId is the number of
                            ' subject rows.
                            colSeen.Add(dtbItem(i)("ChainId"), "")
                            dtbItem(i)("SbjRefAll") = "True"
                        End If
                    Next
                    intCount = colSeen.Count()
                    intMaxId = intMaxCount
                Case "CountIpMat"
                    ' Keeps only clause labels beginning with IP-MAT.
                    dtbItem = tdlThis.Tables("Item").Select("GrRole='Subject' AND IPclsLb LIKE 'IP-MAT*'",
                                                            "IPmatId DESC")
                    intMaxCount = dtbItem.Length
                    For i = 0 To dtbItem.Length - 1 ' each clause
                        intForestId = dtbItem(i)("ChainId")
                        If Not colSeen.Exists(intForestId) Then
                            colSeen.Add(dtbItem(i)("ChainId"), "")
                            dtbItem(i)("SbjRefMat") = "True"
                        End If
                    Next
                    intCount = colSeen.Count()
                    intMaxId = intMaxCount
                Case "CountIpMat3"
                    dtbItem = tdlThis.Tables("Item").Select("GrRole='Subject' AND IPclsLb LIKE 'IP-MAT*'",
                                                            "IPmatId DESC")
                    intMaxCount = 0
                    For i = 0 To dtbItem.Length - 1 ' each clause
                        intForestId = dtbItem(i)("ChainId")
                        strPGN = dtbItem(i).GetParentRow("Chain_Item")("PGN").ToString
                        If strPGN <> "" AndAlso Left(strPGN, 1) = "3" Then
                            If Not colSeen.Exists(intForestId) Then
                                colSeen.Add(dtbItem(i)("ChainId"), "")
                                dtbItem(i)("SbjRefMat3") = "True"
                            End If
                            ' intMaxCount counts every qualifying subject row, repeats included,
                            ' while intCount counts each chain once.
                            intMaxCount += 1
                        End If
                    Next
                    intCount = colSeen.Count()
                    intMaxId = intMaxCount
            End Select
            Return True
        Catch ex As Exception
            HandleErr("modMain/DoSbjRefSwitch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function ChainStatFreq(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String,
                                   Optional bTraces As Boolean = True) As Boolean
        'Purpose:   Frequency statistics for a chain characteristic
        Dim dtbChain() As DataRow
        Dim intStep As Integer, intInt1 As Integer, intInt2 As Integer, intMax As Integer, intCount As Integer = 0

        Try
            If tdlThis Is Nothing Then Return False
            ' count chains of length <=1, <=2, <=4, ...
            intInt1 = 1
            intInt2 = 1
            If bTraces Then
                ' Every chain counts here, so each needs a Len of at least 1 for the loop to end.
                intMax = tdlThis.Tables("Chain").Rows.Count
            Else
                ' Chains with NoTraceLen 0 fall in no interval starting at 1, so they are left out
                ' of intMax. Counting them would keep the loop from ever reaching it.
                intMax = tdlThis.Tables("Chain").Select("NoTraceLen > 0").Length
            End If
            Do
                If bTraces Then
                    dtbChain = tdlThis.Tables("Chain").Select("Len >= " & intInt1 & " AND Len <= " & intInt2)
                Else
                    dtbChain =
                        tdlThis.Tables("Chain").Select("NoTraceLen >= " & intInt1 & " AND NoTraceLen <= " & intInt2)
                End If
                If Not AddStatRow(tdlThis, strFile, intColumn, intInt1, intInt2, strName, dtbChain.Length, intMax,
                                  "Interval") Then Return False
                intCount += dtbChain.Length
                intInt2 *= intLogBase
                intInt1 = intInt2 \ intLogBase + 1
            Loop Until intCount >= intMax
            Return True
        Catch ex As Exception
            HandleErr("modMain/ChainStatFreq error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function ShowOneChain(ByRef tdlThis As DataSet, intChainId As Integer, ByRef colThis As StringColl,
                                  ByRef colIndex As StringColl) As Boolean
        'Purpose:   Show one chain as an HTML table and add a link to it to colIndex
        Dim dtbChain() As DataRow, dtbItem() As DataRow, dtrItem As DataRow
        Dim i As Integer, intLen As Integer = 0, colList As StringColl = New StringColl, strNode As String = ""

        Try
            If tdlThis Is Nothing OrElse colThis Is Nothing Then Return False
            ' build a list of all the items in <chainid>
            colList.Add( _
                "<tr><td nowrap>Loc:</td><td nowrap>RefType</td><td nowrap>Syntax</td><td nowrap>NPtype</td><td nowrap>GrRole</td><td nowrap>Node</td></tr>", "")
            dtbItem = tdlThis.Tables("Item").Select("ChainId=" & intChainId)
            intLen = dtbItem.Length
            For i = 0 To intLen - 1
                dtrItem = dtbItem(i)
                strNode = dtrItem("Node")
                colList.Add( _
                    "<tr><td nowrap>" & dtrItem("Loc") & "</td>" & "<td nowrap>" & dtrItem("RefType") & "</td>" &
                    "<td nowrap>" & dtrItem("Syntax") & "</td>" & "<td nowrap>" & dtrItem(CAT_NPTYPE) & "</td>" &
                    "<td nowrap>" & dtrItem(CAT_GR) & "</td>" & "<td>" & strNode & "</td>", "")
                dtrItem = Nothing
                ' Every row but the last ends with a "points to..." cell. Rows follow the order
                ' Select returned, which is not sorted explicitly.
                If i < intLen - 1 Then
                    colList.Add("<td nowrap>points to...</td></tr>", "")
                Else
                    colList.Add("<td></td></tr>", "")
                End If
            Next
            colList.Add("</table>", "")
            ' Output order is heading, optional statistics, then the table. "<br><table>" opens it
            ' below, and colList already ends with "</table>".
            colThis.Add("<p><a name='" & GetAnchor(intChainId) & "'><b>" & "Antecedent chain #" & intChainId &
                        " </b></a> (len=" & intLen & ")", "")
            ' These Chain columns are filled by DoProtSbjRatio, which handles only chains with
            ' NoTraceLen > 1.
            If intLen > 1 Then
                dtbChain = tdlThis.Tables("Chain").Select("ChainId=" & intChainId)
                If dtbChain.Length > 0 Then colThis.Add(" ProtIsSbj=" & dtbChain(0)("SbjIsProt") & " ProtSbjSw=" &
                                                         dtbChain(0)("SbjSwProtX") & " NumSbj=" & dtbChain(0)("SbjCount") &
                                                         " ProAll=" & dtbChain(0)("ProAll") & " ProSbj=" &
                                                         dtbChain(0)("ProSbj") & " NmeSbj=" & dtbChain(0)("NmeSbj") &
                                                         " SbjZero=" & dtbChain(0)("SbjZero"), "")
            End If

            colThis.Add("<br><table>", "")
            colThis.Add(colList.Text, "")
            ' colIndex is keyed by chain length. strNode is the Node of the last listed item, or
            ' empty for a chain without items.
            colIndex.Add(intLen, "<a href='#" & GetAnchor(intChainId) & "'>" & intChainId & "</a> (" & strNode & ")")
            Return True
        Catch ex As Exception
            HandleErr("modMain/ShowOneChain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function GetAnchor(intNum As Integer) As String
        Try
            ' Pads to four digits: 7 gives "a0007", 12345 gives "a12345". Link and target both
            ' come from here, so they always match.
            Return "a" & Format(intNum, "0000")
        Catch ex As Exception
            HandleErr("modMain/GetAnchor error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function


    Public Function GetName(strQuestion As String, Optional strDefault As String = "") As String
        'Purpose:   Ask the name of something
        Dim frmThis As Cesax.frmGetName, strLine As String = ""

        Try
            ' My.Forms gives the default instance, so the same form is reused; Text and
            ' DefaultValue are reset on each call.
            frmThis = My.Forms.frmGetName
            frmThis.Text = strQuestion
            frmThis.DefaultValue = strDefault
            ' Any result other than OK returns an empty string, as does OK with only blanks.
            ' Callers cannot tell a cancel from an empty entry.
            Select Case frmThis.ShowDialog()
                Case Windows.Forms.DialogResult.OK : strLine = frmThis.ElementName
                Case Windows.Forms.DialogResult.Cancel : Return ""
            End Select
            frmThis = Nothing
            strLine = Trim(strLine)
            Return strLine
        Catch ex As Exception
            HandleErr("modMain/GetName error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    Public Function RefChainSave() As Boolean
        'Purpose:   Save a file with the table of chains.
        Dim strFile As String
        Try
            ' A Nothing string equals "" in this comparison, so an unset strCurrentFile also
            ' returns False.
            Select Case strCurrentFile
                Case "" : Return False
            End Select
            If tdlRefChain Is Nothing Then Return False
            ' find a file name
            strFile = Path.GetDirectoryName(strCurrentFile) & "\" & Path.GetFileNameWithoutExtension(strCurrentFile) &
                      "_Chains.xml"
            tdlRefChain.WriteXml(strFile)

            Status("Saved: " & strFile, -1)
            Return True
        Catch ex As Exception
            HandleErr("modMain/RefChainSave error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

End Module

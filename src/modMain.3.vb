Imports System.IO
Imports System.Xml

Partial Module modMain


    Public Function MakeChart(ByVal bDoSub As Boolean, ByVal bAllSc As Boolean, ByVal strOutType As String,
      ByVal intV1ptc As Integer, ByVal intV2ptc As Integer, ByVal intSptc As Integer) As Boolean
        'Based on the outlines produced by specified function, produce a chart of the form
        'Visualize each outline with the lexical tree horizontally at each node.
        Dim intV1, intV2, intSlotNumber As Integer
        Dim intPct As Integer
        Dim strChartContent As String = ""
        Dim strSlotChart As String = ""
        Dim strLoc As String = ""
        Dim strEngText, strOrgText As String
        Dim strOutName As String
        Dim intSectionLineFirst, intSectionLineLast As Integer
        Dim ndStart, ndFinish As XmlNode
        Dim ndClauseKid As XmlNode
        Dim drowClause As DataRow
        Dim colstrChart As StringColl = New StringColl
        Dim strWordChart As StringColl = New StringColl

        Try
            If InitChart() = False Then
                Status("Could not initialize [Chart]", -1)
                Return False
            End If

            If bAllSc = True Then
                'Make a chart for the entire corpus

                ndStart = pdxList(0)
                If ndStart Is Nothing Then
                    Status("MakeChart error: cannot find first line", -1)
                    Return False
                End If
                ndFinish = pdxList(pdxList.Count - 1)
            Else
                'Make a chart for the current section
                ndStart = pdxSection(intCurrentSection)
                If ndStart Is Nothing Then
                    Status("MakeChart error: cannot find first line", -1)
                    Return False
                End If

                If intCurrentSection = pdxSection.Count - 1 Then
                    ' The last section has no following section start, so it runs to the last
                    ' forest sibling.
                    ndFinish = ndStart.SelectSingleNode("./following-sibling::forest[last()]")
                Else
                    ' A section ends on the sibling just before the next section's first forest.
                    ndFinish = pdxSection(intCurrentSection + 1)
                    ndFinish = ndFinish.PreviousSibling
                End If
            End If

            If ndFinish Is Nothing Then
                ' With no finish node, the bound falls back to the corpus line count, so the loop
                ' then stops at the last sibling.
                intSectionLineLast = pdxList.Count
            Else
                ' The line count is the forestId span of the range, counted inclusively. For
                ' example, start forestId 12 and finish forestId 20 give 9 lines, and this bounds
                ' the loop below.
                intSectionLineLast = CInt(CDbl(ndFinish.Attributes("forestId").Value) -
                         CDbl(ndStart.Attributes("forestId").Value) + 1)
            End If

            colstrChart.Add("<html><head><style type=""Text/css"">" & vbCrLf &
                 "tr.top td { border-top: 1px solid black; }" & vbCrLf &
                 "tr.bottom td { border-bottom: 1px solid black; }" & vbCrLf &
                 "tr.row td:first-child { border-left: thin solid black; }" & vbCrLf &
                 "tr.row td:last-child { border-right: thin solid black; }" & vbCrLf &
                 "td.verb { background: lightyellow; }" & vbCrLf &
                 "</style></head><body>", "")
            strWordChart.Add("<table><tr><td>Line</td><td>Const</td><td>Text</td></tr>", "")

            intSectionLineFirst = 1
            ' The loop stops at whichever comes first: the end of the siblings or the computed
            ' line count.
            Do While (Not ndStart Is Nothing) AndAlso (intSectionLineFirst <= intSectionLineLast)
                intPct = (intSectionLineFirst * 100) \ intSectionLineLast
                Status("Charting " & intPct & "%", intPct)
                If GetForestLoc(ndStart, strLoc) = False Then
                    Status("MakeChart error: cannot find location of line " & intSectionLineFirst, -1)
                    Return False
                End If
                strEngText = GetSeg(ndStart, strCurrentTransLang)
                strOrgText = GetSeg(ndStart, "org")
                strWordChart.Add("<tr><td>" & strLoc & "</td><td>", "")

                ' Add the full vernacular text to Chart table first
                drowClause = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                drowClause("Vern") = strOrgText
                drowClause("Eng") = strEngText
                drowClause("LocId") = strLoc
                drowClause("Type") = "Full"

                ndClauseKid = ndStart.FirstChild
                Do Until ndClauseKid Is Nothing
                    If ndClauseKid.Name = "eTree" Then
                        ' if this is the main clausal consituent in the funtional category vector
                        If DoLike(ndClauseKid.Attributes("Label").Value, "IP-MAT*|S|CP-QUE*|CP-EXL*") Then
                            drowClause = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            drowClause("Vern") = NodeText(ndClauseKid, False)
                            drowClause("Eng") = "" ' This is a manual field - no translation for now
                            drowClause("LocId") = strLoc
                            ' A few samples of how to evaluate the label
                            If DoLike(ndClauseKid.Attributes("Label").Value, "CP-QUE*|CP-EXL*") Then
                                drowClause("Type") = "MainWh"
                            Else
                                drowClause("Type") = "Main"
                            End If
                            strWordChart.Add(ChartNode(ndClauseKid, drowClause, bDoSub, False), "")
                            ' This is a sub clause
                        ElseIf DoLike(ndClauseKid.Attributes("Label").Value, "IP*|SBAR") Then
                            drowClause = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            drowClause("Vern") = NodeText(ndClauseKid, False)
                            drowClause("Eng") = "" ' This is a manual field - no translation for now
                            drowClause("LocId") = strLoc
                            ' A few samples of how to evaluate the label
                            If DoLike(ndClauseKid.Attributes("Label").Value, "IP-IMP*") Then
                                drowClause("Type") = "MainImp"
                            Else
                                drowClause("Type") = "Sub"
                            End If
                            ' Subordinate clauses always get a Clause row, but their word-order
                            ' text is only added for "Chart" output.
                            If strOutType = "Chart" Then
                                strWordChart.Add(
                 ChartNode(ndClauseKid, drowClause, bDoSub, drowClause("Type") = "Sub"), "")
                            End If
                        ElseIf ndClauseKid.Attributes("Label").Value <> "CODE" Then
                            strWordChart.Add("(" & ndClauseKid.Attributes("Label").Value & " " & NodeText(ndClauseKid, False) & ")", "")
                        End If
                    End If
                    ndClauseKid = ndClauseKid.NextSibling
                Loop

                strWordChart.Add("</td><td>" & strOrgText & "</td></tr>", "")
                ' Conditionally add the full English text to WordChart
                If strEngText <> "" Then strWordChart.Add("<tr><td colspan=2>-</td><td>" & strEngText & "</td></tr>", "")
                ndStart = ndStart.NextSibling
                intSectionLineFirst = intSectionLineFirst + 1
            Loop
            strWordChart.Add("</table>", "")

            Select Case strOutType
                Case "WordOrder"
                    colstrChart.Add(strWordChart.Text, "")
                Case "Chart"
                    'Add Chart Slotting
                    colstrChart.Add("<h1>Slotting</h1>", "")
                    ' intSlotNumber, intV1 and intV2 are not set anywhere else in this function.
                    ' The quantity and table steps use whatever values they hold after this call.
                    ' A failure here is only logged, and the report is still written.
                    If Not DoChartSlots(intSlotNumber, intV1ptc, intV2ptc, intSptc, intV1, intV2, strSlotChart) Then
                        Logging("Problem determining chart slots", True)
                    End If
                    colstrChart.Add(strSlotChart, "")
                    colstrChart.Add(DoChartQuant(intSlotNumber, intV1, intV2), "")
                    colstrChart.Add(DoChartTable(intSlotNumber, intV1, intV2), "")
            End Select
            colstrChart.Add("</body></html>", "")
            strChartContent = colstrChart.Text
            ' For example, "C:\a\text.psdx" with "Chart" becomes "C:\a\text_Chart.htm". An
            ' existing file is overwritten.
            strOutName = Path.GetDirectoryName(strCurrentFile) & "\" & Path.GetFileNameWithoutExtension(strCurrentFile) & "_" & strOutType & ".htm"
            File.WriteAllText(strOutName, strChartContent, System.Text.Encoding.UTF8)
            frmMain.wbReport.DocumentText = strChartContent
            Status("File has been saved: " & strOutName, -1)
            ' The chart DataSet is saved next to the source file as "<name>_chart.xml".
            strOutName = Path.GetDirectoryName(strCurrentFile) & "\" & Path.GetFileNameWithoutExtension(strCurrentFile) & "_chart.xml"
            tdlChart.WriteXml(strOutName)
            Return True

        Catch ex As Exception
            HandleErr("modMain/MakeChart error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function
    Private Function DoChartQuant(ByVal intSlotNumber As Integer, ByVal intV1 As Integer, ByVal intV2 As Integer) As String
        Dim drowC(), drowSo() As DataRow
        Dim strOut As StringColl = New StringColl
        Dim intSlot, intClause, intCCTot As Integer
        Dim dbEntropy, dbCCTotal, dbUsage As Double
        Dim colstrLabels As StringColl = New StringColl

        Try
            If tdlChart Is Nothing Then Return (False)
            If tdlChart.Tables("Clause").Rows.Count = 0 Then Return (False)
            If tdlChart.Tables("Const").Rows.Count = 0 Then Return (False)

            strOut.Add("<h3>Chart quantities</h3><table><tr><td><b>Slot</b></td><td><b>Entropy</b></td><td><b>Usage</b></td><td><b>Fit</b></td></tr>", "")


            drowC = tdlChart.Tables("Clause").Select("", "ClauseId ASC")
            If drowC.Length = 0 Then Return ("")

            For intSlot = 1 To intSlotNumber
                Dim intPct As Integer = (100 * intSlot) \ intSlotNumber
                Status("Quantities " & intPct & "%", intPct)
                ' For each slot, cycle through each clause, find its constituent (if any)
                ' in the current slot, get its label, and record if that label is new.
                ' Then determine entropy, usage, and fit for that slot.
                intCCTot = 0
                colstrLabels.Clear()
                ' A clause counts once per slot, and only the label of its first constituent in
                ' that slot is recorded.
                For intClause = 0 To drowC.Length - 1
                    drowSo = tdlChart.Tables("Const").Select("ClauseId=" & drowC(intClause)("ClauseId") & _
                                       " AND SlotNo=" & intSlot)
                    If drowSo.Length > 0 Then
                        intCCTot = intCCTot + 1
                        colstrLabels.AddUnique(drowSo(0)("Label").ToString, "")
                    End If
                Next intClause
                ' Entropy is distinct labels per filled clause, times 100. For example, 3 labels
                ' over 12 filled clauses gives 25. With one or no filled clause it is -1.
                If intCCTot > 1 Then
                    dbEntropy = 100 * (CDbl(colstrLabels.Count()) / CDbl(intCCTot))
                Else
                    dbEntropy = -1
                End If
                ' Share of all clauses that fill this slot. For example, 12 of 40 gives 30. This
                ' is shown in the Usage column.
                dbCCTotal = 100 * (CDbl(intCCTot) / CDbl(drowC.Length))
                ' Shown in the Fit column. For example, Log(30 / 25) is about 0.18. When entropy
                ' is -1, the ratio is not positive and Math.Log yields NaN, or -Infinity when the
                ' share is 0.
                dbUsage = Math.Log(dbCCTotal / dbEntropy)
                ' Each row contains its slot number, so AddUnique never drops a row here.
                strOut.AddUnique("<tr><td>" &
                            intSlot & "</td><td>" & Format(dbEntropy, "0.00") & "</td><td>" &
                            Format(dbCCTotal, "0.00") & "</td><td>" & Format(dbUsage, "0.00") & "</td></tr>", "")
            Next intSlot
            strOut.Add("</table>", "") ' Close out the table

            Return (CType(strOut, StringColl).Text)
        Catch ex As Exception
            HandleErr("modMain/DoChartQuant error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ("")
        End Try
    End Function
    Private Function DoChartTable(ByRef intSlotNumber As Integer, ByVal intV1 As Integer, ByVal intV2 As Integer) As String
        Dim i, J, x, intPct, intLineStart As Integer
        Dim strText, strLabel As String
        Dim strOut As StringColl = New StringColl

        Try
            If tdlChart Is Nothing Then Return (False)
            If tdlChart.Tables("Clause").Rows.Count = 0 Then Return (False)
            If tdlChart.Tables("Const").Rows.Count = 0 Then Return (False)

            strOut.Add("<table><tr class=""bottom""><td><b>LocId</b></td>", "")
            Dim drowC(), drowSo() As DataRow
            For i = 1 To intSlotNumber
                ' Slot 1 is always headed Conj, even if intV1 or intV2 equals 1. Its cells are
                ' still shaded as a verb slot in that case.
                If i = 1 Then
                    strOut.Add("<td><b>Conj</b></td>", "")
                ElseIf i = intV1 Then
                    strOut.Add("<td><b>V1</b></td>", "")
                ElseIf i = intV2 Then
                    strOut.Add("<td><b>V2</b></td>", "")
                Else
                    strOut.Add("<td><b>Slot" & i & "</b></td>", "")
                End If
            Next i
            strOut.Add("</tr>", "")
            drowC = tdlChart.Tables("Clause").Select("", "ClauseId ASC")
            For i = 0 To drowC.Length - 1
                intPct = (100 * (i + 1)) \ drowC.Length
                Status("Charting " & intPct & "%", intPct)
                ' Clauses without constituent rows under the "Clause_Const" relation are left out
                ' of the table.
                If drowC(i).GetChildRows("Clause_Const").Length > 0 Then
                    intLineStart = drowC(i)("ClauseId")
                    ' Create vernacular constituent text line
                    strOut.Add("<tr><td>" & drowC(i)("LocId") & "</td>", "")

                    'Do the language first
                    For J = 1 To intSlotNumber
                        drowSo = tdlChart.Tables("Const").Select("ClauseId=" & intLineStart &
                                                                 " AND SlotNo='" & J & "'")
                        strText = ""
                        ' A single constituent shows only its text. Several show "(Label Text)"
                        ' joined by line breaks, and an empty slot leaves the cell blank.
                        If drowSo.Length = 1 Then
                            strText = drowSo(0)("Text")
                        Else
                            ' Multiple constituents in this slot here
                            For x = 0 To drowSo.Length - 1
                                If strText <> "" Then
                                    strText = strText & "<br>"
                                End If

                                strText = strText & "(" &
                                   drowSo(x)("Label") & " " & drowSo(x)("Text") & ")"
                            Next x
                        End If
                        If J = intV1 OrElse J = intV2 Then
                            ' Mark any verb slots (if marked)
                            strOut.Add("<td class=""verb"">" & strText & "</td>", "")
                        Else
                            strOut.Add("<td>" & strText & "</td>", "")
                        End If
                    Next J
                    strOut.Add("</tr>", "")
                    'Do the label now
                    If drowC(i)("Type") = "Main" Then
                        strOut.Add("<tr class=""bottom""><td>&nbsp;</td>", "")
                    Else
                        strOut.Add("<tr class=""bottom""><td><font color='red' size='1'>" & drowC(i)("Type") & "</font></td>", "")
                    End If
                    For J = 1 To intSlotNumber
                        drowSo = tdlChart.Tables("Const").Select("ClauseId=" & intLineStart &
                                                                 " AND SlotNo='" & J & "'")
                        ' The label text starts non-empty, so every label is preceded by a space.
                        strLabel = "<font color='blue' size='1'>"
                        For x = 0 To drowSo.Length - 1
                            If strLabel <> "" Then strLabel = strLabel & " "
                            strLabel = strLabel & drowSo(x)("Label")
                            If drowSo(x)("Label").ToString = "" Then strLabel = strLabel & "&nbsp;"
                        Next x
                        ' An empty slot gets a non-breaking space so the label cell is not empty.
                        If drowSo.Length = 0 Then strLabel = strLabel & "&nbsp;"
                        If J = intV1 OrElse J = intV2 Then
                            strOut.Add("<td class=""verb"">" & strLabel & "</font></td>", "")
                        Else
                            strOut.Add("<td>" & strLabel & "</font></td>", "")
                        End If
                    Next J

                    strOut.Add("</tr>", "")

                End If
            Next i

            strOut.Add("</table>", "")

            Return (CType(strOut, StringColl).Text)
        Catch ex As Exception
            HandleErr("modMain/DoChartTable error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ("")
        End Try

    End Function

End Module

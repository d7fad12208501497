Partial Module modMain

  '--generates slot numbers for chart constituents (consts) in tdlChart
  Private Function DoChartSlots _
    (ByRef intSlotNumber As Integer, intV1perc As Integer, intV2perc As Integer, intSperc As Integer, _
     ByRef intV1 As Integer, ByRef intV2 As Integer, ByRef strMsg As String) _
    As Boolean

    Dim colInitial As New Collection
    Dim intClauseId As Integer
    Dim dtrLast As DataRow, dtrChildren() As DataRow, dtr As DataRow

    Try
      ' Returns False without touching intSlotNumber when the chart is missing or either table is
      ' empty.
      If (tdlChart Is Nothing) Then Return False
      If tdlChart.Tables("Clause").Rows.Count = 0 Then Return False
      If tdlChart.Tables("Const").Rows.Count = 0 Then Return False

      ' At least two columns always exist, since a non-Conj first constituent takes column 2.
      intSlotNumber = 2

      'now go through children; if the 1st is Conj give it slot 1, else slot 2
      Dim intXX As Integer, intChild As Integer, intPercentComplete As Integer, strCompareField As Object
      Dim intExtra As Integer, intV1slot As Integer, intV2slot As Integer
      Dim x As Integer, intMin As Integer, intMax As Integer
      Dim intSbjSlot As Integer, intSlot As Integer, intPrevSlot As Integer
      Dim intOblCounter As Integer, intLastSlot As Integer
      Dim dtrClauses() As DataRow

      ' This pass covers only clauses whose Type is not 'Full'; later phases treat all clauses.
      dtrClauses = tdlChart.Tables("Clause").Select("Type <> 'Full'", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        ' Using intXX + 1 makes the last clause report exactly 100, e.g. 3 clauses give 33, 66,
        ' 100.
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Conjunctions " & intPercentComplete & "%", intPercentComplete)

        ' Child-row order is treated as word order throughout; every phase compares neighbouring
        ' children.
        dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

        intSlot = 1

        If dtrChildren.Length > 0 Then

          dtr = dtrChildren(0)
          If dtr IsNot Nothing Then
            ' A leading Conj takes column 1; any other first constituent starts at column 2.
            If (dtr("Label") = "Conj") Then
              dtr("SlotNo") = 1
            Else
              dtr("SlotNo") = 2
              intSlot = 2
            End If
          End If

          dtrLast = dtr
          For intChild = 1 To dtrChildren.Length - 1
            dtr = dtrChildren(intChild)
            If (dtrLast Is Nothing) Then
              intSlot = intSlot + 1
              dtr("SlotNo") = intSlot
              If (intSlot > intSlotNumber) Then intSlotNumber = intSlot
            Else
              ' Appos and a run of equal labels share the preceding constituent's column; any
              ' other label opens the next column.
              If (dtr("Label") = "Appos") Then
                dtr("SlotNo") = intSlot
              ElseIf (dtr("Label") = dtrLast("Label")) Then
                dtr("SlotNo") = intSlot
              Else
                intSlot = intSlot + 1
                dtr("SlotNo") = intSlot
                If (intSlot > intSlotNumber) Then intSlotNumber = intSlot
              End If
            End If

            dtrLast = dtr
          Next
        End If
      Next

      '#### Phase One: get the basic, pre-V1 slots

      'conflate the adverbial constituents before V1 into one slot
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Conflating " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'v1 exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='V1'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1
            strCompareField = dtrChildren(intChild)("Label")
            If (strCompareField = "V1") Then
              Exit For
            ElseIf (strCompareField = "AP" Or _
                    strCompareField = "PP" Or _
                    strCompareField = "PpCl" Or _
                    strCompareField = "SubCl" Or _
                    strCompareField = "AdjP") Then
              ' The first pre-V1 adverbial keeps its slot; each later one takes that slot and all
              ' children after it move one column left to close the gap. Example: AP 2, PP 3, V1 4
              ' becomes AP 2, PP 2, V1 3.
              If (intSlot < 0) Then
                intSlot = dtrChildren(intChild)("SlotNo")
              Else
                dtrChildren(intChild)("SlotNo") = intSlot
                For x = intChild + 1 To dtrChildren.Length - 1
                  dtrChildren(x)("SlotNo") = dtrChildren(x)("SlotNo") - 1
                Next
              End If
            End If
          Next
        End If
      Next

      'make another pass to get V1
      strMsg = ""
      ' strMsg was just cleared and now collects each frequency table as HTML. V1 defaults to
      ' column 3 when the cut-off is never exceeded; V2 below uses intV1 as its minimum.
      If GetChartSlot("V1", intV1perc, 2, intV1, strMsg) = False Then
        modAux.Status("Could not get V1 slot", -1)
        Return False
      End If

      'find out how much to shift V1 and the right argts
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting V1 " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'v1 exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='V1'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          'find V1
          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1

            If (dtrChildren(intChild)("Label") = "V1") Then
              'v1
              If (dtrChildren(intChild)("SlotNo") >= intV1) Then
                'already fixed
                Exit For
              Else
                ' V1 and every constituent after it shift by the same amount, keeping their
                ' relative spacing.
                intExtra = intV1 - dtrChildren(intChild)("SlotNo")
                For x = intChild To dtrChildren.Length - 1
                  dtrChildren(x)("SlotNo") = dtrChildren(x)("SlotNo") + intExtra
                Next
                ' After the loop x equals the child count, so x - 1 is the last child; its new
                ' slot is the widest reached and can raise the column count.
                If (dtrChildren(x - 1)("SlotNo") > intSlotNumber) Then
                  intSlotNumber = dtrChildren(x - 1)("SlotNo")
                End If

                'v1 already there, don't continue
                Exit For
              End If
            End If
          Next
        End If
      Next

      '#### Phase Two: V2

      'get the V2 slot
      If GetChartSlot("V2", intV2perc, intV1, intV2, strMsg) = False Then
        modAux.Status("Could not get V2 slot", -1)
        Return False
      End If

      'find out how much to shift V2 and the right argts
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting V2 " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'v2 exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='V2'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          'find V2
          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1

            If (dtrChildren(intChild)("Label") = "V2") Then
              'v2
              If (dtrChildren(intChild)("SlotNo") >= intV2) Then
                'already fixed
                Exit For
              Else
                intExtra = intV2 - dtrChildren(intChild)("SlotNo")
                For x = intChild To dtrChildren.Length - 1
                  dtrChildren(x)("SlotNo") = dtrChildren(x)("SlotNo") + intExtra
                Next
                ' As for V1, x - 1 is the last child here, so the shifted tail can widen the
                ' chart.
                If (dtrChildren(x - 1)("SlotNo") > intSlotNumber) Then
                  intSlotNumber = dtrChildren(x - 1)("SlotNo")
                End If
                Exit For
              End If
            End If
          Next
        Else
          'no v2 in this clause, push the constituents from the V2 slot onwards one slot to the right
          dtrChildren = tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND SlotNo >= " & intV2, "SlotNo ASC")
          For intChild = 0 To dtrChildren.Length - 1
            dtr = dtrChildren(intChild)
            dtr("SlotNo") = dtr("SlotNo") + 1
          Next
        End If
      Next

      '#### Phase Three:  subject

      'get the Sbj
      If GetChartSlot("S", intSperc, 2, intSbjSlot, strMsg) = False Then
        modAux.Status("Could not get Sbj slot", -1)
        Return False
      End If

      'check if sbj has landed on v2 slot
      If intV2 = intSbjSlot Then
        If (intSbjSlot > 2) Then
          intSbjSlot = intSbjSlot - 1
          strMsg = strMsg & "<br>Sbj slot shifted left to avoid collision with V2 slot" & vbCrLf
        End If
      End If
      If intV1 = intSbjSlot Then
        If (intSbjSlot > 2) Then
          intSbjSlot = intSbjSlot - 1
          strMsg = strMsg & "<br>Sbj slot shifted left to avoid collision with V1 slot" & vbCrLf
        End If
      End If
      If intV1 = intSbjSlot OrElse intV2 = intSbjSlot Then
        strMsg = strMsg & "<br>Sbj slot collides with V1 or V2 slot, but this is unavoidable here" & vbCrLf
      End If

      'find out how much to shift S and the right argts
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting S " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'S exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='S'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          'find S
          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1
            If (dtrChildren(intChild)("Label") = "S") Then
              intSlot = dtrChildren(intChild)("SlotNo")
              If intSlot >= intSbjSlot Then
                Exit For
              ElseIf intSlot < intV1 - 1 Then
                ' When at least two constituents follow S, S moves up next to the one after it;
                ' otherwise it goes just before the V1 column.
                If intChild + 1 < dtrChildren.Length - 1 Then
                  intLastSlot = dtrChildren(intChild + 1)("SlotNo")
                  If intSlot >= intLastSlot - 1 Then Exit For
                  dtrChildren(intChild)("SlotNo") = intLastSlot - 1
                Else
                  dtrChildren(intChild)("SlotNo") = intV1 - 1
                End If
                Exit For
              End If
            End If
          Next
        End If
      Next

      'final adverbial, infinitive and subordinate clauses all go into the last slot
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting final clauses " & intPercentComplete & "%", intPercentComplete)
        dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")
        If dtrChildren.Length > 0 Then
          intChild = dtrChildren.Length - 1
          If (DoLike(dtrChildren(intChild)("Label"), "AdvCl|InfCl|SubCl")) Then
            ' intSlotNumber is the widest column tracked so far, so these clauses share the
            ' rightmost column wherever the shifts left them.
            dtrChildren(intChild)("SlotNo") = intSlotNumber
          End If
        End If
      Next

      'now that final clauses have been done:
      'time to count the XPs in the middlefield.
      Dim intXP As Integer, strClause As String, intV1ch As Integer, intV2ch As Integer
      intXP = 0
      intOblCounter = 0

      dtrClauses = tdlChart.Tables("Clause").Select("Type LIKE 'Sub*'", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Middlefield " & intPercentComplete & "%", intPercentComplete)

        dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")
        intV1ch = -1
        intV2ch = -1
        For intChild = 0 To dtrChildren.Length - 1
          If (dtrChildren(intChild)("Label") = "V1") Then
            intV1ch = intChild
          ElseIf (dtrChildren(intChild)("Label") = "V2") Then
            intV2ch = intChild
            Exit For
          End If
        Next

        ' Index 0 is excluded, so a clause starting with V1 is not counted; intV1ch is the last V1
        ' before the first V2, and a V2 ahead of every V1 leaves the clause out.
        If intV1ch > 0 AndAlso intV2ch > 0 Then
          'count the arguments between V1 and V2
          intOblCounter = intOblCounter + 1
          ' One constituent between V1 and V2 is marked red unless its label matches
          ' NEG*|Neg*|AP|FP|ALSO; two or more are always red; adjacent verbs are listed unmarked.
          If intV1ch + 2 = intV2ch Then
            If (Not DoLike(dtrChildren(intV1ch + 1)("Label"), "NEG*|Neg*|AP|FP|ALSO")) Then
              intXP = intXP + 1
              strMsg = strMsg & "<br><font color='red'>" & intOblCounter & " " & ChartClause(dtrChildren) & "</font>" & vbCrLf
            End If
          ElseIf intV1ch + 2 < intV2ch Then
            intXP = intXP + 1
            strMsg = strMsg & "<br><font color='red'>" & intOblCounter & " " & ChartClause(dtrChildren) & "</font>" & vbCrLf
          Else
            strMsg = strMsg & "<br>" & intOblCounter & " " & ChartClause(dtrChildren) & vbCrLf
          End If
        End If
      Next

      strMsg = strMsg & "<br>V1...V2 = " & intOblCounter & " while V1-XP-V2 = " & intXP & vbCrLf

      ' The slot count is prepended so it heads the report.
      strMsg = "<br>Number of slots = " & intSlotNumber & "<br><br>" & strMsg & vbCrLf

      modAux.Status("", -1)

      Return True

    Catch ex As Exception
      HandleErr("modMain/DoChartSlots error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Renders each constituent as [Label text] separated by spaces; Nothing yields an empty string.
  ''' </summary>
  Private Function ChartClause(ByRef dtrChildren() As DataRow) As String
    Dim strReturn As String, intChild As Integer

    strReturn = ""
    Try
      If (dtrChildren Is Nothing) Then Return ""
      For intChild = 0 To dtrChildren.Length - 1
        If strReturn <> "" Then strReturn = strReturn & " "
        strReturn = strReturn & "[" & dtrChildren(intChild)("Label") & " " & VernToEnglish(dtrChildren(intChild)("Text")) & "]"
      Next

      Return strReturn
    Catch ex As Exception
      HandleErr("modMain/ChartClause error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  '--gets the slot at which the cumulative frequency of a label in main clauses exceeds the given percentage
  Private Function GetChartSlot _
    (strLabel As String, dblPerc As Double, intMinSlot As Integer, ByRef intSlot As Integer, ByRef strMsg As String) As Boolean

    Dim intX As Integer
    Dim dtrs() As DataRow, intMin As Integer, intMax As Integer, intFreq() As Integer
    Dim dblTotal As Double, dblCount As Double
    Dim strBegin As String = "(Parent.Type = 'Main') AND Label='"

    Try
      ' Parent.Type reads the Type of the related Clause row; DataTable expressions allow this
      ' only while Const has a single parent relation.
      dtrs = tdlChart.Tables("Const").Select(strBegin & strLabel & "'", "SlotNo ASC")

      ' With no main-clause constituent of this label, intSlot keeps the caller's value, nothing
      ' is reported and the result is still True.
      If dtrs.Length > 0 Then
        dblTotal = dtrs.Length
        intMin = dtrs(0).Item("SlotNo")
        intMax = dtrs(dtrs.Length - 1).Item("SlotNo")
        intSlot = intMinSlot + 1
        strMsg = strMsg & vbCrLf & "<br>Frequencies for " & strLabel & ":" & vbCrLf
        ' A label found at one slot only takes that slot, ignoring the cut-off and intMinSlot.
        If intMin = intMax Then
            intSlot = intMin
            strMsg = strMsg & "<br>(minimum and maximum slot both are " & intMin & ")" & vbCrLf
        Else
            strMsg = strMsg & "<table><tr><td>Position</td><td>Frequency</td><td>Percentage</td></tr>" & vbCrLf
            ReDim intFreq(intMax - intMin)
            dblCount = 0
            For intX = intMin To intMax
                intFreq(intX - intMin) = tdlChart.Tables("Const").Select(strBegin & strLabel & "' AND SlotNo = " & intX).Count
                dblCount = dblCount + intFreq(intX - intMin)
                strMsg = strMsg & "<tr><td>" & intX & "</td><td>" & intFreq(intX - intMin) & "</td><td>" & Format(100 * dblCount / dblTotal, "0.0") & "%</td></tr>" & vbCrLf
            Next
            strMsg = strMsg & "</table>" & vbCrLf
            dblCount = 0
            ' Picks the first slot where the running percentage strictly exceeds dblPerc. Example:
            ' slots 2, 2, 3, 4 give 50, 75, 100 percent, so a cut-off of 60 yields slot 3. At 100
            ' or more no slot qualifies and intSlot stays intMinSlot + 1.
            For intX = 0 To intMax - intMin
                dblCount = dblCount + intFreq(intX)
                If 100 * dblCount / dblTotal > dblPerc Then
                    intSlot = intX + intMin
                    Exit For
                End If
            Next
        End If
        strMsg = strMsg & "<br>Cut-off = " & Format(dblPerc, "0") & " > " & strLabel & " slot = " & intSlot & "<p></p>" & vbCrLf
      End If

      Return True
    Catch ex As Exception
      HandleErr("modMain/DoChartSlots error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function AddChartConst _
    (ByRef dtrParent As DataRow, ByVal strLabel As String, ByVal strText As String) As Boolean

    Dim dtr As DataRow

    Try
      If dtrParent Is Nothing Then Return False

      dtr = AddOneDataRowWithParent(tdlChart, "Const", "ConstId", dtrParent)
      dtr.Item("Label") = strLabel
      dtr.Item("Text") = strText
      ' SlotNo -1 marks a constituent not yet placed; ClauseId is copied so Select filters on
      ' ClauseId find the row.
      dtr.Item("SlotNo") = -1
      dtr.Item("ClauseId") = dtrParent.Item("ClauseId")

    Catch ex As Exception
      HandleErr("modMain/MakeChart error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

End Module

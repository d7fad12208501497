Partial Module modMorph

  ''' <summary>
  ''' Set to smp_colPath.Count after each entry is added.
  ''' </summary>
  Private smp_intPath As Integer
  ''' <summary>
  ''' Paired by index with arSeqOut, which needs at least as many entries.
  ''' </summary>
  Private arSeqIn As String()
  Private arSeqOut As String()
  Private lev_strSubstOrg As String
  Private lev_strDelCosts As String
  Private lev_strInsCosts As String
  Private smp_intInf As Integer
  Private smp_strVowel As String
  Private smp_strAmbi As String
  Private smp_strCons As String
  ''' <summary>
  ''' Filled by SimpleDistance and its helpers and read by SimplePath. It is cleared at the start of
  ''' each SimpleDistance call, so only one computation can use it at a time.
  ''' </summary>
  Private smp_colPath As StringColl

  ''' <summary>
  ''' Maps a letter, ignoring case, to its position in lev_strDelCosts; 'C' reads the 3rd digit.
  ''' Other characters cost 4, and any cost above 3 is raised to 9. Returns -1 on error, including a
  ''' non-digit in the cost string.
  ''' </summary>
  Private Function LevDelCost(chS As Char) As Integer
    Try
      Dim intChar As Integer
      intChar = Asc(LCase(chS)) - Asc("a"c) + 1
      If intChar <= 0 OrElse intChar > lev_strSubstOrg.Length Then
        LevDelCost = 4
      Else
        LevDelCost = Mid(lev_strDelCosts, intChar, 1)
      End If
      If LevDelCost > 3 Then LevDelCost = 9
    Catch ex As Exception
      HandleErr("modMorph/LevDelCost error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      LevDelCost = -1
    End Try
  End Function
  ''' <summary>
  ''' Uses the same lookup as LevDelCost but with no cap, so characters out of range cost 4.
  ''' </summary>
  Private Function LevInsCost(chS As Char) As Integer
    Try
      Dim intChar As Integer
      intChar = Asc(LCase(chS)) - Asc("a"c) + 1
      If intChar <= 0 OrElse intChar > lev_strSubstOrg.Length Then
        LevInsCost = 4
      Else
        LevInsCost = Mid(lev_strInsCosts, intChar, 1)
      End If
    Catch ex As Exception
      HandleErr("modMorph/LevInsCost error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      LevInsCost = -1
    End Try
  End Function
  Public Function DamerauLevenshteinDistance(strS As String, strT As String) As Integer
    ' The Damerau-Levenshtein Algorithm: an extension of
    ' Wagner & Fischer's Levenshtein's edit distance implementation
    Dim i, j As Integer
    Dim chJ1 As Integer

    Dim H(0 To strS.Length + 1, 0 To strT.Length + 1) As Integer
    ' INF is larger than any real distance between the two strings, so sentinel cells never win a
    ' minimum.
    Dim INF As Integer = strS.Length + strT.Length
    Try
      ' Handle trivial cases - if either string is zero length then
      ' the distance is the length of the longest string
      If strS.Length = 0 Then
        If strT.Length = 0 Then
          DamerauLevenshteinDistance = 0
          Exit Function
        Else
          DamerauLevenshteinDistance = strT.Length
          Exit Function
        End If
      ElseIf strT.Length = 0 Then
        DamerauLevenshteinDistance = strS.Length
        Exit Function
      End If

      H(0, 0) = INF
      ' Initialise the Matrix H(i, j)
      '
      ' The H() array is one larger dimensionally than the input string
      ' lengths. This allows a sentinel value to be stored in the extra
      ' dimension.
      For i = 0 To strS.Length
        H(i + 1, 1) = i
        H(i + 1, 0) = INF
      Next i
      For j = 0 To strT.Length
        H(1, j + 1) = j
        H(0, j + 1) = INF
      Next j

      ' Every character of either string starts with last-seen row 0, which points at the sentinel
      ' row.
      Dim sd As New SortedDictionary(Of Char, Integer)()
      For Each Ch As Char In strS + strT
        If Not sd.ContainsKey(Ch) Then
          sd.Add(Ch, 0)
        End If
      Next

      For i = 1 To strS.Length
        Dim DB As Integer = 0
        For j = 1 To strT.Length
          ' chJ1 is the last row of S holding strT(j-1), or 0 if that character has not been seen
          ' yet. Row 0 holds INF, so an unseen character can never give a cheaper transposition.
          chJ1 = sd(strT(j - 1))
          ' DB1 is the last column of this row before j where S and T matched. With chJ1 it
          ' locates the cell before a possible transposition, so "ab" against "ba" scores 1 rather
          ' than 2.
          Dim DB1 As Integer = DB
          If strS(i - 1) = strT(j - 1) Then
            H(i + 1, j + 1) = H(i, j)
            DB = j
          Else
            ' Add best of the three possible minimum distance operations
            H(i + 1, j + 1) = Math.Min(H(i, j), Math.Min(H(i + 1, j), H(i, j + 1))) + 1
          End If

          ' Damerau extension for transpositions
          H(i + 1, j + 1) = Math.Min(H(i + 1, j + 1), H(chJ1, DB1) + (i - chJ1 - 1) + 1 + (j - DB1 - 1))
        Next j
        ' Record current position in S: works in conjunction with chJ1
        sd(strS(i - 1)) = i
      Next i
      DamerauLevenshteinDistance = H(strS.Length + 1, strT.Length + 1)
    Catch ex As Exception
      HandleErr("modMorph/DamerauLevenshteinDistance error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      DamerauLevenshteinDistance = -1
    End Try

  End Function
  ''' <summary>
  ''' Pairs are replaced in array order in both directions. The output of one replacement can be
  ''' matched by a later pair, so the order of arSeqIn matters. Empty input returns "".
  ''' </summary>
  Public Function MorphSeqToNum(strIn As String, bForward As Boolean) As String
    Try
      If strIn = "" Then Return ""
      For i As Integer = 0 To arSeqIn.Length - 1
        If bForward Then
          strIn = strIn.Replace(arSeqIn(i), arSeqOut(i))
        Else
          strIn = strIn.Replace(arSeqOut(i), arSeqIn(i))
        End If
      Next
      Return strIn
    Catch ex As Exception
      HandleErr("modMorph/MorphSeqToNum error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function
  Public Function SimpleDistance(ByRef strS_in As String, ByRef strT_in As String, ByRef strPath As String, ByRef intNum As Integer, intCumMin As Integer) As Integer
    ' This function computes the language sensitive distance between the two
    ' input strings. It returns a cumulative cost, with smaller numbers implying smaller distance
    Dim i As Integer = 1
    Dim j As Integer = 1
    Dim lngCumCost As Integer = 0
    Dim lngNumS As Integer = 0
    Dim lngNumI As Integer = 0
    Dim lngNumD As Integer = 0
    ' A substitution is taken only when LevSubstCost is strictly below this value; otherwise the
    ' source character is deleted.
    Dim lngCostI As Integer = 5      ' Threshold for a substitution
    Dim lngCostIA As Integer = 2     ' Threshold for a substitution involving a truly ambiguous character
    ' With 2, finding chS in either of the next two characters of T makes chT an insertion. Mid
    ' past the end gives "", so near the end nothing is found.
    Dim lngCostIV As Integer = 2     ' Look-ahead length when checking for an insertion or deletion
    Dim chS As Char
    Dim chT As Char
    Dim strS As String
    Dim strT As String
    Try
      ' Both early returns come before strPath is reset, so strPath and intNum keep the caller's
      ' values.
      If strS_in = strT_in Then Return 0
      If strS_in = "" OrElse strT_in = "" Then Return smp_intInf
      strPath = ""
      smp_colPath.Clear()
      smp_intPath = 0

      ' Convert morph sequences to characters
      strS = MorphSeqToNum(strS_in, True)
      strT = MorphSeqToNum(strT_in, True)

      ' The loop stops once the running cost reaches intCumMin, so a caller can pass the best cost
      ' found so far. The value returned is then a partial sum of at least intCumMin, and the path
      ' covers only the part compared.
      While i <= strS.Length AndAlso j <= strT.Length AndAlso lngCumCost < intCumMin
        ' Pick up letters to compare
        chS = Mid(strS, i, 1) : chT = Mid(strT, j, 1)
        If chS = chT Then
          SimpleOneEq(i, j)
        ElseIf InStr(Mid(strT, j + 1, lngCostIV), chS) > 0 Then
          ' It is worthwhile checking for an insertion
          lngCumCost += SimpleOneInsOrDel("i", chT, j, lngNumI)
        ElseIf InStr(Mid(strS, i + 1, lngCostIV), chT) > 0 Then
          ' It is worthwhile checking for a deletion
          lngCumCost += SimpleOneInsOrDel("d", chS, i, lngNumD)
        ElseIf InStr(smp_strCons, chS) > 0 Then
          If InStr(smp_strCons, chT) > 0 OrElse InStr(smp_strAmbi, chT) > 0 Then
            ' Compare a 'hard' consonant with another 'hard' consonant OR
            ' consonant with a 'truly ambiguous' character -> consider a deletion
            lngCumCost += SimpleSubOrDel(chS, chT, lngCostI, i, j, lngNumS, lngNumD)
          Else
            ' A consonant against a vowel is treated as an insertion of chT, so only j advances.
            lngCumCost += SimpleOneInsOrDel("i", chT, j, lngNumI)
          End If
        ElseIf InStr(smp_strAmbi, chS) > 0 Then
          ' If we are substituting characters that have been 'pre-stamped' as
          ' being truly ambiguous, we need to check to see if a 
          ' lower cost solution can be found through deletion.
          If InStr(smp_strAmbi, chT) > 0 OrElse InStr(smp_strVowel, chT) > 0 Then
            ' Compare a 'truly ambiguous' character with a vowel OR
            ' another truly ambiguous character
            lngCumCost += SimpleSubOrDel(chS, chT, lngCostI, i, j, lngNumS, lngNumD)
          Else
            ' Compare a 'truly ambiguous' character with a consonant
            LevSubstCost(chS, chT)
            lngCumCost += SimpleSubOrDel(chS, chT, lngCostIA, i, j, lngNumS, lngNumD)
          End If
        ElseIf chS = "&" Then
          ' An ampersand may correspond to "and" in the other string

          i += 1
          ' A match consumes three characters of T as equal at no cost. Otherwise the "&" is
          ' recorded as a deletion of weight 1; i has already moved on.
          If DoLike(Mid(strT, j, 3), "and|ond|ant|ont") Then
            j += 3
            smp_colPath.Add("e", "") : smp_colPath.Add("e", "") : smp_colPath.Add("e", "")
            smp_intPath = smp_colPath.Count
          Else
            smp_colPath.Add("d;&;1", "")
            smp_intPath = smp_colPath.Count
          End If
        ElseIf InStr(smp_strCons, chT) > 0 Then
          ' The other string contains a consonant at the current position
          lngCumCost += SimpleOneInsOrDel("d", chS, i, lngNumD)
        ElseIf InStr(smp_strAmbi, chT) > 0 Then
          ' Special processing for truly ambiguous characters
          LevSubstCost(chS, chT)
          lngCumCost += SimpleSubOrDel(chS, chT, lngCostIA, i, j, lngNumS, lngNumD)
        Else
          lngCumCost += SimpleSubOrDel(chS, chT, lngCostI, i, j, lngNumS, lngNumD)
        End If
      End While
      While i <= strS.Length AndAlso lngCumCost < intCumMin
        chS = Mid(strS, i, 1)
        lngCumCost += SimpleOneInsOrDel("d", chS, i, lngNumD)
      End While
      While j <= strT.Length AndAlso lngCumCost < intCumMin
        chT = Mid(strT, j, 1)
        ' Trailing characters of T are recorded as "a". SimplePath keeps a run of them as "a" but
        ' merges them with "i" entries into "i".
        lngCumCost += SimpleOneInsOrDel("a", chT, j, lngNumI)
      End While
      strPath = SimplePath()
      intNum = lngNumD + lngNumS + lngNumI
      If lngCumCost = 0 AndAlso intCumMin > 0 Then Stop
      Return lngCumCost
    Catch ex As Exception
      HandleErr("modMorph/SimpleDistance error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return smp_intInf
    End Try
  End Function
  Public Function SimpleSimilarity(ByRef strS_in As String, ByRef strT_in As String) As Integer
    ' This function computes the language-sensitive similarity (percentage)
    ' between the two input strings.
    Dim CostI As Integer = 5         ' Cost of one insertion or deletion
    Dim CostA_n As Integer = 2       ' Threshold for substituting a truly ambiguous character with a consonant
    Dim CostA_v As Integer = 5       ' Score of one matching character
    Dim CostI_V As Integer = 2       ' Look-ahead length when checking for an insertion or deletion
    Dim i As Integer = 1
    Dim j As Integer = 1
    Dim lngCost As Integer = 0
    Dim chS As Char
    Dim chT As Char
    Dim strS As String
    Dim strT As String
    Dim strS_out As String = ""
    Dim strT_out As String = ""
    Try
      ' Identical strings give 100 and one empty string gives 0. An error returns smp_intInf,
      ' which is not a percentage.
      If strS_in = strT_in Then Return 100
      If strS_in = "" OrElse strT_in = "" Then Return 0
      ' Convert morph sequences to characters
      strS = MorphSeqToNum(strS_in, True)
      strT = MorphSeqToNum(strT_in, True)

      While i <= strS.Length AndAlso j <= strT.Length
        ' Pick up letters to compare
        chS = Mid(strS, i, 1) : chT = Mid(strT, j, 1)
        If chS = chT Then
          ' Each match adds CostA_v. Each edit adds CostI minus its cost, so cheap edits still
          ' raise the score and a deletion costing 9 lowers it by 4.
          lngCost += CostA_v
          strS_out &= chS : strT_out &= chT
          i += 1 : j += 1
        ElseIf InStr(Mid(strT, j + 1, CostI_V), chS) > 0 Then
          ' It is worthwhile checking for an insertion
          lngCost += CostI - LevInsCost(chT) : strS_out &= "-" : strT_out &= chT : j += 1
        ElseIf InStr(Mid(strS, i + 1, CostI_V), chT) > 0 Then
          ' It is worthwhile checking for a deletion
          lngCost += CostI - LevDelCost(chS) : strS_out &= chS : strT_out &= "-" : i += 1
        ElseIf InStr(smp_strCons, chS) > 0 Then
          If InStr(smp_strCons, chT) > 0 OrElse InStr(smp_strAmbi, chT) > 0 Then
            ' Compare a 'hard' consonant with another 'hard' consonant OR
            ' consonant with a 'truly ambiguous' character -> consider a deletion
            lngCost += CostI - SimpleSubDel(chS, chT, CostI, i, j, strS_out, strT_out)
          Else
            lngCost += CostI - LevInsCost(chT)
            strS_out &= "-" : strT_out &= chT : j += 1
          End If
        ElseIf InStr(smp_strAmbi, chS) > 0 Then
          ' If we are substituting characters that have been 'pre-stamped' as
          ' being ambiguous, we need to check to see if a 
          ' lower cost solution can be found through deletion.
          If InStr(smp_strAmbi, chT) > 0 OrElse InStr(smp_strVowel, chT) > 0 Then
            ' Compare a 'truly ambiguous' character with a vowel OR
            ' another truly ambiguous character
            lngCost += CostI - SimpleSubDel(chS, chT, CostI, i, j, strS_out, strT_out)
          Else
            ' Compare a 'truly ambiguous' character with a consonant
            lngCost += CostI - SimpleSubDel(chS, chT, CostA_n, i, j, strS_out, strT_out)
          End If
        ElseIf chS = "&" Then
          ' An ampersand may correspond to "and" in the other string

          strS_out &= chS
          If DoLike(Mid(strT, j, 3), "and|ond|ant|ont") Then
            j += 3 : lngCost += CostA_v * 3 : strT_out &= Mid(strT, j, 3)
          Else
            lngCost += CostI - LevDelCost(chS) : strT_out &= "-"
          End If
          i += 1
        ElseIf InStr(smp_strCons, chT) > 0 Then
          ' The other string contains a consonant at the current position
          lngCost += CostI - LevDelCost(chS) : strS_out &= chS : strT_out &= "-" : i += 1
        ElseIf InStr(smp_strAmbi, chT) > 0 Then
          ' Special processing for truly ambiguous characters
          lngCost += CostI - SimpleSubDel(chS, chT, CostA_n, i, j, strS_out, strT_out)
        Else
          lngCost += CostI - SimpleSubDel(chS, chT, CostI, i, j, strS_out, strT_out)
        End If
      End While
      While i <= strS.Length
        chS = Mid(strS, i, 1)
        lngCost += CostI - LevDelCost(chS) : strS_out &= chS : strT_out &= "-" : i += 1
      End While
      While j <= strT.Length
        chT = Mid(strT, j, 1)
        lngCost += CostI - LevInsCost(chT) : strS_out &= "-" : strT_out &= chT : j += 1
      End While

      ' The percent similarity
      lngCost = IIf(lngCost < 0, 0, 100 * lngCost / (CostA_v * strS_out.Length))
      Return lngCost
    Catch ex As Exception
      HandleErr("modMorph/SimpleSimilarity error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return smp_intInf
    End Try
  End Function
  Private Function SimplePath() As String
    ' Go through the raw path entries in smp_colPath and merge consecutive
    ' entries of a similar kind into blocks.
    ' Each entry has the form: <type>;<source chars>;<target chars>;<number>
    ' where type is one of s (substitution), d (deletion), i/a (insertion)
    ' The resulting blocks are returned separated by "|"
    Dim strDSsplit() As String
    Dim strSDsplit() As String
    Dim strPath As String = ""
    Dim strPathLast As String = ""
    Dim strBlock1 As String = ""
    Dim strBlock1L As String = ""
    Dim strCoreA1 As String = ""
    Dim strCoreB1 As String = ""
    Dim intNumA1 As Integer
    Dim strCoreA2 As String = ""
    Dim strCoreB2 As String = ""
    Dim intNumA2 As Integer
    Dim colPath As New StringColl
    Try
      If smp_colPath.Count = 0 Then Return ""
      For intPE As Integer = 0 To smp_colPath.Count - 1
        strPath = smp_colPath(intPE)
        strBlock1 = Left(strPath, 1)

        ' Parse the current and the previous path information
        strDSsplit = Split(strPath, ";")
        ' On the first pass strPathLast is empty, so its type is "" and nothing merges.
        strSDsplit = Split(strPathLast, ";")

        'Update appropriate block info: 
        Select Case strDSsplit(0)
          Case "s"
            strCoreA1 = strDSsplit(1)
            strCoreB1 = strDSsplit(2)
            intNumA1 = CInt(strDSsplit(3))
          Case "i", "a"
            strCoreA1 = ""
            strCoreB1 = strDSsplit(1)
            intNumA1 = CInt(strDSsplit(2))
          Case "d"
            strCoreA1 = strDSsplit(1)
            strCoreB1 = ""
            intNumA1 = CInt(strDSsplit(2))
        End Select
        Select Case strSDsplit(0)
          Case "s"
            strCoreA2 = strSDsplit(1)
            strCoreB2 = strSDsplit(2)
            intNumA2 = CInt(strSDsplit(3))
          Case "i", "a"
            strCoreA2 = ""
            strCoreB2 = strSDsplit(1)
            intNumA2 = CInt(strSDsplit(2))
          Case "d"
            strCoreA2 = strSDsplit(1)
            strCoreB2 = ""
            intNumA2 = CInt(strSDsplit(2))
        End Select
        ' Merge with the last block where possible
        Dim bDidMerge As Boolean = True
        ' The key is the current entry's type followed by the previous one's. Any mix of
        ' substitutions, deletions and insertions collapses into one substitution block with
        ' joined characters and summed numbers, so "d;x;3" followed by "i;y;2" becomes "s;x;y;5".
        ' An "e" entry matches no case, so an equal character always ends a block.
        Select Case strBlock1 & strBlock1L
          Case "ss", "sd", "si", "sa", "ds", "di", "da", "is", "id", "as", "ad"
            strPath = "s;" & strCoreA2 & strCoreA1 & ";" & strCoreB2 & strCoreB1 & ";" & CStr(intNumA2 + intNumA1)
          Case "dd"
            strPath = "d;" & strCoreA2 & strCoreA1 & ";" & CStr(intNumA2 + intNumA1)
          Case "ii", "ia", "ai"
            strPath = "i;" & strCoreB2 & strCoreB1 & ";" & CStr(intNumA2 + intNumA1)
          Case "aa"
            strPath = "a;" & strCoreB2 & strCoreB1 & ";" & CStr(intNumA2 + intNumA1)
          Case Else
            bDidMerge = False
        End Select
        If bDidMerge Then
          'Update last entry
          colPath(colPath.Count - 1) = strPath
        Else
          colPath.Add(strPath, "")
        End If
        ' strPathLast holds the merged entry rather than the raw one, so a run of any length keeps
        ' accumulating into a single block.
        strPathLast = strPath
        strBlock1L = Left(strPath, 1)
      Next
      Return colPath.Text.Replace(vbCrLf, "|")
    Catch ex As Exception
      HandleErr("modMorph/SimplePath error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Records an "e" entry, which SimplePath never merges, and advances both indices.
  ''' </summary>
  Private Sub SimpleOneEq(ByRef intIdxS As Integer, ByRef intIdxT As Integer)

    Try
      smp_colPath.Add("e", "") : smp_intPath = smp_colPath.Count : intIdxS += 1 : intIdxT += 1
    Catch ex As Exception
      HandleErr("modMorph/SimpleOneEq error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try

  End Sub
  ''' <summary>
  ''' Returns the edit cost, which the caller subtracts from CostI. A substitution advances both
  ''' indices; a deletion advances only the source index and puts "-" in the target output.
  ''' </summary>
  Private Function SimpleSubDel(chS As Char, chT As Char, intThreshold As Integer, ByRef intIdxS As Integer, ByRef intIdxT As Integer, ByRef strS_out As String, ByRef strT_out As String) As Integer
    Try
      Dim intCost As Integer = LevSubstCost(chS, chT)
      ' The comparison is strict, so a cost equal to the threshold becomes a deletion.
      If intCost < intThreshold Then
        SimpleSubDel = intCost : strS_out &= chS : strT_out &= chT : intIdxS += 1 : intIdxT += 1
      Else
        SimpleSubDel = LevDelCost(chS) : strS_out &= chS : strT_out &= "-" : intIdxS += 1
      End If
    Catch ex As Exception
      HandleErr("modMorph/SimpleSubDel error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return smp_intInf
    End Try
  End Function
  ''' <summary>
  ''' Makes the same choice as SimpleSubDel, but records a path entry and counts it. The deletion
  ''' branch leaves index movement to SimpleOneInsOrDel.
  ''' </summary>
  Private Function SimpleSubOrDel(chS As Char, chT As Char, intThreshold As Integer, ByRef intIdxS As Integer, ByRef intIdxT As Integer, ByRef intNumSub As Integer, ByRef intNumDel As Integer) As Integer
    Try
      Dim intCostA As Integer = LevSubstCost(chS, chT)
      If intCostA < intThreshold Then
        intIdxS += 1 : intIdxT += 1
        Dim strS As String = "s;" & chS & ";" & chT & ";" & CStr(intCostA)
        smp_colPath.Add(strS, "") : smp_intPath = smp_colPath.Count : intNumSub += 1
      Else
        intCostA = SimpleOneInsOrDel("d", chS, intIdxS, intNumDel)
      End If
      SimpleSubOrDel = intCostA
    Catch ex As Exception
      HandleErr("modMorph/SimpleSubOrDel error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return smp_intInf
    End Try
  End Function
End Module

Imports System.IO

Partial Module modMorph

    Public tdlOEdict As DataSet
    ''' <summary>
    ''' These are the buffers for the CSV files: Simi for suggestions, Hand for manual review, Full
    ''' for full matches, and Mult. MorphLemmatizeBestMatch clears Hand, Simi and Full, while
    ''' MorphLemmatizeByDict clears Hand, Simi and Mult.
    ''' </summary>
    Dim mrp_colSimi As StringColl
    Dim mrp_colHand As StringColl
    Dim mrp_colMult As StringColl
    Dim mrp_colFull As StringColl

    ''' <summary>
    ''' Returns "Vb", "N", "NR", "Adj", "Adv" or "". An empty result means no dictionary class, and
    ''' it is also returned on error. strPosNear is set only for tags found in the Cat table.
    ''' </summary>
    Public Function MorphGetPosDict(strPos As String, ByRef strPosNear As String) As String
        ' ========================================================================
        ' map the Corpus POS to Morph Dict Pos (or near Pos)
        Try
            Dim strTemp As String = ""
            Select Case strPos
                Case "VB", "RP+VB", "NEG+VB"
                    strTemp = "Vb"
                Case "N", "N^N"
                    strTemp = "N"
                Case "NR", "NR^N"
                    strTemp = "NR"
                Case "ADJ"
                    strTemp = "Adj"
                Case "ADV"
                    strTemp = "Adv"
                Case Else
                    Dim drDictPos() As DataRow
                    ' Only the first Cat row for the tag is used. Its Head column decides the
                    ' dictionary class, and its Near column fills strPosNear.
                    drDictPos = tdlMorphDict.Tables("Cat").Select("Pos='" & strPos & "'")
                    ' make sure we have a category record
                    If drDictPos.Length > 0 Then
                        ' get the similar Pos in the main dict (if equal to Pos)
                        strPosNear = drDictPos(0)("Near").ToString
                        If DoLike(drDictPos(0)("Head").ToString, "*BE|*HV|*VB|*MD|*AX") Then
                            strTemp = "Vb"
                        ElseIf DoLike(drDictPos(0)("Head").ToString, "ADJ*") Then
                            strTemp = "Adj"
                        ElseIf DoLike(drDictPos(0)("Head").ToString, "ADV*") Then
                            strTemp = "Adv"
                        ElseIf drDictPos(0)("Head").ToString = "N" Then
                            strTemp = "N"
                        ElseIf drDictPos(0)("Head").ToString = "NR" Then
                            strTemp = "NR"
                        Else
                            strTemp = ""
                        End If
                    Else
                        ' With no Cat row the tag itself is tested with Like, and strPosNear keeps
                        ' whatever the caller put in it.
                        If strPos Like "ADJ*" Then
                            strTemp = "Adj"
                        ElseIf strPos Like "ADV*" Then
                            strTemp = "Adv"
                        Else
                            strTemp = ""
                        End If
                    End If
            End Select
            Return strTemp
        Catch ex As Exception
            HandleErr("modMorph/MorphGetPosDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' intNum returns the number of full matches (score 97 and up). It is reset to 0 once both
    ''' datasets are present, even if the run later stops early.
    ''' </summary>
    Public Function MorphLemmatizeBestMatch(ByRef intNum As Integer) As Boolean
        ' ========================================================================
        ' check if matches found earlier are most accurate
        Try
            If tdlMorphDict Is Nothing Then
                Return False
            End If
            If tdlRemain Is Nothing Then
                Return False
            End If

            ' clear the output string
            mrp_colHand.Clear()
            mrp_colSimi.Clear()
            mrp_colFull.Clear()
            intNum = 0

            Dim strPos As String
            Dim strFn, i As Integer
            Dim drV() As DataRow
            Dim strVern As String
            Dim strFile As String
            Dim intEtr As Integer
            Dim intETreeId As Integer
            Dim strClause As String
            Dim intStrow As Integer = 0
            Dim strLoc As String
            Dim strSfxType As String = ""
            Dim strWordMax As String
            Dim strFeat As String = ""
            Dim intValMax As Integer
            Dim intValE As Integer = 0
            Dim intVal As Integer = 0
            Dim strVal As String
            Dim strWord As String
            Dim strWval As String = ""
            Dim strWvalE As String = ""
            Dim strLemVal As String = ""
            Dim strLemValE As String = ""
            ' first get the bestdict option
            drV = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")
            For strFn = 0 To drV.Length - 1
                ' check for user interrupt
                If bInterrupt = True Then
                    Return False
                End If
                With drV(strFn)
                    strVern = .Item("Vern")
                    strPos = .Item("Pos")
                    strWordMax = ""
                    strFile = .Item("File")
                    intEtr = .Item("forestId")
                    intETreeId = .Item("eTreeId")
                    strClause = .Item("Clause").ToString
                    strLoc = strFile & ":" & intEtr
                    intStrow = .Item("Freq")
                    strVal = ""
                    strWord = ""
                    ' Integer division gives a whole percent, e.g. row 3 of 8 gives 300 \ 8 = 37.
                    ' An empty table never enters the loop, so there is no division by zero.
                    i = 100 * (strFn + 1) \ drV.Length
                    Status("Morph lemmatize by dictionary " & i & "% found=[" & intNum & "] POS=" & strPos & " w=" & strVern, i)

                    ' check Form gender, number, definiteness
                    If GetMorphDictMatch(strVern, strPos, "Form", strVal, intVal, strWval, strLemVal) = False Then
                        ' A failed Form check stops the whole run, and no files are written.
                        Return False
                    End If

                    ' check Rewrite gender, number, article
                    If GetMorphDictMatch(strVern, strPos, "Rewrite", strWord, intValE, strWvalE, strLemValE) = False Then
                        ' A failed Rewrite check need not be fatal. Yes goes on with this row,
                        ' while No or Cancel stop the run without writing any file.
                        Dim response As MsgBoxResult
                        response = MsgBox("There is a hickup in Lemmatization. Continue anyway?", MsgBoxStyle.YesNoCancel)
                        If response = MsgBoxResult.Cancel OrElse response = MsgBoxResult.No Then
                            Return False
                        End If
                    End If
                    ' The higher score of the Form and Rewrite checks wins. Its word, suffix type
                    ' and feature go together into the output line.
                    If intVal > intValE Then
                        intValMax = intVal
                        strWordMax = strVal
                        strSfxType = strWval
                        strFeat = strLemVal
                    ElseIf intVal < intValE Then
                        intValMax = intValE
                        strWordMax = strWord
                        strSfxType = strWvalE
                        strFeat = strLemValE
                    ElseIf intVal = 0 Then
                        intValMax = intVal
                        strWordMax = strVal
                        strSfxType = strWval
                        strFeat = strLemVal
                    Else
                        intValMax = intVal
                        strWordMax = strVal
                        strSfxType = strWval
                        ' On a positive tie the Form word and suffix type are kept, but the
                        ' feature is taken from the Rewrite match. A tie at zero takes everything
                        ' from the Form match.
                        strFeat = strLemValE
                    End If
                    ' A score of 97 and up is a full match and raises intNum. A score of 75 to 96
                    ' goes to the suggestions. Anything lower, including zero, goes to the hand
                    ' file. Both limits are inclusive.
                    Select Case intValMax
                        Case Is >= 97
                            ' first update the main form window
                            frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strWordMax & vbCrLf)
                            If AddSimiLine(strVern, strPos, "Vb", intValMax, strSfxType, strWordMax, strFeat, intStrow, strLoc, strClause, mrp_colFull) = False Then
                                Return False
                            End If
                            intNum += 1
                        Case Is >= 75
                            ' next put suggestions in the listbox/table and go on to the next
                            ' better suggestion..
                            If AddSimiLine(strVern, strPos, "Vb", intValMax, strSfxType, strWordMax, strFeat, intStrow, strLoc, strClause, mrp_colSimi) = False Then
                                Return False
                            End If
                        Case Else

                            ' save the rest to a hand file
                            If AddSimiLine(strVern, strPos, "Vb", intValMax, strSfxType, strWordMax, strFeat, intStrow, strLoc, strClause, mrp_colHand) = False Then
                                Return False
                            End If
                    End Select
                End With
            Next

            ' Files are written only after the whole loop. An interrupt or a failed step returns
            ' early and leaves files from earlier runs as they were.
            Dim newFname As String
            ' The name holds only the day and the month name, e.g. day 5 of March gives
            ' MorphDictFull_5March-auto.csv. A later run on the same date overwrites it, and
            ' MorphLemmatizeByDict writes the same Simi and Hand names. MonthName follows the
            ' current culture.
            newFname = GetDocDir() & "\MorphDictFull_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
            File.WriteAllText(newFname, mrp_colFull.Text)
            Logging("Look for good matches in: " & newFname, True)
            newFname = GetDocDir() & "\MorphDictSimi_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
            File.WriteAllText(newFname, mrp_colSimi.Text)
            Logging("Look for suggestions in: " & newFname, True)
            newFname = GetDocDir() & "\MorphDictHand_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
            File.WriteAllText(newFname, mrp_colHand.Text)
            Logging("MorphLemmatizeByDict found [" & intNum & "] <full> matches (accuracy >= 97%)", True)
            Return True
        Catch ex As Exception
            HandleErr("modMorph/MorphLemmatizeBestMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one semicolon-separated line and adds it to colThis. It returns False only when an
    ''' exception occurs.
    ''' </summary>
    Private Function AddSimiLine(strIn As String, strPos As String, strPosDict As String, intValMax As Integer,
                                 strSfxType As String, strWordMax As String, strFeat As String,
                                 intFreq As Integer, strLoc As String, strClause As String, ByRef colThis As StringColl) As Boolean
        ' =================================================================================================
        ' add a line of Similar Forms format
        Try
            Dim strTemp As String = ""
            Dim strLine As String = ""

            ' add the possible future lemma
            strLine = strTemp & """" & strIn & """;""" & strPos & """;""" & strPosDict & """;" &
                intValMax & ";""" & strSfxType & """;""" & strWordMax & """;""" & strFeat & """;" &
                intFreq & ";""[" & strLoc & "]"";""" & strClause.Replace("""", "'").Replace(";", " ") & """"
            ' add it unique so it will only occur once
            colThis.AddUnique(strLine, "")
            ' This append is not deduplicated, so a line that AddUnique skips still shows up again
            ' in the revision text.
            If intValMax > 0 Then
                ' Also add similar lines (with at least one match) to the revision text
                frmMain.tbGenRevision.AppendText(strLine & vbCrLf)
            End If

            Return True
        Catch ex As Exception
            HandleErr("modMorph/AddSimiLine error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores a lemma at once for every form that the OE dictionary or a lexical-function lookup
    ''' resolves. No score is involved.
    ''' </summary>
    Public Function MorphLemmatizeByDict() As Boolean
        ' ====================================================================
        ' get all attested forms and words from the morphological form dictionary

        Try
            If tdlMorphDict Is Nothing Then
                Return False
            End If
            If tdlRemain Is Nothing Then
                Return False
            End If
            ' clear the output string
            mrp_colHand.Clear()
            mrp_colSimi.Clear()
            mrp_colMult.Clear()

            Dim strPos As String
            Dim strLem As String
            Dim strFn, i As Integer
            Dim drV As DataRow()
            Dim strVern As String
            Dim strFile As String
            Dim intEtr As Integer
            Dim intETreeId As Integer
            Dim strClause As String
            Dim strLoc As String
            Dim intFound As Integer = 0
            Dim strPosDict As String
            Dim strPosNear As String = ""
            Dim intP As Integer
            Dim colRew As New StringColl
            Dim strOEdictFeat As String
            Dim strNewFname As String

            ' first get the bestdict option
            drV = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")
            For strFn = 0 To drV.Length - 1
                ' check for user interrupt
                If bInterrupt = True Then
                    Return False
                End If

                With drV(strFn)
                    strVern = .Item("Vern")
                    strPos = .Item("Pos")
                    strLem = ""
                    strFile = .Item("File")
                    intEtr = .Item("forestId")
                    intETreeId = .Item("eTreeId")
                    strClause = .Item("Clause").ToString
                    strLoc = strFile & ":" & intEtr
                    i = 100 * (strFn + 1) \ drV.Length
                    Status("Morph lemmatize by dictionary " & i & "% found=[" & intFound & "] POS=" & strPos & " w=" & strVern, i)
                    ' MorphGetPosDict sets strPosNear only when it finds a Cat row, so it is
                    ' cleared here to keep the previous row's value out.
                    strPosNear = ""

                    ' match POS with dictionary
                    strPosDict = MorphGetPosDict(strPos, strPosNear)

                    If strPosDict <> "" Then
                        ' available in Morph dict, look for a match in OE dictionary
                        strOEdictFeat = "1"
                        If GetOEdictEntry(strVern, strPosDict, strPos, strPosNear, strLem, strOEdictFeat, strLoc, strClause) = True Then
                            ' Any VernPosAdd failure stops the whole run before the output files
                            ' are written.
                            If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strOEdictFeat, "", "") = False Then
                                Logging("VernPosAdd problem for [" & strVern & "]", True)
                                Return False
                            Else
                                intFound += 1
                                ' first update the main form window
                                frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                            End If
                        ElseIf strPos = "ADV" Then
                            ' try adjective
                            If GetOEdictEntry(strVern, "Adj", "ADJ", "", strLem, strOEdictFeat, strLoc, strClause) = True Then
                                If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strOEdictFeat, "", "") = False Then
                                    Logging("VernPosAdd problem for [" & strVern & "]", True)
                                    Return False
                                Else
                                    intFound += 1
                                    ' first update the main form window
                                    frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                                End If
                            End If
                        ElseIf strPosDict = "Vb" AndAlso Left(strVern, 2) = "ge" AndAlso strVern.Length > 6 Then
                            ' first try deleting the ge-
                            If GetOEdictEntry(Mid(strVern, 3), strPosDict, strPos, strPosNear, strLem, strOEdictFeat, strLoc, strClause) Then
                                ' check whether the dictionary has a ge- version
                                If tdlOEdict.Tables("Entry").Select("l='ge" & strLem & "'").Length = 0 Then
                                    ' no ge-version so use the Lemma without ge
                                    If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strOEdictFeat, "", "") = False Then
                                        Logging("VernPosAdd problem for [" & strVern & "]", True)
                                        Return False
                                    End If
                                    frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                                Else
                                    ' add the ge again
                                    If VernPosAdd(strPos, strVern, "LemmaOnly", "ge" & strLem, strOEdictFeat, "", "") = False Then
                                        Logging("VernPosAdd problem for [" & strVern & "]", True)
                                        Return False
                                    End If
                                    frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=ge" & strLem & vbCrLf)
                                End If
                                intFound += 1
                            End If
                        End If
                    Else
                        ' Must be a verb but was not in the morph dict (but take that for granted)
                        ' see if the Vern form can be stripped to give a hit in fact as an infinitive
                        If DoLike(strPos, "*VBD*|*BED*|*HVD*|*AXD*|*MDD*") Then
                            strPosDict = "past|pastSg|pastPl"
                        ElseIf DoLike(strPos, "*VBP*|*BEP*|*HVP*|*AXP*|*MDP*|MD") Then
                            strPosDict = "3rd pres"
                        ElseIf DoLike(strPos, "*VAG*|*VBN*|*BAG|*BEN|*HAG|*HVN|*AXG|*AXN") Then
                            strPosDict = "ptp|ptpIs"
                        ElseIf DoLike(strPos, "V*|B*|H*|MD*|AX*") Then
                            If Not DoLike(strPos, "VB^*|VBI") Then
                                Stop
                            End If
                            ' Verb tags that get no lexical function get no lemma from this
                            ' function.
                            strPosDict = ""
                        Else
                            strPosDict = ""
                        End If
                        strOEdictFeat = "1"
                        If strPosDict <> "" Then
                            If GetOEdictLexfun(strVern, strPosDict, strPos, strLem) = True Then
                                If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strOEdictFeat, "", "") = False Then
                                    Logging("VernPosAdd problem for [" & strVern & "]", True)
                                    Return False
                                Else
                                    intFound += 1
                                    ' first update the main form window
                                    frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                                End If
                            Else
                                ' get rewrite rules to see from one type to another
                                If GetPrefixRewrite(strVern, colRew) = True Then
                                    ' try the alternatives
                                    For intP = 0 To colRew.Count - 1
                                        ' Each alternative that matches calls VernPosAdd and
                                        ' raises intFound, so one form can be stored and counted
                                        ' more than once.
                                        If GetOEdictLexfun(colRew.Item(intP), strPosDict, strPos, strLem) = True Then
                                            If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strOEdictFeat, "", "") = False Then
                                                Logging("VernPosAdd problem for [" & strVern & "]", True)
                                                Return False
                                            Else
                                                intFound += 1
                                                ' first update the main form window
                                                frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End With
            Next

            ' save the rest to a suggestion file
            strNewFname = GetDocDir() & "\MorphDictSimi_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
            File.WriteAllText(strNewFname, mrp_colSimi.Text)
            Logging("Look for suggestions in: " & strNewFname, True)

            ' save the rest to a hand file
            strNewFname = GetDocDir() & "\MorphDictHand_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
            File.WriteAllText(strNewFname, mrp_colHand.Text)
            strNewFname = GetDocDir() & "\MorphDictMult_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
            File.WriteAllText(strNewFname, mrp_colMult.Text)

            Logging("MorphLemmatizeByDict found [" & intFound & "] matches", True)
            Return True
        Catch ex As Exception
            HandleErr("modMorph/MorphLemmatizeByDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Strips known suffixes and adds their rewrite to rebuild a lemma, keeping only results that
    ''' LemmaMatch accepts for the same POS. strFeat stays "1" for every row.
    ''' </summary>
    Public Function MorphLemmatizeRewrite() As Boolean
        ' ====================================================================
        ' Rewrite unlemmatized words to undo rule-based changes (and words in the suffix dictionary?)

        Try
            If tdlMorphDict Is Nothing Then
                Return False
            End If
            Dim drV As DataRow()
            Dim strVern As String
            Dim strPos As String
            Dim strFeat As String = "1"
            Dim strTp As String = ""
            Dim strPosNow As String = ""
            Dim strSfx As String
            Dim strSfxL As Integer
            Dim strLem As String
            Dim drW As DataRow() = Nothing
            Dim colW As New StringColl
            Dim intD As Integer
            Dim strExtra As String
            Dim p As Integer
            Dim i As Integer
            Dim intRewrite As Integer = 0

            ' first get the bestdict option
            drV = tdlMorphDict.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")
            For p = 0 To drV.Length - 1
                ' check for user interrupt
                If bInterrupt = True Then
                    Return False
                End If
                i = 100 * (p + 1) \ drV.Length
                Status("Morph lemmatize rewrite " & i & "%", i)
                With drV(p)
                    strPos = .Item("Pos")
                    ' Rows come sorted by Pos, so the suffix list is queried once per POS and
                    ' reused for the rows that follow. strPosNow starts empty, so the first row
                    ' always loads a list. Any other order would still work, only with more
                    ' queries.
                    If strPos <> strPosNow Then
                        ' store the previous one in a new Var dictionary
                        strPosNow = strPos
                        ' regroup the suffixes for the same suffix type (could be more than one at the same time)
                        If strPos Like "AD[JV]*" Then
                            ' Adjective and adverb tags match every suffix row that shares their
                            ' first three letters, so ADJR also uses rows whose Pos is ADJ or
                            ' ADJS. WADJ and WADV tags compare four letters. Other tags need an
                            ' exact Pos match.
                            drW = tdlMorphDict.Tables.Item("Suffix").Select("Pos LIKE '" & Left(strPos, 3) & "*'", "Freq DESC")
                        ElseIf strPos Like "WAD[JV]*" Then
                            drW = tdlMorphDict.Tables.Item("Suffix").Select("Pos LIKE '" & Left(strPos, 4) & "*'", "Freq DESC")
                        Else
                            drW = tdlMorphDict.Tables.Item("Suffix").Select("Pos='" & strPos & "'", "Freq DESC")
                        End If
                    End If
                    strVern = .Item("Vern")
                    colW.Clear()
                    For intD = 0 To drW.Length - 1
                        ' check each potential Suffix
                        strSfx = drW(intD).Item("Sfx")
                        strSfxL = strSfx.Length
                        ' see if the suffix matches
                        If Right(strVern, strSfxL) = strSfx Then
                            ' add a definite reconstructed head + other sfx
                            strLem = Left(strVern, strVern.Length - strSfxL) & drW(intD).Item("Rew")

                            ' check if this is a real vern in the dictionary of the same pos
                            If LemmaMatch(strLem, strPos) Then
                                ' add this to the result
                                colW.Add(strLem, "|sfx=" & drW(intD).Item("Sfx") & "|frq=" & drW(intD).Item("Freq"))
                            End If
                        End If
                    Next
                    ' The y fallbacks run only when no suffix gave a candidate. Replace changes
                    ' every y in the word, not just the last one. The ie variant is tried only
                    ' when the i variant also gave nothing.
                    If colW.Count = 0 AndAlso InStr(strVern, "y") > 0 Then
                        ' try a rewrite with a i (e.g. hearty - heartily: heari-ly)
                        strExtra = strVern.Replace("y", "i")
                        ' loop through suffix teks again
                        For intD = 0 To drW.Length - 1
                            ' check each potential Suffix
                            strSfx = drW(intD).Item("Sfx")
                            strSfxL = strSfx.Length
                            ' see if the suffix matches
                            If Right(strExtra, strSfxL) = strSfx Then
                                ' add a definite reconstructed head + other sfx
                                strLem = Left(strExtra, strExtra.Length - strSfxL) & drW(intD).Item("Rew")

                                ' check if this is a real vern in the dictionary of the same pos
                                If LemmaMatch(strLem, strPos) Then
                                    ' add this to the result
                                    colW.Add(strLem, "|sfx=" & drW(intD).Item("Sfx") & "|frq=" & drW(intD).Item("Freq"))
                                End If
                            End If
                        Next
                        If colW.Count = 0 Then
                            ' try a rewrite with a ie (e.g. hearty - heartily: heartie-ly)
                            strExtra = strVern.Replace("y", "ie")
                            ' loop through suffix teks again
                            For intD = 0 To drW.Length - 1
                                ' check each potential Suffix
                                strSfx = drW(intD).Item("Sfx")
                                strSfxL = strSfx.Length
                                ' see if the suffix matches
                                If Right(strExtra, strSfxL) = strSfx Then
                                    ' add a definite reconstructed head + other sfx
                                    strLem = Left(strExtra, strExtra.Length - strSfxL) & drW(intD).Item("Rew")

                                    ' check if this is a real vern in the dictionary of the same pos
                                    If LemmaMatch(strLem, strPos) Then
                                        ' add this to the result
                                        colW.Add(strLem, "|sfx=" & drW(intD).Item("Sfx") & "|frq=" & drW(intD).Item("Freq"))
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' A single candidate is stored as LemmaOnly. Several candidates are stored
                    ' together as one LemmaAmbi value.
                    If colW.Count > 0 Then
                        If colW.Count = 1 Then
                            ' only one and a word, add it without asking
                            strTp = "LemmaOnly"
                            If VernPosAdd(strPos, strVern, strTp, colW.Item(0), strFeat, "", "") = False Then
                                Logging("MorphLemmatizeRewrite: problem in VernPosAdd", True)
                                Return False
                            End If
                            intRewrite += 1
                        Else
                            ' The ambiguous value starts with the candidate count, followed by
                            ' each candidate and its Exmp text, all separated by semicolons.
                            strExtra = colW.Count
                            For intD = 0 To colW.Count - 1
                                strExtra = strExtra & ";" & colW.Item(intD) & colW.Exmp(intD)
                            Next
                            ' multiple hits
                            strTp = "LemmaAmbi"
                            If VernPosAdd(strPos, strVern, strTp, strExtra, strFeat, "", "") = False Then
                                Logging("MorphLemmatizeRewrite: problem in VernPosAdd", True)
                                Return False
                            End If
                            intRewrite += 1
                        End If
                    End If
                End With
            Next

            Logging("MorphLemmatizeRewrite found [" & intRewrite & "] matches", True)
            Return True
        Catch ex As Exception
            HandleErr("modMorph/MorphLemmatizeRewrite error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

End Module

Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Lithium.modString
Imports Lithium.StringColl
Imports System.Text.RegularExpressions
Imports Lithium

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
            Dim intRow, i As Integer
            Dim drV() As DataRow
            Dim strVern As String
            Dim strFile As String
            Dim intEtr As Integer
            Dim intETreeId As Integer
            Dim strClause As String
            Dim intFreq As Integer = 0
            Dim strLoc As String
            Dim strSfxType As String = ""
            Dim strWordMax As String
            Dim strFeat As String = ""
            Dim intValMax As Integer
            Dim intScoreRew As Integer = 0
            Dim intScoreForm As Integer = 0
            Dim strLemForm As String
            Dim strLemRew As String
            Dim strDerivForm As String = ""
            Dim strDerivRew As String = ""
            Dim strFeatForm As String = ""
            Dim strFeatRew As String = ""
            ' first get the bestdict option
            drV = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")
            For intRow = 0 To drV.Length - 1
                ' check for user interrupt
                If bInterrupt = True Then
                    Return False
                End If
                With drV(intRow)
                    strVern = .Item("Vern")
                    strPos = .Item("Pos")
                    strWordMax = ""
                    strFile = .Item("File")
                    intEtr = .Item("forestId")
                    intETreeId = .Item("eTreeId")
                    strClause = .Item("Clause").ToString
                    strLoc = strFile & ":" & intEtr
                    intFreq = .Item("Freq")
                    strLemForm = ""
                    strLemRew = ""
                    ' Integer division gives a whole percent, e.g. row 3 of 8 gives 300 \ 8 = 37.
                    ' An empty table never enters the loop, so there is no division by zero.
                    i = 100 * (intRow + 1) \ drV.Length
                    Status("Morph lemmatize by dictionary " & i & "% found=[" & intNum & "] POS=" & strPos & " w=" & strVern, i)

                    ' check Form gender, number, definiteness
                    If GetMorphDictMatch(strVern, strPos, "Form", strLemForm, intScoreForm, strDerivForm, strFeatForm) = False Then
                        ' A failed Form check stops the whole run, and no files are written.
                        Return False
                    End If

                    ' check Rewrite gender, number, article
                    If GetMorphDictMatch(strVern, strPos, "Rewrite", strLemRew, intScoreRew, strDerivRew, strFeatRew) = False Then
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
                    If intScoreForm > intScoreRew Then
                        intValMax = intScoreForm
                        strWordMax = strLemForm
                        strSfxType = strDerivForm
                        strFeat = strFeatForm
                    ElseIf intScoreForm < intScoreRew Then
                        intValMax = intScoreRew
                        strWordMax = strLemRew
                        strSfxType = strDerivRew
                        strFeat = strFeatRew
                    ElseIf intScoreForm = 0 Then
                        intValMax = intScoreForm
                        strWordMax = strLemForm
                        strSfxType = strDerivForm
                        strFeat = strFeatForm
                    Else
                        intValMax = intScoreForm
                        strWordMax = strLemForm
                        strSfxType = strDerivForm
                        ' On a positive tie the Form word and suffix type are kept, but the
                        ' feature is taken from the Rewrite match. A tie at zero takes everything
                        ' from the Form match.
                        strFeat = strFeatRew
                    End If
                    ' A score of 97 and up is a full match and raises intNum. A score of 75 to 96
                    ' goes to the suggestions. Anything lower, including zero, goes to the hand
                    ' file. Both limits are inclusive.
                    Select Case intValMax
                        Case Is >= 97
                            ' first update the main form window
                            frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strWordMax & vbCrLf)
                            If AddSimiLine(strVern, strPos, "Vb", intValMax, strSfxType, strWordMax, strFeat, intFreq, strLoc, strClause, mrp_colFull) = False Then
                                Return False
                            End If
                            intNum += 1
                        Case Is >= 75
                            ' next put suggestions in the listbox/table and go on to the next
                            ' better suggestion..
                            If AddSimiLine(strVern, strPos, "Vb", intValMax, strSfxType, strWordMax, strFeat, intFreq, strLoc, strClause, mrp_colSimi) = False Then
                                Return False
                            End If
                        Case Else

                            ' save the rest to a hand file
                            If AddSimiLine(strVern, strPos, "Vb", intValMax, strSfxType, strWordMax, strFeat, intFreq, strLoc, strClause, mrp_colHand) = False Then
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
            Dim strLine As String = ""

            ' add the possible future lemma
            strLine = """" & strIn & """;""" & strPos & """;""" & strPosDict & """;" &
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
            Dim intRow, i As Integer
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
            Dim strCode As String
            Dim strNewFname As String

            ' first get the bestdict option
            drV = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")
            For intRow = 0 To drV.Length - 1
                ' check for user interrupt
                If bInterrupt = True Then
                    Return False
                End If

                With drV(intRow)
                    strVern = .Item("Vern")
                    strPos = .Item("Pos")
                    strLem = ""
                    strFile = .Item("File")
                    intEtr = .Item("forestId")
                    intETreeId = .Item("eTreeId")
                    strClause = .Item("Clause").ToString
                    strLoc = strFile & ":" & intEtr
                    i = 100 * (intRow + 1) \ drV.Length
                    Status("Morph lemmatize by dictionary " & i & "% found=[" & intFound & "] POS=" & strPos & " w=" & strVern, i)
                    ' MorphGetPosDict sets strPosNear only when it finds a Cat row, so it is
                    ' cleared here to keep the previous row's value out.
                    strPosNear = ""

                    ' match POS with dictionary
                    strPosDict = MorphGetPosDict(strPos, strPosNear)

                    If strPosDict <> "" Then
                        ' available in Morph dict, look for a match in OE dictionary
                        strCode = "1"
                        If GetOEdictEntry(strVern, strPosDict, strPos, strPosNear, strLem, strCode, strLoc, strClause) = True Then
                            ' Any VernPosAdd failure stops the whole run before the output files
                            ' are written.
                            If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strCode, "", "") = False Then
                                Logging("VernPosAdd problem for [" & strVern & "]", True)
                                Return False
                            Else
                                intFound += 1
                                ' first update the main form window
                                frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                            End If
                        ElseIf strPos = "ADV" Then
                            ' try adjective
                            If GetOEdictEntry(strVern, "Adj", "ADJ", "", strLem, strCode, strLoc, strClause) = True Then
                                If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strCode, "", "") = False Then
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
                            If GetOEdictEntry(Mid(strVern, 3), strPosDict, strPos, strPosNear, strLem, strCode, strLoc, strClause) Then
                                ' check whether the dictionary has a ge- version
                                If tdlOEdict.Tables("Entry").Select("l='ge" & strLem & "'").Length = 0 Then
                                    ' no ge-version so use the Lemma without ge
                                    If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strCode, "", "") = False Then
                                        Logging("VernPosAdd problem for [" & strVern & "]", True)
                                        Return False
                                    End If
                                    frmMain.tbGenSource.AppendText(strVern & " (" & strPos & ") l=" & strLem & vbCrLf)
                                Else
                                    ' add the ge again
                                    If VernPosAdd(strPos, strVern, "LemmaOnly", "ge" & strLem, strCode, "", "") = False Then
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
                            ' Verb tags that get no lexical function get no lemma from this
                            ' function.
                            strPosDict = ""
                        Else
                            strPosDict = ""
                        End If
                        strCode = "1"
                        If strPosDict <> "" Then
                            If GetOEdictLexfun(strVern, strPosDict, strPos, strLem) = True Then
                                If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strCode, "", "") = False Then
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
                                            If VernPosAdd(strPos, strVern, "LemmaOnly", strLem, strCode, "", "") = False Then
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
    ''' LemmaMatch accepts for the same POS. strCode stays "1" for every row.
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
            Dim strCode As String = "1"
            Dim strTp As String = ""
            Dim strPosNow As String = ""
            Dim strSfx As String
            Dim intSfxLen As Integer
            Dim strLem As String
            Dim drW As DataRow() = Nothing
            Dim colW As New StringColl
            Dim intD As Integer
            Dim strExtra As String
            Dim p As Integer
            Dim i As Integer
            Dim intRewrite As Integer = 0

            ' first get the bestdict option
            drV = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")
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
                        intSfxLen = strSfx.Length
                        ' see if the suffix matches
                        If Right(strVern, intSfxLen) = strSfx Then
                            ' add a definite reconstructed head + other sfx
                            strLem = Left(strVern, strVern.Length - intSfxLen) & drW(intD).Item("Rew")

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
                            intSfxLen = strSfx.Length
                            ' see if the suffix matches
                            If Right(strExtra, intSfxLen) = strSfx Then
                                ' add a definite reconstructed head + other sfx
                                strLem = Left(strExtra, strExtra.Length - intSfxLen) & drW(intD).Item("Rew")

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
                                intSfxLen = strSfx.Length
                                ' see if the suffix matches
                                If Right(strExtra, intSfxLen) = strSfx Then
                                    ' add a definite reconstructed head + other sfx
                                    strLem = Left(strExtra, strExtra.Length - intSfxLen) & drW(intD).Item("Rew")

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
                            If VernPosAdd(strPos, strVern, strTp, colW.Item(0), strCode, "", "") = False Then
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
                            If VernPosAdd(strPos, strVern, strTp, strExtra, strCode, "", "") = False Then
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



  Function MorphRewrites(strVern As String, strPos As String, ByRef colRew As StringColl) As Boolean
    'DESCRIPTION   : For a given vernacular and POS get all possible rewrite variations from MorphDict
    '                Add the results to a StringColl object
    'PARAMETERS    : strVern - vernacular word
    '                strPos - the POS code
    '                colRew - StringColl object to which all rewrite variations are added
    '                NOTE: colRew is cleared first
    'RETURNS       : TRUE if successful, otherwise FALSE 
    'MODIFIED      : 7 dec 2007, 11 feb 2010, 9 jul 2010, 12 oct 2018
    Static strPrevPOS As String
    Static drSfx() As DataRow
    Static drPrf() As DataRow

    Dim strRew As String
    Dim strPrf As String, strSfx As String
    Dim iPrfLen As Integer, iSfxLen As Integer, iPrfPtr As Integer
    Dim strMorph As String
    Dim iPtr As Integer, iSfxCnt As Integer, iPrfCnt As Integer

    Try
      If strVern = "" OrElse strPos = "" Then Return False

      ' The Static variables keep the selected rows between calls. strPrevPOS stays empty only
      ' until the first call with a non-empty POS, so this reset only happens on that first call.
      If (strPrevPOS = "") Then drSfx = Nothing : drPrf = Nothing
      colRew.Clear()

      ' Prefix rows are selected once and reused for every later POS. Sorting by Size DESC puts
      ' longer prefixes first in colRew.
      If drPrf Is Nothing Then
        If tdlMorphDict.Tables("Prefix") Is Nothing Then drPrf = New DataRow() {} Else drPrf = tdlMorphDict.Tables("Prefix").Select("", "Size DESC")
      End If

      ' Suffix rows are selected again only when the POS differs from the previous call. The rows
      ' are sorted by Freq DESC, so frequent suffixes are tried first.
      If strPos <> strPrevPOS Then

        'Get all suffix records from MorphDict for the specific POS
        strPrevPOS = strPos
        ' Tags with more after ADJ/ADV select by their first three letters, e.g. "ADJR" gives "Pos
        ' LIKE 'ADJ*'". The WADJ/WADV branch keeps four letters the same way.
        If strPos Like "AD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 3) & "*'", "Freq DESC")
        ElseIf strPos Like "WAD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 4) & "*'", "Freq DESC")
        Else
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos='" & strPos & "'", "Freq DESC")
        End If
      End If

      'Now apply all suffix rewrites to Vern, followed by all prefix rewrites
      For iSfxCnt = 0 To drSfx.Length - 1

        strSfx = CStr(drSfx(iSfxCnt)("Sfx"))
        iSfxLen = strSfx.Length
        ' A suffix longer than strVern never matches, because Right then returns all of strVern.
        ' An empty Sfx always matches and appends Rew to the whole word, e.g. "lufode" with Sfx
        ' "ode" and Rew "ian" gives "lufian".
        If Right(strVern, iSfxLen) = strSfx Then


          'A suffix rewrite was found, so add the rewritten version to the collection.
          strRew = Left(strVern, strVern.Length - iSfxLen) & drSfx(iSfxCnt)("Rew")
          ' Only the first spelling pair found is applied, tested in the order dh, th, ui, gg, k.
          ' So a form with both "th" and "k" gets no k->c variant. Replace changes every
          ' occurrence, so "thth" gives "dhdh" and never a mixed form.
          colRew.AddUnique(strRew, "")
          'Nov 2018 add a few inflection rewrites
          If InStr(strRew, "dh") > 0 Then
            ' dh <--> th
            colRew.AddUnique(strRew.Replace("dh", "th"), "")
          ElseIf InStr(strRew, "th") > 0 Then
            colRew.AddUnique(strRew.Replace("th", "dh"), "")
          ElseIf InStr(strRew, "ui") > 0 Then
            ' ui <-> wi
            colRew.AddUnique(strRew.Replace("ui", "wi"), "")
            ' "ui" gives two variants, one with "wi" and one with "fi".
            colRew.AddUnique(strRew.Replace("ui", "fi"), "")
          ElseIf InStr(strRew, "gg") > 0 Then
            colRew.AddUnique(strRew.Replace("gg", "cg"), "")
          ElseIf InStr(strRew, "k") > 0 Then
            colRew.AddUnique(strRew.Replace("k", "c"), "")
          End If

          'Apply all prefix rewrites on this new variant to add them as well
          For iPrfCnt = 0 To drPrf.Length - 1

            strPrf = CStr(drPrf(iPrfCnt)("Pre"))
            iPrfLen = strPrf.Length
            If Left(strRew, iPrfLen) = strPrf Then
              ' Prefix rules run on the suffix-rewritten form only, not on its spelling variants.
              ' Every matching prefix row adds a form, not just the longest, e.g. strRew
              ' "gelufian" with Pre "ge" and Rew "" gives "lufian".
              strMorph = drPrf(iPrfCnt)("Rew") & Mid(strRew, iPrfLen + 1)
              colRew.AddUnique(strMorph, "")
              ' more inflection rewrites
              If InStr(strMorph, "dh") > 0 Then
                ' dh <--> th
                colRew.AddUnique(strMorph.Replace("dh", "th"), "")
              ElseIf InStr(strMorph, "th") > 0 Then
                colRew.AddUnique(strMorph.Replace("th", "dh"), "")
              ElseIf InStr(strMorph, "ui") > 0 Then
                ' ui <-> wi
                colRew.AddUnique(strMorph.Replace("ui", "wi"), "")
                colRew.AddUnique(strMorph.Replace("ui", "fi"), "")
              ElseIf InStr(strMorph, "gg") > 0 Then
                colRew.AddUnique(strMorph.Replace("gg", "cg"), "")
              ElseIf InStr(strMorph, "k") > 0 Then
                colRew.AddUnique(strMorph.Replace("k", "c"), "")
              End If
            End If
          Next
        End If
      Next


      'Nov 2018 add a few inflection rewrites
      strRew = strVern
      ' From here on, variants are built from the unchanged vernacular. strVern itself is not
      ' added here.
      If InStr(strRew, "dh") > 0 Then
        ' dh <--> th
        colRew.AddUnique(strRew.Replace("dh", "th"), "")
      ElseIf InStr(strRew, "th") > 0 Then
        colRew.AddUnique(strRew.Replace("th", "dh"), "")
      ElseIf InStr(strRew, "ui") > 0 Then
        ' ui <-> wi
        colRew.AddUnique(strRew.Replace("ui", "wi"), "")
        colRew.AddUnique(strRew.Replace("ui", "fi"), "")
      ElseIf InStr(strRew, "gg") > 0 Then
        colRew.AddUnique(strRew.Replace("gg", "cg"), "")
      ElseIf InStr(strRew, "k") > 0 Then
        colRew.AddUnique(strRew.Replace("k", "c"), "")
      End If

      'For the initial vernacular also always apply all prefix rewrites to add them as well
      For iPrfCnt = 0 To drPrf.Length - 1
        ' same prefix loop again (copied from above)
        strPrf = CStr(drPrf(iPrfCnt)("Pre"))
        iPrfLen = strPrf.Length
        ' Prefix rules apply to strVern itself, not to the spelling variants just added.
        If Left(strRew, iPrfLen) = strPrf Then
          strMorph = drPrf(iPrfCnt)("Rew") & Mid(strRew, iPrfLen + 1)
          colRew.AddUnique(strMorph, "")
          ' more inflection rewrites
          If InStr(strMorph, "dh") > 0 Then
            ' dh <--> th
            colRew.AddUnique(strMorph.Replace("dh", "th"), "")
          ElseIf InStr(strMorph, "th") > 0 Then
            colRew.AddUnique(strMorph.Replace("th", "dh"), "")
          ElseIf InStr(strMorph, "ui") > 0 Then
            ' ui <-> wi
            colRew.AddUnique(strMorph.Replace("ui", "wi"), "")
            colRew.AddUnique(strMorph.Replace("ui", "fi"), "")
          ElseIf InStr(strMorph, "gg") > 0 Then
            colRew.AddUnique(strMorph.Replace("gg", "cg"), "")
          ElseIf InStr(strMorph, "k") > 0 Then
            colRew.AddUnique(strMorph.Replace("k", "c"), "")
          End If
        End If
      Next

      ' True also when no rule matched, in which case colRew stays empty after the Clear.
      MorphRewrites = True

    Catch ex As Exception
      ' colRew may hold part of the results, since it was cleared and then partly filled.
      HandleErr("modMorph/MorphRewrites error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      MorphRewrites = False
    End Try
  End Function


  Private Function SfxRewMatch(strVern As String, strWord As String, strPos As String) As Boolean
    'DESCRIPTION   : Matches strVern to strWord given the fact that the POS = strPos
    '                Prerequisite: strVern and strWord have the same POS!
    'PARAMETERS    : strVern - vernacular
    '                strWord - OE word
    '                strPos - the Tag that has to be applied
    'RETURNS       : TRUE if successful, otherwise FALSE
    'MODIFIED      : 7 Dec 2007, 9 Feb 2010
    Static strPrevPOS As String
    Static drSfx() As DataRow

    Dim strRew As String
    Dim strPrf As String, strSfx As String
    Dim iPrfLen As Integer, iSfxLen As Integer, iPrfPtr As Integer
    Dim iPtr As Integer, iSfxCnt As Integer, iPrfCnt As Integer

    Try
      If strPrevPOS = "" Then drSfx = Nothing

      ' This suffix cache is separate from the one in MorphRewrites. Alternating POS values make
      ' every call select again.
      If strPos <> strPrevPOS Then

        'Get all suffix records from MorphDict for the specific POS
        strPrevPOS = strPos
        If strPos Like "AD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 3) & "*'", "Freq DESC")
        ElseIf strPos Like "WAD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 4) & "*'", "Freq DESC")
        Else
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos='" & strPos & "'", "Freq DESC")
        End If
      End If

      'Apply all suffix rewrites to Vern and compare to strWord
      For iSfxCnt = 0 To drSfx.Length - 1

        strSfx = CStr(drSfx(iSfxCnt)("Sfx"))
        iSfxLen = strSfx.Length
        ' The first rewrite that equals strWord or passes OEtaggedWordsLike ends the search, and
        ' rows are in Freq DESC order.
        If Right(strVern, iSfxLen) = strSfx Then

          'A suffix rewrite was found, so build the rewritten version
          strRew = Left(strVern, strVern.Length - iSfxLen) & drSfx(iSfxCnt)("Rew")

          'Now check whether the rewrite matches the OE word
          If strRew = strWord Then Return True

          'See if OEtaggedWordsLike matches
          If OEtaggedWordsLike(strRew, strWord) = True Then Return True
        End If

      Next

      ' strVern is never compared to strWord unchanged. Only a matching suffix row can produce a
      ' hit.
      Return False

    Catch ex As Exception
      HandleErr("modMorph/SfxRewMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function DeriveRewMatch(strVern As String, strWord As String, strPos As String, Optional bUseNear As Boolean = False) As Boolean
    'DESCRIPTION   : Matches strVern to strWord given the fact that the POS = strPos
    '                Prerequisite: strVern and strWord have the same POS!
    'PARAMETERS    : strVern - vernacular
    '                strWord - OE word
    '                strPos - the POS that is given by the dictionary (potentially distorted)
    'RETURNS       : TRUE if successful, otherwise FALSE
    'MODIFIED      : 7 Dec 2007, 9 Feb 2010, 21 March 2011 - v119 incorporate Near deriv
    Static strPrevPOS As String, bPrevUseNear As Boolean
    Static drDeriv() As DataRow

    Dim strRew As String
    Dim strPrf As String, strSfx As String
    Dim iPrfLen As Integer, iSfxLen As Integer, iPrfPtr As Integer
    Dim iPtr As Integer, iDerivCnt As Integer, iPrfCnt As Integer

    Try
      If strPrevPOS = "" Then drDeriv = Nothing

      'Only apply derivation suffixes when the derived POS is allowed
      If tdlMorphDict.Tables("Cat").Select("Type='Derived' AND Pos='" & strPos & "'").Length = 0 Then Return False

      ' The cache key is both the POS and bUseNear, because the two modes select different Type
      ' rows for the same POS.
      If strPos <> strPrevPOS OrElse bUseNear <> bPrevUseNear Then

        'Get all suffix records from MorphDict for the specific POS
        strPrevPOS = strPos
        bPrevUseNear = bUseNear
        If bUseNear Then
          ' gather Near (derivational) suffixes
          drDeriv = tdlMorphDict.Tables("Derive").Select("Type='Deriv' AND Pos='" & strPos & "'", "Freq DESC")
        Else
          ' gather main suffixes
          drDeriv = tdlMorphDict.Tables("Derive").Select("Type='Main' AND Pos='" & strPos & "'", "Freq DESC")
        End If
      End If

      'Apply all appropriate rewrites to Vern at the end and compare to strWord
      For iDerivCnt = 0 To drDeriv.Length - 1
        strSfx = CStr(drDeriv(iDerivCnt)("Sfx"))
        iSfxLen = strSfx.Length
        If Right(strVern, iSfxLen) = strSfx Then

          'A derivation rewrite was found.
          strRew = Left(strVern, strVern.Length - iSfxLen) & drDeriv(iDerivCnt)("Rew")
          If bUseNear Then
            ' when considering Near deriv suffixes, the rewrite should leave the prefix unchanged
            If Left(strRew, 5) = Left(strWord, 5) Then
              Stop
            End If
          End If
          'Now check whether the rewrite matches the OE word. Add Ambi fix 14 July 2014
          If strRew = strWord Then Return True

          'See if OEtaggedWordsLike matches
          If OEtaggedWordsLike(strRew, strWord) = True Then Return True
        End If
      Next

      'Otherwise return FALSE
      Return False

    Catch ex As Exception
      HandleErr("modMorph/DeriveRewMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Function MorphSweep() As Boolean
    'DESCRIPTION   : Check whether there are any vern/pos combi left in the Remain table that
    '                have a unique morphological match in VernPos
    'PARAMETERS    : -
    'RETURNS       : TRUE if successful, otherwise FALSE
    Dim intMorphCnt As Integer
    Dim drRemain() As DataRow
    Dim iPtr As Integer, iPtr2 As Integer, iPerc As Integer
    Dim strVern As String, strPos As String
    Dim strLemma As String, strFeat As String
    Dim strCode As String = "1"
    Dim xnLemma As XmlNode

    Try

      If tdlMorphDict Is Nothing Then Return False

      'Get all vernaculars in Remain
      drRemain = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")

      'Check each vernacular whether it can be matched uniquely
      For iPtr = 0 To drRemain.Length - 1

        'Check interrupts
        If bInterrupt Then Return False

        'Show percentage
        iPerc = (100 * (iPtr + 1)) \ drRemain.Length
        ' Integer percentage, e.g. 250 rows: the first row shows 0% and the last 100%. An empty
        ' Remain table skips the loop, so no division by zero happens.
        Status("Morph sweep " & iPerc & "%", iPerc)

        strVern = CStr(drRemain(iPtr)("Vern"))
        strPos = CStr(drRemain(iPtr)("Pos"))

        'Skip remaining entries
        iPtr2 = iPtr
        Do While iPtr2 < drRemain.Length - 1 AndAlso drRemain(iPtr2 + 1)("Vern") = strVern AndAlso drRemain(iPtr2 + 1)("Pos") = strPos
          iPtr2 += 1
        Loop
        iPtr = iPtr2

        'Check to see whether this vernacular can be matched to a unique morph
        strLemma = ""
        strFeat = ""
        xnLemma = Nothing
        If MorphLemmaGet(xnLemma, strVern, strPos, strLemma, strFeat) = True Then
          Dim strPhraseType As String = IIf(strFeat = "", "LemmaOnly", "LemmaFeat")

          'Add this to VernPos
          If VernPosAdd(strPos, strVern, strPhraseType, strLemma, strCode, strFeat, "") = False Then
            ' One failed add stops the whole sweep with False. Rows already added to VernPos stay
            ' there.
            Logging("MorphSweep: problem in VernPosAdd", True)
            Return False
          End If

          'Keep track of the number of morphological matches
          intMorphCnt += 1

        End If

      Next

      ' Reached only when the sweep completes. An interrupt returns False without logging the
      ' count.
      Logging("MorphSweep found [" & intMorphCnt & "] matches", True)
      Return True

    Catch ex As Exception
      HandleErr("modMorph/MorphSweep error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function


  Function LemmaMatch(strVern As String, strPos As String) As Boolean
    'Try to find a unique matching Lemma
    Dim drLemma() As DataRow, iPtr As Integer

    Try
      If tdlMorphDict Is Nothing OrElse tdlMorphDict.Tables("Lemma") Is Nothing Then Return False

      'Get the lemmata for this vernacular
      drLemma = tdlMorphDict.Tables("Lemma").Select("Vern='" & strVern.Replace("'", "''") & "'")

      'Be aware of strPos that is a Pref POS
      If strPos.Length > 3 AndAlso strPos Like "AD[JV]*" Then
        ' "ADJR" becomes "ADJ", and a bare "ADJ" is left as it is.
        strPos = Left(strPos, 3)
      ElseIf strPos.Length > 4 AndAlso strPos Like "WAD[JV]*" Then
        strPos = Left(strPos, 4)
      End If

      For iPtr = 0 To drLemma.Length - 1
        With drLemma(iPtr)
          ' A match needs the label of strPos to start with the row's Pos. Any one matching row is
          ' enough.
          If (LabelLemmaOE(strPos) Like .Item("Pos") & "*") Then Return True
        End With
      Next

      Return False
    Catch ex As Exception
      HandleErr("modMorph/LemmaMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Function MorphLemmaCheck(strLemma As String, strVern As String, strPos As String, ByRef strHead As String, ByRef strBack As String, _
                            Optional bUseVern As Boolean = False) As Boolean
    'DESCRIPTION   : Check whether a lemma exists in Morph
    'Parameters    : strLemma - normalized/un-normalized lemma
    '                strVern - vernacular
    '                strPos - if Derived, then it is normalized to the head
    '                strHead - head POS that matches the strLemma
    '                strBack - result, set to "ambi", "unique", "none"
    '                bUseVern - You can specify here whether or not strVern has to match too
    'Returns       : True on success, false on failure
    'Globals       : -
    'Remarks       : This code is partially copied from module LemmaGlossLookup
    'Dependencies  : -
    'Rev Date      : 18 jan 08, 29 sep 2010, 3 aug 2014
    Dim rgLemma() As DataRow, strLookFor As String

    Try
      ' Exit Function returns False and leaves strHead and strBack unchanged.
      If tdlMorphDict Is Nothing OrElse tdlMorphDict.Tables("Morph") Is Nothing OrElse tdlMorphDict.Tables("Cat") Is Nothing Then Exit Function

      'Derived POS must be normalized for the Head POS. 
      'Adapt the strPos to HeadPOS here
      rgLemma = tdlMorphDict.Tables("Cat").Select("Type = 'Derived' AND Pos = '" & strPos & "'")
      ' A derived POS is replaced by the Head of the first matching Cat row, and strHead receives
      ' that head POS.
      If rgLemma.Length > 0 Then strPos = rgLemma(0).Item("Head").ToString

      'Whether to add Vern in the select coz it is not known at this stage
      strHead = strPos
      strLookFor = "l='" & strLemma.Replace("'", "''") & "' AND Pos='" & strPos & "'"
      ' Vern is added to the filter only when asked for and when it differs from the lemma itself.
      If bUseVern AndAlso strVern <> "" AndAlso strVern <> strLemma Then strLookFor = strLookFor & " AND Vern='" & strVern.Replace("'", "''") & "'"

      'Try to find the lemma in morph
      rgLemma = tdlMorphDict.Tables("Morph").Select(strLookFor)
      If rgLemma.Length = 0 Then
        'Possibly lemma = "some-thing" where "thing" is a noun that occurs elsewhere but "some-" is an adverb that does not occur with "thing".
        'Therefore split up compound lemma and repeat select
        If InStr(strLemma, "-") > 0 Then
          'If the POS is some RP+ thing then try out the thing tag only, e.g. pronoun + verb --> just try verb
          If InStr(strPos, "RP+") = 1 Then
            ' For RP+ tags, the text after the last hyphen is tried with the POS minus its first
            ' three characters, e.g. "some-thing"/"RP+VB" becomes "thing"/"VB". Otherwise the text
            ' after the first hyphen is tried with the same POS, so "a-b-c" becomes "b-c".
            strLookFor = "l='" & Mid(strLemma, InStrRev(strLemma, "-") + 1).Replace("'", "''") & "' AND Pos='" & Mid(strPos, 4) & "'"
            If bUseVern AndAlso strVern <> "" AndAlso strVern <> strLemma Then strLookFor = strLookFor & " AND Vern='" & strVern.Replace("'", "''") & "'"
          Else
            'Otherwise cut off the first part and try out the remainder with the same tag
            strLookFor = "l='" & Mid(strLemma, InStr(strLemma, "-") + 1).Replace("'", "''") & "' AND Pos='" & strPos & "'"
            If bUseVern AndAlso strVern <> "" AndAlso strVern <> strLemma Then strLookFor = strLookFor & " AND Vern='" & strVern.Replace("'", "''") & "'"
          End If

          rgLemma = tdlMorphDict.Tables("Morph").Select(strLookFor)
          ' Only the second lookup decides strBack here. A lemma without a hyphen and without rows
          ' gives "none".
          Select Case rgLemma.Length
            Case 0 : strBack = "none" 'The word can have a meaning of its own
            Case 1 : strBack = "unique"
            Case Else : strBack = "ambi"
          End Select
        Else
          strBack = "none"
        End If
      Else
        'Check whether the lemma is unique or ambiguous
        If rgLemma.Length = 1 Then
          strBack = "unique"
        Else
          strBack = "ambi"
        End If
      End If

      ' True means the lookup ran, and the result itself is in strBack.
      Return True

    Catch ex As Exception
      HandleErr("modMorph/MorphLemmaCheck error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function




  Private arDictRow() As DataRow
  Private bDictDone As Boolean
  ' Verb, BE
  Private colVerbsBE As StringColl
  ' Verb, AUXILIARY
  Private colVerbsAX As StringColl
  ' Verb, Lexical
  Private colVerbsVB As StringColl

  Private arPreVerb() As String


  Public Function MorphLemmaGet(ByRef ndxThis As XmlNode, _
    ByVal strVern As String, _
    ByVal strPos As String, _
    ByRef strLemma As String, _
    ByRef strFeat As String _
  ) As Boolean

    Dim colFeat As New StringColl
    '------------------------------------------------------------------------------------------
    ' PURPOSE   Get the lemma and the morphological features of a word.
    '
    ' INPUT     ndxThis, node of current clause
    '           strVern, vernacular word form
    '           strPos, POS tag
    '           strLemma, lemma
    '           strFeat, morphological features
    '
    ' OUTPUT    True if a lemma was found, or strVern was ''
    '           False if error or no lemma was found
    '------------------------------------------------------------------------------------------

    Try

      ' An empty word is not an error: it returns True with an empty lemma and leaves strFeat as
      ' it was.
      If strVern = "" Then
        strLemma = ""
        Return True
      End If

      If strPos = "" Then
        Return False
      End If

      strLemma = ""
      strFeat = ""

      ' The verb lists must exist before MorphLemmaAsk fills its choice lists from them.
      If MorphBuildLists() = False Then
        Return False
      End If

      ' Patterns are tried in order and the first match wins. "m*[ghc]*" must stay before "m*",
      ' which would otherwise catch every form starting with m. No match leaves strLemma empty, so
      ' the user is asked below.
      If Left(strPos, 2) = "MD" Then
        ' Modals
        If strVern Like "c*" Then
          strLemma = "cunnan"
        ElseIf strVern Like "d*" Then
          strLemma = "durran"
        ElseIf strVern Like "m*[ghc]*" Then
          strLemma = "magan"
        ElseIf strVern Like "m*" Then
          strLemma = "motan"
        ElseIf strVern Like "sc*" Then
          strLemma = "sculan"
        ElseIf strVern Like "th*rf*" Then
          strLemma = "thurfan"
        ElseIf strVern Like "w*l*" Then
          strLemma = "willan"
        End If
      ElseIf strPos = "NR^N" Then
        ' Proper name nominative, use proper name as lemma
        strLemma = strVern
        strFeat = "case=nm"
      Else
        If MorphLemmaFeat(strVern, strPos, strLemma, strFeat, 95) = False Then
          Return False
        End If
      End If


      ' Fallbacks by tag, reached only when the first dictionary lookup gave no lemma.
      If strLemma = "" Then
        If strPos Like "ADJ*" Then
          If MorphLemmaFeat(strVern, "ADJ^*", strLemma, strFeat, 95) = False Then
            Return False
          End If
          If strLemma <> "" Then

            ' The match came from a looser tag, so its case feature does not apply to this word.
            MorphRemoveFeat(strFeat, "case")
          End If

          If strLemma = "" Then
            ' Two-letter endings are tested before "*e|*a", because "*ne" etc. also match "*e".
            ' For example, a 5-letter form ending in "ne" is looked up by its first 3 letters.
            If DoLike(strVern, "*ne|*an|*re|*or|*ra") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 2), "ADJ*", strLemma, strFeat, 95) = False Then
                Return False
              End If
              If strLemma <> "" Then

                MorphRemoveFeat(strFeat, "case")
              End If
            ElseIf DoLike(strVern, "*e|*a") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 1), "ADJ*", strLemma, strFeat, 95) = False Then
                Return False
              End If
              If strLemma <> "" Then

                MorphRemoveFeat(strFeat, "case")
              End If
            End If
          End If
        ElseIf strPos = "FP" Then
          If strVern Like "b*" Then
            strLemma = "butan"
          Else
            strLemma = "furthum"
          End If
        ElseIf strPos = "C" Then

          ' Only the exact two-letter forms and "[dt]hae" get "the"; longer forms fall through to
          ' the patterns below.
          If DoLike(strVern, "[dt][eiuy]|[dt]hae") = True Then
            strLemma = "the"
          ElseIf DoLike(strVern, "[dt]*[ae]*[dt]*h") = True Then
            strLemma = "thaet"
          ElseIf DoLike(strVern, "[dt]*[ae]*[dt]*e") = True Then
            strLemma = "thaette"
          End If

        ElseIf strPos Like "ADV^*" Then
          If MorphLemmaFeat(strVern, "ADV*", strLemma, strFeat, 95) = False Then
            Return False
          End If
          If strLemma = "" Then
            ' "*[oeu]st" must come before "*s[dt]", which it also matches. For example, a 7-letter
            ' form ending in "ost" is looked up by its first 4 letters.
            If DoLike(strVern, "*[oeu]st") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 3), "ADV*", strLemma, strFeat, 95) = False Then
                Return False
              End If
            ElseIf DoLike(strVern, "*[oeu]s[dt]h") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 4), "ADV*", strLemma, strFeat, 95) = False Then
                Return False
              End If
            ElseIf DoLike(strVern, "*s[dt]") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 2), "ADV*", strLemma, strFeat, 95) = False Then
                Return False
              End If
            End If
          End If
        ElseIf strPos = "N" Then
          ' A bare tag is looked up among the inflected "^" entries, and an inflected tag is
          ' looked up under the bare tag.
          If MorphLemmaFeat(strVern, "N^*", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf strPos Like "N^*" Then
          If MorphLemmaFeat(strVern, "N", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf strPos = "NR" Then
          If MorphLemmaFeat(strVern, "NR^*", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf strPos Like "NR^*" Then
          If MorphLemmaFeat(strVern, "NR", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf ndxThis IsNot Nothing AndAlso strPos Like "B*" Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "BE", strLemma) = False Then
            Return False
          End If
        ElseIf ndxThis IsNot Nothing AndAlso strPos Like "AX*" Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "AX", strLemma) = False Then
            Return False
          End If
        ElseIf ndxThis IsNot Nothing AndAlso strPos Like "V*" Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "VB", strLemma) = False Then
            Return False
          End If
        ElseIf strPos Like "HV*" OrElse strPos Like "HA*" Then
          strLemma = "habban"
        ElseIf strPos Like "RP+*" Then
          ' Particle verb
          Dim strPosVerb, strStem, strStemLemma As String, X, Y As Integer
          ' Drops the 3-character "RP+" prefix, so "RP+VB" is looked up as "VB".
          strPosVerb = Mid(strPos, 4)
          If MorphLemmaFeat(strVern, strPosVerb, strLemma, strFeat, 95) = False Then
            Return False
          End If
          If strLemma = "" Then
            ' Each pre-verb X that begins the word is removed. The rest is looked up alone, then
            ' with every other pre-verb Y in front. X is put back on the lemma that is found.
            For X = 0 To arPreVerb.Length - 1
              If Left(strVern, arPreVerb(X).Length) = arPreVerb(X) Then
                strStem = Mid(strVern, arPreVerb(X).Length + 1)
                strStemLemma = ""
                If MorphLemmaFeat(strStem, strPosVerb, strStemLemma, strFeat, 95) = False Then
                  Return False
                End If
                If strStemLemma = "" Then
                  For Y = 0 To arPreVerb.Length - 1
                    If Y <> X Then
                      ' Don't try the same pre-verb
                      Dim strVernAlt As String = arPreVerb(Y) & strStem
                      strStemLemma = ""
                      If MorphLemmaFeat(strVernAlt, strPosVerb, strStemLemma, strFeat, 95) = False Then
                        Return False
                      End If
                      If strStemLemma = "" Then
                        ' Retries with the full particle tag when the bare verb tag gives nothing.
                        If MorphLemmaFeat(strVernAlt, strPos, strStemLemma, strFeat, 95) = False Then
                          Return False
                        End If
                      End If
                      If strStemLemma <> "" Then
                        ' Assumes the lemma found starts with pre-verb Y, and cuts off exactly Y's
                        ' length.
                        strStemLemma = Mid(strStemLemma, arPreVerb(Y).Length + 1)
                        ' Found one
                        Exit For
                      End If
                    End If
                  Next
                End If
                If strStemLemma <> "" Then
                  strLemma = arPreVerb(X) & strStemLemma
                  ' Found one
                  Exit For
                End If
              End If
            Next
          End If

        End If
      End If

      ' Last resort, again only with a clause node: the user supplies the lemma or ends the run.
      If strLemma = "" Then
        If ndxThis IsNot Nothing Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "", strLemma) = False Then
            Return False
          End If
        End If
      End If

      ' The dictionary features come first, then those of strPos that are not there yet.
      If strFeat <> "" Then colFeat.AddSemi(strFeat, "")
      Select Case strPos
        Case "BE", "HV"
          colFeat.AddUnique("mood=ib", "")
        Case "BE^D", "HV^D"
          colFeat.AddUnique("mood=ii", "")
          ' Participles
        Case "BAG", "VAG", "BAG^N", "VAG^N", "HAG", "HAG^N"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
        Case "BAG^A", "VAG^A", "HAG^A"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=ac", "")
        Case "BAG^D", "VAG^D", "HAG^D"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=dt", "")
        Case "BEN", "VBN", "BEN^N", "VBN^N", "HAN", "HAN^N"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
        Case "BEN^A", "VBN^A", "HAN^A"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=ac", "")
        Case "BEN^D", "VBN^D", "HAN^D"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=dt", "")
        Case "BED", "MDD", "VBD", "HVD", "AXD"
          colFeat.AddUnique("tense=pa", "")
        Case "BEI", "MDI", "VBI", "HVI", "AXI"
          colFeat.AddUnique("mood=im", "")
        Case "BEP", "MDP", "VBP", "HVP", "AXP"
          colFeat.AddUnique("tense=pr", "")
        Case "BEDI", "MDDI", "VBDI", "HVDI", "AXDI"
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("mood=in", "")
        Case "BEDS", "MDDS", "VBDS", "HVDS", "AXDS"
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("mood=su", "")
        Case "BEPI", "MDPI", "VBPI", "HVPI", "AXPI"
          colFeat.AddUnique("tense=pr", "")
          colFeat.AddUnique("mood=in", "")
        Case "BEPS", "MDPS", "VBPS", "HVPS", "AXPS"
          colFeat.AddUnique("tense=pr", "")
          colFeat.AddUnique("mood=su", "")
        Case Else
          ' Only one case is added. The explicit participle tags above take precedence over these
          ' suffix checks.
          If strPos Like "*^G" Then
            colFeat.AddUnique("case=gn", "")
          ElseIf strPos Like "*^D" Then
            colFeat.AddUnique("case=dt", "")
          ElseIf strPos Like "*^A" Then
            colFeat.AddUnique("case=ac", "")
          End If
      End Select

      strFeat = colFeat.Semi
      ' A bare ";" from the collection counts as no features.
      If strFeat = ";" Then strFeat = ""

      ' Apart from an empty word, success means a lemma was actually found.
      Return strLemma <> ""
    Catch ex As Exception
      HandleErr("modMorph/MorphLemmaGet error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function


  Public Function MorphLemmaAsk(ByRef ndxThis As XmlNode, _
    ByVal strVern As String, _
    ByVal strPos As String, _
    ByVal strType As String, _
    ByRef strLemma As String _
  ) As Boolean

    ''-----------------------------------------------------------------------------
    '' PURPOSE   Ask the user for the lemma of a word.
    ''
    '' INPUT     ndxThis, node of current clause
    ''           strVern, vernacular word form
    ''           strPos, POS tag
    ''           strType, kind of verb: BE, AX, VB or ''
    ''           strLemma, lemma
    ''
    '' OUTPUT    True, ok.
    ''           False, error or no lemma given.
    ''-----------------------------------------------------------------------------

    Try
      If strVern = "" OrElse strPos = "" Then
        Return False
      End If

      strLemma = ""
      With frmLemmaAsk

        .Word = strVern
        .Pos = strPos
        ' Clause context
        .Context = ClauseToHtml(ndxThis)

        ' An empty strType assigns no list here.
        Select Case strType
          Case "BE"
            ' Lemmas of BE verbs
            .MorphLemma = Split(colVerbsBE.Text, vbNewLine)
          Case "AX"
            ' Lemmas of auxiliary verbs
            .MorphLemma = Split(colVerbsAX.Text, vbNewLine)
          Case "VB"
            ' Lemmas of lexical verbs
            .MorphLemma = Split(colVerbsVB.Text, vbNewLine)
        End Select

        Select Case .ShowDialog()
          ' Cancel and Yes both set bInterrupt to stop further processing. Ignore skips only this
          ' word. Any other result accepts the entered lemma.
          Case DialogResult.Cancel
            ' User cancelled.
            bInterrupt = True
            Return False
          Case DialogResult.Yes
            ' Save and exit.
            If pdxCurrentFile IsNot Nothing AndAlso strCurrentFile <> "" Then
              pdxCurrentFile.Save(strCurrentFile)
              Status("Changes have been saved to: " & strCurrentFile, -1)
            End If
            bInterrupt = True
            Return False
          Case DialogResult.Ignore
            ' Skip the current word, don't save.
            Return False
          Case Else
            ' Save value.
            strLemma = .Lemma
        End Select
      End With

      Return True
    Catch ex As Exception
      HandleErr("modMorph/MorphLemmaAsk error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function


  Public Function MorphBuildLists() As Boolean

    '------------------------------------------------------------------------------------------
    ' PURPOSE   Build lists of BE, VB, etc. verbs.
    '
    ' INPUT     None.
    '
    ' OUTPUT    True, success.
    '           False, error.
    '------------------------------------------------------------------------------------------

    Try
      ' The lists are built only once. If the dictionary holds no AX, BE or V rows at all, the
      ' lists stay empty and are rebuilt on every call.
      If colVerbsAX.Count > 0 OrElse colVerbsBE.Count > 0 OrElse colVerbsVB.Count > 0 Then
        Return True
      End If

      ' Auxiliary verbs
      Dim arRow = tdlMorphDict.Tables("Morph").Select("Pos LIKE 'AX*'")
      For Y = 0 To arRow.Length - 1
        ' For example, row 3 of 8 gives (3*100)\8 = 37, and the last row always gives 100. An
        ' empty selection skips the loop, so there is no division by zero.
        Dim intPct As Integer = ((Y + 1) * 100) \ arRow.Length
        Status("MorphBuild AX " & intPct & "%", intPct)
        ' AddUnique keeps one entry per lemma, however many forms share it.
        colVerbsAX.AddUnique(CStr(arRow(Y).Item("l")), "")
      Next

      ' BE verbs
      arRow = tdlMorphDict.Tables("Morph").Select("Pos LIKE 'BE*'")
      For Y = 0 To arRow.Length - 1
        Dim intPct As Integer = ((Y + 1) * 100) \ arRow.Length
        Status("MorphBuild BE " & intPct & "%", intPct)
        colVerbsBE.AddUnique(CStr(arRow(Y).Item("l")), "")
      Next

      ' Verbs
      arRow = tdlMorphDict.Tables("Morph").Select("Pos LIKE 'V*'")
      For Y = 0 To arRow.Length - 1
        Dim intPct As Integer = ((Y + 1) * 100) \ arRow.Length
        Status("MorphBuild VB " & intPct & "%", intPct)
        colVerbsVB.AddUnique(CStr(arRow(Y).Item("l")), "")
      Next

      Return True

    Catch ex As Exception
      HandleErr("modMorph/MorphBuildLists error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function



    Public tdlBT As DataSet

    ''' <summary>
    ''' Returns False only on an exception. When no Morph or Lemma row matches, strLemma and strFeat
    ''' are left as the caller passed them, not emptied.
    ''' </summary>
    Private Function MorphLemmaFeat(ByVal strVern As String, ByVal strPos As String, ByRef strLemma As String, ByRef strFeat As String, ByVal intPtc As Integer) As Boolean

        ' Return with best Lemma and Feat combination, or with null strings if nothing is found
        ' intPtc is minimal required Lemma proportion for returned Lemma, given in percent (0, ..., 100)

        Dim x, y, z, intTot, intLem As Integer
        Dim strPosX As String
        Dim dlrMorph() As DataRow
        Dim strFeats() As String
        Dim scFeat As StringColl
        ' Paired by index with aVernChangeTo: "dh" becomes "th", "th" becomes "dh", "ie" becomes "y",
        ' and "y" becomes "ie". Each try applies one pair only, so two different swaps are never
        ' combined.
        Dim aVernChange() As String = {"dh", "th", "y", "ie"}
        Dim aVernChangeTo() As String = {"th", "dh", "ie", "y"}
        Dim strVernX As String

        Try

            scFeat = New StringColl
            ' Find the lemma and feature combination belonging to the highest number of
            ' occurrences of the vern - pos combination
            ' change Pos to general Pos (remove + character)
            If strPos Like "ADV*" Then
                strPosX = "ADV"
            ElseIf strPos Like "ADJ*" Then
                strPosX = "ADJ"
            ElseIf strPos Like "WADJ*" Then
                strPosX = "WADJ"
            ElseIf strPos Like "WADV*" Then
                strPosX = "WADV"
            ElseIf strPos Like "N^*" Then
                ' new dictionary has this problem for some noun compounds (it seems, from OEB version onwards)
                strPosX = "N^*"
            Else
                strPosX = strPos
            End If

            ' find exact Pos
            dlrMorph = tdlMorphDict.Tables("Morph").Select("Vern='" & strVern & "' AND Pos LIKE '" & strPos & "'", "Freq DESC")

            ' Searches stop at the first non-empty result, in this order: exact Pos, general Pos,
            ' altered Vern with exact Pos, then altered Vern with general Pos.
            If dlrMorph.Length = 0 Then
                ' find modified Pos
                dlrMorph = tdlMorphDict.Tables("Morph").Select("Vern='" & strVern & "' AND Pos LIKE '" & strPosX & "'", "Freq DESC")

                ' if still not found, try modifying the vernacular word as well
                If dlrMorph.Length = 0 Then
                    ' create a new vern by changing the original vern
                    For x = 0 To aVernChange.Length - 1
                        ' Replace is case-sensitive and swaps every occurrence of the pair, so
                        ' "dhedh" becomes "theth".
                        strVernX = strVern.Replace(aVernChange(x), aVernChangeTo(x))
                        dlrMorph = tdlMorphDict.Tables("Morph").Select("Vern='" & strVernX & "' AND Pos LIKE '" & strPos & "'", "Freq DESC")
                        ' stop if something is found
                        If dlrMorph.Length > 0 Then
                            Exit For
                        End If
                    Next x

                    ' if still not found, try vernX with posX
                    If dlrMorph.Length = 0 Then
                        For x = 0 To aVernChange.Length - 1
                            strVernX = strVern.Replace(aVernChange(x), aVernChangeTo(x))
                            dlrMorph = tdlMorphDict.Tables("Morph").Select("Vern='" & strVernX & "' AND Pos LIKE '" & strPosX & "'", "Freq DESC")
                            ' stop if something is found
                            If dlrMorph.Length > 0 Then
                                Exit For
                            End If
                        Next x

                    End If  ' change Vern and Pos
                End If 'change pos
            End If

            If dlrMorph.Length > 0 Then
                ' total occurence in Morph dict
                intTot = 0
                For x = 0 To dlrMorph.Length - 1
                    intTot += dlrMorph(x).Item("Freq")
                Next x
                ' Rows are ordered by Freq DESC, so row 0 is the most frequent reading. Its lemma
                ' and features are the starting candidates.
                strFeat = dlrMorph(0).Item("f")
                scFeat.AddSemi(strFeat, "")
                strLemma = dlrMorph(0).Item("l")
                intLem = dlrMorph(0).Item("Freq")
                ' loop through all occurences of the same Vern - Pos
                For x = 1 To dlrMorph.Length - 1
                    With dlrMorph(x)
                        ' intLem is the running frequency of the rows so far, this one included.
                        intLem += .Item("Freq")
                        If strLemma <> .Item("l") Then
                            ' a different lemma occurs before the lemma reaches x% (this row not counted)
                            If (100 * (intLem - .Item("Freq"))) \ intTot < intPtc Then
                                strLemma = ""
                                Exit For
                            End If
                        Else
                            ' Features are trimmed only while the lemma is still under intPtc.
                            ' Once the threshold is reached, later rows with the same lemma no
                            ' longer narrow scFeat.
                            If (100 * intLem) \ intTot < intPtc Then
                                ' same lemma, lemma has not yet reached x%
                                ' remove all feats not in this record
                                strFeats = Split(.Item("f"), ";")
                                ' Walks backwards so DelItem does not shift the indices of items
                                ' not yet checked.
                                For y = scFeat.Count - 1 To 0 Step -1
                                    If Not strFeats.Contains(scFeat(y)) Then
                                        ' not matched
                                        scFeat.DelItem(y)
                                    End If
                                Next y
                            End If ' no change in Feats here
                        End If ' lemma the same
                    End With
                Next x
                ' The features are those the rows of the lemma have in common
                If strLemma <> "" Then strFeat = scFeat.Semi
            Else
                ' The parser gives a lot of Lemmas = Vern, try to match
                dlrMorph = tdlMorphDict.Tables("Lemma").Select("Vern='" & strVern & "' AND Pos='" & LabelLemmaOE(strPos) & "'")
                If dlrMorph.Length > 0 Then
                    ' exact match found
                    strLemma = strVern
                End If

            End If

            Return True

        Catch ex As Exception
            HandleErr("modMorph/MorphLemmaFeat error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes an item when "strType=" appears anywhere in it. With strType "c", both "c=nom" and
    ''' "sc=x" are dropped, and "n=sg" is kept.
    ''' </summary>
    Private Function MorphRemoveFeat(ByRef strFeat As String, ByVal strType As String) As Boolean

        ' Remove all Feature of the form strType= in strFeat

        Dim x As Integer
        Dim cNew As StringColl
        Dim aFeat() As String

        Try
            cNew = New StringColl

            aFeat = Split(strFeat, ";")
            For x = 0 To aFeat.Length - 1
                ' An empty strFeat splits into one empty item, which is kept.
                If InStr(aFeat(x), strType & "=") = 0 Then
                    ' keep
                    cNew.Add(aFeat(x), "")
                End If
            Next x
            strFeat = cNew.Semi

            Return True

        Catch ex As Exception
            HandleErr("modMorph/MorphRemoveFeat error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    Public Function MorphMakeDict() As Boolean

        Dim x, z, intStar, intSee, intItem As Integer
        Dim strDict, strSfm, strDef As String
        Dim aDict, aDef As String()
        Dim lstDef As New List(Of String)
        Dim strType, strText, strItem As String  ' typ keyword part; txt rest of line

        strDict = "d:\data files\corpora\dictionaries\2013_OEdict_db.txt"
        strSfm = "d:\data files\corpora\dictionaries\2013_OEdict_db.sfm"

        Try
            If Not IO.File.Exists(strDict) Then
                Return False
            End If

            ' read all at once
            aDict = Split(IO.File.ReadAllText(strDict), "\lex ")

            For x = 0 To aDict.Length - 1
                ' status
                z = ((x + 1) * 100) \ aDict.Length
                Status("Dictionary " & z & "%", z)
                ' CR is removed and LF becomes a space, so each entry becomes one line before it
                ' is split on its backslash markers.
                aDef = Split(MyTrim(aDict(x)).Replace(vbCr, "").Replace(vbLf, " "), "\")
                lstDef.Clear()
                strDef = Trim(aDef(0))

                ' " see " is five characters. "gan see gangan" becomes "gan" and "cf gangan".
                intSee = InStr(strDef, " see ")
                If intSee > 0 Then
                    lstDef.Add(Left(strDef, intSee - 1))
                    lstDef.Add("cf " & Mid(strDef, intSee + 5))
                Else
                    lstDef.Add(strDef)
                End If

                For z = 1 To aDef.Length - 1

                    strItem = Trim(aDef(z))
                    intStar = InStr(strItem, " ")

                    If intStar > 0 Then
                        strType = Left(strItem, intStar - 1)

                        ' "mpfoo bar" becomes "mp foo bar". intStar is 3 so the text starts after
                        ' the inserted space.
                        If Left(strType, 2) = "mp" AndAlso strType.Length > 2 Then
                            ' exception: for Wordnet add a space to the mp marker if it is attached to the Lemma
                            strItem = "mp " & Mid(strItem, 3)
                            intStar = 3
                            strType = "mp"
                        End If

                        strText = Trim(Mid(strItem, intStar + 1))

                        ' check whether there is more than one word in text
                        intItem = Split(strText, " ").Count

                        ' Double spaces give empty pieces, which also count here. The first word
                        ' stays with the marker and the rest goes onto a new "txt" line.
                        If intItem > 1 Then
                            ' txt should only have one word, move rest to next item
                            intStar = InStr(strText, " ")
                            lstDef.Add(strType & " " & Left(strText, intStar))
                            lstDef.Add("txt " & Mid(strText, intStar + 1))

                        ElseIf z > 1 AndAlso strType = "prn" AndAlso z = aDef.Length - 1 Then
                            ' exception: prn lines sometimes have extra text
                            lstDef(lstDef.Count - 1) += " " & strText

                        Else
                            lstDef.Add(strItem)
                        End If

                    Else
                        ' A marker with no text after it is kept as it is.
                        lstDef.Add(strItem)
                    End If

                Next z
                ' join all and return
                aDict(x) = Join(lstDef.ToArray, vbCrLf & "\")
            Next x

            ' Restores the "\lex " separators between entries. The first element gets none.
            strText = Join(aDict, vbCrLf & "\lex ")

            ' Overwrites any existing SFM file.
            IO.File.WriteAllText(strSfm, strText)

            Return True

        Catch ex As Exception
            HandleErr("modMorph/MorphMakeDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    Public Function InitBT() As Boolean

        ' Create the BT table

        Dim strXml As String

        strXml = "d:\data files\dbase\BTlemma.xml"

        Try
            ' Loads once. After that it returns True without checking the file again.
            If tdlBT IsNot Nothing Then
                Return True
            End If

            ' check XML file
            If Not IO.File.Exists(Path.GetFullPath(strXml)) Then  ' the full path: Mono looks a relative Windows path up unmapped
                Return False
            End If

            If Not ReadDataset("BTlemList.xsd", strXml, tdlBT) Then
                Return False
            End If

            Return True

        Catch ex As Exception
            HandleErr("modMorph/InitBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    Private Function GetBtLemma(ByVal intBt As Integer, ByRef strLemma As String) As Boolean

        ' Return the lemma of the BT entry

        Dim rowSel() As DataRow

        Try
            If tdlBT Is Nothing Then Return False

            ' get the right row
            rowSel = tdlBT.Tables("BT").Select("bt=" & intBt)
            If rowSel.Length = 0 Then Return False
            strLemma = rowSel(0).Item("l").ToString

            Return True

        Catch ex As Exception
            HandleErr("modMorph/GetBtLemma error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    Private Function PosBTandVP(ByVal strPosBT As String, ByVal strPosVP As String) As Boolean

        ' Return True if strPosVP matches with strPosBT

        Dim strPos As String

        Try

            ' exception: some set as ambiguous POS
            If DoLike(strPosVP, "V*|*+V*|B[EA]*|*+B[EA]*|MD*|HV*|*+HV*") Then
                strPos = "VB"
            ElseIf DoLike(strPosVP, "ADJ*") Then
                strPos = "ADJ"
            ElseIf DoLike(strPosVP, "ADV*") Then
                strPos = "ADV"
            ElseIf DoLike(strPosVP, "NUM*") Then
                strPos = "NUM"
            ElseIf DoLike(strPosVP, "N|N^*|NR|NR^*") Then
                strPos = "N"
            ElseIf DoLike(strPosVP, "P") Then
                strPos = "P"
            Else
                strPos = strPosVP
            End If

            Return (strPosBT = strPos)

        Catch ex As Exception
            HandleErr("modMorph/PosBTandVP error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    Public Function MorphResolveVernPosBT(ByVal strLngAbbr As String, ByRef bChanged As Boolean) As Boolean

        ' Use the BT (Bosworth-Toller) dictionary to complete the morphology dictionary
        ' This works this way: we try to find an unmatched pos (mismatch between Morph dictionary and parsed text) in the VernPos table.
        ' Then we try to find a matching B-T entry for Vernacular value. If no exact match is found (vern found in the pos),
        ' we first try with the vern sorted, then unsorted (if not found for multiple red types to the vern and POS).
        ' Once found an identical vern we check for matching POS. If found, all readings in the Morph dictionary with identical
        ' vern/pos are updated with the feats and lemma, as well as the VernPos dictionary.
        ' Since the OE BT dictionary has all words also in the Remain dictionary, the method is also called right after the Remain finding.

        ' Parameter bChanged: if True, any change was made to the dictionary

        Dim x As Integer
        Dim intBT, y, z, intBT2 As Integer
        Dim aPosAll() As String
        Dim strVern, strPos, strLemma, strRetLem, strVern2, strLemma2, strNew, strRetFeat, strFeat As String
        Dim dlrVP() As DataRow
        Dim dlrMD() As DataRow
        Dim strLine, strSkip As String
        Dim bFound As Boolean
        Dim strXml As String = "d:\data files\dbase\OEbtDict.xml"
        Dim xrIn As XmlReader = Nothing
        Dim xrSet As New XmlReaderSettings()
        Dim xdDoc As New XmlDocument
        Dim xnBT As XmlNode

        Try
            If strLngAbbr <> "OE" Then
                ' for now only OE
                Return False
            End If

            Status("Reading BT...", -1)

            ' initialize
            If Not InitBT() Then
                Logging("Could not initialize BT reading", True)
                Return False
            End If

            If Not IO.File.Exists(Path.GetFullPath(strXml)) Then Return False  ' the full path: Mono looks a relative Windows path up unmapped

            ' read BBT lemma if a source indicated
            xrSet.ProhibitDtd = False
            xrSet.XmlResolver = Nothing
            xrSet.IgnoreComments = True
            xrSet.IgnoreWhitespace = True
            xrIn = XmlReader.Create(strXml, xrSet)

            xnBT = Nothing

            ' find the start of the BTLm section
            xrIn.ReadToFollowing("BT")
            ' read to the next BTLm node
            If Not XmlReaderGetNextNode(xrIn, xdDoc, "BT", xnBT) Then Return False

            ' The first node is read before the loop so strVern2 always holds the reader's current
            ' Vern.
            strVern2 = xnBT.Attributes("v").Value

            Status("Reading VernPos...", -1)

            ' Merge walk: VernPos rows are visited in ascending Vern order while the BT file is
            ' read forward only. The XML must be sorted in the same order as StrComp, or skipped
            ' entries are never revisited.
            dlrVP = tdlMorphDict.Tables("VernPos").Select("", "Vern ASC")

            For x = 0 To dlrVP.Length - 1
                With dlrVP(x)
                    strVern = .Item("Vern").ToString
                    strPos = .Item("Pos").ToString
                    strLemma = .Item("l").ToString

                    y = ((x + 1) * 100) \ dlrVP.Length
                    Status("MorphResolveVernPosBT " & y & "%" & " [" & Left(strVern, 3) & "]", y)

                    strFeat = .Item("f").ToString

                    ' if already has a BT feature, skip
                    If Not Regex.IsMatch(strFeat, "BT\d+") Then
                        bFound = False
                        ' if already at the target word with a matching pos, no need to find
                        If strVern2 = strVern AndAlso xnBT IsNot Nothing AndAlso PosBTandVP(xnBT.Attributes("ps").Value, strPos) Then
                            bFound = True
                        Else
                            ' find all lemmas with this vern
                            While StrComp(strVern2, strVern) <= 0 AndAlso Not xrIn.EOF
                                ' get next BT node
                                If Not XmlReaderGetNextNode(xrIn, xdDoc, "BT", xnBT) Then Continue While

                                strVern2 = xnBT.Attributes("v").Value
                                If StrComp(strVern2, strVern) = 0 Then
                                    ' check pos in this loop
                                    If PosBTandVP(xnBT.Attributes("ps").Value, strPos) Then
                                        bFound = True
                                        Exit While
                                    End If
                                End If
                            End While
                        End If

                        If bFound Then
                            intBT = xnBT.Attributes("bt").Value
                            ' we read the lemma in full
                            If GetBtLemma(intBT, strRetLem) Then
                                ' add to feat
                                AddSemiStack(strFeat, "s=BT" & Format(intBT, "000000"), False, ";")
                                ' update the dictionary (vern=, pos=)
                                .Item("f") = strFeat
                                .Item("l") = strRetLem
                                ' log the change
                                Logging(strPos & vbTab & strVern & vbTab & strLemma & vbTab & strRetLem & vbTab & "BT" & intBT, False)

                                ' also for the Morph table all vern/pos combinations should perhaps be retrieved. For now only lemma
                                ' NEW: we also need to check all forms for this lemma in VernPos, because they differ only in pos
                                ' so we find the lemma in the Morph table, then its pos, then do a search for all forms with the pos

                                ' update the morph matching lemma and pos, but the other POS values should perhaps be updated as well
                                dlrMD = tdlMorphDict.Tables("Morph").Select("l='" & strLemma & "'")
                                ' CHANGE: for all Morph entries with the old Lemma, set the Lemma to the BT
                                ' Should we do this only if the pos is like? But we might be missing vern - pos combinations otherwise
                                ' maybe do the pass a second time?
                                For y = 0 To dlrMD.Length - 1
                                    With dlrMD(y)
                                        If MorphCatMain(.Item("Pos").ToString, False) = MorphCatMain(strPos, False) Then
                                            strFeat = .Item("f").ToString
                                            If Not Regex.IsMatch(strFeat, "BT\d+") Then
                                                AddSemiStack(strFeat, "s=BT" & Format(intBT, "000000"), False, ";")
                                                .Item("f") = strFeat
                                                .Item("l") = strRetLem
                                            End If
                                        End If
                                    End With
                                Next y

                                ' bChanged is only ever set to True, never reset, so the caller
                                ' must start it at False.
                                bChanged = True
                            End If
                        End If
                    End If
                End With

                ' this can happen if unfound and reached the end, end the loop
                If xrIn.EOF Then Exit For

            Next x

            xrIn.Close()
            Return True

        Catch ex As Exception
            If xrIn IsNot Nothing Then xrIn.Close()
            HandleErr("modMorph/MorphResolveVernPosBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

    Public Function MorphResolveBT(ByVal strLngAbbr As String, ByRef bChanged As Boolean) As Boolean

        ' Use the BT (Bosworth-Toller) dictionary to complete the morphology dictionary
        ' This works this way: we try to find an unmatched pos (mismatch between Morph dictionary and parsed text) in the VernPos table.
        ' Then we try to find a matching B-T entry for Vernacular value. If no exact match is found (vern found in the pos),
        ' we first try with the vern sorted, then unsorted (if not found for multiple red types to the vern and POS).
        ' Once found an identical vern we check for matching POS. If found, all readings in the Morph dictionary with identical
        ' vern/pos are updated with the feats and lemma, as well as the VernPos dictionary.

        ' Parameter bChanged: if True, any change was made to the dictionary

        Dim x, intSee, intIdxL, intIdxP, intItem As Integer
        Dim intBT, y, z, intBT2 As Integer
        Dim aPosAll() As String
        Dim strVern, strPos, strLemma, strRetLem, strVern2, strLemma2, strNew, strRetFeat, strFeat As String
        Dim dlrVP() As DataRow
        Dim dlrMD() As DataRow
        Dim strLine, strSkip, strLn As String
        Dim strXml As String = "d:\data files\dbase\OEbtDict.xml"
        Dim xrIn As XmlReader = Nothing
        Dim xrSet As New XmlReaderSettings()
        Dim xdDoc As New XmlDocument
        Dim xnBT As XmlNode

        Try
            If strLngAbbr <> "OE" Then
                ' for now only OE
                Return False
            End If

            ' status
            Status("Reading BT...", -1)

            ' initialize
            If Not InitBT() Then
                Logging("Could not initialize BT reading", True)
                Return False
            End If

            If Not IO.File.Exists(Path.GetFullPath(strXml)) Then  ' the full path: Mono looks a relative Windows path up unmapped
                Return False
            End If

            ' read BBT lemma if a source indicated
            xrSet.ProhibitDtd = False
            xrSet.XmlResolver = Nothing
            xrSet.IgnoreComments = True
            xrSet.IgnoreWhitespace = True
            xrIn = XmlReader.Create(strXml, xrSet)
            xnBT = Nothing

            ' find the start of the BTLm section
            xrIn.ReadToFollowing("BT")

            ' read to the next BTLm node
            If Not XmlReaderGetNextNode(xrIn, xdDoc, "BT", xnBT) Then
                Return False
            End If

            strVern2 = xnBT.Attributes("v").Value

            ' status
            Status("Reading remain...", -1)

            dlrVP = tdlRemain.Tables("Remain").Select("", "Vern ASC")

            For x = 0 To dlrVP.Length - 1
                With dlrVP(x)
                    strVern = .Item("Vern").ToString
                    strPos = .Item("Pos").ToString

                    ' if already at target word, no need to find
                    If strVern2 <> strVern Then
                        ' find all lemmas with this vern
                        While StrComp(strVern2, strVern) <= 0 AndAlso Not xrIn.EOF
                            ' get the next BT node
                            If Not XmlReaderGetNextNode(xrIn, xdDoc, "BT", xnBT) Then Continue While

                            strVern2 = xnBT.Attributes("v").Value
                            ' The search stops early only on a verbal BT entry. Below, any BT
                            ' entry whose Vern is equal is used, whatever its POS.
                            If StrComp(strVern2, strVern) = 0 AndAlso xnBT.Attributes("ps").Value Like "V*" Then
                                ' Vern found and pos is verbal
                                Exit While
                            End If
                        End While
                    End If

                    ' Unlike the VernPos pass, this also applies when the current node already
                    ' matched before the search.
                    If strVern2 = strVern Then
                        ' if here, the BT vern equals the Vern
                        intBT = xnBT.Attributes("bt").Value
                        ' we read the lemma in full

                        If GetBtLemma(intBT, strLemma) Then
                            ' BT to new lemma, assuming the analysis is of the first type (the most common)
                            ' UPDATE: resolved using BT regardless of pos
                            If Not MorphDictAdd(strVern, strPos, "", strLemma, "s=BT" & intBT, False, -1, False) Then Return False
                            If Not VernPosAdd(strPos, strVern, "LemmaFeat", strLemma, "1", "s=BT" & intBT, "") Then Return False

                            ' this can be repeated for other forms apart from the lemma. If not, a line must be made in the
                            ' resolved dictionary
                            bChanged = True

                        End If
                    End If
                End With

                ' this can happen if unfound and reached the end, end the loop
                If xrIn.EOF Then Exit For

            Next x

            xrIn.Close()
            Return True

        Catch ex As Exception
            If xrIn IsNot Nothing Then xrIn.Close()
            HandleErr("modMorph/MorphResolveBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try

    End Function



  Public Function MorphDictSfmToXml() As Boolean

    Dim strOEdictIn As String = "d:\data files\corpora\dictionaries\OEdict_input.sfm"
    Dim strOEdictAdapt As String = "d:\data files\corpora\dictionaries\OEdict_adapt.sfm"
    Dim strOEdictXml As String = "d:\data files\corpora\dictionaries\OEdict_out.xml"
    Dim strLine As String, strOne As String, strEntry As String, strCurEntry As String
    Dim rowEntry As DataRow, rowSense As DataRow, rowSense2 As DataRow, rowDef As DataRow, rowForm As DataRow
    Dim intNumSense As Integer = 0, intEl As Integer = 0, intEntryId As Integer = 0
    Dim objRows As DataRow(), objRows2() As DataRow, objRow As DataRow, objSel As DataRow
    Dim arMarker As New StringColl                                          ' Markers to be written
    Dim arVbTense() As String = {"3rd pres", "past 3rd sing", "3rd sing.", "3rd sing", "past", "pret", "ptp is", "ptp"}
    ' Looked up with the index found while looping over arVbTense, so paired with it item by item.
    Dim arAddTense() As String = {"3rd pres", "pastSg", "3rd sing", "3rd sing", "past", "past", "ptpIs", "ptp"}
    Dim arLexVals() As String = {"VBP", "VBD", "VBP", "VBP", "VBD", "VBD", "VAN", "VAN"}
    ' Matched as prefixes in this order and the first hit wins, so the longer "comp adj" style
    ' prefixes must stay before "adj ". The trailing spaces are part of the match. arAdjPos is
    ' paired with this array by index.
    Dim arAdjTypes() As String = {"comp adj", "cmp adj ", "spl adj ", "adv ", "n (-", "m (-", "f (-", "? (-", "pron ", "prep ", "adj "}
    Dim arAdjPos() As String = {"Adj", "Adj", "Adj", "Adv", "N", "N", "N", "N", "Pro", "P", "Adj"}
    ' Each phrase must start the \txt line, and the first hit wins. arVbLf is paired by index.
    Dim arVbData() As String = {"past 3rd sing of ", "past participle of ", "pret 3rd sing of ", "past 3rd sing of ", "pres 3rd sing of ", "ptp of ", "past of "}
    Dim arVbLf() As String = {"pastSg", "pastPtp", "past", "past", "3rd sing", "ptp", "past"}
    Dim arCf() As String
    Dim bAdjFound As Boolean, bSubsecFound As Boolean
    ' Other stuff
    Dim intN As Integer, intEnt As Integer, intA As Integer, intPos As Integer, intTry As Integer, intPerc As Integer
    Dim intSt As Integer, intEd As Integer, intEd2 As Integer, intOldSt As Integer
    Dim strOEdictLine As String, strOEdictLine0 As String, strFirst As String, strPos As String, strMarker As String, strClosing As String
    Dim bCapital As Boolean       ' Capital or not?

    ' Any exception, such as a continuation line before the first sense, ends the conversion with
    ' False. The SFM file is only written after the XML.
    Try
      ' See whether the input file exists
      If Not File.Exists(strOEdictIn) Then Return False
      ' Make sure we have the XML dataset for the OE dictionary
      If Not CreateDataSet("OEdict.xsd", tdlOEdict) Then Return False
      Status("Reading SFM dictionary...")
      ' Open the input file
      Dim encThis As System.Text.Encoding = System.Text.Encoding.UTF8
      ' Split on CR LF only, so a file with bare LF line ends is read as a single line.
      Dim arOEdictLines() As String = Split(File.ReadAllText(strOEdictIn, encThis), vbCrLf)
      rowEntry = Nothing : rowSense = Nothing : strCurEntry = "" : strEntry = ""
      ' Start reading the dictionary and processing it
      For intEnt = 0 To arOEdictLines.Length - 1
        ' Show where we are
        intPerc = ((intEnt + 1) * 100) \ arOEdictLines.Length : Status("SfmToXml " & intPerc & "%", intPerc)
        ' Process one line from the dictionary
        strLine = MyTrim(arOEdictLines(intEnt))
        ' A line without a leading backslash is appended to the current sense's definition, so it
        ' needs a sense row before it.
        If strLine = "" Then Continue For
        ' Check the first character: it must be a backslash
        If Left(strLine, 1) <> "\" Then
          ' Take the previous one
          rowSense("Def") &= " " & strLine
        Else
          ' Mark where the space ends
          intSt = InStr(strLine, " ") : If intSt = 0 Then Stop
          ' Divide the line into the marker and the rest
          strMarker = Left(strLine, intSt - 1) : intOldSt = intSt
          ' Convert the rest of the line into tagged form
          strOEdictLine = StringOEtoTagged(Mid(strLine, intSt + 1), False)
          ' Kept so the tense loop below can restore the line when no form follows a tense word.
          strOEdictLine0 = strOEdictLine
          Select Case strMarker
            Case "\lex"
              ' Possibly adapt the previous Pos
              If rowEntry IsNot Nothing Then
                ' Before a new entry starts, the previous entry gets the POS inferred for it if it
                ' has none.
                If rowEntry.Item("Pos").ToString = "" Then
                  If strCurEntry <> "" Then rowEntry.Item("Pos") = strCurEntry
                End If
              End If
              ' Possibly remove the final number
              If IsNumeric(Right(strOEdictLine, 1)) Then strOEdictLine = Left(strOEdictLine, strOEdictLine.Length - 1)
              ' Taken after the trailing digit is removed. A capitalised headword turns N into NR.
              bCapital = Char.IsUpper(strOEdictLine, 0)
              strEntry = LCase(strOEdictLine)
              ' Removes every "1" left after the final digit was dropped, but other digits inside
              ' the headword stay.
              strEntry = strEntry.Replace("1", "")
              ' Yes, we need to create a new Entry here
              rowEntry = AddOneDataRow(tdlOEdict, "Entry", "EntryId", "EntryList", True)
              rowEntry.Item("l") = strEntry
              ' Links the Sense and LexFun rows to this entry. The SFM output selects them back by
              ' this id.
              intEntryId = CInt(rowEntry.Item("EntryId"))
              ' Reset the sense number
              intNumSense = 1 : strCurEntry = "" : bAdjFound = False : bSubsecFound = False
            Case "\mp"
              ' Initialize: change strOEdictLine to match the marker and the data type
              If Left(strOEdictLine, 1) = "s" Then
                ' Values starting with "s" become vtype, all others comType. All \mp and \gn
                ' values gather in "f" separated by ";", e.g. "vtype=...;gn=...".
                strOEdictLine = "vtype=" & strOEdictLine
              Else
                strOEdictLine = "comType=" & strOEdictLine
              End If
              ' If the mp field is otherwise empty, set it
              If rowEntry.Item("f").ToString = "" Then
                rowEntry.Item("f") = strOEdictLine
              Else
                ' Add it to the existing contents of the Form field
                rowEntry.Item("f") &= ";" & strOEdictLine
              End If
            Case "\c"
              ' Put the POS (Category) in the entry
              rowEntry.Item("Pos") = strOEdictLine : strCurEntry = strOEdictLine
              ' Only strCurEntry becomes NR here. The entry row keeps "N" unless a later \sn or
              ' \txt copies strCurEntry to it.
              If strCurEntry = "N" Then If bCapital Then strCurEntry = "NR"
              ' From here on the entry's POS counts as known, so the \txt prefix guessing is
              ' skipped.
              bAdjFound = True
            Case "\prn"
              ' Add the phonology
              strOEdictLine = strOEdictLine.Replace("[", "")
              strOEdictLine = Trim(strOEdictLine.Replace("]", ""))
              rowEntry.Item("Phn") = strOEdictLine
            Case "\sn"
              ' New sense
              bSubsecFound = True
              intSt = InStr(strOEdictLine, ".")
              If intSt = 0 Then Stop : Continue For
              ' Expects "number. definition". A number that is not numeric makes the assignment
              ' throw, which aborts the whole conversion.
              intNumSense = Left(strOEdictLine, intSt - 1)
              strOEdictLine = Trim(Mid(strOEdictLine, intSt + 1))
              rowSense = AddOneDataRowWithParent(tdlOEdict, "Sense", "SenseId", rowEntry)
              rowSense("N") = intNumSense
              rowSense("EntryId") = intEntryId
              rowSense("l") = strEntry
              If strOEdictLine <> "" Then rowSense("Def") = strOEdictLine
              If bAdjFound Then
                If strCurEntry = "N" Then If bCapital Then strCurEntry = "NR"
                rowSense("Pos") = strCurEntry
                rowEntry.Item("Pos") = strCurEntry
              End If
            Case "\lf"
              ' See whether the next line is \lv
              rowForm = AddOneDataRowWithParent(tdlOEdict, "LexFun", "LexFunId", rowEntry)
              rowForm("EntryId") = intEntryId : rowForm("lf") = strOEdictLine
              ' Possibly add to this entry
              intSt = InStr(arOEdictLines(intEnt + 1), "\lv ")
              If intSt > 0 Then
                intEnt += 1 : strOEdictLine = Mid(arOEdictLines(intEnt), intSt + 4)
                rowForm("lv") = strOEdictLine
              End If
              ' Other info is not required
              rowForm = Nothing
            Case "\lv"
              ' Only reached by an \lv line that does not directly follow an \lf line.
              Stop
            Case "\gn"
              ' Genre: should become "gn=..."
              strOEdictLine = "gn=" & strOEdictLine
              If rowEntry.Item("f").ToString = "" Then
                rowEntry.Item("f") = strOEdictLine
              Else
                rowEntry.Item("f") &= ";" & strOEdictLine
              End If
            Case "\txt"
              ' A derived verb form or a "see" cross-reference goes to the sense of this entry and
              ' number, which is created if needed.
              If StringContains(strOEdictLine, arVbData, True) OrElse InStr(strOEdictLine, "see ") = 1 Then
                objRows = tdlOEdict.Tables("Sense").Select("EntryId=" & intEntryId & " AND N=" & intNumSense)
                If objRows.Length = 0 Then
                  rowSense = AddOneDataRowWithParent(tdlOEdict, "Sense", "SenseId", rowEntry)
                  rowSense("N") = intNumSense : rowSense("EntryId") = intEntryId : rowSense("l") = strEntry
                Else
                  rowSense = objRows(0)
                End If
              End If
              ' Branches are tried in this order: a derived verb form, a "see" cross-reference,
              ' verb tense forms, then POS prefixes.
              If StringContains(strOEdictLine, arVbData, True) Then
                ' Find the verb form this line starts with
                For intTry = 0 To arVbData.Length - 1
                  If InStr(strOEdictLine, arVbData(intTry)) = 1 Then
                    ' Copy this particular tense
                    rowSense("Pos") = "Vb/" & arVbLf(intTry)
                    ' "past of singan;" leaves "singan" as the cross-reference.
                    strOEdictLine = Trim(Mid(strOEdictLine, arVbData(intTry).Length + 1))
                    strOEdictLine = Trim(strOEdictLine.Replace(";", ""))
                    rowSense("Cf") = strOEdictLine
                    Exit For
                  End If
                Next
              ElseIf InStr(strOEdictLine, "see ") = 1 Then
                strOEdictLine = Mid(strOEdictLine, 5)
                strOEdictLine = Trim(strOEdictLine.Replace(";", ""))
                rowSense("Cf") = strOEdictLine
                ' Cleared so the cross-reference is not also added as a definition.
                strOEdictLine = ""
              ElseIf strCurEntry = "Vb" OrElse StringContains(strOEdictLine, arVbTense, False) Then
                ' Check if the entry has no POS yet
                If strCurEntry = "" Then
                  strCurEntry = "Vb" : bAdjFound = True
                  rowEntry("Pos") = strCurEntry
                  If bSubsecFound Then rowSense("Pos") = strCurEntry
                End If
                ' Remove any tense info from the string
                For intTry = 0 To arVbTense.Length - 1
                  intSt = InStr(strOEdictLine, arVbTense(intTry))
                  If intSt > 0 Then
                    ' Cuts out the tense word together with the one character after it, then skips
                    ' spaces, semicolons and line breaks and takes the next word as the form. For
                    ' "past lufode; ..." the form is "lufode" and the line keeps only "; ...".
                    ' Only the first occurrence of each tense word is handled.
                    strOEdictLine = Left(strOEdictLine, intSt - 1) &
                                    Mid(strOEdictLine, intSt + 1 + arVbTense(intTry).Length)
                    Do While InStr(" ;" & vbCrLf, Mid(strOEdictLine, intSt, 1)) > 0 AndAlso intSt < strOEdictLine.Length
                      intSt += 1
                    Loop
                    intEl = intSt
                    Do While InStr(" ;" & vbCrLf, Mid(strOEdictLine, intSt, 1)) = 0 AndAlso intSt <= strOEdictLine.Length
                      intSt += 1
                    Loop
                    strOne = Mid(strOEdictLine, intEl, intSt - intEl)
                    If strOne = "" Then
                      ' No form followed the tense word, so the whole line goes back to its
                      ' unmodified tagged value. This also undoes removals already made for
                      ' earlier tense words in this loop.
                      intSt = intOldSt : strOEdictLine = strOEdictLine0
                    Else
                      If Right(strOne, 1) = "," Then strOne = Left(strOne, strOne.Length - 1)
                      strOEdictLine = Trim(Left(strOEdictLine, intEl - 1) & Mid(strOEdictLine, intSt))
                      ' A form with a slash is split into two LexFun rows. For a "past" tense the
                      ' halves are stored as pastSg and pastPl; otherwise both get the same tense
                      ' name.
                      intSt = InStr(strOne, "/")
                      If intSt > 0 Then
                        strFirst = Left(strOne, intSt - 1)
                        With AddOneDataRowWithParent(tdlOEdict, "LexFun", "LexFunId", rowEntry)
                          .Item("EntryId") = intEntryId : .Item("lf") = IIf(arAddTense(intTry) = "past", "pastSg", arAddTense(intTry))
                          .Item("lv") = strFirst
                        End With
                        strOne = Mid(strOne, intSt + 1)
                        ' A second half of just "on" is taken as an ending for the first form.
                        ' "lufode/on" gives "lufodeon", while "lufode/lufodon" keeps both halves
                        ' as they are.
                        If InStr(strFirst, strOne) = 0 _
                        AndAlso Left(strFirst, 2) <> Left(strOne, 2) Then
                          If strOne = "on" Then strOne = strFirst & strOne
                        End If
                        With AddOneDataRowWithParent(tdlOEdict, "LexFun", "LexFunId", rowEntry)
                          .Item("EntryId") = intEntryId : .Item("lf") = IIf(arAddTense(intTry) = "past", "pastPl", arAddTense(intTry))
                          .Item("lv") = strOne
                        End With
                      Else
                        ' Add single one to LexFun
                        With AddOneDataRowWithParent(tdlOEdict, "LexFun", "LexFunId", rowEntry)
                          .Item("EntryId") = intEntryId : .Item("lf") = arAddTense(intTry) : .Item("lv") = strOne
                        End With
                      End If
                    End If
                  End If
                Next
              ElseIf Not bAdjFound Then
                ' Check if there is an adjectival tag
                For intTry = 0 To arAdjTypes.Length - 1
                  If Left(strOEdictLine, arAdjTypes(intTry).Length) = arAdjTypes(intTry) Then
                    ' Inside a sense only the sense Pos is set and bAdjFound stays False, so later
                    ' \txt lines of the entry are still checked.
                    If bSubsecFound Then
                      rowSense("Pos") = arAdjPos(intTry)
                    Else
                      strCurEntry = arAdjPos(intTry)
                      If strCurEntry = "N" Then If bCapital Then strCurEntry = "NR"
                      rowEntry("Pos") = strCurEntry : bAdjFound = True
                    End If
                    Exit For
                  End If
                Next
              End If
              ' Possibly do something with what remains
              If strOEdictLine <> "" Then
                ' Text that is left over goes to the sense with this entry and number. A \txt
                ' without any \sn ends up in sense N=1, which is created if needed.
                objRows = tdlOEdict.Tables("Sense").Select("EntryId=" & intEntryId & " AND N=" & intNumSense)
                If objRows.Length = 0 Then
                  rowSense = AddOneDataRowWithParent(tdlOEdict, "Sense", "SenseId", rowEntry)
                  rowSense("N") = intNumSense
                  rowSense("EntryId") = intEntryId
                  rowSense("Def") = strOEdictLine
                  rowSense("l") = strEntry
                  If bAdjFound Then
                    If strCurEntry = "N" Then If bCapital Then strCurEntry = "NR"
                    rowSense("Pos") = strCurEntry
                  End If
                Else
                  rowSense = objRows(0)
                  If rowSense("Def").ToString = "" Then
                    rowSense("Def") = strOEdictLine
                  Else
                    rowSense("Def") &= " " & strOEdictLine
                  End If
                End If
              End If
            Case "\cf"
              ' Check if there is a semicolon in the data
              If InStr(strOEdictLine, ";") > 0 Then
                arCf = Split(strOEdictLine, ";")
              Else
                arCf = Split(strOEdictLine, ",")
              End If
              If arCf.Length = 1 Then
                rowEntry("Cf") = strOEdictLine
              End If
              For intTry = 0 To arCf.Length - 1
                strOEdictLine = Trim(arCf(intTry))
                If strOEdictLine <> "" Then
                  rowSense = AddOneDataRowWithParent(tdlOEdict, "Sense", "SenseId", rowEntry)
                  rowSense("N") = intNumSense : intNumSense += 1 : rowSense("EntryId") = intEntryId
                  rowSense("Cf") = strOEdictLine : rowSense("l") = strEntry
                End If
              Next
            Case "\_sh"
              ' Skip the header line
            Case Else
              Stop
          End Select
        End If
      Next
      ' Save the dataset
      tdlOEdict.AcceptChanges() : tdlOEdict.WriteXml(strOEdictXml)

      ' Now save the dictionary as an SFM file too
      objRows = tdlOEdict.Tables("Entry").Select("", "EntryId ASC")
      arMarker.Add("\_sh v3.0  869  OEdict", "")
      For intEnt = 0 To objRows.Length - 1
        With objRows(intEnt)
          arMarker.Add(vbCrLf & "\lex " & .Item("l"), "")
          If .Item("Phn").ToString <> "" Then arMarker.Add("\prn " & .Item("Phn"), "")
          If .Item("Pos").ToString <> "" Then arMarker.Add("\c " & .Item("Pos"), "")
          If .Item("f").ToString <> "" Then arMarker.Add("\mp " & .Item("f"), "")
          If .Item("Cf").ToString <> "" Then arMarker.Add("\cf " & .Item("Cf"), "")
        End With
        ' See whether we have some LexFun entries
        objRows2 = tdlOEdict.Tables("LexFun").Select("EntryId=" & objRows(intEnt).Item("EntryId"))
        For intTry = 0 To objRows2.Length - 1
          With objRows2(intTry)
            arMarker.Add("\lf " & .Item("lf"), "")
            arMarker.Add("\lv " & .Item("lv"), "")
          End With
        Next
        ' Add the senses
        objRows2 = tdlOEdict.Tables("Sense").Select("EntryId=" & objRows(intEnt).Item("EntryId"))
        ' A lone sense is written as a bare \txt, so its Pos and Cf do not appear in the SFM
        ' output.
        If objRows2.Length = 1 Then
          arMarker.Add("\txt " & objRows2(0).Item("Def"), "")
        ElseIf objRows2.Length > 0 Then
          For intTry = 0 To objRows2.Length - 1
            With objRows2(intTry)
              arMarker.Add("\sn " & .Item("N"), "")
              If .Item("Pos").ToString <> "" Then arMarker.Add("\ps " & .Item("Pos"), "")
              If .Item("Def").ToString <> "" Then arMarker.Add("\txt " & .Item("Def"), "")
              If .Item("Cf").ToString <> "" Then arMarker.Add("\cf " & .Item("Cf"), "")
            End With
          Next
        End If
      Next
      File.WriteAllText(strOEdictAdapt, arMarker.Text, encThis)

      ' Log the fact that we are ready
      Return True
    Catch ex As Exception
      HandleErr("modMorph/MorphDictSfmToXml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Returns False on empty text. With bInitial set, only a match at the very start counts.
  ''' </summary>
  Private Function StringContains(ByRef strText As String, ByRef arThis() As String, Optional bInitial As Boolean = False) As Boolean
    ' Purpose:   This function checks whether strText contains the first string of arThis, or any later one
    '                optionally initially
    Dim intTry As Integer, intPos As Integer
    Try
      ' Courtesy clause
      If strText = "" Then Return False
      ' Try one after the other
      For intTry = 0 To arThis.Length - 1
        intPos = InStr(strText, arThis(intTry))
        If bInitial Then
          If intPos = 1 Then Return True
        Else
          If intPos > 0 Then Return True
        End If
      Next
      ' We failed all
      Return False
    Catch ex As Exception
      HandleErr("modMorph/StringContains error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function AskOEdictEntry(strIn As String, strPos As String, strFile As String, intForestId As Integer,
                                 intEtreeId As Integer, ByRef strLemma As String) As Boolean
    ' Purpose:    Uses the corrected entries from the OE dictionary
    ' Returns:    True or false depending on success
    ' Note:       This works for Adjectives, Nouns and Verbs (both inflected forms and infinitives)
    Dim nodThis As Xml.XmlNode
    Dim strPdxDir As String = "d:\data files\corpora\english\xml\adapted", arFiles As String()

    Try
      ' Check if the right file is loaded
      If InStr(strCurrentFile, strFile) = 0 Then
        ' Get the proper file name: must be an xml file with this name anywhere in the tree under PdxDir
        arFiles = Directory.GetFiles(strPdxDir, strFile & ".psdx", SearchOption.AllDirectories)
        If arFiles.Length > 0 Then
          strCurrentFile = arFiles(0) : pdxCurrentFile = Nothing
          If Not ReadXmlDoc(strCurrentFile, pdxCurrentFile, "") Then Return False
        End If
      End If
      ' Ask in the file, whether it was open already or has just been read; verbs get the
      ' lemmas of their kind (BE, AX, VB) to choose from
      If InStr(strCurrentFile, strFile) > 0 AndAlso pdxCurrentFile IsNot Nothing Then
        nodThis = pdxCurrentFile.SelectSingleNode("//eTree[@Id=" & intEtreeId & "]")
        Dim strType As String = If(strPos Like "B*", "BE", If(strPos Like "AX*", "AX", If(strPos Like "V*", "VB", "")))
        If MorphBuildLists() AndAlso MorphLemmaAsk(nodThis, strIn, strPos, strType, strLemma) Then Return True
      End If
      ' No success
      Return False
    Catch ex As Exception
      HandleErr("modMorph/AskOEdictEntry error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function GetOEdictEntryAlt(strIn As String, strLemma As String, strPos As String, intCost As Integer, ByRef strAlt As String) As Boolean
    ' Purpose:    Uses the corrected entries from the OE dictionary
    ' Returns:    True or false depending on success, and the alternative in [strAlt]
    ' Note:       This works for Adjectives, Nouns and Verbs (both inflected forms and infinitives)
    Dim rowSel() As DataRow, strPosDict As String, strPosNear As String = "", strOne As String, strRest As String = ""
    Dim intN As Integer, intDiff As Integer = 0, intCst As Integer, intDist As Integer

    Try
      strPosDict = MorphGetPosDict(strPos, strPosNear)
      ' Make sure the Component dictionary is loaded
      If tdlOEdict Is Nothing Then
        If Not MorphReadOEdict("OEdict_out.xml") Then Status("Could not read the OE dictionary database") : Return False
      End If
      ' Check if the word is in the OE dictionary with this part of speech
      rowSel = tdlOEdict.Tables("Sense").Select("l='" & Replace(strIn, "'", "''") & "' AND Pos='" & Replace(strPosDict, "'", "''") & "'")
      If rowSel.Length > 0 Then
        ' The word is itself a headword with this POS: there is no alternative to offer.
        Return False
      End If
      ' Look for the part of speech only
      rowSel = tdlOEdict.Tables("Sense").Select("Pos='" & Replace(strPosDict, "'", "''") & "'")
      ' SimpleDistance stops once the cost reaches intCst, so a whole comparison stays within intCost
      intCst = intCost + 1
      ' The first sense within intCost that differs from strLemma wins, so the row order decides
      ' between equally close lemmas.
      For intN = 0 To rowSel.Length - 1
        strOne = rowSel(intN).Item("l")
        ' Calculate the distance
        intDist = SimpleDistance(strIn, strOne, strRest, intDiff, intCst)
        ' Is the distance okay?
        If strOne <> strLemma AndAlso intDist <= intCost Then
          strAlt = strOne : Return True
        End If
      Next

      ' Return failure
      Return False
    Catch ex As Exception
      HandleErr("modMorph/GetOEdictEntryAlt error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function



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
            strT_out &= Mid(strT, j, 3) : j += 3 : lngCost += CostA_v * 3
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

  ''' <summary>
  ''' Appends one character to the path and returns its cost from LevInsCost, or smp_intInf when
  ''' anything fails.
  ''' </summary>
  Private Function SimpleOneInsOrDel( _
      ByVal strOp As String, _
      ByVal chX As Char, _
      ByRef intIdxX As Integer, _
      ByRef intNumOp As Integer) As Integer
    ' Purpose   : implement one insertion or deletion
    ' Inputs    : 
    ' Outputs   : 
    ' Return    : 
    ' Globals   : smp_colPath - the path stored
    ' Called by : modMorph/SimpleBest*
    ' Calls     : StringColl.Add (LithiumDll)
    ' Remarks   : From 13-9-2013 OK
    ' History   : 13/09/2013 Created
    Try

      ' I speak of a character simple
      ' If we are wish to delete or insert a character simple
      '   there is a slight simplification of rules, because any
      '   character simple can delete or add to any word
      ' Later if we simplify the cost of substitutions for characters simple
      '   to that of deletion/insertion, then we can reach even greater
      '   algorithmic simplicity, and we can re-order the rules so that
      '   some rules can be removed.
      ' But first we have to work with the full complexity of substitution rules
      ' 
      ' Increase the number of insertions & deletions
      Dim intCost As Integer = LevInsCost(chX)
      ' The caller's position advances past chX before the path is updated. It is not restored if
      ' a later step fails.
      intIdxX += 1
      Dim strLine As String

      ' Consecutive operations of the same kind merge into one entry of the form "op;chars;cost".
      ' Only the first character of the last entry is compared, so operations are told apart by
      ' their first character alone.
      If smp_intPath > 0 _
          AndAlso Left(smp_colPath(smp_intPath - 1), 1) = strOp Then
        ' Add to the existing path
        Dim arPart() As String = Split(smp_colPath(smp_intPath - 1), ";")
        ' Add character to the deletion statement
        arPart(1) += chX
        ' Increase the cost
        arPart(2) += intCost
        ' Adapt the path
        smp_colPath(smp_intPath - 1) = Join(arPart, ";")
      Else
        ' Start a new path
        strLine = strOp & ";" & chX & ";" & intCost
        ' After a new entry smp_intPath equals the collection count, so smp_intPath - 1 addresses
        ' the entry just added.
        smp_colPath.Add(strLine)
        ' Set pointer to next path element to be added
        smp_intPath = smp_colPath.Count()
      End If

      ' intNumOp counts characters, not path entries: three merged deletions count as three.
      intNumOp += 1
      ' The cost is given by LevInsCost
      SimpleOneInsOrDel = intCost
    Catch ex As Exception
      ' On failure the returned cost is smp_intInf, although intIdxX and intNumOp may already have
      ' changed.
      HandleErr("modMorph/SimpleOneInsOrDel error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return a failure
      SimpleOneInsOrDel = smp_intInf
    End Try
  End Function
  ''' <summary>
  ''' Writes one CSV line per VernPos row, sorted by Vern, Pos and l, with the columns
  ''' Vern;Pos;Lemma;Source;Features. The file is VernposReport_&lt;lang&gt;.csv in the documents
  ''' folder. Any language not named below gets the source "unknown".
  ''' </summary>
  Public Function MakeVernposReport(ByVal strLang As String, _
      ByRef strDictRepFile As String) As Boolean
    ' Purpose   : Create an overview of all existing VernPos combinations
    ' Inputs    : strLang - the language we are going to handle
    ' Outputs   : strDictRepFile - file name of CSV report
    ' Return    : True or false indicating success or failure
    ' Globals   : -
    ' Called by : cmdDictReport_Click
    ' Calls     : 
    ' Remarks   : 
    ' History   : 07/04/2016 - ported from Latin
    '             24/01/16 - introduced Exists method in StringColl
    Dim colReport As New StringColl  ' Actual lines with results
    Dim strReport As String = "" ' String contents of [colReport]
    Dim dLine As String = "" ' One line of data
    Dim strDictSource As String = "" ' Source of this entry in the dictionary
    Dim strFeatures As String = "" ' Features part of a line
    Dim rowsV() As DataRow  ' Reading the Pos records

    Try
      ' Double check: this function uses tdlMorphDict
      If tdlMorphDict Is Nothing Then
        ' Returning early leaves strDictRepFile unchanged and writes no file.
        Logging("Could not open the morphological dictionary dataset", True)
        Return False
      End If

      ' Make sure we have a language
      If strLang = "" Then
        Return False
      End If

      ' (1) Get all the VernPos items out of our dictionary
      '     arranged by Vern, Pos, l
      rowsV = tdlMorphDict.Tables("VernPos").Select("", "Vern ASC, Pos ASC, l ASC")

      ' (3) Create header for the file: field names
      dLine = "Vern;Pos;Lemma;Source;Features"
      colReport.Add(dLine)

      ' Walk all the VernPos records
      For i As Integer = 0 To rowsV.Length - 1
        ' Integer division gives the percentage of rows done: row index 124 of 250 gives 50. With
        ' no rows the loop body never runs, so there is no division by zero.
        Dim intPerc As Integer = ((i + 1) * 100) \ rowsV.Length
        Status("Vernpos table: " & intPerc & "%", intPerc)
        Dim rowV As DataRow = rowsV(i)

        ' Interpret all the data obtained
        Dim arDictPart() = Split(rowV("f").ToString, ";")

        ' Find out where this is coming from
        Select Case strLang
          Case "OE"       ' Old English Bosworth & Toller
            strDictSource = "B&T"
          Case "ME"   ' Middle English Gutenberg/Skeat
            strDictSource = "Gutenberg"
            ' Get and remove the source
            Dim intLast = arDictPart.Length - 1
            If intLast >= 0 AndAlso arDictPart(intLast) Like "src=*" Then
              ' Mid from position 5 skips the four characters of "src=", so "src=Skeat" gives
              ' "Skeat". Array.Resize then drops that element so the source is not repeated in the
              ' features column.
              strDictSource = Mid(arDictPart(intLast), 5)
              Array.Resize(arDictPart, intLast)
            End If
          ' Both "LmodE" and "lModE" are accepted here.
          Case "eModE", "LmodE", "lModE"  ' early and late Modern English GCIDE
            strDictSource = "GCIDE"
          Case Else
            strDictSource = "unknown"
        End Select

        ' Create a line for the out list
        strFeatures = Join(arDictPart, "|")
        ' Features are joined with "|" because ";" is the column separator. Each data line ends
        ' with an extra ";" that the header lacks.
        dLine = rowV("Vern").ToString & ";" & _
                rowV("Pos").ToString & ";" & _
                rowV("l").ToString & ";" & _
                strDictSource & ";" & _
                strFeatures & ";"

        colReport.Add(dLine)

        ' Remove the record
        rowV = Nothing
      Next i

      Status("finishing report...", -1)

      ' Get the result string
      strReport = colReport.Text
      ' Figure out what file we are going to write
      strDictRepFile = GetDocDir() & "\VernposReport_" & strLang & ".csv"

      ' Write the lot to the appropriate file
      System.IO.File.WriteAllText(strDictRepFile, strReport, System.Text.Encoding.UTF8)

      Return True
    Catch ex As Exception
      ' Tell what the error is
      HandleErr("modMorph/MakeDictReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Builds an HTML table with one bold row per lemma and its definition, then one row per distinct
  ''' form and POS of that lemma. It ends each lemma with the forms found only in VernPos, marked
  ''' "(Derived)". When the Morph table has no "l" rows, it first types the rows and saves the
  ''' dictionary.
  ''' </summary>
  Public Function MakeDictReport(ByVal strLang As String, ByRef strDictRepFile As String) As Boolean
    ' Purpose   : Create an overview of all forms recognized by this dictionary
    ' Inputs    : strLang - the language we are going to handle
    ' Outputs   : strDictRepFile - file name of HTML dictionary report
    ' Return    : True or false indicating success or failure
    ' Globals   : 
    ' Called by : cmdDictReport_Click (Cesax.frmLookup)
    ' Calls     : 
    ' Remarks   : From 7-12-2012 OK, "f" field now comes from 31-3-2014 OK
    '             and adapted to comply with the "Derive" possibilities, taking
    '             not just the existing "Morph" but also the "VernPos" table,
    '             and checking consistency on 01-07-2014
    ' History   : 29-04-2016 changed various "Pos"/"Label" globals as "Fun" found in Bosworth & Toller OE dictionary
    '             07-04-2016 adapted for Cesax
    '             22-11-2014 adapted to show confidence levels at the end of dictionary notation
    '             26-09-2014 added "d" and "l" types from the input into "Morph" table in strings of Derivities
    '             20-07-2014 for type "l" the lemma should be equal to the first derivity
    '             24-01-2016 introduced Exists method in StringColl
    Dim colReport As New StringColl  ' Actual lines with results
    Dim strReport As String = "" ' String contents of [colReport]
    Dim strLemm As String = ""   ' The lemma we are working with
    Dim strForm As String = ""
    Dim strLemmaDef As String = ""
    Dim strRepFile As String = ""
    Dim strPosFld As String = "" ' Name of the field holding the part of speech
    Dim strPoS As String = ""    ' Part of speech
    Dim strFeat As String = ""
    Dim colInd As New StringColl
    Dim rowsM() As DataRow ' Found morphs
    Dim rowsE() As DataRow ' Reading the dictionary pointed to by morphs
    Dim rowsS() As DataRow ' Reading sense of the dictionary pointed to by morphs
    Dim intRowM As Integer  ' Morphs counter
    Dim intRowL As Integer  ' LexFun counter
    Dim intPerc As Integer
    Dim rowM As DataRow
    Dim strOrthVar As String = ""
    Dim intCorr As Integer
    Dim lexFunAr() As DataRow
    Dim strStatus As String

    ' Translation of lexical functions into POS and features
    Dim transTO() As String = {"3rd pres", "pastSg", "pastPl", "3rd sing", "past", "ptpIs", "ptp"}
    ' transTO, transPoS and transFeats are parallel arrays. The index of an lf in transTO selects
    ' both the tag and the features, so a new entry must go at the same position in all three. For
    ' example, "pastPl" is index 2, which gives VBD with "number=pl".
    Dim transPoS() As String = {"VBP", "VBD", "VBD", "VBP", "VBD", "VAN", "VAN"}
    Dim transFeats() As String = {"number=sg;person=3", "number=sg", "number=pl", "number=sg;person=3", "", "", ""}

    Try
      ' Specify the role of the Pos/Label element
      Select Case strLang
        Case "OE"       ' Old English Bosworth & Toller
          strPosFld = "Pos"
        Case "ME"   ' Middle English Gutenberg/Skeat
          strPosFld = "Label"
        Case "eModE", "LmodE"  ' early and late Modern English GCIDE
          strPosFld = "Label"
        Case Else
          Return False
      End Select

      ' Find out what reporting file we would expect
      strRepFile = strLang & "dict_out.xml"
      MorphDictIni(False, "MorphDict" & strLang & ".xml")
      ' Double check: this function uses tdlMorphDict
      If tdlMorphDict Is Nothing Then
        Logging("Could not open the morphological dictionary dataset", True)
        Return False
      End If


      ' (2) Read the BTdict, OEDict etc file
      If Not MorphReadOEdict(strRepFile) Then
        strStatus = "Could not read the OE dictionary database"
        Status(strStatus, -1)
        Return False
      End If

      ' Start the output list with the HTML header
      colReport.Add("<html><body><table>")

      ' >>>>>>>>>>>>>>>>>> Type pass 1: OE <<<<<<<<<<<<<<<<<<<<<<<
      If tdlMorphDict.Tables("Morph").Select("t='l'").Length = 0 Then
        ' Walk through all entries in the OE morph dictionary
        ' arranged by their entry orthography
        rowsE = tdlOEdict.Tables("Entry").Select("", "l ASC, Pos ASC")
        ' Passes 1, 3 and 4 run only while the Morph table has no row typed "l". Once a saved
        ' dictionary holds such rows, later runs go straight to the report.
        For intDictE As Integer = 0 To rowsE.Length - 1
          ' Show where we are
          intPerc = ((intDictE + 1) * 100) \ rowsE.Length
          strStatus = "Typing pass 1: " & intPerc & "%"
          Status(strStatus, intPerc)

          ' Find out what this lemma is
          strLemm = rowsE(intDictE)("l").ToString
          strPoS = UCase(rowsE(intDictE)("Pos").ToString)

          ' Check the POS
          If (Left(strLemm, 1) Like "[a-zA-Z]") AndAlso strPoS <> "" Then


            ' Check if we already have this [l]: this should develop into t=l
            rowsM = tdlMorphDict.Tables("Morph").Select("Vern='" & strLemm & "' AND l='" & strLemm & "' AND Pos='" & strPoS & "'")
            ' A Morph row with the same Vern, l and Pos means the lemma is already present. This
            ' keeps repeated runs from adding it twice.
            If rowsM.Length = 0 Then
              ' Deze entry toevoegen
              rowsS = tdlOEdict.Tables("Sense").Select("EntryId=" & rowsE(intDictE)("EntryId").ToString, "SenseId ASC")
              ' Double check on the part of speech
              If rowsS.Length > 0 AndAlso rowsS(0)("Pos").ToString <> "" AndAlso rowsS(0)("Pos").ToString <> strPoS Then
                ' The POS of the first sense by SenseId overrides the entry's POS when it is set
                ' and differs.
                strPoS = UCase(rowsS(0)("Pos").ToString)
              End If

              ' Add this one row to the [Morph] table: typing it as "l"
              Dim newRow As DataRow
              newRow = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
              newRow("Vern") = strLemm
              newRow("l") = strLemm
              newRow("EntryId") = rowsE(intDictE)("EntryId")
              newRow("f") = rowsE(intDictE)("f").ToString
              newRow("t") = "l"
              newRow("Pos") = strPoS
            End If

            ' Now we have an OE lemma: (b1) it has its entry in the OE dictionary; (b2) it has a Morph record
            ' Walk the lexFun of this particular entry
            lexFunAr = tdlOEdict.Tables("LexFun").Select("EntryId=" & rowsE(intDictE)("EntryId").ToString)

            ' continue processing from this index
            For intRowL = 0 To lexFunAr.Length - 1
              ' Get the orthvar element
              strOrthVar = lexFunAr(intRowL)("lv").ToString

              ' Make sure we find the [lf] in our transTO
              intCorr = Array.FindIndex(transTO, _
                Function(strIn As String) strIn = lexFunAr(intRowL)("lf").ToString)
              ' Find the proper formulation
              If intCorr >= 0 Then
                ' Derive the parameters from this match
                strPoS = transPoS(intCorr)
                ' Only an lf found in transTO changes strPoS. For any other lf, the Pos of the
                ' lemma or of the previously matched variant carries over, with empty features.
                strFeat = transFeats(intCorr)
              Else
                ' No features known
                strFeat = ""
              End If

              ' Check whether this variant already has a [Morph] record
              rowsM = tdlMorphDict.Tables("Morph").Select("Vern='" & strOrthVar & "' AND l='" & strLemm & "' AND Pos='" & strPoS & "'")
              ' The same Vern, l and Pos test keeps each variant to one Morph row.
              If rowsM.Length = 0 Then
                ' Add an additional [Morph] record for this 
                '   orthografical variant
                Dim newRow As DataRow
                newRow = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                newRow("Vern") = strOrthVar
                newRow("l") = strLemm
                newRow("EntryId") = lexFunAr(intRowL)("EntryId")
                newRow("f") = strFeat
                newRow("t") = "d"
                newRow("Pos") = strPoS
              End If
            Next intRowL
          End If
        Next intDictE

        ' >>>>>>>>>>>>>>>>>> Type pass 3 & 4 <<<<<<<<<<<<<<<<<<<<<<<

        ' Run through all morph records that could not be positioned as definitive or derive, yet
        rowsM = tdlMorphDict.Tables("Morph").Select("")
        For intM = 0 To rowsM.Length - 1
          intPerc = ((intM + 1) * 100) \ rowsM.Length
          strStatus = "Typing pass 3: " & intPerc & "%"
          Status(strStatus, intPerc)

          ' Rows still untyped after pass 1 are treated as derived forms.
          If rowsM(intM)("t").ToString = "" Then
            ' If there are these -- assume they are derivities: leads to no different results
            rowsM(intM)("t") = "d"
          End If
        Next intM

        ' Run through all lemmas recorded in the BTdict file
        rowsE = tdlOEdict.Tables("Entry").Select("", "l ASC, Pos ASC")
        For intDictE = 0 To rowsE.Length - 1
          ' Show where we are
          intPerc = ((intDictE + 1) * 100) \ rowsE.Length
          strStatus = "Typing pass 4: " & intPerc & "%"
          Status(strStatus, intPerc)

          ' Examine this particular Entry
          strLemm = rowsE(intDictE)("l").ToString
          rowsM = tdlMorphDict.Tables("Morph").Select("Vern='" & strLemm & "' AND l='" & strLemm & "' AND " & _
                                                      strPosFld & "='" & rowsE(intDictE)("Pos").ToString & "'")
          ' Only the first matching row is promoted from "d" to "l". The filter uses strPosFld, so
          ' the column tested depends on the language.
          If rowsM.Length > 0 AndAlso rowsM(0)("t").ToString = "d" Then
            ' Deze lemma aanpassen: alleen het eerste element
            rowsM(0)("t") = "l"
          End If
        Next intDictE

        ' Interim save after determining all the "t" fields
        strStatus = "Saving updated morphdict..."
        Status(strStatus, -1)
        ' Saving here stores the "t" values, so the typing passes are not needed again for this
        ' dictionary.
        tdlMorphDict.WriteXml(strMorphDictFile)
      End If

      ' Get all the definitive record items out of our dictionary
      ' arranged by lemma first, then type, then form
      rowsM = tdlMorphDict.Tables("Morph").Select("", "l ASC, t DESC, " & strPosFld & " ASC, MorphId ASC, Vern ASC")

      ' Walk all the added morph records so far
      For intRowM = 0 To rowsM.Length - 1
        ' The sort is descending on t, so within a lemma any "l" row comes before the "d" rows and
        ' opens the lemma group as its headword. On the first row colInd is still empty, so the
        ' AddDictLemmaForms call for the leftover strLemm writes nothing.
        intPerc = ((intRowM + 1) * 100) \ rowsM.Length
        strStatus = "Processing " & intPerc & "%"
        Status(strStatus, intPerc)

        ' Take the morph row we are at
        rowM = rowsM(intRowM)

        ' Check if there is a change in strLemm here
        If strLemm <> rowM("l").ToString Then
          ' It is time to show the derived words from the previous lemma
          If Not AddDictLemmaForms(strLemm, colInd, colReport) Then Return False

          ' This indicates a different lemma
          strLemm = rowM("l").ToString
          ' Initialize the definition of the present lemma
          strLemmaDef = "(no definition given)"
          ' Clear the variant indices
          colInd.Clear()

          ' Add the lemma and the current POS per lemma index
          colInd.AddUnique(strLemm.Replace("-", "") & "_" & rowM(strPosFld).ToString)

          ' Try to add the current form to the colInd collection
          strForm = rowM("Vern").ToString.Replace("-", "")
          ' Index keys are the form with hyphens removed, then "_", then the POS: "ge-don" with
          ' "VBN" gives "gedon_VBN". Later rows of the same lemma are checked against these keys,
          ' so a form and POS already listed is not repeated.
          colInd.AddUnique(strForm & "_" & rowM(strPosFld).ToString)

          ' Check it we can find a gloss with in the OE lexicon
          rowsE = tdlOEdict.Tables("Entry").Select("l='" & strLemm & "'")
          ' Walk all entries with this lemma
          If rowsE.Length > 0 Then
            ' Walk all senses of this [Entry]
            rowsS = tdlOEdict.Tables("Sense").Select("EntryId=" & rowsE(0)("EntryId").ToString)
            ' Only the first Entry with this lemma and the first Sense returned for it supply the
            ' definition. Without one the row shows "(no definition given)".
            If rowsS.Length > 0 Then
              ' Take the first one
              strLemmaDef = rowsS(0)("Def").ToString
            End If
          End If

          ' Write to the output list the lemma, its definition and the /-ical variant
          colReport.Add("<tr><td><b><font color='darkblue'>" & strLemm & "</font></b></td><td>" & strLemm & "</td><td>" & _
                        rowM(strPosFld).ToString & "</td><td><font color='red'>" & strLemmaDef & "</font></td></tr>")

        Else
          ' Output the lemma + surface form + feature
          strForm = rowM("Vern").ToString.Replace("-", "")

          ' Check whether we have seen the lemma+pos index for this form
          If Not colInd.Exists(strForm & "_" & rowM(strPosFld).ToString) Then
            ' Try to add the current form to the colInd collection
            colInd.AddUnique(strForm & "_" & rowM(strPosFld).ToString)

            ' This lemma+pos index has not yet been seen: record it
            colReport.Add("<tr><td><font color='blue'>" & strLemm & "</font></td><td>" & _
                rowM("Vern").ToString & "</td><td>" & _
                rowM(strPosFld).ToString & "</td><td><font color='green'>" & rowM("f").ToString & "</font></td></tr>")
          End If
        End If

        rowM = Nothing
      Next intRowM

      ' Possibly also output the derived words from the last lemma of this language
      If Not AddDictLemmaForms(strLemm, colInd, colReport) Then Return False

      ' End the output list with HTML end tags
      colReport.Add("</table></body></html>")

      ' Get the result string
      strReport = colReport.Text
      ' Figure out what file we are going to write
      strDictRepFile = GetDocDir() & "\DictReport_" & strLang & ".htm"

      ' Write the lot to the appropriate file
      System.IO.File.WriteAllText(strDictRepFile, strReport, System.Text.Encoding.UTF8)

      Return True
    Catch ex As Exception
      ' Tell what the error is
      HandleErr("modMorph/MakeDictReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function

  Private Function AddDictLemmaForms( _
        ByVal strLemma As String, _
        ByRef colForm As StringColl, _
        ByRef colHtml As StringColl) As Boolean
    ' Purpose   : Add the formal variants listed behind [colForm] if possible
    ' Inputs    : strLemma - the lemma we want to connect to
    '             colForm  - The collection of strings Vern_Pos
    '             colHTML  - Output data to be added to
    ' Outputs   : - adapted [colHtml]
    ' Return    : Success or failure
    ' Globals   : tdlMorphDict        - Morphological dictionary
    ' Called by : MakeDictReport
    ' Calls     : StringColl.Add, .Count
    ' Remarks   : 
    ' History   : 07/04/2016 - creation (ported from Latin)
    Dim strIndex As String
    Dim i As Integer

    Try
      ' Do we have one or more derived words to use? If not, we are done
      If colForm.Count = 0 Then Return True

      ' Find the "pos" we are working with
      Dim strPos As String = colForm(0)
      ' The first key in colForm is the lemma key, so the text after its first "_" is the lemma's
      ' POS. That POS decides which derived forms are fetched: "lufian_VB" gives "VB".
      If InStr(strPos, "_") > 0 Then strPos = Mid(strPos, InStr(strPos, "_") + 1)

      ' Preset the wildcard with the POS itself
      Dim strWildPos As String = strPos & "*"

      ' Broad tags widen to a prefix so that the tags derived from them also match. "VB" becomes
      ' "V*", covering VBD, VBP and VAN, and "BE" becomes "B*". Any other tag, "N" included, keeps
      ' the tag followed by "*".
      Select Case strPos
        Case "VB"
          strWildPos = "V*"
        Case "BE"
          strWildPos = "B*"
        Case "MD"
          strWildPos = "MD*"
        Case "AX"
          strWildPos = "AX*"
        Case "N"
        Case "ADJ"
          strWildPos = "ADJ*"
        Case "ADV"
          strWildPos = "ADV*"
      End Select

      ' See what derivations are available for this lemma
      Dim rowsV() As DataRow = _
          tdlMorphDict.Tables("VernPos").Select("l='" & strLemma & "' AND Pos LIKE '" & strWildPos & "'", "Pos ASC")
      ' see where we are
      For i = 0 To rowsV.Length - 1
        Dim rowV As DataRow = rowsV(i)
        ' A derived form is added only when its Vern_Pos key is not yet in colForm, and the key is
        ' then recorded there.
        strIndex = rowV("Vern") & "_" & rowV("Pos")
        ' Try to add this derived form
        If Not colForm.Exists(strIndex) Then
          ' Add to the unique index
          colForm.AddUnique(strIndex)
          ' Add to out HTML report
          colHtml.Add("<tr><td><font color='blue'>" & strLemma & "</font></td><td>" & _
              rowV("Vern").ToString & "</td><td>" & _
              rowV("Pos").ToString & "</td><td>(Derived)<font color='green'>" & rowV("f").ToString & "</font></td></tr>")
        End If

        ' Remove the record
        rowV = Nothing
      Next i

      Return True
    Catch ex As Exception
      ' Show error message
      HandleErr("modMorph/AddDictLemmaForms error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' return failure
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Asks three questions. The first runs the SQL conversion, the second picks the forms_u1 or the
  ''' corpus table, and the third writes OElemma.csv from OElemma.xml. Answering No to the first
  ''' skips the conversion, so the third step reads an OElemma.xml left by an earlier run. Cancel at
  ''' any prompt returns False.
  ''' </summary>
  Public Function ReadMorphOEanalyzer() As Boolean
    ' Purpose   : read and possibly convert the OE corpus/forms_u1 into an XSD file and then in a monolib XML file
    ' Inputs    : 
    ' Outputs   : 
    ' Return    : success or failure
    ' Globals   : -
    ' Called by : 
    ' Calls     : 
    ' Remarks   : 
    ' History   : 07/04/2016 - creation as "ReadMorphOEanalyzer" / Cesax
    Dim dstOEcorpus As DataSet = Nothing  ' resulting Corpus of the forms in this page
    Dim dstLemDict As DataSet = Nothing   ' resulting Lemma dictionary
    Dim dstRes As New DataSet()  ' General result of any data creation function
    Dim rowLa As DataRow         ' One language row
    Dim rowsE() As DataRow       ' Found rows in the lemma dictionary
    Dim ar() As String           ' one touple of a row
    Dim arFld() As String        ' One field in [ar]
    Dim strA As String           ' Lines read from analyzer.sql
    Dim strP As String           ' The line that needs to be processed
    Dim strCsv As String         ' One line for the forms CSV file
    Dim strAll As String         ' Name of the destination file
    Dim sFullSql As String = ""  ' The INSERT statement we are looking for
    Dim iSqlLine As Integer       ' Counter for the INSERT lines read
    Dim strMsg As String
    Dim intI As Integer, intK As Integer
    Dim intPerc As Integer
    Dim colLemma As New StringColl
    Dim colTmp As New StringColl
    Dim srXML As StreamReader = Nothing    ' SQL source
    Dim swXML As StreamWriter = Nothing    ' XML target
    Dim swForm As StreamWriter = Nothing    ' Form CSV file with forms
    Dim blCorp As Boolean = False  ' Is this a Corpus [TEI] format file?
    Dim blDouble As Boolean = False  ' Is the file incoming in doubled BT format?
    Dim strOEanFile As String = "d:\xampp\htdocs\analyzer.sql"  ' Incoming OEanalyzer or list of morphs
    Dim strOEcorpus As String = "d:\xampp\htdocs\OEforms.xml"  ' Resulting forms(corpus) monolib file
    Dim strOEcorpT As String = "d:\xampp\htdocs\OEcorpus.xml"  ' Resulting corpus monolib file
    Dim strOEleml As String = "d:\xampp\htdocs\OElemma.xml" ' Resulting lemma monolib file
    Dim strOElemC As String = "d:\xampp\htdocs\OElemma.csv" ' Resulting lemma CSV file
    Dim strOEformC As String = "d:\xampp\htdocs\OEforms.csv" ' Resulting forms CSV file

    Try
      ' (1a) Check whether the source file is present
      If Not File.Exists(strOEanFile) Then
        ' Log this event
        Logging("SQL input file not found: " & strOEanFile, True)
        Return False
      End If


      ' Get the full contents of the OE corpus string
      Select Case MsgBox("Read analyzer.sql?", vbYesNoCancel)
        Case vbCancel
          Return False
        Case vbYes
          ' Read from the source file
          srXML = New StreamReader(strOEanFile)
          iSqlLine = 0
          intK = 0
          ' Parameter: is the source file containing the "corpus" or the restricted "forms_u1" data?
          Select Case MsgBox("Would you like to extract info from [forms_u1](Y) or [corpus](N)?", vbYesNoCancel)
            Case vbCancel
              Return False
            Case vbYes
              ' Read from forms_u1 = most important corpus
              blCorp = False
            Case vbNo
              ' Read from corpus: BT, D, T
              blCorp = True
          End Select

          ' Make sure the format of the SQL source is checked
          If blCorp Then
            ' Yes, make sure we base our extracts on "corpus"
            sFullSql = "INSERT INTO `corpus` VALUES"
            strAll = strOEcorpT
          Else
            ' Make sure we base our extracts on "forms_u1"
            sFullSql = "INSERT INTO `forms_u1` VALUES"
            strAll = strOEcorpus
          End If

          ' Create a dataset to fill with data
          If Not CreateDataSet("BTlemma.xsd", dstOEcorpus) Then
            Return False
          End If

          ' Create a new row
          rowLa = Nothing

          ' Open the output file [strAll] for the entire XML file
          swXML = New StreamWriter(strAll, False, System.Text.Encoding.UTF8)

          ' Open the output file [strOEformC] for the forms
          If Not blCorp Then swForm = New StreamWriter(strOEformC, False, System.Text.Encoding.UTF8)

          ' Write the beginning of the XML file
          strP = "<BT>"
          swXML.WriteLine(strP)

          ' Read the sql source file
          While Not srXML.EndOfStream
            ' Read another line from the sql source file
            strA = srXML.ReadLine()

            ' Process another line
            If InStr(strA, sFullSql) > 0 Then
              ' This may be a line in the form of a statement with VALUES
              ar = Split(strA, "(")
              ' Splitting on "(" gives one piece per tuple of a multi-row INSERT, and the piece
              ' before the first "(" holds the statement text. Field positions assume that no
              ' value contains a comma or "(".
              iSqlLine += 1

              For intI = 0 To ar.Length - 1
                ' Split into sublines if any
                arFld = Split(ar(intI), ",")

                ' See where we are
                Application.DoEvents()
                intPerc = ((intI + 1) * 100) \ ar.Length
                strMsg = "Reading sql line #" & iSqlLine & " with " & ar.Length & " entries " & intPerc & "%"
                ' The percentage counts the tuples of the current SQL line, not of the whole file.
                Status(strMsg, intPerc)

                ' The field-count tests skip pieces with too few fields, such as the leading
                ' statement text.
                If (Not blCorp) AndAlso arFld.Length > 18 Then
                  ' Base our inquiry on forms_u1 as an item

                  ' Create one item
                  intK += 1

                  If blDouble Then
                    ' Remove any "’" and "'"
                    arFld(1) = arFld(1).Replace("’", "").Replace("'", "") 'v
                    arFld(9) = arFld(9).Replace("’", "").Replace("'", "") 'glyph

                    ' Check if this OE form is already written
                    Dim rs() As DataRow = dstOEcorpus.Tables("V").Select("v='" & arFld(1).Replace("'", "''") & _
                                                                         "' AND bt=" & arFld(2) & _
                                                                         " AND f='" & arFld(9) & "'")
                    If rs.Length = 0 Then
                      arFld(3) = arFld(3).Replace("’", "").Replace("'", "") 'lv = part of v
                      arFld(13) = arFld(13).Replace("’", "").Replace("'", "") 'cr = corresp

                      ' Convert info in column format
                      If Not CreateNewRow(dstOEcorpus, "V", "id", intK, rowLa, _
                                          {intK, _
                                           arFld(1), _
                                           arFld(3), _
                                           arFld(9), _
                                           arFld(2), _
                                           arFld(13)}) Then Return False

                    End If
                  Else
                    ' Write this form as an XML line
                    strP = "<E id=""" & intK.ToString & """ v=" & arFld(1).Replace("’", "'") & _
                        " bt=""" & arFld(2) & _
                        """ f=" & arFld(9).Replace("’", "'") & " />"
                    ' v and f get no added quotes: the single quotes of the SQL string literal
                    ' serve as the attribute quotes.
                    swXML.WriteLine(strP)

                    ' Keep the lemma and POS per bt number
                    colLemma.AddUnique(arFld(2), arFld(3) & ";" & arFld(13))

                    ' Write the form to the CSV file
                    strCsv = arFld(1).Replace("’", "'").Replace("'", """") & "," & _
                        arFld(3).Replace("’", "'").Replace("'", """") & ",""http://www.bosworthtoller.com/" & _
                        Format(CInt(arFld(2)), "000000") & """," & _
                        arFld(9).Replace("’", "'").Replace("'", """") & "," & _
                        arFld(13).Replace("’", "'").Replace("'", """")
                    swForm.WriteLine(strCsv)
                  End If
                ElseIf blCorp AndAlso arFld.Length > 3 Then
                  ' Base our inquiry on corpus.bt (or .d, .t) as an item
                  intK += 1
                  ' Both typographic and plain single quotes become double quotes, so w is written
                  ' as a double-quoted attribute.
                  arFld(1) = arFld(1).Replace("’", """")
                  arFld(1) = arFld(1).Replace("'", """")
                  strP = "<C id=""" & intK.ToString & """ n=""" & arFld(0) & _
                      """ w=" & arFld(1).Replace("’", """") & _
                      " f=""" & arFld(2) & _
                      """ t=""" & arFld(3) & """ />"
                  ' Show this line
                  swXML.WriteLine(strP)

                  ' Make sure we keep the form+number combination updated
                  colLemma.AddUnique(arFld(1) & "_" & arFld(0))
                End If
              Next intI

            End If
          End While
          ' Add the terminator
          strP = "</BT>"
          swXML.WriteLine(strP)
          ' And go home...
          swXML.Close()
          ' Close the output file
          If Not blCorp Then swForm.Close()

          ' Save the forms dataset in the doubled format
          If blDouble Then
            dstOEcorpus.WriteXml(strOEcorpus)
          End If

          ' (4) Write the lemmas to the appropriate .xml 
          If blCorp = False AndAlso blDouble = False Then
            ' Now write the first collection to 
            swXML = New StreamWriter(strOEleml, False, System.Text.Encoding.UTF8)
            ' Write the beginning of the XML file
            strP = "<BT>"
            swXML.WriteLine(strP)

            ' Run through all the lemma+POS records collected in colLemma 
            For intI = 0 To colLemma.Count - 1
              intPerc = ((intI + 1) * 100) \ colLemma.Count
              strMsg = "Lemma to BT " & intPerc & "%"
              Status(strMsg, intPerc)

              ' Read this one
              arFld = Split(colLemma.Exmp(intI), ";")
              ' Write the line
              strP = "<L id=""" & (intI + 1).ToString & """ bt=""" & colLemma(intI) & _
                  """ l=" & arFld(0).Replace("’", "'").Replace("'", """") & _
                  " ps=" & arFld(1).Replace("’", "'").Replace("'", """") & " />"
              swXML.WriteLine(strP)
            Next intI

            ' End the XML file
            strP = "</BT>"
            swXML.WriteLine(strP)

            ' Close all files
            srXML.Close()
            swXML.Close()

          End If
      End Select

      ' This step runs whatever the answer to the first prompt was, and only reads strOEleml.
      Select Case MsgBox("Would you like to sort the lemma dictionary into a csv file?", vbYesNoCancel)
        Case vbCancel
          Return False
        Case vbYes
          ' (5a) Use XML to reliably read all records from BTlemma.xml, split by <L> and attributes
          If Not ReadDataset("BTlemma.xsd", strOEleml, dstLemDict) Then
            strMsg = "Could not read lemma dictionary"
            Status(strMsg, -1)
            Return False
          End If
          ' (6) Get the lemmas
          rowsE = dstLemDict.Tables("L").Select("", "l ASC, bt ASC")
          ' Open the output file
          swXML = New StreamWriter(strOElemC, False, System.Text.Encoding.UTF8)
          ' Rows are sorted by lemma and then bt. Each CSV line gives the lemma, POS, bt and a
          ' Bosworth-Toller address with the bt number padded to six digits.
          For intI = 0 To rowsE.Length - 1
            ' (6a) Read one line
            Dim rowL As DataRow = rowsE(intI)
            ' Add the lemma informations to a single line
            strP = """" & rowL("l").ToString & """,""" & _
                rowL("ps").ToString & """," & _
                rowL("bt").ToString & ",""http://www.bosworthtoller.com/" & _
                Format(CInt(rowL("bt").ToString), "000000") & """"
            swXML.WriteLine(strP)
            rowL = Nothing
          Next intI
          ' close the output file
          swXML.Close()
      End Select
      Return True
    Catch ex As Exception
      ' Show error message
      HandleErr("modMorph/ReadMorphOEanalyzer error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      If srXML IsNot Nothing Then srXML.Close()  ' close source while error
      If swXML IsNot Nothing Then swXML.Close()  ' close target if error
      Return False
    End Try

  End Function


  ' ------------------------------------------------------------------------------------
  ' Name:   New
  ' Goal:   Set up the module's Private state that the lemmatizing jobs read: the buffers of
  '           the CSV files, the verb lists, the OE pre-verbs, the letter sequences that count
  '           as one letter and the costs of the string measures
  ' ------------------------------------------------------------------------------------
  Sub New()
    mrp_colSimi = New StringColl : mrp_colHand = New StringColl
    mrp_colMult = New StringColl : mrp_colFull = New StringColl
    colVerbsBE = New StringColl : colVerbsAX = New StringColl : colVerbsVB = New StringColl
    smp_colPath = New StringColl
    ' Particles that go before a verb (tags RP+...), in tagged spelling, longest first
    arPreVerb = {"ofdune", "wither", "nither", "forth", "thurh", "under", "ofer", "aweg", "fram",
                 "ymb", "aet", "eft", "mid", "in", "of", "on", "to", "up", "ut"}
    ' Sequences of the tagged spelling that count as one letter, each with its own digit
    arSeqIn = {"th", "dh", "sc", "cg", "ng", "ae", "ea", "eo", "ie"}
    arSeqOut = {"1", "2", "3", "4", "5", "6", "7", "8", "9"}
    ' The alphabet, and a cost digit for each of its letters: vowels and h are cheap to drop
    ' or add, g, j, n, r and w a little more, the other consonants most
    lev_strSubstOrg = "abcdefghijklmnopqrstuvwxyz"
    lev_strDelCosts = "13331321123332133233132313"
    lev_strInsCosts = "13331321123332133233132313"
    smp_intInf = 999
    ' Letter classes, the sequence digits included (1-5 consonants, 6-9 vowels)
    smp_strVowel = "aeiouy6789"
    smp_strAmbi = "ghjw"
    smp_strCons = "bcdfklmnpqrstvxz12345"
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   GetOEdictEntry
  ' Goal:   The lemma of an OE form from the OE dictionary (tdlOEdict) for the dictionary
  '           class strPosDict (Vb, N, NR, Adj, Adv), or else for the class of the near tag
  '           strPosNear: the form is a headword of that class, one of its listed forms
  '           (LexFun), or a sense that refers to its headword ("past of singan").
  '           One lemma gives True. Several lemmas go to the Mult file; a form without a
  '           lemma goes to the Simi file when a headword of its class and first letter is
  '           75% similar or more, and to the Hand file otherwise (strLoc and strClause
  '           say where it occurs). strCode (the VernPos level) is left as it came.
  ' ------------------------------------------------------------------------------------
  Public Function GetOEdictEntry(ByVal strVern As String, ByVal strPosDict As String, ByVal strPos As String, ByVal strPosNear As String, ByRef strLemma As String, ByRef strCode As String, ByVal strLoc As String, ByVal strClause As String) As Boolean
    Dim colLemma As New StringColl
    Dim strVernQ As String = strVern.Replace("'", "''")
    Dim strNear As String = ""
    Dim strBest As String = ""
    Dim intBest As Integer = 0
    Dim intSim As Integer
    Dim dtrEntry() As DataRow

    Try
      If tdlOEdict Is Nothing Then
        If Not MorphReadOEdict("OEdict_out.xml") Then Return False
      End If
      If strPosNear <> "" Then strNear = MorphGetPosDict(strPosNear, "")
      For Each strClass As String In {strPosDict, strNear}
        If strClass = "" Then Continue For
        ' The form is a headword
        For Each dtrThis As DataRow In tdlOEdict.Tables("Entry").Select("l='" & strVernQ & "' AND Pos='" & strClass & "'")
          colLemma.AddUnique(dtrThis("l").ToString)
        Next
        ' A sense of the form refers to its headword
        For Each dtrThis As DataRow In tdlOEdict.Tables("Sense").Select("l='" & strVernQ & "' AND Pos LIKE '" & strClass & "/*' AND Cf IS NOT NULL")
          colLemma.AddUnique(dtrThis("Cf").ToString)
        Next
        ' The form is listed with a headword
        For Each dtrThis As DataRow In tdlOEdict.Tables("LexFun").Select("lv='" & strVernQ & "'", "EntryId ASC")
          dtrEntry = tdlOEdict.Tables("Entry").Select("EntryId=" & dtrThis("EntryId").ToString & " AND Pos='" & strClass & "'")
          If dtrEntry.Length > 0 Then colLemma.AddUnique(dtrEntry(0)("l").ToString)
        Next
        If colLemma.Count > 0 Then Exit For
      Next
      Select Case colLemma.Count
        Case 1
          strLemma = colLemma(0)
          Return True
        Case 0
          ' The most similar headword of the class with the same first letter
          For Each dtrThis As DataRow In tdlOEdict.Tables("Entry").Select("Pos='" & strPosDict & "' AND l LIKE '" & Left(strVern, 1).Replace("'", "''") & "*'")
            intSim = SimpleSimilarity(strVern, dtrThis("l").ToString)
            If intSim > intBest Then intBest = intSim : strBest = dtrThis("l").ToString
          Next
          If intBest >= 75 Then
            AddSimiLine(strVern, strPos, strPosDict, intBest, "OEdict", strBest, "", 0, strLoc, strClause, mrp_colSimi)
          Else
            AddSimiLine(strVern, strPos, strPosDict, intBest, "OEdict", strBest, "", 0, strLoc, strClause, mrp_colHand)
          End If
        Case Else
          AddSimiLine(strVern, strPos, strPosDict, 100, "Mult", colLemma.Text.Replace(vbCrLf, "|"), "", 0, strLoc, strClause, mrp_colMult)
      End Select
      Return False
    Catch ex As Exception
      HandleErr("modMorph/GetOEdictEntry error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetOEdictLexfun
  ' Goal:   The lemma of the OE dictionary entry that lists strVern as one of the forms in
  '           strLfList ("|"-separated LexFun lf values, e.g. "past|pastSg|pastPl"); the
  '           first entry (by EntryId) wins. strPos is the verb tag of the form.
  ' ------------------------------------------------------------------------------------
  Public Function GetOEdictLexfun(ByVal strVern As String, ByVal strLfList As String, ByVal strPos As String, ByRef strLemma As String) As Boolean
    Dim arLf() As String = Split(strLfList, "|")
    Dim dtrEntry() As DataRow

    Try
      If tdlOEdict Is Nothing Then
        If Not MorphReadOEdict("OEdict_out.xml") Then Return False
      End If
      For Each dtrThis As DataRow In tdlOEdict.Tables("LexFun").Select("lv='" & strVern.Replace("'", "''") & "'", "EntryId ASC")
        If arLf.Contains(dtrThis("lf").ToString) Then
          dtrEntry = tdlOEdict.Tables("Entry").Select("EntryId=" & dtrThis("EntryId").ToString)
          If dtrEntry.Length > 0 Then
            strLemma = dtrEntry(0)("l").ToString
            Return True
          End If
        End If
      Next
      Return False
    Catch ex As Exception
      HandleErr("modMorph/GetOEdictLexfun error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetPrefixRewrite
  ' Goal:   Fill colRew (cleared first) with the forms the Prefix table makes of strVern:
  '           each row whose Pre begins the form puts its Rew in its place (longest first)
  ' ------------------------------------------------------------------------------------
  Public Function GetPrefixRewrite(ByVal strVern As String, ByRef colRew As StringColl) As Boolean
    Dim strPre As String

    Try
      colRew.Clear()
      If tdlMorphDict.Tables("Prefix") Is Nothing Then Return True
      For Each dtrThis As DataRow In tdlMorphDict.Tables("Prefix").Select("", "Size DESC")
        strPre = dtrThis("Pre").ToString
        If Left(strVern, strPre.Length) = strPre Then
          colRew.AddUnique(dtrThis("Rew").ToString & Mid(strVern, strPre.Length + 1), "")
        End If
      Next
      Return True
    Catch ex As Exception
      HandleErr("modMorph/GetPrefixRewrite error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   VernPosAdd
  ' Goal:   Add the lemma strLemma of form strVern with tag strPos to the VernPos table, or
  '           update the row that has them already: strType (LemmaOnly, LemmaFeat,
  '           LemmaAmbi) when given, the features strFeat when given, the level strCode
  '           (Lev) and the source strExtra (Src) when given
  ' ------------------------------------------------------------------------------------
  Public Function VernPosAdd(ByVal strPos As String, ByVal strVern As String, ByVal strType As String, ByVal strLemma As String, ByVal strCode As String, ByVal strFeat As String, ByVal strExtra As String) As Boolean
    Dim dtrFound() As DataRow
    Dim dtrVP As DataRow

    Try
      If tdlMorphDict Is Nothing Then Return False
      dtrFound = tdlMorphDict.Tables("VernPos").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" &
                                                       strPos.Replace("'", "''") & "' AND l='" & strLemma.Replace("'", "''") & "'")
      If dtrFound.Length > 0 Then
        dtrVP = dtrFound(0)
        If strType <> "" Then dtrVP("Type") = strType
        If strFeat <> "" Then dtrVP("f") = strFeat
      Else
        dtrVP = AddOneDataRow(tdlMorphDict, "VernPos", "VernPosId", "VernPosList", True)
        If dtrVP Is Nothing Then Return False
        dtrVP("Vern") = strVern
        dtrVP("Pos") = strPos
        dtrVP("l") = strLemma
        dtrVP("Type") = strType
        dtrVP("f") = strFeat
      End If
      If IsNumeric(strCode) Then dtrVP("Lev") = CInt(strCode)
      If strExtra <> "" Then dtrVP("Src") = strExtra
      Return True
    Catch ex As Exception
      HandleErr("modMorph/VernPosAdd error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphDictAdd
  ' Goal:   Add form strVern with tag strPos (label strLabel) and lemma strLemma to the
  '           Morph table with the features strFeat and the entry id intId, or count one
  '           more occurrence (Freq) of the row that has them already and give it strFeat.
  '           The two flags are False at every call and change nothing here.
  ' ------------------------------------------------------------------------------------
  Public Function MorphDictAdd(ByVal strVern As String, ByVal strPos As String, ByVal strLabel As String, ByVal strLemma As String, ByVal strFeat As String, ByVal bFlag1 As Boolean, ByVal intId As Integer, ByVal bFlag2 As Boolean) As Boolean
    Dim dtrFound() As DataRow
    Dim dtrNew As DataRow

    Try
      If tdlMorphDict Is Nothing Then Return False
      dtrFound = tdlMorphDict.Tables("Morph").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") &
                                                     "' AND ISNULL(Label,'')='" & strLabel.Replace("'", "''") & "' AND l='" & strLemma.Replace("'", "''") & "'")
      If dtrFound.Length > 0 Then
        dtrFound(0)("Freq") = If(IsDBNull(dtrFound(0)("Freq")), 0, dtrFound(0)("Freq")) + 1
        If strFeat <> "" Then dtrFound(0)("f") = strFeat
      Else
        dtrNew = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
        If dtrNew Is Nothing Then Return False
        dtrNew("Vern") = strVern
        dtrNew("Pos") = strPos
        dtrNew("Label") = strLabel
        dtrNew("l") = strLemma
        dtrNew("f") = strFeat
        dtrNew("Freq") = 1
        dtrNew("EntryId") = intId
      End If
      Return True
    Catch ex As Exception
      HandleErr("modMorph/MorphDictAdd error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' The main categories of the tags, each with the DoLike pattern of its tags (first match wins)
  Private loc_arCatMain() As String = {"VB", "V*|*+V*", "BE", "B*|*+B*", "HV", "HV*|HA*|*+HV*|*+HA*",
    "MD", "MD*|*+MD*", "AX", "AX*|*+AX*", "DO", "DO*|DA*|*+DO*|*+DA*", "ADJ", "ADJ*", "ADV", "ADV*|*+ADV",
    "NR", "NR|NR^*|NRS|NRS^*", "N", "N|N^*|NS|NS^*", "NUM", "NUM*", "PRO", "PRO*", "Q", "Q*"}

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphCatMain
  ' Goal:   The main category of a tag (VB for VBD, N for N^G, ...; other tags stand for
  '           themselves). With bDerived, a tag that the Cat table marks as Derived takes
  '           the main category of its Head.
  ' ------------------------------------------------------------------------------------
  Public Function MorphCatMain(ByVal strPos As String, ByVal bDerived As Boolean) As String
    Dim dtrCat() As DataRow
    Dim intI As Integer

    Try
      If bDerived AndAlso tdlMorphDict IsNot Nothing Then
        dtrCat = tdlMorphDict.Tables("Cat").Select("Type='Derived' AND Pos='" & strPos.Replace("'", "''") & "'")
        If dtrCat.Length > 0 AndAlso dtrCat(0)("Head").ToString <> "" Then strPos = dtrCat(0)("Head").ToString
      End If
      For intI = 0 To loc_arCatMain.Length - 1 Step 2
        If DoLike(strPos, loc_arCatMain(intI + 1)) Then Return loc_arCatMain(intI)
      Next
      Return strPos
    Catch ex As Exception
      HandleErr("modMorph/MorphCatMain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return strPos
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphCatList
  ' Goal:   The DoLike pattern of the tags of main category strPosMain; with bDerived also
  '           the tags that the Cat table marks as Derived with a Head of that category
  ' ------------------------------------------------------------------------------------
  Public Function MorphCatList(ByVal strPosMain As String, ByVal bDerived As Boolean) As String
    Dim strList As String = strPosMain
    Dim intI As Integer

    Try
      For intI = 0 To loc_arCatMain.Length - 1 Step 2
        If loc_arCatMain(intI) = strPosMain Then strList = loc_arCatMain(intI + 1) : Exit For
      Next
      If bDerived AndAlso tdlMorphDict IsNot Nothing Then
        For Each dtrCat As DataRow In tdlMorphDict.Tables("Cat").Select("Type='Derived'")
          If MorphCatMain(dtrCat("Head").ToString, False) = strPosMain Then AddSemiStack(strList, dtrCat("Pos").ToString, True, "|")
        Next
      End If
      Return strList
    Catch ex As Exception
      HandleErr("modMorph/MorphCatList error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return strPosMain
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphReadOEdict
  ' Goal:   Read a dictionary in OEdict format (OEdict.xsd) into tdlOEdict: strFile names a
  '           file in the dictionaries folder, where the dictionary conversion writes it
  ' ------------------------------------------------------------------------------------
  Public Function MorphReadOEdict(ByVal strFile As String) As Boolean
    Dim strDictFile As String = "d:\data files\corpora\dictionaries\" & strFile

    Try
      If Not File.Exists(Path.GetFullPath(strDictFile)) Then  ' the full path: Mono looks a relative Windows path up unmapped
        Logging("Could not find the dictionary: " & strDictFile, True)
        Return False
      End If
      Status("Reading dictionary " & strDictFile & "...", -1)
      Return ReadDataset("OEdict.xsd", strDictFile, tdlOEdict)
    Catch ex As Exception
      HandleErr("modMorph/MorphReadOEdict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' Pairs of letters (and sequence digits) that stand for one another in OE spelling
  Private loc_arSubstNear() As String = {"iy", "uv", "uw", "fv", "ck", "gh", "gj", "sz", "12", "6a", "6e", "7e", "8e", "9i"}

  ' ------------------------------------------------------------------------------------
  ' Name:   LevSubstCost
  ' Goal:   The cost of putting chT in the place of chS: 0 for the same letter, 1 for
  '           letters that stand for one another, 2 for two vowels, 3 when one of them is a
  '           truly ambiguous letter, 4 for two consonants, 6 for a vowel and a consonant
  ' ------------------------------------------------------------------------------------
  Private Function LevSubstCost(ByVal chS As Char, ByVal chT As Char) As Integer
    Try
      chS = Char.ToLower(chS) : chT = Char.ToLower(chT)
      If chS = chT Then Return 0
      If loc_arSubstNear.Contains(chS & chT) OrElse loc_arSubstNear.Contains(chT & chS) Then Return 1
      If InStr(smp_strVowel, chS) > 0 AndAlso InStr(smp_strVowel, chT) > 0 Then Return 2
      If InStr(smp_strAmbi, chS) > 0 OrElse InStr(smp_strAmbi, chT) > 0 Then Return 3
      If InStr(smp_strCons, chS) > 0 AndAlso InStr(smp_strCons, chT) > 0 Then Return 4
      Return 6
    Catch ex As Exception
      HandleErr("modMorph/LevSubstCost error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return smp_intInf
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphDictGenType
  ' Goal:   How the MorphDict entries of a form with tag strPos are taken over to a word
  '           whose parent has label strLabel, when the dictionary has them under other
  '           parents only: "full" (lemma and features), "restr" (lemma only), or "" when
  '           the Gen table has no decision for them yet
  ' ------------------------------------------------------------------------------------
  Public Function MorphDictGenType(ByVal strPos As String, ByVal strLabel As String) As String
    Dim dtrGen() As DataRow

    Try
      If tdlMorphDict Is Nothing OrElse tdlMorphDict.Tables("Gen") Is Nothing Then Return ""
      dtrGen = tdlMorphDict.Tables("Gen").Select("Pos='" & strPos.Replace("'", "''") & "' AND PrntLabel='" & strLabel.Replace("'", "''") & "'")
      If dtrGen.Length = 0 Then Return ""
      Return dtrGen(0)("Type").ToString
    Catch ex As Exception
      HandleErr("modMorph/MorphDictGenType error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphDictGenAdd
  ' Goal:   Store in the Gen table the decision strType ("full" or "restr") for tag strPos
  '           under a parent with label strLabel, replacing an earlier one
  ' ------------------------------------------------------------------------------------
  Public Function MorphDictGenAdd(ByVal strPos As String, ByVal strLabel As String, ByVal strType As String) As Boolean
    Dim dtrGen() As DataRow
    Dim dtrNew As DataRow

    Try
      If tdlMorphDict Is Nothing OrElse tdlMorphDict.Tables("Gen") Is Nothing Then Return False
      dtrGen = tdlMorphDict.Tables("Gen").Select("Pos='" & strPos.Replace("'", "''") & "' AND PrntLabel='" & strLabel.Replace("'", "''") & "'")
      If dtrGen.Length > 0 Then
        dtrGen(0)("Type") = strType
      Else
        dtrNew = tdlMorphDict.Tables("Gen").NewRow
        dtrNew("Pos") = strPos
        dtrNew("PrntLabel") = strLabel
        dtrNew("Type") = strType
        tdlMorphDict.Tables("Gen").Rows.Add(dtrNew)
      End If
      Return True
    Catch ex As Exception
      HandleErr("modMorph/MorphDictGenAdd error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphVernPosParentAsk
  ' Goal:   Ask the user (frmMorph) which of the MorphDict rows arRows of form strVern (tag
  '           strPos, found under other parents than strLabel) fits the word ndxThis, and
  '           what goes for this tag under such a parent: strScope "full" (lemma and
  '           features), "restr" (lemma only) or "word" (this word only, with the features
  '           strFeat the user gives). Returns the index of the row chosen, or -1 when the
  '           word is skipped; Cancel also stops the run (bInterrupt).
  ' ------------------------------------------------------------------------------------
  Public Function MorphVernPosParentAsk(ByVal strVern As String, ByVal strPos As String, ByVal strLabel As String, ByRef arRows() As DataRow, ByRef ndxThis As XmlNode, ByRef strFeat As String, ByRef strScope As String) As Integer
    Try
      strFeat = "" : strScope = ""
      If arRows Is Nothing OrElse arRows.Length = 0 Then Return -1
      With frmMorph
        .Sentence = ClauseToHtml(ndxThis)
        .SetChoices(arRows)
        .AskScope(strVern, strPos, strLabel)
        Select Case .ShowDialog()
          Case DialogResult.OK
            If .Choice < 0 Then Return -1
            strScope = .Scope
            strFeat = .Feat
            Return .Choice
          Case DialogResult.Cancel
            bInterrupt = True
            Return -1
          Case Else
            Return -1
        End Select
      End With
    Catch ex As Exception
      HandleErr("modMorph/MorphVernPosParentAsk error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   MorphReadTaggedLexicon
    ' Goal:   Fill the Lemma table (Vern, Pos) of the MorphDict from its tagged lexicon, the
    '           Morph rows: each lemma with the main category of its tag (LabelLemmaOE)
    ' ------------------------------------------------------------------------------------
    Public Function MorphReadTaggedLexicon() As Boolean
        Dim colHave As New HashSet(Of String)
        Dim strLemma As String
        Dim strPos As String
        Dim dtrNew As DataRow

        Try
            If tdlMorphDict Is Nothing Then Return False
            With tdlMorphDict.Tables("Lemma")
                For Each dtrThis As DataRow In .Rows
                    colHave.Add(dtrThis("Vern").ToString & vbTab & dtrThis("Pos").ToString)
                Next
                For Each dtrThis As DataRow In tdlMorphDict.Tables("Morph").Rows
                    strLemma = dtrThis("l").ToString
                    If strLemma = "" OrElse dtrThis("Pos").ToString = "" Then Continue For
                    strPos = LabelLemmaOE(dtrThis("Pos").ToString)
                    If colHave.Add(strLemma & vbTab & strPos) Then
                        dtrNew = .NewRow
                        dtrNew("Vern") = strLemma
                        dtrNew("Pos") = strPos
                        .Rows.Add(dtrNew)
                    End If
                Next
            End With
            Return True
        Catch ex As Exception
            HandleErr("modMorph/MorphReadTaggedLexicon error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

End Module

Option Explicit On
Imports System.Linq
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Lithium

Partial Module modLemmatize
    Private u As String
    Private v As DataRow()

    ' 20170702-
    Public Function CheckMedNumber(strVern As String, strLabel As String, strLemma As String, strF As String) As Boolean
        ' Makes sure Morph has a row for this form and label whose f holds the same dictionary
        ' number and lemma. It adds a row when none exists and rewrites a single existing row.
        Dim strMEDorOED As String = GetMEDorOED(strF)
        Try
            ' Empty input, or an f with no MED, OED or BT number, returns False and leaves the
            ' table unchanged.
            If strVern = "" OrElse strLabel = "" OrElse strF = "" OrElse strMEDorOED = "" Then Return False
            ' 20170827
            Dim dtrMorph As DataRow() = tdlMorphDict.Tables("Morph").Select($"Vern='{strVern}' AND Label='{strLabel}'")
            ' 20220317
            If dtrMorph.Length = 0 Then dtrMorph = tdlMorphDict.Tables("Morph").Select($"Vern='{StringOEtoTagged(strVern, True)}' AND Label='{strLabel}'")
            ' The StringOEtoTagged conversions of the form are tried only when the previous lookup
            ' found nothing.
            If dtrMorph.Length = 0 Then dtrMorph = tdlMorphDict.Tables("Morph").Select($"Vern='{StringOEtoTagged(strVern, False)}' AND Label='{strLabel}'")
            Dim bFound As Boolean = False
            ' A match needs the same dictionary number in f and the same lemma; the first match
            ' ends the search.
            For i As Integer = 0 To dtrMorph.Length - 1
                ' 20200722-
                If GetMEDorOED(dtrMorph(i).Item("f").ToString) = strMEDorOED AndAlso
                    dtrMorph(i).Item("l").ToString = strLemma Then bFound = True : Exit For
            Next
            If Not bFound Then
                ' 20170827
                Select Case dtrMorph.Length
                    ' The new row gets EntryId -1, and Pos is copied from the label.
                    Case 0
                        With AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                            .Item("EntryId") = -1
                            .Item("Vern") = strVern
                            .Item("Pos") = strLabel
                            .Item("Label") = strLabel
                            .Item("l") = strLemma
                            .Item("f") = strF
                            .Item("t") = "l"
                        End With
                    Case 1
                        With dtrMorph(0)
                            .Item("l") = strLemma
                            Dim arrF As String() = Split(dtrMorph(0).Item("f").ToString, ";")
                            For k As Integer = 0 To arrF.Length - 1
                                ' Only the s= items that match the pattern are replaced; all other
                                ' items keep their place. For example, "s=MED1;x=2" with MED5
                                ' becomes "s=MED5;x=2".
                                If DoLike(arrF(k), "s=[OM]ED*|s=BT*") Then arrF(k) = "s=" & strMEDorOED
                            Next k
                            strF = Join(arrF, ";")
                            .Item("f") = strF
                        End With
                    Case Else
                        Stop
                End Select
            End If
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/CheckMedNumber error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first MED or OED number, otherwise the first BT number, and empty when there is
    ''' neither. For example, "s=BT7;s=OED9" gives "OED9".
    ''' </summary>
    Public Function GetMEDorOED(strIn As String) As String
        Dim strOut As String = ""
        Try
            strOut = _
                Regex.Match(strIn, "(M|O)ED\d+").Value
            If strOut = "" Then strOut = Regex.Match(strIn, "BT\d+").Value
            Return strOut
        Catch ex As Exception
            HandleErr("modLemmatize/GetMEDorOED error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' C is a consonant, V a vowel, and N one of b, f, m or p; any other pattern must be equal to
    ''' the input. An empty input or an empty pattern counts as a match.
    ''' </summary>
    Private Function MatchEnv(strIn As String, strPattern As String) As Boolean
        Dim strV As String = "aeiouy"
        Dim strC As String = "bcdfghjklmnpqrstvwxz"
        Dim strN As String = "bfmp"
        Try
            If strIn = "" OrElse strPattern = "" Then Return True
            If strPattern = "C" Then Return InStr(strC, strIn) > 0
            If strPattern = "V" Then Return InStr(strV, strIn) > 0
            If strPattern = "N" Then Return InStr(strN, strIn) > 0
            Return strIn = strPattern
        Catch ex As Exception
            HandleErr("modLemmatize/MatchEnv error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function TryGetMEDlemma(strVern As String, strLemmaOld As String, ByRef strLemma As String,
        ByRef strMed As String, ByRef dtrEntry() As DataRow) As Boolean
        Dim dtrLexFun() As DataRow
        Dim cllLemma As New StringColl
        Try
            If Not MakeMEDlemmaList(strVern, strLemmaOld, cllLemma) Then Return False
            ' If no candidate has an entry, strLemma keeps the last candidate, and strMed and
            ' dtrEntry are left as they are.
            For i As Integer = 0 To cllLemma.Count - 1
                strLemma = cllLemma(i)
                dtrEntry = tdlOEdict.Tables("Entry").Select("l='" & strLemma & "' AND Pos='VB'")
                ' 20200728:
                ' NB: If no VB but a VBG and verb lemma, then try that
                If dtrEntry.Length = 0 Then
                    dtrLexFun = tdlOEdict.Tables("LexFun").Select($"lv='{strLemma}' AND lf='VB'")
                    If dtrLexFun.Length > 0 Then
                        dtrEntry = tdlOEdict.Tables("Entry").Select("EntryId = " & dtrLexFun(0).Item("EntryId").ToString)
                    End If
                End If
                If dtrEntry.Length > 0 Then
                    strLemma = dtrEntry(0).Item("l").ToString
                    strMed = dtrEntry(0).Item("s").ToString
                    Exit For
                End If
            Next i
            ' 20200731: look in LexFun for MED verb form
            dtrLexFun = tdlOEdict.Tables("LexFun").Select($"lv='{strVern}'")
            If dtrLexFun.Length > 0 Then
                For i = 0 To dtrLexFun.Length - 1
                    If dtrLexFun(i).Item("lf").ToString Like "V*" Then
                        dtrEntry = tdlOEdict.Tables("Entry").Select("EntryId = " & dtrLexFun(i).Item("EntryId").ToString)
                        ' Both branches set the same lemma and reference; only the log line
                        ' differs between a VB entry and another part of speech.
                        If dtrEntry(0).Item("Pos").ToString = "VB" Then
                            strLemma = dtrEntry(0).Item("l").ToString
                            strMed = dtrEntry(0).Item("s").ToString
                            Logging($"Replace lemma [{strLemmaOld}] by [{strLemma}] {strMed}", True)
                        Else
                            strLemma = dtrEntry(0).Item("l").ToString
                            strMed = dtrEntry(0).Item("s").ToString
                            Logging($"Look for lemma [{strLemmaOld}] at [{strLemma}/{dtrEntry(0).Item("Pos").ToString}] {strMed}", True)
                        End If
                    End If
                Next i
            End If
            ' True means the lookups ran, not that a lemma was found.
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/TryGetMEDlemma error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills colLemma with candidate dictionary spellings: the lemma itself, a hyphen-free copy,
    ''' the results of arrSubst, and an n-suffixed copy of each candidate that ends in a vowel.
    ''' </summary>
    Public Function MakeMEDlemmaList(strVern As String, strLemmaOld As String,
    ByRef colLemma As StringColl) As Boolean
        Dim strLemma As String = "", strL As String, strF As String, strLemmaNew As String
        Dim strN As String, strM As String, intL As Integer, intLN As Integer

        ' Construct dictionary lemma from MED lemma
        Dim arrSubst() As String = {
            "w", "u", "V", "V", "y", "i", "", ' 20200725
            "C", "ie", "y", "C", "#",
            "y", "i", "V", "V", "y", "i", "C", "#",
            "y", "3", "", "",
            "ye",   "ie",       "C", "C",
            "ey",   "ei",       "C", "",
            "ey",   "ai",       "C", "C",
            "ay",   "ei",       "C", "",
            "ay",   "ai",       "C", "",
            "u",    "v",        "V", "V",
            "u",    "v",        "C", "V",
            "u",    "ou",       "C", "C",
            "ow",   "ou",       "C", "C",
            "oy",   "oi",       "C", "C",
            "dh",   "th",       "",  "",
            "ck",   "kk",       "",  "",
            "sch",  "sh",       "",  "",
            "sch",  "ssh",      "",  "",
            "s",    "ss",       "V", "V", ' 20141110
            "ns",   "nc",       "V", "V",
            "ss",   "sh",       "V", "V",
            "k",    "c",        "#", "",
            "cw",   "qu",       "",  "V",
            "ien",  "en",       "C", "",
            "in",   "en",       "C", "#",
            "yn",   "en",       "C", "#",
            "y",    "3",        "#", "V",
            "neh",  "neigh",    "#", "",
            "vm",   "um",       "#", "",
            "n",    "m",        "",  "N"
        }
        ' arrSubst is read in groups of four: text to find, replacement, left context, right
        ' context. A context is C, V, N, # for the word edge, or literal text; empty means any.
        ' For example, "day" gives "dai" by the group "ay", "ai", "C", "".
        Try
            colLemma.Clear()
            colLemma.Add(strLemmaOld, "")
            intL = InStr(strLemmaOld, "-")
            If intL > 0 Then
                strLemmaNew = strLemmaOld.Replace("-", "")
                colLemma.Add(strLemmaNew, "")
            Else
                ' 20200725:
                If Left(strLemmaOld, 2) = "y-" Then
                    strLemmaNew = "i" & Mid(strLemmaOld, 3)
                    colLemma.Add(strLemmaNew, "")
                End If
                strLemmaNew = Mid(strLemmaOld, intL + 1)
                colLemma.Add(strLemmaNew, "")
            End If
            ' 20200725-
            For a = 0 To arrSubst.Length - 1 Step 4
                strL = arrSubst(a + 2)
                strN = arrSubst(a + 3)
                strM = arrSubst(a)
                ' The bound of this loop is fixed when the loop starts, so candidates this rule
                ' adds are not rescanned by the same rule. Later rules do see them, so
                ' substitutions from different groups build on each other, and each matching
                ' position yields its own candidate.
                For i = 0 To colLemma.Count - 1
                    strLemma = colLemma(i)
                    intLN = strLemma.Length
                    For intL = 1 To intLN
                        If Mid(strLemma, intL, strM.Length) = strM Then
                            ' A left "#" matches only at the first character. A right "#" matches
                            ' only when the found text ends the word.
                            If strL = "" OrElse
                        (intL - 1 >= strL.Length AndAlso MatchEnv(Mid(strLemma, intL - strL.Length, strL.Length), strL)) OrElse
                        (intL = 1 AndAlso strL = "#") Then
                                If strN = "" OrElse
                            (strLemma.Length - intL - strM.Length >= strN.Length AndAlso MatchEnv(Mid(strLemma, intL + strM.Length, strN.Length), strN)) OrElse
                            (intL + strM.Length - 1 = strLemma.Length AndAlso strN = "#") Then
                                    strLemmaNew = Left(strLemma, intL - 1) & arrSubst(a + 1) & Mid(strLemma, intL + strM.Length)
                                    colLemma.Add(strLemmaNew, "")
                                End If
                            End If
                        End If
                    Next intL
                Next i
            Next a
            ' The bound is fixed here as well, so n-suffixed copies are not extended a second
            ' time. For example, "deme" adds "demen".
            For i = 0 To colLemma.Count - 1
                If InStr("aeiuoy", Right(colLemma(i), 1)) > 0 Then
                    strLemmaNew = colLemma(i) & "n"
                    colLemma.Add(strLemmaNew, "")
                End If
            Next i
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MakeMEDlemmaList error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aligns VernPos rows for this form, part of speech and old lemma with the MED lemma. For VBN,
    ''' VAN rows also match.
    ''' </summary>
    Private Function MorphDictAdaptVernPos(strLv As String, strLf As String, strLemma As String,
        strLemmaOld As String, bLemmaAmbi As Boolean, strMed As String, intMorphId As Integer, ByVal strF As String, ByRef intVPnum As Integer) As Boolean
        Dim st As String
        Dim dtrList() As DataRow
        Try
            If strLf = "VBN" Then
                st = "Vern = '" & strLv & "' AND (Pos = 'VBN' OR Pos = 'VAN') AND l = '" & strLemmaOld & "'"
            Else
                st = "Vern = '" & strLv & "' AND Pos = '" & strLf & "' AND l = '" & strLemmaOld & "'"
            End If
            dtrList = tdlMorphDict.Tables("VernPos").Select(st)
            Select Case dtrList.Length
                Case 0
                    If Not MorphAddOneVernPos(strLv, strLemma, strLf, strF, "AutoMED", False, intMorphId) Then
                        Logging("MorphDictAdaptMED: could not add VernPos entry", True)
                        Return False
                    Else
                        ' intVPnum counts added rows, so a VBN form adds two.
                        intVPnum = intVPnum + 1
                    End If
                    If strLf = "VBN" Then
                        If Not MorphAddOneVernPos(strLv, strLemma, "VAN", strF, "AutoMED", False, intMorphId) Then
                            Logging("MorphDictAdaptMED: could not add VernPos entry", True)
                            Return False
                        Else
                            intVPnum = intVPnum + 1
                        End If
                    End If
                    Logging("Added VernPos [" & strLv & ", " & strLemma & ", " & strLf & ", " & strF & "]", True)
                Case Else
                    If strLemma <> strLemmaOld AndAlso
                    Not bLemmaAmbi AndAlso strLemmaOld <> strLemma Then
                        dtrList(0).Item("l") = strLemma
                        ' This renames every verb row that carries the old lemma, not only rows
                        ' for this form. It also adds the MED reference to any of them that lack
                        ' one.
                        Dim dtrListL As DataRow() = tdlMorphDict.Tables("VernPos").Select(
                            "Pos LIKE 'V*' AND l='" & strLemmaOld & "'")
                        For n As Integer = 0 To dtrListL.Length - 1
                            With dtrListL(n)
                                .Item("l") = strLemma
                                strF = .Item("f").ToString
                                If Not DoLike(strF, "*[OM]ED*") Then
                                    AddSemiStack(strF, "s=" & strMed, False, ";")
                                    .Item("f") = strF
                                End If
                            End With

                        Next n
                    End If
                    strF = dtrList(0).Item("f").ToString
                    If Not DoLike(strF, "*[OM]ED*") Then
                        AddSemiStack(strF, "s=" & strMed, True, ";")
                        dtrList(0).Item("f") = strF ' 20170905
                    End If
                    dtrList(0).Item("Type") = IIf(bLemmaAmbi, "LemmaAmbi", "LemmaFeat")
                    dtrList(0).Item("MorphId") = intMorphId
                    ' Do not accept multiple (deviant) entries for the same vernpos
                    If dtrList.Length > 1 Then

                        ' Rows are deleted from the end down to index 1, so only the first row,
                        ' which was just updated, remains.
                        For i As Integer = dtrList.Length - 1 To 1 Step -1
                            dtrList(i).Delete()
                        Next
                        ' AcceptChanges commits every pending change in the whole dataset,
                        ' including edits made elsewhere. The deleted rows are then gone for good,
                        ' and RejectChanges cannot restore them.
                        tdlMorphDict.AcceptChanges()
                    End If
            End Select
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictAdaptVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function MorphDictCreateVernPos() As Boolean
        Dim s1 As String = "", s2 As String = "", s3 As String = "", i1 As Integer = 0
        Dim ch As String = "", colSub As DataRow(), i As Integer
        Dim intPc As Integer
        Dim pc As Integer = 0

        Try
            If tdlMorphDict Is Nothing Then Return False
            colSub = tdlMorphDict.Tables("Morph").Select("", "Vern ASC, Pos ASC, l ASC, EntryId ASC")
            For i = 0 To colSub.Length - 1
                ' This is an integer percentage: row 50 of 200 gives 25.
                intPc = ((i + 1) * 100) \ colSub.Length
                Status("Creating VernPos " & intPc & "%", intPc)
                With colSub(i)
                    ' Repeats are recognised only against the previous row, so the sort order
                    ' decides which rows count as repeats.
                    If s1 = .Item("Vern").ToString.Replace("-", "") AndAlso
                        s2 = .Item("Label").ToString AndAlso
                        s3 = .Item("l").ToString Then
                        ' If same vern, pos and lemma, and no entry or the same entry, then skip
                        If i1 < 0 OrElse .Item("EntryId").ToString = "" OrElse
                            i1 = CInt(.Item("EntryId").ToString) Then pc += 1 : GoTo NextI
                    End If
                    ' Any repeat of the previous key is counted in pc and adds no row, whatever
                    ' its EntryId.
                    If s1 = .Item("Vern").ToString.Replace("-", "") AndAlso
                        s2 = .Item("Label").ToString AndAlso
                    s3 = .Item("l").ToString Then
                        pc += 1
                    Else
                        s1 = .Item("Vern").ToString : s2 = .Item("Label").ToString
                        s3 = .Item("l").ToString : ch = .Item("f").ToString
                        ' Only cases with no space and no comma
                        If InStr(s1, " ") = 0 AndAlso InStr(s1, ",") = 0 Then
                            If .Item("EntryId").ToString = "" Then
                                i1 = -1
                            Else
                                i1 = CInt(.Item("EntryId").ToString)
                            End If
                            ' The existence check uses v, the form as stored in Morph, with quotes
                            ' doubled. The new row keeps the hyphen-free form in Vern and the
                            ' original in v.
                            If tdlMorphDict.Tables("VernPos").Select(
                            "v='" & s1.Replace("'", "''") & "' AND Pos='" & s2 & "' AND l='" & s3.Replace("'", "''") & "'").Length = 0 Then
                                With AddOneDataRow(tdlMorphDict, "VernPos", "VernPosId", "VernPosList", True)
                                    .Item("Vern") = s1.Replace("-", "")
                                    .Item("Pos") = s2
                                    .Item("Type") = IIf(ch = "", "LemmaOnly", "LemmaFeat")
                                    .Item("l") = s3
                                    .Item("f") = ch
                                    .Item("Lev") = 1
                                    ' EntryId -1 marks a Morph row without an entry; only rows
                                    ' with an entry get a link.
                                    If i1 >= 0 Then .Item("Src") = "LinkToMorphId=" & i1
                                    .Item("v") = s1
                                End With
                            End If
                        End If
                    End If
NextI:
                End With ' 20220407/03
            Next i
            Status("Saving: " & strMorphDictFile, -1)
            ' This writes the whole dataset, overwriting the file.
            tdlMorphDict.WriteXml(strMorphDictFile)
            If pc > 0 Then
                Logging("MorphDictCreateVernPos: there were " & pc & " double entries skipped", True)
            End If
            Status("Ready", -1)
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictCreateVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Processes every .psdx file under strDirIn, including subfolders, and writes each one to
    ''' strDirOut under the same file name. Processing stops at the first failure, and outputs
    ''' already written stay in place. An empty folder returns True.
    ''' </summary>
    Public Function MorphSpreadVernPos(strDirIn As String, strDirOut As String, strLngAbbr As String, strDoTags As String) As Boolean
        Try
            If tdlMorphDict Is Nothing Then Return False

            Dim saFileIn As String() = IO.Directory.GetFiles(strDirIn, "*.psdx", IO.SearchOption.AllDirectories)
            Dim intPc As Integer
            Dim strFileIn As String, strFileOut As String
            For n As Integer = 0 To saFileIn.Count - 1
                intPc = ((n + 1) * 100) \ saFileIn.Count
                Status($"Processing {intPc}%", intPc)
                strFileIn = saFileIn(n)
                strFileOut = strDirOut & "\" & Path.GetFileName(strFileIn)
                Logging($"Morphdict [VernPos] propagation [{Path.GetFileNameWithoutExtension(strFileIn)}] ({n + 1}/{saFileIn.Count})", True)
                ' 20191106
                If Not OneMorphPropaDict(strFileIn, strFileOut, strLngAbbr, strDoTags) Then
                    Status("Error in processing: " & strFileIn, -1)
                    Return False
                End If
            Next n
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictCreateVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

End Module

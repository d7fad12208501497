Imports System.Text.RegularExpressions
Imports System.Xml

Partial Module modMorph

    Private y As String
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
        ' Paired by index with aPosChange: "dh" becomes "th", "th" becomes "dh", "ie" becomes "y",
        ' and "y" becomes "ie". Each try applies one pair only, so two different swaps are never
        ' combined.
        Dim aVernChange() As String = {"dh", "th", "y", "ie"}
        Dim aPosChange() As String = {"th", "dh", "ie", "y"}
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
                        strVernX = strVern.Replace(aVernChange(x), aPosChange(x))
                        dlrMorph = tdlMorphDict.Tables("Morph").Select("Vern='" & strVernX & "' AND Pos LIKE '" & strPos & "'", "Freq DESC")
                        ' stop if something is found
                        If dlrMorph.Length > 0 Then
                            Exit For
                        End If
                    Next x

                    ' if still not found, try vernX with posX
                    If dlrMorph.Length = 0 Then
                        For x = 0 To aVernChange.Length - 1
                            strVernX = strVern.Replace(aVernChange(x), aPosChange(x))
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
                        ' Each later row adds row 0's frequency to intLem, not its own, so the
                        ' running share grows by the top count per row.
                        intLem += dlrMorph(0).Item("Freq")
                        If strLemma <> .Item("l") Then
                            ' a different lemma occurs before the lemma reaches x%
                            If (100 * intLem) \ intTot < intPtc Then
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
            If Not IO.File.Exists(strXml) Then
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

            If Not IO.File.Exists(strXml) Then Return False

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
                        ' if already at target word, no need to find
                        If strVern2 <> strVern Then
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

            If Not IO.File.Exists(strXml) Then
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

End Module

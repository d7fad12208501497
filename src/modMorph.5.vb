Imports System.IO

Partial Module modMorph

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
    ' Looked up with the index found while looping over arVbTense, not with an index of its own.
    Dim arAddTense() As String = {"3rd pres", "pastSg", "pastSg", "3rd sing", "3rd sing", "past", "past", "ptpIs", "ptp"}
    Dim arLexVals() As String = {"VBP", "VBD", "VBD", "VBP", "VBP", "VBD", "VBD", "VAN", "VAN"}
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
                    Do While InStr(" ;" & vbCrLf, Mid(strOEdictLine, intSt, 1)) = 0 AndAlso intSt < strOEdictLine.Length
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
          nodThis = pdxCurrentFile.SelectSingleNode("//eTree[@Id=" & intEtreeId & "]")
          If MorphLemmaAsk(nodThis, strIn, strPos, strPos, strLemma) Then Return True
        End If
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
    Dim rowSel() As DataRow, strPos2 As String, strIn2 As String = "", strOne As String, strRest As String = ""
    Dim intN As Integer, intDiff As Integer = 0, intCst As Integer, intDist As Integer

    Try
      strPos2 = MorphGetPosDict(strPos, strIn2)
      ' Make sure the Component dictionary is loaded
      If tdlOEdict Is Nothing Then
        If Not MorphReadOEdict("OEdict_out.xml") Then Status("Could not read the OE dictionary database") : Return False
      End If
      ' Check if the word is in the OE dictionary with this part of speech
      rowSel = tdlOEdict.Tables("Sense").Select("l='" & Replace(strIn, "'", "''") & "' AND Pos='" & Replace(strPos2, "'", "''") & "'")
      If rowSel.Length > 0 Then
        ' A single exact match on lemma and POS means there is no alternative to offer.
        If rowSel.Length = 1 Then Return False
        strAlt = rowSel(1).Item("l") : Return True
      End If
      ' Look for the part of speech only
      rowSel = tdlOEdict.Tables("Sense").Select("Pos='" & Replace(strPos2, "'", "''") & "'")
      intCst = intCost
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

End Module

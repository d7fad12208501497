Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Lithium

Partial Module modAdapt

  ' pdx editing file

  ''' <summary>
  ''' Inserted verbatim as the predicate when selecting each forest's eLeaf words.
  ''' </summary>
  Public strLeafCondition As String

  Public Function OneTaggedFeaturesPdx(ByRef pdxFile As xmlDocument, ByRef bChanged As Boolean, Optional bRecalculate As Boolean = False) As Boolean

    Dim pdxForest As xmlNode = Nothing
    Dim ndxSearch As xmlNode = Nothing
    Dim ndxSelect As xmlNode = Nothing
    Dim ndxList As xmlNodeList
    Dim strCamno As String = ""
    Dim strCamnoNew As String = ""
    Dim strOEfile As String = ""
    Dim arTagged() As String = Nothing
    Dim strTarget As String = ""
    Dim strSequence As String = ""
    Dim objInfl As Inflected = Nothing

    Dim srlTagCorpus As New StringColl

    Dim intTagged As Integer = -1
    Dim intPdxLeaf As Integer = -1


    Dim intLeaf As Integer
    Dim intTagMatch As Integer
    Dim intLeafMatch As Integer
    Dim intPrintedParents As Integer
    Dim intPercent As Integer
    Dim intParents As Integer

    Dim bFound As Boolean = False
    Dim bOpenedTagFile As Boolean = False

    Try

      If pdxFile Is Nothing Then Return False

      pdxCurrentFile = pdxFile

      If Not GetFirstForest(pdxFile, pdxForest) Then Return False
      ' if check if there are parents for %
      If pdxForest Is Nothing Then
        intParents = 0
      Else
        If pdxForest.ParentNode Is Nothing Then
          intParents = 0
        Else
          intParents = pdxForest.ParentNode.ChildNodes.Count
        End If
      End If

      bChanged = False

      Do While Not pdxForest Is Nothing
        ' Delete all current automatic features
        If Not DeleteTaggedFeatures(pdxForest) Then Status("Could not delete previous annotation", -1) : Return False
        If bInterrupt Then Return False

        ' Get the first real word in the situation
        ndxSearch = pdxForest.SelectSingleNode("./descendant::eLeaf[tb:Like(@Text, '<T0*|<T1*|<T2*|<T3*') and parent::eTree[@Label = 'CODE']]", conTb)
        If Not ndxSearch Is Nothing Then
          ' Get the OE annotated file for this document
          If Mid(ndxSearch.Attributes("Text").Value, 2, 6) <> strCamno Then
            strCamno = Mid(ndxSearch.Attributes("Text").Value, 2, 6)
            strCamnoNew = GetCamno(strCamno)
            Status("Loading OE-tagged " & strCamnoNew, -1)
            If GetTaggedFile(strCamnoNew, arTagged, strOEfile) Then
              intTagged = 0
              bOpenedTagFile = True
              Status("Ready loading..." & strCamnoNew, -1)
            ElseIf bOpenedTagFile Then
              TagComment("Could not retrieve tagged file for [" & strCamnoNew & "]")
              bOpenedTagFile = False
            End If
          End If
        End If
        ' intParents counts every child of the forest's parent. E.g. forestId 25 with 200 siblings
        ' gives 2500 \ 200 = 12%.
        intPercent = (CDbl(pdxForest.Attributes("forestId").Value) * 100) \ intParents
        Status("OE-tagged features of [" & Path.GetFileNameWithoutExtension(strCurrentFile) & "/" & strCamnoNew & "] " & intPercent & "%", intPercent)

        ' Get the list of words from the situation
        If bOpenedTagFile And strCamnoNew <> "" Then
          If intTagged < arTagged.Length Then
            ndxList = pdxForest.SelectNodes("./descendant::eLeaf[" & strLeafCondition & "]")

            ' The first word position is kept only for the mismatch log below.
            intTagMatch = GotoNextTagged(arTagged, intTagged)

            If intTagged < arTagged.Length - 1 Then
              ' Try to match the next eLeaf word with the next OE word
              For intLeaf = 0 To ndxList.Count - 1

                intLeafMatch = intLeaf
                ' Saved before this leaf consumes any tags; the dialog window and the OK offset
                ' both count from here.
                intPrintedParents = intTagged
                strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf).Attributes("Text").Value)).Replace("$", "")
                ndxSearch = ndxList.Item(intLeaf).ParentNode

                ' test if they match, of not check for divisions
                If Not GetNextTagged(arTagged, intTagged, objInfl, strSequence, pdxForest.Attributes("Location").Value) Then TagComment("OneTaggedFeaturesPdx (1): could not get next tag line forest = " & pdxForest.Attributes("forestId").Value) : Return False
                bFound = OEtaggedWordsLike(strSequence, objInfl.Word.ToString)
                If Not bFound Then
                  ' fist check divisions eLeaf->tagged
                  If InStr(strSequence, objInfl.Word) = 1 AndAlso intTagged < arTagged.Length - 1 Then
                    ' sequence is small or equal to Tagged word, test wether the sequence is
                    ' a division of the tagged word
                    strTarget = objInfl.Word
                    ' before getting the next tagged try to increase the sequence length
                    If Not GetNextTagged(arTagged, intTagged, objInfl, strSequence & "+", pdxForest.Attributes("Location").Value) Then
                      ' Running out of tags on the last leaf of the last forest counts as
                      ' finished, not as an error.
                      If pdxForest.NextSibling Is Nothing AndAlso intLeaf >= ndxList.Count - 1 Then Return True
                      TagComment("OneTaggedFeaturesPdx (2): could not get next tag line forest = " & pdxForest.Attributes("forestId").Value) : Return False
                    End If
                    strTarget &= objInfl.Word
                    bFound = OEtaggedWordsLike(strSequence, strTarget)
                    If Not bFound Then
                      ' added check with next Leaf sequence
                      intTagged -= 1
                    End If
                  ElseIf InStr(objInfl.Word, strSequence) = 1 AndAlso intLeaf < ndxList.Count - 2 Then
                    ' if nothing found try next tagged less than sequence
                    ' test next sequence addition for: modern: slePtA - ost: slePte sie
                    ' test next YCOE words
                    ' sequence is less than word build, test wether it could continue with
                    ' next Leaf to see if the rest is a division: slep + te
                    ' investigate if the next YCOE Leaf could be added to build a word
                    ' such as gð + a in "gð" - eƿyn; gð` were saved as single words
                    strTarget = strSequence
                    ' The tagged word begins with the leaf, so the next leaf is appended. On a
                    ' match both leaves count as one word, and features go on the second leaf's
                    ' parent.
                    strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf + 1).Attributes("Text").Value)).Replace("$", "")
                    ndxSearch = ndxList.Item(intLeaf + 1).ParentNode

                    strTarget &= strSequence
                    bFound = OEtaggedWordsLike(strTarget, objInfl.Word.ToString)

                    If bFound Then
                      ' next Leaf made the word
                      intLeaf += 1
                    End If
                  End If
                  If Not bFound Then
                    If intTagged < arTagged.Length - 2 AndAlso OEtaggedWordsLike(strSequence, TagToWord(arTagged(intTagged + 1))) Then
                      ' test if Tagged+1 words matches sequence
                      If Not GetNextTagged(arTagged, intTagged, objInfl, strSequence & "+", pdxForest.Attributes("Location").Value) Then TagComment("OneTaggedFeaturesPdx (3): could not get next tag line forest = " & pdxForest.Attributes("forestId").Value) : Return False
                      bFound = True
                    ElseIf ndxList.Count > (intLeaf + 2) Then
                      ' check next Leaf
                      strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf + 1).Attributes("Text").Value)).Replace("$", "")
                      If OEtaggedWordsLike(strSequence, objInfl.Word.ToString) Then
                        intLeaf += 1
                        ndxSearch = ndxList.Item(intLeaf).ParentNode
                        bFound = True
                      ElseIf ndxList.Count > (intLeaf + 3) Then
                        ' could be a third attempt to also get the word
                        strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf + 2).Attributes("Text").Value)).Replace("$", "")
                        If OEtaggedWordsLike(strSequence, objInfl.Word.ToString) Then
                          intLeaf += 2
                          ndxSearch = ndxList.Item(intLeaf).ParentNode
                          bFound = True
                        End If
                      End If

                    End If
                  End If
                  If Not bFound Then
                    With frmTagSync
                      ' The tag window starts intLeafMatch positions before intPrintedParents so
                      ' that, at one tag per leaf, it lines up with the forest's first leaf.
                      .OEtagged(arTagged, intPrintedParents - intLeafMatch, ndxList.Count, intPrintedParents)
                      .YCOE(ndxList, intLeafMatch)
                      .LocShow = Path.GetFileNameWithoutExtension(strCurrentFile) & ":" & pdxForest.Attributes("forestId").Value
                      .OEfile = strOEfile
                      Select Case .ShowDialog()
                        Case DialogResult.Abort
                          ' Skip the rest of the situations of this forest
                          pdxForest = pdxForest.PreviousSibling
                          bOpenedTagFile = False
                          Exit For
                        Case DialogResult.OK, DialogResult.Yes
                          ' OK pressed: form has done the SkipNext or SkipDiv for the next tagged (objInfl)
                          If .OEtagOffset Then
                            ' OEtagOffset counts from intPrintedParents, the tag position before
                            ' this leaf was tried, and the tag found there is re-read for the
                            ' current leaf.
                            intTagged = intPrintedParents + .OEtagOffset
                            strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf).Attributes("Text").Value)).Replace("$", "")
                            If Not GetNextTagged(arTagged, intTagged, objInfl, strSequence, pdxForest.Attributes("Location").Value) Then TagComment("OneTaggedFeaturesPdx (4): could not get next tag line forest = " & pdxForest.Attributes("forestId").Value) : Return False
                          Else
                            If .YcoeOffset Then
                              intLeaf += .YcoeOffset
                              ndxSearch = ndxList.Item(intLeaf).ParentNode
                            End If
                          End If
                          bFound = True
                        Case DialogResult.No
                          ' Don't handle the next situation of this forest
                          If intTagged >= arTagged.Length - 1 Then
                            pdxForest = pdxForest.PreviousSibling
                            bOpenedTagFile = False
                            Exit For
                          End If

                        Case DialogResult.Cancel
                          Return False
                        Case DialogResult.Retry
                          ' Retry only backs the tag index up by one; Exit For then moves on to
                          ' the next forest, not back to this one.
                          intTagged -= 1
                          Exit For
                        Case DialogResult.Ignore
                          ' Skip the rest of that forest
                          ndxSelect = pdxForest.SelectSingleNode("./following-sibling::forest[@forestId=" & .ForestId & "]")
                          If ndxSelect Is Nothing Then ndxSelect = pdxForest.SelectSingleNode("./preceding-sibling::forest[@forestId=" & .ForestId & "]")
                          If Not ndxSelect Is Nothing Then
                            pdxForest = ndxSelect.PreviousSibling
                          End If
                          intTagged -= 1
                          Exit For
                      End Select
                    End With
                  End If
                End If

                ' Add the OE tagged features to the word
                If bFound Then
                  ' Empty fields are not written. All fs nodes of type 'M' in this forest were
                  ' removed at the top of the loop, and these features are written with type "M".
                  If objInfl.ComType <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "comType", objInfl.ComType) Then Return False
                  End If
                  If objInfl.GrCase <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "case", objInfl.GrCase) Then Return False
                  End If
                  If objInfl.GrGender <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "gender", objInfl.GrGender) Then Return False
                  End If
                  If objInfl.GrNumber <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "number", objInfl.GrNumber) Then Return False
                  End If
                  If objInfl.Grperson <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "person", objInfl.Grperson) Then Return False
                  End If
                  If objInfl.Lemma <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "lemma", objInfl.Lemma) Then Return False
                  End If
                  If objInfl.Mood <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "mood", objInfl.Mood) Then Return False
                  End If
                  If objInfl.Tense <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "tense", objInfl.Tense) Then Return False
                  End If
                  bChanged = True
                Else
                  ' merely show the words, JIC
                  srlTagCorpus.Clear()
                  strTarget = ""
                  strSequence = ""
                  For intPdxLeaf = 0 To ndxList.Count - 1
                    If intPdxLeaf = intLeaf Then
                      strTarget &= ">> "
                      strSequence &= ">> "
                    End If
                    ' Each leaf is paired with the tag at the same offset from intTagMatch, as if
                    ' one tag per leaf. "[END]" marks offsets past the array and ">> " the leaf
                    ' that failed.
                    If intTagMatch + intPdxLeaf <= arTagged.Length - 1 Then
                      strTarget &= TagToWord(arTagged(intTagMatch + intPdxLeaf)) & " "
                    Else
                      strTarget &= "[END] "
                    End If
                    strSequence &= StringOEtoTagged(LCase(ndxList.Item(intPdxLeaf).Attributes("Text").Value)).Replace("$", "") & " "
                  Next
                  TagComment("OneTaggedFeaturesPdx mismatch (skip):" & ControlChars.CrLf & "arTagged = " & strTarget & ControlChars.CrLf & "ndxList = " & strSequence & ControlChars.CrLf)
                End If
                If intTagged >= arTagged.Length Then
                  ' last word check done
                  Exit For
                End If
              Next intLeaf
            End If
          End If
        End If
NextForest:
        pdxForest = pdxForest.NextSibling
      Loop

      ' finished 
      Return True

    Catch ex As Exception
      HandleErr("modAdapt/OneTaggedFeaturesPdx error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function
  Private Function DeleteTaggedFeatures(ByRef ndxFor As xmlNode) As Boolean

    Dim ndxSelect As xmlNode
    Dim ndxSelList As xmlNodeList
    Dim ndxParent As xmlNode
    Dim intDelete As Integer

    Try
      If ndxFor Is Nothing Then Return False

      ' Delete all current automatic features
      ndxSelList = ndxFor.SelectNodes("./descendant::fs[@type='M']")
      ' Walks from the end, so removing a node never shifts the index of one still to visit.
      For intDelete = ndxSelList.Count - 1 To 0 Step -1
        ndxSelect = ndxSelList.Item(intDelete)
        ndxParent = ndxSelect.ParentNode
        ' Clears children and attributes before detaching the node.
        ndxSelect.RemoveAll()
        ndxParent.RemoveChild(ndxSelect)
      Next

      ' finished 
      Return True

    Catch ex As Exception
      HandleErr("modAdapt/DeleteTaggedFeatures error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function
  Public Function TagToWord(strIn As String) As String

    Dim intTag As Integer

    Try

      ' get word from Tagged word
      intTag = InStr(strIn, "_")
      ' E.g. "cyning_n" gives "cyning"; text without "_" gives "".
      If intTag = 0 Then Return ""

      ' finished 
      Return Left(strIn, intTag - 1)

    Catch ex As Exception
      HandleErr("modAdapt/TagToWord error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return ""
    End Try

  End Function
  Public Function StringTaggedToOE(strIn As String) As String

    Dim arYCOEenc As String() = {"th", "ae", "dh", "gh", "Th", "Ae", "Dh", "Gh", "TH", "AE", "DH", "GH"}
    Dim arSpecial As String() = {"+t", "+a", "+d", "+g", "+T", "+A", "+D", "+G", "+T", "+A", "+D", "+G"}
    Dim intCnt As Integer

    Try

      If strIn = "" Then Return ""
      ' Replace is case-sensitive, so each casing is listed. E.g. "thaet" becomes "+taet", then
      ' "+t+at".
      For intCnt = 0 To arYCOEenc.Length - 1
        strIn = strIn.Replace(arYCOEenc(intCnt), arSpecial(intCnt))
      Next
      Return strIn

    Catch ex As Exception
      HandleErr("modAdapt/StringTaggedToOE error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return strIn
    End Try

  End Function
  Public Function StringOEtoTagged(strIn As String, Optional bYoghAs3 As Boolean = False) As String

    Dim arOEtaggedEnc As String() = {"+t", "+a", "+d", "+g", "+e", "+T", "+A", "+D", "+G", "+E",
      "ǽ", "Æ", "æ", "ð", "đ", "þ", "Þ", "Đ", "ȝ", "Ȝ", "á", "à", "é", "è", "ë", "í", "ì", "ó", "ò", "ú", "ù", "ý", "Á", "É"}
    Dim arOEtaggedDec As String() = {"th", "ae", "dh", "gh", "e", "Th", "Ae", "Dh", "Gh", "E",
      "ae", "Ae", "ae", "dh", "dh", "th", "Th", "Dh", "y", "Y", "a", "a", "e", "e", "e", "i", "i", "o", "o", "u", "o", "y", "A", "E"}
    Dim arOEtagged3Dec As String() = {"th", "ae", "dh", "3", "e", "Th", "Ae", "Dh", "3", "E",
      "ae", "Ae", "ae", "dh", "dh", "th", "Th", "Dh", "3", "3", "a", "a", "e", "e", "e", "i", "i", "o", "o", "u", "o", "y", "A", "E"}
    Dim intCnt As Integer

    Try

      If strIn = "" Then Return ""
      ' The "+x" codes are replaced first. Every replacement yields plain ASCII, so a later entry
      ' never rewrites earlier output; e.g. "+t+at" gives "thaet". bYoghAs3 sends "+g" and yogh to
      ' "3".
      For intCnt = 0 To arOEtaggedEnc.Length - 1
        If bYoghAs3 Then
          strIn = strIn.Replace(arOEtaggedEnc(intCnt), arOEtagged3Dec(intCnt))
        Else
          strIn = strIn.Replace(arOEtaggedEnc(intCnt), arOEtaggedDec(intCnt))
        End If
      Next
      Return strIn

    Catch ex As Exception
      HandleErr("modAdapt/StringOEtoTagged error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return strIn
    End Try

  End Function

  Private Function GetNextTagSentence(ByRef arTagged() As String, ByRef intTagged As Integer, ByRef intSentStart As Integer, ByRef intSentEnd As Integer) As Boolean

    Try

      If arTagged.Length = 0 Then Return False
      If intTagged >= arTagged.Length Then Return False

      ' If a marker is missing, the index runs past the end and the handler returns False.
      Do While arTagged(intTagged) <> "_bos"
        intTagged += 1
      Loop

      ' first valid word is intStart
      intTagged += 1
      intSentStart = intTagged
      Do While arTagged(intTagged) <> "_eos"
        intTagged += 1
      Loop
      ' last valid word is intEnd
      intSentEnd = intTagged - 1

      ' found sentence
      Return True

    Catch ex As Exception
      HandleErr("modAdapt/GetNextTagSentence error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function
  Private Function GotoNextTagged(ByRef arTagged() As String, ByRef intTagged As Integer) As Integer

    Try

      ' On an empty array or past the end this returns 0 and leaves intTagged unchanged.
      If arTagged.Length = 0 Then Return 0
      If intTagged >= arTagged.Length Then Return 0

      ' Skips Nothing, empty lines and lines starting with "_", such as "_bos" and "_eos". It may
      ' stop at arTagged.Length.
      Do While intTagged < arTagged.Length AndAlso (arTagged(intTagged) Is Nothing OrElse Left(arTagged(intTagged), 1) = "_" OrElse arTagged(intTagged) = "")
        intTagged += 1
      Loop

      ' new word position in arTagged
      Return intTagged

    Catch ex As Exception
      HandleErr("modAdapt/GotoNextTagged error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return intTagged
    End Try

  End Function
  Private Function GetNextTagged(ByRef arTagged() As String, ByRef intTagged As Integer, ByRef objInfl As Inflected, strTarget As String, strLoc As String) As Boolean

    ' easy: get the tagged word and its morphology
    Dim arAttr() As String
    Dim arMorph() As String = {}
    Dim strTagged As String = ""
    Dim strWord As String = ""

    Try

      If arTagged.Length = 0 Then Return False
      If intTagged >= arTagged.Length Then Return False

      ' get rid of vertical bars and weird CODE tags
      objInfl.ComType = ""
      objInfl.Lemma = ""
      objInfl.Word = ""
      objInfl.WordType = ""
      objInfl.GrCase = ""
      objInfl.GrGender = ""
      objInfl.GrNumber = ""
      objInfl.Grperson = ""
      objInfl.Tense = ""
      objInfl.Mood = ""

      GotoNextTagged(arTagged, intTagged)
      ' If only markers or blanks remain, this returns True with every field blank.
      If intTagged < arTagged.Length Then
        ' arTagged(intTagged) = word_l:lemma_m(all morph)
        strWord = arTagged(intTagged)
        ' The index moves past the word before parsing, so the tag is consumed even when parsing
        ' fails.
        intTagged += 1

        Dim intLem As Integer = InStr(strWord, "_l:")
        ' Without a lemma, Word is the text before the first "_" and no features are set; this
        ' still counts as success.
        If intLem = 0 Then
          Dim intPos As Integer = InStr(strWord, "_")
          If intPos = 0 Then
            strTagged = strWord
          Else
            strTagged = Left(strWord, intPos - 1)
          End If
          objInfl.Word = strTagged
          TagComment("GetnextTagged: no lemma [" & strWord & "] (word=[" & strTarget & "] loc=[" & strLoc & "])")
          Return True
        End If
        strTagged = Left(strWord, intLem - 1)
        objInfl.Word = strTagged
        strWord = Mid(strWord, intLem + 3)
        ' a Lemma was found: analyze all the morphology
        intLem = InStr(strWord, "_m(")
        If intLem = 0 Then TagComment("GetnextTagged: morphology missing (word=[" & strTarget & "] loc=[" & strLoc & "])") : Return False
        objInfl.Lemma = Left(strWord, intLem - 1)
        strWord = Mid(strWord, intLem + 3)
        intLem = InStr(strWord, ")")
        If intLem = 0 Then TagComment("GetnextTagged: morphology end missing (word=[" & strTarget & "] loc=[" & strLoc & "])") : Return False
        strTagged = Left(strWord, intLem - 1)

        strWord = Mid(strWord, intLem + 1)
        If strWord <> "" Then
          intLem = InStr(strWord, "_com:")
          If intLem > 0 Then
            strWord = Mid(strWord, intLem + 5)
            objInfl.ComType = Left(strWord, 1)
          End If
        End If

        arAttr = Split(strTagged, "_")
        For intLem = 0 To arAttr.Length - 1
          ' analyze per morph tag
          arMorph = Split(arAttr(intLem), ":")
          ' Each part must be "key:value"; "p1" to "p3" carry the person in the key itself. An
          ' unknown key fails the call, and OneTaggedFeaturesPdx then stops.
          Select Case arMorph(0)
            Case "c"
              objInfl.GrCase = arMorph(1)
            Case "w"
              objInfl.WordType = arMorph(1)
            Case "n"
              objInfl.GrNumber = arMorph(1)
            Case "p"
              objInfl.Grperson = arMorph(1)
            Case "g"
              objInfl.GrGender = arMorph(1)
            Case "p1"
              objInfl.Grperson = "1"
            Case "p2"
              objInfl.Grperson = "2"
            Case "p3"
              objInfl.Grperson = "3"
            Case "t"
              objInfl.Tense = arMorph(1)
            Case "m"
              objInfl.Mood = arMorph(1)
            Case Else
              TagComment("GetNextTagged: unknown morphology part [" & arMorph(0) & "] (word=[" & strTarget & "] loc=[" & strLoc & "])")
              Return False
          End Select
        Next
      End If

      ' FOUND! 
      Return True

    Catch ex As Exception
      HandleErr("modAdapt/GetNextTagged error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function

  Private Function GetTaggedFile(strCamno As String, ByRef arTagged() As String, ByRef strOEfile As String) As Boolean

    Dim arTfile As DataRow()
    Dim strCamFile As String
    Dim strTagged As String
    Dim strDelim As String
    Dim arSplit As String()
    Dim intCnt As Integer
    Dim intStart As Integer

    Try

      ' Get the OE annotated filename for this Camno
      If strCamno = "" Then Return False
      ' Quotes are doubled for the DataTable filter. All files of one code are joined in File
      ' order.
      arTfile = tdlMorphTag.Tables("TorCam").Select("Camno='" & strCamno.Replace("'", "''") & "'", "File ASC")
      If arTfile.Length = 0 Then Return False
      ReDim arTagged(0)
      strOEfile = ""
      For intCnt = 0 To arTfile.Length - 1

        strCamFile = arTfile(intCnt)("File")
        ' A missing file fails the whole load, even after earlier files were copied into arTagged.
        If strCamFile = "" Then
          Return False
        ElseIf Not File.Exists(strCamFile) Then
          TagComment("GetTaggedFile: could not find " & strCamFile)
          Return False
        Else
          ' Add the file(s) to the list
          AddSemiStack(strOEfile, Path.GetFileNameWithoutExtension(strCamFile), False, ";")
          ' OK: fill the tagged array
          strTagged = File.ReadAllText(strCamFile)
          strDelim = GetDelim(strTagged, {ControlChars.CrLf, ControlChars.Cr, ControlChars.Lf})
          arSplit = Split(strTagged, strDelim)
          ' The first file overwrites the empty slot from ReDim arTagged(0); later files append.
          ' E.g. files of 3 and 2 lines give length 4, then 6, with a Nothing at index 3 that
          ' GotoNextTagged skips.
          intStart = IIf(arTagged.Length = 1, 0, arTagged.Length)
          ReDim Preserve arTagged(arTagged.Length + arSplit.Length - 1)
          Array.Copy(arSplit, 0, arTagged, intStart, arSplit.Length)
        End If

      Next intCnt

      ' finished 
      Return True

    Catch ex As Exception
      HandleErr("modAdapt/OneTaggedFeaturesPdx error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function

End Module

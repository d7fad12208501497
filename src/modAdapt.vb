Imports System.IO
Imports System.IO.Path
Imports Microsoft.VisualBasic.ControlChars
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Lithium

Partial Module modAdapt

    ''' <summary>
    ''' One token of the tagged OE corpus: the word, its lemma and its morphology.
    ''' </summary>
    Public Structure Inflected
        Dim Word As String
        Dim Lemma As String
        Dim ComType As String
        Dim WordType As String
        Dim GrCase As String
        Dim GrGender As String
        Dim GrNumber As String
        Dim GrPerson As String
        Dim Tense As String
        Dim Mood As String
    End Structure

    ''' <summary>
    ''' Module-wide document reused by every pass here. Each call reads a new file into it and
    ''' points pdxCurrentFile at it, so two passes must never overlap.
    ''' </summary>
    Private pdxFile As XmlDocument

    ' **** Morph : propagation

    ' ======================================== OneMorphPropaVerb
    ' BUT : Résoudre dans la forme vernaculaire les mises au morphème des affirmatifs verbaux
    ' ------------------------------------------
    ' ARGU: strInFile : fichier à traiter
    ' ======================================== OneMorphPropaVerb
    Public Function OneMorphPropaVerb(ByVal strInFile As String) As Boolean
        Dim nodNow As XmlNode = Nothing
        Dim nodLg As XmlNodeList
        Dim nodParentOrig As XmlNode = Nothing
        Dim nodPrnt As XmlNode = Nothing
        Dim bRes As Boolean
        Dim strLabel As String = ""
        Dim strVern As String = ""
        Dim strLemma As String = ""
        Dim strPos As String = ""
        Dim strLm As String
        Dim strMbr As String = ""
        Dim bDo As Boolean = False
        Dim nCount As Integer = 0
        Dim nI As Integer = 0
        Dim nVern As Integer = 0
        Dim strRemHead As String = ""

        ' === Entrée
        Try
            If Not File.Exists(strInFile) Then
                Return False
            End If

            Dim strFileBase As String = GetFileNameWithoutExtension(strInFile)

            ' === Lire le fichier XML
            bRes = ReadXmlDoc(strInFile, pdxFile, "")
            If bRes Then
                strCurrentFile = strInFile
                pdxCurrentFile = pdxFile

                strLabel = GetFileNameWithoutExtension(strCurrentFile)

                ' --- lire la première forest
                bRes = GetFirstForest(pdxFile, nodNow)
                If Not bRes Then
                    Return False
                End If
                If nodNow Is Nothing Then
                    nCount = 0
                Else
                    If nodNow.ParentNode Is Nothing Then
                        nCount = 0
                    Else
                        nCount = nodNow.ParentNode.ChildNodes.Count
                    End If
                End If

                ' The "h" value tags nodes written by this pass. Format "d" is the short date of
                ' the current culture, so its text differs between machines.
                strRemHead = "remVb_" & Format(Today, "d")

                ' --- boucler sur les forests
                Do While Not nodNow Is Nothing
                    ' Progress is forestId scaled by the sibling count of the forest's parent. For
                    ' example, forestId 37 among 200 siblings gives 3700 \ 200 = 18. Every sibling
                    ' reached through NextSibling must have forestId; otherwise the exception
                    ' handler ends the pass.
                    Dim nPerc As Integer = (CDbl(nodNow.Attributes("forestId").Value) * 100) \ nCount
                    Dim strWait As String = "OE-verb-resolution [" & strLabel & "] " & nPerc & "%"
                    Status(strWait, nPerc)

                    ' - Chercher les eTree ayant feuille lexicale seule
                    ' --- pour voir s'il s'agit de mettre les morphèmes autonomes

                    nodLg = nodNow.SelectNodes("./descendant::eTree[count(child::eLeaf)>0 and count(child::fs[@type='M'])=0 and tb:matches(@Label,'" & strVerbAffirm & "')  and child::eLeaf[1][@Type='Vern']]", conTb)
                    For nI = 0 To nodLg.Count - 1
                        ' Returning here discards all in-memory edits, because the file is saved
                        ' only after the loop.
                        If bInterrupt Then
                            Return False
                        End If
                        ' Lets the UI process events, which is how bInterrupt can become True
                        ' while the loop runs.
                        Application.DoEvents()
                        nodPrnt = nodLg.Item(nI)
                        ' The first eLeaf is taken, which is the same leaf the Vern test in the
                        ' query checks.
                        Dim nodLeaf As XmlNode = nodPrnt.SelectSingleNode("./child::eLeaf")
                        nodParentOrig = nodPrnt.ParentNode
                        strPos = nodPrnt.Attributes("Label").Value
                        strVern = StringOEtoTagged(LCase(nodLeaf.Attributes("Text").Value), False)
                        ' Lookup keys are lowercased tagged forms with every "$" removed.
                        ' Dictionary entries must use the same form or they will never match.
                        strVern = strVern.Replace("$", "")
                        If Not nodParentOrig Is Nothing AndAlso nodParentOrig.Name = "eTree" Then
                            LabelmainOE(nodParentOrig.Attributes("Label").Value, "-^")
                        End If

                        ' The lemma is written first, then the feature set, then the "h" marker. A
                        ' failure at any step aborts the whole file unsaved.
                        If MorphLemmaGet(nodPrnt, strVern, strPos, strLemma, strMbr) Then
                            If Not AddFeature(pdxCurrentFile, nodPrnt, "M", "l", strLemma) Then
                                Return False
                            End If
                            If (strMbr <> "") Then
                                If Not AddFeatureSet(nodPrnt, "M", strMbr) Then
                                    Return False
                                End If
                            End If
                            If Not AddFeature(pdxCurrentFile, nodPrnt, "M", "h", strRemHead) Then
                                Return False
                            End If
                            bDo = True
                            nVern += 1
                        End If

                    Next nI

                    nodNow = nodNow.NextSibling

                Loop

                ' When AddRevDesc returns False, the file is not written, yet the function still
                ' returns True.
                If bDo Then
                    If AddRevDesc(pdxCurrentFile, strUserName, Format(Now, "g"), "MorphPropagate Verb") Then
                        strLabel = "Saving adapted file..."
                        Status(strLabel, -1)
                        pdxCurrentFile.Save(strInFile)
                    End If
                End If

            Else
                strLabel = "Could not read the XML file: " & strInFile
                Status(strLabel, -1)
                Return False
            End If

            Return True

        Catch ex As Exception
            HandleErr("modAdapt/OneMorphPropaVerb error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
            Return False
        End Try

    End Function

    ' ======================================== OneMorphPropaText
    ' BUT : Résoudre le morphème des formes verbales sans -a
    ' ------------------------------------------
    ' ARGU: strInFile : fichier à traiter
    '       bDataset : mis à True si remplissage du dataset Vern
    ' ======================================== OneMorphPropaText
    Public Function OneMorphPropaText(ByVal strInFile As String, ByRef bDataset As Boolean) As Boolean
        Dim nodNow As XmlNode = Nothing
        Dim nodLg As XmlNodeList
        Dim nodParentOrig As XmlNode = Nothing
        Dim nodPrnt As XmlNode = Nothing
        Dim bRes As Boolean
        Dim strLabel As String = ""
        Dim strVern As String = ""
        Dim strLemma As String = ""
        Dim strPos As String = ""
        Dim strLm As String
        Dim strSet As String = "1"
        Dim strMbr As String = ""
        Dim strRemHead As String = ""
        Dim strAll As String = ""
        Dim strSc As String = ""
        Dim bDo As Boolean = False
        Dim nCount As Integer = 0
        Dim nI As Integer = 0
        Dim nVern As Integer = 0

        Try
            If Not File.Exists(strInFile) Then
                Return False
            End If

            ' Reset before anything else, so a missing file reports no dataset change.
            bDataset = False

            Dim strFileBase As String = GetFileNameWithoutExtension(strInFile)

            ' === Lire le fichier XML
            bRes = ReadXmlDoc(strInFile, pdxFile, "")
            If bRes Then
                strCurrentFile = strInFile
                pdxCurrentFile = pdxFile

                strLabel = GetFileNameWithoutExtension(strCurrentFile)

                ' --- lire la première forest
                bRes = GetFirstForest(pdxFile, nodNow)
                If Not bRes Then
                    Return False
                End If
                If nodNow Is Nothing Then
                    nCount = 0
                Else
                    If nodNow.ParentNode Is Nothing Then
                        nCount = 0
                    Else
                        nCount = nodNow.ParentNode.ChildNodes.Count
                    End If
                End If

                strRemHead = "remText_" & Format(Today, "d")

                ' --- boucler sur les forests
                Do While Not nodNow Is Nothing
                    ' Interrupt is checked per forest as well as per node.
                    If bInterrupt Then
                        Return False
                    End If
                    Dim nPerc As Integer = (CDbl(nodNow.Attributes("forestId").Value) * 100) \ nCount
                    Dim strWait As String = "OE-lemmatization [" & strLabel & "] " & nPerc & "%"
                    Status(strWait, nPerc)

                    ' - Chercher les eTree ayant feuille lexicale seule
                    nodLg = nodNow.SelectNodes("./descendant::eTree[count(child::eLeaf)>0 and count(child::fs[@type='M'])=0 and not(tb:matches(@Label,'CODE|.|,|FW'))  and child::eLeaf[1][@Type='Vern']]", conTb)
                    For nI = 0 To nodLg.Count - 1
                        If bInterrupt Then
                            Return False
                        End If
                        Application.DoEvents()
                        nodPrnt = nodLg.Item(nI)
                        Dim nodLeaf As XmlNode = nodPrnt.SelectSingleNode("./child::eLeaf")
                        nodParentOrig = nodPrnt.ParentNode
                        strPos = nodPrnt.Attributes("Label").Value
                        strVern = StringOEtoTagged(LCase(nodLeaf.Attributes("Text").Value), False)
                        strVern = strVern.Replace("$", "")
                        If Not nodParentOrig Is Nothing AndAlso nodParentOrig.Name = "eTree" Then
                            LabelmainOE(nodParentOrig.Attributes("Label").Value, "-^")
                        End If

                        If MorphLemmaGet(nodPrnt, strVern, strPos, strLemma, strMbr) Then
                            If Not AddFeature(pdxCurrentFile, nodPrnt, "M", "l", strLemma) Then
                                Return False
                            End If
                            If strMbr <> "" Then
                                If Not AddFeatureSet(nodPrnt, "M", strMbr) Then
                                    Return False
                                End If
                                ' strSc tells VernPosAdd whether features came with the lemma or
                                ' only the lemma was found.
                                strSc = "LemmaFeat"
                            Else
                                strSc = "LemmaOnly"
                            End If
                            If Not AddFeature(pdxCurrentFile, nodPrnt, "M", "h", strRemHead) Then
                                Return False
                            End If
                            bDo = True
                            nVern += 1
                            ' strSet is always "1" here. A False result aborts the pass after the
                            ' node has already been changed in memory.
                            If Not VernPosAdd(strPos, strVern, strSc, strLemma, strSet, strMbr, "") Then
                                Return False
                            End If
                            bDataset = True
                        End If

                    Next nI

                    nodNow = nodNow.NextSibling

                Loop

                If bDo Then
                    If AddRevDesc(pdxCurrentFile, strUserName, Format(Now, "g"), "MorphPropagate Text") Then
                        strLabel = "Saving adapted file..."
                        Status(strLabel, -1)
                        pdxCurrentFile.Save(strInFile)
                    End If
                End If

            Else
                strLabel = "Could not read the XML file: " & strInFile
                Status(strLabel, -1)
                Return False
            End If

            Return True

        Catch ex As Exception
            HandleErr("modAdapt/OneMorphPropaText error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
            Return False
        End Try

    End Function

    ' ======================================== OneMorphPropaFile
    ' BUT : Mettre les morphèmes à partir du dictionnaire de morphèmes
    ' ------------------------------------------
    ' ARGU: strInFile : fichier à traiter
    '       strOutFile : fichier de sortie
    '       bDoAsk : faire ou non des questions à l'utilisateur aux choix
    ' ======================================== OneMorphPropaFile
    Public Function OneMorphPropaFile(ByVal strInFile As String, ByVal strOutFile As String, ByVal bDoAsk As Boolean) As Boolean
        Dim nodNow As XmlNode = Nothing
        Dim nodLg As XmlNodeList
        Dim nodParentOrig As XmlNode = Nothing
        Dim nodPrnt As XmlNode = Nothing
        Dim bRes As Boolean
        Dim strLabel As String = ""
        Dim strVern As String = ""
        Dim strLemma As String = ""
        Dim strPos As String = ""
        Dim strLg As String = ""
        Dim strMbr As String = ""
        Dim strSc As String = ""
        Dim strRemHead As String = ""
        Dim astrLm() As String
        Dim astrFeat() As String
        Dim bDo As Boolean = False
        Dim bDoMbr As Boolean = False
        Dim arrR() As DataRow
        Dim nCount As Integer = 0
        Dim nI As Integer = 0
        Dim nJ As Integer = 0
        Dim nVern As Integer = 0
        Dim nChoice As Integer

        ' === Entrée
        Try
            If Not File.Exists(strInFile) Then
                Return False
            End If

            Dim strFileBase As String = GetFileNameWithoutExtension(strInFile)

            ' === Lire le fichier XML
            bRes = ReadXmlDoc(strInFile, pdxFile, "")
            If bRes Then
                strCurrentFile = strInFile
                pdxCurrentFile = pdxFile

                strLabel = GetFileNameWithoutExtension(strCurrentFile)

                ' --- lire la première forest
                bRes = GetFirstForest(pdxFile, nodNow)
                If Not bRes Then
                    Return False
                End If
                If nodNow Is Nothing Then
                    nCount = 0
                Else
                    If nodNow.ParentNode Is Nothing Then
                        nCount = 0
                    Else
                        nCount = nodNow.ParentNode.ChildNodes.Count
                    End If
                End If

                strRemHead = "propa_" & Format(Today, "d")

                ' --- boucler sur les forests
                Do While Not nodNow Is Nothing
                    Dim nPerc As Integer = (CDbl(nodNow.Attributes("forestId").Value) * 100) \ nCount
                    Dim strWait As String = "OE-morph-propagation [" & strLabel & "] " & nPerc & "%"
                    Status(strWait, nPerc)

                    ' - Chercher les eTree ayant feuille lexicale seule
                    nodLg = nodNow.SelectNodes("./descendant::eTree[count(child::eLeaf)>0 and count(child::fs[@type='M'])=0 and not(tb:matches(@Label,'CODE|.|,|FW'))  and child::eLeaf[1][@Type='Vern']]", conTb)
                    For nI = 0 To nodLg.Count - 1
                        If bInterrupt Then
                            Return False
                        End If
                        Application.DoEvents()
                        nodPrnt = nodLg.Item(nI)
                        nodParentOrig = nodPrnt.ParentNode
                        Dim nodLeaf As XmlNode = nodPrnt.SelectSingleNode("./child::eLeaf")
                        strPos = nodPrnt.Attributes("Label").Value
                        strVern = StringOEtoTagged(LCase(nodLeaf.Attributes("Text").Value), False)
                        strVern = strVern.Replace("$", "")
                        ' strLg is the parent label. "*" stands in when there is no eTree parent.
                        ' In the LIKE test below, "*" matches any Label, while the Check lookup
                        ' compares it literally.
                        If Not nodParentOrig Is Nothing AndAlso nodParentOrig.Name = "eTree" Then
                            strLg = LabelmainOE(nodParentOrig.Attributes("Label").Value, "-^")
                        Else
                            strLg = "*"
                        End If
                        ' Must be cleared per node. AddSemiStack appends to it, so values from the
                        ' previous node would otherwise be written again.
                        strMbr = ""
                        ' --- voir s'il y a un blocage pour cette forme
                        bDoMbr = True
                        If Not tdlMorphDict.Tables("Check") Is Nothing Then
                            If tdlMorphDict.Tables("Check").Rows.Count > 0 Then
                                ' Single quotes are doubled to keep the DataTable filter
                                ' expression valid. Only the first matching Check row decides.
                                arrR = tdlMorphDict.Tables("Check").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") & "' AND PrntLabel='" & strLg.Replace("'", "''") & "'")
                                If arrR.Length > 0 Then
                                    If arrR(0).Item("Status") = "Bad" Then
                                        bDoMbr = False
                                    End If
                                End If
                            End If
                        End If
                        If bDoMbr Then
                            ' Sorted by Freq DESC, so arrR(0) is always the most frequent matching
                            ' entry.
                            arrR = tdlMorphDict.Tables("Morph").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") & "' AND Label LIKE '" & strLg.Replace("'", "''") & "'", "Freq DESC")
                            Select Case arrR.Length
                                Case 0
                                    ' --- peut-être cela dépend-il du type de dictionnaire
                                    ' --- voir si le dictionnaire répond à une demande
                                    arrR = tdlMorphDict.Tables("Morph").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") & "'", "Freq DESC")
                                    If arrR.Length = 0 Then
                                        ' --- aucune entrée dans le dictionnaire
                                    Else
                                        ' The generalisation type recorded for this Pos and parent
                                        ' label decides what is copied. "full" takes lemma and
                                        ' features, "restr" takes the lemma only, and anything
                                        ' else asks.
                                        Select Case modMorph.MorphDictGenType(strPos, strLg)
                                            Case "full"
                                                AddSemiStack(strMbr, arrR(0).Item("l"), False, ";")
                                                AddSemiStack(strMbr, arrR(0).Item("f"), False, ";")
                                                If Not MorphDictAdd(strVern, strPos, strLg, arrR(0).Item("l"), arrR(0).Item("f") & ";h=full", False, -1, False) Then
                                                    Logging("OneMorphPropaFile problem #1", True)
                                                    Return False
                                                End If
                                            Case "restr"
                                                ' --- si la feature-structure correspond à celle reçue, on prend
                                                AddSemiStack(strMbr, arrR(0).Item("l"), False, ";")
                                                If Not MorphDictAdd(strVern, strPos, strLg, arrR(0).Item("l"), arrR(0).Item("f") & ";h=restr", False, -1, False) Then
                                                    Logging("OneMorphPropaFile problem #2", True)
                                                    Return False
                                                End If
                                            Case Else
                                                ' --- Voir s'il existe un autre mot mieux choisi
                                                nChoice = MorphVernPosParentAsk(strVern, strPos, strLg, arrR, nodPrnt, strLemma, strSc)
                                                ' A negative choice leaves the node unannotated.
                                                If nChoice >= 0 Then
                                                    Select Case strSc
                                                        Case "full"
                                                            AddSemiStack(strMbr, arrR(nChoice).Item("l"), False, ";")
                                                            AddSemiStack(strMbr, arrR(nChoice).Item("f"), False, ";")
                                                            ' --- récupère ce dictionnaire
                                                            If Not modMorph.MorphDictGenAdd(strPos, strLg, "full") Then
                                                                Return False
                                                            End If
                                                            If Not MorphDictAdd(strVern, strPos, strLg, arrR(nChoice).Item("l"), arrR(nChoice).Item("f") & ";h=full", False, -1, False) Then
                                                                Logging("OneMorphPropaFile problem #3", True)
                                                                Return False
                                                            End If
                                                        Case "restr"
                                                            AddSemiStack(strMbr, arrR(nChoice).Item("l"), False, ";")
                                                            If Not modMorph.MorphDictGenAdd(strPos, strLg, "restr") Then
                                                                Return False
                                                            End If
                                                            If Not MorphDictAdd(strVern, strPos, strLg, arrR(nChoice).Item("l"), "h=restr", False, -1, False) Then
                                                                Logging("OneMorphPropaFile problem #4", True)
                                                                Return False
                                                            End If
                                                        Case Else
                                                            AddSemiStack(strMbr, arrR(nChoice).Item("l"), False, ";")
                                                            ' In this branch the text returned in strLemma is
                                                            ' appended after the lemma, and the same text is
                                                            ' stored as the entry's feature string.
                                                            AddSemiStack(strMbr, strLemma, False, ";")
                                                            If Not MorphDictAdd(strVern, strPos, strLg, arrR(nChoice).Item("l"), strLemma, False, -1, False) Then
                                                                Logging("OneMorphPropaFile problem #5", True)
                                                                Return False
                                                            End If
                                                    End Select
                                                    bDo = True
                                                    nVern += 1
                                                End If
                                        End Select
                                    End If

                                ' A single candidate is used without asking and without writing to
                                ' the dictionary.
                                Case 1
                                    ' --- un seul choix possible : on met
                                    AddSemiStack(strMbr, arrR(0).Item("l"), False, ";")
                                    AddSemiStack(strMbr, arrR(0).Item("f"), False, ";")
                                    bDo = True
                                    nVern += 1

                                ' With bDoAsk False, ambiguous forms are left unannotated. Dialog
                                ' results other than OK and Cancel do the same.
                                Case Else
                                    ' --- plusieurs choix possibles
                                    If bDoAsk Then
                                        ' --- si message autorisé
                                        With frmMorph
                                            .Sentence = ClauseToHtml(nodPrnt)
                                            .SetChoices(arrR)
                                            Select Case .ShowDialog
                                                Case DialogResult.OK
                                                    ' --- one chosen
                                                    nChoice = .Choice
                                                    AddSemiStack(strMbr, arrR(nChoice).Item("l"), False, ";")
                                                    AddSemiStack(strMbr, arrR(nChoice).Item("f"), False, ";")
                                                    bDo = True
                                                    nVern += 1
                                                Case DialogResult.Cancel
                                                    ' bInterrupt stays set, so every loop that tests it
                                                    ' also stops.
                                                    bInterrupt = True
                                                    Return False
                                            End Select
                                        End With
                                    End If
                            End Select
                            ' strMbr holds the lemma first, then name=value pairs joined by ";".
                            ' For example, "L;a=x;b=y" yields l=L, a=x and b=y.
                            If strMbr <> "" Then
                                ' --- qu'est-ce qui se trouve dans la feature-structure ?
                                astrLm = Split(strMbr, ";")
                                If astrLm.Length > 0 Then
                                    If Not AddFeature(pdxCurrentFile, nodPrnt, "M", "l", astrLm(0)) Then
                                        strLabel = "OneMorphPropaFile: Problem adding feature"
                                        Status(strLabel, -1)
                                        Return False
                                    End If
                                    bDo = True
                                    nVern += 1
                                    For nJ = 1 To astrLm.Length - 1
                                        If astrLm(nJ) <> "" Then
                                            ' --- in morphème
                                            astrFeat = Split(astrLm(nJ), "=")
                                            ' Items that do not split into exactly two parts are
                                            ' skipped without notice.
                                            If astrFeat.Length = 2 Then
                                                If Not AddFeature(pdxCurrentFile, nodPrnt, "M", astrFeat(0), astrFeat(1)) Then
                                                    strLabel = "OneMorphPropaFile: Problem adding feature"
                                                    Status(strLabel, -1)
                                                    Return False
                                                End If
                                                nVern += 1
                                            End If
                                        End If
                                    Next nJ
                                    ' --- ajouter l'entête
                                    If Not AddFeature(pdxCurrentFile, nodPrnt, "M", "h", strRemHead) Then
                                        strLabel = "OneMorphPropaFile: problem adding feature @h"
                                        Status(strLabel, -1)
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Next nI

                    nodNow = nodNow.NextSibling

                Loop

                If bDo Then
                    If AddRevDesc(pdxCurrentFile, strUserName, Format(Now, "g"), "MorphPropagation") Then
                        strLabel = "Saving adapted file..."
                        Status(strLabel, -1)
                        pdxCurrentFile.Save(strOutFile)
                    End If
                End If

            Else
                strLabel = "Could not read the XML file: " & strInFile
                Status(strLabel, -1)
                Return False
            End If

            Return True

        Catch ex As Exception
            HandleErr("modAdapt/OneMorphPropaFile error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
            Return False
        End Try

    End Function


  ''' <summary>
  ''' loc_arOEfrom and loc_arOEto are parallel arrays. Entry i of the first is replaced by entry i
  ''' of the second, so the second must be at least as long as the first.
  ''' They hold the spellings of the tagged form (StringOEtoTagged) that stand for one another:
  ''' eth and thorn, yogh written "3" or "y"/"gh", and wynn.
  ''' </summary>
  Private loc_arOEfrom() As String = {"dh", "3", "3", "uu", "ð", "þ", "ƿ"}
  Private loc_arOEto() As String = {"th", "y", "gh", "w", "th", "th", "w"}
  ''' <summary>
  ''' This text is placed inside XPath predicates, so it must be a valid XPath boolean expression.
  ''' In the restricted query it is wrapped in parentheses and combined with "and".
  ''' It takes the leaves of the words: vernacular text, not in a CODE node nor in a foreign word.
  ''' </summary>
  Public strLeafCondition_NoFW As String = "@Type='Vern' and not(parent::eTree[@Label='CODE' or starts-with(@Label,'FW')])"

  ''' <summary>
  ''' The first file that fails stops the run and returns False. No report is written and the
  ''' dictionary is not saved. An empty folder still yields a report from the current Cat table.
  ''' </summary>
  Public Function MorphCategories(strDirIn As String, ByRef strCatRepFile As String) As Boolean
    Dim strOut As String = ""
    Dim slTmp As New StringColl
    Try
      Dim arFiles As String()
      Dim strFile As String
      arFiles = Directory.GetFiles(strDirIn, "*.psdx", SearchOption.AllDirectories)
      Status("Preparing categories report...", -1)
      Dim i As Integer
      Dim intProc As Integer
      For i = 0 To arFiles.Count - 1
        ' Integer percentage of files done. For example, file 3 of 12 gives 300 \ 12 = 25. The
        ' count is at least 1 inside the loop, so this never divides by zero.
        intProc = ((i + 1) * 100) \ arFiles.Count
        Status("Processing " & intProc & "%", intProc)
        strFile = arFiles(i)
        Logging("English POS-categories [" & Path.GetFileNameWithoutExtension(strFile) & "] (" & (i + 1) & "/" & arFiles.Count & ")", True)
        If Not OneMorphCatFile(strFile) Then
          Status("Error in processing: " & strFile, -1)
          Return False
        End If
      Next i
      ' Make a HTML report of this
      slTmp.Add("<html><body><h1>Categories report</h1><p><table><tr><td>POS</td><td>Head</td><td>Freq</td></tr>", "")
      Dim arRow() As DataRow
      ' Rows are ordered by POS, and within each POS by descending frequency.
      arRow = tdlMorphDict.Tables("Cat").Select("", "Pos ASC, Freq DESC")
      For i = 0 To arRow.Length - 1
        With arRow(i)
          slTmp.Add("<tr><td>" & .Item("Pos") & "</td><td>" & .Item("Head") & "</td><td>" & .Item("Freq") & "</td></tr>", "")
        End With
      Next i
      slTmp.Add("</table>", "")
      slTmp.Add("</body></html>", "")
      strOut = slTmp.Text
      strCatRepFile = GetDocDir() & "\CatReport.htm"
      File.WriteAllText(strCatRepFile, strOut)

      ' Make sure to save the tdlMorphDict file
      Status("Writing morphological dictionary...", -1)
      ' The dictionary is saved only after the report file has been written. A failed write skips
      ' this save.
      tdlMorphDict.WriteXml(strMorphDictFile)

      Status("Made categories report", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/MorphCategories error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function MakeTaggingReport(strDirIn As String, ByRef strTagRepFile As String, Optional strLabels As String = "", Optional strLngAbbr As String = "") As Boolean
    Dim strOut As String = ""
    Dim slTmp As New StringColl
    ' For stats
    Dim intDone As Integer = 0
    Dim intNeed As Integer = 0
    Dim intTotDone As Integer = 0
    Dim intTotNeed As Integer = 0

    Try
      Dim arFiles As String()
      Dim strFile As String
      arFiles = Directory.GetFiles(strDirIn, "*.psdx", SearchOption.AllDirectories)
      Status("Preparing English tagging report...", -1)
      Dim i As Integer
      Dim intProc As Integer
      For i = 0 To arFiles.Count - 1
        intProc = ((i + 1) * 100) \ arFiles.Count
        Status("Processing " & intProc & "%", intProc)
        strFile = arFiles(i)
        ' Try to tag this one file
        Logging("English tagging [" & Path.GetFileNameWithoutExtension(strFile) & "] (" & (i + 1) & "/" & arFiles.Count & ")", True)
        ' The per-file counts are added to the totals after each call, so each call must leave
        ' only that file's figures in them.
        If Not OneTaggingReportFile(strFile, intDone, intNeed, strLabels, strLngAbbr) Then
          Status("Error in processing: " & strFile, -1)
          Return False
        End If
        ' Show statistics
        intTotDone += intDone
        ' The totals feed the percentage row. For example, 30 done and 10 needed gives 100*30/40 =
        ' 75.00. With both at zero, the division gives NaN rather than an error. The restriction
        ' row says "verbs" for any non-empty strLabels.
        intTotNeed += intNeed
      Next i

      ' Make a HTML report of this
      slTmp.Add("<html><body><h1>Tag report</h1><p><table>" &
                "<tr><td>Restriction:</td><td align='right'>" & IIf(strLabels = "", "all", "verbs") & "</td></tr>" &
                "<tr><td>Done:</td><td align='right'>" & intTotDone & "</td></tr>" &
                "<tr><td>Need:</td><td align='right'>" & intTotNeed & "</td></tr>" &
                "<tr><td>Percentage:</td><td align='right'>" & Format(100 * intTotDone / (intTotDone + intTotNeed), "0.00") & "</td></tr>" &
                "</table></p>", "")
      slTmp.Add(TagReport(), "")
      slTmp.Add("</body></html>", "")
      strOut = slTmp.Text
      strTagRepFile = GetDocDir() & "\TaggingReport.htm"
      File.WriteAllText(strTagRepFile, strOut)

      Status("Made English tagging report", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/MakeTaggingReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function MakeRemainReport(strDirIn As String, ByRef strRemainRepFile As String, strLngAbbr As String, Optional strLabels As String = "") As Boolean
    Dim strOut As String = ""
    Dim strPeriod As String = ""
    Dim slTmp As New StringColl
    Try
      ' Without the dictionary this fails before touching any file and shows no status.
      If tdlMorphDict Is Nothing Then Return False
      Dim arFiles As String()
      Dim strFile As String
      arFiles = Directory.GetFiles(strDirIn, "*.psdx", SearchOption.AllDirectories)
      Status("Preparing remain report...", -1)
      Dim i As Integer
      Dim intProc As Integer
      For i = 0 To arFiles.Count - 1
        intProc = ((i + 1) * 100) \ arFiles.Count
        Status("Processing " & intProc & "%", intProc)
        strFile = arFiles(i)
        ' Try to make a remain report from this one file
        Logging("Remain [" & Path.GetFileNameWithoutExtension(strFile) & "] (" & (i + 1) & "/" & arFiles.Count & ")", True)
        If Not OneRemainReportFile(strFile, strLngAbbr, strLabels) Then
          Status("Error in processing: " & strFile, -1)
          Return False
        End If
        ' The period is taken once, from the first file after which a document is loaded and
        ' GetPeriod gives text. If none gives text, the report is named RemainReport_.htm.
        If strPeriod = "" AndAlso Not pdxCurrentFile Is Nothing Then strPeriod = GetPeriod(pdxCurrentFile, True)
      Next i
      Status("Writing MorphDict with [Remain] section...", -1)
      ' The remain table is written before the HTML is built, so a later failure still leaves it
      ' on disk.
      tdlRemain.WriteXml(strMorphRemainFile)
      ' Make a HTML report of this
      slTmp.Add("<html><body>", "")
      slTmp.Add(RemainReport(), "")
      slTmp.Add("</body></html>", "")
      strOut = slTmp.Text
      strRemainRepFile = GetDocDir() & "\RemainReport_" & strPeriod & ".htm"
      File.WriteAllText(strRemainRepFile, strOut)

      Status("Made Remain report", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/MakeRemainReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Each pair is tried on its own and only in the from-to direction. A word that needs two
  ''' different replacements to match is not found. If the arrays are unset, the error is caught and
  ''' the result is False.
  ''' </summary>
  Public Function OEtaggedWordsLike(strIn As String, strWord As String) As Boolean
    ' Purpose: determine for an OE-tagged word [strIn] something like Taggingword [strWord]
    ' This is necessary in order to deal with different ways of writing thorn/wynn
    Dim i As Integer
    Dim bReturn As Boolean
    Try
      bReturn = (strIn = strWord)
      If Not bReturn Then
        For i = 0 To loc_arOEfrom.Length - 1
          ' First try to get a wynn-thorn agreement
          If strIn = strWord.Replace(loc_arOEfrom(i), loc_arOEto(i)) Then
            bReturn = True
            Exit For
          End If
          ' Same, but now the other way around
          If strIn.Replace(loc_arOEfrom(i), loc_arOEto(i)) = strWord Then
            bReturn = True
            Exit For
          End If
        Next i
      End If
      If Not bReturn Then
        ' Try to get agreement for & versus and|ond
        If strIn = "&" AndAlso DoLike(strWord, "and|ond") Then
          bReturn = True
        ElseIf strWord = "&" AndAlso DoLike(strIn, "and|ond") Then
          bReturn = True
        End If
      End If
      ' Return the result
      Return bReturn
    Catch ex As Exception
      ' Show error
      HandleErr("modAdapt/OEtaggedWordsLike error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The pdxFile parameter hides the module-level pdxFile inside this function. Nothing is saved
  ''' here, and a failed delete returns False with earlier deletions still in the document.
  ''' </summary>
  Public Function OneEmptyLemmaCheck(ByRef pdxFile As XmlDocument, ByRef bChanged As Boolean) As Boolean
    Dim nForest As XmlNode = Nothing  ' the current forest
    Dim nM As XmlNode = Nothing
    Try
      ' Treat the currently opened XML document
      If pdxFile Is Nothing Then Return False
      pdxCurrentFile = pdxFile
      If Not GetFirstForest(pdxFile, nForest) Then Return False
      Dim intCnt As Integer
      If nForest Is Nothing Then
        intCnt = 0
      ElseIf nForest.ParentNode Is Nothing Then
        intCnt = 0
      Else
        intCnt = nForest.ParentNode.ChildNodes.Count
      End If
      Dim intProc As Integer
      ' Walk through every "forest"
      Do While Not nForest Is Nothing
        ' intCnt counts every child of the forest's parent, not just forests, so the percentage is
        ' approximate. For example, forestId 5 with 20 children gives 25.
        intProc = CInt((CDbl(nForest.Attributes("forestId").Value) * 100) \ intCnt)
        Status("OE-empty checking of [" & Path.GetFileNameWithoutExtension(strCurrentFile) & "] " & intProc & "%", intProc)

        ' (1) Check what the first word is - if [propVP_25-4-2013], then we are dealing with a subphrase
        ' Walk all embedded trees that have an [fs/f[@name='h'][value = propVP_25-4-2013]
        Dim intF As Integer
        ' All embedded trees
        With nForest.SelectNodes("./descendant::eTree[child::fs/child::f[@name='h']/@value = 'propVP_25-4-2013']")
          ' Walk backwards so that removing a section never shifts the index of a match not yet
          ' visited.
          For intF = .Count - 1 To 0 Step -1
            nM = .ItemOf(intF).SelectSingleNode("./child::fs[@type='M']")
            If Not DelXmlNodeChild(nM, "f", "name;h") Then Return False
            If Not DelXmlNodeChild(nM, "f", "name;l") Then Return False
            ' Remove the whole [fs[@type='M']] section
            If Not DelXmlNodeChild(.ItemOf(intF), "fs", "type;M") Then Return False
            ' Signal that a change has been made
            bChanged = True
          Next intF
        End With

        ' Go to the next forest
        nForest = nForest.NextSibling
      Loop
      ' Return positively
      Return True
    Catch ex As Exception
      ' Show error
      HandleErr("modAdapt/OneEmptyLemmaCheck error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' intDone and intNeed are reset here, so they hold only this document's counts. The document is
  ''' saved only if a feature set or a default lemma was added, and the first failing step returns
  ''' False without saving.
  ''' </summary>
  Public Function OneTaggedCheckPdx(ByRef pdxFile As XmlDocument,
                                    ByRef intDone As Integer, ByRef intNeed As Integer,
                                    Optional strLabels As String = "", Optional strLngAbbr As String = "") As Boolean
    ' Purpose:    Check and correct lemmata in [eTree.M] (lemmata are from the upcoming Pwnet-psdx tagging)

    Dim nForest As XmlNode = Nothing     ' The eTree[@Label='Forest']
    Dim nM As XmlNode = Nothing                 ' Context for eLeaf-children
    Dim leaves As XmlNodeList            ' The cluster of nodes I'm looking for
    Dim data() As DataRow                ' Found morphology line               
    Dim strLemma As String = ""          ' The (first) Lemma from the [tdlMorphDict]
    Dim strLemmaSrc As String = ""       ' Source of a default lemma
    Dim strText As String = ""           ' Text of the (first) leaf
    Dim strPos As String = ""           ' The syntactic label of the (first) leaf
    Dim strOrg As String = ""           ' ME/OE of the original lemma
    Dim strNewOrg As String = ""        ' The corrected "org" value
    Dim intF As Integer                 ' Counter of eLeaf nodes
    Dim intI As Integer                 ' Counter to add or change features
    Dim bFound As Boolean               ' Found a combination of lemma and posthead
    Dim bFeatSetAdded As Boolean = False    ' Is a featureset added?
    Dim mdPosHead As New StringColl

    Try
      ' Check for NULL
      If pdxFile Is Nothing Then Return False

      ' Treat the currently opened XML document
      pdxCurrentFile = pdxFile
      SetXmlDocument(pdxCurrentFile, "")

      ' Get access to the first forest
      If Not GetFirstForest(pdxFile, nForest) Then Return False
      ' Retrieve the total nr of forests
      Dim intCnt As Integer
      If nForest Is Nothing Then
        intCnt = 0
      ElseIf nForest.ParentNode Is Nothing Then
        intCnt = 0
      Else
        intCnt = nForest.ParentNode.ChildNodes.Count
      End If
      ' Check the language
      Dim bTagLng As Boolean = (strLngAbbr = "MED" AndAlso Left(nForest.Attributes("TextId").Value.ToLower, 2) = "cm") OrElse (strLngAbbr = "OED")
      ' Initialisations for stats
      intDone = 0
      intNeed = 0
      ' Walk through every "forest"
      Dim intProc As Integer
      Do While Not nForest Is Nothing
        intProc = CInt((CDbl(nForest.Attributes("forestId").Value) * 100) \ intCnt)
        ' (1) Look at this tree/mother
        ' Walk all embedded trees above threshold that have an [fs/f[@name='h']/@value]
        If strLabels = "" Then
          leaves = nForest.SelectNodes("./descendant::eLeaf[" & strLeafCondition_NoFW & "]")
        Else
          ' With labels given, only leaves whose parent label matches strLabels as a regular
          ' expression are taken. The tb prefix is resolved through conTb.
          leaves = nForest.SelectNodes("./descendant::eLeaf[(" & strLeafCondition_NoFW & ") and  parent::eTree[tb:matches(@Label, '" & strLabels & "')] ]", conTb)
        End If
        ' Walk all the leaves found
        For intF = 0 To leaves.Count - 1
          ' Take the mother of this leaf
          nM = leaves.ItemOf(intF).ParentNode
          ' OEB only counts leaves by whether the source looks like BT plus digits. OED and MED
          ' also fill in missing lemmas. Any other code only counts.
          Select Case strLngAbbr
            Case "OEB"
              ' Tag current OE word according to the BT-dictionary
              strOrg = GetFeature(nM, "M", "s")
              If Regex.IsMatch(strOrg, "BT\d+") Then
                intDone += 1
              Else
                intNeed += 1
              End If
            Case "OED"
              ' Count nr done/need of lemmata done
              If nM.SelectSingleNode("./child::fs[@type='M']") Is Nothing Then
                ' The count is taken before any lookup, so a leaf filled in during this pass still
                ' counts as needed.
                intNeed += 1
              Else
                intDone += 1
              End If
              ' Gather necessary parameters
              strText = nM.SelectSingleNode("./descendant::eLeaf[@Type='Vern'][1]").Attributes("Text").Value
              ' The text comes from the first Vern leaf under the mother. If there is none, the
              ' error is caught and the whole file fails.
              strPos = nM.Attributes("Label").Value
              strLemma = GetFeature(nM, "M", "l")
              ' The lookup runs only when the source lacks a usable reference. Otherwise the
              ' existing one is checked by CheckMedNumber.
              strOrg = GetFeature(nM, "M", "src")
              ' Check if both lemma and source are there
              If strOrg = "" OrElse GetMEDorOED(strOrg) = "" Then
                ' Look up appropriate lemma/POS combination
                mdPosHead.Clear()
                ' Candidates are the text and then the lemma, each in both StringOEtoTagged modes.
                ' AddUnique skips repeats. "$" is dropped and apostrophes are doubled so the value
                ' fits a quoted DataTable.Select literal.
                mdPosHead.Add(StringOEtoTagged(strText, True).Replace("$", "").Replace("'", "''"), "")
                mdPosHead.AddUnique(StringOEtoTagged(strText, False).Replace("$", "").Replace("'", "''"), "")
                ' For an unknown reason, sometimes the LEMMA is written in bold. As a result, I need to systematically check for that
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, True).Replace("$", "").Replace("'", "''"), "")   ' This is the BOLD field
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, False).Replace("$", "").Replace("'", "''"), "")
                bFound = False
                ReDim data(0)
                For intI = 0 To mdPosHead.Count - 1
                  ' The first candidate with any hit wins, and VernPos is searched for all
                  ' candidates before Morph is tried.
                  data = tdlMorphDict.Tables("VernPos").Select("Vern='" & mdPosHead(intI) & "' AND Pos='" & strPos.Replace("'", "''") & "'")
                  If data.Length > 0 Then
                    bFound = True
                    Exit For
                  End If
                Next intI
                ' Alternatively, look for obvious other things
                If Not bFound Then
                  For intI = 0 To mdPosHead.Count - 1
                    data = tdlMorphDict.Tables("Morph").Select("Vern='" & mdPosHead(intI) & "' AND Label='" & strPos.Replace("'", "''") & "'")
                    If data.Length > 0 Then
                      bFound = True
                      Exit For
                    End If
                  Next intI
                End If
                ' Check how I should continue
                Select Case data.Length
                  ' Without a match, a default is added only for the listed labels. Any other leaf
                  ' is left unchanged.
                  Case 0
                    ' We didn't find a case, so no translation is necessary
                    If DoLike(strPos, "B*|*+B*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "beon")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "BT3713")
                      bFeatSetAdded = True
                    ElseIf DoLike(strPos, "HV*|*+HV*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "habban")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "BT17802")
                      bFeatSetAdded = True
                    End If
                  Case 1
                    ' Retrieve the data and add it in a complete featureset
                    With data(0)
                      ' Should translate
                      AddFeature(pdxCurrentFile, nM, "M", "l", .Item("l").ToString)
                      ' Antoher option to add multiple Fs at once
                      If Not AddFeatureSet(nM, "M", .Item("f").ToString) Then Return False
                      ' Indicate the fact that we need to save
                      bFeatSetAdded = True
                    End With
                  ' Several rows are merged: lemmas are joined with ";" and source references with
                  ' "|". For example, rows with lemmas a and b give "a;b". The source references
                  ' are appended to the existing src as "s=...".
                  Case Else
                    ' (2) Create a cumulative part of the features first
                    strOrg = ""      ' Collect ME/OE nrs of the original MED records
                    strLemma = ""    ' Collect the candidate modern lemmata namenu
                    For intI = 0 To data.Length - 1
                      ' Add this cluster to the total
                      AddSemiStack(strOrg, GetMEDorOED(data(intI).Item("f").ToString), True, "|")
                      AddSemiStack(strLemma, data(intI).Item("l").ToString, True, ";")
                    Next intI
                    ' Add the new lemmata and add the first value of the originals in order to be able to research
                    AddFeature(pdxCurrentFile, nM, "M", "l", strLemma)
                    strNewOrg = GetFeature(nM, "M", "src")
                    AddSemiStack(strNewOrg, "s=" & strOrg, False, ";")
                    If Not AddFeatureSet(nM, "M", strNewOrg) Then Return False
                    ' Indicate the fact that we need to save
                    bFeatSetAdded = True
                End Select
              Else
                If Not CheckMedNumber(strText, strPos, GetFeature(nM, "M", "l"), strOrg) Then Return False
              End If
            Case "MED"
              ' Count nr done/need of lemmata done
              If nM.SelectSingleNode("./child::fs[@type='M']") Is Nothing Then
                intNeed += 1
              Else
                intDone += 1
              End If
              ' Gather necessary parameters
              strText = nM.SelectSingleNode("./descendant::eLeaf[@Type='Vern'][1]").Attributes("Text").Value
              strPos = nM.Attributes("Label").Value
              strLemma = GetFeature(nM, "M", "l")
              ' Here the existing source counts as present only when it contains s=MED or s=OED.
              strOrg = GetFeature(nM, "M", "src")
              ' Check if both lemma and source are there
              If strOrg = "" OrElse Not DoLike(strOrg, "*s=[MO]ED*") Then
                ' Look up appropriate lemma/POS combination
                mdPosHead.Clear()
                mdPosHead.Add(StringOEtoTagged(strText, True).Replace("$", "").Replace("'", "''"), "")
                mdPosHead.AddUnique(StringOEtoTagged(strText, False).Replace("$", "").Replace("'", "''"), "")
                ' For an unknown reason, sometimes the LEMMA is written in bold. As a result, I need to systematically check for that
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, True).Replace("$", "").Replace("'", "''"), "")   ' This is the BOLD field
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, False).Replace("$", "").Replace("'", "''"), "")
                bFound = False
                ReDim data(0)
                For intI = 0 To mdPosHead.Count - 1
                  data = tdlMorphDict.Tables("VernPos").Select("Vern='" & mdPosHead(intI) & "' AND Pos='" & strPos.Replace("'", "''") & "'")
                  If data.Length > 0 Then
                    bFound = True
                    Exit For
                  End If
                Next intI
                ' Alternatively, look for obvious other things
                If Not bFound Then
                  For intI = 0 To mdPosHead.Count - 1
                    data = tdlMorphDict.Tables("Morph").Select("Vern='" & mdPosHead(intI) & "' AND Label='" & strPos.Replace("'", "''") & "'")
                    If data.Length > 0 Then
                      bFound = True
                      Exit For
                    End If
                  Next intI
                End If
                ' Check how I should continue
                Select Case data.Length
                  Case 0
                    ' We didn't find a case, so no translation is necessary
                    If DoLike(strPos, "B*|*+B*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "ben")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "MED4048")
                      bFeatSetAdded = True
                    ElseIf DoLike(strPos, "HV*|*+HV*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "haven")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "MED20173")
                      bFeatSetAdded = True
                    ElseIf DoLike(strPos, "D[OA]*|*+D[OA]*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "don")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "MED12367")
                      bFeatSetAdded = True
                    ElseIf strPos = "MD" Then
                      ' What am I?
                      strLemmaSrc = ""
                      ' The order matters: "mo*t*" must come before "m*", and the first pattern
                      ' that matches wins. Text matching none of them is logged tab-separated and
                      ' left unchanged.
                      If DoLike(strText, "cu*|ca*|co*|k*") Then
                        strLemma = "connen"
                        strLemmaSrc = "MED9326"
                      ElseIf DoLike(strText, "au*|ac*|ag*|ah*|aw*|ow*") Then
                        strLemma = "ouen"
                        strLemmaSrc = "MED31051"
                      ElseIf DoLike(strText, "d*") Then
                        strLemma = "durren"
                        strLemmaSrc = "MED12843"
                      ElseIf DoLike(strText, "mo*t*") Then
                        strLemma = "moten"
                        strLemmaSrc = "MED28752"
                      ElseIf DoLike(strText, "m*") Then
                        strLemma = "mouen"
                        strLemmaSrc = "MED28782"
                      ElseIf DoLike(strText, "o*t|ou*|og*") Then
                        strLemma = "ouen"
                        strLemmaSrc = "MED31051"
                      ElseIf DoLike(strText, "s*|x*") Then
                        strLemma = "shulen"
                        strLemmaSrc = "MED40162"
                      ElseIf DoLike(strText, "w*") Then
                        strLemma = "willen"
                        strLemmaSrc = "MED52797"
                      End If
                      If strLemmaSrc = "" Then
                        Logging(StringOEtoTagged(strText, True) & vbTab & strPos & vbTab & strLemma & vbTab & "-", True)
                      Else
                        ' Make a default correction
                        AddFeature(pdxCurrentFile, nM, "M", "l", strLemma)
                        AddFeature(pdxCurrentFile, nM, "M", "s", strLemmaSrc)
                        bFeatSetAdded = True
                      End If
                    End If
                  Case 1
                    ' Retrieve the data and add it in a complete featureset
                    With data(0)
                      ' Should translate
                      AddFeature(pdxCurrentFile, nM, "M", "l", .Item("l").ToString)
                      ' Antoher option to add multiple Fs at once
                      If Not AddFeatureSet(nM, "M", .Item("f").ToString) Then Return False
                      ' Indicate the fact that we need to save
                      bFeatSetAdded = True
                    End With
                  ' This is the same merge as in the OED branch.
                  Case Else
                    ' (2) Create a cumulative part of the features first
                    strOrg = ""      ' Collect ME/OE nrs of the original MED records
                    strLemma = ""    ' Collect the candidate modern lemmata namenu
                    For intI = 0 To data.Length - 1
                      ' Add this cluster to the total
                      AddSemiStack(strOrg, GetMEDorOED(data(intI).Item("f").ToString), True, "|")
                      AddSemiStack(strLemma, data(intI).Item("l").ToString, True, ";")
                    Next intI
                    ' Add the new lemmata and add the first value of the originals in order to be able to research
                    AddFeature(pdxCurrentFile, nM, "M", "l", strLemma)
                    strNewOrg = GetFeature(nM, "M", "src")
                    AddSemiStack(strNewOrg, "s=" & strOrg, False, ";")
                    If Not AddFeatureSet(nM, "M", strNewOrg) Then Return False
                    ' Indicate the fact that we need to save
                    bFeatSetAdded = True
                End Select
              Else
                If Not CheckMedNumber(strText, strPos, GetFeature(nM, "M", "l"), strOrg) Then Return False
              End If
            Case Else
              ' Count nr done/need of lemmata done
              If nM.SelectSingleNode("./child::fs[@type='M']") Is Nothing Then
                intNeed += 1
              Else
                intDone += 1
              End If
          End Select
        Next intF
        ' Go to the next forest
        nForest = nForest.NextSibling
      Loop
      ' If a featureset was added, save the document
      If bFeatSetAdded Then pdxCurrentFile.Save(strCurrentFile)
      ' Return positively
      Return True
    Catch ex As Exception
      ' Show error
      HandleErr("modAdapt/OneTaggedCheckPdx error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function



  ' pdx editing file

  ''' <summary>
  ''' Inserted verbatim as the predicate when selecting each forest's eLeaf words.
  ''' </summary>
  Public strLeafCondition As String = "@Type='Vern' and not(parent::eTree[@Label='CODE'])"

  Public Function OneTaggedFeaturesPdx(ByRef pdxFile As XmlDocument, ByRef bChanged As Boolean, Optional bRecalculate As Boolean = False) As Boolean

    Dim pdxForest As XmlNode = Nothing
    Dim ndxSearch As XmlNode = Nothing
    Dim ndxSelect As XmlNode = Nothing
    Dim ndxList As XmlNodeList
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
    Dim intTagCurrent As Integer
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
              ' Delete all current automatic features
              If Not DeleteTaggedFeatures(pdxForest) Then Status("Could not delete previous annotation", -1) : Return False
              ' Try to match the next eLeaf word with the next OE word
              For intLeaf = 0 To ndxList.Count - 1

                intLeafMatch = intLeaf
                ' Saved before this leaf consumes any tags; the dialog window and the OK offset
                ' both count from here.
                intTagCurrent = intTagged
                strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf).Attributes("Text").Value)).Replace("$", "")
                ndxSearch = ndxList.Item(intLeaf).ParentNode

                ' test if they match, of not check for divisions
                If Not GetNextTagged(arTagged, intTagged, objInfl, strSequence, pdxForest.Attributes("Location").Value) Then TagComment("OneTaggedFeaturesPdx (1): could not get next tag line forest = " & pdxForest.Attributes("forestId").Value) : Return False
                bFound = OEtaggedWordsLike(strSequence, objInfl.Word)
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
                    bFound = OEtaggedWordsLike(strTarget, objInfl.Word)

                    If bFound Then
                      ' next Leaf made the word
                      intLeaf += 1
                    End If
                  End If
                  If Not bFound Then
                    If intTagged < arTagged.Length - 1 AndAlso OEtaggedWordsLike(strSequence, TagToWord(arTagged(intTagged))) Then
                      ' test if Tagged+1 words matches sequence
                      If Not GetNextTagged(arTagged, intTagged, objInfl, strSequence & "+", pdxForest.Attributes("Location").Value) Then TagComment("OneTaggedFeaturesPdx (3): could not get next tag line forest = " & pdxForest.Attributes("forestId").Value) : Return False
                      bFound = True
                    ElseIf ndxList.Count > (intLeaf + 2) Then
                      ' check next Leaf
                      strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf + 1).Attributes("Text").Value)).Replace("$", "")
                      If OEtaggedWordsLike(strSequence, objInfl.Word) Then
                        intLeaf += 1
                        ndxSearch = ndxList.Item(intLeaf).ParentNode
                        bFound = True
                      ElseIf ndxList.Count > (intLeaf + 3) Then
                        ' could be a third attempt to also get the word
                        strSequence = StringOEtoTagged(LCase(ndxList.Item(intLeaf + 2).Attributes("Text").Value)).Replace("$", "")
                        If OEtaggedWordsLike(strSequence, objInfl.Word) Then
                          intLeaf += 2
                          ndxSearch = ndxList.Item(intLeaf).ParentNode
                          bFound = True
                        End If
                      End If

                    End If
                  End If
                  If Not bFound Then
                    With frmTagSync
                      ' The tag window starts intLeafMatch positions before intTagCurrent so
                      ' that, at one tag per leaf, it lines up with the forest's first leaf.
                      .OEtagged(arTagged, intTagCurrent - intLeafMatch, ndxList.Count, intTagCurrent)
                      .YCOE(ndxList, intLeafMatch)
                      .LocShow = Path.GetFileNameWithoutExtension(strCurrentFile) & ":" & pdxForest.Attributes("forestId").Value
                      .OEfile = strOEfile
                      Select Case .ShowDialog()
                        Case DialogResult.Abort
                          ' Skip the rest of the situations of this forest
                          bOpenedTagFile = False
                          Exit For
                        Case DialogResult.OK, DialogResult.Yes
                          ' OK pressed: form has done the SkipNext or SkipDiv for the next tagged (objInfl)
                          If .OEtagOffset Then
                            ' OEtagOffset counts from intTagCurrent, the tag position before
                            ' this leaf was tried, and the tag found there is re-read for the
                            ' current leaf.
                            intTagged = intTagCurrent + .OEtagOffset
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
                          intTagged -= 1
                          If Not ndxSelect Is Nothing Then
                            ' Go on with that forest
                            pdxForest = ndxSelect
                            Continue Do
                          End If
                          Exit For
                      End Select
                    End With
                  End If
                End If

                ' Add the OE tagged features to the word
                If bFound Then
                  ' Empty fields are not written. All fs nodes of type 'M' in this forest were
                  ' removed before the matching, and these features are written with type "M".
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
                  If objInfl.GrPerson <> "" Then
                    If Not AddFeature(pdxFile, ndxSearch, "M", "person", objInfl.GrPerson) Then Return False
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
        pdxForest = pdxForest.NextSibling
      Loop

      ' finished 
      Return True

    Catch ex As Exception
      HandleErr("modAdapt/OneTaggedFeaturesPdx error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function
  Private Function DeleteTaggedFeatures(ByRef ndxFor As XmlNode) As Boolean

    Dim ndxSelect As XmlNode
    Dim ndxSelList As XmlNodeList
    Dim ndxParent As XmlNode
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
      "ae", "Ae", "ae", "dh", "dh", "th", "Th", "Dh", "y", "Y", "a", "a", "e", "e", "e", "i", "i", "o", "o", "u", "u", "y", "A", "E"}
    Dim arOEtagged3Dec As String() = {"th", "ae", "dh", "3", "e", "Th", "Ae", "Dh", "3", "E",
      "ae", "Ae", "ae", "dh", "dh", "th", "Th", "Dh", "3", "3", "a", "a", "e", "e", "e", "i", "i", "o", "o", "u", "u", "y", "A", "E"}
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
      objInfl.GrPerson = ""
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
              objInfl.GrPerson = arMorph(1)
            Case "g"
              objInfl.GrGender = arMorph(1)
            Case "p1"
              objInfl.GrPerson = "1"
            Case "p2"
              objInfl.GrPerson = "2"
            Case "p3"
              objInfl.GrPerson = "3"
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
        ' A File that is not a full path is a name in the folder of the tagged corpus
        If strCamFile <> "" AndAlso Not Path.IsPathRooted(strCamFile) Then strCamFile = Path.Combine(strOEtaggedDir, strCamFile)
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
      HandleErr("modAdapt/GetTaggedFile error: " & ex.Message & ControlChars.CrLf & ex.StackTrace & ControlChars.CrLf)
      Return False
    End Try

  End Function


  ' ============ Module-wide variables ===================
  ' Used to store location of category
  ' Holders for period tables
  Private tblPeriod As DataTable
  ''' <summary>
  ''' Rows of PeriodFile link a file title to a PeriodId in tblPeriod.
  ''' </summary>
  Private tblPeriodFile As DataTable
  ' Table to store pronouns used in corpus
  Private tblCatTrack As DataTable
  '   The list (collection) of missing Categories of the indicated type (Accusative/...)
  Private colMissing As New StringColl
  '   Basis of words that are considered animate or inanimate
  Private colHeadAnim As New StringColl
  Private colHeadInanim As New StringColl

  Private strHtmlHead As String = "<head><meta charset='utf-8'><style type='text/css'>td {border: 1px solid silver; padding: 1px 4px;}</style></head>"

  ' ================== Local routines =====================
  Private Function OneChainAnim(ByRef ndxThis As XmlNode, _
      ByRef colDone As NodeColl, ByVal intPtc As Integer, ByVal bSbjOnly As Boolean) As Boolean
    Dim ndxThat As XmlNode
    Dim strTree As String = ""
    Dim strReftype As String
    Dim strAnim As String = ""
    Dim strPGN As String = ""
    Dim strNPtype As String = ""
    Dim strHead As String = ""
    Dim strLabel As String
    Dim strPOS As String
    Dim strAnimacy As String
    Dim colChain As New StringColl
    Dim bStopWalk As Boolean = False

    Try

      ' Sanity check
      If ndxThis Is Nothing OrElse colDone Is Nothing Then
        OneChainAnim = False
        Exit Function
      End If
      ' Start off my making this node and all its RefTypes to the correct animacy
      strReftype = CorefAttr(ndxThis, "RefType")
      Select Case strReftype
        Case "NewVar", "Inert", ""
          ' Do NOT change the animacy of these anchors
        Case "New", "Assumed", "Identity", "CrossSpeech", "Inferred"
          ' If asked for 'SubjectOnly', then make sure that what follows next (in the reference chain) really starts with a subject (in passive sentences it is possible it starts with an object)
          If bSbjOnly AndAlso GetFeature(ndxThis, "NP", "GrRole") <> "Subject" Then
            OneChainAnim = True
            Exit Function
          End If
          ' We only want to do the animacy of this Anchor if it is not yet done
          If colDone.Exists(ndxThis) Then
            OneChainAnim = True
            Exit Function
          End If
          ' Check what the current animacy is
          strAnimacy = GetFeature(ndxThis, "NP", "anim")
          ' Inference and the dialog run only while the anchor has no animacy. An existing value
          ' goes down the chain and fills the head lists in the second pass.
          If strAnimacy = "" OrElse strAnimacy = "-" Then
            strAnim = "-"
            ' Initialise the chain display
            colChain.Clear()
            colChain.Add("<html><body>", "")
            ' First try to make sure we know what the head noun is - this helps in ambiguous cases
            ndxThat = ndxThis
            If GetHeadNoun(ndxThat, strHead) Then
              colChain.Add("Head=<font color='orange'>" & VernToEnglish(strHead) & "</font><br>", "")
              strPOS = GetHeadNounNode(ndxThat).Attributes("Label").Value
            Else
              colChain.Add("(head undetermined)<br>", "")
              strPOS = ""
            End If
            ' First pass, which only infers animacy. It stops at a node already done, at the end
            ' of the chain, or one step after a value is found. No feature is written here.
            Do While ndxThat IsNot Nothing AndAlso Not colDone.Exists(ndxThat) AndAlso Not bStopWalk
              If strAnim = "-" Then
                strLabel = ndxThat.Attributes("Label").Value
                strPGN = GetFeature(ndxThat, "NP", "PGN")
                ' Order matters and the first match wins. Person/number/gender decides before the
                ' label does: 1st or 2nd person and 3rd masculine or feminine are animate, and 3rd
                ' neuter singular is inanimate.
                If DoLike(strPGN, "1*|2*|3m*|3f*") Then
                  strAnim = "a"
                ElseIf DoLike(strPGN, "3ns") Then
                  strAnim = "i"
                ElseIf DoLike(strLabel, "CP*|IP*|*MSR*|*ADV*|*TMP*") Then
                  strAnim = "i"
                ElseIf DoLike(strPOS, "ADJ*") Then
                  strAnim = "i"
                ElseIf DoLike(strLabel, "*VOC*") Then
                  strAnim = "a"
                Else
                  ' Determine the NPtype
                  strNPtype = GetFeature(ndxThat, "NP", "NPtype")
                  If DoLike(strNPtype, "NumNP") Then
                    strAnim = "i"
                  ElseIf ndxThat.SelectSingleNode("./child::eTree[tb:Like(@Label, 'NUM*|CP-FRL*|IP-PPL*')]", conTb) IsNot Nothing Then
                    strAnim = "i"
                  ElseIf ndxThat.SelectSingleNode("./child::eTree[tb:Like(@Label, 'ONE|OTHERS')]", conTb) IsNot Nothing Then
                    ' "(an example of) one (of his way of behaviour)"
                    strAnim = "a"
                  Else
                    ' Check the head noun to see if it is animate or not
                    If GetHeadNoun(ndxThat, strHead) Then
                      ' These lists are filled by earlier answers and existing values below, so
                      ' guesses improve during a run. A head in both lists counts as animate
                      ' because that list is tested first.
                      If colHeadAnim.Exists(strHead) Then
                        strAnim = "a"
                      ElseIf colHeadInanim.Exists(strHead) Then
                        strAnim = "i"
                      ElseIf DoLike(strHead, "*ion|*ing") Then
                        ' Assume that Inf+ion = inanimate
                        strAnim = "i"
                      End If
                    End If
                  End If
                End If
              Else
                ' The animacy is known: stop after this node
                bStopWalk = True
              End If
              ' Adding to the chain
              If strAnim = "-" Then
                strTree = NodeInfoPlusChildren(ndxThat, "")
                colChain.Add(strTree & " - <font color='red'>" & strReftype & "</font>[<font color='green'>" & strNPtype & "</font>]<br>", "")
              End If
              ' Get the next node
              strReftype = CorefAttr(ndxThat, "RefType")
              ' Only Identity and CrossSpeech links keep the walk going; any other link type ends
              ' it once the destination has been fetched, and that destination is not examined.
              bStopWalk = bStopWalk OrElse Not DoLike(strReftype, "Identity|CrossSpeech")
              ndxThat = CorefDst(ndxThat)  ' this takes care of a possible crossing of file boundaries
            Loop
            ' After the loop ndxThat is the destination of the last link read. An Identity link to
            ' a clause counts as inanimate because a clause is never animate.
            If strAnim = "-" AndAlso strReftype = "Identity" AndAlso ndxThat IsNot Nothing AndAlso ndxThat.Attributes("Label").Value Like "IP*" Then
              ' Just in case this is a clause as the object of identity (especially 'ta' object of 'to be')
              strAnim = "i"
            End If
            ' Check for a possible identity in between (that has already been done)
            If strAnim = "-" Then
              ' The walk ended on a link of one of these types without deciding. Show the node
              ' after the current destination as well, since its context can help the user.
              If bStopWalk AndAlso DoLike(strReftype, "Identity|CrossSpeech|Inferred") Then
                ' Take the parent reft+dst information into account
                ndxThat = CorefDst(ndxThat)
                strTree = NodeInfoPlusChildren(ndxThat, "")
                colChain.Add(strTree & " - <font color='red'>" & strReftype & "</font>[<font color='green'>" & strNPtype & "</font>]<br>", "")
              End If
              ' Show the intro of this chain
              colChain.Add(NodeInfoPlusChildren(ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]"), VernToEnglish(strHead)) & "<br>", "")
              ndxThat = ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]/div[@lang='eng']/seg")
              If ndxThat IsNot Nothing Then
                colChain.Add("<font color='green'>" & ndxThat.InnerText & "</font><br>", "")
              End If
              colChain.Add("</body></html>", "")
              ' Ask the user what to do
              With frmAnimacy
                .Chain = colChain.Text
                .Percentage = intPtc
                Select Case .ShowDialog()
                  Case DialogResult.OK
                    strAnim = .Animacy
                  ' Cancel aborts the whole run: bInterrupt is raised and False is returned before
                  ' anything in this chain is written.
                  Case DialogResult.Cancel
                    bInterrupt = True
                    OneChainAnim = False
                    Exit Function
                  Case Else
                    ' Just leave it, for the moment
                End Select
              End With
            End If
          Else
            ' The anchor's own value goes down the chain
            strAnim = strAnimacy
          End If
          ' Change any remaining nodes
          ndxThat = ndxThis
          bStopWalk = False
          Do While ndxThat IsNot Nothing
            strAnimacy = GetFeature(ndxThat, "NP", "anim")
            If strAnimacy = "" OrElse strAnimacy = "-" Then
              ' Make change here
              If Not AddFeature(pdxCurrentFile, ndxThat, "NP", "anim", strAnim) Then
                OneChainAnim = False
                Exit Function
              End If
              bNeedSaving = True
              ' Also add to the head noun animacy list
              If strAnim <> "-" Then
                If GetHeadNoun(ndxThat, strHead) Then
                  If strAnim = "a" Then
                    colHeadAnim.AddUnique(strHead, "")
                  Else
                    colHeadInanim.AddUnique(strHead, "")
                  End If
                End If
              End If
            Else
              ' There is already a value - possibly add it to the head-specific lists
              If GetHeadNoun(ndxThat, strHead) Then
                Select Case GetFeature(ndxThat, "NP", "anim")
                  Case "a"
                    colHeadAnim.AddUnique(strHead, "")
                  Case "i"
                    colHeadInanim.AddUnique(strHead, "")
                End Select
              End If
            End If
            ' Marking each visited node as done stops later chains that share these nodes from
            ' asking the user again.
            colDone.AddUnique(ndxThat)
            strReftype = CorefAttr(ndxThat, "RefType")
            bStopWalk = Not DoLike(strReftype, "Identity|CrossSpeech")
            ndxThat = CorefDst(ndxThat)  ' this takes care of a possible crossing of file boundaries
            ' A revisited node would otherwise make a coreference cycle loop forever.
            If ndxThat Is Nothing OrElse colDone.Exists(ndxThat) Then Exit Do
            ' Same stopping rule as the first pass: values are only spread along Identity and
            ' CrossSpeech links.
            If bStopWalk Then Exit Do
          Loop
        Case Else
          ' An unknown RefType is only logged. The function still returns True, so processing
          ' continues.
          Logging("modAdapt/OneChainAnim unknown reference type = " & strReftype & " in: " & ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]").Attributes("File").Value, True)
      End Select

      OneChainAnim = True
    Catch ex As Exception
      HandleErr("modAdapt/OneChainAnim error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      OneChainAnim = False
    End Try
  End Function

  Public Sub InitCatTrack()
    ' (Re-)initialise the tracking table on categories

    Try
      ' The schema is built only once. Later calls keep the columns and only clear the rows.
      If tblCatTrack Is Nothing Then
        ' Initialise the process tracking table
        tblCatTrack = New DataTable("CatTrack")
        tblCatTrack.Columns.Add("Category", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Type", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Period", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Location", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Example", Type.GetType("System.String"))
      Else
        tblCatTrack.Rows.Clear()
      End If

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/InitProTrack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
  Public Function HasCatTrack() As Boolean
    ' Check current number of rows in tblCatTrack table

    Try
      ' If the table was never initialised, the error is handled and the function returns False.
      HasCatTrack = tblCatTrack.Rows.Count > 0

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/HasCatTrack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Function
  Private Function AddCatTrack(ByVal strPro As String, ByVal strType As String, ByVal strPeriod As String, ByRef ndxThis As XmlNode) As Boolean
    ' Add this category to the tracking table
    ' NOTE: we do it only ONCE per strPro+strType+strPeriod

    ' Initialisations
    AddCatTrack = False
    Dim strOrgLoc As String = ""    ' Location of the specific category
    Dim strOrgText As String        ' Text to be found there
    Dim ndxRows() As DataRow
    Dim ndxThisRow As DataRow

    Try
      ' Check if we have an appropriate table
      If tblCatTrack Is Nothing Then
        ' Without a prior InitCatTrack call, no row can be added and False is returned.
        MsgBox("modAdapt/AddCatTrack: pronoun tracking has not been properly initialised...")
        Exit Function
      End If
      ' Check if this one is already in there
      ndxRows = tblCatTrack.Select("Category='" & strPro.Replace("'", "''") & "' AND " & _
                                   "Type='" & Replace(strType, "'", "''") & "' AND " & _
                                   "Period='" & Replace(strPeriod, "'", "''") & "'")
      ' Only the first node found for each Category+Type+Period keeps its example and location;
      ' later occurrences are ignored.
      If ndxRows.Length = 0 Then
        ' Get the text and the location of the CURRENT category
        strOrgText = GetOrgText(ndxThis, strOrgLoc)
        ' Add the row
        ndxThisRow = tblCatTrack.NewRow
        ndxThisRow("Category") = strPro
        ndxThisRow("Type") = strType
        ndxThisRow("Period") = strPeriod
        ndxThisRow("Location") = strOrgLoc
        ndxThisRow("Example") = strOrgText
        tblCatTrack.Rows.Add(ndxThisRow)
      End If

      AddCatTrack = True

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddCatTrack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      AddCatTrack = False
    End Try
  End Function

  Public Function CatTrackHtml(strCategory As String) As String
    ' PURPOSE:  Show table of different Categories used in this corpus, structured by [type] and [chronological period]
    Dim contRefs() As DataRow
    Dim contPro() As DataRow = Nothing
    Dim tblPro As DataTable
    Dim strReport As String
    Dim strCurrentType As String = ""
    Dim strCurrentPeriod As String = ""
    Dim ixType As Integer
    Dim ixSection As Integer = 0
    Dim bRunningPeriodTable As Boolean = False

    Try
      ' Check if there is anything in the table
      If tblCatTrack Is Nothing Then Return ""
      If tblCatTrack.Rows.Count = 0 Then Return ""
      ' Read the 'Pronoun' table
      Select Case strCategory
        ' NP reports take their descriptions from the Pronoun settings table. Every other category
        ' uses the Category table.
        Case "NP"
          tblPro = tdlSettings.Tables("Pronoun")
        Case Else
          tblPro = tdlSettings.Tables("Category")
      End Select
      ' Get a list of all the possible settings that this text may be interested in
      contRefs = tblCatTrack.Select("", "Type ASC, Period ASC, Category ASC")
      ' Start the output string
      strReport = "<html>" & strHtmlHead & "<body><h1>" & vbCrLf & "Category report</h1><p>" & vbCrLf
      strReport = strReport & "(Last) file: " & IO.Path.GetFileNameWithoutExtension(strCurrentFile) & "<p>" & vbCrLf
      strReport = strReport & "Date: " & Format(Now(), "f") & "<p>" & vbCrLf
      ' Show all rows in table 'tblCatTrack' - grouped by Type
      For ixType = 0 To contRefs.Length - 1
        With contRefs(ixType)
          If strCurrentType <> .Item("Type") Then
            If bRunningPeriodTable Then
              strReport &= "</table></div><p>" & vbCrLf
              bRunningPeriodTable = False
            End If
            ' A new type starts its own period table
            strCurrentPeriod = ""
            strCurrentType = .Item("Type")
            ixSection += 1
            strReport = strReport & "<p><h2>" & ixSection & ". " & strCurrentType & "</h2><br>" & vbCrLf
            ' Check if this gives rise to information from the 'Pronoun' table
            If tblPro IsNot Nothing Then
              contPro = tblPro.Select("Name='" & Replace(strCurrentType, "'", "''") & "'")
              If contPro.Length > 0 Then
                strReport &= contPro(0).Item("Descr") & "<br>" & vbCrLf
                If contPro(0).Item("Notes") & "" <> "" Then
                  strReport &= "<b>Note:</b><br>&nbsp;&nbsp;" & CStr(contPro(0).Item("Notes")).Replace(vbCrLf, "<br>") & "<br>" & vbCrLf
                End If
              End If
            End If
            ' When the settings table describes this type, its variants table is written and the
            ' first period table is opened here. The period is recorded so the check below does
            ' not open it a second time.
            If contPro IsNot Nothing AndAlso contPro.Length > 0 AndAlso Not bRunningPeriodTable Then
              ' Double check the types
              strReport &= "<table align='center'><tr><td>Period</td><td>Variants</td></tr>" & vbCrLf & _
                           "<tr><td>Old English</td><td>" & VernToEnglish(contPro(0).Item("OE").ToString) & "</td></tr>" & vbCrLf & _
                           "<tr><td>Middle English</td><td>" & VernToEnglish(contPro(0).Item("ME").ToString) & "</td></tr>" & vbCrLf & _
                           "<tr><td>early Modern English</td><td>" & VernToEnglish(contPro(0).Item("eModE").ToString) & "</td></tr>" & vbCrLf & _
                           "<tr><td>Modern British English</td><td>" & VernToEnglish(contPro(0).Item("MBE").ToString) & "</td></tr>" & vbCrLf & _
                           "</table>" & vbCrLf
              strCurrentPeriod = .Item("Period")
              strReport &= "<p>Period=" & strCurrentPeriod & "<br>" & vbCrLf
              strReport &= "Examples of this type and period:<br><div><table><tr><td><b>Category</b></td><td><b>Example</b></td></tr>" & vbCrLf
              bRunningPeriodTable = True
            End If
          End If
        End With
        ' Each change of period closes the open example table and starts a new one.
        If strCurrentPeriod <> contRefs(ixType).Item("Period") Then
          If bRunningPeriodTable Then
            strReport &= "</table></div>" & vbCrLf
            bRunningPeriodTable = False
          End If
          strCurrentPeriod = contRefs(ixType).Item("Period")
          strReport &= "<p>Period=" & strCurrentPeriod & "<br>" & vbCrLf
          If Not bRunningPeriodTable Then
            strReport &= "Examples of this type and period:<br><div><table><tr><td><b>Category</b></td><td><b>Example</b></td></tr>" & vbCrLf
            bRunningPeriodTable = True
          End If
        End If

        strReport &= "<tr><td>" & contRefs(ixType).Item("Category").ToString & "</td>" & _
                     "<td>" & contRefs(ixType).Item("Example").ToString & _
                              " [" & contRefs(ixType).Item("Location").ToString & "]" & _
                     "</td></tr>" & vbCrLf
      Next ixType
      If bRunningPeriodTable Then
        strReport &= "</table></div>" & vbCrLf
        bRunningPeriodTable = False
      End If
      strReport &= "</body></html>" & vbCrLf
      ' Return the result
      Return strReport

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/CatTrackHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Only the first row of dtrPro is read. strPeriod must be a column name: OE, ME, eModE or MBE.
  ''' </summary>
  Private Function VariantsHtml(ByRef dtrPro() As DataRow, ByVal strPeriod As String) As String
    ' PURPOSE:  Construct the <html> for a descriptoin of Variants in given [strPeriod]
    Dim strReport As String = ""
    Dim bRunning As Boolean = False
    Dim bShowOE As Boolean = False
    Dim bShowME As Boolean = False
    Dim bShowEMODE As Boolean = False

    Try
      If dtrPro Is Nothing Then
        ' No information found - indicate this in the report
        strReport &= "(No variant definitions for this type/period.)<br>" & vbCrLf
      ElseIf dtrPro(0)(strPeriod).ToString = "" Then
        strReport &= "(No variant definitions for this type/period.)<br>" & vbCrLf
      Else
        strReport &= "Variant definition:<br>" & _
                     "&nbsp;&nbsp;" & dtrPro(0)(strPeriod) & "<br>" & vbCrLf
        ' Add information on how this is derived from earlier periods
        Select Case strPeriod
          Case "OE"
            ' Nothing earlier to show
          Case "ME"
            bShowOE = True
          Case "eModE"
            bShowOE = True
            bShowME = True
          Case "MBE"
            bShowOE = True
            bShowME = True
            bShowEMODE = True
        End Select
        ' Do we need to show OE?
        If bShowOE AndAlso dtrPro(0)("OE").ToString <> "" Then
          strReport &= "&nbsp;&nbsp;OE: " & dtrPro(0)("OE") & "&nbsp;"
          bRunning = True
        End If
        ' Do we need to show ME?
        If bShowME AndAlso dtrPro(0)("ME").ToString <> "" Then
          strReport &= "&nbsp;&nbsp;ME: " & dtrPro(0)("ME") & "&nbsp;"
          bRunning = True
        End If
        ' Do we need to show eModE?
        If bShowEMODE AndAlso dtrPro(0)("eModE").ToString <> "" Then
          strReport &= "&nbsp;&nbsp;eModE: " & dtrPro(0)("eModE") & "&nbsp;"
          bRunning = True
        End If
        ' End off
        If bRunning Then
          strReport &= "<br>" & vbCrLf
        End If
      End If

      Return strReport

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/VariantsHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' =================== Exported routines ==================================
  Public Sub InitMissing()
    ' (Re-)initialise the tracking table on missing prounouns

    Try
      colMissing.Clear()

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/InitMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
  Public Function HasMissing() As Boolean
    ' Check current number of categories in collection

    Try
      HasMissing = colMissing.Count > 0

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/HasMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Function
  Private Sub AddMissing(ByVal strPro As String, ByVal strType As String, ByVal strPeriod As String, ByRef ndxThis As XmlNode)
    ' Add this category to the collection
    ' NOTE: each cat+type+period occurrence is only found ONCE.
    ' NOTE: also the example is ONCE
    '   Purpose: add a new missing category to the list
    '             This only occurs when a missing category is encountered
    '   Variables:   strKey:    unique key for this error...
    '                             the Category name, Type name, Period name
    '                strExample: text to be found there + type + period name

    ' Initialisations
    Dim strOrgLoc As String = ""    ' Location of the specific category
    Dim strKey As String            ' Unique key
    Dim strExample As String        ' Text to be found there

    Try
      ' Construct the unique key
      strKey = strPro & ";" & strType & ";" & strPeriod
      ' Get the text and the location of the CURRENT category
      strExample = GetOrgText(ndxThis, strOrgLoc)
      ' Add the example to the collection
      colMissing.AddUnique(strKey, strExample & " [" & strOrgLoc & "]")

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
  Public Function MissingHtml(ByVal strCategory As String) As String
    '   Purpose: show the collection as an HTML table; including a mini-map for co-indexation
    '   Variables:   strKey:    unique key for this error...
    '                             the Category name, Type name, Period name

    ' Initialisations
    Dim strReport As String
    Dim arKeyElements() As String
    Dim ixRow As Integer
    Dim ixCol As Integer

    Try
      ' Start off
      strReport = "<html>" & strHtmlHead & "<body>" & vbCrLf
      strReport &= "Report of missing " & strCategory & "s<p>" & vbCrLf
      strReport &= "(Last) file: " & IO.Path.GetFileNameWithoutExtension(strCurrentFile) & "<p>" & vbCrLf
      strReport &= "Date: " & Format(Now(), "f") & "<p>" & vbCrLf
      strReport &= "<div><table><tr><td>#</td><td>" & strCategory & "</td><td>Type</td><td>Period</td><td>Example</td></tr>" & vbCrLf
      ' Walk the collection
      For ixRow = 0 To colMissing.Count - 1
        strReport &= "<tr><td>" & ixRow + 1 & "</td>"
        ' Split key into <td> elements: [0]="category",[1]="type",[2]="period"
        arKeyElements = Split(colMissing(ixRow), ";", , vbBinaryCompare)
        For ixCol = 0 To UBound(arKeyElements, 1)
          strReport &= "<td>" & arKeyElements(ixCol) & "</td>"
        Next ixCol
        ' Add the <td> element for the example string
        strReport &= "<td>" & colMissing.Exmp(ixRow) & "</td>"
        ' Finish off this row
        strReport &= "</tr>" & vbCrLf
      Next ixRow
      ' Make sure the table is closed
      strReport &= "</table></div></body></html>" & vbCrLf
      ' Return result
      Return strReport

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  Public Function AddPeriod(ByVal strFile As String, ByVal strPeriod As String) As Boolean
    ' PURPOSE: Store information on the chronological period for [strFile]
    '          The information is given by the user
    '          because we cannot parse XML that is not well-formed.
    Dim strText As String
    Dim strFileTitle As String
    Dim intPeriod As Integer
    Dim ndxRows() As DataRow
    Dim rowPeriod As DataRow
    Dim rowFile As DataRow

    Try

      ' checks
      If strFile = "" OrElse strPeriod = "" Then Return False

      ' strFile is either an existing full path, whose title is its lower-cased file name, or a
      ' bare name without "\" that stands for the currently loaded file. A path that does not
      ' exist returns False.
      If IO.File.Exists(strFile) Then
        ' Read the XML file (other than for the current file)
        strFileTitle = LCase(IO.Path.GetFileNameWithoutExtension(strFile))
      ElseIf InStr(strFile, "\") = 0 Then
        ' Read the currently loaded file
        strFileTitle = strFile
        strFile = strCurrentFile
        If strFile <> "" AndAlso IO.File.Exists(strFile) Then
          ' Fine - this is what we want: prepare to read this file
        Else
          Return False
        End If
      Else
        Return False
      End If

      ' Read the XML file to derive some information
      strText = "Add period: reading xml file " & strFileTitle & " to derive information..."
      Status(strText, -1)
      ' Make sure that the table with period information is loaded
      If tblPeriod Is Nothing OrElse tblPeriodFile Is Nothing OrElse tblPeriod.DataSet IsNot tdlPeriods Then
        tblPeriod = tdlPeriods.Tables("Period")
        tblPeriodFile = tdlPeriods.Tables("PeriodFile")
      End If
      ' Get information on [strPeriod]
      ndxRows = tblPeriod.Select("Name='" & Replace(strPeriod, "'", "''") & "'")
      ' The period name must already exist in the Period table; it is not created here.
      If ndxRows.Length = 0 Then Return False
      rowPeriod = ndxRows(0)
      intPeriod = rowPeriod.Item("PeriodId")
      ' Check if [strFile] exists
      ndxRows = tblPeriodFile.Select("Name='" & strFileTitle.Replace("'", "''") & "'")
      ' A file that already has a row is left unchanged and True is returned. An earlier period
      ' assignment is never overwritten here.
      If ndxRows.Length = 0 Then
        ' Read xml file [strFile]
        If Not ReadXmlDoc(strFile, pdxFile, "") Then Return False
        ' Add new row
        rowFile = tblPeriodFile.NewRow
        rowFile.Item("Name") = strFileTitle
        ' Calculate natural identification of file by means of textID
        rowFile.Item("Search") = pdxFile.SelectSingleNode("//forest[string-length(@TextId)>0]").Attributes("TextId").Value
        ' Counts of main clauses (IP-MAT) and subordinate clauses (IP-SUB) in the whole file.
        rowFile.Item("IPmat") = pdxFile.SelectNodes("//eTree[starts-with(@Label,'IP-MAT')]").Count
        rowFile.Item("IPsub") = pdxFile.SelectNodes("//eTree[starts-with(@Label,'IP-SUB')]").Count
        rowFile.Item("PeriodId") = intPeriod
        rowFile.Item("FileId") = GetUniqueId(tblPeriodFile, "FileId")
        rowFile.SetParentRow(rowPeriod)
        tblPeriodFile.Rows.Add(rowFile)
        ' Writing all of this to the period file
        tdlPeriods.WriteXml(strPeriodFile)
        strText = "Saved new period information to " & strPeriodFile
        Status(strText, -1)
      End If

      AddPeriod = True

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddPeriod error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      AddPeriod = False
    End Try
  End Function
  Public Function AskUserPeriod(ByVal strFile As String, ByRef strPeriod As String) As Boolean
    ' PURPOSE: Ask the user which period belongs to the [strFile]

    Try
      ' Get information from the user
      With frmPeriod
        .FileName = strFile
        Select Case .ShowDialog()
          ' Both OK and Yes are accepted as confirmation.
          Case DialogResult.OK, DialogResult.Yes
            strPeriod = .Period
            ' strPeriod has already been set even when storing it fails. In that case the function
            ' returns its default, False.
            If Not AddPeriod(strFile, strPeriod) Then Exit Function
          Case Else
            Return False
        End Select
      End With

      ' Return results
      Return True

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AskUserPeriod error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' The texts of the tagging report made now: the file title, with "done;need" as example
  Private loc_colTagFiles As New StringColl

  ' ------------------------------------------------------------------------------------
  ' Name:   OneMorphCatFile
  ' Goal:   Count the words of one text by their tag in the Cat table of the MorphDict: one
  '           more (Freq) for each word; a tag that is not there yet gets the main category
  '           of the tag (MorphCatMain) as its Head
  ' ------------------------------------------------------------------------------------
  Public Function OneMorphCatFile(ByVal strFile As String) As Boolean
    Dim ndxForest As XmlNode = Nothing  ' Forest of the text
    Dim dtrCat() As DataRow             ' Row of the tag
    Dim dtrNew As DataRow               ' New row
    Dim strPos As String                ' Tag of the word

    Try
      If tdlMorphDict Is Nothing Then Return False
      If Not ReadXmlDoc(strFile, pdxFile, "") Then Return False
      If Not GetFirstForest(pdxFile, ndxForest) Then Return False
      Do While ndxForest IsNot Nothing
        For Each ndxWord As XmlNode In ndxForest.SelectNodes("./descendant::eTree[child::eLeaf[" & strLeafCondition_NoFW & "]]")
          strPos = GetAttrValue(ndxWord, "Label")
          dtrCat = tdlMorphDict.Tables("Cat").Select("Pos='" & strPos.Replace("'", "''") & "'")
          If dtrCat.Length > 0 Then
            dtrCat(0)("Freq") = If(IsDBNull(dtrCat(0)("Freq")), 0, dtrCat(0)("Freq")) + 1
          Else
            dtrNew = tdlMorphDict.Tables("Cat").NewRow
            dtrNew("Pos") = strPos
            dtrNew("Head") = MorphCatMain(strPos, False)
            dtrNew("Freq") = 1
            tdlMorphDict.Tables("Cat").Rows.Add(dtrNew)
          End If
        Next
        ndxForest = ndxForest.NextSibling
      Loop
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/OneMorphCatFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   OneTaggingReportFile
  ' Goal:   Check and fill the lemmas of one text (OneTaggedCheckPdx, which saves it when
  '           it changed), give its counts of words done and still needed, and keep them for
  '           the table of texts (TagReport)
  ' ------------------------------------------------------------------------------------
  Public Function OneTaggingReportFile(ByVal strFile As String, ByRef intDone As Integer, ByRef intNeed As Integer, ByVal strLabels As String, ByVal strLngAbbr As String) As Boolean
    Try
      intDone = 0 : intNeed = 0
      If Not ReadXmlDoc(strFile, pdxFile, "") Then Return False
      strCurrentFile = strFile
      pdxCurrentFile = pdxFile
      If Not OneTaggedCheckPdx(pdxFile, intDone, intNeed, strLabels, strLngAbbr) Then Return False
      loc_colTagFiles.Add(Path.GetFileNameWithoutExtension(strFile), intDone & ";" & intNeed)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/OneTaggingReportFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   OneRemainReportFile
  ' Goal:   Put the words of one text that have no lemma yet in the remains (tdlRemain):
  '           one row per form, tag and text, with its count (Freq) and its first place
  '           (forestId, eTreeId, Clause). A word remains as OneTaggedCheckPdx counts it:
  '           for OEB without a Bosworth-Toller source, else without a lemma feature set.
  '           The rows of an earlier report on the text are replaced.
  ' ------------------------------------------------------------------------------------
  Public Function OneRemainReportFile(ByVal strFile As String, ByVal strLngAbbr As String, ByVal strLabels As String) As Boolean
    Dim ndxForest As XmlNode = Nothing  ' Forest of the text
    Dim ndxWord As XmlNode              ' The eTree of a word
    Dim ndxClause As XmlNode            ' Its clause
    Dim ndlLeaves As XmlNodeList        ' The leaves of the words of a forest
    Dim dtrRemain() As DataRow          ' Row of the word
    Dim dtrNew As DataRow               ' New row
    Dim strName As String               ' Title of the text
    Dim strVern As String               ' Form of the word
    Dim strPos As String                ' Its tag
    Dim bRemains As Boolean             ' The word has no lemma yet

    Try
      If tdlRemain Is Nothing Then Return False
      If Not ReadXmlDoc(strFile, pdxFile, "") Then Return False
      strCurrentFile = strFile
      pdxCurrentFile = pdxFile
      strName = Path.GetFileNameWithoutExtension(strFile)
      For Each dtrOld As DataRow In tdlRemain.Tables("Remain").Select("File='" & strName.Replace("'", "''") & "'")
        dtrOld.Delete()
      Next
      If Not GetFirstForest(pdxFile, ndxForest) Then Return False
      Do While ndxForest IsNot Nothing
        If strLabels = "" Then
          ndlLeaves = ndxForest.SelectNodes("./descendant::eLeaf[" & strLeafCondition_NoFW & "]")
        Else
          ndlLeaves = ndxForest.SelectNodes("./descendant::eLeaf[(" & strLeafCondition_NoFW & ") and parent::eTree[tb:matches(@Label, '" & strLabels & "')]]", conTb)
        End If
        For Each ndxLeaf As XmlNode In ndlLeaves
          ndxWord = ndxLeaf.ParentNode
          If strLngAbbr = "OEB" Then
            bRemains = Not Regex.IsMatch(GetFeature(ndxWord, "M", "s"), "BT\d+")
          Else
            bRemains = (ndxWord.SelectSingleNode("./child::fs[@type='M']") Is Nothing)
          End If
          If bRemains Then
            strVern = StringOEtoTagged(LCase(GetAttrValue(ndxLeaf, "Text")), False).Replace("$", "")
            strPos = GetAttrValue(ndxWord, "Label")
            dtrRemain = tdlRemain.Tables("Remain").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") &
                                                          "' AND File='" & strName.Replace("'", "''") & "'")
            If dtrRemain.Length > 0 Then
              dtrRemain(0)("Freq") = dtrRemain(0)("Freq") + 1
            Else
              ndxClause = ndxWord.SelectSingleNode("./ancestor::eTree[starts-with(@Label,'IP')][1]")
              If ndxClause Is Nothing Then ndxClause = ndxForest
              dtrNew = tdlRemain.Tables("Remain").NewRow
              dtrNew("Vern") = strVern
              dtrNew("Pos") = strPos
              dtrNew("Freq") = 1
              dtrNew("File") = strName
              dtrNew("forestId") = GetAttrValue(ndxForest, "forestId")
              dtrNew("eTreeId") = GetAttrValue(ndxWord, "Id")
              dtrNew("Clause") = NodeText(ndxClause, True)
              tdlRemain.Tables("Remain").Rows.Add(dtrNew)
            End If
          End If
        Next
        ndxForest = ndxForest.NextSibling
      Loop
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/OneRemainReportFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   TagReport
  ' Goal:   The HTML table of the texts of the tagging report made now (OneTaggingReportFile):
  '           words done and needed, and the percentage done; the list starts anew after it
  ' ------------------------------------------------------------------------------------
  Public Function TagReport() As String
    Dim colHtml As New StringColl   ' The HTML
    Dim arCount() As String         ' Done and need of a text
    Dim intTotal As Integer         ' Words of a text
    Dim intI As Integer             ' Counter

    Try
      colHtml.Add("<h2>Texts</h2><table><tr><td>Text</td><td>Done</td><td>Need</td><td>Percentage</td></tr>")
      For intI = 0 To loc_colTagFiles.Count - 1
        arCount = Split(loc_colTagFiles.Exmp(intI), ";")
        intTotal = CInt(arCount(0)) + CInt(arCount(1))
        colHtml.Add("<tr><td>" & Net.WebUtility.HtmlEncode(loc_colTagFiles(intI)) & "</td><td align='right'>" & arCount(0) &
                    "</td><td align='right'>" & arCount(1) & "</td><td align='right'>" &
                    If(intTotal = 0, "-", Format(100 * CInt(arCount(0)) / intTotal, "0.00")) & "</td></tr>")
      Next intI
      colHtml.Add("</table>")
      loc_colTagFiles.Clear()
      Return colHtml.Text
    Catch ex As Exception
      HandleErr("modAdapt/TagReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   RemainReport
  ' Goal:   The HTML of the remains (tdlRemain): how many forms and words have no lemma
  '           yet, and a table of them by tag and form, each with its count, text, forest
  '           and clause
  ' ------------------------------------------------------------------------------------
  Public Function RemainReport() As String
    Dim colHtml As New StringColl   ' The HTML
    Dim dtrRemain() As DataRow      ' The remains
    Dim intWords As Integer = 0     ' Number of words

    Try
      If tdlRemain Is Nothing Then Return ""
      dtrRemain = tdlRemain.Tables("Remain").Select("", "Pos ASC, Vern ASC, File ASC")
      For Each dtrThis As DataRow In dtrRemain
        If IsNumeric(dtrThis("Freq")) Then intWords += CInt(dtrThis("Freq"))
      Next
      colHtml.Add("<h1>Remain report</h1><p>" & dtrRemain.Length & " forms (" & intWords & " words) have no lemma yet</p>")
      colHtml.Add("<table><tr><td>Form</td><td>POS</td><td>Freq</td><td>Text</td><td>Forest</td><td>Clause</td></tr>")
      For Each dtrThis As DataRow In dtrRemain
        colHtml.Add("<tr><td>" & Net.WebUtility.HtmlEncode(dtrThis("Vern").ToString) & "</td><td>" & Net.WebUtility.HtmlEncode(dtrThis("Pos").ToString) &
                    "</td><td align='right'>" & dtrThis("Freq").ToString & "</td><td>" & Net.WebUtility.HtmlEncode(dtrThis("File").ToString) &
                    "</td><td align='right'>" & dtrThis("forestId").ToString & "</td><td>" &
                    Net.WebUtility.HtmlEncode(VernToEnglish(dtrThis("Clause").ToString)) & "</td></tr>")
      Next
      colHtml.Add("</table>")
      Return colHtml.Text
    Catch ex As Exception
      HandleErr("modAdapt/RemainReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   TagComment
  ' Goal:   Put a remark on the alignment with the tagged OE corpus in the log box
  '           (not in the status bar, which shows the progress)
  ' ------------------------------------------------------------------------------------
  Public Sub TagComment(ByVal strMsg As String)
    Try
      Logging(strMsg, False)
    Catch ex As Exception
      HandleErr("modAdapt/TagComment error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   GetCamno
  ' Goal:   The Camno key of the TorCam table (tdlMorphTag) for the text code [strCode]:
  '           the 6 characters after "<" in a CODE leaf, e.g. "<T04300000600>" gives
  '           "T04300". The key is the code itself; a shorter code loses its closing ">".
  ' ------------------------------------------------------------------------------------
  Public Function GetCamno(ByVal strCode As String) As String
    Dim intPos As Integer

    Try
      intPos = InStr(strCode, ">")
      If intPos > 0 Then strCode = Left(strCode, intPos - 1)
      Return Trim(strCode)
    Catch ex As Exception
      HandleErr("modAdapt/GetCamno error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetPeriod
  ' Goal:   The period of the text, from the period definitions: the PeriodFile row of its
  '           file title (or of its TextId); with [bAsk], the user is asked when there is none
  '           (AskUserPeriod, which stores the answer)
  ' ------------------------------------------------------------------------------------
  Public Function GetPeriod(ByRef pdxThis As XmlDocument, ByVal bAsk As Boolean) As String
    Dim strFile As String = ""
    Dim strPeriod As String = ""
    Dim ndxRows() As DataRow

    Try
      If pdxThis Is Nothing OrElse tdlPeriods Is Nothing Then Return ""
      If pdxThis Is pdxCurrentFile Then strFile = strCurrentFile
      If strFile = "" AndAlso pdxThis.BaseURI <> "" Then strFile = New Uri(pdxThis.BaseURI).LocalPath
      ndxRows = tdlPeriods.Tables("PeriodFile").Select("Name='" & LCase(Path.GetFileNameWithoutExtension(strFile)).Replace("'", "''") & "'")
      If ndxRows.Length = 0 Then
        ndxRows = tdlPeriods.Tables("PeriodFile").Select("Search='" & GetAttrValue(pdxThis.SelectSingleNode("//forest[string-length(@TextId)>0]"), "TextId").Replace("'", "''") & "'")
      End If
      If ndxRows.Length > 0 Then
        ndxRows = tdlPeriods.Tables("Period").Select("PeriodId=" & ndxRows(0).Item("PeriodId"))
        If ndxRows.Length > 0 Then Return ndxRows(0).Item("Name").ToString
      End If
      If bAsk AndAlso strFile <> "" AndAlso AskUserPeriod(strFile, strPeriod) Then Return strPeriod
      Return ""
    Catch ex As Exception
      HandleErr("modAdapt/GetPeriod error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ChainAnimText
  ' Goal:   Animacy along the coreference chains of the open text. The chains are made
  '           anew (RefChainMake); the anchor of each, its first item, where the walk back
  '           to the antecedents starts, goes to OneChainAnim, which infers the animacy or
  '           asks for it and writes it along the chain. With [bSbjOnly] only the chains
  '           whose anchor is a subject. The dialog shows the share of the chains done.
  ' ------------------------------------------------------------------------------------
  Public Function ChainAnimText(ByVal bSbjOnly As Boolean) As Boolean
    Dim dtrChain() As DataRow
    Dim dtrItem() As DataRow
    Dim colDone As New NodeColl
    Dim intPtc As Integer
    Dim intI As Integer

    Try
      If pdxCurrentFile Is Nothing OrElse Not RefChainMake(strCurrentFile) Then Return False
      dtrChain = tdlRefChain.Tables("Chain").Select("", "ChainId ASC")
      For intI = 0 To dtrChain.Length - 1
        If bInterrupt Then Return False
        intPtc = (intI * 100) \ dtrChain.Length
        Status("Animacy of chain " & dtrChain(intI).Item("ChainId"), intPtc)
        dtrItem = tdlRefChain.Tables("Item").Select("ChainId=" & dtrChain(intI).Item("ChainId"), "ItemId ASC")
        If dtrItem.Length > 0 Then
          If Not OneChainAnim(IdToNode(dtrItem(0).Item("eTreeId")), colDone, intPtc, bSbjOnly) Then Return False
        End If
      Next intI
      Status("Animacy done for " & dtrChain.Length & " chains", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/ChainAnimText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CatTrackText
  ' Goal:   Walk the words of the open text that [strCategory] takes: for NP the pronouns
  '           (PRO*), looked up in the settings' Pronoun table, otherwise the adverbs
  '           (ADV*), looked up in its Adv-* categories. A word among the variants that a
  '           row gives for the period of the text is tracked under the row's name
  '           (AddCatTrack); any other is missing from the settings (AddMissing), under the
  '           PGN of its NP, or else the label of its phrase (NP*, ADVP*) or its own label.
  '           A text without a period is only logged.
  ' ------------------------------------------------------------------------------------
  Private Function CatTrackText(ByVal strCategory As String) As Boolean
    Dim dtrPro() As DataRow
    Dim dtrFound() As DataRow
    Dim ndxPhrase As XmlNode
    Dim strPeriod As String
    Dim strWords As String
    Dim strWord As String
    Dim strType As String

    Try
      If pdxCurrentFile Is Nothing Then Return False
      strPeriod = GetPeriod(pdxCurrentFile, True)
      If strPeriod = "" Then
        Logging("No period for " & strCurrentFile & ": its categories are left out", False)
        Return True
      End If
      If strCategory = CAT_NP Then
        dtrPro = tdlSettings.Tables("Pronoun").Select()
        strWords = "PRO*"
      Else
        dtrPro = tdlSettings.Tables("Category").Select("Name LIKE 'Adv-*'", "CatId ASC")
        strWords = "ADV*"
      End If
      For Each ndxWord As XmlNode In pdxCurrentFile.SelectNodes("//eTree[eLeaf[@Type='Vern']]")
        If DoLike(GetAttrValue(ndxWord, "Label"), strWords) Then
          strWord = LCase(GetAttrValue(ndxWord.SelectSingleNode("./eLeaf[@Type='Vern']"), "Text"))
          ndxPhrase = ndxWord.ParentNode
          strType = GetFeature(ndxPhrase, CAT_NP, "PGN")
          ' The rows that have the word for this period; the row of its own PGN goes first
          '   (OE him is 3ms, 3ns and 3p)
          dtrFound = dtrPro.Where(Function(dtrThis) DoLike(strWord, LCase(dtrThis.Item(strPeriod).ToString))) _
                           .OrderBy(Function(dtrThis) If(dtrThis.Item("Name").ToString = strType, 0, 1)).ToArray
          If dtrFound.Length > 0 Then
            If Not AddCatTrack(strWord, dtrFound(0).Item("Name").ToString, strPeriod, ndxWord) Then Return False
          Else
            If strType = "" AndAlso DoLike(GetAttrValue(ndxPhrase, "Label"), "NP*|ADVP*") Then strType = GetAttrValue(ndxPhrase, "Label")
            If strType = "" Then strType = GetAttrValue(ndxWord, "Label")
            AddMissing(strWord, strType, strPeriod, ndxWord)
          End If
        End If
      Next ndxWord
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/CatTrackText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CategoryReport
  ' Goal:   The report on [strCategory] (NP or Adverb, see CatTrackText) of the texts
  '           [arFiles], or of the open text when there are none, as one HTML page: the
  '           categories used and their variants (CatTrackHtml), then the ones missing from
  '           the settings (MissingHtml), with what the settings define for the type and
  '           period of each (VariantsHtml). "" when the walk fails.
  ' ------------------------------------------------------------------------------------
  Public Function CategoryReport(ByRef arFiles() As String, ByVal strCategory As String) As String
    Dim dtrPro() As DataRow
    Dim colTypes As New StringColl
    Dim arKey() As String
    Dim strHtml As String
    Dim strMissing As String
    Dim strVariants As String = ""
    Dim intI As Integer

    Try
      InitCatTrack()
      InitMissing()
      If arFiles Is Nothing OrElse arFiles.Length = 0 Then
        If Not CatTrackText(strCategory) Then Return ""
      Else
        For intI = 0 To arFiles.Length - 1
          If bInterrupt Then Return ""
          Status("Categories of " & Path.GetFileName(arFiles(intI)), (intI * 100) \ arFiles.Length)
          If Not LoadOneFile(arFiles(intI)) Then
            Logging("Could not open " & arFiles(intI), False)
          ElseIf Not CatTrackText(strCategory) Then
            Return ""
          End If
        Next intI
      End If
      strHtml = CatTrackHtml(strCategory)
      If strHtml = "" Then strHtml = "<html>" & strHtmlHead & "<body>No " & strCategory & " of the settings is used.<p></body></html>" & vbCrLf
      If HasMissing() Then
        For intI = 0 To colMissing.Count - 1
          ' The key is category;type;period
          arKey = Split(colMissing(intI), ";")
          If Not colTypes.Exists(arKey(1) & ";" & arKey(2)) Then
            colTypes.Add(arKey(1) & ";" & arKey(2))
            dtrPro = tdlSettings.Tables(If(strCategory = CAT_NP, "Pronoun", "Category")).Select("Name='" & arKey(1).Replace("'", "''") & "'")
            strVariants &= "<p><b>" & arKey(1) & "</b> (" & arKey(2) & "):<br>" & VariantsHtml(If(dtrPro.Length > 0, dtrPro, Nothing), arKey(2))
          End If
        Next intI
        strMissing = MissingHtml(strCategory)
        ' One page: the body of the missing report, with the variants, follows the used ones
        strHtml = Left(strHtml, InStrRev(strHtml, "</body>") - 1) & "<hr>" & vbCrLf &
                  Mid(strMissing, InStr(strMissing, "<body>") + 6).Replace("</body>", strVariants & "</body>")
      End If
      Status("Category report ready", -1)
      Return strHtml
    Catch ex As Exception
      HandleErr("modAdapt/CategoryReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

End Module

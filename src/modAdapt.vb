Imports System.IO
Imports System.IO.Path
Imports Microsoft.VisualBasic.ControlChars
Imports System.Xml

Partial Module modAdapt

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
                                        strWait = modMorph.MorphDictGenType(strPos, strLg)
                                        Select Case strWait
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
                                                If Not MorphDictAdd(strVern, strPos, strLg, arrR(0).Item("l"), arrR(0).Item("f") & "h=restr", False, -1, False) Then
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
            HandleErr("modAdapt/OneMorphPropaFile error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
            Return False
        End Try

    End Function

End Module

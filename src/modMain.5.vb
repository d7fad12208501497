#Region "Imports"
Imports System.Boolean
Imports System.IO
Imports System.Data
Imports System.Xml
#End Region

Partial Module modMain

    'Chart building

    Public Function ChartNode(ByRef ndxThis As XmlNode, ByRef dtrParent As DataRow, ByVal bDoSub As Boolean,
      ByVal bIsSubCl As Boolean) As String

        Dim ndxChild As XmlNodeList = Nothing   ' child list
        Dim dtrChild As DataRow = Nothing
        Dim strLabel As String                  ' child's label
        Dim strText As String = ""              ' child's text
        Dim strResult As String                 ' return result
        Dim clsHead As New StringColl
        Dim clsMod As New StringColl
        Dim clsTemp As New StringColl           ' temporary list of invariable labels
        Dim ii As Integer                       ' loop integer
        Dim intVerbPos As Integer = -1          ' position of basic verb
        Dim intModPos As Integer = -1           ' position of modal verb
        Dim bSubject As Boolean = False         ' subject already there

        Try
            If ndxThis Is Nothing Then Return ""
            If ndxThis.Name <> "eTree" Then Return ""

            ' For a sub-clause with a C child, the constituents before its IP are charted on this
            ' row. ndxChild is then replaced by the IP's children, so the main loop charts the
            ' IP's contents.
            If bIsSubCl AndAlso ndxThis.SelectSingleNode("./child::eTree[@Label = 'C']") IsNot Nothing Then

                ' If is sub-clause, look into conjuction
                ndxChild = ndxThis.SelectNodes("./child::eTree")
                For ii = 0 To (ndxChild.Count - 1)
                    strLabel = ndxChild(ii).Attributes("Label").Value
                    strText = VernToEnglish(NodeText(ndxChild(ii), False))
                    If strLabel = "C" Then
                        clsHead.Add("C", "")
                        AddChartConst(dtrParent, "C", strText)
                    ElseIf strLabel Like "FP*" Then
                        clsHead.Add("FP", "")
                        AddChartConst(dtrParent, "FP", strText)
                    ElseIf strLabel Like "IP*" Then
                        ' ndxChild has just been replaced, so the loop must stop at once rather
                        ' than keep indexing the new list.
                        ndxChild = ndxChild(ii).SelectNodes("./child::eTree")
                        Exit For
                    Else
                        clsHead.Add("Other[" & strLabel & "]", "")
                        AddChartConst(dtrParent, "Other[" & strLabel & "]", strText)
                    End If
                Next

            ElseIf bIsSubCl AndAlso (ndxThis.Attributes("Label").Value Like "CONJP*") Then

                ' If is conjunction clause, look at the head
                ndxChild = ndxThis.SelectNodes("./child::eTree")
                For ii = 0 To (ndxChild.Count - 1)
                    strLabel = ndxChild(ii).Attributes("Label").Value
                    strText = VernToEnglish(NodeText(ndxChild(ii), False))

                    If strLabel = "CONJ" Then
                        clsHead.Add("Conj", "")
                        AddChartConst(dtrParent, "Conj", strText)

                    ElseIf strLabel Like "IP*" Then
                        ndxChild = ndxChild(ii).SelectNodes("./child::eTree")
                        Exit For
                    Else
                        clsHead.Add("Other[" & strLabel & "]", "")
                        AddChartConst(dtrParent, "Other[" & strLabel & "]", strText)
                    End If
                Next

            Else
                ndxChild = ndxThis.SelectNodes("./child::eTree")
            End If

            For ii = 0 To (ndxChild.Count - 1)

                ' Children that contain an empty (Star) leaf add nothing to the chart.
                If ndxChild(ii).SelectSingleNode("./child::eLeaf[@Type='Star']") Is Nothing Then

                    strLabel = ndxChild(ii).Attributes("Label").Value
                    strText = VernToEnglish(NodeText(ndxChild(ii), False))

                    ' Branches are tried in order and the first match wins. The finite verb is
                    ' tested before any verb, subject labels before the generic NP*, and PP before
                    ' the AP catch-all.
                    If DoLike(strLabel, strFiniteVerb) Then
                        clsHead.Add("V1", "")
                        AddChartConst(dtrParent, "V1", strText)
                        intVerbPos = ii

                    ElseIf DoLike(strLabel, strAnyVerb) Then
                        clsHead.Add("V2", "")
                        AddChartConst(dtrParent, "V2", strText)
                        intModPos = ii

                    ElseIf DoLike(strLabel, "*NOM*|*SBJ*") AndAlso (Not strLabel Like "*PRD*") Then
                        ' subject can be "hidden"
                        If strText = "" Then strText = "___"
                        ' The first subject-like constituent becomes S, and any further one in the
                        ' same clause is charted as O1.
                        If bSubject Then
                            clsHead.Add("O1", "")
                            AddChartConst(dtrParent, "O1", strText)
                        Else
                            clsHead.Add("S", "")
                            AddChartConst(dtrParent, "S", strText)
                            bSubject = True
                        End If

                    ElseIf DoLike(strLabel, "NP*OB1*|NP*PRD*|NP-ACC*") Then
                        clsHead.Add("O1", "")
                        AddChartConst(dtrParent, "O1", strText)

                    ElseIf strLabel Like "NP*OB2*|NP-DAT*|NP-INS*" Then
                        clsHead.Add("O2", "")
                        AddChartConst(dtrParent, "O2", strText)

                    ElseIf strLabel Like "NEG" Then
                        clsHead.Add("Neg", "")
                        AddChartConst(dtrParent, "Neg", strText)

                    ElseIf strLabel Like "PP*" Then
                        ' The tb:Like function is resolved through conTb, so conTb must be
                        ' initialised before charting. A PP containing a CP child is charted as
                        ' PpCl.
                        If ndxChild(ii).SelectSingleNode("./child::eTree[tb:Like(string(@Label), 'CP*')]", conTb) Is Nothing Then
                            clsHead.Add("PP", "")
                            AddChartConst(dtrParent, "PP", strText)
                        Else
                            clsHead.Add("PpCl", "")
                            AddChartConst(dtrParent, "PpCl", strText)
                        End If

                    ElseIf DoLike(strLabel, "NP*|ADV*|PTP*|INTJ|FP|ALSO") Then
                        clsHead.Add("AP", "")
                        AddChartConst(dtrParent, "AP", strText)

                    ElseIf strLabel Like "*PRN*" Then
                        clsHead.Add("Appos", "")
                        AddChartConst(dtrParent, "Appos", strText)

                    ElseIf DoLike(strLabel, "CONJ|CONJ-*") Then
                        clsHead.Add("Conj", "")
                        AddChartConst(dtrParent, "Conj", strText)

                    ElseIf strLabel Like "ADJP*" Then
                        clsHead.Add("AdjP", "")
                        AddChartConst(dtrParent, "AdjP", strText)
                        ' ADJP takes the V2 position only when no non-finite verb has been seen
                        ' earlier in the clause.
                        If intModPos < 0 Then intModPos = ii

                    ElseIf DoLike(strLabel, "CP-REL*|CP-CLF*") Then
                        clsHead.Add("RC", "")
                        AddChartConst(dtrParent, "RC", strText)

                    ElseIf DoLike(strLabel, "IP-MAT*|CP-THT*|CP-CAR*|CP-EXL*|CONJP*") Then
                        'complement clause, that is, "subordinate"

                        If bDoSub Then
                            ' IP-MAT and CONJP always get their own Sub clause row. Other
                            ' complement labels get one only when IsSubClause finds an overt
                            ' complementizer; otherwise they stay a single SubCl cell.
                            If IsSubClause(ndxChild(ii)) OrElse DoLike(strLabel, "IP-MAT*|CONJP*") Then
                                dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                                ' Sub-clause rows share the parent's LocId, so all rows of one
                                ' sentence stay linked to the same location.
                                dtrChild("LocId") = dtrParent("LocId")
                                dtrChild("Type") = "Sub"
                                dtrChild("Eng") = ""
                                dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                                ' Only complement clauses recurse with bIsSubCl True, so their
                                ' conjunction or complementizer is looked into. The adverbial,
                                ' infinitive and question branches pass False.
                                clsHead.Add("SubCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, True) & "]", "")
                            Else
                                clsHead.Add("SubCl", "")
                                AddChartConst(dtrParent, "SubCl", strText)
                            End If
                        Else
                            clsHead.Add("SubCl", "")
                            AddChartConst(dtrParent, "SubCl", strText)
                        End If

                    ElseIf DoLike(strLabel, "CP-ADV*|IP-PPL*") Then
                        'adverbial clause
                        If bDoSub Then
                            dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            dtrChild("LocId") = dtrParent("LocId")
                            dtrChild("Type") = "Sub"
                            dtrChild("Eng") = ""
                            dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                            clsHead.Add("AdvCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, False) & "]", "")
                        Else
                            clsHead.Add("AdvCl", "")
                            AddChartConst(dtrParent, "AdvCl", strText)
                        End If

                    ElseIf strLabel Like "CP-INF*|IP-INF*" Then
                        'infinitive clause
                        If bDoSub Then
                            dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            dtrChild("LocId") = dtrParent("LocId")
                            dtrChild("Type") = "Sub"
                            dtrChild("Eng") = ""
                            dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                            clsHead.Add("InfCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, False) & "]", "")
                        Else
                            clsHead.Add("InfCl", "")
                            AddChartConst(dtrParent, "InfCl", strText)
                        End If

                    ElseIf strLabel Like "CP-QUE*" Then
                        'question clause
                        If bDoSub Then
                            dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            dtrChild("LocId") = dtrParent("LocId")
                            dtrChild("Type") = "Sub"
                            dtrChild("Eng") = ""
                            dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                            clsHead.Add("WhCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, False) & "]", "")
                        Else
                            clsHead.Add("WhCl", "")
                            AddChartConst(dtrParent, "WhCl", strText)
                        End If

                    ElseIf DoLike(strLabel, ",|.|'|:|;|[?]|!|CODE|E_S|""") Then
                        ' Punctuation and code labels are dropped; the assignment leaves strLabel
                        ' unchanged.
                        strLabel = strLabel

                    Else
                        ' unrecognized label
                        clsHead.Add("Other[" & strLabel & "]", "")
                        AddChartConst(dtrParent, "Other[" & strLabel & "]", strText)
                    End If
                End If
            Next

            If intVerbPos >= 0 AndAlso intModPos >= 0 Then
                Select Case intVerbPos
                    Case 0
                    Case 1
                    Case 2
                End Select

            ElseIf intVerbPos >= 0 Then
                Select Case intVerbPos
                    Case 0
                    Case 1
                    Case 2
                End Select

            ElseIf intModPos >= 0 Then
                Select Case intModPos
                    Case 0
                    Case 1
                    Case 2
                End Select

            Else
                clsMod.Add("", "")
            End If

            ' Children are joined with spaces. A bracket opens before the finite verb's entry and
            ' closes after the V2/AdjP entry. For children S, V1, V2, O1 this gives "S [V1 V2]
            ' O1". Positions are child indices, and the first entry never gets a bracket.
            If clsHead.Count() > 0 Then
                strResult = clsHead.Item(0)
                For ii = 1 To clsHead.Count() - 1
                    If ii = intVerbPos Then
                        strResult &= " [" & clsHead.Item(ii)
                    ElseIf ii = intModPos Then
                        strResult &= " " & clsHead.Item(ii) & "]"
                    Else
                        strResult &= " " & clsHead.Item(ii)
                    End If
                Next
            Else
                strResult = ""
            End If

            Return strResult

        Catch ex As Exception
            HandleErr("modMain/ChartNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    Private Function IsSubClause(ByRef ndxThis As XmlNode) As Boolean

        Try
            If ndxThis Is Nothing Then Return False

            ' Returns True only when a C child exists and no C child holds an empty complementizer
            ' leaf with Text '0'.
            If ndxThis.SelectSingleNode("./child::eTree[@Label = 'C']") IsNot Nothing Then
                If ndxThis.SelectSingleNode("./child::eTree[@Label = 'C' and child::eLeaf[@Text = '0']]") Is Nothing Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False

        Catch ex As Exception
            HandleErr("modMain/IsSubClause error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function AddTransLang(ByVal strLang As String, ByRef bChanges As Boolean) As Boolean
        Dim ndxForest As XmlNode = Nothing
        Dim intNum As Integer
        Dim intTot, intPercent As Integer
        Dim intAdded As Integer = 0

        Try
            If pdxCurrentFile Is Nothing Then
                Logging("AddTransLang: no file loaded", True)
                Return False
            End If

            ' load first forest
            If Not GetFirstForest(pdxCurrentFile, ndxForest) Then
                Logging("AddTransLang error: cannot find first line", True)
                ' Exit Try skips the Return statements, so the function ends with its default
                ' value False.
                Exit Try
            End If
            ' intTot counts every child of the parent, the forest included, so it is at least 1.
            ' The percentage can stay below 100 when non-forest siblings exist.
            intTot = ndxForest.ParentNode.ChildNodes.Count

            SetXmlDocument(pdxCurrentFile, "")
            intNum = 1

            While Not (ndxForest Is Nothing)
                intPercent = (intNum * 100) \ intTot
                Status("Adding language " & intPercent & "%", intPercent)
                ' Only forests without a seg in strLang get a new div, so running this twice for
                ' one language adds nothing the second time.
                If ndxForest.SelectSingleNode("./div[@lang='" & strLang & "']/seg") Is Nothing Then
                    AddXmlChild(ndxForest, "div", "lang", strLang, "attribute", "seg", "", "child")
                    intAdded += 1
                End If

                ndxForest = ndxForest.SelectSingleNode("./following-sibling::forest")
                intNum += 1
            End While

            ' bChanges is only ever set to True here. A True passed in by the caller is kept.
            If intAdded > 0 Then bChanges = True
            Return True

        Catch ex As Exception
            HandleErr("modMain/AddTransLang error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Sub ViewFileContent(ByVal strLang As String, Optional strGloss As String = "")

        Dim intNum As Integer
        Dim intPercent As Integer
        Dim intTot As Integer
        Dim ndxForest As XmlNode = Nothing
        Dim intSection As Integer = 0
        Dim strLoc As String = ""
        Dim strText As String = ""
        Dim strGl As String = ""
        Dim strFile As String = ""
        Dim strBody As String = ""
        Dim clsReport As New StringColl

        Try
            ' The output is written beside the current file as name-lang.html, and an existing
            ' file of that name is replaced.
            strFile = IO.Path.GetDirectoryName(strCurrentFile) & "\" &
                IO.Path.GetFileNameWithoutExtension(strCurrentFile) & "-" & strLang & ".html"

            ' load first forest
            If Not GetFirstForest(pdxCurrentFile, ndxForest) Then
                Status("ViewFile error: cannot find first line", -1)
                Exit Sub
            End If
            intTot = ndxForest.ParentNode.ChildNodes.Count

            'set up file
            clsReport.Add("<html><body>", "")

            ' The column prompt appears only when a gloss language is given. Answering No still
            ' shows the gloss inline in parentheses.
            If strGloss = "" OrElse MsgBox("View gloss in column?", vbYesNo) = vbNo Then

                'without gloss column
                intNum = 1
                While Not ndxForest Is Nothing
                    intPercent = (intNum * 100) \ intTot
                    Status("Loading " & strFile & " " & intPercent & "%", intPercent)

                    ' process this forest
                    If Not GetForestLoc(ndxForest, strLoc) Then
                        Status("ViewFile error: cannot find location of line " & intNum, -1)
                        Exit Sub
                    End If

                    ' location, if a section, new paragraph if sub section
                    If Not ndxForest.Attributes("Section") Is Nothing Then
                        intSection += 1
                        clsReport.Add("<p> --- Section " & intSection & " --- <p>", "")

                    ElseIf Not ndxForest.Attributes("Para") Is Nothing Then
                        clsReport.Add("<p></p>", "")
                    End If

                    ' OK, now print line
                    strText = GetSeg(ndxForest, strLang)
                    If strGloss = "" Then
                        clsReport.Add("<font color='blue' size='1'>[" & strLoc & "] </font>" & strText & " ", "")
                    Else
                        strGl = GetSeg(ndxForest, strGloss)
                        clsReport.Add("<font color='blue' size='1'>[" & strLoc & "] </font>" & strText & " <i>(" & strGl & ")</i> ", "")
                    End If

                    ' NextSibling takes any following node. A non-forest node makes GetForestLoc
                    ' fail, which ends the export with a status message and no file written.
                    ndxForest = ndxForest.NextSibling
                    intNum += 1
                End While
            Else

                'with gloss in column
                clsReport.Add("<table><tr><td>#</td><td><b>Org</b></td><td><b>" & strGloss & "</b></td></tr>", "")

                ' The table layout ignores Section and Para markers and labels each row with
                ' forestId.
                intNum = 1
                While Not ndxForest Is Nothing
                    intPercent = (intNum * 100) \ intTot
                    Status("Loading " & strFile & " " & intPercent & "%", intPercent)

                    ' process this forest
                    If Not GetForestLoc(ndxForest, strLoc) Then
                        Status("ViewFile error: cannot find location of line " & intNum, -1)
                        Exit Sub
                    End If

                    ' OK, now print line
                    strText = GetSeg(ndxForest, strLang)
                    strGl = GetSeg(ndxForest, strGloss)
                    clsReport.Add("<tr><td align='top'>" & ndxForest.Attributes("forestId").Value & "</td><td align='top'>" &
                        strText & "</td><td align='top'>" & strGl & "</td></tr>", "")

                    ndxForest = ndxForest.NextSibling
                    intNum += 1
                End While

                clsReport.Add("</table>", "")
            End If

            clsReport.Add("</body></html>", "")
            strBody = clsReport.Text
            ' Encoding.UTF8 makes WriteAllText write a byte-order mark before the HTML.
            System.IO.File.WriteAllText(strFile, strBody, System.Text.Encoding.UTF8)

            frmMain.wbReport.DocumentText = strBody
            Status("File has been saved: " & strFile, -1)
        Catch ex As Exception
            HandleErr("modViewer/ViewLineLoad error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            bInit = False
        End Try
    End Sub

    Public Function GetForestLoc(ByRef ndxThis As XmlNode, ByRef strLoc As String) As Boolean

        Try
            If ndxThis Is Nothing Then Return False
            If ndxThis.Name <> "forest" Then Return False

            ' A forest without a Location attribute throws here and is reported through HandleErr,
            ' so the result is False.
            strLoc = ndxThis.Attributes("Location").Value
            Return True

        Catch ex As Exception
            HandleErr("modMain/GetForestLoc error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function GetSeg(ByRef ndThis As XmlNode, ByVal strLang As String) As String
        Dim ndxSeg As XmlNode

        Try
            If ndThis Is Nothing Then Return ""

            ndxSeg = ndThis.SelectSingleNode("./div[@lang='" & strLang & "']/seg")
            If ndxSeg Is Nothing Then Return ""

            Return ndxSeg.InnerText
        Catch ex As Exception
            HandleErr("modParse/GetSeg error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    Public Function LineToSection(ByVal intLine As Integer) As Integer

        Try
            If intLine < 0 Then Return 0
            If pdxSection Is Nothing Then Return 0
            If pdxSection.Count = 0 Then Return 0

            For intI As Integer = 0 To pdxSection.Count - 1
                ' forestId is a string compared with an Integer, so the comparison is numeric. The
                ' result is the last section whose forestId is not above intLine. For ids 1, 40,
                ' 90 and intLine 39 the result is 0. Below the first id the result is -1.
                If pdxSection(intI).Attributes("forestId").Value > intLine Then
                    Return intI - 1
                End If
            Next
            Return pdxSection.Count - 1

        Catch ex As Exception
            HandleErr("modParse/LineToSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return 0
        End Try
    End Function

    Public Function GotoSection(ByVal intSection As Integer) As Boolean

        Try
            If intSection < 0 OrElse intSection > pdxSection.Count - 1 Then Return False

            intCurrentSection = intSection
            ' forestId is one-based and intSectFirst is a zero-based index into pdxList, hence the
            ' - 1. pdxSection must be set; when it is Nothing, the exception path returns False.
            intSectFirst = CInt(pdxSection(intSection).Attributes("forestId").Value - 1)
            If intSection = pdxSection.Count - 1 Then
                intSectLast = pdxList.Count - 1
                ' If the last section starts past the end of pdxList, this falls back to a
                ' one-line section at index 0.
                If intSectLast < intSectFirst Then
                    intSectFirst = 0
                    intSectLast = 0
                    intSectSize = 1
                Else
                    intSectSize = intSectLast - intSectFirst + 1
                End If
            Else
                ' For a section that is not the last, intSectLast is the first index of the next
                ' section, so intSectSize = last - first. For ids 1 and 40 that gives first 0,
                ' last 39 and size 39, covering 0..38. In the last section intSectLast is
                ' inclusive instead. intSectSize is the line count in both cases.
                intSectLast = CInt(pdxSection(intSection + 1).Attributes("forestId").Value - 1)
                intSectSize = intSectLast - intSectFirst
            End If
            Return True

        Catch ex As Exception
            HandleErr("modMain/GotoSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function ShowSection(ByRef rtbThis As RichTextBox, ByVal intSection As Integer) As Boolean
        Dim strLine As String                   ' text of one line
        Dim strLoc As String                    ' location of one line
        Dim intI, intJ, intPercent As Integer   ' loop integers
        Dim clsText As New StringColl
        Dim ndxList As XmlNodeList
        Dim ndxForest As XmlNode

        Try
            ' bSection blocks re-entry: Application.DoEvents below lets UI events run mid-load,
            ' and a second call must not rebuild the box underneath the first. The error path and
            ' the two failed-lookup paths reset it before returning.
            If bSection OrElse rtbThis Is Nothing Then Return False
            bSection = True

            If pdxSection Is Nothing Then
                frmMain.SectionText("Section " & (intSection + 1))
            Else
                frmMain.SectionText("Section " & (intSection + 1) & "/" & pdxSection.Count)
            End If

            If Not GotoSection(intSection) Then
                bSection = False
                Return False
            End If

            ' The box stays hidden while its text and colours are rebuilt.
            rtbThis.Visible = False
            clsText.Clear()
            ' arLeft(i) is the character offset where line i starts in the box, so it needs
            ' intSectSize + 1 slots. The +1 per line counts one line-break character. For lines
            ' "ab" and "cde" the offsets are 0, 3, 7.
            ReDim arLeft(intSectSize)
            arLeft(0) = 0

            ' Both passes run over section-relative positions 0 to intSectSize - 1.
            For intI = 0 To intSectSize - 1
                If intI = intSectSize Then Stop
                intPercent = (100 * intI) \ intSectSize
                Status("Reading section " & intSection & " " & intPercent & "%", intPercent)
                Application.DoEvents()

                ndxForest = GetForest(intI)
                If ndxForest Is Nothing Then
                    bSection = False
                    Return False
                End If

                With ndxForest
                    ' Lines with no Location are shown as "(code)" rather than as text.
                    If .Attributes("Location") Is Nothing OrElse .Attributes("Location").Value = "" Then
                        strLine = "(code)"
                        If .ChildNodes.Count > 0 Then
                            If .FirstChild.FirstChild.Name = "eLeaf" Then
                            End If
                        End If
                    Else
                        strLoc = .Attributes("Location").Value
                        strLine = ForestText(ndxForest, "org")
                    End If

                    clsText.Add(strLine, "")
                    If intI < intSectSize Then
                        arLeft(intI + 1) = arLeft(intI) + 1 + Len(strLine)
                    End If
                End With
            Next

            ' All text is placed in the box before the colouring pass, because the highlight
            ' helpers work on text already present.
            rtbThis.Clear()
            rtbThis.SelectionColor = Color.Black
            rtbThis.Text = clsText.Text
            rtbThis.Font = New Font(rtbThis.Font, FontStyle.Regular)
            rtbThis.SelectionFont = rtbThis.Font

            For intI = 0 To intSectSize - 1
                intPercent = (100 * intI) \ intSectSize
                Status("Processing coreference " & intPercent & "%", intPercent)
                Application.DoEvents()

                ndxForest = GetForest(intI)
                If ndxForest Is Nothing Then
                    bSection = False
                    Return False
                End If

                ndxList = ndxForest.SelectNodes("./descendant::fs[@type='coref']")
                If ndxList IsNot Nothing AndAlso ndxList.Count > 0 Then
                    For intJ = 0 To ndxList.Count - 1
                        ShowOneCoref(rtbThis, ndxList(intJ).ParentNode)
                    Next
                End If

                ndxList = ndxForest.SelectNodes("./descendant::eTree[@Label='FW']")
                If ndxList IsNot Nothing AndAlso ndxList.Count > 0 Then
                    For intJ = 0 To ndxList.Count - 1
                        ShowOneEtree(rtbThis, ndxList(intJ), Color.DarkGray)
                    Next
                End If

                ndxList = ndxForest.SelectNodes("./descendant::eTree[@Label='META']")
                rtbThis.BackColor = Color.White
                If ndxList IsNot Nothing AndAlso ndxList.Count > 0 Then
                    For intJ = 0 To ndxList.Count - 1
                        ' META nodes are drawn in white on the white background.
                        ShowOneEtree(rtbThis, ndxList(intJ), Color.White)
                    Next
                End If

                If ndxForest.Attributes("Section") Is Nothing Then
                    LineItalic(rtbThis, intI, False)
                    If ndxForest.Attributes("Para") IsNot Nothing Then
                        rtbThis.SelectionIndent = 0
                    Else
                        rtbThis.SelectionIndent = 0
                    End If
                Else
                    ' Lines that start a section are shown in italics.
                    LineItalic(rtbThis, intI, True)
                End If
            Next

            rtbThis.SelectionStart = 0
            rtbThis.SelectionLength = 0
            Status("Section has been read", -1)
            rtbThis.Visible = True
            bSection = False
            Return True

        Catch ex As Exception
            HandleErr("modMain/ShowSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            rtbThis.Visible = True
            bSection = False
            Return False
        End Try
    End Function

    Public Function ForestText(ByRef ndxForest As XmlNode, Optional ByVal strLanguage As String = "org") As String
        Dim strText As String
        Dim ndxSeg As XmlNode

        Try
            If ndxForest Is Nothing Then Return ""

            ndxSeg = ndxForest.SelectSingleNode("./div[@lang='" & strLanguage & "']/seg")
            If ndxSeg IsNot Nothing Then
                strText = ndxSeg.InnerText
            Else
                ' A missing seg gives "(empty line)" here, whereas GetSeg returns "" for the same
                ' case.
                strText = "(empty line)"
            End If
            Return strText

        Catch ex As Exception
            HandleErr("modMain/ForestText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

End Module

Imports System.Xml
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.Data
Imports System.Data.OleDb


Partial Module modMain

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetForestNode
    '
    ' PURPOSE:  Get the XML node for the current forest.
    '
    ' INPUT:    ndxThis - current XML node
    '           ndxForest - the forest top node
    ' RETURNS:  True for success, False if not done
    '---------------------------------------------------------------------------------------
    '
    Public Function GetForestNode(ByRef ndxThis As XmlNode, ByRef ndxForest As XmlNode) As Boolean
        Dim blnFound As Boolean = False

        Try
            If ndxThis Is Nothing Then Return False

            ' The search starts at the node itself, so a forest node finds itself. On True,
            ' ndxForest holds the nearest forest at or above ndxThis.
            ndxForest = ndxThis
            blnFound = (ndxForest.Name = "forest")

            While ndxForest IsNot Nothing AndAlso Not blnFound
                ndxForest = ndxForest.ParentNode
                blnFound = (ndxForest.Name = "forest")
            End While

            Return blnFound
        Catch ex As Exception
            HandleErr("modMain/GetForestNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' GetForestNode

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetOrgText
    '
    ' PURPOSE:  Get the original sentence (no edits) from eTree[@Label = 'CODE'].
    '           Also returns the location string in strLoc.
    '
    ' INPUT:    ndxThis - current XML node
    ' RETURNS:  source text
    '---------------------------------------------------------------------------------------
    '
    Public Function GetOrgText(ByRef ndxThis As XmlNode,
                               ByRef strLoc As String) As String
        Dim ndxForest As XmlNode = Nothing

        Try
            If GetForestNode(ndxThis, ndxForest) Then
                ' strLoc becomes TextId and Location joined by a comma. Without a forest, both the
                ' result and strLoc are "".
                strLoc = ndxForest.Attributes("TextId").Value & "," &
                         ndxForest.Attributes("Location").Value
                Return ForestText(ndxForest, "org")
            Else
                strLoc = ""
                Return ""
            End If
        Catch ex As Exception
            HandleErr("modMain/GetOrgText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' GetOrgText

    '---------------------------------------------------------------------------------------
    ' FUNCTION: ShowOneCoref
    '
    ' PURPOSE:  Show given coref in rtfThis text box. ndxEtree is an eTree with
    '           attributes from and to.
    '
    ' INPUT:    rtfThis - text box
    '           ndxEtree - XML node
    ' RETURNS:  True for success, False if not done
    '---------------------------------------------------------------------------------------
    '
    Public Function ShowOneCoref(ByRef rtfThis As RichTextBox,
                                 ByRef ndxEtree As XmlNode) As Boolean
        Dim strCoref As String
        Dim intLine As Integer
        Dim intFrom As Integer
        Dim intTo As Integer
        Dim intToRestore As Integer
        Dim intLenRestore As Integer

        Try
            If rtfThis Is Nothing OrElse ndxEtree Is Nothing Then Return False

            strCoref = CorefAttr(ndxEtree, "RefType")
            With ndxEtree
                intFrom = .Attributes("from").Value
                intTo = .Attributes("to").Value
                ' Only spans with to greater than from are coloured. A one-character span, where
                ' to equals from, is left as it is, yet the function still returns True.
                If intTo > intFrom Then
                    ' The forest's forestId minus intSectFirst gives the line within the shown
                    ' section, and arLeft is indexed one below that line.
                    intLine = .SelectSingleNode("./ancestor::forest[1]").Attributes("forestId").Value - intSectFirst
                    ' bColoring is True only while the selection is moved for colouring.
                    bColoring = True
                    With rtfThis
                        ' The user's selection is saved here and put back after colouring, so the
                        ' caret does not move.
                        intToRestore = .SelectionStart
                        intLenRestore = .SelectionLength
                        If intLine >= arLeft.Length Then
                            Logging("Unable to show the coref", True)
                            Return False
                        Else
                            ' from and to are 1-based character offsets within the line. With
                            ' arLeft(0) = 0, from = 3 and to = 5, the selection starts at 2 with
                            ' length 3.
                            .SelectionStart = arLeft(intLine - 1) + intFrom - 1
                        End If

                        .SelectionLength = intTo - intFrom + 1
                        .SelectionColor = GetRefColor(strCoref)
                        .SelectionStart = intToRestore
                        .SelectionLength = intLenRestore
                    End With
                End If
                bColoring = False
            End With

            Return True
        Catch ex As Exception
            HandleErr("modMain/ShowOneCoref error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' ShowOneCoref

    '---------------------------------------------------------------------------------------
    ' FUNCTION: ShowOneEtree
    '
    ' PURPOSE:  Show given node in rtfThis text box. ndxEtree is an eTree with
    '           attributes from and to. These values are converted to text box positions.
    '
    ' INPUT:    rtfThis - text box
    '           ndxEtree - XML node
    '           colThis - color to use
    ' RETURNS:  True if the node has no position, False otherwise
    '---------------------------------------------------------------------------------------
    '
    Public Function ShowOneEtree(ByRef rtfThis As RichTextBox,
                                 ByRef ndxEtree As XmlNode,
                                 colThis As Color) As Boolean
        Dim intLine As Integer
        Dim intFrom As Integer
        Dim intTo As Integer
        Dim fntNormal As New Font(rtfThis.Font, FontStyle.Regular)
        Dim fntBold As New Font(rtfThis.Font, FontStyle.Bold)

        Try
            If rtfThis Is Nothing OrElse ndxEtree Is Nothing Then Return False

            With ndxEtree
                ' A node without from or to has no position in the text, and True reports that. A
                ' node that does get coloured falls through to the default False.
                If .Attributes("from") Is Nothing OrElse .Attributes("to") Is Nothing Then
                    Return True
                End If

                intFrom = .Attributes("from").Value
                intTo = .Attributes("to").Value

                ' Get internal line numbers
                intLine = .SelectSingleNode("./ancestor::forest[1]").Attributes("forestId").Value - intSectFirst

                ' Unlike ShowOneCoref, the selection is left on the coloured span.
                With rtfThis
                    .SelectionStart = arLeft(intLine - 1) + intFrom - 1
                    .SelectionLength = intTo - intFrom + 1
                    ' White is taken as a request for highlighting: dark blue text on light yellow
                    ' instead of a white foreground.
                    If colThis = Color.White Then
                        .SelectionColor = Color.DarkBlue
                        .SelectionBackColor = Color.LightYellow
                    Else
                        .SelectionColor = colThis
                    End If
                End With
            End With
        Catch ex As Exception
            HandleErr("modMain/ShowOneEtree error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' ShowOneEtree

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetRefColor
    '
    ' PURPOSE:  Get the color associated with a REFTYPE.
    '
    ' INPUT:    strName - name of REFTYPE
    ' RETURNS:  color
    '---------------------------------------------------------------------------------------
    '
    Public Function GetRefColor(strName As String) As Color
        Dim strColor As String
        Dim dtrCur() As DataRow

        Try
            ' An empty type gives Black and a name not found in tblRefType gives Purple. Otherwise
            ' the row's Color column is read as a color name.
            If strName = "" Then
                strColor = "Black"
            Else
                ' Single quotes are doubled so that a name containing one stays inside the quoted
                ' literal of the DataTable filter.
                dtrCur = tblRefType.Select("Name='" & strName.Replace("'", "''") & "'")
                If dtrCur Is Nothing OrElse dtrCur.Length = 0 Then
                    strColor = "Purple"
                Else
                    strColor = dtrCur(0)("Color")
                End If
            End If

            Return Color.FromName(strColor)
        Catch ex As Exception
            HandleErr("modMain/GetRefColor error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return Color.Black
        End Try
    End Function   ' GetRefColor

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetPde
    '
    ' PURPOSE:  get pde sentence associated with the forest currently shown in frmDoc.rtfPdx
    '
    ' INPUT:    intLine - internal line number
    ' RETURNS:  pde sentence
    '---------------------------------------------------------------------------------------
    '
    Public Function GetPde(intLine As Integer) As String
        Try
            ' intLine counts from 0 within the shown section, and its node sits at intLine +
            ' intSectFirst in pdxList. A line outside the section gives "".
            If intLine < 0 OrElse intLine >= intSectSize Then Return ""
            ' Only the seg under the div whose lang equals strCurrentTransLang is read.
            Return pdxList(intLine + intSectFirst).SelectSingleNode("./" &
                     "div[@lang='" & strCurrentTransLang & "']/seg").InnerText
        Catch ex As Exception
            HandleErr("modMain/GetPde error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' GetPde

    '---------------------------------------------------------------------------------------
    ' FUNCTION: SetPde
    '
    ' PURPOSE:  set pde sentence in pdxList. pdxList ends at seg
    '
    ' INPUT:    intLine - internal line number
    '           strPde - sentence
    ' RETURNS:  nothing
    '---------------------------------------------------------------------------------------
    '
    Public Sub SetPde(intLine As Integer,
                      strPde As String)
        Try
            ' The same range rule as in GetPde applies, and a line out of range changes nothing.
            If intLine < 0 OrElse intLine >= intSectSize Then Exit Sub
            pdxList(intLine + intSectFirst).SelectSingleNode("./" &
            "div[@lang='" & strCurrentTransLang & "']/seg").InnerText = strPde
        Catch ex As Exception
            HandleErr("modMain/SetPde error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
        End Try
    End Sub   ' SetPde

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetRtfLineNumber
    '
    ' PURPOSE:  get lne number for position in form
    '
    ' INPUT:    rtfThis - relevant box
    '           intPos - position
    ' RETURNS:  True for succes, False for failure
    '---------------------------------------------------------------------------------------
    '
    Public Function GetRtfLineNumber(ByRef rtfThis As RichTextBox,
                                     intPos As Integer,
                                     ByRef intLineNum As Integer
                                     ) As Boolean
        Try
            If intPos < 0 Then Return False
            If arLeft Is Nothing Then
                Return False
            ElseIf intPos = 0 Then
                intLineNum = 0
            Else
                intLineNum = modEditor.GetSectionLineNum(intPos, 0, UBound(arLeft))
            End If

            Return True
        Catch ex As Exception
            HandleErr("modMain/GetRtfPosition error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' GetRtfLineNumber

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetRtfPosition
    '
    ' PURPOSE:  get line and character number for current position in form
    '
    ' INPUT:    intPos - position
    '           intLineNum - line number
    '           intCharNum - character number
    '           intMyLeft - start of line
    ' RETURNS:  True for succes, False for failure
    '---------------------------------------------------------------------------------------
    '
    Public Function GetRtfPosition(intPos As Integer,
                                   ByRef intLineNum As Integer,
                                   ByRef intCharNum As Integer,
                                   ByRef intMyLeft As Integer) As Boolean
        Try
            If intPos < 0 Then
                Return False
            ElseIf intPos = 0 Then
                ' At position 0, intMyLeft is not set and keeps the caller's value.
                intLineNum = 0
                intCharNum = 0
            Else
                intLineNum = modEditor.GetSectionLineNum(intPos, 0, UBound(arLeft))
                intMyLeft = arLeft(intLineNum)
                ' intCharNum is the offset from the start of the line: with arLeft(2) = 40 and
                ' position 47 it is 7.
                intCharNum = intPos - intMyLeft
            End If

            Return True
        Catch ex As Exception
            HandleErr("modMain/GetRtfPosition error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' GetRtfPosition

    '---------------------------------------------------------------------------------------
    ' FUNCTION: IsStarred
    '
    ' PURPOSE:  Check whether the first eLeaf child of the given node has Type="Star".
    '
    ' INPUT:    ndxThis - current XML node
    ' RETURNS:  True if set, False if not done
    '---------------------------------------------------------------------------------------
    '
    Public Function IsStarred(ByRef ndxThis As XmlNode) As Boolean
        Dim ndxNod As XmlNode

        Try
            If ndxThis Is Nothing Then Return False

            ' Look up node
            ndxNod = ndxThis.FirstChild
            ' Only direct children are scanned, and only the first eLeaf counts. A node without an
            ' eLeaf child is not starred.
            Do While ndxNod IsNot Nothing
                If ndxNod.Name = "eLeaf" Then Exit Do
                ndxNod = ndxNod.NextSibling
            Loop

            If ndxNod Is Nothing Then Return False
            Return (ndxNod.Attributes("Type").Value = "Star")
        Catch ex As Exception
            HandleErr("modMain/IsStarred error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' IsStarred

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LeafText
    '
    ' PURPOSE:  get content of first eLeaf child
    '
    ' INPUT:    ndxThis - start node
    ' RETURNS:  content or "" if none
    '---------------------------------------------------------------------------------------
    '
    Public Function LeafText(ByRef ndxThis As XmlNode) As String
        Dim ndxNod As XmlNode

        Try
            If ndxThis Is Nothing Then Return ""

            ' Only a direct eLeaf child counts, not leaves further down.
            ndxNod = ndxThis.SelectSingleNode("./child::eLeaf[1]")

            If ndxNod Is Nothing Then
                Return ""
            Else
                Return ndxNod.Attributes("Text").Value
            End If
        Catch ex As Exception
            HandleErr("modMain/LeafText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' LeafText

    '---------------------------------------------------------------------------------------
    ' FUNCTION: IsPPfirst
    '
    ' PURPOSE:  check whether preposition is meant
    '
    ' INPUT:    ndxThis - top node
    ' RETURNS:  True of yes, False if not
    '---------------------------------------------------------------------------------------
    '
    Public Function IsPPfirst(ByRef ndxThis As XmlNode) As Boolean
        Try
            If ndxThis Is Nothing Then Return False
            If ndxThis.Name <> "eTree" Then Return False
            ' True only for an NP whose parent is a PP with a P child, whose grandparent is IP-MAT
            ' but not IP-MAT=..., and where the PP is the first child of the grandparent that the
            ' CONJ|CODE|META* filter lets through.
            If Not DoLike(ndxThis.Attributes("Label").Value,
                          "NP*") Then Return False

            ' Check for PP mother, and for preposition sister

            Dim ndxMom As XmlNode = ndxThis.SelectSingleNode("./parent::eTree[starts-with(@Label, 'PP')]")
            If ndxMom Is Nothing Then Return False
            If ndxMom.SelectSingleNode("./child::eTree[@Label = 'P']") Is Nothing Then Return False

            ' Check for IP-MAT grandmother, and for verb sister

            Dim ndxGran As XmlNode = ndxMom.SelectSingleNode("./parent::eTree[tb:matches(@Label, 'IP-MAT*') and not(tb:matches(@Label, 'IP-MAT=*'))]", conTb)
            If ndxGran Is Nothing Then Return False

            Dim ndxSis As XmlNode = ndxGran.SelectSingleNode("./child::eTree[not(tb:matches(@Label, 'CONJ|CODE|META*'))]", conTb)
            ' The Id attributes are compared to tell whether that first child is the PP itself.
            Return (ndxSis IsNot Nothing AndAlso ndxSis.Attributes("Id").Value = ndxMom.Attributes("Id").Value)
        Catch ex As Exception
            HandleErr("modMain/IsPPfirst error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' IsPPfirst

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LabelType
    '
    ' PURPOSE:  determine label type
    '
    ' INPUT:    ndxThis - node (use its Label attribute)
    ' RETURNS:  one of " MayAny MayDst Must"
    '
    ' NOTE:     Must is strongest, MayAny MayDst are weak
    '---------------------------------------------------------------------------------------
    '
    Public Function LabelType(ByRef ndxThis As XmlNode) As String
        Dim strCur As String
        Dim intCur As Integer
        Dim strLeaf As String
        Dim ndxNod As XmlNode
        Dim blnOK As Boolean

        Try
            If ndxThis Is Nothing Then Return ""
            strCur = ndxThis.Attributes("Label").Value

            ' Rows of dtrPhrType are tried in order. The first row whose Node and Child patterns
            ' fit and whose Type and Target are recognised gives the result. A "Can" row with a
            ' Target other than Any or Dst falls through to the next row, and "" is returned when
            ' no row fits.
            For intCur = 0 To dtrPhrType.Length - 1
                With dtrPhrType(intCur)

                    If LabelMatch(.Item("Node"), strCur) Then
                        ' strCur has pattern, check label of child
                        blnOK = True

                        If .Item("Child") <> "" Then
                            ' Check the label of the first non-CODE child
                            ndxNod = ndxThis.SelectSingleNode("./eTree[not(@Label='CODE')]")
                            If ndxNod Is Nothing Then
                                strLeaf = LeafText(ndxThis)
                                If strLeaf = "" Then
                                    blnOK = False
                                ElseIf LabelMatch(.Item("Child"), strLeaf) = False Then
                                    blnOK = False
                                End If
                            ElseIf LabelMatch(.Item("Child"), ndxNod.Attributes("Label").Value) = False Then
                                blnOK = False
                            End If
                        End If

                        If blnOK Then
                            ' Return type
                            Select Case .Item("Type")
                                Case "Must"
                                    Return "Must"
                                Case "Can"
                                    Select Case .Item("Target")
                                        Case "Any"
                                            Return "MayAny"
                                        Case "Dst"
                                            Return "MayDst"
                                    End Select
                            End Select
                        End If
                    End If

                End With
            Next intCur

            Return ""
        Catch ex As Exception
            HandleErr("modMain/LabelType error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' LabelType

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LabelMatch
    '
    ' PURPOSE:  check label pattern match
    '
    ' INPUT:    strLabel - pattern. Format: "XXX*" means XXX with anything after,
    '                      "*XXX" means something containing XXX,
    '                      "XXX*YYY" means XXX followed by something containing YYY.
    '                      Just "XXX" compares with the main part of strIn if bTakeMainPart is True,
    '                           with strIn itself if bTakeMainPart is False.
    '           strIn - string to check
    '           bTakeMainPart - use main part of strIn
    ' RETURNS:  True for match, False for none
    '---------------------------------------------------------------------------------------
    '
    Public Function LabelMatch(strLabel As String,
                               strIn As String,
                               Optional bTakeMainPart As Boolean = True) As Boolean
        Dim intLenLabel As Integer
        Dim intStar As Integer

        Try
            If Right(strLabel, 1) = "*" Then
                ' Ignore extra parts if search label ends in *
                strLabel = Left(strLabel, Len(strLabel) - 1)
                intLenLabel = Len(strLabel)
            Else
                intLenLabel = Len(strLabel)
                ' No * at end of strLabel. Take the main part of strIn
                ' if no -+^ in strLabel
                If InStr(strLabel, LABEL_DIV) = 0 Then
                    ' Unless the pattern ends in '*' or bTakeMainPart is False, strIn is cut to
                    ' its main part here, so the later '*' checks only see that part. For example,
                    ' "IP*SBJ" tested on "IP-MAT-SBJ" is compared against "IP" and fails.
                    If bTakeMainPart Then strIn = Labelmain(strIn)
                End If
                ' Taking the longer of the two lengths turns the final Left comparison into an
                ' exact match. "NP" matches "NP-SBJ", whose main part is "NP", but not "NPR".
                If Len(strIn) > intLenLabel Then intLenLabel = Len(strIn)
            End If

            If Left(strLabel, 1) = "*" Then
                strLabel = Mid(strLabel, 2)
                ' A leading '*' means the rest may occur anywhere in strIn. "*XXX*" behaves the
                ' same, since the trailing '*' was already removed.
                Return InStr(strIn, strLabel) > 0
            Else
                If InStr(strLabel, "*") > 0 Then
                    intStar = InStr(strLabel, "*")
                    ' Both parts must hold: the text before '*' must equal the start of strIn, and
                    ' the text after it must occur from position intStar + 1 on. That search start
                    ' skips one character past the prefix, so "A*B" does not match "AB" but does
                    ' match "AxB".
                    Return Left(strLabel, intStar - 1) = Left(strIn, intStar - 1) And
                                InStr(intStar + 1, strIn, Mid(strLabel, intStar + 1)) > 0
                Else
                    Return Left(strLabel, intLenLabel) = Left(strIn, intLenLabel)
                End If
            End If
        Catch ex As Exception
            HandleErr("modMain/LabelMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' LabelMatch

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LabelmainOE
    '
    ' PURPOSE:  Strip edition-dependent part from label
    '
    ' INPUT:    strIn - label
    '           strDiv - divider to use
    ' RETURNS:  label main part, input if not OK
    '---------------------------------------------------------------------------------------
    '
    Public Function LabelmainOE(strIn As String,
                                Optional strDiv As String = LABEL_DIV_OE) As String
        Dim intPos As Integer = 0, i As Integer

        Try
            ' Entries of strLabelDivOE are tried in array order, and the first one found anywhere
            ' in strIn wins, not the one that comes earliest in strIn. The label is kept up to and
            ' including that entry: entry "-Y" in "N-Y-Z" is found at 2 and gives Left(strIn, 2 +
            ' 2 - 1) = "N-Y".
            For i = 0 To strLabelDivOE.Length - 1
                intPos = InStr(strIn, strLabelDivOE(i))
                If intPos > 0 Then
                    ' General case "XXX-YYY" with YYY in the set
                    Return Left(strIn, intPos + Len(strLabelDivOE(i)) - 1)
                End If
            Next i

            intPos = 1
            ' Scan string until end or divider is found
            While InStr(strDiv, Mid(strIn, intPos, 1)) = 0 AndAlso intPos <= Len(strIn)
                intPos = intPos + 1
            End While
            ' With the default "-^" divider a '+' is kept: "ADV+P-1" gives "ADV+P", where
            ' Labelmain gives "ADV".
            Return Left(strIn, intPos - 1)
        Catch ex As Exception
            HandleErr("modMain/LabelMainOE error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return strIn
        End Try
    End Function   ' LabelMainOE

    Public Function LabelLemmaOE(ByVal strIn As String) As String
        ' strIn is a POS tag without diacriticals

        Try
            ' Only "-^" is used as divider here, so '+' stays in the tag and compound tags can
            ' reach the "*+ADV" and "WADV+*" tests below.
            strIn = LabelmainOE(strIn, LABEL_DIV_OE)

            'check if the remaining tag is one of the more frequent ones:
            Select Case strIn
                Case "NS"
                    Return "N"
                Case "ADJ", "ADV", "C", "CONJ",
                         "N", "NR", "NUM", "P", "PRO", "PRO$",
                         "D", "Q", "RP", "WADV", "WADJ", "WPRO", "INTJ"
                    Return strIn
                Case Else
                    'check if it is a verb form
                    If strIn Like "V*" Then Return "VB"
                    If strIn Like "DO*" Then Return "DO"
                    If strIn Like "B*" Then Return "BE"

                    'check if it is any form of an adjective:
                    If strIn Like "ADJ*" Then Return "ADJ"
                    If strIn Like "ADV*" Then Return "ADV"
                    If strIn Like "ADV*" Then Return "ADV"   'Adverbial
                    If strIn Like "HV*" Then Return "HV" 'Auxiliary Verb
                    If strIn Like "NEG*" Then Return "NEG"
                    If strIn Like "Q*" Then Return "Q"
                    If strIn Like "RP*" Then Return "RP"
                    If strIn Like "*+ADV" Then Return "ADV"   'Adverbs
                    If strIn Like "P21" Then Return "P"   'preposition: a preposition may have a POS tag
                    If strIn Like "PP" Then Return "P"
                    If strIn Like "UTP" Then Return "RP" ' Prefix to a separable Phrasal verb

                    'Question Words:
                    If strIn Like "WQ" Then Return "WPRO"
                    If strIn Like "WADV+*" Then Return "WADV"
                    If strIn Like "X*" Then Return "X"
                    If strIn Like "MAN*" Then Return "MAN"
                    If strIn Like "NP*" Then Return "N"
                    Stop
                    Return strIn
            End Select
        Catch ex As Exception
            HandleErr("modMain/LabelMainOE error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return strIn
        End Try
    End Function


    '---------------------------------------------------------------------------------------
    ' FUNCTION: Labelmain
    '
    ' PURPOSE:  Strip edition-dependent part from label
    '
    ' INPUT:    strIn - label
    ' RETURNS:  label main part, input if not OK
    '---------------------------------------------------------------------------------------
    '
    Public Function Labelmain(strIn As String) As String
        Dim strDiv As String = LABEL_DIV
        Dim intPos As Integer = 0

        Try
            intPos = 1
            ' Scan string until end or divider is found
            While InStr(strDiv, Mid(strIn, intPos, 1)) = 0 AndAlso intPos <= Len(strIn)
                intPos = intPos + 1
            End While
            Return Left(strIn, intPos - 1)
        Catch ex As Exception
            HandleErr("modMain/LabelMain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return strIn
        End Try
    End Function   ' LabelMain

End Module   ' modMain

Option Strict Off
Option Explicit On

Partial Module modAuto

    Private tblConstraint As DataTable

    ''' <summary>
    ''' Head words of earlier source nodes, in document order. Cleared per file and per section, so
    ''' "mentioned before" never reaches across those boundaries. "-" may be stored, but the checks
    ''' at 182 and 324 test for "-" first.
    ''' </summary>
    Private colHeadBefore As StringColl

    ''' <summary>
    ''' These three strings are Like-style label patterns used by the feature vectors.
    ''' </summary>
    Public strFiniteBe As String
    Public strSubjectType As String
    Public strLexicalNPhead As String

    '-----------------------------------------------------------------
    ' NodeInfoPlusChildren
    '   Composes a string text for node and its immediate children
    ' 04/20/12: Added strHighL argument to highlight some part of the string
    '-----------------------------------------------------------------
    Public Function NodeInfoPlusChildren(ByRef ndxThis As Xml.XmlNode, Optional ByVal strHighL As String = "") As String
        Dim ndxRef As System.Xml.XmlNode = Nothing
        Dim ndxDaughter As Xml.XmlNode
        Dim colOut As New StringColl
        Dim strText As String
        Dim iPos As Integer

        Try
            If ndxThis Is Nothing Then
                NodeInfoPlusChildren = ""
                Exit Function
            End If
            ' The eTree case needs the enclosing forest for its Location. Without one, the result
            ' is empty. Each opening bracket here is closed by the matching case at 57, so both
            ' Select blocks must list the same names.
            Select Case ndxThis.Name
                Case "eTree"
                    If Not GetForestNode(ndxThis, ndxRef) Then
                        NodeInfoPlusChildren = ""
                        Exit Function
                    End If
                    colOut.Add(ndxRef.Attributes("Location").Value & "[<font color='blue' size='1'>" & ndxThis.Attributes("Label").Value & " </font>", "")
                Case "forest"
                    colOut.Add("[" & ndxThis.Attributes("Location").Value & "] ", "")
                Case Else
            End Select
            ' Only immediate children are shown. A child eTree contributes its whole text, a leaf
            ' contributes its Text, and other child elements are ignored.
            ndxDaughter = ndxThis.FirstChild
            Do While ndxDaughter IsNot Nothing
                Select Case ndxDaughter.Name
                    Case "eTree"
                        colOut.Add(" [<font color='blue' size='1'>" & ndxDaughter.Attributes("Label").Value & " </font>" & VernToEnglish(NodeText(ndxDaughter, False)) & "] ", "")
                    Case "eLeaf"
                        colOut.Add(" " & VernToEnglish(ndxDaughter.Attributes("Text").Value) & " ", "")
                End Select
                ndxDaughter = ndxDaughter.NextSibling
            Loop
            Select Case ndxThis.Name
                Case "eTree"
                    colOut.Add("] ", "")
                Case "forest"
                    colOut.Add("] ", "")
                Case Else
            End Select

            strText = colOut.Text
            If Not strHighL = "" Then
                ' 04/20/12: Added section on highlighting the substring
                iPos = InStr(strText, strHighL)
                If iPos > 0 Then
                    strText = Left(strText, iPos - 1) & "<b>" & strHighL & "</b>" & Mid(strText, iPos + strHighL.Length)
                End If
            End If

            NodeInfoPlusChildren = strText

        Catch ex As Exception
            HandleErr("modAuto/NodeInfoPlusChildren error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            NodeInfoPlusChildren = ""
        End Try
    End Function

    '-----------------------------------------------------------------
    ' IsPossibleAntecedent
    '   Determines whether the [row] node is a syntactic
    '   constituent
    '-----------------------------------------------------------------
    Private Function IsPossibleAntecedent(ByRef dtrThis As Data.DataRow, ByRef bIsLocal As Boolean) As Boolean
        Dim ndxThis As Xml.XmlNode = Nothing
        Dim row As DataRow

        Try
            ' Reset first so every exit leaves a defined value. bIsLocal is set before the PRN and
            ' inert checks, so it can be True while the function returns False.
            bIsLocal = False
            If dtrThis Is Nothing Then
                IsPossibleAntecedent = False
                Exit Function
            End If
            '=== "*T*" is always accepted as antecedent =========
            If dtrThis("NPtype") = "Trace" AndAlso Left(dtrThis("Vern"), 3) = "*T*" Then
                bIsLocal = True
            ElseIf dtrThis("Coref") = "NewVar" Then
                bIsLocal = True
            End If
            '=== No-PRN Condition ============
            If dtrThis("Label") Like "*PRN*" Then
                IsPossibleAntecedent = False
                Exit Function
            End If
            ndxThis = IdToNode(dtrThis("Id"))
            If ndxThis Is Nothing Then
                ' A row whose Id has no node shows a message box and halts the run until it is
                ' answered.
                MsgBox("modAuto/IsPossibleAntecedent: could not determine antecedent of node " & dtrThis("Id"))
                IsPossibleAntecedent = False
                Exit Function
            End If

            '=== No-Inert Condition ==========
            If CorefAttr(ndxThis, "RefType") Like strRefInert Then 'cannot have antecedent
                IsPossibleAntecedent = False
                Exit Function
            End If

            IsPossibleAntecedent = True

        Catch ex As Exception
            HandleErr("modAuto/IsPossibleAntecedent error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            IsPossibleAntecedent = False
        End Try
    End Function


    '-----------------------------------------------------------------
    ' GetSrcFeatVectorSmall
    '   Fills [arSrcFeat] with strings for the Source-Anaphor 
    '   onstituent n (treeNode has to the an eTree node)
    '-----------------------------------------------------------------
    Private Function GetSrcFeatVectorSmall(ByRef ndxThis As Xml.XmlNode, _
                                           ByRef arSrcFeat() As String) As Boolean
        Dim ndxRef As System.Xml.XmlNode = Nothing
        Dim ndxNext As System.Xml.XmlNode = Nothing
        Dim ndxNPH As System.Xml.XmlNode
        Const nFeat As Integer = 6
        Dim strTmp As String
        Dim strHead As String

        Try
            If ndxThis Is Nothing OrElse Not ndxThis.Name = "eTree" Then GetSrcFeatVectorSmall = False : Exit Function
            If Not GetNPhead(ndxThis, ndxRef, False) Then
                GetSrcFeatVectorSmall = False : Exit Function
            End If
            ' First vernacular leaf under the NP head in document order. Empty elements and other
            ' leaf types are skipped.
            ndxNPH = ndxRef.SelectSingleNode("./descendant::eLeaf[@Type='Vern']")
            If ndxNPH Is Nothing Then
                strHead = "-"
            ElseIf DoLike(ndxRef.Attributes("Label").Value, strLexicalNPhead) Then
                strHead = ndxNPH.Attributes("Text").Value
            Else
                strHead = "-"
            End If


            ReDim arSrcFeat(nFeat - 1)
            'Feat 0: label category of this component
            arSrcFeat(0) = LabelCategory(ndxThis, "function")
            'Feat 1: phrase category of the NP head
            arSrcFeat(1) = LabelCategory(ndxRef, "phrase")
            '-----------------------------------------------
            'Feat2: flag indicating whether the first daughter of the source component is proper
            If ndxThis.SelectSingleNode("child::eTree[1][tb:matches(@Label, 'PRO$|NPR$|NPRS$')]", conTb) Is Nothing Then
                arSrcFeat(2) = "-"
            Else
                arSrcFeat(2) = "A" 'arbitrary value; used to be #proper FirstDaughter (headlike node)
            End If

            '-----------------------------------------------
            'Feat3: other category following the source component
            ndxNext = ndxRef.SelectSingleNode("following-sibling::eTree[not(child::eLeaf/@Type = 'Star') and not(@Label = 'CODE')][1]")
            If ndxNext Is Nothing Then
                arSrcFeat(3) = "-"
            Else
                arSrcFeat(3) = LabelCategory(ndxNext, "phrase")
            End If
            arSrcFeat(4) = GetFeature(ndxThis, "NP", "NPtype")
            If arSrcFeat(4) = "" Then arSrcFeat(4) = "-"
            ' Feature 5 is read before this node's head is stored at 187. It therefore says
            ' whether the same head occurred in an earlier node of this file or section. If the
            ' store came first, every lexical head would count as seen.
            If strHead = "-" OrElse Not colHeadBefore.Exists(strHead) Then
                arSrcFeat(5) = "0"
            Else
                arSrcFeat(5) = "1"
            End If
            If Not strHead = "" Then colHeadBefore.AddUnique(strHead, "")

            GetSrcFeatVectorSmall = True

        Catch ex As Exception
            HandleErr("modAuto/GetSrcFeatVectorSmall error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            GetSrcFeatVectorSmall = False
        End Try
    End Function

    '-----------------------------------------------------------------
    ' GetSrcFeatVector
    '   Fills [arSrcFeat] with strings for the Source-Anaphor 
    '   onstituent n (treeNode has to the an eTree node)
    '-----------------------------------------------------------------
    Private Function GetSrcFeatVector(ByRef ndxThis As Xml.XmlNode, _
                                      ByRef arSrcFeat() As String) As Boolean
        Dim ndxRef2 As System.Xml.XmlNode = Nothing
        Dim ndxRef As System.Xml.XmlNode = Nothing
        Dim ndxNPH As System.Xml.XmlNode
        Dim ndxIP As Xml.XmlNode = Nothing
        Const nFeat As Integer = 26
        Dim strTmp As String
        Dim strFoot As String
        Dim strHead As String

        Try
            If ndxThis Is Nothing OrElse Not ndxThis.Name = "eTree" Then GetSrcFeatVector = False : Exit Function
            If Not GetNPhead(ndxThis, ndxRef, False) Then
                GetSrcFeatVector = False : Exit Function
            End If
            ndxNPH = ndxRef.SelectSingleNode("./descendant::eLeaf[@Type='Vern']")
            If ndxNPH Is Nothing Then
                strHead = "-"
            ElseIf DoLike(ndxRef.Attributes("Label").Value, strLexicalNPhead) Then
                strHead = ndxNPH.Attributes("Text").Value
            Else
                strHead = "-"
            End If


            ' The 26 positions are fixed columns of the training data. Adding, removing or
            ' reordering them shifts every later column.
            ReDim arSrcFeat(nFeat - 1)
            'Feat 0: label of this component
            arSrcFeat(0) = ndxThis.Attributes("Label").Value
            'Feat 1: NP type 
            arSrcFeat(1) = GetFeature(ndxThis, "NP", "NPtype")
            ' An empty NPtype falls back to "Proper" for proper-noun labels and to "-" otherwise.
            If arSrcFeat(1) = "" Then
                If DoLike(ndxThis.Attributes("Label").Value, "NPR*|NR*") Then
                    arSrcFeat(1) = "Proper"
                Else
                    arSrcFeat(1) = "-"
                End If
            End If
            If arSrcFeat(1) = "" Then
                Stop
                arSrcFeat(1) = GetFeature(ndxThis, "NP", "NPtype")
            End If
            'Feat 2: grammatical role (only for pronouns)
            arSrcFeat(2) = GetFeature(ndxThis, "NP", "GrRole")
            If arSrcFeat(2) = "" Then arSrcFeat(2) = "-"
            'Feat 3: is the component starred?
            arSrcFeat(3) = IIf(IsStarred(ndxThis), "1", "0")
            'Feat 4: does the component have a FRL?
            arSrcFeat(4) = IIf(SomeChild(ndxThis, "CP-FRL*", ndxRef2), "1", "0")
            'Feat 5: does the component have a REL?
            arSrcFeat(5) = IIf(SomeChild(ndxThis, "CP-REL*", ndxRef2), "1", "0")
            '- first non-code daughter should be the same everywhere, doesn't
            '  take into account one FRL or an appositive, etc.  Could maybe
            '  kill appositives before running program...
            'Feat 6: label of first non-code child
            ndxRef2 = ndxThis.SelectSingleNode("./child::eTree[not(tb:matches(string(@Label), 'CODE|,|.'))]", conTb)
            If ndxRef2 Is Nothing Then
                arSrcFeat(6) = "0"
                ndxRef2 = ndxThis.SelectSingleNode("./child::eLeaf[1]")
                If ndxRef2 Is Nothing Then
                    arSrcFeat(7) = "0" : arSrcFeat(8) = "0"
                Else
                    arSrcFeat(7) = ndxRef2.Attributes("Type").Value
                    arSrcFeat(8) = LCase(ndxRef2.Attributes("Text").Value)
                    If Left(arSrcFeat(8), 3) = "*T*" Then arSrcFeat(8) = "*"
                End If
            Else
                arSrcFeat(6) = ndxRef2.Attributes("Label").Value
                ndxRef2 = ndxThis.SelectSingleNode("./descendant::eLeaf[1]")
                If ndxRef2 Is Nothing Then
                    arSrcFeat(7) = "0" : arSrcFeat(8) = "0"
                Else
                    arSrcFeat(7) = ndxRef2.Attributes("Type").Value
                    arSrcFeat(8) = LCase(ndxRef2.Attributes("Text").Value)
                    If Left(arSrcFeat(8), 3) = "*T*" Then arSrcFeat(8) = "*"
                End If
            End If

            'Feat 9: label of second non-code daughter
            ndxRef2 = ndxThis.SelectSingleNode("./child::eTree[not(tb:matches(string(@Label), 'CODE|,|.'))][2]", conTb)
            If ndxRef2 Is Nothing Then
                arSrcFeat(9) = "0"
            Else
                arSrcFeat(9) = ndxRef2.Attributes("Label").Value
            End If
            'Feat 10: label of third non-code daughter
            ndxRef2 = ndxThis.SelectSingleNode("./child::eTree[not(tb:matches(string(@Label), 'CODE|,|.'))][3]", conTb)
            If ndxRef2 Is Nothing Then
                arSrcFeat(10) = "0"
            Else
                arSrcFeat(10) = ndxRef2.Attributes("Label").Value
            End If
            'Feat 11: label of fourth non-code daughter
            ndxRef2 = ndxThis.SelectSingleNode("./child::eTree[not(tb:matches(string(@Label), 'CODE|,|.'))][4]", conTb)
            If ndxRef2 Is Nothing Then
                arSrcFeat(11) = "0"
            Else
                arSrcFeat(11) = ndxRef2.Attributes("Label").Value
            End If
            'Feat 12: flag indicating has sister is to be (finite)
            arSrcFeat(12) = IIf(HasSister(ndxThis, strFiniteBe), "1", "0")
            'Feat 13: flag indicating has sister is a subject-type [K, J, NP-so, ex 
            '          there (EXT-SBJi...)]
            arSrcFeat(13) = IIf(HasSister(ndxThis, strSubjectType), "1", "0")
            'Feat 14: flag indicating source clause has a sister verb (along with subject?)
            arSrcFeat(14) = IIf(HasSister(ndxThis, "V*"), "1", "0")
            'Feat 15: flag indicating source clause has a CP-THT
            arSrcFeat(15) = IIf(HasSister(ndxThis, "CP*"), "1", "0")
            ' GetSister puts the sister into ndxRef2, replacing the node used by the earlier
            ' features.
            If GetSister(ndxThis, strSubjectType, ndxRef2) Then
                'Feat16: NP type of the sister
                arSrcFeat(16) = GetFeature(ndxRef2, "NP", "NPtype")
                'Feat17: first word of the sister
                If ndxRef2.SelectSingleNode("./descendant::eLeaf") Is Nothing Then
                    arSrcFeat(17) = "0"
                Else
                    ' The first leaf of any type, so this can be the text of an empty element
                    ' rather than a vernacular word.
                    arSrcFeat(17) = ndxRef2.SelectSingleNode("./descendant::eLeaf").Attributes("Text").Value
                End If
            Else
                arSrcFeat(16) = "0"
                arSrcFeat(17) = "0"
            End If
            'Feat18: flag indicating whether the head of the sibling was mentioned before the source anaphor
            If strHead = "-" OrElse Not colHeadBefore.Exists(strHead) Then
                arSrcFeat(18) = "0"
            Else
                arSrcFeat(18) = "1"
            End If
            'Feat 19: headword of the source component
            arSrcFeat(19) = strHead
            'Feat 20: person-gender-number information for NPs; back to A/B
            arSrcFeat(20) = GetFeature(ndxThis, "NP", "PGN")
            If arSrcFeat(20) = "" Then arSrcFeat(20) = "-"
            'Feat 21: count of all vernacular leaves
            arSrcFeat(21) = ndxThis.SelectNodes("./descendant::eLeaf[@Type = 'Vern']").Count
            'Feat22: flag indicating whether there is a NEG* within this component
            arSrcFeat(22) = IIf(SomeChild(ndxThis, "NEG*", ndxRef2), "1", "0")
            '- add clause-based features and determine whether it's quoted in a SPE 
            '  clause preceding 'side in Seneca
            'Feat 23: how clause containing source node is marked
            '25: IMP [imperative] 
            '24: FUT -oh/NEG -oge
            '18: REL-SBJ [adjectival] 
            'REL-OBJ 
            'ADV 
            'CPR-FRL 
            '1: INF
            ndxIP = GetIpAncestor(ndxThis)
            ' Without an IP ancestor both clause features are "0". An IP whose mood is empty gives
            ' "-" instead.
            If ndxIP Is Nothing Then
                arSrcFeat(23) = "0" : arSrcFeat(24) = "0"
            Else
                arSrcFeat(23) = GetClauseMood(ndxIP)
                If arSrcFeat(23) = "" Then arSrcFeat(23) = "-"
                'Feat 24: clause uses say words (most likely one- change later if not?)
                arSrcFeat(24) = IIf(ndxIP.Attributes("Label").Value Like "*SPE*", "1", "0")
            End If

            'Feat25: flag indicating there is no other non-coded previous sibling
            If ndxRef.SelectSingleNode("./preceding-sibling::eTree[not(tb:matches(string(@Label), 'CODE|,|.|D|D^*'))]", conTb) Is Nothing Then
                arSrcFeat(25) = "0"
            Else
                arSrcFeat(25) = "1"
            End If

            If Not strHead = "" Then colHeadBefore.AddUnique(strHead, "")

            GetSrcFeatVector = True

        Catch ex As Exception
            HandleErr("modAuto/GetSrcFeatVector error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            GetSrcFeatVector = False
        End Try
    End Function

    '-----------------------------------------------------------------
    ' GetBasicFeatVector
    '   Fills [arBasicFeat] with strings for the Source-Anaphor 
    '   onstituent n (treeNode has to the an eTree node)
    '-----------------------------------------------------------------
    Private Function GetBasicFeatVector(ByRef ndxThis As Xml.XmlNode, _
                        ByRef arBasicFeat() As String) As Boolean
        Dim ndxNPH As System.Xml.XmlNode = Nothing
        Const nFeat As Integer = 5

        Try
            If ndxThis Is Nothing OrElse Not ndxThis.Name = "eTree" Then GetBasicFeatVector = False : Exit Function

            ' Here empty features stay "" instead of being replaced by "-" as in the other
            ' vectors.
            ReDim arBasicFeat(nFeat - 1)
            'Feat 0: label of this component
            arBasicFeat(0) = ndxThis.Attributes("Label").Value
            'Feat 1: NP type 
            arBasicFeat(1) = GetFeature(ndxThis, "NP", "NPtype")
            'Feat 2: grammatical role (only for pronouns)
            arBasicFeat(2) = GetFeature(ndxThis, "NP", "GrRole")
            'Feat 3: Person-Gender-Number
            arBasicFeat(3) = GetFeature(ndxThis, "NP", "PGN")
            'Feat 4: first word of the component
            ndxNPH = ndxThis.SelectSingleNode("./descendant::eLeaf[@Type='Vern'][1]")
            If ndxNPH Is Nothing Then
                arBasicFeat(4) = "-"
            Else
                arBasicFeat(4) = ndxNPH.Attributes("Text").Value
            End If

            GetBasicFeatVector = True

        Catch ex As Exception
            HandleErr("modAuto/GetBasicFeatVector error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            GetBasicFeatVector = False
        End Try
    End Function

    '-----------------------------------------------------------------
    ' GetStackFeatVector
    '   Fills [arBasicFeat] with strings for an eTree node  
    '-----------------------------------------------------------------
    Private Function GetStackFeatVector(ByRef dtrThis As Data.DataRow, ByRef arBasicFeat() As String) As Boolean
        Const nFeat As Integer = 11

        Try
            If dtrThis Is Nothing Then GetStackFeatVector = False : Exit Function

            ' Features are copied by column name in this order. A missing column raises an error,
            ' and the function returns False.
            ReDim arBasicFeat(nFeat - 1)
            With dtrThis
                'Feat 0: person
                arBasicFeat(0) = .Item("Person")
                'Feat 1: gender
                arBasicFeat(1) = .Item("Gender")
                'Feat 2: number
                arBasicFeat(2) = .Item("Number")
                'Feat 3: label of this component
                arBasicFeat(3) = .Item("Label")
                'Feat 4: grammatical role
                arBasicFeat(4) = .Item("GrRole")
                'Feat 5: NP type
                arBasicFeat(5) = .Item("NPtype")
                'Feat 6: is speech
                arBasicFeat(6) = .Item("IsSpeech")
                'Feat 7: preceding CORD
                arBasicFeat(7) = .Item("IPances")
                'Feat 8: NP head
                arBasicFeat(8) = .Item("Head")
                'Feat 9: first word
                arBasicFeat(9) = .Item("First")
                'Feat 10: has cattaphore
                arBasicFeat(10) = .Item("HasCoref")
            End With

            GetStackFeatVector = True

        Catch ex As Exception
            HandleErr("modAuto/GetStackFeatVector error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            GetStackFeatVector = False
        End Try
    End Function

    '-----------------------------------------------------------------
    ' AddTrainingData
    '   Takes a dataRow with source anaphor ndxSrc and data on all its
    '   antecedents held in the rows of tblAnt, and writes a training
    '   string in rsSrc to be written in a training file
    '-----------------------------------------------------------------
    Private Function AddTrainingData(ByRef ndxSrc As Xml.XmlNode, _
        ByRef dtrSrc As Data.DataRow, ByRef tblAnt As Data.DataTable) As Boolean

        Dim strState As String
        Dim arSrcFeat(0) As String
        Dim arStackFeat(0) As String
        Dim arAntFeat(0) As String
        Dim arConstr(0) As String
        Dim iSrc As Integer
        Dim iAnt As Integer
        Dim iConstr As Integer
        Dim strConstr() As String = {"Disjoint", "EqHead", "IPdist", "Ambiguity", _
                        "NoCataphore"}
        Dim iPresAnt As Integer

        Try
            ' An empty antecedent table returns False before any line is written, even for New
            ' sources. No state line appears for that node.
            If dtrSrc Is Nothing OrElse tblAnt Is Nothing OrElse tblAnt.Rows.Count _
                                                                      = 0 Then AddTrainingData = False : Exit Function

            'Base State: NewNP, Reflexive, Cataphore, etc...
            If Not GetSrcFeatVector(ndxSrc, arSrcFeat) Then AddTrainingData = False : Exit Function

            'Source node stack features (person, gender, speaker, etc...)
            If Not GetStackFeatVector(dtrSrc, arStackFeat) Then AddTrainingData = False : Exit Function

            strState = GetFeature(ndxSrc, "coref", "RefType")
            ' CrossSpeech links are written with the same label as Identity links.
            If strState = "CrossSpeech" Then strState = "Identity"

            iPresAnt = CorefDstId(ndxSrc)

            'Follow source node to produce training file
            'NOTE MODIFICATION--> SKIP ANY CHANGES IN THE STACK BUT
            '   Retain info. for Linked v Unlinked decision
            Select Case strState
                Case "Identity", "Inferred" 'link to earlier antecedent
                    ' A linked source gives one state line, then one coref line per candidate in
                    ' tblAnt row order.
                    AppendTrainingState(arSrcFeat, "Linked")
                    tblConstraint.Select("", "Level ASC, Name ASC")
                    'records constraints for anaphor-antecedent pair
                    ReDim arConstr(strConstr.Length - 1)
                    For iAnt = 0 To tblAnt.Rows.Count - 1
                        'Follow each antecedent of the src node
                        'Prior code required enode to be in tree (doesn't work with saved
                        '  tree in RF mode)
                        With IdToNode(tblAnt.Rows(iAnt).Item("Id"))

                            'stack features for ant.
                            If Not GetStackFeatVector(tblAnt.Rows(iAnt), arAntFeat) _
                            Then AddTrainingData = False : Exit Function
                            'add constraint features for current pair
                            For iConstr = 0 To strConstr.Length - 1
                                If Not ConstraintValue(strConstr(iConstr), dtrSrc, _
                                     tblAnt.Rows(iAnt), arConstr(iConstr)) _
                                Then AddTrainingData = False : Exit Function
                            Next

                            'identify target or not
                            If iPresAnt > 0 AndAlso tblAnt.Rows(iAnt).Item("Id") = _
                                                                iPresAnt _
                            Then
                                AppendTrainingCoref(arStackFeat, arAntFeat, arConstr, _
                                                                            strState)
                            Else
                                AppendTrainingCoref(arStackFeat, arAntFeat, arConstr, _
                                                                              "none")
                            End If
                        End With
                    Next

                ' These states write only the state line, with no candidate lines.
                Case "New", "NewVar", "Assumed", "Inert" '-> should not add training data
                    AppendTrainingState(arSrcFeat, strState)
                Case Else 'strState should also include "DeadPRO"
                    Stop
                    modUtil.HandleErr("modAuto/AddTrainingsData: state [" & strState _
                                                                & "] is unknown")
                    AddTrainingData = False : Exit Function
            End Select

            AddTrainingData = True

        Catch ex As Exception
            HandleErr("modAuto/AddTrainingData error: " & ex.Message & vbNewLine _
                                          & ex.StackTrace & vbNewLine)
            AddTrainingData = False
        End Try
    End Function

    '-----------------------------------------------------------------
    ' OneRefLearnFile
    '   Examines one file and adds all nodes to the training file
    '-----------------------------------------------------------------
    Public Function OneRefLearnFile(ByVal strFile As String, ByVal bSmall As Boolean) As Boolean
        'Assumes that [strFile] is the name of a SgmlReader-ready file.
        Dim ndxThis As System.Xml.XmlNode = Nothing
        Dim ndlTmp As System.Xml.XmlNodeList
        Dim iProgress As Integer
        Dim iPrct As Integer
        Dim iRow As Integer
        Dim pdxCurr As System.Xml.XmlDocument = Nothing
        Dim strPeriod As String
        Dim iNodeCount As Integer

        Try
            If Not System.IO.File.Exists(strFile) Then
                OneRefLearnFile = False
                Exit Function
            End If
            Status("Reading [" & System.IO.Path.GetFileNameWithoutExtension(strFile) & "]...", -1)
            If Not modXML.ReadXmlDoc(strFile, pdxCurr, "") Then
                Status("Unable to read file: " & strFile, -1)
                OneRefLearnFile = False
                Exit Function
            End If
            ' The document and its period are stored module-wide before any node of this file is
            ' handled.
            pdxCurrentFile = pdxCurr
            strCurrentPeriod = GetPeriod(pdxCurrentFile, True)
            If Not GetFirstForest(pdxCurr, ndxThis) Then
                Logging("Cannot find first forest", True)
                OneRefLearnFile = False
                Exit Function
            End If
            ' The denominator counts every sibling of the first forest, forest or not.
            If ndxThis Is Nothing Then
                iNodeCount = 0
            ElseIf ndxThis.ParentNode Is Nothing Then
                iNodeCount = 0
            Else
                iNodeCount = ndxThis.ParentNode.ChildNodes.Count
            End If

            ' Heads from the previous file must not count as mentioned before in this one.
            colHeadBefore.Clear()
            'Follow the program until the first forest of the next file
            Do Until ndxThis Is Nothing
                ' Interruption is checked once per sibling node and ends the file with False.
                If bInterrupt Then
                    OneRefLearnFile = False
                    Exit Function
                End If
                ' Integer percentage of forestId against the sibling count. Example: forestId 37
                ' of 150 gives 3700 \ 150 = 24.
                iProgress = (ndxThis.Attributes("forestId").Value * 100) \ iNodeCount
                Status("Learning [" & System.IO.Path.GetFileNameWithoutExtension(strFile) & "] " & iProgress & "%", iProgress)

                If ndxThis.Name = "forest" Then
                    ' A forest carrying a Section attribute starts a new section, so earlier heads
                    ' are forgotten.
                    If Not ndxThis.Attributes("Section") Is Nothing Then colHeadBefore.Clear()
                    'For each eTree within the forest that it is possible an anaphor,
                    '  add an array for each node, then add the antecedents that follow 
                    '  and add the information both for a linked node and then a set of 
                    '  unlinked nodes.
                    ndlTmp = ndxThis.SelectNodes("./descendant::eTree[not(tb:matches(@Label, 'ADV*|NP-MSR*|NP-ADV*')) and (child::fs/child::f/@name='RefType') and not(child::eLeaf[@Type = 'Star']) ]", conTb)
                    For iRow = 0 To ndlTmp.Count - 1
                        ' The first node that fails stops the whole file with False.
                        If Not AddTrainingState(ndlTmp(iRow), bSmall) Then
                            OneRefLearnFile = False : Exit Function
                        End If
                    Next iRow
                End If
                ndxThis = ndxThis.NextSibling
            Loop

            OneRefLearnFile = True

        Catch ex As Exception
            HandleErr("modAuto/OneRefLearnFile error: " & ex.Message & vbNewLine _
                      & ex.StackTrace & vbNewLine)
            OneRefLearnFile = False
        End Try
    End Function

End Module

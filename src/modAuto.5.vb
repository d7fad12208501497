Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.ControlChars
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.Xml
Imports System.Data

Partial Module modAuto

    ' MODULE-GLOBAL VARS
    Dim loc_intSelNodeId As Integer
    ''' <summary>
    ''' Counts every NP that ChunkWalk puts on the source stack.
    ''' </summary>
    Dim loc_dblNPcount As Integer

    Dim loc_colNPstack As StringColl

    ''' <summary>
    ''' Label pattern lists in DoLike format, with alternatives separated by "|".
    ''' </summary>
    Public strNPsourceTypes As String    'ParseTrees in the NPstack
    Public strNPnoSourceTypes As String  'Don't put these in the NPsource stack

    ' ======================================================================
    ' Deal with all difficult constructions in which a locally determined
    '   NP does not dominate its coreferent
    '
    ' NOTE: handled separately
    '   D-pronoun coreferent (in eLeafFunc)
    '   deictic
    '
    ' RETURN FALSE IF INTERRUPTED BY USER OR ERROR
    ' History:
    '   7/13/00 (split off local coref from old MatchCoref routine)
    ' ----------------------------------------------------------------------
    Private Function ResolveLocally(ByRef ndxThis As XmlNode) As Boolean
        Dim strReftype As String = ""
        Dim strRefState As String
        Dim strMessage As String = ""
        Dim strSyncat As String = ""
        Dim strState As String = ""
        Dim dblSrcId As Integer
        Dim ndxAnt As XmlNode
        Dim bIsDefPost As Boolean = False
        Dim bHasSource As Boolean = False
        Dim bOK As Boolean

        Try

            If ndxThis Is Nothing Then
                Return True
            End If

            ' An existing link is recorded before any branch runs, so appositives with a link are
            ' never put to the user.
            ndxAnt = CorefDst(ndxThis)
            bHasSource = Not (ndxAnt Is Nothing)

            'cases that cover D-relative, LFD, or another____ antecedent
            '(note: LFD calls include some cases of D-elements and vocative NPs)
            If IsLocalType(ndxThis, ndxAnt, strSyncat) Then

                Select Case strSyncat
                    Case "freerel"
                        'locally determined
                        If MakeUnlinkedNPnode(ndxThis, "AutoLocal", "Free relative", strRefNew) = True Then
                            'remove from source stack
                            RemoveFromStack(tblSrcStack, ndxThis)
                        End If

                    Case "lfd", "d-rel", "another"
                        'not needed if fully auto (these don't have antecedents)
                        If bIsFullyAuto Then
                            ' Returning here leaves the node on the source stack unchanged.
                            Return True
                        End If

                        'Not needed for "lfd" if markup done correctly.
                        'use the for "d-rels", for "another________"s & FR to be done manually
                        Select Case strSyncat
                            Case "lfd"
                                strMessage = "Please indicate whether this left dislocated NP is New"
                            Case "d-rel"
                                strMessage = "Please indicate whether this D-relative is New"
                            Case "another"
                                strMessage = "Please select the contrastive antecedent for [another x]"
                        End Select
                        ' Cleared so that only the user's choice counts as the antecedent, not a
                        ' link found by CorefDst.
                        ndxAnt = Nothing
                        If AskUserDecision(ndxThis, ndxAnt, strMessage, bIsDefPost) = False Then
                            Return False
                        End If
                        ' No antecedent chosen: the node stays on the source stack.
                        If ndxAnt Is Nothing Then Exit Select

                        ' connect the new node to the old node
                        strRefState = IIf(bIsDefPost, strRefInferred, strRefIdentity)
                        If AddCorefLink(ndxThis, ndxAnt, "User-Differ", strRefState,
                                            "(Locally determined lfd/d-rel/another)", Nothing, "",
                                            "Locally determined lfd/d-rel/another", False) = False Then
                            Logging("modAuto/ResolveLocally: unable to connect locally from " & dblSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                            Return False
                        End If

                        ' Adding to the antecedent stack before removing from the source stack
                        ' lets the node serve as an antecedent for later NPs without being
                        ' resolved again.
                        AddToStack(ndxThis, tblAntStack)
                        RemoveFromStack(tblSrcStack, ndxThis)

                    ' No action: a vocative stays on the source stack.
                    Case "vocative"

                    Case "anchored"
                        ' Without a possessive child there is no antecedent, and the anchored NP
                        ' stays on the source stack.
                        If SomeChild(ndxThis, "PRO$|NP-POS*", ndxAnt) = False Then
                            Exit Select
                        End If
                        If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Inferred",
                                            "(Locally determined anchored NP)", Nothing, "",
                                            "Locally determined anchored NP", False) = True Then

                            RemoveFromStack(tblSrcStack, ndxThis)
                        Else
                            Logging("modAuto/ResolveLocally: unable to connect anchoredNP from " & dblSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                            Return False
                        End If

                        'defPostMod NPs
                    Case "defpostmod"
                        If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Inferred",
                                     "(Locally determined defPostMod NP)", Nothing, "",
                                     "Locally determined definite post-modified NP", False) = True Then
                            RemoveFromStack(tblSrcStack, ndxThis)
                        Else
                            Logging("modAuto/ResolveLocally: unable to connect a definite post-modified NP from " & dblSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                            Return False
                        End If

                        'as-complement
                    Case "ascompl"
                        If MakeUnlinkedNPnode(ndxThis, "AutoLocal", "Locally determined as-complement", "Inert") = True Then
                            RemoveFromStack(tblSrcStack, ndxThis)
                        End If

                        'possessive pronoun
                    Case "posspro"
                        dblSrcId = ndxThis.Attributes.GetNamedItem("Id").Value

                        If GetPossProAnt(ndxThis, ndxAnt) = False Then Exit Select

                        'pos pro has the same PGN as its antecedent
                        If AgreePGN(ndxThis, ndxAnt) = False Then Exit Select

                        'pos pro and antecedent disjoint
                        If IsDisjoint(ndxThis, ndxAnt) Then Exit Select

                        'connect the new node to the old node
                        'make sure not already connected
                        If CorefDstId(ndxThis) <> CInt(ndxAnt.Attributes.GetNamedItem("Id").Value) AndAlso HasCoref(ndxThis) = False Then
                            If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Identity",
                                                "(Locally determined reflexive)", Nothing, "",
                                                "Locally determined reflexive", False) = False Then
                                Logging("modAuto/ResolveLocally: unable to connect locally from " & dblSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                                Return False
                            End If
                        End If

                        AddToStack(ndxThis, tblAntStack)
                        RemoveFromStack(tblSrcStack, ndxThis)

                        'appositives
                    Case "appositive"
                        loc_bLocalApp = True
                        'get the antecedent
                        If Not GetAppAntecedent(ndxThis, ndxAnt) And Not bHasSource Then
                            If bIsFullyAuto Then Return True

                            If AskUserDecision(ndxThis, ndxAnt, "Please select the antecedent for the appositive NP",
                                                bIsDefPost) = False Then
                                Return False
                            End If

                            If ndxAnt Is Nothing Then
                                Return True
                            End If
                        End If

                        'connect the new node to the old node
                        If CorefDstId(ndxThis) <> ndxAnt.Attributes.GetNamedItem("Id").Value Then
                            ' On a gender/number mismatch, return without linking and without
                            ' removing the node from the source stack.
                            If AgreeGN(ndxThis, ndxAnt) = False Then
                                Return True
                            End If
                            If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Identity",
                                                "(Locally determined appositive)", Nothing, "",
                                                "Locally determined apposition", False) = False Then
                                Logging("modAuto/ResolveLocally: unable to make apposition connection from " & dblSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                                Return False
                            End If
                        End If

                        RemoveFromStack(tblSrcStack, ndxThis)

                    Case "reflexive"
                        loc_bLocalRefl = True
                        dblSrcId = ndxThis.Attributes.GetNamedItem("Id").Value

                        'get the antecedent: the subject of the IP
                        If GetIpSubjectNode(ndxThis, ndxAnt) = False Then
                            Logging("modAuto/ResolveLocally: unable to determine the subject of " & dblSrcId, True)
                            Exit Select
                        End If

                        'connect the new node to the old node
                        If CorefDstId(ndxThis) <> ndxAnt.Attributes.GetNamedItem("Id").Value Then
                            If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Identity",
                                                "(Locally determined reflexive)", Nothing, "",
                                                "Locally determined reflexive", False) = False Then
                                Logging("modAuto/ResolveLocally: unable to connect locally from " & dblSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                                Return False
                            End If
                        End If

                        RemoveFromStack(tblSrcStack, ndxThis)

                    Case "barecompl", "complement"
                        'deal with bare object complements and sentential complements
                        loc_bLocalBare = True
                        ' strState only feeds the log and link messages.
                        strState = IIf(strSyncat = "barecompl", "bare", "non-bare")
                        bOK = False

                        strReftype = CorefAttr(ndxThis, "RefType")

                        ' An empty RefType becomes Inert. An existing Inert only needs removing
                        ' from the stack. Any other RefType is overwritten with Inert, and the
                        ' message records the replaced type.
                        Select Case strReftype
                            Case ""
                                'fresh case: make it an inert
                                If MakeUnlinkedNPnode(ndxThis, "AutoLocal",
                                                      "Locally determined " & strState & " NP complement",
                                                      "Inert") = True Then
                                    RemoveFromStack(tblSrcStack, ndxThis)
                                    bOK = True
                                End If
                            Case "Inert"
                                RemoveFromStack(tblSrcStack, ndxThis)
                                bOK = True
                            Case Else
                                strMessage = "Locally determined " & strState & " NP complement" & " (replaces [" & strReftype & "])"
                                If MakeUnlinkedNPnode(ndxThis, "AutoLocal", strMessage, "Inert") = True Then
                                    RemoveFromStack(tblSrcStack, ndxThis)
                                    bOK = True
                                Else
                                    ' A failed overwrite is not treated as an error. The node
                                    ' keeps its old RefType and stays on the source stack, so only
                                    ' the fresh case can reach the failure branch below.
                                    bOK = True
                                End If
                        End Select

                        If bOK = False Then
                            Logging("modAuto/ResolveLocally: unable to deal with " & strState & " complement Id=" & "" & dblSrcId,
                                    True)
                            MsgBox("modAuto/ResolveLocally: cannot get a source stack reference to a constituent")
                            Return False
                        End If

                End Select
            End If
            Return True

        Catch e As Exception
            HandleErr("modAuto/ResolveLocally error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try
    End Function

    ' ======================================================================
    ' Determine if the current node is also the node that has been
    '    selected by the user
    ' History:
    '   6/15/02 (split off version that takes an XmlNode (from version that takes a CesaConst)
    ' ----------------------------------------------------------------------
    Private Function IsSelectedNode(ByRef ndxThis As XmlNode) As Boolean
        Try
            ' A negative loc_intSelNodeId means no node is selected.
            If ndxThis Is Nothing OrElse loc_intSelNodeId < 0 Then
                Return False
            End If
            ' Only eTree nodes can match the selection.
            If ndxThis.Name = "eTree" Then
                ' With Option Strict Off, the Id text is compared numerically with the integer, so
                ' "012" matches 12. A non-numeric Id throws; the catch logs it and returns False.
                Return ndxThis.Attributes.GetNamedItem("Id").Value = loc_intSelNodeId
            Else
                Return False
            End If

        Catch e As Exception
            HandleErr("modAuto/IsSelectedNode error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try

    End Function

    ' ======================================================================
    ' Determine if the current node is within the node that has been
    '    selected by the user
    ' History:
    '   6/15/02 (split off version that takes an XmlNode (from version that takes a CesaConst)
    ' ----------------------------------------------------------------------
    Private Function IsInSelectedNode(ByRef ndxThis As XmlNode) As Boolean
        Dim ndxParent As XmlNode = Nothing
        Try
            If ndxThis Is Nothing OrElse loc_intSelNodeId < 0 Then
                Return False
            End If

            ndxParent = ndxThis
            ' The walk starts at the node itself, so a selected node counts as within itself. It
            ' ends when ParentNode becomes Nothing above the document.
            While ndxParent IsNot Nothing
                If ndxParent.Name = "eTree" Then
                    If ndxParent.Attributes.GetNamedItem("Id").Value = loc_intSelNodeId Then
                        Return True
                    End If
                End If
                ndxParent = ndxParent.ParentNode
            End While

            Return False

        Catch e As Exception
            HandleErr("modAuto/IsInSelectedNode error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try

    End Function

    ' ======================================================================
    ' Base routine for traversing the parse tree structure of a node
    '   <strAction> determines what function we are performing
    ' PARAMS:
    '   strAction (string): determines what function we are performing:
    '      Syntax: creates visible syntactic structure on right (for review by user)
    '      NewAndLocal: locates all instances of local/placeholder coreferents
    '                : and assigns them a new discourse referent
    '   strBack: variable which retains the syntactic representation
    '            as function recurses
    ' History:
    '   8/03/00
    ' ----------------------------------------------------------------------
    Private Function TraverseNodes(ByRef ndxThis As XmlNode, strAction As String, ByRef strBack As String) As Boolean

        Dim strLabel As String = ""
        Try
            Dim ndxList As XmlNodeList
            Dim ndxItem As XmlNode
            Dim i As Integer
            Dim bHighLight As Boolean
            Dim bWithinHighLighted As Boolean
            Dim bDoChildren As Boolean

            ' Without a selection, the ancestor walk in IsInSelectedNode is skipped for every
            ' node.
            If loc_intSelNodeId < 0 Then
                bHighLight = False
                bWithinHighLighted = False
            Else
                bHighLight = IsSelectedNode(ndxThis)
                bWithinHighLighted = IsInSelectedNode(ndxThis)
            End If

            ' highlite the <selected> node and within node
            Select Case strAction
                Case "Syntax"
                    ' handle this specific case here
                    ' (don't want to alter common <AddTraceBackGround> routine)
                    Select Case ndxThis.Name
                        Case "eLeaf"
                            ' Empty Star leaves (except *con*) and Zero leaves add no text. Exit
                            ' Select leaves only the inner Select, so children are still walked.
                            If (ndxThis.Attributes.GetNamedItem("Type").Value = "Star" AndAlso
                                  ndxThis.Attributes.GetNamedItem("Text").Value <> "*con*") OrElse
                                  ndxThis.Attributes.GetNamedItem("Type").Value = "Zero" Then
                                Exit Select
                            End If
                            strLabel = VernToEnglish(ndxThis.Attributes.GetNamedItem("Text").Value)

                            If bWithinHighLighted Then
                                strBack = strBack & "<font color='red' size='2'><b>" & strLabel & "</b><font>" & vbCrLf
                            Else
                                strBack = strBack & "<font color='black' size='2'>" & strLabel & "<font>" & vbCrLf
                            End If
                        Case "eTree"
                            ' Brackets and the label are drawn only around the selected node
                            ' itself, never around CODE. The closing test after the children must
                            ' stay the same so the brackets balance.
                            If bHighLight AndAlso ndxThis.Attributes.GetNamedItem("Label").Value <> "CODE" Then
                                strBack = strBack & "<font color='black' size='2'>" & "[" & "<font>" & vbCrLf
                                strBack = strBack & "<font color='green' size='1'>" & ndxThis.Attributes.GetNamedItem("Label").Value & "<font>" & " " & vbCrLf
                            End If
                        Case "forest"
                            strBack = strBack & "<font color='black' size='2'>[" & ndxThis.Attributes.GetNamedItem("Location").Value & "] "
                    End Select

                Case "NewAndLocal"
                    ' Look for all unconnected coreferents marked as NP
                    '    i.e., & not local (eg. i1.2), a single word reference with <W>
                    If ndxThis.Name = "eTree" Then
                        ' The node is pushed onto the antecedent stack before being marked
                        ' Discourse-New. Either failure aborts the whole traversal.
                        If DoLike(ndxThis.Attributes.GetNamedItem("Label").Value, strNPsourceTypes) AndAlso
                              IsDiscourseNew(ndxThis) = True Then
                            If AddToStack(ndxThis, tblAntStack) = False Then Return False
                            If MakeUnlinkedNPnode(ndxThis, "AutoLocal", "Discourse-New", "") = False Then Return False
                        End If
                    End If
            End Select

            ' RECURSEWork through children
            ndxList = ndxThis.ChildNodes
            For i = 0 To ndxList.Count - 1
                ndxItem = ndxList.Item(i)
                bDoChildren = True

                Select Case strAction
                    Case "Syntax"
                        ' The test is on the parent, so every child of a CODE eTree is skipped in
                        ' the Syntax view.
                        If ndxThis.Name = "eTree" AndAlso ndxThis.Attributes.GetNamedItem("Label").Value = "CODE" Then
                            bDoChildren = False
                        End If
                End Select

                If bDoChildren = True Then
                    ' A failing child aborts the whole traversal, and strBack keeps the text built
                    ' so far.
                    If TraverseNodes(ndxItem, strAction, strBack) = False Then Return False
                End If
            Next

            Select Case strAction
                Case "Syntax"
                    Select Case ndxThis.Name
                        Case "eTree"
                            If Not bHighLight OrElse ndxThis.Attributes.GetNamedItem("Label").Value = "CODE" Then Exit Select
                            strBack = strBack & "<font color='black' size='2'>" & "]" & "<font>" & vbCrLf
                        Case "forest"
                            strBack = strBack & vbCrLf
                    End Select
            End Select

            Return True

        Catch e As Exception
            HandleErr("modAuto/TraverseNodes error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try

    End Function

    ' ======================================================================
    ' Process all the stacks of a single chunk
    ' A chunk is a clause (prefixed or suffixed with appositives)
    ' ----------------------------------------------------------------------
    Private Function DoChunk() As Boolean
        Try

            'empty stack
            If tblSrcStack.Rows.Count = 0 Then Return True

            If bInterrupt Then Return False

            'coref the source stack
            CoreferenceSrcColl()
            ' Only the source stack is emptied after each chunk. Unresolved NPs are dropped, while
            ' tblAntStack carries over to later chunks.
            ClearTable(tblSrcStack)

            If bInterrupt Then Return False

            Return True

        Catch e As Exception
            HandleErr("modAuto/DoChunk error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try
    End Function

    ' ======================================================================
    ' Recursively walk through the parse tree/forest, delimiting
    ' the file into clauses and initialing stacks for each
    ' History:
    '   Calls DoChunk to initiate processing for each detected clause
    ' NOTES:
    '   1. This code is no longer used. It is only present for backward
    '       compatibility.
    ' ----------------------------------------------------------------------
    Private Function ChunkWalk(ByRef ndxThis As XmlNode) As Boolean
        Dim i As Integer
        Dim strtag As String = ""
        Dim ndxChildren As XmlNodeList
        Dim ndxItem As XmlNode
        Dim bDoChunk As Boolean = False

        Try

            If ndxThis.Name = "eTree" Then

                strtag = ndxThis.Attributes.GetNamedItem("Label").Value

                'NP eTrees
                If DoLike(strtag, strNPsourceTypes) AndAlso Not DoLike(strtag, strNPnoSourceTypes) Then

                    'NP has a discourse referent
                    loc_dblNPcount += 1
                    loc_colNPstack.Add(ndxThis.Attributes.GetNamedItem("Id").Value, "")

                    'add the node to the source stack
                    If AddToStack(ndxThis, tblSrcStack) = False Then Return False

                    'resolve NPs locally within this chunk
                    If HasCoref(ndxThis) = False Then
                        If ResolveLocally(ndxThis) = False Then Return False
                    End If

                    'process all stacks
                    If ndxThis.ParentNode.Name = "forest" Then
                        If DoChunk() = False Then Return False
                        bDoChunk = True
                    End If

                    'eTrees that delimit clauses
                ElseIf DoLike(strtag, strIPtypes) OrElse ndxThis.ParentNode.Name = "forest" Then
                    If DoChunk() = False Then Return False
                    bDoChunk = True
                End If
            End If

            'recurse
            ndxChildren = ndxThis.ChildNodes
            For i = 0 To ndxChildren.Count - 1
                ndxItem = ndxChildren.Item(i)
                ' Only eTree children are walked; leaves never start or extend a chunk.
                If ndxItem.Name = "eTree" Then
                    If ChunkWalk(ndxItem) = False Then Return False
                End If
            Next 'child in node

            'process all stacks

            If bDoChunk AndAlso DoChunk() = False Then Return False

            Return True

        Catch e As Exception
            HandleErr("modAuto/ChunkWalk error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try
    End Function

    ' ======================================================================
    ' Determine if a node has the form Det-Adj-Nouns (Adj*)
    ' ----------------------------------------------------------------------
    Private Function IsDiscourseNew(ByRef ndxThis As XmlNode) As Boolean

        Dim strNPtype As String = ""
        Dim ndxD As XmlNode
        Dim strLabel As String
        Dim ndxAdd As XmlNode = Nothing

        Try

            If ndxThis Is Nothing Then
                Return False
            End If

            If ndxThis.Name <> "eTree" Then
                Return False
            End If

            If ndxThis.Attributes.GetNamedItem("Label").Value Like "NP*" Then

                'Exit as NO if this is coreferenced already
                If GetFeature(ndxThis, "coref", "RefType") <> "" Then Return False
                strNPtype = GetFeature(ndxThis, "NP", "NPtype")

                'for all but indef NPs/QuantNPs,
                '      view it as expected: D-Adjs-Ns
                'for indefinite/QuantNPs:
                '      accept any NP with an animate head

                Select Case strNPtype
                    Case "DefNP"
                        ndxD = FirstChild(ndxThis, "D|D^*")
                        If ndxD Is Nothing Then
                            ' Without a D child, a possessive child such as PRO$ stands in for the
                            ' determiner. Possessive, optional adjective, noun is new even when
                            ' nothing follows the noun.
                            ndxD = FirstChild(ndxThis, "NP*POS|NP*GEN|PRO$|NPR$|NPRS$")
                            If ndxD Is Nothing Then Exit Select
                            ndxD = ndxD.NextSibling
                            If ndxD Is Nothing Then Exit Select
                            If DoLike(ndxD.Attributes.GetNamedItem("Label").Value, "ADJ*|QS") Then
                                ndxD = ndxD.NextSibling
                                ' Running out of siblings right after an adjective returns False
                                ' directly.
                                If ndxD Is Nothing Then Return False
                            End If

                            'non-indefinites must have noun immediately after adjs
                            If Not DoLike(ndxD.Attributes.GetNamedItem("Label").Value, "N|NS") Then Exit Select
                            Return True
                        End If

                        ndxD = ndxD.NextSibling
                        If ndxD Is Nothing Then Exit Select

                        ' At most one ADJ or QS is skipped. For "the old red house", the second
                        ' adjective fails the label test, so the NP is not new.
                        If DoLike(ndxD.Attributes.GetNamedItem("Label").Value, "ADJ*|QS") Then
                            ndxD = ndxD.NextSibling
                            If ndxD Is Nothing Then Return False
                        End If

                        strLabel = ndxD.Attributes.GetNamedItem("Label").Value

                        Select Case strLabel
                            ' skip past proper nominal adjunct: eg. the White House
                            Case "NPR", "NPRS"
                                ndxD = ndxD.NextSibling
                                If ndxD Is Nothing OrElse Not DoLike(ndxD.Attributes.GetNamedItem("Label").Value, "N|NS") Then Exit Select
                                Return True

                            Case "N", "NS"
                                ' A bare D-N with nothing after the noun is not treated as new.
                                ' The noun must be followed by a PP or CP, and the NP must not be
                                ' definite post-modified.
                                ndxD = ndxD.NextSibling
                                If ndxD Is Nothing Then Exit Select

                                ' 1. if it is def-post-modified, then it is not new (but will be linked in phase 2)
                                ' 2. could be a relative on the D-Head
                                If isDefPostModNP(ndxThis, ndxAdd) Then
                                    Return False
                                ElseIf DoLike(ndxD.Attributes.GetNamedItem("Label").Value, "PP*|CP*") Then
                                    Return True
                                End If

                            Case Else
                                Exit Select
                        End Select

                        'accept any non-indef NP expressed as: D-(N/NPR)* where N or NPR* is followed by N
                    Case "IndefNP"
                        Return True

                    Case "QuantNP"
                        Return True
                End Select

            ElseIf ndxThis.Attributes.GetNamedItem("Label").Value Like "WNP*" Then
                Return True
            End If

            Return False

        Catch e As Exception
            HandleErr("modAuto/IsDiscourseNew error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try
    End Function

    ' ======================================================================
    ' Return the first eTree child of <ndxThis> that matches the pattern <strPattern>
    ' ----------------------------------------------------------------------
    Private Function FirstChild(ByRef ndxThis As XmlNode, strPattern As String) As XmlNode
        Dim ndxI As XmlNode

        Try
            If ndxThis Is Nothing Then Return Nothing
            If ndxThis.Name <> "eTree" Then Return Nothing

            ' Iterate through children of ndxThis
            'NOTE: removed restriction because I didn't want to 
            '  miss favorable NPs that are preceded by other material
            '  Eg. <<He> and <his brother>> hated each other

            ndxI = ndxThis.FirstChild

            While ndxI IsNot Nothing

                ' Non-eTree children are skipped. Any matching child may be returned, not just the
                ' first child.
                If ndxI.Name = "eTree" AndAlso DoLike(ndxI.Attributes.GetNamedItem("Label").Value, strPattern) Then
                    Return ndxI
                End If
                ndxI = ndxI.NextSibling

            End While

            Return Nothing

        Catch e As Exception
            HandleErr("modAuto/FirstChild error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return Nothing
        End Try
    End Function

    ' ======================================================================
    ' Execute '<strText> Like <strPattern>' 
    ' History:
    '   7/14/01 Split out singular text-pattern comparison
    '           code for readability
    ' ----------------------------------------------------------------------
    Public Function DoLike(strText As String, strPattern As String) As Boolean
        Dim strItem As String
        Dim strPat() As String

        Try
            ' Only the whole pattern is trimmed, so spaces around "|" stay part of an alternative.
            ' An empty pattern matches only empty text.
            strPattern = Trim(strPattern)

            ' Each alternative is a VB Like pattern, where $ and ^ are literal characters. "D^*"
            ' matches "D^" followed by anything, and "PRO$" matches only "PRO$".
            strPat = Split(strPattern, "|")

            For Each strItem In strPat
                If strText Like strItem Then Return True
            Next

            Return False

        Catch e As Exception
            HandleErr("modAuto/DoLike error: " & e.Message & CrLf & e.StackTrace & CrLf)
            Return False
        End Try

    End Function
End Module

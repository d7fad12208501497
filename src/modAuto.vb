Option Strict Off
Option Explicit On
Imports System.Xml
Imports Microsoft.VisualBasic.ControlChars
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports VB = Microsoft.VisualBasic
Imports Lithium
Imports System.Windows.Forms
Imports System.Data

Partial Module modAuto

#Region "Declarations, variables, enums"
    Private loc_bLocalRefl As Boolean
    Private loc_bLocalApp As Boolean
    Private loc_bLocalBare As Boolean
    Private tblSrcStack As DataTable
    Private tblAntStack As DataTable
    Public strIPstackType As String
    Public bIsFullyAuto As Boolean
    Public bTraining As Boolean
#End Region
#Region "Processing the source collection"
    ''' <summary>
    ''' CoreferenceSrcColl - give type of coreference links to all source elements that are still part of the source collection
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CoreferenceSrcColl()
        Dim strCorefType As String = ""
        Dim strBestRole As String = ""
        Dim rowNode As DataRow
        Dim rowAnt As DataRow
        Dim ndxThis As XmlNode
        Dim ndxAnt As XmlNode
        Dim ndxParent As XmlNode
        Dim arRows() As DataRow
        Dim bSkip As Boolean
        Dim bFreeMatch As Boolean
        Dim strReport As String = ""
        Dim strBestInfo As String = ""
        Dim strMessage As String = ""
        Dim iBestAnt As Integer
        Dim strType As String
        Dim iCorrectRef As Integer
        Dim iDstStack As Integer

        Try
            ' Rows(0) is used below, so an empty source stack must return here.
            If tblSrcStack.Rows.Count = 0 Then Return

            ProfileStart("CoreferenceSrcColl", 1)

            ' Remove antecedents that are too far away
            For i As Integer = (tblAntStack.Rows.Count - 1) To 0 Step -1
                rowAnt = tblAntStack.Rows(i)
                ' Distance is always measured from the first source row, not from each source node
                ' separately.
                rowAnt("IPdist") = CnsIPdist(tblSrcStack.Rows(0), rowAnt)
                ' Fully automatic mode keeps only antecedents within intMaxIPdist, while manual
                ' mode allows the larger intAbsMaxIPdist.
                If bIsFullyAuto Then
                    ' The criterium is one IP away (i.e. see "BaseStacks")
                    If rowAnt("IPdist") > intMaxIPdist Then
                        rowAnt.Delete()
                    End If
                Else
                    ' The maximum is larger
                    If rowAnt("IPdist") > intAbsMaxIPdist Then
                        rowAnt.Delete()
                    End If
                End If
            Next i

            ProfileStart("CoreferenceSrcColl/Local", 2)
            loc_bLocalApp = False
            loc_bLocalBare = False
            loc_bLocalRefl = False
            ProfileEnd("CoreferenceSrcColl/Local", 2)

            ' Preference number
            ProfileStart("CoreferenceSrcColl/PrefNum", 2)
            ' Every row needs a PrefNum before the sort below, since Select orders by it.
            For i As Integer = 0 To tblSrcStack.Rows.Count - 1
                rowNode = tblSrcStack.Rows(i)
                rowNode("PrefNum") = GetPrefNum(rowNode)
            Next

            ProfileEnd("CoreferenceSrcColl/PrefNum", 2)

            ' Start linking the RESULTS succesively
            arRows = tblSrcStack.Select("", "PrefNum ASC")
            For i As Integer = 0 To arRows.Length - 1
                ' Lets the message loop run so a user action can set bInterrupt, which is tested
                ' immediately after.
                System.Windows.Forms.Application.DoEvents()
                If bInterrupt Then
                    Exit Sub
                End If

                rowNode = arRows(i)
                rowAnt = Nothing
                ndxThis = IdToNode(rowNode("Id"))

                '*** DEBUG ***
                If rowNode("PrefNum") < 0 Then
                    System.Diagnostics.Debugger.Break()
                End If

                ' Sanity check
                If rowNode("PrefNum") >= 0 Then
                    ' Start with the default: not empty pronominal
                    bSkip = False ' see FindRelAnt why bSkip cannot be redeclared locally
                    bFreeMatch = False
                    strReport = ""
                    ndxParent = Nothing

                    ' Is it a NP that may receive an identity link?
                    If NeedsResolving(rowNode) Then

                        ' Only if it is *NOT* cataphoric
                        If Not IsCataphoricNp(rowNode, ndxThis) Then

                            ' Check whether this is the unique child of an XP
                            If UniqueChildOfCorefXP(ndxThis, ndxParent) Then
                                ' Righto, it has to be linked
                                ndxAnt = ndxThis.ParentNode
                                ' The link type is read from the parent XP, not from this node.
                                strCorefType = CorefAttr(ndxAnt, "RefType")
                                ' A failure here aborts the whole run through bInterrupt, not just
                                ' this node.
                                If Not CorefFromTo(ndxThis, ndxParent, strCorefType, True) Then
                                    bInterrupt = True
                                    Exit Sub
                                End If
                                ' Add history
                                Call AddHistory(ndxThis, "coref", "AutoLocal")
                                ' 22-06-2011: Report
                                AutoReport("Made " & strCorefType & " link from " & NodeInfo(ndxThis) & " to " & NodeInfo(ndxParent))
                                ' Remove the source node from the stack
                                Call RemoveFromStack(tblSrcStack, ndxThis)
                                ' Make sure we return to this point in the SourceColl
                                bSkip = True

                            Else

                                ' BestAnt also fills rowAnt, strReport and iDstStack by reference;
                                ' rowAnt may be Nothing for some roles.
                                strBestRole = BestAnt(rowNode, tblAntStack, rowAnt, strReport, iDstStack)
                                Select Case strBestRole
                                    Case "Error"
                                        ' Exit For rather than Exit Sub: the remaining rows stay
                                        ' unprocessed, but the profile section is still closed
                                        ' below.
                                        Exit For
                                    Case "Ambiguous"
                                        If bIsFullyAuto Then
                                            ' Try to construct one unlinked NP
                                            If Not MakeIdentityLink(rowNode, rowAnt, "AutoSusp", rowAnt, bFreeMatch, "") Then
                                                If Not bInterrupt Then
                                                    MsgBox("modAuto/CoreferenceSrcColl: problem making an identity link (Suspicious/Unable to recover antecedent)")
                                                    bInterrupt = True
                                                End If
                                                bInterrupt = True
                                                Exit Sub
                                            End If
                                        Else
                                            ' Ambiguous and manual: let the user decide
                                            If rowAnt Is Nothing Then
                                                ndxParent = Nothing
                                                strBestInfo = ""
                                            Else
                                                ndxParent = IdToNode(rowAnt("Id"))
                                                strBestInfo = ""
                                            End If
                                            ' Ask the user what to do
                                            If AskUserDecision(IdToNode(rowNode("Id")), ndxParent, "More than one best match. Please decide what the correct antecedent is." & strBestInfo, bFreeMatch) Then
                                                ' Check whether the user wanted to skip
                                                If ndxParent Is Nothing Then
                                                    ' A skip by the user still ends at linkCreated with
                                                    ' bSkip False, so the node is copied to the
                                                    ' antecedent stack without a new link.
                                                    GoTo linkCreated
                                                End If
                                                iBestAnt = GetAntStack(ndxParent)
                                                ' Here an antecedent missing from the stack is not
                                                ' added; the Suspicious branch below tries
                                                ' AddToStack once before giving up.
                                                If iBestAnt < 0 Then
                                                    GoTo linkCreated
                                                End If
                                                ' Create an antecedent link based on the parent specified by the user
                                                If MakeIdentityLink(rowNode, tblAntStack.Rows(iBestAnt), "User", rowAnt, bFreeMatch, "") Then
                                                    ' All is well - don't react
                                                Else
                                                    If Not bInterrupt Then
                                                        MsgBox("modAuto/CoreferenceSrcColl: problem making an identity link (Ambiguous/Antecedent problem)")
                                                        bInterrupt = True
                                                    End If
                                                    bInterrupt = True
                                                    Exit Sub
                                                End If
                                            Else
                                                If Not bInterrupt Then
                                                    MsgBox("modAuto/CoreferenceSrcColl: problem making an identity link (Ambiguous/AskUser problem)")
                                                    bInterrupt = True
                                                End If
                                                bInterrupt = True
                                                Exit Sub
                                            End If
                                        End If
                                    Case "Suspicious", "BadBestMatch"
                                        If bIsFullyAuto Then
                                            If MakeIdentityLink(rowNode, rowAnt, "AutoSusp", rowAnt, bFreeMatch, "") Then
                                                GoTo linkCreated
                                            Else
                                                ' Both outcomes continue at linkCreated, so a failed
                                                ' suspicious link in fully automatic mode does not
                                                ' stop the run, and the node is still copied to the
                                                ' antecedent stack.
                                                GoTo linkCreated
                                            End If
                                        Else
                                            ' Suspicious and manual: let the user decide
                                            ndxParent = IdToNode(rowAnt("Id"))
                                            strBestInfo = ""
                                            ' Ask the user what to do
                                            If AskUserDecision(IdToNode(rowNode("Id").ToString), ndxParent, strReport & CrLf & "Please decide what the correct antecedent is." & CrLf & strBestInfo, bFreeMatch) Then
                                                ' Check whether the user wanted to skip
                                                If ndxParent Is Nothing Then
                                                    GoTo linkCreated
                                                End If
                                                iBestAnt = GetAntStack(ndxParent)
                                                ' Check whether antecedent can be trusted - may not be on the stack!
                                                If iBestAnt < 0 Then
                                                    ' Try once
                                                    If AddToStack(ndxParent, tblAntStack) Then
                                                        iBestAnt = GetAntStack(ndxParent)
                                                    End If
                                                End If
                                                If iBestAnt < 0 Then
                                                    ' Really cannot find
                                                    GoTo linkCreated
                                                End If
                                                ' Create an antecedent link based on the parent specified by the user
                                                If MakeIdentityLink(rowNode, tblAntStack.Rows(iBestAnt), "User", rowAnt, bFreeMatch, "") Then
                                                    ' All is well - don't react
                                                Else
                                                    If Not bInterrupt Then
                                                        MsgBox("modAuto/CoreferenceSrcColl: problem making an identity link (Suspicious/Unable to recover antecedent)")
                                                        bInterrupt = True
                                                    End If
                                                    bInterrupt = True
                                                    Exit Sub
                                                End If
                                            Else
                                                If Not bInterrupt Then
                                                    MsgBox("modAuto/CoreferenceSrcColl: problem making an identity link (Suspicious/AskUser problem)")
                                                    bInterrupt = True
                                                End If
                                                Exit Sub
                                            End If
                                        End If
                                    Case "NoAntecedent"
                                        If MakeUnlinkedNP(rowNode, "Auto", strReport, "") Then
                                            GoTo linkCreated
                                        Else
                                            If Not bInterrupt Then
                                                MsgBox("modAuto/CoreferenceSrcColl: problem making an unlinked NP (NoAnt/BadBestMatch)")
                                                bInterrupt = True
                                            End If
                                            bInterrupt = True
                                            Exit Sub
                                        End If
                                    Case "NoSuspicion"
                                        If MakeIdentityLink(rowNode, rowAnt, "Auto", Nothing, False, strReport) Then
                                            GoTo linkCreated
                                        Else
                                            If Not bInterrupt Then
                                                MsgBox("modAuto/CoreferenceSrcColl: problem making an identity link (else)")
                                                bInterrupt = True
                                            End If
                                            bInterrupt = True
                                        End If
                                        ' Reached only when MakeIdentityLink failed; success has
                                        ' already jumped to linkCreated.
                                        Exit Sub
                                    Case Else
                                        ' No Exit here: after the message the node falls through
                                        ' to linkCreated and is copied to the antecedent stack
                                        ' like a linked one.
                                        MsgBox("modAuto/CoreferenceSrcColl: BestAnt returns unknown case [" & strBestRole & "]")
                                End Select

                            End If

                        Else
                            ' The node is cataphoric: do NOT give it a link as antecedent will come up in the source
                            bSkip = True
                        End If

                    Else
                        ' Check whether there is already coref
                        If rowNode("Coref") & "" <> "" Then
                            ' Training data is collected only for nodes that already carry a
                            ' coreference link.
                            If bTraining Then
                                If Not AddTrainingData(ndxThis, rowNode, tblAntStack) Then
                                    Call Logging("modAuto/CoreferenceSrcColl: error adding trainings data", True)
                                    bInterrupt = True
                                    Exit Sub
                                End If
                            End If
                            strType = CorefAttr(ndxThis, "RefType")
                            ' Something already needs to be done about the coreference
                            iCorrectRef = rowNode("Ref")
                            If iCorrectRef >= 0 Then

                                ndxAnt = IdToNode(iCorrectRef)
                                ' When this returns True, the next line relies on iBestAnt being a
                                ' valid index into tblAntStack.
                                If IsInAntChain(ndxAnt, iBestAnt) Then
                                    ' This seems to be the correct reference
                                    ' Make sure this chain is the most preferred one is the element may look at more than one chain de iure
                                    iCorrectRef = tblAntStack.Rows(iBestAnt)("Id")
                                    ' Set the correct reference
                                    If Not CorefDstSetRef(IdToNode(rowNode("Id")), iCorrectRef) Then
                                        MsgBox("modAuto/CoreferenceSrcColl: the reference from id=" & rowNode("Id") & " was incorrect, but I am not able to reset it to ref=" & iCorrectRef)
                                    End If
                                    ndxAnt = IdToNode(iCorrectRef)
                                End If
                                ' Make the row (none when the antecedent is not on the stack)
                                iBestAnt = GetAntStack(ndxAnt)
                                rowAnt = If(iBestAnt < 0, Nothing, tblAntStack.Rows(iBestAnt))
                                ' Make sure the correct node is returned
                                If rowAnt Is Nothing AndAlso iCorrectRef < rowNode("Id") AndAlso GetSrcStack(ndxAnt) < 0 Then
                                    ' Handle it - is it a reflexive pronoun?
                                    If IsReflexivePronoun(ndxAnt) Then
                                        ' Check for "zichzelf" to take up a different position
                                        ndxAnt = CorefDst(ndxAnt)
                                        If ndxAnt Is Nothing Then
                                            Select Case MsgBox("modAuto/CoreferenceSrcColl: unable to relocate reflexive antecedent." & CrLf & _
                                                          "Currently link is from [" & rowNode("Loc") & "].[" & rowNode("Vern") & "] to [" & GetLocation(ndxAnt) & "].[" & NodeText(ndxAnt, True) & "]", MsgBoxStyle.OkCancel)
                                                Case MsgBoxResult.Ok
                                                    ' Keep the link as it is
                                                    GoTo linkCreated
                                                Case MsgBoxResult.Cancel
                                                    ' Try to get out
                                                    bInterrupt = True
                                                    Exit Sub
                                            End Select
                                        End If

                                        ' With Option Strict Off, the Id attribute text is
                                        ' converted to Integer implicitly; non-numeric text throws
                                        ' and is handled by the outer Catch.
                                        iCorrectRef = ndxAnt.Attributes("Id").Value

                                        ' Set the correct reference
                                        If Not CorefDstSetRef(IdToNode(rowNode("Id")), iCorrectRef) Then
                                            ' In fully automatic mode a failed reset is silent and
                                            ' the old reference stays.
                                            If Not bIsFullyAuto Then MsgBox("modAuto/CoreferenceSrcColl: the reference from id=" & rowNode("Id") & " was incorrect, but I am not able to reset it to ref=" & iCorrectRef)
                                        End If

                                        AutoReport("Changed link from " & NodeInfo(IdToNode(rowNode("Id"))) & " to " & NodeInfo(IdToNode(iCorrectRef)))
                                    Else
                                        ' Check what is there
                                        If GetAntStack(ndxAnt) < 0 Then
                                            ' Disputable, no action
                                            If Not bIsFullyAuto Then Call Logging("unable to find anaphoric antecedent of already annotated constituent in source or antecedent collection." & _
                                               CrLf & "from [" & rowNode("Loc") & "].[" & rowNode("Vern") & "] to [" & GetLocation(ndxAnt) & "].[" & NodeText(ndxAnt, True) & "]", True)
                                        End If
                                    End If
                                Else
                                    ' Try to copy features from one to the other
                                    ndxThis = IdToNode(rowNode("Id"))
                                    If rowAnt Is Nothing Then
                                        ndxAnt = Nothing
                                    Else
                                        ndxAnt = IdToNode(rowAnt("Id"))
                                        ' Modification: copy features for the moment at least
                                        If Not CopyFeaturesNode(ndxThis, ndxAnt, strType) Then
                                            Logging("unable to copy features." & _
                                               CrLf & "from [" & rowNode("Loc") & "].[" & rowNode("Vern") & "] to [" & GetLocation(ndxAnt) & "].[" & NodeText(ndxAnt, True) & "]", True)
                                        End If
                                    End If
                                    ' 22-06-2011: Report
                                    AutoReport("Kept " & strType & " link from " & NodeInfo(ndxThis) & " to " & NodeInfo(ndxAnt))

                                    ' 07-11-2012
                                    If rowAnt IsNot Nothing AndAlso strType <> strRefInferred AndAlso Not ndxThis.Attributes("Label").Value Like "*PRN*" Then
                                        ' Deleting the antecedent row makes it unavailable to
                                        ' later source nodes in this pass. Inferred links and
                                        ' nodes whose label contains PRN leave it on the stack.
                                        rowAnt.Delete()
                                    End If
                                End If
                            Else
                                AutoReport("Kept existing " & strType & " at " & NodeInfo(IdToNode(rowNode("Id"))))
                            End If

                        Else

                            ' Do NOT remove nodes just because it does not need resolving
                            ' We have in mind all child nodes of e/IP that do not have a referential status set.
                            If Not MakeUnlinkedNP(rowNode, "Auto", "Element does not need resolving", "") Then
                                strMessage = "modAuto/CoreferenceSrcColl problem. Unable to make an unlinked NP." & CrLf
                                strMessage &= NodeInfo(IdToNode(rowNode("Id"))) & CrLf
                                If Not bIsFullyAuto Then
                                    MsgBox(strMessage)
                                End If
                                Call Logging(strMessage, True)
                            End If

                        End If
                    End If
' All successful paths join here. bSkip is True only for a node linked to its parent, which was
' removed from the source stack, or a cataphoric node. Neither is copied to the antecedent stack.
linkCreated:
                    If Not bSkip Then
                        ' Give it a rowAnt since it is still in the source collection
                        ' rowAnt, not rowChain[rowChain.Length - 1], since rowChain[rowChain.Length - 1] may not point to that node
                        ' And update both ranks
                        Call CopyToAntStack(arRows(i))
                    End If
                End If
            Next

            ' Reached only when the loop finishes or leaves through Exit For; the Exit Sub paths
            ' and exceptions skip this ProfileEnd.
            ProfileEnd("CoreferenceSrcColl", 1)
        Catch ex As Exception
            Call HandleErr("modAuto/CoreferenceSrcColl error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
        End Try
    End Sub
    ''' <summary>
    ''' AddIPtoStack - add the (current) IP to the stack of anaphoric nodes
    ''' </summary>
    ''' <param name="ndxThis"></param>
    ''' <remarks></remarks>
    Private Sub AddIPtoStack(ByRef ndxThis As XmlNode)
        Dim strLabel As String = ""
        Dim strNPtype As String = ""
        Dim strFunction As String = ""
        Dim strPGN As String = ""
        Dim strIPlabel As String = ""
        Dim strVern As String = ""
        Dim strHead As String = ""
        Dim strRefAttr As String = ""
        Dim bIsSpeechIP As Boolean
        Dim iRef As Integer
        Dim iStackId As Integer
        Dim iIpNumber As Integer = -1
        Dim idNode As Integer
        Dim rowNode As DataRow

        Try
            If ndxThis Is Nothing Then Exit Sub

            ' If it is already on the stack, do nothing
            If GetAntStack(ndxThis) >= 0 Then Exit Sub

            idNode = ndxThis.Attributes("Id").Value
            strLabel = ndxThis.Attributes("Label").Value
            ' Only labels that DoLike accepts against strIPstackType go on the stack; others are
            ' silently ignored.
            If Not DoLike(strLabel, strIPstackType) Then Exit Sub

            strIPlabel = strLabel

            ' Add to the AntStack
            strNPtype = "IP"
            strFunction = "Clause"
            ' Failing to get the IP number aborts the run through bInterrupt.
            If Not GetIpNumber(ndxThis, iIpNumber) Then
                bInterrupt = True
                Exit Sub
            End If
            ' Must agree with Person "3", Gender "n" and Number "s" set below.
            strPGN = "3ns"
            strVern = NodeText(ndxThis, True)
            strHead = ""
            bIsSpeechIP = IsSpeechIp(ndxThis)
            strRefAttr = ""
            iRef = -1

            ' One more than the highest StackElId, so it stays unique after rows were deleted
            iStackId = GetUniqueId(tblAntStack, "StackElId")

            rowNode = tblAntStack.NewRow()
            rowNode("StackElId") = iStackId
            rowNode("Id") = idNode
            rowNode("Label") = strLabel
            rowNode("Vern") = strVern
            rowNode("Head") = strHead
            rowNode("Equal") = ""
            rowNode("NPtype") = strNPtype
            rowNode("PGN") = strPGN
            rowNode("GrRole") = strFunction
            rowNode("Coref") = strRefAttr
            rowNode("ChainNum") = 0
            ' Starts at 0; CoreferenceSrcColl recomputes IPdist for every antecedent row on each
            ' pass.
            rowNode("IPdist") = 0
            rowNode("PrefNum") = 0
            rowNode("Ref") = iRef
            rowNode("IPlabel") = strIPlabel
            rowNode("Eval") = 0
            rowNode("ChainIds") = ""
            rowNode("Level") = 1
            rowNode("Loc") = GetLocation(ndxThis)
            ' These columns hold text, so booleans are stored as "True"/"False" and HasCoref as
            ' "0".
            rowNode("IsLocal") = "False"
            rowNode("IsSpeech") = IIf(bIsSpeechIP, "True", "False")
            rowNode("IPpos") = GetIpPosition(ndxThis)
            rowNode("HasCoref") = "0"
            rowNode("IPances") = strIPlabel
            rowNode("Person") = "3"
            rowNode("Gender") = "n"
            rowNode("Number") = "s"
            rowNode("First") = GetFirstWord(ndxThis)
            rowNode("IPnum") = iIpNumber

            ' The row is added only after every column is filled; an exception before this point
            ' leaves the stack unchanged.
            tblAntStack.Rows.Add(rowNode)
        Catch ex As Exception
            Call HandleErr("modAuto/AddIPtoStack error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
        End Try

    End Sub
    ''' <summary>
    ''' HasNonWhTrace - detects a CP child whose eLeaf has an *ICH*-n trace. In that case it stores the ID number (i.e. n) in intId and returns TRUE
    ''' </summary>
    ''' <param name="ndxThis"></param>
    ''' <param name="intId">contains the ID number of the trace</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasNonWhTrace(ByRef ndxThis As XmlNode, ByRef intId As Integer) As Boolean
        Dim ndxChild As XmlNode
        Dim ndxLeaf As XmlNode
        Dim strText As String = ""
        Dim iPos As Integer
        ' Like pattern: ? is exactly one character and * any run. "*ICH*-12" matches, the first
        ' hyphen is at position 6, and Mid from 7 gives 12.
        Const cstrPattern As String = "?ICH?-*"

        Try
            If ndxThis Is Nothing Then Return False

            ' Loop through children
            ndxChild = ndxThis.FirstChild
            ' Only direct children are examined, and the first matching CP child wins.
            Do While ndxChild IsNot Nothing
                ' We need an eTree
                If ndxChild.Name = "eTree" AndAlso ndxChild.Attributes("Label").Value Like "CP*" Then
                    ' Does it have an eLeaf?
                    ndxLeaf = ndxChild("eLeaf")
                    If ndxLeaf IsNot Nothing Then
                        ' Get the text value
                        strText = ndxLeaf.Attributes("Text").Value
                        ' Compare
                        If strText Like cstrPattern Then
                            ' Get the position
                            iPos = InStr(strText, "-")
                            If iPos > 0 Then
                                ' Yes, found one
                                intId = CInt(Mid(strText, iPos + 1))
                                Return True
                            End If
                        End If
                    End If
                End If
                ndxChild = ndxChild.NextSibling
            Loop

            ' All went well, but nothing found
            Return False
        Catch ex As Exception
            Call HandleErr("modAuto/HasNonWhTrace error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' HasNPcataphore - detects children that have #n, where the related child chain has (*-*:n). In that case it stores the ID number (i.e. n) in intId. The procedure returns FALSE in case no such n can be found; otherwise it returns TRUE
    ''' </summary>
    ''' <param name="ndxThis"></param>
    ''' <param name="intId">contains the ID number of the endpoint</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasNPcataphore(ByRef ndxThis As XmlNode, ByRef intId As Integer) As Boolean
        Dim ndxChild As XmlNode
        Dim strText As String = ""
        Dim iPos As Integer
        ' Same pattern and parsing as HasNonWhTrace, but applied to the eLeaf children of this
        ' node itself rather than to those of a CP child.
        Const cstrPattern As String = "?ICH?-*"

        Try
            If ndxThis Is Nothing Then Return False

            ' Loop through children
            ndxChild = ndxThis.FirstChild
            Do While ndxChild IsNot Nothing
                ' We need an eLeaf
                If ndxChild.Name = "eLeaf" Then
                    ' Get the text value
                    strText = ndxChild.Attributes("Text").Value
                    ' Compare
                    If strText Like cstrPattern Then
                        ' Get the position
                        iPos = InStr(strText, "-")
                        If iPos > 0 Then
                            ' Yes, found one
                            intId = CInt(Mid(strText, iPos + 1))
                            Return True
                        End If
                    End If
                End If
                ndxChild = ndxChild.NextSibling
            Loop

            ' All went well, but nothing found
            Return False
        Catch ex As Exception
            Call HandleErr("modAuto/HasNPcataphore error: " & ex.Message & CrLf & ex.StackTrace & CrLf)
            Return False
        End Try

    End Function

#End Region



    Private tblConstraint As DataTable

    ''' <summary>
    ''' Head words of earlier source nodes, in document order. Cleared per file and per section, so
    ''' "mentioned before" never reaches across those boundaries. "-" may be stored, but the checks
    ''' in GetSrcFeatVectorSmall and GetSrcFeatVector test for "-" first.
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
            ' is empty. Each opening bracket here is closed by the matching case of the Select after
            ' the child loop, so both Select blocks must list the same names.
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
            ' Feature 5 is read before this node's head is stored below. It therefore says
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
            ' An empty antecedent table gives the state line alone (no candidates)
            If dtrSrc Is Nothing OrElse tblAnt Is Nothing Then AddTrainingData = False : Exit Function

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
                If ndxThis.Name = "forest" Then
                    ' Integer percentage of forestId against the sibling count. Example: forestId 37
                    ' of 150 gives 3700 \ 150 = 24.
                    iProgress = (ndxThis.Attributes("forestId").Value * 100) \ iNodeCount
                    Status("Learning [" & System.IO.Path.GetFileNameWithoutExtension(strFile) & "] " & iProgress & "%", iProgress)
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



    ''' <summary>
    ''' Label pattern for clause nodes, which IsDisjoint passes to GetParentNode.
    ''' </summary>
    Public strIPtypes As String
    
    ''' <summary>
    ''' Returns False when writing the feature fails, when the user adaptation fails, or on an
    ''' exception. A PGN without ";" is left untouched.
    ''' </summary>
    Private Function MakeCertainPgn(ByRef ndxThis As XmlNode) As Boolean
        '-make a PGN for the selected node, based on the NULL-PGN
        Dim strPGN As String = ""

        Try
            '-get the  first PGN
            strPGN = GetFeature(ndxThis, "NP", "PGN")

            '-is it fully undefined?
            If InStr(strPGN, ";") > 0 Then
                ' Fully automatic mode keeps the first alternative, e.g. "3ms;3fs" becomes "3ms",
                ' and writes it back to the node's NP feature. Otherwise the user is asked.
                If bIsFullyAuto Then
                    '-take the first one
                    strPGN = Split(strPGN, ";")(0)
                    If Not AddFeature(pdxCurrentFile, ndxThis, "NP", "PGN", strPGN) Then
                        MakeCertainPgn = False : Exit Function
                    End If
                Else
                    '-ask adapt
                    If Not UserAdaptPGN(ndxThis, strPGN, True) Then
                        MakeCertainPgn = False : Exit Function
                    End If
                End If
            End If

            '- ok
            MakeCertainPgn = True
        Catch ex As Exception
            HandleErr("modAuto/MakeCertainPgn error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            MakeCertainPgn = False
        End Try
    End Function

    ''' <summary>
    ''' This is the row-based counterpart of MakeCertainPgn. It edits the DataRow's PGN column, not
    ''' the XML feature, and in fully automatic mode it uses GetCommonPGN instead of the first
    ''' alternative.
    ''' </summary>
    Private Function IsCertainPgn(ByRef dtrThis As DataRow) As Boolean
        Dim strPGN As String = ""
        Dim ndxThis As XmlNode = Nothing

        Try
            strPGN = dtrThis("PGN")

            ' Is it fully undefined?
            If InStr(strPGN, ";") > 0 Then
                If bIsFullyAuto Then
                    dtrThis("PGN") = GetCommonPGN(strPGN)
                    Return True
                End If

                '-ask adapt
                ndxThis = IdToNode(dtrThis("Id"))
                ' Declining the prompt still falls through to Return True and leaves the ambiguous
                ' value in the row. Callers' "Not IsCertainPgn" branches are therefore reached
                ' only after an exception.
                If UserAdaptPGN(ndxThis, strPGN, True) Then
                    dtrThis("PGN") = strPGN
                End If
            End If

            '- ok
            Return True
        Catch ex As Exception
            HandleErr("modAuto/IsCertainPgn error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

#Region "Consistency"

    ''' <summary>
    ''' Return codes follow the module convention: -1 for a missing row or an error, 0 for no
    ''' conflict, 1 for a conflict. The same person gives 0, "unknown" on either side gives 1, and a
    ''' source of "empty" gives 0. Any other difference, including an antecedent of "empty", gives
    ''' 1.
    ''' </summary>
    Private Function CnsAgrPerson(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsAgrPerson = -1 : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not IsCertainPgn(dtrSrc) Then
                CnsAgrPerson = 0 : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not IsCertainPgn(dtrAnt) Then
                CnsAgrPerson = 0 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")
            strAnts = dtrAnt("PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                CnsAgrPerson = 0 : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                CnsAgrPerson = 0 : Exit Function
            End If

            '- if their persons are the same they are in agreement
            If strSrcGn(0) = strAntsGn(0) Then
                CnsAgrPerson = 0 : Exit Function
            End If

            '- one of them must be partially specific
            If strSrcGn(0) = "unknown" OrElse strAntsGn(0) = "unknown" Then
                CnsAgrPerson = 1 : Exit Function
            ElseIf strSrcGn(0) = "empty" Then
                CnsAgrPerson = 0 : Exit Function
            ElseIf strAntsGn(0) = "empty" Then
            End If

            CnsAgrPerson = 1
        Catch ex As Exception
            HandleErr("modAuto/CnsAgrPerson error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsAgrPerson = -1
        End Try
    End Function

    Private Function AgrPerson(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow, ByVal intSrc As Integer, ByVal intDst As Integer) As Boolean
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                AgrPerson = False : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not IsCertainPgn(dtrSrc) Then
                AgrPerson = False : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not IsCertainPgn(dtrAnt) Then
                AgrPerson = False : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")
            strAnts = dtrAnt("PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                AgrPerson = False : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                AgrPerson = False : Exit Function
            End If

            ' With Option Strict Off, each person slot string is converted for comparison with the
            ' Integer arguments. True needs the two person values to equal intSrc and intDst
            ' respectively.
            AgrPerson = strSrcGn(0) = intSrc AndAlso strAntsGn(0) = intDst
        Catch ex As Exception
            HandleErr("modAuto/AgrPerson error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            AgrPerson = False
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when exactly one side is in direct speech and the pair is subject and subject, or
    ''' an IMV argument source against a subject antecedent. Returns 0 otherwise, and -1 on a
    ''' missing row or an error.
    ''' </summary>
    Private Function CnsNoCrossEqSubject(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        '-checks is no crossed SPE EQ SUBJ-ar
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsNoCrossEqSubject = -1 : Exit Function
            End If

            '-are source and antecedent in the same speech?
            '-  last time it was checked that the topic maker and topic itself do not belong
            '-  to the same speech, so we may be sure that antecedent and source do not belong
            '-  to the same speech
            Dim bIsSPESrc As Boolean = dtrSrc("IsSpeech") Like "True"
            Dim bIsSPEAnt As Boolean = dtrAnt("IsSpeech") Like "True"

            ' Crossing is tested only when exactly one of the two is in speech. The IsSpeech field
            ' counts as set only when it matches the pattern "True".
            If (bIsSPEAnt And bIsSPESrc) OrElse (Not bIsSPEAnt And Not bIsSPESrc) Then
                '-everything is ok, return OK (0)
                CnsNoCrossEqSubject = 0 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("GrRole")
            strAnts = dtrAnt("GrRole")

            '-if source and antecedent are both Subject
            If strSrc = "Subject" AndAlso strAnts = "Subject" Then
                CnsNoCrossEqSubject = 1 : Exit Function
            End If

            '-if source is IMV Argument and antecedent is Subject
            If dtrSrc("IPlabel") Like "*IMV*" AndAlso strSrc = "Argument" AndAlso strAnts = "Subject" Then
                CnsNoCrossEqSubject = 1 : Exit Function
            End If

            '-everything is ok
            CnsNoCrossEqSubject = 0
        Catch ex As Exception
            HandleErr("modAuto/CnsNoCrossEqSubject error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsNoCrossEqSubject = -1
        End Try
    End Function

    Private Function CnsNoCrossAgrPerson(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        '-returns 1 if source and a nonpossesive drct-spe are not in agreement
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String
        Dim bIsSrcSpeDrct As Boolean
        Dim bIsAntSpeDrct As Boolean

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsNoCrossAgrPerson = -1 : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not IsCertainPgn(dtrSrc) Then
                CnsNoCrossAgrPerson = 0 : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not IsCertainPgn(dtrAnt) Then
                CnsNoCrossAgrPerson = 0 : Exit Function
            End If

            '-is either drct-spe or not?
            bIsSrcSpeDrct = dtrSrc("IPlabel") Like "*SPE*"
            bIsAntSpeDrct = dtrAnt("IPlabel") Like "*SPE*"

            '- either all or none should be drct, continue normally
            If (bIsAntSpeDrct And bIsSrcSpeDrct) OrElse (Not bIsAntSpeDrct And Not bIsSrcSpeDrct) Then
                CnsNoCrossAgrPerson = 0 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")
            strAnts = dtrAnt("PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                CnsNoCrossAgrPerson = 0 : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                CnsNoCrossAgrPerson = 0 : Exit Function
            End If

            ' This is reversed relative to CnsAgrPerson. Across a direct-speech boundary an
            ' identical person is the conflict (1), e.g. person 1 inside speech against person 1
            ' outside; differing specific persons end in 0.
            If strSrcGn(0) = strAntsGn(0) Then
                CnsNoCrossAgrPerson = 1 : Exit Function
            End If

            '- a possibility "perhaps he has changed face into the Black's? no, it could not happen
            If strSrcGn(0) = "unknown" OrElse strAntsGn(0) = "unknown" Then
                CnsNoCrossAgrPerson = 1 : Exit Function
            ElseIf strSrcGn(0) = "empty" Then
                CnsNoCrossAgrPerson = 0 : Exit Function
            ElseIf strAntsGn(0) = "empty" Then
                CnsNoCrossAgrPerson = 1 : Exit Function
            End If

            '-it was ambiguous and have to clear the ambiguity
            CnsNoCrossAgrPerson = 0
        Catch ex As Exception
            HandleErr("modAuto/CnsNoCrossAgrPerson error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsNoCrossAgrPerson = -1
        End Try
    End Function

    Private Function CnsAgrGenderNumber(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsAgrGenderNumber = -1 : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not IsCertainPgn(dtrSrc) Then
                CnsAgrGenderNumber = -1 : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not IsCertainPgn(dtrAnt) Then
                CnsAgrGenderNumber = -1 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")
            strAnts = dtrAnt("PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                CnsAgrGenderNumber = -1 : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                CnsAgrGenderNumber = -1 : Exit Function
            End If

            '-if they are same, it is OK
            If strSrcGn(1) = strAntsGn(1) AndAlso strSrcGn(2) = strAntsGn(2) Then
                CnsAgrGenderNumber = 0 : Exit Function
            End If

            '- if any of them is unknown, they disagree
            If strSrcGn(1) = "unknown" OrElse strAntsGn(1) = "unknown" OrElse _
                strSrcGn(2) = "unknown" OrElse strAntsGn(2) = "unknown" Then
                CnsAgrGenderNumber = 1 : Exit Function
            End If

            '-ok, if one of them are not specified, check the other
            If strSrcGn(1) = "empty" Then
                ' With an empty source gender only the number decides. A source of (empty, s)
                ' against an antecedent of (m, s) gives 0, while differing numbers give 1 even
                ' when the antecedent number is "empty".
                If strSrcGn(2) = strAntsGn(2) OrElse strSrcGn(2) = "empty" Then
                    CnsAgrGenderNumber = 0 : Exit Function
                Else
                    CnsAgrGenderNumber = 1 : Exit Function
                End If
            End If

            ' AndAlso binds tighter than OrElse. This reads as (antecedent gender empty and
            ' numbers equal) or (antecedent number empty and genders equal).
            If strAntsGn(1) = "empty" AndAlso strSrcGn(2) = strAntsGn(2) _
            OrElse strAntsGn(2) = "empty" AndAlso strSrcGn(1) = strAntsGn(1) Then
                CnsAgrGenderNumber = 0 : Exit Function
            End If

            If strAntsGn(1) = "empty" AndAlso strAntsGn(2) = "empty" Then
                CnsAgrGenderNumber = 0 : Exit Function
            End If

            CnsAgrGenderNumber = 1
        Catch ex As Exception
            HandleErr("modAuto/CnsAgrGenderNumber error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsAgrGenderNumber = -1
        End Try
    End Function

    ''' <summary>
    ''' Missing nodes or a PGN that could not be made certain count as agreement (True). A PGN that
    ''' SplitAgree cannot split counts as disagreement.
    ''' </summary>
    Private Function AgreePGN(ByRef ndxSrc As XmlNode, ByRef ndxAnt As XmlNode) As Boolean
        '-checks, if ndxSrc and ndxAnt has common P, G and N, and if it is, process them
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If ndxSrc Is Nothing OrElse ndxAnt Is Nothing Then
                AgreePGN = True : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not MakeCertainPgn(ndxSrc) Then
                AgreePGN = True : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not MakeCertainPgn(ndxAnt) Then
                AgreePGN = True : Exit Function
            End If

            '-get the necessary information
            strSrc = GetFeature(ndxSrc, "NP", "PGN")
            strAnts = GetFeature(ndxAnt, "NP", "PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                AgreePGN = False : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                AgreePGN = False : Exit Function
            End If

            '-check!
            For i As Integer = 0 To 2
                ' A slot fails only when both sides are specific and different. Person "3" against
                ' "unknown" passes, while gender "m" against "f" fails.
                If strSrcGn(i) <> strAntsGn(i) AndAlso Not DoLike(strSrcGn(i), "unknown|empty") AndAlso Not DoLike(strAntsGn(i), "unknown|empty") Then
                    AgreePGN = False : Exit Function
                End If
            Next

            AgreePGN = True
        Catch ex As Exception
            HandleErr("modAuto/AgreePGN error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            AgreePGN = False
        End Try
    End Function

    ''' <summary>
    ''' Stricter than AgreePGN: gender and number must be identical strings, so "unknown" or "empty"
    ''' on one side only is a disagreement. Person is ignored.
    ''' </summary>
    Private Function AgreeGN(ByRef ndxSrc As XmlNode, ByRef ndxAnt As XmlNode) As Boolean
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If ndxSrc Is Nothing OrElse ndxAnt Is Nothing Then
                AgreeGN = True : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not MakeCertainPgn(ndxSrc) Then
                AgreeGN = True : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not MakeCertainPgn(ndxAnt) Then
                AgreeGN = True : Exit Function
            End If

            '-get the necessary information
            strSrc = GetFeature(ndxSrc, "NP", "PGN")
            strAnts = GetFeature(ndxAnt, "NP", "PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                AgreeGN = False : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                AgreeGN = False : Exit Function
            End If

            '-check!
            For i As Integer = 1 To 2
                If strSrcGn(i) <> strAntsGn(i) Then
                    AgreeGN = False : Exit Function
                End If
            Next

            AgreeGN = True
        Catch ex As Exception
            HandleErr("modAuto/AgreeGN error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            AgreeGN = False
        End Try
    End Function

    ''' <summary>
    ''' This is not the negation of AgreePGN. Any difference in person, gender or number, including
    ''' "unknown" against a value, is a mismatch, and every failure path also returns True.
    ''' </summary>
    Private Function MismatchPGN(ByRef ndxSrc As XmlNode, ByRef ndxAnt As XmlNode) As Boolean
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If ndxSrc Is Nothing OrElse ndxAnt Is Nothing Then
                MismatchPGN = True : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not MakeCertainPgn(ndxSrc) Then
                MismatchPGN = True : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not MakeCertainPgn(ndxAnt) Then
                MismatchPGN = True : Exit Function
            End If

            '-get the necessary information
            strSrc = GetFeature(ndxSrc, "NP", "PGN")
            strAnts = GetFeature(ndxAnt, "NP", "PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                MismatchPGN = True : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                MismatchPGN = True : Exit Function
            End If

            '-check!
            For i As Integer = 0 To 2
                If strSrcGn(i) <> strAntsGn(i) Then
                    MismatchPGN = True : Exit Function
                End If
            Next

            MismatchPGN = False
        Catch ex As Exception
            HandleErr("modAuto/MismatchPGN error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            MismatchPGN = True
        End Try
    End Function

    Private Function CnsAgrGenderSrc(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        '- if the Ant is_sp_dr, then, its gender/s should agree with
        '-  the speaker gender/s (hence, with the src gender/s)
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsAgrGenderSrc = -1 : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not IsCertainPgn(dtrSrc) Then
                CnsAgrGenderSrc = 0 : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not IsCertainPgn(dtrAnt) Then
                CnsAgrGenderSrc = 0 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")
            strAnts = dtrAnt("PGN")

            '- now, is it the same PGN?
            If Not SplitAgree(strSrc, strSrcGn(0), strSrcGn(1), strSrcGn(2)) Then
                CnsAgrGenderSrc = -1 : Exit Function
            End If

            If Not SplitAgree(strAnts, strAntsGn(0), strAntsGn(1), strAntsGn(2)) Then
                CnsAgrGenderSrc = -1 : Exit Function
            End If

            '-if G-s agree, it is OK
            If strSrcGn(1) = strAntsGn(1) Then
                CnsAgrGenderSrc = 0 : Exit Function
            End If

            '-if one of them has a single gender, they disagree
            If strSrcGn(1).Length = 1 Then
                CnsAgrGenderSrc = 1 : Exit Function
            ElseIf strAntsGn(1).Length = 1 Then
                CnsAgrGenderSrc = 1 : Exit Function
            End If

            CnsAgrGenderSrc = 0
        Catch ex As Exception
            HandleErr("modAuto/CnsAgrGenderSrc error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsAgrGenderSrc = -1
        End Try
    End Function

    Private Function CnsAgrClause(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Dim strSrc As String
        Dim strAnts As String
        Dim strSrcGn(2) As String
        Dim strAntsGn(2) As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsAgrClause = -1 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")

            '-if the antecedent has null-object PGN no references may occur in it
            If CStr(dtrAnt("PGN")) = "3ns" AndAlso dtrAnt("Label") Like "IP-*" Then
                If DoLike(strSrc, "3s|3ns") Then
                    CnsAgrClause = 0 : Exit Function
                Else
                    CnsAgrClause = 1 : Exit Function
                End If
            End If

            CnsAgrClause = 0
        Catch ex As Exception
            HandleErr("modAuto/CnsAgrClause error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsAgrClause = -1
        End Try
    End Function

    Private Function CnsNoClause(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        '-if the Ant is null-object clause, no referencs may point to it
        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsNoClause = -1 : Exit Function
            End If

            '-if the antecedent is a null-object clause
            If dtrAnt("Label") Like "IP-*" Then
                CnsNoClause = 1 : Exit Function
            End If

            CnsNoClause = 0
        Catch ex As Exception
            HandleErr("modAuto/CnsNoClause error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsNoClause = -1
        End Try
    End Function

    Private Function CnsAgree(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Dim strSrc As String
        Dim strAnts As String

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsAgree = -1 : Exit Function
            End If

            '- is the syntactic source function certain?
            If Not IsCertainPgn(dtrSrc) Then
                CnsAgree = 0 : Exit Function
            End If

            '- is the syntactic antecedent function certain?
            If Not IsCertainPgn(dtrAnt) Then
                CnsAgree = 0 : Exit Function
            End If

            '-get the necessary information
            strSrc = dtrSrc("PGN")
            strAnts = dtrAnt("PGN")

            '-just compare the first letter, it should be the clause
            If strAnts = strSrc Then
                CnsAgree = 0 : Exit Function
            ElseIf Left(strAnts, 1) <> Left(strSrc, 1) Then
                CnsAgree = 1 : Exit Function
            ElseIf strAnts = "unknown" OrElse strSrc = "unknown" Then
                CnsAgree = 1 : Exit Function
            ElseIf strSrc = "empty" Then
                CnsAgree = 0 : Exit Function
            ElseIf strAnts = "empty" Then
                CnsAgree = 1 : Exit Function
            End If

            ' Drop the first letter so the remainder can be compared on its own, e.g. "3ms"
            ' becomes "ms".
            strAnts = Mid(strAnts, 2)
            strSrc = Mid(strSrc, 2)

            If strAnts = "ms" OrElse strAnts = "fs" OrElse strAnts = "ns" Then
                If strSrc = "s" Then
                End If
            End If
            ' Any pair reaching this line, with the same first letter but different strings, is
            ' reported as a conflict.
            CnsAgree = 1
        Catch ex As Exception
            HandleErr("modAuto/CnsAgree error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsAgree = -1
        End Try
    End Function

    ''' <summary>
    ''' Gives 1 when IsDisjoint is True for the two nodes looked up by Id. An Id that resolves to
    ''' Nothing therefore also yields 1.
    ''' </summary>
    Private Function CnsDisjoint(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        '-checks if source and antecedent are disjoint
        Dim ndxSrc As XmlNode
        Dim ndxAnt As XmlNode

        Try
            '-is source or antecedent undefined
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                CnsDisjoint = -1 : Exit Function
            End If

            '-get the nodes
            ndxSrc = IdToNode(dtrSrc("Id"))
            ndxAnt = IdToNode(dtrAnt("Id"))

            '-if they are disjoint
            If IsDisjoint(ndxSrc, ndxAnt) Then
                CnsDisjoint = 1 : Exit Function
            End If

            CnsDisjoint = 0
        Catch ex As Exception
            HandleErr("modAuto/CnsDisjoint error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CnsDisjoint = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns True when source and antecedent share the same governing parent (same Id). The
    ''' domain depends on the source: the nearest PP, the nearest NP for PRO$/NPR$ labels, and
    ''' otherwise an strIPtypes clause. Null input or an exception also gives True, whereas a
    ''' failure inside CompareNodes (-1) gives False.
    ''' </summary>
    Public Function IsDisjoint(ByRef ndxSrc As XmlNode, ByRef ndxAnt As XmlNode) As Boolean
        '-checks, if it is disjoint
        Dim nodParentSrc As XmlNode
        Dim nodParentAnt As XmlNode

        Try
            '-they are undefined
            If ndxSrc Is Nothing OrElse ndxAnt Is Nothing Then
                IsDisjoint = True : Exit Function
            End If

            '-check if special grammar for PP applies
            nodParentSrc = GetParentNode(ndxSrc, "PP*", strIPtypes)

            If Not nodParentSrc Is Nothing Then
                nodParentAnt = GetParentNode(ndxAnt, "PP*", strIPtypes)
                ' An antecedent with no PP parent compares as unequal here, giving False.
                IsDisjoint = CompareNodes(nodParentSrc, nodParentAnt) = 1
                Exit Function
            End If

            '-for unheaded relatives we need also special grammar
            Dim strSrc As String = ndxSrc.Attributes("Label").Value
            Dim strAnt As String = ndxAnt.Attributes("Label").Value

            ' An antecedent label containing LFD is checked only when the source is not one of
            ' these possessive labels, and then it never counts as disjoint.
            If DoLike(strSrc, "PRO$*|NPR$*") Then
                nodParentSrc = GetParentNode(ndxSrc, "NP|NP-*", strIPtypes)
                nodParentAnt = GetParentNode(ndxAnt, "NP|NP-*", strIPtypes)
                IsDisjoint = CompareNodes(nodParentSrc, nodParentAnt) = 1
                Exit Function
            ElseIf DoLike(strAnt, "*LFD*") Then
                IsDisjoint = False
                Exit Function
            End If

            '-if source is a relative pronoun of an intimate ip we go to IP
            nodParentSrc = GetParentNode(ndxSrc, strIPtypes, "")
            nodParentAnt = GetParentNode(ndxAnt, strIPtypes, "")

            '-check for equality
            IsDisjoint = CompareNodes(nodParentSrc, nodParentAnt) = 1
        Catch ex As Exception
            HandleErr("modAuto/IsDisjoint error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            IsDisjoint = True
        End Try
    End Function

    ''' <summary>
    ''' Nodes count as equal when their Id attribute values match, not by reference. Two Nothing
    ''' nodes are equal (1) and one Nothing is unequal (0). A node without an Id attribute raises,
    ''' which returns -1.
    ''' </summary>
    Private Function CompareNodes(ByRef ndxSrc As XmlNode, ByRef ndxAnt As XmlNode) As Integer
        'returns 1 if nodes are equal
        Try
            '- one is null
            If ndxSrc Is Nothing Then
                If ndxAnt Is Nothing Then
                    CompareNodes = 1
                Else
                    CompareNodes = 0
                End If
                Exit Function
            ElseIf ndxAnt Is Nothing Then
                '- they are not null or equal
                CompareNodes = 0
                Exit Function
            End If

            If ndxSrc.Attributes("Id").Value = ndxAnt.Attributes("Id").Value Then
                CompareNodes = 1 : Exit Function
            End If

            CompareNodes = 0
        Catch ex As Exception
            HandleErr("modAuto/CompareNodes error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            CompareNodes = -1
        End Try
    End Function

#End Region


    Public strNearDem As String

    '--CnsNPtypeRel--
    'DESCRIPTION:   Calculates type relation between source and antecedent
    '               This only makes sense if both entities are in an anaphoric relation
    '               Don't use this constraint together with others from the same type then.
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - Ant should have strongest weight
    '               1, 3, 4 - Ant should have weaker weight
    '               5 - Can't tell
    '               -1 - error
    Private Function CnsNPtypeRel(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            Dim strSrcType As String
            Dim strAntType As String
            ' With Option Strict Off, a DBNull NPtype throws on assignment, and the Catch turns
            ' that into -1.
            strSrcType = dtrSrc("NPtype")
            strAntType = dtrAnt("NPtype")
            ' The key is "source > antecedent", so direction matters: "Pro > DefNP" gives 3 but
            ' "DefNP > Pro" gives 4. Any pair not listed, including unknown types, falls to 5.
            Select Case strSrcType & " > " & strAntType
                ' Lower values mean a stronger antecedent, and 5 means no preference.
                Case "ZeroSbj > ZeroSbj", "ZeroSbj > Pro", "Proper > Proper" : Return 0
                Case "Pro > Pro" : Return 1
                Case "DefNP > DefNP", "Pro > DefNP" : Return 3
                Case "DefNP > Pro", "DemNP > DemNP", "Pro > Proper", "DefNP > Proper",
                     "DemNP > Proper", "Pro > DemNP", "Pro > ZeroSbj", "Proper > DefNP",
                     "Proper > Pro" : Return 4
                Case Else
                    Return 5
            End Select

        Catch ex As Exception
            HandleErr("modAuto/CnsNPtypeRel error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsGrRoleRel--
    'DESCRIPTION:   Calculates role relation between source and antecedent
    '               This only makes sense if both entities are in an anaphoric relation
    '               Don't use this constraint together with others from the same type then.
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - Ant should have strongest weight
    '               3, 4 - Ant should have weaker weight
    '               5 - Can't tell
    '               -1 - error
    Private Function CnsGrRoleRel(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            Dim strSrcGr As String
            Dim strAntGr As String
            strSrcGr = dtrSrc("GrRole")
            strAntGr = dtrAnt("GrRole")

            Select Case strSrcGr & " > " & strAntGr
                ' Only a Subject-to-Subject pair gets the strongest weight.
                Case "Subject > Subject" : Return 0
                Case "PossDet > Subject" : Return 3
                Case "PPobject > PPobject", "Subject > PossDet",
                     "Subject > Argument", "Subject > PPobject", "PPobject > Subject",
                     "Argument > Subject", "PossDet > PossDet", "Argument > Argument",
                     "PossDet > PPobject", "PossDet > Argument" : Return 4
                Case Else : Return 5
            End Select

        Catch ex As Exception
            HandleErr("modAuto/CnsGrRoleRel error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsGrRoleSrc--
    'DESCRIPTION:   Calculates source role rank
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - strongest
    '               3 - weaker
    '               5 - neutral
    '               -1 - error
    Private Function CnsGrRoleSrc(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing Then
                Return -1
            End If

            Dim strGrRole As String
            strGrRole = dtrSrc("GrRole")

            Select Case strGrRole
                Case "Subject" : Return 0
                Case "PossDet", "PPobject", "Argument" : Return 3
                Case Else : Return 5
            End Select

        Catch ex As Exception
            HandleErr("modAuto/CnsGrRoleSrc error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsGrRoleDst--
    'DESCRIPTION:   Calculates destination role rank
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - strongest
    '               3 - weakest
    '               -1 - error
    Private Function CnsGrRoleDst(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrAnt Is Nothing Then
                Return -1
            End If

            Dim strGrRole As String
            strGrRole = dtrAnt("GrRole")

            Select Case strGrRole
                Case "Subject" : Return 0
                Case "PossDet", "Argument", "LeftDis" : Return 1
                Case "PPobject" : Return 2
                ' This ranker has no neutral value, so unlisted roles and unknown values get the
                ' weakest rank, 3.
                Case Else : Return 3
            End Select

        Catch ex As Exception
            HandleErr("modAuto/CnsGrRoleDst error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsNPtypeSrc--
    'DESCRIPTION:   Calculates source type rank
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - strongest
    '               5 - neutral
    '               6 - weakest
    '               -1 - error
    Private Function CnsNPtypeSrc(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing Then
                Return -1
            End If

            Dim strNPtype As String
            strNPtype = dtrSrc("NPtype")

            Select Case strNPtype
                Case "ZeroSbj" : Return 0
                ' Dem and PossPro share the Pro rank as source, but CnsNPtypeDst does not list
                ' them, so as antecedent they get 5.
                Case "Pro", "Dem", "PossPro" : Return 1
                Case "Proper" : Return 2
                Case "DefNP", "AnchoredNP" : Return 3
                Case "DemNP" : Return 4
                Case "IndefNP" : Return 6
                ' Unlisted source types rank 5, between DemNP (4) and IndefNP (6).
                Case Else : Return 5
            End Select

        Catch ex As Exception
            HandleErr("modAuto/CnsNPtypeSrc error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsNPtypeDst--
    'DESCRIPTION:   Calculates destination type rank
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - strongest
    '               5 - weakest
    '               -1 - error
    Private Function CnsNPtypeDst(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrAnt Is Nothing Then
                Return -1
            End If

            Dim strNPtype As String
            strNPtype = dtrAnt("NPtype")

            Select Case strNPtype
                Case "ZeroSbj" : Return 0
                Case "Pro" : Return 1
                Case "Proper" : Return 2
                Case "DefNP", "AnchoredNP" : Return 3
                Case "DemNP" : Return 4
                Case Else : Return 5
            End Select

        Catch ex As Exception
            HandleErr("modAuto/CnsNPtypeDst error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--IsNearDem--
    'DESCRIPTION:   Checks whether the row is a near demonstrative
    'PARAMETERS:    Row to check
    'RETURNS:       True - near demonstrative (or no row)
    '               False - not a near demonstrative, or error
    Private Function IsNearDem(ByRef dtrThis As DataRow) As Boolean
        Try
            ' No row counts as near, so a caller that negates this treats a missing row as not
            ' qualifying.
            If dtrThis Is Nothing Then
                Return True
            End If
            ' AndAlso ensures Vern is only matched for Dem rows. strNearDem must hold the pattern
            ' before this is called.
            Return (CStr(dtrThis("NPtype")) = "Dem") AndAlso _
                DoLike(dtrThis("Vern"), strNearDem)
        Catch ex As Exception
            HandleErr("modAuto/IsNearDem error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    '--CnsNearDem--
    'DESCRIPTION:   Checks a near demonstrative source against a non-near antecedent
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       1 - near demonstrative source, antecedent already has a coreference
    '               0 - otherwise
    '               -1 - error
    Private Function CnsNearDem(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            ' This only fires when the source is a near demonstrative and the antecedent is not.
            ' The null rows that IsNearDem treats as near are already rejected above.
            If IsNearDem(dtrSrc) AndAlso Not IsNearDem(dtrAnt) Then
                'If the antecedent of a near deictic already has a coreference,
                'mark it
                If HasCoref(IdToNode(dtrAnt("Id"))) Then
                    Return 1
                End If
            End If

            Return 0

        Catch ex As Exception
            HandleErr("modAuto/CnsNearDem error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsEqHead--
    'DESCRIPTION:   Calculates Head-> Equal feature matching weighting
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       1 - no equal head match, weaker
    '               0 - equal head match (or no head), stronger
    '               -1 - error
    Private Function CnsEqHead(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            Dim strHead As String
            strHead = dtrSrc("Head")

            ' An empty source head counts as a match (0), so a missing head is never penalised.
            If strHead = "" Then
                Return 0
            End If

            ' The source head is the Like pattern, so wildcard characters in it (*, ?, #, [) act
            ' as pattern syntax. Without them this is a plain equality test.
            If dtrAnt("Head").ToString Like strHead Then
                Return 0
            End If

            ' Appending "" turns a DBNull Equal value into an empty string, which avoids a cast
            ' error.
            If IsInSemiStack(CStr(dtrAnt("Equal") & ""), strHead, ";") Then
                Return 0
            End If

            If ChainDictHas(strHead, dtrAnt("Head"), dtrAnt("Equal")) Then
                Return 0
            End If

            Return 1

        Catch ex As Exception
            HandleErr("modAuto/CnsEqHead error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--GetPrefNum--
    'DESCRIPTION:   Calculates preference value (smaller = stronger)
    'PARAMETERS:    Source row
    'RETURNS:       0-100 - strongest (least value)
    '               -1 - error
    Private Function GetPrefNum(ByRef dtrSrc As DataRow) As Integer
        Try
            If dtrSrc Is Nothing Then
                Return -1
            End If

            Dim intNPtype As Integer
            Dim intGrRole As Integer
            ' Nothing is passed for the antecedent because the source rankers only read the source
            ' row.
            intNPtype = CnsNPtypeSrc(dtrSrc, Nothing)
            intGrRole = CnsGrRoleSrc(dtrSrc, Nothing)

            If intNPtype < 0 OrElse intGrRole < 0 Then
                Return -1
            End If

            ' Type rank times ten plus role rank keeps the role as the lower digit. Role rank
            ' never exceeds 5, so the type always decides first. Example: Pro as Subject gives
            ' 1*10+0 = 10, and IndefNP as PossDet gives 6*10+3 = 63. The largest possible value is
            ' 65.
            Return intNPtype * 10 + intGrRole

        Catch ex As Exception
            HandleErr("modAuto/GetPrefNum error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function


    '--CnsIPdist--
    'DESCRIPTION:   Gets difference in IPs between source and antecedent
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       x>=0 - difference in IPs between source and antecedent
    '               -1 - error
    Private Function CnsIPdist(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            Dim intSrc As Integer, intAnt As Integer
            ' A DBNull or non-numeric IPnum throws here and ends up as -1 through the Catch.
            intSrc = dtrSrc("IPnum")
            intAnt = dtrAnt("IPnum")

            ' A negative IP number on either side gives 0. It is treated like the same sentence,
            ' not as an error.
            If intSrc < 0 OrElse intAnt < 0 Then
                Return 0
            End If

            ' This is the absolute difference, so the order does not matter. Example: IPnum 7 and
            ' 4 give 3 either way.
            If intSrc > intAnt Then
                Return intSrc - intAnt
            Else
                Return intAnt - intSrc
            End If

        Catch ex As Exception
            HandleErr("modAuto/CnsIPdist error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function


    '--CnsNoCataphore--
    'DESCRIPTION:   Filters out cataphores
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0 - not cataphore, can be an antecedent
    '               1 - cataphore, enough to exclude it
    '               -1 - error
    Private Function CnsNoCataphore(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            ' A candidate with a higher Id than the source is counted as a cataphore. Equal Ids
            ' give 0. IIf returns Object, which is converted to Integer because Option Strict is
            ' Off.
            Return IIf(dtrAnt("Id") > dtrSrc("Id"), 1, 0)

        Catch ex As Exception
            HandleErr("modAuto/CnsNoCataphore error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--CnsAmbiguity--
    'DESCRIPTION:   Calculates ambiguity (number of candidates within given sentence distance)
    'PARAMETERS:    Source and Antecedent row
    'RETURNS:       0..n - presumed (candidates within same sentence)
    '               -1 - error
    Private Function CnsAmbiguity(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow) As Integer
        ' Declared outside the Try so the count starts at zero on each call.
        Dim intDiagnostic As Integer = 0
        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then
                Return -1
            End If

            ProfileStart("CnsAmbiguity", 2)

            Dim dtrAmbiguous() As DataRow
            Dim intAntDist As Integer, nodAntIp As XmlNode
            intAntDist = dtrAnt("IPdist")
            nodAntIp = GetIpAncestor(IdToNode(dtrAnt("Id")))
            ' This takes every stacked antecedent at the same IP distance, including dtrAnt
            ' itself. That row is counted too if it passes the same tests. tblAntStack must be
            ' filled before this runs.
            dtrAmbiguous = tblAntStack.Select("IPdist=" & intAntDist)

            For i As Integer = 0 To dtrAmbiguous.Length - 1
                'Ambiguous next?
                Select Case dtrAmbiguous(i)("NPtype")
                    ' NPtypes not listed here or under the ignored case are skipped, just like the
                    ' ignored ones.
                    Case "Proper", "DefNP", "DemNP", "Bare", "IndefNP", "unknown", "FullNP", "Dem", "Pro"
                        If Not HasLink(tblSrcStack, dtrAmbiguous(i)("Id")) Then
                            'If not already linked, see if it matches
                            If CnsAgrGenderNumber(dtrSrc, dtrAmbiguous(i)) = 0 Then
                                'If matches, then this matches copy is also an antecedent candidate
                                If nodAntIp Is Nothing Then
                                    intDiagnostic += 1
                                ElseIf GetIpAncestor(IdToNode(dtrAmbiguous(i)("Id"))) Is nodAntIp Then
                                    'If ambiguous other antecedent is in same sentence and it matches too!
                                    intDiagnostic += 1
                                Else
                                    'If ambiguous candidate is in other sentence, ignore (has had its chance)
                                End If
                            Else
                                'If doesn't match, then it doesn't matter
                            End If
                        Else
                            'If already linked, it doesn't matter
                        End If
                    Case "ZeroSbj", "Trace", "QuantNP" 'We don't care about these
                End Select
            Next

            ProfileEnd("CnsAmbiguity", 2)

            Return intDiagnostic

        Catch ex As Exception
            HandleErr("modAuto/CnsAmbiguity error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return -1
        End Try
    End Function

    '--HasLink--
    'DESCRIPTION:   Checks whether a row in the table refers to the given node Id
    'PARAMETERS:    Table and node Id
    'RETURNS:       True: a link between Id and the rows was found
    '               False: either no link exists, an error occurred or one (or both) params were invalid
    Private Function HasLink(ByRef tblThis As DataTable, ByVal intId As Integer) As Boolean
        Try
            ' Negative Ids never match, and a missing table means no link.
            If tblThis Is Nothing OrElse intId < 0 Then
                Return False
            End If
            For intRow As Integer = 0 To tblThis.Rows.Count - 1
                ' The "" check skips rows with a DBNull Ref before the numeric comparison, and
                ' AndAlso keeps the comparison from running on them.
                If (tblThis.Rows(intRow)("Ref") & "") <> "" AndAlso tblThis.Rows(intRow)("Ref") = intId Then
                    Return True
                End If
            Next
            Return False

        Catch ex As Exception
            HandleErr("modAuto/HasLink error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function


    ' MODULE-GLOBAL VARS
    Dim loc_intSelNodeId As Integer
    ''' <summary>
    ''' Counts every NP that ChunkWalk puts on the source stack.
    ''' </summary>
    Dim loc_intNPcount As Integer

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
        Dim intSrcId As Integer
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
                            Logging("modAuto/ResolveLocally: unable to connect locally from " & intSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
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

                            AddToStack(ndxThis, tblAntStack)
                            RemoveFromStack(tblSrcStack, ndxThis)
                        Else
                            Logging("modAuto/ResolveLocally: unable to connect anchoredNP from " & intSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                            Return False
                        End If

                        'defPostMod NPs
                    Case "defpostmod"
                        If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Inferred",
                                     "(Locally determined defPostMod NP)", Nothing, "",
                                     "Locally determined definite post-modified NP", False) = True Then
                            AddToStack(ndxThis, tblAntStack)
                            RemoveFromStack(tblSrcStack, ndxThis)
                        Else
                            Logging("modAuto/ResolveLocally: unable to connect a definite post-modified NP from " & intSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                            Return False
                        End If

                        'as-complement
                    Case "ascompl"
                        If MakeUnlinkedNPnode(ndxThis, "AutoLocal", "Locally determined as-complement", "Inert") = True Then
                            RemoveFromStack(tblSrcStack, ndxThis)
                        End If

                        'possessive pronoun
                    Case "posspro"
                        intSrcId = ndxThis.Attributes.GetNamedItem("Id").Value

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
                                Logging("modAuto/ResolveLocally: unable to connect locally from " & intSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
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
                                Logging("modAuto/ResolveLocally: unable to make apposition connection from " & intSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
                                Return False
                            End If
                        End If

                        RemoveFromStack(tblSrcStack, ndxThis)

                    Case "reflexive"
                        loc_bLocalRefl = True
                        intSrcId = ndxThis.Attributes.GetNamedItem("Id").Value

                        'get the antecedent: the subject of the IP
                        If GetIpSubjectNode(ndxThis, ndxAnt) = False Then
                            Logging("modAuto/ResolveLocally: unable to determine the subject of " & intSrcId, True)
                            Exit Select
                        End If

                        'connect the new node to the old node
                        If CorefDstId(ndxThis) <> ndxAnt.Attributes.GetNamedItem("Id").Value Then
                            If AddCorefLink(ndxThis, ndxAnt, "AutoLocal", "Identity",
                                                "(Locally determined reflexive)", Nothing, "",
                                                "Locally determined reflexive", False) = False Then
                                Logging("modAuto/ResolveLocally: unable to connect locally from " & intSrcId & " to " & ndxAnt.Attributes.GetNamedItem("Id").Value, True)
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
                            Logging("modAuto/ResolveLocally: unable to deal with " & strState & " complement Id=" & "" & intSrcId,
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
                                strBack = strBack & "<font color='red' size='2'><b>" & strLabel & "</b></font>" & vbCrLf
                            Else
                                strBack = strBack & "<font color='black' size='2'>" & strLabel & "</font>" & vbCrLf
                            End If
                        Case "eTree"
                            ' Brackets and the label are drawn only around the selected node
                            ' itself, never around CODE. The closing test after the children must
                            ' stay the same so the brackets balance.
                            If bHighLight AndAlso ndxThis.Attributes.GetNamedItem("Label").Value <> "CODE" Then
                                strBack = strBack & "<font color='black' size='2'>" & "[" & "</font>" & vbCrLf
                                strBack = strBack & "<font color='green' size='1'>" & ndxThis.Attributes.GetNamedItem("Label").Value & "</font>" & " " & vbCrLf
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

            ' Recurse: work through children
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
                            strBack = strBack & "<font color='black' size='2'>" & "]" & "</font>" & vbCrLf
                        Case "forest"
                            strBack = strBack & "</font>" & vbCrLf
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
                    loc_intNPcount += 1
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
  ' ----------- Reference types of a coreference link ------------------------------------
  Public strRefIdentity As String = "Identity"
  Public strRefInferred As String = "Inferred"
  Public strRefNew As String = "New"
  Public strRefInert As String = "Inert"
  Public strRefCross As String = "CrossSpeech"

  ' ----------- Label patterns (DoLike) of verbs ---------------------------------------------
  Public strFiniteVerb As String = "VB[PDI]*|BE[PDI]*|HV[PDI]*|DO[PDI]*|AX[PDI]*|MD|MD[PD]*|*+VB[PDI]*|*+BE[PDI]*|*+HV[PDI]*|*+DO[PDI]*|*+AX[PDI]*|*+MD|*+MD[PD]*"
  Public strAnyVerb As String = "VB*|VA*|BE*|BA*|HV*|HA*|DO*|DA*|AX*|MD*|*+VB*|*+VA*|*+BE*|*+BA*|*+HV*|*+HA*|*+DO*|*+DA*|*+AX*|*+MD*"
  Public strVerbAffirm As String = "VB*|VA*|BE*|BA*|HV*|HA*|DO*|DA*|AX*|MD*|RP+VB*|RP+VA*|RP+BE*|RP+BA*|RP+HV*|RP+HA*|RP+DO*|RP+DA*|RP+AX*|RP+MD*"
  Public strVerbBe As String = "BE*|BA*|*+BE*|*+BA*"
  Public strVerbHv As String = "HV*|HA*|*+HV*|*+HA*"
  Public strVerbDo As String = "DO*|DA*|*+DO*|*+DA*"

    ' ------------------------------------------------------------------------------------
    ' Name:   AutoPopulate
    ' Goal:   Resolve the coreference of the open text. Forest by forest, the discourse-new
    '           NPs are marked (TraverseNodes "NewAndLocal"), every NP of strNPsourceTypes
    '           goes on the source stack and is resolved locally where it can be
    '           (ChunkWalk, ResolveLocally), and at the end of every clause the source stack
    '           is linked to the antecedent stack (DoChunk); the main clauses then become
    '           antecedents too (AddIPtoStack). With [bFullyAuto] nothing is asked; otherwise
    '           the user decides on doubtful antecedents and on uncertain person/gender/number.
    '           False when there is no text, a run is busy, or the run stopped.
    ' ------------------------------------------------------------------------------------
    Public Function AutoPopulate(ByVal bFullyAuto As Boolean) As Boolean
        Dim ndlForest As XmlNodeList
        Dim strBack As String = ""
        Dim intPct As Integer

        If pdxCurrentFile Is Nothing Then
            Status("First open a text", -1)
            Return False
        End If
        If bAutoBusy Then Return False
        Try
            bAutoBusy = True
            bIsFullyAuto = bFullyAuto
            bInterrupt = False
            AutoInit()
            ndlForest = pdxCurrentFile.SelectNodes("//forest")
            For intI As Integer = 0 To ndlForest.Count - 1
                intPct = ((intI + 1) * 100) \ ndlForest.Count
                Status("Resolving coreference " & intPct & "%", intPct)
                If Not TraverseNodes(ndlForest(intI), "NewAndLocal", strBack) Then bInterrupt = True
                If Not bInterrupt AndAlso Not ChunkWalk(ndlForest(intI)) Then bInterrupt = True
                If bInterrupt Then Exit For
                ' Its clauses may be the antecedents of what follows (AddIPtoStack takes those
                ' of strIPstackType)
                For Each ndxIP As XmlNode In ndlForest(intI).SelectNodes(".//eTree")
                    If DoLike(GetAttrValue(ndxIP, "Label"), strIPtypes) Then AddIPtoStack(ndxIP)
                Next
            Next intI
            ' Links have been written into the text, also when the run was stopped
            frmMain.SetDirty(True)
            If bInterrupt Then
                AutoReport("Coreference resolution stopped")
                Status("Coreference resolution stopped", -1)
                Return False
            End If
            AutoReport("Coreference resolution ready")
            Status("Coreference resolution ready", -1)
            Return True
        Catch ex As Exception
            HandleErr("modAuto/AutoPopulate error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        Finally
            bAutoBusy = False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AutoInit
    ' Goal:   Set up what the resolution steps read: empty source and antecedent stacks
    '           (StackEl), the constraint ranking (settings table Constraint), the head lists
    '           and the label patterns (Penn-Helsinki labels, with the YCOE case forms)
    ' ------------------------------------------------------------------------------------
    Private Sub AutoInit()
        tblSrcStack = modXML.tdlSettings.Tables("StackEl").Clone
        tblAntStack = modXML.tdlSettings.Tables("StackEl").Clone
        tblConstraint = modXML.tdlSettings.Tables("Constraint")
        colHeadBefore = New StringColl
        loc_colNPstack = New StringColl
        loc_intNPcount = 0
        ' No node is selected
        loc_intSelNodeId = -1
        ' Clauses, and the clauses that may be antecedents themselves
        strIPtypes = "IP|IP-*"
        strIPstackType = "IP-MAT*"
        ' Finite forms of "be", subjects, and the nouns that head a lexical NP
        strFiniteBe = "BEP*|BED*"
        strSubjectType = "NP-SBJ*|NP-NOM*"
        strLexicalNPhead = "N|NS|NPR|NPRS|NR|NRS|N$|NS$|NPR$|NPRS$|NR$|NRS$|N^*|NS^*|NR^*|NRS^*|NPR^*|NPRS^*"
        ' Near demonstratives ("this", "these"; +t is the transcription of thorn)
        strNearDem = "[Tt]his|[Tt]hise|[Tt]hys|[Tt]hes|[Tt]hese|+[Tt]is|+[Tt]ys|+[Tt]es|+[Tt]eos|+[Tt]as|+[Tt]ios|+[Tt]isum|+[Tt]isne"
    End Sub

    ' ------------------------------------------------------------------------------------
    ' Name:   GetStackIndex
    ' Goal:   The index of the row of the stack for the node, or -1
    ' ------------------------------------------------------------------------------------
    Private Function GetStackIndex(ByRef tblStack As DataTable, ByRef ndxThis As XmlNode) As Integer
        Dim intId As Integer

        If tblStack Is Nothing OrElse ndxThis Is Nothing OrElse ndxThis.Attributes("Id") Is Nothing Then Return -1
        intId = CInt(ndxThis.Attributes("Id").Value)
        For intI As Integer = 0 To tblStack.Rows.Count - 1
            If tblStack.Rows(intI).RowState <> DataRowState.Deleted AndAlso tblStack.Rows(intI)("Id") = intId Then Return intI
        Next intI
        Return -1
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AddToStack
    ' Goal:   Put the NP on the stack (a StackEl table) with what the constraints read: its
    '           label, words, lexical head, NP features, coreference, clause and location.
    '           A node that is on the stack already stays as it is.
    ' ------------------------------------------------------------------------------------
    Public Function AddToStack(ByRef ndxThis As XmlNode, ByRef tblStack As DataTable) As Boolean
        Dim dtrNew As DataRow
        Dim ndxIP As XmlNode
        Dim ndxHead As XmlNode
        Dim strHead As String = ""
        Dim strPGN As String
        Dim strNPtype As String
        Dim strPerson As String = ""
        Dim strGender As String = ""
        Dim strNumber As String = ""
        Dim intIpNumber As Integer = -1

        Try
            If ndxThis Is Nothing OrElse tblStack Is Nothing Then Return False
            If GetStackIndex(tblStack, ndxThis) >= 0 Then Return True
            ' Only a lexical head (a noun, not a pronoun) counts for CnsEqHead
            ndxHead = GetHeadNounNode(ndxThis)
            If ndxHead IsNot Nothing AndAlso DoLike(GetAttrValue(ndxHead, "Label"), strLexicalNPhead) Then
                If Not GetHeadNoun(ndxThis, strHead) Then strHead = ""
            End If
            strNPtype = GetFeature(ndxThis, "NP", "NPtype")
            If strNPtype = "" Then strNPtype = "unknown"
            strPGN = GetFeature(ndxThis, "NP", "PGN")
            SplitAgree(strPGN, strPerson, strGender, strNumber)
            GetIpNumber(ndxThis, intIpNumber)
            ndxIP = GetParentNode(ndxThis, strIPtypes, "")

            dtrNew = tblStack.NewRow()
            dtrNew("StackElId") = GetUniqueId(tblStack, "StackElId")
            dtrNew("Id") = ndxThis.Attributes("Id").Value
            dtrNew("Label") = GetAttrValue(ndxThis, "Label")
            dtrNew("Vern") = NodeText(ndxThis, False)
            dtrNew("Head") = strHead
            dtrNew("Equal") = ""
            dtrNew("NPtype") = strNPtype
            dtrNew("PGN") = strPGN
            dtrNew("GrRole") = GetFeature(ndxThis, "NP", "GrRole")
            dtrNew("Coref") = CorefAttr(ndxThis, "RefType")
            dtrNew("ChainNum") = 0
            dtrNew("IPdist") = 0
            dtrNew("PrefNum") = 0
            dtrNew("Ref") = CorefDstId(ndxThis)
            dtrNew("IPlabel") = GetAttrValue(ndxIP, "Label")
            dtrNew("Eval") = 0
            dtrNew("ChainIds") = CorefAttr(ndxThis, "ChainId")
            dtrNew("Level") = 1
            dtrNew("Loc") = GetLocation(ndxThis)
            dtrNew("IsLocal") = "False"
            dtrNew("IsSpeech") = IIf(IsSpeechIp(ndxThis), "True", "False")
            dtrNew("IPpos") = GetIpPosition(ndxThis)
            dtrNew("HasCoref") = IIf(HasCoref(ndxThis), "1", "0")
            dtrNew("IPances") = GetAttrValue(ndxIP, "Label")
            dtrNew("Person") = strPerson
            dtrNew("Gender") = strGender
            dtrNew("Number") = strNumber
            dtrNew("First") = GetFirstWord(ndxThis)
            dtrNew("IPnum") = intIpNumber
            tblStack.Rows.Add(dtrNew)
            Return True
        Catch ex As Exception
            HandleErr("modAuto/AddToStack error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   RemoveFromStack
    ' Goal:   Take the node off the stack
    ' ------------------------------------------------------------------------------------
    Public Sub RemoveFromStack(ByRef tblStack As DataTable, ByRef ndxThis As XmlNode)
        Dim intI As Integer

        Try
            intI = GetStackIndex(tblStack, ndxThis)
            If intI >= 0 Then tblStack.Rows(intI).Delete()
        Catch ex As Exception
            HandleErr("modAuto/RemoveFromStack error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
        End Try
    End Sub

    ' ------------------------------------------------------------------------------------
    ' Name:   GetAntStack, GetSrcStack
    ' Goal:   The index of the node's row on the antecedent (source) stack, or -1
    ' ------------------------------------------------------------------------------------
    Public Function GetAntStack(ByRef ndxThis As XmlNode) As Integer
        Return GetStackIndex(tblAntStack, ndxThis)
    End Function
    Public Function GetSrcStack(ByRef ndxThis As XmlNode) As Integer
        Return GetStackIndex(tblSrcStack, ndxThis)
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CopyToAntStack
    ' Goal:   A resolved source may be the antecedent of what follows: copy its row to the
    '           antecedent stack, or update the row the node has there already
    ' ------------------------------------------------------------------------------------
    Public Sub CopyToAntStack(ByRef dtrSrc As DataRow)
        Dim dtrAnt As DataRow
        Dim intI As Integer

        Try
            If dtrSrc Is Nothing OrElse dtrSrc.RowState = DataRowState.Detached OrElse dtrSrc.RowState = DataRowState.Deleted Then Exit Sub
            intI = GetStackIndex(tblAntStack, IdToNode(dtrSrc("Id")))
            If intI < 0 Then
                dtrAnt = tblAntStack.NewRow()
                dtrAnt.ItemArray = dtrSrc.ItemArray
                dtrAnt("StackElId") = GetUniqueId(tblAntStack, "StackElId")
                tblAntStack.Rows.Add(dtrAnt)
            Else
                dtrAnt = tblAntStack.Rows(intI)
                For Each dcThis As DataColumn In tblAntStack.Columns
                    If dcThis.ColumnName <> "StackElId" Then dtrAnt(dcThis.ColumnName) = dtrSrc(dcThis.ColumnName)
                Next
            End If
        Catch ex As Exception
            HandleErr("modAuto/CopyToAntStack error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
        End Try
    End Sub

    ' ------------------------------------------------------------------------------------
    ' Name:   BestAnt
    ' Goal:   The best antecedent on the stack [tblAnt] for the source, in [dtrAnt] (its
    '           index in [intDstStack]), ranked by the constraints of tblConstraint (by name
    '           through ConstraintValue; 0 is no violation, higher is worse). A candidate that
    '           violates a constraint of Level 1 is out; the others are compared level by
    '           level (Level 2 first, the values of one level added up), and among equals the
    '           latest wins. Gives "NoAntecedent" when no candidate is left, "Ambiguous" when
    '           the best ties with another, "BadBestMatch" when the best violates the highest
    '           ranked level after 1, "Suspicious" when it lies further back than MaxIPdist,
    '           otherwise "NoSuspicion" ("Error" on a failure). [strReport] says how each
    '           candidate fared.
    ' ------------------------------------------------------------------------------------
    Public Function BestAnt(ByRef dtrSrc As DataRow, ByRef tblAnt As DataTable, ByRef dtrAnt As DataRow, ByRef strReport As String, ByRef intDstStack As Integer) As String
        Dim arCns() As DataRow
        Dim lstLevel As New List(Of Integer)
        Dim lstCand As New List(Of DataRow)
        Dim lstIndex As New List(Of Integer)
        Dim lstScore As New List(Of Integer())
        Dim colReport As New StringColl
        Dim dtrThis As DataRow
        Dim arScore() As Integer
        Dim strValue As String = ""
        Dim strLine As String
        Dim intLevel As Integer
        Dim intBest As Integer
        Dim intTie As Integer
        Dim intCmp As Integer
        Dim bIsLocal As Boolean
        Dim bOut As Boolean

        Try
            dtrAnt = Nothing
            intDstStack = -1
            strReport = ""
            If dtrSrc Is Nothing OrElse tblAnt Is Nothing OrElse tblConstraint Is Nothing Then Return "Error"
            arCns = tblConstraint.Select("", "Level ASC, Name ASC")
            For Each dtrCns As DataRow In arCns
                intLevel = dtrCns("Level")
                If intLevel > 1 AndAlso Not lstLevel.Contains(intLevel) Then lstLevel.Add(intLevel)
            Next
            For intI As Integer = 0 To tblAnt.Rows.Count - 1
                dtrThis = tblAnt.Rows(intI)
                If dtrThis.RowState = DataRowState.Deleted Then Continue For
                If dtrThis("Id") = dtrSrc("Id") OrElse Not IsPossibleAntecedent(dtrThis, bIsLocal) Then Continue For
                ReDim arScore(lstLevel.Count - 1)
                bOut = False
                strLine = ""
                For Each dtrCns As DataRow In arCns
                    If Not ConstraintValue(dtrCns("Name"), dtrSrc, dtrThis, strValue) Then
                        strReport = "Constraint " & dtrCns("Name") & " fails on " & NodeInfo(IdToNode(dtrThis("Id")))
                        Return "Error"
                    End If
                    strLine &= " " & dtrCns("Name") & "=" & strValue
                    intLevel = dtrCns("Level")
                    If intLevel <= 1 Then
                        If CInt(strValue) > 0 Then bOut = True : Exit For
                    Else
                        arScore(lstLevel.IndexOf(intLevel)) += CInt(strValue)
                    End If
                Next
                colReport.Add(NodeInfo(IdToNode(dtrThis("Id"))) & " -" & strLine & IIf(bOut, " (out)", ""))
                If Not bOut Then
                    lstCand.Add(dtrThis)
                    lstIndex.Add(intI)
                    lstScore.Add(arScore)
                End If
            Next intI
            If lstCand.Count = 0 Then
                colReport.Add("No antecedent for " & NodeInfo(IdToNode(dtrSrc("Id"))))
                strReport = colReport.Text
                Return "NoAntecedent"
            End If
            intBest = 0
            intTie = 1
            For intI As Integer = 1 To lstCand.Count - 1
                intCmp = CompareScore(lstScore(intI), lstScore(intBest))
                If intCmp < 0 Then
                    intBest = intI
                    intTie = 1
                ElseIf intCmp = 0 Then
                    intTie += 1
                    If lstCand(intI)("Id") > lstCand(intBest)("Id") Then intBest = intI
                End If
            Next intI
            dtrAnt = lstCand(intBest)
            intDstStack = lstIndex(intBest)
            colReport.Add("Best antecedent for " & NodeInfo(IdToNode(dtrSrc("Id"))) & ": " & NodeInfo(IdToNode(dtrAnt("Id"))))
            strReport = colReport.Text
            If intTie > 1 Then Return "Ambiguous"
            If lstLevel.Count > 0 AndAlso lstScore(intBest)(0) > 0 Then Return "BadBestMatch"
            If intMaxIPdist >= 0 AndAlso CnsIPdist(dtrSrc, dtrAnt) > intMaxIPdist Then Return "Suspicious"
            Return "NoSuspicion"
        Catch ex As Exception
            HandleErr("modAuto/BestAnt error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return "Error"
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CompareScore
    ' Goal:   Compare two candidates level by level: -1 when [arA] is better (lower), 1 when
    '           [arB] is, 0 when they are equal
    ' ------------------------------------------------------------------------------------
    Private Function CompareScore(ByRef arA() As Integer, ByRef arB() As Integer) As Integer
        For intI As Integer = 0 To arA.Length - 1
            If arA(intI) < arB(intI) Then Return -1
            If arA(intI) > arB(intI) Then Return 1
        Next intI
        Return 0
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   ConstraintValue
    ' Goal:   The value of constraint [strName] (the Cns... function of that name) for the
    '           source and antecedent rows, as text in [strValue]; False for an unknown name
    '           or when the constraint fails (-1)
    ' ------------------------------------------------------------------------------------
    Public Function ConstraintValue(ByVal strName As String, ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow, ByRef strValue As String) As Boolean
        Dim intValue As Integer

        Try
            Select Case strName
                Case "AgrPerson" : intValue = CnsAgrPerson(dtrSrc, dtrAnt)
                Case "NoCrossEqSubject" : intValue = CnsNoCrossEqSubject(dtrSrc, dtrAnt)
                Case "NoCrossAgrPerson" : intValue = CnsNoCrossAgrPerson(dtrSrc, dtrAnt)
                Case "AgrGenderNumber" : intValue = CnsAgrGenderNumber(dtrSrc, dtrAnt)
                Case "AgrGenderSrc" : intValue = CnsAgrGenderSrc(dtrSrc, dtrAnt)
                Case "AgrClause" : intValue = CnsAgrClause(dtrSrc, dtrAnt)
                Case "NoClause" : intValue = CnsNoClause(dtrSrc, dtrAnt)
                Case "Agree" : intValue = CnsAgree(dtrSrc, dtrAnt)
                Case "Disjoint" : intValue = CnsDisjoint(dtrSrc, dtrAnt)
                Case "NPtypeRel" : intValue = CnsNPtypeRel(dtrSrc, dtrAnt)
                Case "GrRoleRel" : intValue = CnsGrRoleRel(dtrSrc, dtrAnt)
                Case "GrRoleSrc" : intValue = CnsGrRoleSrc(dtrSrc, dtrAnt)
                Case "GrRoleDst" : intValue = CnsGrRoleDst(dtrSrc, dtrAnt)
                Case "NPtypeSrc" : intValue = CnsNPtypeSrc(dtrSrc, dtrAnt)
                Case "NPtypeDst" : intValue = CnsNPtypeDst(dtrSrc, dtrAnt)
                Case "NearDem" : intValue = CnsNearDem(dtrSrc, dtrAnt)
                Case "EqHead" : intValue = CnsEqHead(dtrSrc, dtrAnt)
                Case "IPdist" : intValue = CnsIPdist(dtrSrc, dtrAnt)
                Case "NoCataphore" : intValue = CnsNoCataphore(dtrSrc, dtrAnt)
                Case "Ambiguity" : intValue = CnsAmbiguity(dtrSrc, dtrAnt)
                Case Else
                    HandleErr("modAuto/ConstraintValue: unknown constraint [" & strName & "]")
                    Return False
            End Select
            strValue = CStr(intValue)
            Return (intValue >= 0)
        Catch ex As Exception
            HandleErr("modAuto/ConstraintValue error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   NeedsResolving
    ' Goal:   Whether the source still needs an antecedent: it has no referential status
    '           yet, and its phrase type (settings PhrType, see LabelType) says it must or may
    '           refer back (Must, MayAny); one that may only be an antecedent (MayDst) or has
    '           no phrase type does not
    ' ------------------------------------------------------------------------------------
    Public Function NeedsResolving(ByRef dtrSrc As DataRow) As Boolean
        Try
            If dtrSrc Is Nothing Then Return False
            If (dtrSrc("Coref") & "") <> "" Then Return False
            Select Case LabelType(IdToNode(dtrSrc("Id")))
                Case "Must", "MayAny"
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            HandleErr("modAuto/NeedsResolving error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   IsCataphoricNp
    ' Goal:   Whether the NP points forward: its content is extraposed (a CP child that is an
    '           *ICH*-n trace, as in "it is clear that..."), or it is itself such a trace
    ' ------------------------------------------------------------------------------------
    Public Function IsCataphoricNp(ByRef dtrSrc As DataRow, ByRef ndxThis As XmlNode) As Boolean
        Dim intId As Integer

        If ndxThis Is Nothing Then Return False
        Return HasNonWhTrace(ndxThis, intId) OrElse HasNPcataphore(ndxThis, intId)
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   UniqueChildOfCorefXP
    ' Goal:   Whether the node is the only constituent of a phrase that is linked already;
    '           [ndxTarget] is then that phrase's antecedent, where the node links to as well
    ' ------------------------------------------------------------------------------------
    Public Function UniqueChildOfCorefXP(ByRef ndxThis As XmlNode, ByRef ndxTarget As XmlNode) As Boolean
        Try
            ndxTarget = Nothing
            If ndxThis Is Nothing OrElse ndxThis.ParentNode Is Nothing OrElse ndxThis.ParentNode.Name <> "eTree" Then Return False
            If ndxThis.ParentNode.SelectNodes("./eTree[not(@Label='CODE')]").Count <> 1 Then Return False
            ndxTarget = CorefDst(ndxThis.ParentNode)
            Return (ndxTarget IsNot Nothing)
        Catch ex As Exception
            HandleErr("modAuto/UniqueChildOfCorefXP error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   IsInAntChain
    ' Goal:   Whether the node is in the chain of a row of the antecedent stack that may be
    '           an antecedent (the row's node, or one its links lead back to, not passing
    '           through a node of the source stack, which would close a circle); [intBestAnt]
    '           is the index of the latest such row
    ' ------------------------------------------------------------------------------------
    Public Function IsInAntChain(ByRef ndxThis As XmlNode, ByRef intBestAnt As Integer) As Boolean
        Dim ndxChain As XmlNode
        Dim ndxNext As XmlNode
        Dim intId As Integer
        Dim bIsLocal As Boolean

        Try
            intBestAnt = -1
            If ndxThis Is Nothing Then Return False
            intId = CInt(ndxThis.Attributes("Id").Value)
            For intI As Integer = tblAntStack.Rows.Count - 1 To 0 Step -1
                If tblAntStack.Rows(intI).RowState = DataRowState.Deleted Then Continue For
                If Not IsPossibleAntecedent(tblAntStack.Rows(intI), bIsLocal) Then Continue For
                ndxChain = IdToNode(tblAntStack.Rows(intI)("Id"))
                ' Links lead back in the text, so the walk ends
                Do While ndxChain IsNot Nothing
                    If CInt(ndxChain.Attributes("Id").Value) = intId Then
                        intBestAnt = intI
                        Return True
                    End If
                    If GetSrcStack(ndxChain) >= 0 Then Exit Do
                    ndxNext = CorefDst(ndxChain)
                    If ndxNext IsNot Nothing AndAlso CInt(ndxNext.Attributes("Id").Value) >= CInt(ndxChain.Attributes("Id").Value) Then Exit Do
                    ndxChain = ndxNext
                Loop
            Next intI
            Return False
        Catch ex As Exception
            HandleErr("modAuto/IsInAntChain error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   MakeIdentityLink
    ' Goal:   Link the source to the antecedent: Identity, Inferred when [bFreeMatch] (a
    '           free match), CrossSpeech when one of them is in direct speech and the other
    '           not. When [dtrLinked] (the proposed antecedent) is another node, [strWho] gets
    '           "-Differ". The source then stands for the chain: it takes over the heads of
    '           the antecedent, whose row leaves the antecedent stack (not for Inferred links
    '           and parenthetical sources).
    ' ------------------------------------------------------------------------------------
    Public Function MakeIdentityLink(ByRef dtrSrc As DataRow, ByRef dtrAnt As DataRow, ByVal strWho As String, ByRef dtrLinked As DataRow, ByVal bFreeMatch As Boolean, ByVal strNote As String) As Boolean
        Dim ndxSrc As XmlNode
        Dim ndxAnt As XmlNode
        Dim strRefType As String
        Dim strEqual As String

        Try
            If dtrSrc Is Nothing OrElse dtrAnt Is Nothing Then Return False
            ndxSrc = IdToNode(dtrSrc("Id"))
            ndxAnt = IdToNode(dtrAnt("Id"))
            If ndxSrc Is Nothing OrElse ndxAnt Is Nothing Then Return False
            If dtrLinked IsNot Nothing AndAlso dtrLinked("Id") <> dtrAnt("Id") Then strWho &= "-Differ"
            If bFreeMatch Then
                strRefType = strRefInferred
            ElseIf IsSpeechIp(ndxSrc) <> IsSpeechIp(ndxAnt) Then
                strRefType = strRefCross
            Else
                strRefType = strRefIdentity
            End If
            If Not AddCorefLink(ndxSrc, ndxAnt, strWho, strRefType, strNote, Nothing, "", "", False) Then Return False
            dtrSrc("Coref") = strRefType
            dtrSrc("Ref") = dtrAnt("Id")
            dtrSrc("HasCoref") = "1"
            If strRefType <> strRefInferred AndAlso Not dtrSrc("Label") Like "*PRN*" Then
                strEqual = dtrAnt("Equal") & ""
                If (dtrAnt("Head") & "") <> "" Then AddSemiStack(strEqual, dtrAnt("Head"), True, ";")
                dtrSrc("Equal") = strEqual
                If dtrAnt.Table Is tblAntStack Then dtrAnt.Delete()
            End If
            Return True
        Catch ex As Exception
            HandleErr("modAuto/MakeIdentityLink error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   MakeUnlinkedNP
    ' Goal:   Give the source row's node a referential status without an antecedent (see
    '           MakeUnlinkedNPnode)
    ' ------------------------------------------------------------------------------------
    Public Function MakeUnlinkedNP(ByRef dtrSrc As DataRow, ByVal strWho As String, ByVal strReason As String, ByVal strRefType As String) As Boolean
        Dim ndxThis As XmlNode

        Try
            If dtrSrc Is Nothing Then Return False
            ndxThis = IdToNode(dtrSrc("Id"))
            If Not MakeUnlinkedNPnode(ndxThis, strWho, strReason, strRefType) Then Return False
            dtrSrc("Coref") = CorefAttr(ndxThis, "RefType")
            dtrSrc("Ref") = -1
            Return True
        Catch ex As Exception
            HandleErr("modAuto/MakeUnlinkedNP error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   MakeUnlinkedNPnode
    ' Goal:   Give the node referential status [strRefType] (New when it is "") without an
    '           antecedent, with a history entry and a report line that gives [strReason]
    ' ------------------------------------------------------------------------------------
    Public Function MakeUnlinkedNPnode(ByRef ndxThis As XmlNode, ByVal strWho As String, ByVal strReason As String, ByVal strRefType As String) As Boolean
        Dim ndxRef As XmlNode

        Try
            If ndxThis Is Nothing Then Return False
            If strRefType = "" Then strRefType = strRefNew
            If Not AddFeature(ndxThis.OwnerDocument, ndxThis, "coref", "RefType", strRefType) Then Return False
            ' An unlinked NP points to no antecedent
            ndxRef = ndxThis.SelectSingleNode("./fs[@type='coref']/f[@name='Ref']")
            If ndxRef IsNot Nothing Then ndxRef.ParentNode.RemoveChild(ndxRef)
            If Not AddHistory(ndxThis, "coref", strWho) Then Return False
            AutoReport("Made " & strRefType & " (" & strWho & ") " & NodeInfo(ndxThis) & ": " & strReason)
            Return True
        Catch ex As Exception
            HandleErr("modAuto/MakeUnlinkedNPnode error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AddCorefLink
    ' Goal:   Link [ndxSrc] to its antecedent [ndxDst] with [strRefType] (see CorefFromTo),
    '           replacing a link it has unless [bKeep]; an identity link takes the chain
    '           number of the antecedent. [strWho] (and [strHistory]) go into the history,
    '           [strNote] into the report.
    ' ------------------------------------------------------------------------------------
    Public Function AddCorefLink(ByRef ndxSrc As XmlNode, ByRef ndxDst As XmlNode, ByVal strWho As String, ByVal strRefType As String, ByVal strNote As String, ByVal objX As Object, ByVal strX As String, ByVal strHistory As String, ByVal bKeep As Boolean) As Boolean
        Try
            If ndxSrc Is Nothing OrElse ndxDst Is Nothing Then Return False
            If Not CorefFromTo(ndxSrc, ndxDst, strRefType, Not bKeep) Then Return False
            If strRefType <> strRefInferred AndAlso Not CopyChainId(ndxDst, ndxSrc, strRefType) Then Return False
            If Not AddHistory(ndxSrc, "coref", IIf(strHistory = "", strWho, strWho & " (" & strHistory & ")")) Then Return False
            AutoReport("Made " & strRefType & " link (" & strWho & ") from " & NodeInfo(ndxSrc) & " to " & NodeInfo(ndxDst) & IIf(strNote = "", "", vbCrLf & strNote))
            Return True
        Catch ex As Exception
            HandleErr("modAuto/AddCorefLink error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CorefFromTo
    ' Goal:   Link [ndxSrc] to its antecedent [ndxDst] with reference type [strRefType]:
    '           <fs type='coref'> gets RefType and Ref (the antecedent's Id). Without
    '           [bReplace] an existing link stays and False is returned.
    ' ------------------------------------------------------------------------------------
    Public Function CorefFromTo(ByRef ndxSrc As XmlNode, ByRef ndxDst As XmlNode, ByVal strRefType As String, ByVal bReplace As Boolean) As Boolean
        Try
            If ndxSrc Is Nothing OrElse ndxDst Is Nothing Then Return False
            If Not bReplace AndAlso CorefDstId(ndxSrc) > 0 Then Return False
            If Not AddFeature(ndxSrc.OwnerDocument, ndxSrc, "coref", "RefType", strRefType) Then Return False
            Return CorefDstSetRef(ndxSrc, ndxDst.Attributes("Id").Value)
        Catch ex As Exception
            HandleErr("modAuto/CorefFromTo error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CorefDst
    ' Goal:   The antecedent that the coreference link of the node points to, or Nothing
    ' ------------------------------------------------------------------------------------
    Public Function CorefDst(ByRef ndxThis As XmlNode) As XmlNode
        Dim intId As Integer = CorefDstId(ndxThis)

        If intId <= 0 Then Return Nothing
        Return ndxThis.OwnerDocument.SelectSingleNode("//eTree[@Id=" & intId & "]")
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CorefDstId
    ' Goal:   The Id of the antecedent of the node's coreference link (the feature Ref of its
    '           <fs type='coref'>), or -1 when it has none
    ' ------------------------------------------------------------------------------------
    Public Function CorefDstId(ByRef ndxThis As XmlNode) As Integer
        Dim strRef As String = CorefAttr(ndxThis, "Ref")

        If IsNumeric(strRef) Then Return CInt(strRef)
        Return -1
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CorefDstSetRef
    ' Goal:   Let the node's coreference link point to the eTree with Id [intRef]
    ' ------------------------------------------------------------------------------------
    Public Function CorefDstSetRef(ByRef ndxThis As XmlNode, ByVal intRef As Integer) As Boolean
        If ndxThis Is Nothing Then Return False
        Return AddFeature(ndxThis.OwnerDocument, ndxThis, "coref", "Ref", CStr(intRef))
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CorefAttr
    ' Goal:   The value of feature [strAttr] (e.g. RefType) of the coreference feature set
    '           <fs type='coref'> of the node, or ""
    ' ------------------------------------------------------------------------------------
    Public Function CorefAttr(ByRef ndxThis As XmlNode, ByVal strAttr As String) As String
        Return GetFeature(ndxThis, "coref", strAttr)
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   HasCoref
    ' Goal:   Whether the node has a referential status (a RefType in <fs type='coref'>)
    ' ------------------------------------------------------------------------------------
    Public Function HasCoref(ByRef ndxThis As XmlNode) As Boolean
        Return CorefAttr(ndxThis, "RefType") <> ""
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CopyFeaturesNode
    ' Goal:   Two nodes with an identity link (Identity, CrossSpeech) share their referent,
    '           so the referent's NP features (PGN, anim) of [ndxSrc] go to [ndxDst] where it
    '           has none
    ' ------------------------------------------------------------------------------------
    Public Function CopyFeaturesNode(ByRef ndxSrc As XmlNode, ByRef ndxDst As XmlNode, ByVal strRefType As String) As Boolean
        Dim strValue As String

        Try
            If ndxSrc Is Nothing OrElse ndxDst Is Nothing Then Return False
            If strRefType <> strRefIdentity AndAlso strRefType <> strRefCross Then Return True
            For Each strName As String In {"PGN", "anim"}
                strValue = GetFeature(ndxSrc, "NP", strName)
                If strValue <> "" AndAlso GetFeature(ndxDst, "NP", strName) = "" Then
                    If Not AddFeature(ndxDst.OwnerDocument, ndxDst, "NP", strName, strValue) Then Return False
                End If
            Next
            Return True
        Catch ex As Exception
            HandleErr("modAuto/CopyFeaturesNode error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   CopyChainId
    ' Goal:   Give [ndxDst] the ChainId of [ndxSrc] (in <fs type='coref'>), overwriting its own
    ' ------------------------------------------------------------------------------------
    Public Function CopyChainId(ByRef ndxSrc As XmlNode, ByRef ndxDst As XmlNode, ByVal strRefType As String) As Boolean
        Dim strChain As String

        If ndxSrc Is Nothing OrElse ndxDst Is Nothing Then Return False
        strChain = CorefAttr(ndxSrc, "ChainId")
        If strChain = "" Then Return True
        Return AddFeature(ndxDst.OwnerDocument, ndxDst, "coref", "ChainId", strChain)
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AutoReport
    ' Goal:   A line of the report of the resolution, in the log
    ' ------------------------------------------------------------------------------------
    Public Sub AutoReport(ByVal strLine As String)
        Logging(strLine, False)
    End Sub

    ' ------------------------------------------------------------------------------------
    ' Name:   IsLocalType
    ' Goal:   Whether the NP's status follows from its own clause, and which case it is in
    '           [strSyncat]: vocative (-VOC), lfd (left dislocated, -LFD), freerel (a CP-FRL
    '           child), reflexive, posspro (possessive pronoun), appositive (-PRN), ascompl
    '           (the NP of "as"), barecompl or complement (predicate NP without or with a
    '           determiner), anchored (NPtype AnchoredNP), defpostmod (definite NP with an
    '           of-phrase, whose NP goes in [ndxAnt]), d-rel (demonstrative of a relative
    '           clause), another ("another x")
    ' ------------------------------------------------------------------------------------
    Public Function IsLocalType(ByRef ndxThis As XmlNode, ByRef ndxAnt As XmlNode, ByRef strSyncat As String) As Boolean
        Dim ndxOther As XmlNode = Nothing
        Dim strLabel As String
        Dim strNPtype As String

        Try
            strSyncat = ""
            If ndxThis Is Nothing Then Return False
            strLabel = GetAttrValue(ndxThis, "Label")
            strNPtype = GetFeature(ndxThis, "NP", "NPtype")
            If DoLike(strLabel, "*-VOC*") Then
                strSyncat = "vocative"
            ElseIf DoLike(strLabel, "*-LFD*") Then
                strSyncat = "lfd"
            ElseIf SomeChild(ndxThis, "CP-FRL*", ndxOther) Then
                strSyncat = "freerel"
            ElseIf IsReflexivePronoun(ndxThis) Then
                strSyncat = "reflexive"
            ElseIf DoLike(strLabel, "PRO$*") OrElse strNPtype = "PossPro" Then
                strSyncat = "posspro"
            ElseIf DoLike(strLabel, "*-PRN*") Then
                strSyncat = "appositive"
            ElseIf DoLike(GetAttrValue(ndxThis.ParentNode, "Label"), "PP*") AndAlso SomeChild(ndxThis.ParentNode, "P|P^*", ndxOther) AndAlso
                   DoLike(GetFirstWord(ndxOther), "[Aa]s|[Aa]ls|[Aa]lse|[Aa]lswa|[Ss]wa|[Ss]wo") Then
                strSyncat = "ascompl"
            ElseIf DoLike(strLabel, "*-PRD*") Then
                strSyncat = IIf(SomeChild(ndxThis, "D|D^*|Q|Q^*|PRO$|NP-POS*|NP-GEN*", ndxOther), "complement", "barecompl")
            ElseIf strNPtype = "AnchoredNP" Then
                strSyncat = "anchored"
            ElseIf isDefPostModNP(ndxThis, ndxOther) Then
                strSyncat = "defpostmod"
                ndxAnt = ndxOther
            ElseIf DoLike(GetAttrValue(ndxThis.ParentNode, "Label"), "CP-REL*") AndAlso SomeChild(ndxThis, "D|D^*", ndxOther) Then
                strSyncat = "d-rel"
            ElseIf SomeChild(ndxThis, "D+OTHER*", ndxOther) OrElse
                   (SomeChild(ndxThis, "OTHER*", ndxOther) AndAlso DoLike(LCase(GetFirstWord(ndxThis)), "an|another")) Then
                strSyncat = "another"
            End If
            Return (strSyncat <> "")
        Catch ex As Exception
            HandleErr("modAuto/IsLocalType error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   GetPossProAnt
    ' Goal:   The local antecedent of a possessive pronoun: the subject of its clause, when
    '           that comes before it and does not hold it ("John saw his mother")
    ' ------------------------------------------------------------------------------------
    Public Function GetPossProAnt(ByRef ndxThis As XmlNode, ByRef ndxAnt As XmlNode) As Boolean
        Dim ndxSubj As XmlNode = Nothing

        Try
            ndxAnt = Nothing
            If Not GetIpSubjectNode(ndxThis, ndxSubj) Then Return False
            If CInt(ndxSubj.Attributes("Id").Value) >= CInt(ndxThis.Attributes("Id").Value) Then Return False
            If ndxThis.SelectSingleNode("./ancestor::eTree[@Id=" & ndxSubj.Attributes("Id").Value & "]") IsNot Nothing Then Return False
            ndxAnt = ndxSubj
            Return True
        Catch ex As Exception
            HandleErr("modAuto/GetPossProAnt error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   GetAppAntecedent
    ' Goal:   The NP an appositive stands beside: the nearest NP before it (punctuation and
    '           CODE aside) that is not itself parenthetical
    ' ------------------------------------------------------------------------------------
    Public Function GetAppAntecedent(ByRef ndxThis As XmlNode, ByRef ndxAnt As XmlNode) As Boolean
        Try
            ndxAnt = Nothing
            If ndxThis Is Nothing Then Return False
            ndxAnt = ndxThis.SelectSingleNode("./preceding-sibling::eTree[not(@Label=',' or @Label='.' or @Label='CODE')][1]")
            If ndxAnt Is Nothing OrElse Not DoLike(GetAttrValue(ndxAnt, "Label"), "NP|NP-*") OrElse
               DoLike(GetAttrValue(ndxAnt, "Label"), "*-PRN*") Then
                ndxAnt = Nothing
                Return False
            End If
            Return True
        Catch ex As Exception
            HandleErr("modAuto/GetAppAntecedent error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   GetIpSubjectNode
    ' Goal:   The subject (strSubjectType) of the clause (strIPtypes) the node is in
    ' ------------------------------------------------------------------------------------
    Public Function GetIpSubjectNode(ByRef ndxThis As XmlNode, ByRef ndxSubj As XmlNode) As Boolean
        Dim ndxIP As XmlNode

        Try
            ndxSubj = Nothing
            ndxIP = GetParentNode(ndxThis, strIPtypes, "")
            If ndxIP Is Nothing Then Return False
            If Not SomeChild(ndxIP, strSubjectType, ndxSubj) Then Return False
            If ndxSubj Is ndxThis Then ndxSubj = Nothing : Return False
            Return True
        Catch ex As Exception
            HandleErr("modAuto/GetIpSubjectNode error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   isDefPostModNP
    ' Goal:   Whether the NP is definite (NPtype DefNP, with a determiner) and post-modified
    '           by an of-phrase ("the roof of the house"); [ndxAdd] is the NP in that phrase,
    '           to which the NP is anchored
    ' ------------------------------------------------------------------------------------
    Public Function isDefPostModNP(ByRef ndxThis As XmlNode, ByRef ndxAdd As XmlNode) As Boolean
        Dim ndxD As XmlNode = Nothing
        Dim ndxP As XmlNode = Nothing

        Try
            ndxAdd = Nothing
            If ndxThis Is Nothing OrElse GetFeature(ndxThis, "NP", "NPtype") <> "DefNP" Then Return False
            If Not SomeChild(ndxThis, "D|D^*", ndxD) Then Return False
            For Each ndxPP As XmlNode In ndxD.SelectNodes("./following-sibling::eTree")
                If DoLike(GetAttrValue(ndxPP, "Label"), "PP*") AndAlso SomeChild(ndxPP, "P|P^*", ndxP) AndAlso
                   DoLike(GetFirstWord(ndxP), "[Oo]f|[Oo]ff|[Oo]fe") AndAlso SomeChild(ndxPP, "NP|NP-*", ndxAdd) Then Return True
            Next
            ndxAdd = Nothing
            Return False
        Catch ex As Exception
            HandleErr("modAuto/isDefPostModNP error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   IsReflexivePronoun
    ' Goal:   Whether the NP is reflexive: a reflexive function (-RFL) or a pronoun+self
    '           child (PRO+N, "himself")
    ' ------------------------------------------------------------------------------------
    Public Function IsReflexivePronoun(ByRef ndxThis As XmlNode) As Boolean
        Dim ndxChild As XmlNode = Nothing

        If ndxThis Is Nothing Then Return False
        Return DoLike(GetAttrValue(ndxThis, "Label"), "*-RFL*") OrElse SomeChild(ndxThis, "PRO+N*", ndxChild)
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AskUserDecision
    ' Goal:   Let the user decide on the proposed antecedent [ndxAnt] of [ndxSrc]: accept it
    '           (Yes), skip (No: [ndxAnt] becomes Nothing) or stop the run (Cancel: False, and
    '           bInterrupt). Without a proposal the user can skip (OK) or stop (Cancel).
    ' ------------------------------------------------------------------------------------
    Public Function AskUserDecision(ByRef ndxSrc As XmlNode, ByRef ndxAnt As XmlNode, ByVal strMsg As String, ByRef bFreeMatch As Boolean) As Boolean
        Dim strQ As String

        Try
            strQ = strMsg & vbCrLf & vbCrLf & "Source: " & NodeInfo(ndxSrc) & vbCrLf
            If ndxAnt Is Nothing Then
                strQ &= "(no antecedent proposed)" & vbCrLf & vbCrLf & "OK: skip it" & vbCrLf & "Cancel: stop the resolution"
                If MsgBox(strQ, MsgBoxStyle.OkCancel, "Coreference") = MsgBoxResult.Ok Then Return True
            Else
                strQ &= "Antecedent: " & NodeInfo(ndxAnt) & vbCrLf & vbCrLf & "Yes: link to this antecedent" & vbCrLf &
                        "No: skip it" & vbCrLf & "Cancel: stop the resolution"
                Select Case MsgBox(strQ, MsgBoxStyle.YesNoCancel, "Coreference")
                    Case MsgBoxResult.Yes
                        Return True
                    Case MsgBoxResult.No
                        ndxAnt = Nothing
                        Return True
                End Select
            End If
            bInterrupt = True
            Return False
        Catch ex As Exception
            HandleErr("modAuto/AskUserDecision error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   UserAdaptPGN
    ' Goal:   Choose one person/gender/number out of the alternatives in [strPGN] ("3ms;3fs")
    '           for the node: with [bAsk] the user chooses (the first is offered; an empty
    '           answer or Cancel gives False), otherwise the first is taken. The choice goes
    '           into [strPGN] and the node's NP feature PGN.
    ' ------------------------------------------------------------------------------------
    Public Function UserAdaptPGN(ByRef ndxThis As XmlNode, ByRef strPGN As String, ByVal bAsk As Boolean) As Boolean
        Dim strAnswer As String

        Try
            If ndxThis Is Nothing Then Return False
            strAnswer = Split(strPGN, ";")(0)
            If bAsk Then
                strAnswer = Trim(InputBox("Which person/gender/number does this NP have?" & vbCrLf & NodeInfo(ndxThis) & vbCrLf &
                                          "Choices: " & strPGN, "Coreference", strAnswer))
                If strAnswer = "" Then Return False
            End If
            strPGN = strAnswer
            Return AddFeature(ndxThis.OwnerDocument, ndxThis, "NP", "PGN", strPGN)
        Catch ex As Exception
            HandleErr("modAuto/UserAdaptPGN error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   GetCommonPGN
    ' Goal:   One person/gender/number for the alternatives ("3ms;3fs" gives "3mfs"): the
    '           person and number they share (left out when they differ), and every gender
    '           they allow
    ' ------------------------------------------------------------------------------------
    Public Function GetCommonPGN(ByVal strPGN As String) As String
        Dim strPerson As String = Nothing
        Dim strGender As String = ""
        Dim strNumber As String = Nothing
        Dim strP As String = ""
        Dim strG As String = ""
        Dim strN As String = ""

        Try
            For Each strAlt As String In Split(strPGN, ";")
                If Not SplitAgree(strAlt, strP, strG, strN) Then Continue For
                If strPerson Is Nothing Then
                    strPerson = strP
                    strNumber = strN
                Else
                    If strPerson <> strP Then strPerson = ""
                    If strNumber <> strN Then strNumber = ""
                End If
                If Not DoLike(strG, "unknown|empty") Then
                    For Each chG As Char In strG
                        If InStr(strGender, chG) = 0 Then strGender &= chG
                    Next
                End If
            Next
            strPGN = IIf(strPerson Like "[123]", strPerson, "") & strGender & IIf(strNumber Like "[sp]", strNumber, "")
            Return IIf(strPGN = "", "unknown", strPGN)
        Catch ex As Exception
            HandleErr("modAuto/GetCommonPGN error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return "unknown"
        End Try
    End Function

    ' The training file: AppendTrainingState writes its lines here, AppendTrainingCoref in the
    '   file beside it (TrainingCorefFile). Set by MakeTrainingData.
    Public strTrainingFile As String = ""
    ' Number of state lines written since MakeTrainingData started
    Private loc_intTrainingLines As Integer = 0

    ' ------------------------------------------------------------------------------------
    ' Name:   MakeTrainingData
    ' Goal:   Make coreference training data of the texts [arFile] in [strFile] (made anew;
    '           an old file of candidate lines beside it goes): every eTree with a RefType gives
    '           one line of features, the small vector with [bSmall], and its state
    '           (OneRefLearnFile). The log says how many lines each text gave. The open text
    '           stays the open one. False when a text could not be done.
    ' ------------------------------------------------------------------------------------
    Public Function MakeTrainingData(ByRef arFile() As String, ByVal bSmall As Boolean, ByVal strFile As String) As Boolean
        Dim pdxOpen As XmlDocument = pdxCurrentFile
        Dim strOpen As String = strCurrentFile
        Dim strOpenPeriod As String = strCurrentPeriod
        Dim intBefore As Integer
        Dim bDone As Boolean = True

        Try
            strTrainingFile = strFile
            IO.File.WriteAllText(strTrainingFile, "")
            IO.File.Delete(TrainingCorefFile())
            loc_intTrainingLines = 0
            bInterrupt = False
            AutoInit()
            For Each strText As String In arFile
                intBefore = loc_intTrainingLines
                ' GetPeriod looks for the period of the text under this name
                strCurrentFile = strText
                If OneRefLearnFile(strText, bSmall) Then
                    Logging("Training data: " & loc_intTrainingLines - intBefore & " lines from " & strText, False)
                Else
                    Logging("Training data: stopped after " & loc_intTrainingLines - intBefore & " lines from " & strText & " (see the log)", False)
                    bDone = False
                    If bInterrupt Then Exit For
                End If
            Next
            Status("Training data: " & loc_intTrainingLines & " lines in " & strTrainingFile, -1)
            Return bDone
        Catch ex As Exception
            HandleErr("modAuto/MakeTrainingData error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        Finally
            pdxCurrentFile = pdxOpen
            strCurrentFile = strOpen
            strCurrentPeriod = strOpenPeriod
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   TrainingCorefFile
    ' Goal:   The file of the candidate lines (AppendTrainingCoref): beside the training
    '           file, "-coref" added to its name ("train.csv" gives "train-coref.csv")
    ' ------------------------------------------------------------------------------------
    Private Function TrainingCorefFile() As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(strTrainingFile)), _
                               IO.Path.GetFileNameWithoutExtension(strTrainingFile) & "-coref" & IO.Path.GetExtension(strTrainingFile))
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AddTrainingState
    ' Goal:   One line of training data for the node: its features (GetSrcFeatVectorSmall
    '           with [bSmall], otherwise GetSrcFeatVector) and its state as AddTrainingData
    '           gives it: "Linked" for Identity, Inferred and CrossSpeech; New, NewVar,
    '           Assumed and Inert as they are. False for another state, or when the features
    '           cannot be had.
    ' ------------------------------------------------------------------------------------
    Public Function AddTrainingState(ByRef ndxThis As XmlNode, ByVal bSmall As Boolean) As Boolean
        Dim arFeat(0) As String
        Dim strState As String

        Try
            If bSmall Then
                If Not GetSrcFeatVectorSmall(ndxThis, arFeat) Then Return False
            Else
                If Not GetSrcFeatVector(ndxThis, arFeat) Then Return False
            End If
            strState = GetFeature(ndxThis, "coref", "RefType")
            Select Case strState
                Case "Identity", "Inferred", "CrossSpeech"
                    AppendTrainingState(arFeat, "Linked")
                Case "New", "NewVar", "Assumed", "Inert"
                    AppendTrainingState(arFeat, strState)
                Case Else
                    HandleErr("modAuto/AddTrainingState: state [" & strState & "] is unknown (" & NodeInfo(ndxThis) & ")")
                    Return False
            End Select
            Return True
        Catch ex As Exception
            HandleErr("modAuto/AddTrainingState error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------------------------
    ' Name:   AppendTrainingState
    ' Goal:   Append a line to the training file: the features [arFeat] and the state, all
    '           separated by commas (as in the Timbl files)
    ' ------------------------------------------------------------------------------------
    Public Sub AppendTrainingState(ByRef arFeat() As String, ByVal strState As String)
        Try
            IO.File.AppendAllText(strTrainingFile, Join(arFeat, ",") & "," & strState & vbLf)
            loc_intTrainingLines += 1
        Catch ex As Exception
            HandleErr("modAuto/AppendTrainingState error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
        End Try
    End Sub

    ' ------------------------------------------------------------------------------------
    ' Name:   AppendTrainingCoref
    ' Goal:   Append a line for one source-candidate pair to the file beside the training
    '           file: the stack features of the source [arSrcStack] and of the candidate
    '           [arAnt], the constraint values [arConstr] and the label (the state when the
    '           candidate is the antecedent, "none" otherwise), all separated by commas
    ' ------------------------------------------------------------------------------------
    Public Sub AppendTrainingCoref(ByRef arSrcStack() As String, ByRef arAnt() As String, ByRef arConstr() As String, ByVal strLabel As String)
        Try
            IO.File.AppendAllText(TrainingCorefFile(), Join(arSrcStack, ",") & "," & Join(arAnt, ",") & "," & _
                                  Join(arConstr, ",") & "," & strLabel & vbLf)
        Catch ex As Exception
            HandleErr("modAuto/AppendTrainingCoref error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
        End Try
    End Sub

End Module

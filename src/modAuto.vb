Option Strict Off
Option Explicit On

Imports System.Xml
Imports Microsoft.VisualBasic.ControlChars
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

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
                rowAnt = tblAntStack(i)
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
                rowNode = tblSrcStack(i)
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
                                                If MakeIdentityLink(rowNode, tblAntStack(iBestAnt), "User", rowAnt, bFreeMatch, "") Then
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
                                                If MakeIdentityLink(rowNode, tblAntStack(iBestAnt), "User", rowAnt, bFreeMatch, "") Then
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
                                    iCorrectRef = tblAntStack(iBestAnt)("Id")
                                    ' Set the correct reference
                                    If Not CorefDstSetRef(IdToNode(rowNode("Id")), iCorrectRef) Then
                                        MsgBox("modAuto/CoreferenceSrcColl: the reference from id=" & rowNode("Id") & " was incorrect, but I am not able to reset it to ref=" & iCorrectRef)
                                    End If
                                    ndxAnt = IdToNode(iCorrectRef)
                                End If
                                ' Make the row
                                rowAnt = tblAntStack(GetAntStack(ndxAnt))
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

            ' One-based and taken from the current row count: with 4 rows, the new row gets
            ' StackElId 5.
            iStackId = tblAntStack.Rows.Count + 1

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

End Module

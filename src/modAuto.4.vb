Option Strict Off
Option Explicit On

Imports System.Xml
Imports Lithium

Partial Module modAuto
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
End Module

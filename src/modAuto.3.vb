Option Strict Off
Option Explicit On

Imports System.Xml
Imports VB = Microsoft.VisualBasic

Partial Module modAuto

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

End Module

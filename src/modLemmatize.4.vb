Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.IO

Partial Module modLemmatize
    ''' <summary>
    ''' Runs a fixed sequence of optional maintenance steps on the morph dictionary, each started
    ''' from its own prompt. At every Yes/No/Cancel prompt, Cancel returns False at once. The Yes/No
    ''' prompts (steps 3, 6c, 9 and the [VernPos] import) offer no Cancel. Each step that saves
    ''' rewrites the whole dictionary file, so a later Cancel or error does not undo steps already
    ''' saved. Returns True only after every prompt has been passed.
    ''' </summary>
    Public Function MorphDictAdaptMed(ByVal strType As String) As Boolean
        ' ------------------------------------------------------------------------------
        ' 
        ' I/O:      increases the data of the Morphdict auxiliary database.
        ' Goal:     Adapt Morph dictionary using MED, either using l or VernPos
        '
        ' History:
        ' 16-09-13  Add data from MED to MorphDict.xml
        '
        ' ------------------------------------------------------------------------------
        Dim intMorphId As Integer
        Dim intL As Integer
        Dim intMO, intMD, intMax, intML, intJ, intMP As Integer
        Dim dtrCurrent As DataRow
        Dim strPrevious As String = "", strCurrent As String, strCurrentPos As String = ""
        Dim strCurrentVern As String = ""
        Dim lxrRows() As DataRow
        Dim lxrpos() As DataRow
        Dim lxrentries() As DataRow
        Dim lxrs() As DataRow
        Dim lxrAll() As DataRow
        Dim lxrLexFun() As DataRow
        Dim lxrMorph() As DataRow
        Dim strMatches() As String
        Dim strInvs As String = ""
        Dim strStems(0) As String
        Dim strCurrVern As String = ""
        Dim strMED As String = ""
        Dim strConstr As String = ""
        Dim strFile As String = ""
        Dim strMedFile As String = "\Data Files\Research\2013\V2_ME\Data\MED_combinedRes.xml"
        Dim strLines() As String
        Dim strResult As New StringColl
        Dim dsnXml As DataSet
        Dim bTest, bFound As Boolean
        Dim lngEntryID As Integer
        Dim intToDelete As Integer = 0
        Dim intChanged As Integer = 0

        Try
            ' Every step reads and writes tdlMorphDict, so nothing is attempted before it has been
            ' opened.
            If tdlMorphDict Is Nothing Then
                Logging("The morphdict is not opened", True)
                MorphDictAdaptMed = False
                Exit Function
            End If

            ' The same relative path is tried on U: first and then on D:, so when both exist the
            ' U: copy is used.
            If File.Exists("U:" & strMedFile) Then
                strMedFile = "U:" & strMedFile
            ElseIf File.Exists("D:" & strMedFile) Then
                strMedFile = "D:" & strMedFile
            Else
                Logging("Could not find MED dictionary: " & strMedFile, True)
                MorphDictAdaptMed = False
                Exit Function
            End If

            '-------------------------------------------------------------------------------------------------------------
            ' the MED data is contained in a dataset
            '-------------------------------------------------------------------------------------------------------------
            Status("Opening MED combined...", -1)
            ' The combined file is read with the OEdict schema into tdlOEdict. All later lookups
            ' use its Entry and LexFun tables and the Entry_LexFun relation, so the file must fit
            ' that schema.
            If Not ReadDataset("OEdict.xsd", strMedFile, tdlOEdict) Then
                Logging("Could not open MED combined", True)
                MorphDictAdaptMed = False
                Exit Function
            End If

            '-------------------------------------------------------------------------------------------------------------
            ' Indicate which subset has to be used
            '-------------------------------------------------------------------------------------------------------------
            Select Case strType.ToLower
                ' strConstr is set only for "verb" or "verbs", in any letter case. For any other
                ' strType it stays empty, and step 7 then selects every Entry row. Step 7 also
                ' reuses strConstr as a [Morph] filter after that selection has been made.
                Case "verbs", "verb"
                    strConstr = "Pos = 'VB'"
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("1. Would you like to delete superfluous entries from [Morph]?", vbYesNoCancel)
                ' Step 1 compares rows through a shadow copy whose Vern and l have their hyphens
                ' removed. A hyphenated and an unhyphenated spelling of the same lemma can then
                ' find each other.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    '-------------------------------------------------------------------------------------------------------------
                    ' Make a shadow copy of the [Morph] table
                    '-------------------------------------------------------------------------------------------------------------
                    dsnXml = Nothing
                    ' The shadow copy lives in a fresh dataset built from the MorphDict schema. It
                    ' is never saved and serves only as a lookup table for this step.
                    If Not CreateDataSet("MorphDict.xsd", dsnXml) Then
                        MorphDictAdaptMed = False
                        Exit Function
                    End If

                    lxrAll = tdlMorphDict.Tables("Morph").Select("", "l ASC")
                    Status("Shadow copy...", -1)

                    ' Every [Morph] row is copied, in order of l. MorphId is copied unchanged,
                    ' which lets the flagging below reach the real row.
                    For intML = 0 To lxrAll.Length - 1
                        dtrCurrent = AddOneDataRow(dsnXml, "Morph", "MorphId", "MorphList", False)
                        With lxrAll(intML)
                            dtrCurrent("MorphId") = .Item("MorphId").ToString
                            dtrCurrent("Vern") = .Item("Vern").ToString.Replace("-", "")
                            dtrCurrent("Pos") = .Item("Pos").ToString
                            dtrCurrent("Label") = .Item("Label").ToString
                            dtrCurrent("l") = .Item("l").ToString.Replace("-", "")
                            dtrCurrent("f") = .Item("f").ToString
                        End With
                        ' This edits the real [Morph] row in place, not the copy, so after step 1
                        ' no Vern value in [Morph] contains a hyphen. That change is saved with
                        ' the rest of this step.
                        If InStr(lxrAll(intML).Item("Vern").ToString, "-") > 0 Then
                            lxrAll(intML).Item("Vern") = lxrAll(intML).Item("Vern").ToString.Replace("-", "")
                        End If
                    Next

                    ' Only verb lemma rows whose f begins with s=MED are examined. A row flagged
                    ' "REMOVE" earlier in this loop is still in this array, but its f then holds
                    ' no MED number, so it is skipped.
                    lxrAll = tdlMorphDict.Tables("Morph").Select("Label='VB' AND f LIKE 's=MED*'", "l ASC")
                    For intML = 0 To lxrAll.Length - 1
                        dtrCurrent = lxrAll(intML)
                        strInvs = dtrCurrent.Item("f").ToString
                        strPrevious = dtrCurrent.Item("l").ToString

                        ' Progress is computed in whole percent with integer division: row 3 of
                        ' 200 gives (3*100)\200 = 1, and the last row always gives 100. The loop
                        ' body does not run for an empty array, so the divisor is never zero.
                        intMD = ((intML + 1) * 100) \ lxrAll.Length
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                        ' Only the first MED number in f is used; OED numbers play no part in step
                        ' 1.
                        If Regex.IsMatch(strInvs, "MED\d+") Then
                            strMED = Regex.Match(strInvs, "MED\d+").Value
                        Else
                            strMED = ""
                        End If
                        strCurrent = ""
                        If strMED <> "" Then
                            If InStr(strPrevious, "-") = 0 Then
                                ' Shadow Vern values carry no hyphens, so for a hyphenated lemma
                                ' only the dash-free alternative in the OR can match.
                                lxrRows = dsnXml.Tables("Morph").Select("Label='VB' AND Vern='" & strPrevious & "'")
                            Else
                                lxrRows = dsnXml.Tables("Morph").Select("Label='VB' AND (Vern='" & strPrevious & "' OR Vern='" & strPrevious.Replace("-", "") & "')")
                            End If
                            intMO = -1
                            bFound = False
                            ' The search runs from the end, so the highest-index shadow row whose
                            ' f contains the same MED number is kept. If no row has that number,
                            ' index 0 is kept. Either way exactly one row of a non-empty group
                            ' survives.
                            For intJ = lxrRows.Length - 1 To 0 Step -1
                                If InStr(lxrRows(intJ).Item("f").ToString, strMED) > 0 Then
                                    bFound = True
                                    intMO = intJ
                                    Exit For
                                End If
                            Next intJ
                            If Not bFound Then
                                intMO = 0
                            End If
                            strCurrent = lxrAll(intML).Item("l").ToString
                            ' Discard the others
                            For intJ = lxrRows.Length - 1 To 0 Step -1
                                ' Every other row of the group is flagged by writing "REMOVE" into
                                ' f of the real [Morph] row with the same MorphId, and the old
                                ' content of f is lost. If a row were deleted here, reading its
                                ' fields later in this loop would throw. So rows are only marked
                                ' now and deleted after the loop.
                                If intJ <> intMO Then
                                    lxrMorph = tdlMorphDict.Tables("Morph").Select("MorphId = " & lxrRows(intJ).Item("MorphId").ToString)
                                    If lxrMorph.Length > 0 Then
                                        lxrMorph(0)("f") = "REMOVE"
                                        intToDelete += 1
                                        strCurrent = lxrMorph(0)("l").ToString
                                    Else
                                        strCurrent = ""
                                    End If
                                End If
                            Next intJ
                            '
                            If strCurrent = "" Then
                                Debugger.Break()
                            ElseIf strPrevious <> strCurrent Then
                                ' When a flagged row's lemma differs and contains a hyphen, every
                                ' [Morph] and [VernPos] row with that lemma is renamed to the
                                ' surviving lemma. Afterwards no remaining row points at the
                                ' spelling of a removed row. strCurrent is the l of the last row
                                ' flagged; because the loop runs backwards, that is the
                                ' lowest-index row other than the kept one.
                                If InStr(strCurrent, "-") > 0 Then
                                    lxrRows = tdlMorphDict.Tables("Morph").Select("l='" & strCurrent & "'")
                                    For intJ = 0 To lxrRows.Length - 1
                                        lxrRows(intJ)("l") = strPrevious
                                    Next
                                    lxrRows = tdlMorphDict.Tables("VernPos").Select("l='" & strCurrent & "'")
                                    For intJ = 0 To lxrRows.Length - 1
                                        lxrRows(intJ)("l") = strPrevious
                                    Next
                                End If
                            End If
                        End If
                    Next intML

                    '-----------------------------------------------------------------------------------------------------
                    ' Remove the superfluous rows
                    '-----------------------------------------------------------------------------------------------------
                    lxrAll = tdlMorphDict.Tables("Morph").Select("f='REMOVE'", "l ASC")
                    For intML = lxrAll.Length - 1 To 0 Step -1
                        lxrAll(intML).Delete()
                    Next intML
                    ' Delete only marks the rows. AcceptChanges removes them from the table and
                    ' resets every row state, so they are absent from the written file.
                    tdlMorphDict.AcceptChanges()

                    ' Here intToDelete counts the flagged rows. Later steps reuse the same counter
                    ' for changes and additions to [Morph].
                    Logging("Deleted items: " & intToDelete, True)

                    '-------------------------------------------------------------------------------------------------------------
                    ' Save the adapted morphlogical dictionary
                    '-------------------------------------------------------------------------------------------------------------
                    Status("Saving: " & strMorphDictFile, -1)
                    ' Writes the whole dataset back to strMorphDictFile, including the hyphen-free
                    ' Vern values.
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select

            ' Step 2 fills empty MorphId links in [VernPos] with the id of the matching verb lemma
            ' row in [Morph].
            Select Case MsgBox("2. Would you like to set @MorphId links in [VernPos]?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    '-------------------------------------------------------------------------------------------------------------
                    ' Walk through the whole of the VernPos and set MorphId correctly, if possible
                    '-------------------------------------------------------------------------------------------------------------
                    lxrpos = tdlMorphDict.Tables("VernPos").Select("", "l ASC")
                    ' The rows are sorted by l so that equal lemmas are adjacent. The [Morph]
                    ' lookup is repeated only when the lemma or the MED/OED number differs from
                    ' the previous row; otherwise intMorphId is carried over. The number is not
                    ' part of the sort, so a lemma whose rows alternate between numbers is looked
                    ' up again at each switch.
                    strPrevious = ""
                    intMax = lxrpos.Length
                    intMorphId = -1
                    strMED = ""
                    For intML = 0 To intMax - 1
                        If strPrevious <> lxrpos(intML)("l").ToString OrElse
                                strMED <> Regex.Match(lxrpos(intML)("f").ToString, "(M|O)ED\d+").Value Then
                            strPrevious = lxrpos(intML)("l").ToString
                            ' Match.Value is the empty string when f holds no number, so "no
                            ' number" is compared as "".
                            strMED = Regex.Match(lxrpos(intML)("f").ToString, "(M|O)ED\d+").Value

                            lxrAll = tdlMorphDict.Tables("Morph").Select("Label='VB' AND l='" & strPrevious & "' AND t='l'")
                            ' With no verb lemma row for this lemma, intMorphId becomes -1, the
                            ' value then written into empty links below. A single row is taken
                            ' whatever its number. More than one row is resolved by the number in
                            ' f.
                            If lxrAll.Length = 0 Then
                                intMorphId = -1
                            ElseIf lxrAll.Length > 1 Then
                                If strMED <> "" Then
                                    bFound = False
                                    For intJ = 0 To lxrAll.Length - 1
                                        strInvs = lxrAll(intJ)("f").ToString
                                        If Regex.Match(strInvs, "(M|O)ED\d+").Value = strMED Then
                                            intMorphId = lxrAll(intJ)("MorphId").ToString
                                            bFound = True
                                            Exit For
                                        End If
                                    Next intJ
                                    ' No lemma row carries this number. An MED entry is looked up
                                    ' by number and lemma, then by number alone, and then without
                                    ' the VB restriction while strCurrentPos does not start with
                                    ' VB. The first entry found is the base for a new [Morph]
                                    ' lemma row.
                                    If Not bFound Then
                                        ' lxrentries gets to be empty, when it doesn't fit with a VB entry.
                                        lxrentries = tdlOEdict.Tables("Entry").Select("Pos='VB' AND s='" & strMED & "' AND l='" & strPrevious & "'")
                                        If lxrentries.Length = 0 Then
                                            lxrentries = tdlOEdict.Tables("Entry").Select("Pos='VB' AND s='" & strMED & "'")
                                            If lxrentries.Length = 0 Then
                                                If Not strCurrentPos Like "VB*" Then
                                                    lxrentries = tdlOEdict.Tables("Entry").Select("s='" & strMED & "'")
                                                End If
                                            End If
                                        End If
                                        If lxrentries.Length > 0 Then
                                            lngEntryID = lxrentries(0)("EntryId")
                                            strCurrentPos = "VB"
                                            strCurrentVern = strPrevious
                                            ' The new row gets a fresh MorphId from AddOneDataRow.
                                            ' That id becomes intMorphId and is reused for the
                                            ' following [VernPos] rows with the same lemma and
                                            ' number.
                                            dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                            dtrCurrent("EntryId") = lngEntryID
                                            dtrCurrent("Vern") = strCurrentVern
                                            dtrCurrent("Pos") = strCurrentPos
                                            dtrCurrent("Label") = strCurrentPos
                                            dtrCurrent("l") = strPrevious
                                            dtrCurrent("f") = strInvs
                                            dtrCurrent("t") = "l"
                                            intMorphId = dtrCurrent("MorphId").ToString
                                            intToDelete += 1
                                        Else
                                            ' Numbers with no entry are logged as Vern, VB, lemma,
                                            ' lemma, number, separated by tabs. This is the same
                                            ' five-column layout that steps 3 and 6c read back.
                                            ' OED numbers are not logged.
                                            If Not strMED Like "OED*" Then
                                                Logging(lxrpos(intML)("Vern").ToString & vbTab & "VB" & vbTab & strPrevious & vbTab & strPrevious & vbTab & strMED, True)
                                            End If
                                            intMorphId = -1
                                        End If
                                    End If
                                End If
                            Else ' lxrAll.Length = 1
                                intMorphId = lxrAll(0)("MorphId").ToString
                            End If
                        End If

                        '---------------------------------------------------------------
                        ' Status report
                        '---------------------------------------------------------------
                        intMD = ((intML + 1) * 100) \ intMax
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                        ' Only empty links are filled: a MorphId other than "", "-1" or "0" is
                        ' never overwritten. Src is set to "Auto" only where it mentions MorphId.
                        If lxrpos(intML)("MorphId").ToString = "" OrElse lxrpos(intML)("MorphId").ToString = "-1" OrElse lxrpos(intML)("MorphId").ToString = "0" Then
                            lxrpos(intML)("MorphId") = intMorphId
                            If lxrpos(intML)("Src").ToString Like "*MorphId*" Then
                                lxrpos(intML)("Src") = "Auto"
                            End If
                        End If
                    Next intML
                    '
                    Status("Saving: " & strMorphDictFile, -1)
                    ' Step 2 saves whether or not anything changed.
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            If MsgBox("3. Load csv file with matches between [Morph] and MED?", vbYesNo) = MsgBoxResult.Yes Then
                ' Step 3 asks for one file after another until the dialog returns False. Each file
                ' is applied and saved on its own, with its own counters.
                Do While GetFileName(frmMain.OpenFileDialog1, GetDocDir, strFile, "tab-separated text file (*.csv)|*.csv")
                    intToDelete = 0
                    intChanged = 0
                    Logging("Processing " & strFile, True)
                    ' Each non-blank line must hold at least five tab-separated fields: Vern, Pos,
                    ' current lemma, new lemma, number. A line with fewer fields raises an
                    ' exception, which the outer handler catches, and the whole function ends with
                    ' False. Files saved before that point stay changed. Extra fields are ignored.
                    strLines = File.ReadAllLines(strFile)
                    For intML = 0 To strLines.Length - 1
                        ' Report status
                        intMD = ((1 + intML) * 100) \ strLines.Length
                        Status("MorphDictAdaptMed " & intMD & "%", intMD)

                        ' Read the line
                        If Trim(strLines(intML)) <> "" Then
                            Dim strFields() As String = Split(strLines(intML), vbTab)
                            ' Initialize
                            strCurrent = strFields(2)
                            strCurrentPos = strFields(1)
                            strCurrentVern = strFields(0)
                            strPrevious = strFields(3)
                            ' The number is stored as "s=" followed by this field, and later steps
                            ' test for "s=MED" or "s=OED". The field is therefore expected to
                            ' carry its MED or OED prefix.
                            strMED = strFields(4) ' The number for finding OED data

                            ' Look for matching lemma in [Morph]
                            lxrAll = tdlMorphDict.Tables("Morph").Select("t='l' AND l='" & strCurrent & "'")
                            ' Lemma rows whose f already holds any MED or OED id are left alone,
                            ' so an existing number is never replaced or doubled. Every other
                            ' lemma row with the old lemma gets the number and the new lemma.
                            bFound = False
                            If lxrAll.Length > 0 Then
                                For intJ = 0 To lxrAll.Length - 1
                                    strInvs = lxrAll(intJ)("f").ToString

                                    ' Rekening houden met mogelijkheid dat OED #1 en #2 voorkomt
                                    If Not DoLike(strInvs, "*[OM]ED*") Then
                                        dtrCurrent = lxrAll(intJ)
                                        AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                        dtrCurrent("f") = strInvs
                                        dtrCurrent("l") = strPrevious
                                        ' With several such rows, intMorphId ends as the id of the
                                        ' last one, and that id is written into the [VernPos] rows
                                        ' below.
                                        intMorphId = dtrCurrent("MorphId").ToString
                                        bFound = True
                                    End If
                                Next intJ
                            End If
                            If bFound Then
                                '-------------------------------------------------------------------------------------------------------------
                                ' Look for the same lemmas in lxrAll, and change the [Morph].f (only if no [OM]ED identifiers are used there)
                                '-------------------------------------------------------------------------------------------------------------
                                lxrAll = tdlMorphDict.Tables("Morph").Select("l='" & strCurrent & "' AND t<>'l'")
                                ' Dependent rows (t other than l) with the old lemma follow the
                                ' lemma row. Rows that already have a number are left untouched
                                ' here as well.
                                For intJ = 0 To lxrAll.Length - 1
                                    With lxrAll(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                            .Item("l") = strPrevious
                                            intToDelete += 1
                                        End If
                                    End With
                                Next intJ

                                '-------------------------------------------------------------------------------------------------------------
                                ' Look for the same lemmas in VernPos, and change the [VernPos].f (only if no [OM]ED identifiers are used there)
                                '-------------------------------------------------------------------------------------------------------------
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("l='" & strPrevious & "'")
                                ' [VernPos] rows are selected by the new lemma from field 3, not
                                ' the old one. Only rows already using the new spelling are
                                ' updated here.
                                For intJ = 0 To lxrpos.Length - 1
                                    With lxrpos(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                            .Item("l") = strPrevious
                                            If .Item("MorphId").ToString <> intMorphId Then
                                                .Item("MorphId") = intMorphId
                                            End If
                                            intChanged += 1
                                        End If
                                    End With
                                Next intJ
                            End If
                        End If
                    Next intML
                    If intToDelete > 0 Then
                        Logging("Changes to [Morph]: " & intToDelete, True)
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Loop
            End If

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("4. Would you like to retrieve missing MED numbers in [Morph] from MED_combined?", vbYesNoCancel)
                ' Step 4 has two parts. Part a repairs hyphenated lemmas of dependent verb rows
                ' from an existing dash-free lemma row. Part b looks up numbers for verb lemma
                ' rows in the combined MED data.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    '---------------------------------------------------------------------------------------------------------------
                    ' Looking at [Morph] and MED_combinedRes:
                    '       a. For each lemma see if there are matching lemmas (without - for VBs)
                    '       b. If so, retrieve all or missing MED numbers
                    '---------------------------------------------------------------------------------------------------------------
                    intToDelete = 0
                    intChanged = 0

                    '-----------------------------------------------------------------------------------------------------
                    ' Part a: Retrieve from Morph
                    '-----------------------------------------------------------------------------------------------------
                    lxrRows = tdlMorphDict.Tables("Morph").Select("Label LIKE 'V*' AND t<>'l'")
                    ' Part a only touches dependent rows labelled V* that have no s=MED or s=OED
                    ' and whose lemma contains a hyphen. For example, a lemma "for-beren" is
                    ' matched against a VB lemma row "forberen".
                    For intML = 0 To lxrRows.Length - 1
                        intMD = ((intML + 1) * 100) \ lxrRows.Length
                        Status("MorphDictAdapt " & intMD & "%", intMD)

                        With lxrRows(intML)
                            strInvs = .Item("f").ToString
                            strCurrent = .Item("l").ToString
                            If Not DoLike(strInvs, "*s=[MO]ED*") AndAlso InStr(strCurrent, "-") > 0 Then
                                strPrevious = strCurrent.Replace("-", "")
                                lxrAll = tdlMorphDict.Tables("Morph").Select("Label = 'VB' AND t='l' AND l='" & strPrevious & "'")
                                If lxrAll.Length > 0 Then
                                    strInvs = lxrAll(0).Item("f").ToString
                                    ' Only the first MED or OED number of the lemma row is taken.
                                    ' If that row has none, strMED is empty and the pair added
                                    ' below is just "s=".
                                    strMED = Regex.Match(strInvs, "(O|M)ED\d+").Value
                                    ' Then change all relevant fields and lemma's
                                    lxrAll = tdlMorphDict.Tables("Morph").Select("Label LIKE 'V*' AND l='" & strCurrent & "'")
                                    ' Every V* row with the hyphenated lemma, lemma rows included,
                                    ' is renamed to the dash-free form. A number is added only
                                    ' where f has none.
                                    For intJ = 0 To lxrAll.Length - 1
                                        lxrAll(intJ)("l") = strPrevious
                                        strInvs = lxrAll(intJ)("f").ToString
                                        If Not strInvs Like "*[OM]ED*" Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            lxrAll(intJ)("f") = strInvs
                                        End If
                                        ' Counts each renamed row, whether or not its f changed.
                                        intToDelete += 1
                                    Next intJ
                                End If
                            End If
                        End With
                    Next intML

                    '-----------------------------------------------------------------------------------------------------
                    ' Part b: Retrieve from MED
                    '-----------------------------------------------------------------------------------------------------
                    lxrRows = tdlMorphDict.Tables("Morph").Select("Label='VB' AND t='l'")
                    ' Part b looks up verb lemma rows still lacking a number in LexFun as VB
                    ' forms. It tries the lemma as written first and then without hyphens.
                    For intML = 0 To lxrRows.Length - 1
                        intMD = ((intML + 1) * 100) \ lxrRows.Length
                        Status("MorphDictAdapt " & intMD & "%", intMD)

                        With lxrRows(intML)
                            strInvs = .Item("f").ToString
                            strCurrent = .Item("l").ToString
                            If Not DoLike(strInvs, "*s=[MO]ED*") Then
                                '-------------------------------------------------------------------------------------------------------------
                                ' Look whether this lemma in fact occurs in MED
                                '-------------------------------------------------------------------------------------------------------------
                                lxrs = tdlOEdict.Tables("LexFun").Select("lf='VB' AND lv='" & strCurrent & "'")
                                If lxrs.Length = 0 AndAlso InStr(strCurrent, "-") > 0 Then
                                    strCurrent = strCurrent.Replace("-", "")
                                    lxrs = tdlOEdict.Tables("LexFun").Select("lf='VB' AND lv='" & strCurrent & "'")
                                End If
                                If lxrs.Length > 0 Then
                                    ' Walk through all lxrs to get the s values
                                    strMED = ""
                                    For intJ = 0 To lxrs.Length - 1
                                        ' A form can appear under several entries, and the s value
                                        ' of each parent entry is collected. strMED can therefore
                                        ' hold more than one number, separated by semicolons.
                                        AddSemiStack(strMED, lxrs(intJ).GetParentRow("Entry_LexFun")("s").ToString, True, ";")
                                    Next intJ
                                    '-------------------------------------------------------------------------------------------------------------
                                    ' Look for the same lemmas in Morph, and change the [Morph].f (only if no [OM]ED identifiers are used there)
                                    '-------------------------------------------------------------------------------------------------------------
                                    strPrevious = lxrs(0).GetParentRow("Entry_LexFun")("l").ToString
                                    ' The lemma row takes the lemma of the first parent entry. Its
                                    ' number is added even if f already had an id without the s=
                                    ' prefix, because only s=MED and s=OED were tested above.
                                    strInvs = .Item("f").ToString
                                    AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                    .Item("f") = strInvs
                                    .Item("l") = strPrevious
                                    intToDelete += 1

                                    ' strCurrent may already be the dash-free form if the first
                                    ' LexFun lookup failed, and dependent rows are matched on that
                                    ' value.
                                    lxrAll = tdlMorphDict.Tables("Morph").Select("l='" & strCurrent & "' AND t<>'l'")
                                    For intJ = 0 To lxrAll.Length - 1
                                        With lxrAll(intJ)
                                            strInvs = .Item("f").ToString
                                            If Not DoLike(strInvs, "*[OM]ED*") Then
                                                AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                                .Item("f") = strInvs
                                                .Item("l") = strPrevious
                                                intToDelete += 1
                                            End If
                                        End With
                                    Next intJ

                                    '-------------------------------------------------------------------------------------------------------------
                                    ' Look for the same lemmas in VernPos, and change the [VernPos].f (only if no [OM]ED identifiers are used there)
                                    '-------------------------------------------------------------------------------------------------------------
                                    lxrpos = tdlMorphDict.Tables("VernPos").Select("l='" & strPrevious & "'")
                                    For intJ = 0 To lxrpos.Length - 1
                                        With lxrpos(intJ)
                                            strInvs = .Item("f").ToString
                                            If Not DoLike(strInvs, "*[OM]ED*") Then
                                                AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                                .Item("f") = strInvs
                                                .Item("l") = strPrevious
                                                If .Item("MorphId").ToString <> intMorphId Then
                                                    .Item("MorphId") = intMorphId
                                                End If
                                                intChanged += 1
                                            End If
                                        End With
                                    Next intJ
                                Else
                                    ' Lemmas not found are logged in the five-column layout, with
                                    ' "-" as both new lemma and number. Step 6c skips such lines.
                                    ' The [VernPos] import deletes the matching rows when it meets
                                    ' "-" in the fourth column.
                                    Logging(.Item("Vern").ToString & vbTab & .Item("Label").ToString & vbTab & .Item("l").ToString & vbTab & "-" & vbTab & "-", True)
                                End If
                            End If
                        End With
                    Next intML

                    '-----------------------------------------------------------------------------------------------------
                    ' Report to user
                    '-----------------------------------------------------------------------------------------------------
                    If intToDelete > 0 Then
                        ' Saved only when something in [Morph] changed in this step.
                        Logging("Changes to [Morph]: " & intToDelete, True)
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("5. Would you like to assign the appropriate MED numbers to lemma's in [Morph]?", vbYesNoCancel)
                ' Step 5 runs from the MED side. For each VB entry, the [Morph] lemma row with the
                ' same lemma gets the entry number if it has none. Its dependent rows and
                ' [VernPos] rows get the number too.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    lxrentries = tdlOEdict.Tables("Entry").Select("Pos='VB'")
                    For intML = 0 To lxrentries.Length - 1
                        strPrevious = lxrentries(intML)("l").ToString
                        strMED = lxrentries(intML)("s").ToString
                        intMD = ((intML + 1) * 100) \ lxrentries.Length
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                        ' get the current row from [Morph]
                        lxrAll = tdlMorphDict.Tables("Morph").Select("l='" & strPrevious & "' AND t='l'")
                        ' Only the first lemma row with that lemma is considered, whatever its
                        ' label.
                        If lxrAll.Length > 0 Then
                            strInvs = lxrAll(0).Item("f").ToString
                            If Not DoLike(strInvs, "*[OM]ED*") Then
                                AddSemiStack(strInvs, "s=" & strMED, False, ";")

                                lxrAll(0).Item("f") = strInvs

                                ' Get the MorphId number for the current row
                                intMorphId = lxrAll(0).Item("MorphId").ToString

                                '-------------------------------------------------------------------------------------------------------------
                                ' Then look in Morph for List rows where this lemma is mentioned
                                '-------------------------------------------------------------------------------------------------------------
                                lxrAll = tdlMorphDict.Tables("Morph").Select("l='" & strPrevious & "' AND t<>'l'")
                                For intJ = 0 To lxrAll.Length - 1
                                    With lxrAll(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                        End If
                                    End With
                                Next intJ

                                '-------------------------------------------------------------------------------------------------------------
                                ' Then look in VernPos for rows where this lemma is mentioned
                                '-------------------------------------------------------------------------------------------------------------
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("l='" & strPrevious & "'")
                                For intJ = 0 To lxrpos.Length - 1
                                    With lxrpos(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                        End If

                                        ' This check lies outside the test on each [VernPos] row's
                                        ' own f. Every [VernPos] row with this lemma is linked to
                                        ' the lemma row, including rows whose f already had a
                                        ' number.
                                        If .Item("MorphId").ToString <> intMorphId Then
                                            .Item("MorphId") = intMorphId
                                        End If
                                    End With
                                Next intJ
                            End If
                        End If
                    Next intML

                    '-----------------------------------------------------------------------------------------------------
                    ' Part 2: adapt the f of the list rows and VernPos rows of lemmas that have a MED number
                    '-----------------------------------------------------------------------------------------------------
                    lxrAll = tdlMorphDict.Tables("Morph").Select("Label='VB' AND t='l'")
                    ' Part 2 spreads the first MED number of every verb lemma row that has one to
                    ' its dependent and [VernPos] rows lacking an id. OED numbers are not spread
                    ' here.
                    For intML = 0 To lxrAll.Length - 1
                        intMD = ((intML + 1) * 100) \ lxrAll.Length
                        Status("MorphDictAdapt " & intMD & "%", intMD)

                        With lxrAll(intML)
                            strInvs = .Item("f").ToString
                            strPrevious = .Item("l").ToString
                            If DoLike(strInvs, "*s=MED*") Then ' This row can be adapted
                                strMED = Regex.Match(strInvs, "MED\d+").Value

                                ' First get the Morph rows with the same lemma
                                lxrRows = tdlMorphDict.Tables("Morph").Select("l='" & strPrevious & "' AND t<>'l'")
                                For intJ = 0 To lxrRows.Length - 1
                                    With lxrRows(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                        End If
                                    End With
                                Next intJ

                                ' Then also the VernPos rows with the same lemma
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("l='" & strPrevious & "'")
                                For intJ = 0 To lxrpos.Length - 1
                                    With lxrpos(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                        End If

                                        If .Item("MorphId").ToString <> intMorphId Then
                                            .Item("MorphId") = intMorphId
                                        End If
                                    End With
                                Next intJ
                            End If
                        End With
                    Next intML

                    '-------------------------------------------------------------------------------------------------------------
                    ' Save the adapted morphlogical dictionary
                    '-------------------------------------------------------------------------------------------------------------
                    Status("Saving: " & strMorphDictFile, -1)
                    ' Step 5 saves whether or not anything changed.
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select


            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("6a. Would you like to adapt the lemma's in [VernPos] (using L)?", vbYesNoCancel)
                ' Step 6a handles [VernPos] verb rows without a number. Each row's lemma is
                ' matched against Vern of VB rows in [Morph], and the row takes that [Morph] row's
                ' lemma, MorphId and MED number.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    lxrpos = tdlMorphDict.Tables("VernPos").Select("Pos='VB'")
                    intMax = lxrpos.Length
                    intChanged = 0
                    For intML = 0 To intMax - 1
                        dtrCurrent = lxrpos(intML)
                        strCurrent = dtrCurrent("l").ToString
                        intMD = ((intML + 1) * 100) \ intMax
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)
                        strInvs = dtrCurrent("f").ToString
                        If Not DoLike(strInvs, "*s=[MO]ED*") Then
                            ' Make sure MorphId is set correctly
                            lxrAll = tdlMorphDict.Tables("Morph").Select("Vern='" & strCurrent & "' AND Label = 'VB'")
                            ' A hyphenated lemma is retried without hyphens. That also matches
                            ' dash-free Vern values such as those left by step 1.
                            If lxrAll.Length = 0 AndAlso InStr(strCurrent, "-") > 0 Then
                                lxrAll = tdlMorphDict.Tables("Morph").Select("Vern='" & strCurrent.Replace("-", "") & "' AND Label = 'VB'")
                            End If
                            If lxrAll.Length > 0 Then
                                ' Only the first matching [Morph] row is used. The log line has
                                ' three tab-separated columns: old lemma, new lemma, number.
                                strPrevious = lxrAll(0)("l").ToString
                                intMorphId = lxrAll(0)("MorphId").ToString
                                strInvs = lxrAll(0).Item("f").ToString
                                strMED = Regex.Match(strInvs, "MED\d+").Value
                                Logging(strCurrent & vbTab & strPrevious & vbTab & strMED, True)
                                ' All [VernPos] rows sharing the old lemma and still without s=MED
                                ' or s=OED are updated, not only the current row. Later rows of
                                ' the outer loop then have a number and are skipped.
                                lxrRows = tdlMorphDict.Tables("VernPos").Select("l='" & strCurrent & "'")
                                For intJ = 0 To lxrRows.Length - 1
                                    strInvs = lxrRows(intJ).Item("f").ToString
                                    If Not DoLike(strInvs, "*s=[MO]ED*") Then
                                        AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                        With lxrRows(intJ)
                                            .Item("f") = strInvs
                                            .Item("l") = strPrevious
                                            .Item("MorphId") = intMorphId
                                        End With
                                        intChanged += 1
                                    End If
                                Next intJ
                            End If
                        End If
                    Next intML

                    If intChanged > 0 Then
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        ' AcceptChanges commits all pending row changes before the write.
                        tdlMorphDict.AcceptChanges()
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("6b. Would you like to adapt the lemma's in [VernPos] (Using VB)?", vbYesNoCancel)
                ' Step 6b differs from 6a in two ways. It matches the [VernPos] Vern itself, with
                ' no dash-free retry. It also accepts OED as well as MED numbers.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    lxrpos = tdlMorphDict.Tables("VernPos").Select("Pos='VB'")
                    intMax = lxrpos.Length
                    intChanged = 0
                    For intML = 0 To intMax - 1
                        dtrCurrent = lxrpos(intML)
                        strCurrent = dtrCurrent("Vern").ToString
                        intMD = ((intML + 1) * 100) \ intMax
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)
                        strInvs = dtrCurrent("f").ToString
                        If Not DoLike(strInvs, "*s=[MO]ED*") Then
                            ' Make sure MorphId is set correctly
                            lxrAll = tdlMorphDict.Tables("Morph").Select("Vern='" & strCurrent & "' AND Label = 'VB'")
                            If lxrAll.Length > 0 Then
                                strPrevious = lxrAll(0)("l").ToString
                                intMorphId = lxrAll(0)("MorphId").ToString
                                strInvs = lxrAll(0).Item("f").ToString
                                strMED = Regex.Match(strInvs, "(O|M)ED\d+").Value
                                Logging(strCurrent & vbTab & strPrevious & vbTab & strMED, True)
                                ' The update covers every [VernPos] row with the current row's
                                ' lemma, whatever its Vern.
                                lxrRows = tdlMorphDict.Tables("VernPos").Select("l='" & dtrCurrent("l").ToString & "'")
                                For intJ = 0 To lxrRows.Length - 1
                                    strInvs = lxrRows(intJ).Item("f").ToString
                                    If Not DoLike(strInvs, "*s=[MO]ED*") Then
                                        AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                        With lxrRows(intJ)
                                            .Item("f") = strInvs
                                            .Item("l") = strPrevious
                                            .Item("MorphId") = intMorphId
                                        End With
                                        intChanged += 1
                                    End If
                                Next intJ
                            End If
                        End If
                    Next intML

                    If intChanged > 0 Then
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            If MsgBox("6c. Load csv file with matches between [VernPos] and MED?", vbYesNo) = MsgBoxResult.Yes Then
                ' Step 6c reads files in the same five-column layout as step 3, one after another
                ' until the dialog returns False. Counters are reset for each file.
                Do While GetFileName(frmMain.OpenFileDialog1, GetDocDir, strFile, "tab-separated text file (*.csv)|*.csv")
                    intToDelete = 0
                    intChanged = 0
                    Logging("Processing " & strFile, True)
                    strLines = File.ReadAllLines(strFile)
                    For intML = 0 To strLines.Length - 1
                        ' Report status
                        intMD = ((1 + intML) * 100) \ strLines.Length
                        Status("MorphDictAdaptMed " & intMD & "%", intMD)

                        ' Read the line
                        If Trim(strLines(intML)) <> "" Then
                            Dim strFields() As String = Split(strLines(intML), vbTab)
                            ' Initialize
                            strCurrent = strFields(2)
                            strCurrentPos = strFields(1)
                            strCurrentVern = strFields(0)
                            strPrevious = strFields(3)
                            strMED = strFields(4) ' The number for finding OED data

                            ' Lines with an empty new lemma, "-" as new lemma, or an empty number
                            ' are skipped.
                            If strPrevious <> "" AndAlso strMED <> "" AndAlso strPrevious <> "-" AndAlso strMED <> "" Then
                                ' Rows are matched on Vern and old lemma only; the Pos from the
                                ' file is not used for the match.
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("Vern = '" & strCurrentVern & "' AND l='" & strCurrent & "'")
                                If lxrpos.Length > 0 Then
                                    For intJ = 0 To lxrpos.Length - 1
                                        strInvs = lxrpos(intJ)("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            dtrCurrent = lxrpos(intJ)
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            dtrCurrent("f") = strInvs
                                            dtrCurrent("l") = strPrevious
                                            intChanged += 1

                                            '-------------------------------------------------------------------------------------------------------------
                                            ' Also change Morph.f
                                            '   a. First check whether the Morph.l exists already
                                            '-------------------------------------------------------------------------------------------------------------
                                            bFound = False
                                            ' Looks for any [Morph] row, of any type, that has the
                                            ' new lemma and already carries an MED or OED id. When
                                            ' one exists, its MorphId is used and no row is added.
                                            lxrAll = tdlMorphDict.Tables("Morph").Select("l='" & strPrevious & "'")
                                            For intL = 0 To lxrAll.Length - 1
                                                strInvs = lxrAll(intL)("f").ToString
                                                If DoLike(strInvs, "*[OM]ED*") Then
                                                    bFound = True
                                                    Exit For
                                                End If
                                            Next
                                            If Not bFound Then
                                                '-------------------------------------------------------------------------------------------------------------
                                                ' Find out whether Morph.vern occurs in MED_combined, if so add it to Morph
                                                '-------------------------------------------------------------------------------------------------------------
                                                lxrentries = tdlOEdict.Tables("Entry").Select("Pos='VB' AND s='" & strMED & "' AND l='" & strPrevious & "'")
                                                ' The fallback order is the same as in step 2:
                                                ' number and lemma, then number only, then any Pos
                                                ' while strCurrentPos does not start with VB.
                                                If lxrentries.Length = 0 Then
                                                    lxrentries = tdlOEdict.Tables("Entry").Select("Pos='VB' AND s='" & strMED & "'")
                                                    If lxrentries.Length = 0 Then
                                                        If Not strCurrentPos Like "VB*" Then
                                                            lxrentries = tdlOEdict.Tables("Entry").Select("s='" & strMED & "'")
                                                        End If
                                                    End If
                                                End If
                                                If lxrentries.Length > 0 Then
                                                    lngEntryID = lxrentries(0)("EntryId")
                                                    ' strCurrentPos and strCurrentVern are overwritten
                                                    ' here. Later matching rows of the same input line
                                                    ' therefore see "VB" and the new lemma instead of
                                                    ' the file values.
                                                    strCurrentPos = "VB"
                                                    strCurrentVern = strPrevious
                                                    dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                                    dtrCurrent("EntryId") = lngEntryID
                                                    dtrCurrent("Vern") = strCurrentVern
                                                    dtrCurrent("Pos") = strCurrentPos
                                                    dtrCurrent("Label") = strCurrentPos
                                                    dtrCurrent("l") = strPrevious
                                                    dtrCurrent("f") = strInvs
                                                    dtrCurrent("t") = "l"
                                                    intMorphId = dtrCurrent("MorphId").ToString
                                                    intToDelete += 1
                                                    lxrpos(intJ)("MorphId") = intMorphId
                                                ElseIf strMED Like "OED*" Then
                                                    ' An OED number with no MED entry sets the link to
                                                    ' -1. Any other unresolved line is logged unchanged,
                                                    ' in the layout this step reads.
                                                    lxrpos(intJ)("MorphId") = -1
                                                Else
                                                    ' An exception must be made, so notify the user
                                                    Logging(strLines(intML), True)
                                                End If
                                            Else
                                                ' After Exit For, intL still indexes the [Morph] row
                                                ' that carried the number.
                                                intMorphId = lxrAll(intL)("MorphId").ToString
                                                lxrpos(intJ)("MorphId") = intMorphId
                                            End If
                                        End If
                                    Next intJ
                                End If
                            End If
                        End If
                    Next intML
                    ' Saved only when at least one [Morph] row was added.
                    If intToDelete > 0 Then
                        Logging("Changes to [Morph]: " & intToDelete, True)
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Loop
            End If

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("7. Would you like to extrapolate MED to MorphDict?", vbYesNoCancel)
                ' Step 7 adds [Morph] rows for the forms that MED LexFun lists under each entry
                ' selected by strConstr.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    ' Get all MED entries with condition strConstr
                    lxrentries = tdlOEdict.Tables("Entry").Select(strConstr)
                    ' intMax is the entry count. The progress below uses intL, because intML
                    ' indexes the LexFun rows of a single entry.
                    intMax = lxrentries.Length
                    For intL = 0 To intMax - 1
                        With lxrentries(intL)
                            strPrevious = .Item("l").ToString
                            strMED = .Item("s").ToString
                            lngEntryID = .Item("EntryId").ToString
                            intMD = ((intL + 1) * 100) \ intMax
                            Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                            ' LexFun rows are fetched by EntryId. Their lf holds a semicolon list
                            ' whose first item is the part of speech.
                            lxrs = tdlOEdict.Tables("LexFun").Select("EntryId=" & lngEntryID)
                            For intML = 0 To lxrs.Length - 1

                                strMatches = Split(lxrs(intML)("lf").ToString, ";")
                                strCurrentVern = lxrs(intML)("lv").ToString

                                ' Forms beginning with a hyphen or containing a comma are not
                                ' added as [Morph] rows.
                                If Left(strCurrentVern, 1) <> "-" AndAlso InStr(strCurrentVern, ",") = 0 Then
                                    strCurrentPos = strMatches(0)
                                    lxrLexFun = tdlOEdict.Tables("LexFun").Select("lv = '" & strCurrentVern & "'")
                                    bTest = False
                                    For intJ = 0 To lxrLexFun.Length - 1
                                        With lxrLexFun(intJ)
                                            If .Item("lf").ToString = strCurrentPos OrElse .Item("lf").ToString Like strCurrentPos & ";*" Then
                                                ' We only have to investigate entries different from entryid
                                                If .Item("EntryId").ToString <> lngEntryID Then
                                                    bTest = True
                                                    Exit For
                                                End If
                                            End If
                                        End With
                                    Next
                                    ' The number comes first in f, followed by the remaining lf
                                    ' items. Under entry MED123, lf "VBN;pl" gives f
                                    ' "s=MED123;pl", and lf "VBD" alone gives "s=MED123".
                                    If strMatches.Length > 1 Then
                                        ReDim strStems(strMatches.Length - 1)
                                        strStems(0) = "s=" & strMED
                                        For intJ = 1 To strMatches.Length - 1
                                            strStems(intJ) = strMatches(intJ)
                                        Next intJ
                                        strInvs = Join(strStems, ";")
                                    Else
                                        strInvs = "s=" & strMED
                                    End If
                                    ' Only parts of speech beginning with V are added. For VBN,
                                    ' existing VAN rows also count as matches, and each new VBN
                                    ' row gets a VAN twin with the same form, lemma and f.
                                    If strCurrentPos Like "V*" Then
                                        If strCurrentPos = "VBN" Then
                                            strConstr = "(Label = 'VBN' OR Label = 'VAN') AND Vern='" & strCurrentVern & "'"
                                        Else
                                            strConstr = "Label = '" & strCurrentPos & "' AND Vern='" & strCurrentVern & "'"
                                        End If
                                        lxrRows = tdlMorphDict.Tables("Morph").Select(strConstr, "Vern ASC, Pos ASC, l ASC")
                                        intMP = lxrRows.Length
                                        ' When no row with this label and form exists yet, one is
                                        ' added. Its t is "l" when the form equals the entry lemma
                                        ' and "d" otherwise.
                                        If intMP = 0 Then
                                            dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                            dtrCurrent("EntryId") = lngEntryID
                                            dtrCurrent("Vern") = strCurrentVern
                                            dtrCurrent("Pos") = strCurrentPos
                                            dtrCurrent("Label") = strCurrentPos
                                            dtrCurrent("l") = strPrevious
                                            dtrCurrent("f") = strInvs
                                            dtrCurrent("t") = IIf(strPrevious = strCurrentVern, "l", "d")
                                            intMorphId = dtrCurrent("MorphId").ToString
                                            intToDelete += 1
                                            '-------------------------------------------------------------------------------------------------------------
                                            ' For VBN-type Morph rows, make sure VAN are made as well.
                                            '-------------------------------------------------------------------------------------------------------------
                                            If strCurrentPos = "VBN" Then
                                                dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                                dtrCurrent("EntryId") = lngEntryID
                                                dtrCurrent("Vern") = strCurrentVern
                                                dtrCurrent("Pos") = "VAN"
                                                dtrCurrent("Label") = "VAN"
                                                dtrCurrent("l") = strPrevious
                                                dtrCurrent("f") = strInvs
                                                dtrCurrent("t") = IIf(strPrevious = strCurrentVern, "l", "d")
                                                intMorphId = dtrCurrent("MorphId").ToString
                                                intToDelete += 1
                                            End If
                                        Else
                                            ' Test whether there is already a Morph entry with .f containing the same MED number.
                                            bFound = False
                                            ' When rows exist, a new one is added only if none of
                                            ' them carries this entry number as its first MED or
                                            ' OED id. One form can therefore hold rows for several
                                            ' entries.
                                            For intJ = 0 To lxrRows.Length - 1
                                                If strMED = Regex.Match(lxrRows(intJ)("f").ToString, "(M|O)ED\d+").Value Then
                                                    bFound = True
                                                    Exit For
                                                End If
                                            Next
                                            If Not bFound Then
                                                dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                                dtrCurrent("EntryId") = lngEntryID
                                                dtrCurrent("Vern") = strCurrentVern
                                                dtrCurrent("Pos") = strCurrentPos
                                                dtrCurrent("Label") = strCurrentPos
                                                dtrCurrent("l") = strPrevious
                                                dtrCurrent("f") = strInvs
                                                dtrCurrent("t") = IIf(strPrevious = strCurrentVern, "l", "d")
                                                intMorphId = dtrCurrent("MorphId").ToString
                                                intToDelete += 1
                                                '-------------------------------------------------------------------------------------------------------------
                                                ' For VBN-type Morph rows, make sure VAN are made as well.
                                                '-------------------------------------------------------------------------------------------------------------
                                                If strCurrentPos = "VBN" Then
                                                    dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                                    dtrCurrent("EntryId") = lngEntryID
                                                    dtrCurrent("Vern") = strCurrentVern
                                                    dtrCurrent("Pos") = "VAN"
                                                    dtrCurrent("Label") = "VAN"
                                                    dtrCurrent("l") = strPrevious
                                                    dtrCurrent("f") = strInvs
                                                    dtrCurrent("t") = IIf(strPrevious = strCurrentVern, "l", "d")
                                                    intMorphId = dtrCurrent("MorphId").ToString
                                                    intToDelete += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next intML
                        End With
                    Next intL

                    ' ------------------------------------------------------------------------------------------------
                    Logging("Additions to [Morph]: " & intToDelete, True)
                    Logging("Additions to [VernPos]: " & intChanged, True)
                    '-------------------------------------------------------------------------------------------------------------
                    ' Save the adapted morphlogical dictionary
                    '-------------------------------------------------------------------------------------------------------------
                    Status("Saving: " & strMorphDictFile, -1)
                    ' Step 7 saves whether or not rows were added.
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select


            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("8. Would you like to try retrieve [Morph] unsolved entries from MED?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    ' Step 8 takes every [Morph] row without s=MED or s=OED and asks
                    ' TryGetMEDlemma for an entry. A False return ends the function with False.
                    lxrRows = tdlMorphDict.Tables("Morph").Select("(f NOT LIKE '*s=MED*') AND (f NOT LIKE '*s=OED*') ")
                    intMax = lxrRows.Length
                    For intML = 0 To intMax - 1
                        dtrCurrent = lxrRows(intML)
                        strCurrent = dtrCurrent("l").ToString
                        strPrevious = ""
                        lxrentries = New DataRow(0) {}
                        strCurrentVern = dtrCurrent("Vern").ToString
                        intMD = ((intML + 1) * 100) \ intMax
                        Status("MorphDictAdaptMed " & Left(strCurrent, 3) & " " & intMD & "%", intMD)
                        If Not TryGetMEDlemma(strCurrentVern, strCurrent, strPrevious, strMED, lxrentries) Then
                            MorphDictAdaptMed = False
                            Exit Function
                        End If
                        If lxrentries.Length > 0 Then
                            ' The first entry returned supplies the lemma and number. The lemma is
                            ' replaced even when f already had an id, while the number is added
                            ' only when f had none.
                            strPrevious = lxrentries(0)("l").ToString
                            strMED = lxrentries(0)("s").ToString
                            dtrCurrent("l") = strPrevious
                            intToDelete += 1
                            strInvs = dtrCurrent("f").ToString
                            If Not DoLike(strInvs, "*[OM]ED*") Then
                                AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                dtrCurrent("f") = strInvs
                            End If
                            bTest = False
                            intMorphId = dtrCurrent("MorphId").ToString
                            strCurrentVern = dtrCurrent("Vern").ToString
                            strCurrentPos = dtrCurrent("Label").ToString
                            If Not MorphDictAdaptVernPos(strCurrentVern, strCurrentPos, strPrevious, strCurrent, bTest, strMED, intMorphId, strInvs, intChanged) Then
                                MorphDictAdaptMed = False
                                Exit Function
                            End If
                        End If
                    Next intML
                    If intToDelete > 0 Then
                        Logging("Changes to [Morph]: " & intToDelete, True)
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            If MsgBox("9. Load csv file with improvements for [Morph] table?", vbYesNo) = MsgBoxResult.Yes Then
                ' Step 9 reads a single file in the five-column layout. A [Morph] row matches only
                ' when its Label equals the Pos from the file.
                If GetFileName(frmMain.OpenFileDialog1, GetDocDir, strFile, "tab-separated text file (*.csv)|*.csv") Then
                    strLines = File.ReadAllLines(strFile)
                    For intML = 0 To strLines.Length - 1
                        ' Read the line
                        If Trim(strLines(intML)) <> "" Then
                            Dim strFields() As String = Split(strLines(intML), vbTab)
                            ' Initialize
                            strCurrent = strFields(2)
                            strCurrentPos = strFields(1)
                            strCurrentVern = strFields(0)
                            strPrevious = strFields(3)
                            strMED = strFields(4) ' The number for finding OED data

                            lxrAll = tdlMorphDict.Tables("Morph").Select("Vern = '" & strCurrentVern & "' AND Label = '" & strCurrentPos & "' AND l = '" & strCurrent & "'")
                            For intJ = 0 To lxrAll.Length - 1
                                dtrCurrent = lxrAll(intJ)
                                ' Every matching row gets the new lemma. intMorphId is that row's
                                ' own id and is passed on with the lemma and number to
                                ' MorphDictAdaptVernPos.
                                dtrCurrent("l") = strPrevious
                                intToDelete += 1

                                strInvs = dtrCurrent("f").ToString
                                If Not DoLike(strInvs, "*[OM]ED*") Then
                                    AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                    dtrCurrent("f") = strInvs
                                End If
                                bTest = False
                                intMorphId = dtrCurrent("MorphId").ToString
                                If Not MorphDictAdaptVernPos(strCurrentVern, strCurrentPos, strPrevious, strCurrent, bTest, strMED, intMorphId, strInvs, intChanged) Then
                                    MorphDictAdaptMed = False
                                    Exit Function
                                End If
                            Next intJ
                        End If
                    Next intML
                    If intToDelete > 0 Then
                        Logging("Changes to [Morph]: " & intToDelete, True)
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                End If
            End If

            ' This import reads a single file in the five-column layout. With "-" as the new
            ' lemma, the matching [VernPos] rows are deleted. Otherwise the line is handed to
            ' MorphDictAdaptVernPos.
            If MsgBox("Load csv file with improvements for [VernPos] table?", vbYesNo) = MsgBoxResult.Yes Then
                If GetFileName(frmMain.OpenFileDialog1, GetDocDir, strFile, "tab-separated text file (*.csv)|*.csv") Then
                    strLines = File.ReadAllLines(strFile)
                    intChanged = 0
                    For intML = 0 To strLines.Length - 1
                        ' Report status
                        intMD = ((intML + 1) * 100) \ strLines.Length
                        Status("MorphDictAdaptMed " & intMD & "%", intMD)

                        ' Read the line
                        If Trim(strLines(intML)) <> "" Then
                            Dim strFields() As String = Split(strLines(intML), vbTab)
                            ' Initialize
                            strCurrent = strFields(2)
                            strCurrentPos = strFields(1)
                            strCurrentVern = strFields(0)
                            strPrevious = strFields(3)
                            strMED = strFields(4) ' The number for finding OED data

                            bTest = False
                            ' strInvs is built from the file number alone, not from any row's f.
                            strInvs = "s=" & strMED
                            If strPrevious = "-" Then
                                ' Deletion requires Vern, Pos and old lemma to match.
                                ' AcceptChanges removes the deleted rows from the table at once,
                                ' after each such line.
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("Vern='" & strCurrentVern & "' AND Pos='" & strCurrentPos & "' AND l='" & strCurrent & "'")
                                If lxrpos.Length > 0 Then
                                    For intJ = lxrpos.Length - 1 To 0 Step -1
                                        lxrpos(intJ).Delete()
                                    Next intJ
                                    tdlMorphDict.AcceptChanges()
                                End If
                            Else
                                ' The link is looked up by the new lemma. It is -1 when no [Morph]
                                ' row has this label, lemma and Vern.
                                lxrAll = tdlMorphDict.Tables("Morph").Select("Label='" & strCurrentPos & "' AND l='" & strPrevious & "' AND Vern='" & strCurrentVern & "'")
                                If lxrAll.Length > 0 Then
                                    intMorphId = lxrAll(0)("MorphId")
                                Else
                                    intMorphId = -1
                                End If
                                If Not MorphDictAdaptVernPos(strCurrentVern, strCurrentPos, strPrevious, strCurrent, bTest, strMED, intMorphId, strInvs, intChanged) Then
                                    MorphDictAdaptMed = False
                                    Exit Function
                                End If
                            End If
                        End If
                    Next intML
                    If intChanged > 0 Then
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        '-------------------------------------------------------------------------------------------------------------
                        ' Save the adapted morphlogical dictionary
                        '-------------------------------------------------------------------------------------------------------------
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                End If
            End If

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("Would you like to check for remaining entries?", vbYesNoCancel)
                ' Builds an HTML report of the [Morph] rows and then the [VernPos] rows still
                ' without s=MED or s=OED. Each row shows the entry TryGetMEDlemma suggests, or "-"
                ' when there is none. The report is shown in the report tab.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    strResult.Add("<html><body><table><tr><td>Vern</td><td>Pos</td>" _
                                                                  & "<td>Lemma</td><td>Suggestion</td><td>MED</td></tr>", "")
                    ' Unlike step 8, this filter also lists rows whose f is null.
                    lxrRows = tdlMorphDict.Tables("Morph").Select("(f IS Null) OR ( (f NOT LIKE '*s=MED*') AND (f NOT LIKE '*s=OED*') )")
                    intMax = lxrRows.Length
                    If intMax > 0 Then
                        For intML = 0 To intMax - 1
                            dtrCurrent = lxrRows(intML)
                            With dtrCurrent
                                strCurrent = .Item("l").ToString
                                strPrevious = ""
                                ' The array starts with one element set to Nothing, so a non-empty
                                ' array alone does not show a match. Both conditions are tested
                                ' below.
                                lxrentries = New DataRow(0) {}
                                strCurrentVern = dtrCurrent("Vern").ToString
                                intMD = ((intML + 1) * 100) \ intMax
                                Status("MorphDictAdaptMed " & Left(strCurrent, 3) & " " & intMD & "%", intMD)
                                If Not TryGetMEDlemma(strCurrentVern, strCurrent, strPrevious, strMED, lxrentries) Then
                                    MorphDictAdaptMed = False
                                    Exit Function
                                End If
                                If lxrentries.Length > 0 AndAlso lxrentries(0) IsNot Nothing Then
                                    strResult.Add("<tr><td>" & .Item("Vern").ToString _
                                            & "</td><td>" & .Item("Label").ToString _
                                            & "</td><td>" & strCurrent & "</td><td>" _
                                            & strPrevious & "</td><td>" _
                                            & strMED & "</td></tr>", "")
                                Else
                                    strResult.Add("<tr><td>" & .Item("Vern").ToString _
                                            & "</td><td>" & .Item("Label").ToString _
                                            & "</td><td>" & strCurrent & "</td><td>" _
                                            & "-" & "</td><td>" _
                                            & "-" & "</td></tr>", "")
                                End If
                            End With
                        Next intML
                    End If
                    lxrRows = tdlMorphDict.Tables("VernPos").Select("(f IS Null) OR ( (f NOT LIKE '*s=MED*') AND (f NOT LIKE '*s=OED*') )")
                    intMax = lxrRows.Length
                    If intMax > 0 Then
                        For intML = 0 To intMax - 1
                            dtrCurrent = lxrRows(intML)
                            With dtrCurrent
                                strCurrent = .Item("l").ToString
                                strPrevious = ""
                                lxrentries = New DataRow(0) {}
                                strCurrentVern = dtrCurrent("Vern").ToString
                                intMD = ((intML + 1) * 100) \ intMax
                                Status("MorphDictAdaptMed " & Left(strCurrent, 3) & " " & intMD & "%", intMD)
                                If Not TryGetMEDlemma(strCurrentVern, strCurrent, strPrevious, strMED, lxrentries) Then
                                    MorphDictAdaptMed = False
                                    Exit Function
                                End If
                                If lxrentries.Length > 0 AndAlso lxrentries(0) IsNot Nothing Then
                                    strResult.Add("<tr><td>" & .Item("Vern").ToString _
                                            & "</td><td>" & .Item("Pos").ToString _
                                            & "</td><td>" & strCurrent & "</td><td>" _
                                            & strPrevious & "</td><td>" _
                                            & strMED & "</td></tr>", "")
                                Else
                                    strResult.Add("<tr><td>" & .Item("Vern").ToString _
                                            & "</td><td>" & .Item("Pos").ToString _
                                            & "</td><td>" & strCurrent & "</td><td>" _
                                            & "-" & "</td><td>" _
                                            & "-" & "</td></tr>", "")
                                End If
                            End With
                        Next intML
                    End If
                    strResult.Add("</table></body></html>", "")
                    frmMain.wbReport.DocumentText = (strResult.Text)
                    frmMain.TabControl1.SelectedTab = frmMain.tpReport
                Case MsgBoxResult.No
            End Select

            Select Case MsgBox("Would you like to copy [Morph] information to [VernPos]?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    lxrpos = tdlMorphDict.Tables("VernPos").Select("(f IS Null) OR ( (f NOT LIKE '*s=MED*') AND (f NOT LIKE '*s=OED*') )")
                    intMax = lxrpos.Length
                    intChanged = 0
                    For intML = 0 To intMax - 1
                        dtrCurrent = lxrpos(intML)
                        strCurrVern = dtrCurrent("Vern").ToString
                        strCurrentPos = dtrCurrent("Pos").ToString
                        strPrevious = dtrCurrent("l").ToString
                        strInvs = dtrCurrent("f").ToString
                        intMD = ((intML + 1) * 100) \ intMax
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)
                        lxrAll = tdlMorphDict.Tables("Morph").Select("Vern='" & strCurrVern & "' AND Label='" & strCurrentPos & "'")
                        If lxrAll.Count > 0 Then
                            dtrCurrent("l") = strPrevious
                            dtrCurrent("f") = strInvs
                            intChanged += 1
                        End If
                    Next intML
                    If intChanged > 0 Then
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("Would you like to check the [Morph] section against [MED_combined]?", vbYesNoCancel)
                ' Checks the first MED number of each [Morph] row against the combined data and
                ' corrects the lemma to the entry's lemma. OED numbers are not checked.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    intToDelete = 0
                    lxrAll = tdlMorphDict.Tables("Morph").Select("", "f ASC")
                    For intML = 0 To lxrAll.Length - 1
                        dtrCurrent = lxrAll(intML)
                        With dtrCurrent
                            strCurrentVern = .Item("Vern").ToString
                            strCurrentPos = .Item("Label").ToString
                            strCurrent = .Item("l").ToString
                            strInvs = .Item("f").ToString
                            If Not Regex.Match(strInvs, "MED\d+").Success Then
                                strMED = ""
                            Else
                                strMED = Regex.Match(strInvs, "MED\d+").Value
                            End If
                            Status("Looking at:" & vbTab & strMED & vbTab & strCurrentVern, -1)
                            If strMED <> "" Then
                                ' First look in LexFun to see whether there is a lemma with this Pos
                                lxrs = tdlOEdict.Tables("LexFun").Select("lv = '" & strCurrentVern & "' AND lf = '" & strCurrentPos & "'")
                                ' Route "a" looks for a LexFun row with the same form and part of
                                ' speech whose parent entry has this number.
                                bFound = False
                                For intJ = 0 To lxrs.Length - 1
                                    If lxrs(intJ).GetParentRow("Entry_LexFun").Item("s").ToString = strMED Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next intJ

                                If bFound Then
                                    ' After Exit For, intJ still indexes the LexFun row that
                                    ' matched.
                                    strPrevious = lxrs(intJ).GetParentRow("Entry_LexFun").Item("l").ToString
                                    If strPrevious <> strCurrent Then
                                        ' The log has six columns, the last marking the route. The
                                        ' import steps read only the first five fields.
                                        Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & strPrevious & vbTab & strMED & vbTab & "a", True)
                                        dtrCurrent("l") = strPrevious
                                        intToDelete += 1
                                    End If
                                Else
                                    ' There is no row in LexFun with the same lv and lf and this MED number
                                    lxrentries = tdlOEdict.Tables("Entry").Select("s='" & strMED & "'")
                                    ' Route "b" uses the first entry with this number. A
                                    ' hyphenated lemma is kept as it is here.
                                    If lxrentries.Length > 0 Then
                                        strPrevious = lxrentries(0)("l").ToString
                                        If strPrevious <> strCurrent AndAlso InStr(strCurrent, "-") = 0 Then
                                            Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & strPrevious & vbTab & strMED & vbTab & "b", True)
                                            dtrCurrent("l") = strPrevious
                                            intToDelete += 1
                                        End If
                                    Else
                                        ' Numbers with no entry are logged with "-" as the new
                                        ' lemma.
                                        Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & "-" & vbTab & strMED, True)
                                    End If
                                End If
                            End If
                        End With
                    Next intML

                    '-------------------------------------------------------------------------
                    ' Save the adapted morphlogical dictionary
                    '-------------------------------------------------------------------------
                    If intToDelete > 0 Then
                        Logging("Changes to [Morph]: " & intToDelete, True)
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            Select Case MsgBox("Would you like to check the [VernPos] section against [MED_combined]?", vbYesNoCancel)
                ' Runs the same check for [VernPos] in order of Vern, using route "b" only.
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    intChanged = 0
                    lxrpos = tdlMorphDict.Tables("VernPos").Select("", "Vern ASC")
                    For intML = 0 To lxrpos.Length - 1
                        dtrCurrent = lxrpos(intML)
                        With dtrCurrent
                            strCurrentVern = .Item("Vern").ToString
                            strCurrentPos = .Item("Pos").ToString
                            strCurrent = .Item("l").ToString
                            strInvs = .Item("f").ToString
                            If Not Regex.Match(strInvs, "MED\d+").Success Then
                                strMED = ""
                            Else
                                strMED = Regex.Match(strInvs, "MED\d+").Value
                            End If
                            Status("Looking at:" & strMED & " " & strCurrentVern, -1)
                            If strMED <> "" Then
                                lxrentries = tdlOEdict.Tables("Entry").Select("s='" & strMED & "'")
                                If lxrentries.Length > 0 Then
                                    strPrevious = lxrentries(0)("l").ToString
                                    If strPrevious <> strCurrent AndAlso InStr(strCurrent, "-") = 0 Then
                                        Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & strPrevious & vbTab & strMED & vbTab & "b", True)
                                        dtrCurrent("l") = strPrevious
                                        intChanged += 1
                                    End If
                                Else
                                    Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & "-" & vbTab & strMED, True)
                                End If
                            End If
                        End With
                    Next intML

                    '-------------------------------------------------------------------------
                    ' Save the adapted morphlogical dictionary
                    '-------------------------------------------------------------------------
                    If intChanged > 0 Then
                        Logging("Changes to [VernPos]: " & intChanged, True)
                        Status("Saving: " & strMorphDictFile, -1)
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '-------------------------------------------------------------------------------------------------------------
            ' Report back to the user
            '-------------------------------------------------------------------------------------------------------------
            Status("ready", -1)

            '-------------------------------------------------------------------------------------------------------------
            ' Signal: done
            '-------------------------------------------------------------------------------------------------------------
            MorphDictAdaptMed = True

        Catch ex As Exception
            ' Any exception in any step ends up here: the message and stack trace go to HandleErr
            ' and the function returns False. Changes already written by earlier steps stay on
            ' disk. Unsaved changes from the failing step stay in tdlMorphDict.
            HandleErr("modLemmatize/MorphDictAdaptMed error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            MorphDictAdaptMed = False
        End Try
    End Function


End Module

Imports System.IO
Imports Lithium

Partial Module modMorph
  ''' <summary>
  ''' Appends one character to the path and returns its cost from LevInsCost, or smp_intInf when
  ''' anything fails.
  ''' </summary>
  Private Function SimpleOneInsOrDel( _
      ByVal strOp As String, _
      ByVal chX As Char, _
      ByRef intIdxX As Integer, _
      ByRef intNumOp As Integer) As Integer
    ' Purpose   : implement one insertion or deletion
    ' Inputs    : 
    ' Outputs   : 
    ' Return    : 
    ' Globals   : smp_colPath - the path stored
    ' Called by : modMorph/SimpleBest*
    ' Calls     : StringColl.Add (LithiumDll)
    ' Remarks   : From 13-9-2013 OK
    ' History   : 13/09/2013 Created
    Try

      ' I speak of a character simple
      ' If we are wish to delete or insert a character simple
      '   there is a slight simplification of rules, because any
      '   character simple can delete or add to any word
      ' Later if we simplify the cost of substitutions for characters simple
      '   to that of deletion/insertion, then we can reach even greater
      '   algorithmic simplicity, and we can re-order the rules so that
      '   some rules can be removed.
      ' But first we have to work with the full complexity of substitution rules
      ' 
      ' Increase the number of insertions & deletions
      Dim intCost As Integer = LevInsCost(chX)
      ' The caller's position advances past chX before the path is updated. It is not restored if
      ' a later step fails.
      intIdxX += 1
      Dim strLine As String

      ' Consecutive operations of the same kind merge into one entry of the form "op;chars;cost".
      ' Only the first character of the last entry is compared, so operations are told apart by
      ' their first character alone.
      If smp_intPath > 0 _
          AndAlso Left(smp_colPath(smp_intPath - 1), 1) = strOp Then
        ' Add to the existing path
        Dim arPart() As String = Split(smp_colPath(smp_intPath - 1), ";")
        ' Add character to the deletion statement
        arPart(1) += chX
        ' Increase the cost
        arPart(2) += intCost
        ' Adapt the path
        smp_colPath(smp_intPath - 1) = Join(arPart, ";")
      Else
        ' Start a new path
        strLine = strOp & ";" & chX & ";" & intCost
        ' After a new entry smp_intPath equals the collection count, so smp_intPath - 1 addresses
        ' the entry just added.
        smp_colPath.Add(strLine)
        ' Set pointer to next path element to be added
        smp_intPath = smp_colPath.Count()
      End If

      ' intNumOp counts characters, not path entries: three merged deletions count as three.
      intNumOp += 1
      ' The cost is given by LevInsCost
      SimpleOneInsOrDel = intCost
    Catch ex As Exception
      ' On failure the returned cost is smp_intInf, although intIdxX and intNumOp may already have
      ' changed.
      HandleErr("modMorph/SimpleOneInsOrDel error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return a failure
      SimpleOneInsOrDel = smp_intInf
    End Try
  End Function
  ''' <summary>
  ''' Writes one CSV line per VernPos row, sorted by Vern, Pos and l, with the columns
  ''' Vern;Pos;Lemma;Source;Features. The file is VernposReport_&lt;lang&gt;.csv in the documents
  ''' folder. Any language not named below gets the source "unknown".
  ''' </summary>
  Public Function MakeVernposReport(ByVal strLang As String, _
      ByRef strDictRepFile As String) As Boolean
    ' Purpose   : Create an overview of all existing VernPos combinations
    ' Inputs    : strLang - the language we are going to handle
    ' Outputs   : strDictRepFile - file name of CSV report
    ' Return    : True or false indicating success or failure
    ' Globals   : -
    ' Called by : cmdDictReport_Click
    ' Calls     : 
    ' Remarks   : 
    ' History   : 07/04/2016 - ported from Latin
    '             24/01/16 - introduced Exists method in StringColl
    Dim colReport As New StringColl  ' Actual lines with results
    Dim strReport As String = "" ' String contents of [colReport]
    Dim dLine As String = "" ' One line of data
    Dim strDictSource As String = "" ' Source of this entry in the dictionary
    Dim strFeatures As String = "" ' Features part of a line
    Dim rowsV() As DataRow  ' Reading the Pos records

    Try
      ' Double check: this function uses tdlMorphDict
      If tdlMorphDict Is Nothing Then
        ' Returning early leaves strDictRepFile unchanged and writes no file.
        Logging("Could not open the morphological dictionary dataset", True)
        Return False
      End If

      ' Make sure we have a language
      If strLang = "" Then
        Return False
      End If

      ' (1) Get all the VernPos items out of our dictionary
      '     arranged by Vern, Pos, l
      rowsV = tdlMorphDict.Tables("VernPos").Select("", "Vern ASC, Pos ASC, l ASC")

      ' (3) Create header for the file: field names
      dLine = "Vern;Pos;Lemma;Source;Features"
      colReport.Add(dLine)

      ' Walk all the VernPos records
      For i As Integer = 0 To rowsV.Length - 1
        ' Integer division gives the percentage of rows done: row index 124 of 250 gives 50. With
        ' no rows the loop body never runs, so there is no division by zero.
        Dim intPerc As Integer = ((i + 1) * 100) \ rowsV.Length
        Status("Vernpos table: " & intPerc & "%", intPerc)
        Dim rowV As DataRow = rowsV(i)

        ' Interpret all the data obtained
        Dim arDictPart() = Split(rowV("f").ToString, ";")

        ' Find out where this is coming from
        Select Case strLang
          Case "OE"       ' Old English Bosworth & Toller
            strDictSource = "B&T"
          Case "ME"   ' Middle English Gutenberg/Skeat
            strDictSource = "Gutenberg"
            ' Get and remove the source
            Dim intLast = arDictPart.Length - 1
            If intLast >= 0 AndAlso arDictPart(intLast) Like "src=*" Then
              ' Mid from position 5 skips the four characters of "src=", so "src=Skeat" gives
              ' "Skeat". Array.Resize then drops that element so the source is not repeated in the
              ' features column.
              strDictSource = Mid(arDictPart(intLast), 5)
              Array.Resize(arDictPart, intLast)
            End If
          ' Both "LmodE" and "lModE" are accepted here.
          Case "eModE", "LmodE", "lModE"  ' early and late Modern English GCIDE
            strDictSource = "GCIDE"
          Case Else
            strDictSource = "unknown"
        End Select

        ' Create a line for the out list
        strFeatures = Join(arDictPart, "|")
        ' Features are joined with "|" because ";" is the column separator. Each data line ends
        ' with an extra ";" that the header lacks.
        dLine = rowV("Vern").ToString & ";" & _
                rowV("Pos").ToString & ";" & _
                rowV("l").ToString & ";" & _
                strDictSource & ";" & _
                strFeatures & ";"

        colReport.Add(dLine)

        ' Remove the record
        rowV = Nothing
      Next i

      Status("finishing report...", -1)

      ' Get the result string
      strReport = colReport.Text
      ' Figure out what file we are going to write
      strDictRepFile = GetDocDir() & "\VernposReport_" & strLang & ".csv"

      ' Write the lot to the appropriate file
      System.IO.File.WriteAllText(strDictRepFile, strReport, System.Text.Encoding.UTF8)

      Return True
    Catch ex As Exception
      ' Tell what the error is
      HandleErr("modMorph/MakeDictReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Builds an HTML table with one bold row per lemma and its definition, then one row per distinct
  ''' form and POS of that lemma. It ends each lemma with the forms found only in VernPos, marked
  ''' "(Derived)". When the Morph table has no "l" rows, it first types the rows and saves the
  ''' dictionary.
  ''' </summary>
  Public Function MakeDictReport(ByVal strLang As String, ByRef strDictRepFile As String) As Boolean
    ' Purpose   : Create an overview of all forms recognized by this dictionary
    ' Inputs    : strLang - the language we are going to handle
    ' Outputs   : strDictRepFile - file name of HTML dictionary report
    ' Return    : True or false indicating success or failure
    ' Globals   : 
    ' Called by : cmdDictReport_Click (Cesax.frmLookup)
    ' Calls     : 
    ' Remarks   : From 7-12-2012 OK, "f" field now comes from 31-3-2014 OK
    '             and adapted to comply with the "Derive" possibilities, taking
    '             not just the existing "Morph" but also the "VernPos" table,
    '             and checking consistency on 01-07-2014
    ' History   : 29-04-2016 changed various "Pos"/"Label" globals as "Fun" found in Bosworth & Toller OE dictionary
    '             07-04-2016 adapted for Cesax
    '             22-11-2014 adapted to show confidence levels at the end of dictionary notation
    '             26-09-2014 added "d" and "l" types from the input into "Morph" table in strings of Derivities
    '             20-07-2014 for type "l" the lemma should be equal to the first derivity
    '             24-01-2016 introduced Exists method in StringColl
    Dim colReport As New StringColl  ' Actual lines with results
    Dim strReport As String = "" ' String contents of [colReport]
    Dim strLemm As String = ""   ' The lemma we are working with
    Dim strForm As String = ""
    Dim strLemmaDef As String = ""
    Dim strRepFile As String = ""
    Dim strPosFld As String = "" ' Name of the field holding the part of speech
    Dim strPoS As String = ""    ' Part of speech
    Dim strFeat As String = ""
    Dim colInd As New StringColl
    Dim rowsM() As DataRow ' Found morphs
    Dim rowsE() As DataRow ' Reading the dictionary pointed to by morphs
    Dim rowsS() As DataRow ' Reading sense of the dictionary pointed to by morphs
    Dim intRowM As Integer  ' Morphs counter
    Dim intRowL As Integer  ' LexFun counter
    Dim intPerc As Integer
    Dim rowM As DataRow
    Dim strOrthVar As String = ""
    Dim intCorr As Integer
    Dim lexFunAr() As DataRow
    Dim strStatus As String

    ' Translation of lexical functions into POS and features
    Dim transTO() As String = {"3rd pres", "pastSg", "pastPl", "3rd sing", "past", "ptpIs", "ptp"}
    ' transTO, transPoS and transFeats are parallel arrays. The index of an lf in transTO selects
    ' both the tag and the features, so a new entry must go at the same position in all three. For
    ' example, "pastPl" is index 2, which gives VBD with "number=pl".
    Dim transPoS() As String = {"VBP", "VBD", "VBD", "VBP", "VBD", "VAN", "VAN"}
    Dim transFeats() As String = {"number=sg;person=3", "number=sg", "number=pl", "number=sg;person=3", "", "", ""}

    Try
      ' Specify the role of the Pos/Label element
      Select Case strLang
        Case "OE"       ' Old English Bosworth & Toller
          strPosFld = "Pos"
        Case "ME"   ' Middle English Gutenberg/Skeat
          strPosFld = "Label"
        Case "eModE", "LmodE"  ' early and late Modern English GCIDE
        Case Else
          Return False
      End Select

      ' Find out what reporting file we would expect
      strRepFile = strLang & "dict_out.xml"
      MorphDictIni(False, "MorphDict" & strLang & ".xml")
      ' Double check: this function uses tdlMorphDict
      If tdlMorphDict Is Nothing Then
        Logging("Could not open the morphological dictionary dataset", True)
        Return False
      End If


      ' (2) Read the BTdict, OEDict etc file
      If Not MorphReadOEdict(strRepFile) Then
        strStatus = "Could not read the OE dictionary database"
        Status(strStatus, -1)
        Return False
      End If

      ' Start the output list with the HTML header
      colReport.Add("<html><body><table>")

      ' >>>>>>>>>>>>>>>>>> Type pass 1: OE <<<<<<<<<<<<<<<<<<<<<<<
      If tdlMorphDict.Tables("Morph").Select("t='l'").Length = 0 Then
        ' Walk through all entries in the OE morph dictionary
        ' arranged by their entry orthography
        rowsE = tdlOEdict.Tables("Entry").Select("", "l ASC, Pos ASC")
        ' Passes 1, 3 and 4 run only while the Morph table has no row typed "l". Once a saved
        ' dictionary holds such rows, later runs go straight to the report.
        For intDictE As Integer = 0 To rowsE.Length - 1
          ' Show where we are
          intPerc = ((intDictE + 1) * 100) \ rowsE.Length
          strStatus = "Typing pass 1: " & intPerc & "%"
          Status(strStatus, intPerc)

          ' Find out what this lemma is
          strLemm = rowsE(intDictE)("l").ToString
          strPoS = UCase(rowsE(intDictE)("Pos").ToString)

          ' Check the POS
          If (Left(strLemm, 1) Like "[a-zA-Z]") AndAlso strPoS <> "" Then


            ' Check if we already have this [l]: this should develop into t=l
            rowsM = tdlMorphDict.Tables("Morph").Select("Vern='" & strLemm & "' AND l='" & strLemm & "' AND Pos='" & strPoS & "'")
            ' A Morph row with the same Vern, l and Pos means the lemma is already present. This
            ' keeps repeated runs from adding it twice.
            If rowsM.Length = 0 Then
              ' Deze entry toevoegen
              rowsS = tdlOEdict.Tables("Sense").Select("EntryId=" & rowsE(intDictE)("EntryId").ToString, "SenseId ASC")
              ' Double check on the part of speech
              If rowsS.Length > 0 AndAlso rowsS(0)("Pos").ToString <> "" AndAlso rowsS(0)("Pos").ToString <> strPoS Then
                ' The POS of the first sense by SenseId overrides the entry's POS when it is set
                ' and differs.
                strPoS = UCase(rowsS(0)("Pos").ToString)
              End If

              ' Add this one row to the [Morph] table: typing it as "l"
              Dim newRow As DataRow
              newRow = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
              newRow("Vern") = strLemm
              newRow("l") = strLemm
              newRow("EntryId") = rowsE(intDictE)("EntryId")
              newRow("f") = rowsE(intDictE)("f").ToString
              newRow("t") = "l"
              newRow("Pos") = strPoS
            End If

            ' Now we have an OE lemma: (b1) it has its entry in the OE dictionary; (b2) it has a Morph record
            ' Walk the lexFun of this particular entry
            lexFunAr = tdlOEdict.Tables("LexFun").Select("EntryId=" & rowsE(intDictE)("EntryId").ToString)

            ' continue processing from this index
            For intRowL = 0 To lexFunAr.Length - 1
              ' Get the orthvar element
              strOrthVar = lexFunAr(intRowL)("lv").ToString

              ' Make sure we find the [lf] in our transTO
              intCorr = Array.FindIndex(transTO, _
                Function(strIn As String) strIn = lexFunAr(intRowL)("lf").ToString)
              ' Find the proper formulation
              If intCorr >= 0 Then
                ' Derive the parameters from this match
                strPoS = transPoS(intCorr)
                ' Only an lf found in transTO changes strPoS. For any other lf, the Pos of the
                ' lemma or of the previously matched variant carries over, with empty features.
                strFeat = transFeats(intCorr)
              Else
                ' No features known
                strFeat = ""
              End If

              ' Check whether this variant already has a [Morph] record
              rowsM = tdlMorphDict.Tables("Morph").Select("Vern='" & strOrthVar & "' AND l='" & strLemm & "' AND Pos='" & strPoS & "'")
              ' The same Vern, l and Pos test keeps each variant to one Morph row.
              If rowsM.Length = 0 Then
                ' Add an additional [Morph] record for this 
                '   orthografical variant
                Dim newRow As DataRow
                newRow = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                newRow("Vern") = strOrthVar
                newRow("l") = strLemm
                newRow("EntryId") = lexFunAr(intRowL)("EntryId")
                newRow("f") = strFeat
                newRow("t") = "d"
                newRow("Pos") = strPoS
              End If
            Next intRowL
          End If
        Next intDictE

        ' >>>>>>>>>>>>>>>>>> Type pass 3 & 4 <<<<<<<<<<<<<<<<<<<<<<<

        ' Run through all morph records that could not be positioned as definitive or derive, yet
        rowsM = tdlMorphDict.Tables("Morph").Select("")
        For intM = 0 To rowsM.Length - 1
          intPerc = ((intM + 1) * 100) \ rowsM.Length
          strStatus = "Typing pass 3: " & intPerc & "%"
          Status(strStatus, intPerc)

          ' Rows still untyped after pass 1 are treated as derived forms.
          If rowsM(intM)("t").ToString = "" Then
            ' If there are these -- assume they are derivities: leads to no different results
            rowsM(intM)("t") = "d"
          End If
        Next intM

        ' Run through all lemmas recorded in the BTdict file
        rowsE = tdlOEdict.Tables("Entry").Select("", "l ASC, Pos ASC")
        For intDictE = 0 To rowsE.Length - 1
          ' Show where we are
          intPerc = ((intDictE + 1) * 100) \ rowsE.Length
          strStatus = "Typing pass 4: " & intPerc & "%"
          Status(strStatus, intPerc)

          ' Examine this particular Entry
          strLemm = rowsE(intDictE)("l").ToString
          rowsM = tdlMorphDict.Tables("Morph").Select("Vern='" & strLemm & "' AND l='" & strLemm & "' AND " & _
                                                      strPosFld & "='" & rowsE(intDictE)("Pos").ToString & "'")
          ' Only the first matching row is promoted from "d" to "l". The filter uses strPosFld, so
          ' the column tested depends on the language.
          If rowsM.Length > 0 AndAlso rowsM(0)("t").ToString = "d" Then
            ' Deze lemma aanpassen: alleen het eerste element
            rowsM(0)("t") = "l"
          End If
        Next intDictE

        ' Interim save after determining all the "t" fields
        strStatus = "Saving updated morphdict..."
        Status(strStatus, -1)
        ' Saving here stores the "t" values, so the typing passes are not needed again for this
        ' dictionary.
        tdlMorphDict.WriteXml(strMorphDictFile)
      End If

      ' Get all the definitive record items out of our dictionary
      ' arranged by lemma first, then type, then form
      rowsM = tdlMorphDict.Tables("Morph").Select("", "l ASC, t DESC, " & strPosFld & " ASC, MorphId ASC, Vern ASC")

      ' Walk all the added morph records so far
      For intRowM = 0 To rowsM.Length - 1
        ' The sort is descending on t, so within a lemma any "l" row comes before the "d" rows and
        ' opens the lemma group as its headword. On the first row colInd is still empty, so the
        ' AddDictLemmaForms call for the leftover strLemm writes nothing.
        intPerc = ((intRowM + 1) * 100) \ rowsM.Length
        strStatus = "Processing " & intPerc & "%"
        Status(strStatus, intPerc)

        ' Take the morph row we are at
        rowM = rowsM(intRowM)

        ' Check if there is a change in strLemm here
        If strLemm <> rowM("l").ToString Then
          ' It is time to show the derived words from the previous lemma
          If Not AddDictLemmaForms(strLemm, colInd, colReport) Then Return False

          ' This indicates a different lemma
          strLemm = rowM("l").ToString
          ' Initialize the definition of the present lemma
          strLemmaDef = "(no definition given)"
          ' Clear the variant indices
          colInd.Clear()

          ' Add the lemma and the current POS per lemma index
          colInd.AddUnique(strLemm.Replace("-", "") & "_" & rowM(strPosFld).ToString)

          ' Try to add the current form to the colInd collection
          strForm = rowM("Vern").ToString.Replace("-", "")
          ' Index keys are the form with hyphens removed, then "_", then the POS: "ge-don" with
          ' "VBN" gives "gedon_VBN". Later rows of the same lemma are checked against these keys,
          ' so a form and POS already listed is not repeated.
          colInd.AddUnique(strForm & "_" & rowM(strPosFld).ToString)

          ' Check it we can find a gloss with in the OE lexicon
          rowsE = tdlOEdict.Tables("Entry").Select("l='" & strLemm & "'")
          ' Walk all entries with this lemma
          If rowsE.Length > 0 Then
            ' Walk all senses of this [Entry]
            rowsS = tdlOEdict.Tables("Sense").Select("EntryId=" & rowsE(0)("EntryId").ToString)
            ' Only the first Entry with this lemma and the first Sense returned for it supply the
            ' definition. Without one the row shows "(no definition given)".
            If rowsS.Length > 0 Then
              ' Take the first one
              strLemmaDef = rowsS(0)("Def").ToString
            End If
          End If

          ' Write to the output list the lemma, its definition and the /-ical variant
          colReport.Add("<tr><td><b><font color='darkblue'>" & strLemm & "</font></b></td><td>" & strLemm & "</td><td>" & _
                        rowM(strPosFld).ToString & "</td><td><font color='red'>" & strLemmaDef & "</font></td></tr>")

        Else
          ' Output the lemma + surface form + feature
          strForm = rowM("Vern").ToString.Replace("-", "")

          ' Check whether we have seen the lemma+pos index for this form
          If Not colInd.Exists(strForm & "_" & rowM(strPosFld).ToString) Then
            ' Try to add the current form to the colInd collection
            colInd.AddUnique(strForm & "_" & rowM(strPosFld).ToString)

            ' This lemma+pos index has not yet been seen: record it
            colReport.Add("<tr><td><font color='blue'>" & strLemm & "</font></td><td>" & _
                rowM("Vern").ToString & "</td><td>" & _
                rowM(strPosFld).ToString & "</td><td><font color='green'>" & rowM("f").ToString & "</font></td></tr>")
          End If
        End If

        rowM = Nothing
      Next intRowM

      ' Possibly also output the derived words from the last lemma of this language
      If Not AddDictLemmaForms(strLemm, colInd, colReport) Then Return False

      ' End the output list with HTML end tags
      colReport.Add("</table></body></html>")

      ' Get the result string
      strReport = colReport.Text
      ' Figure out what file we are going to write
      strDictRepFile = GetDocDir() & "\DictReport_" & strLang & ".htm"

      ' Write the lot to the appropriate file
      System.IO.File.WriteAllText(strDictRepFile, strReport, System.Text.Encoding.UTF8)

      Return True
    Catch ex As Exception
      ' Tell what the error is
      HandleErr("modMorph/MakeDictReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function

  Private Function AddDictLemmaForms( _
        ByVal strLemma As String, _
        ByRef colForm As StringColl, _
        ByRef colHtml As StringColl) As Boolean
    ' Purpose   : Add the formal variants listed behind [colForm] if possible
    ' Inputs    : strLemma - the lemma we want to connect to
    '             colForm  - The collection of strings Vern_Pos
    '             colHTML  - Output data to be added to
    ' Outputs   : - adapted [colHtml]
    ' Return    : Success or failure
    ' Globals   : tdlMorphDict        - Morphological dictionary
    ' Called by : MakeDictReport
    ' Calls     : StringColl.Add, .Count
    ' Remarks   : 
    ' History   : 07/04/2016 - creation (ported from Latin)
    Dim strIndex As String
    Dim i As Integer

    Try
      ' Do we have one or more derived words to use? If not, we are done
      If colForm.Count = 0 Then Return True

      ' Find the "pos" we are working with
      Dim strPos As String = colForm(0)
      ' The first key in colForm is the lemma key, so the text after its first "_" is the lemma's
      ' POS. That POS decides which derived forms are fetched: "lufian_VB" gives "VB".
      If InStr(strPos, "_") > 0 Then strPos = Mid(strPos, InStr(strPos, "_") + 1)

      ' Preset the wildcard with the POS itself
      Dim strWildPos As String = strPos & "*"

      ' Broad tags widen to a prefix so that the tags derived from them also match. "VB" becomes
      ' "V*", covering VBD, VBP and VAN, and "BE" becomes "B*". Any other tag, "N" included, keeps
      ' the tag followed by "*".
      Select Case strPos
        Case "VB"
          strWildPos = "V*"
        Case "BE"
          strWildPos = "B*"
        Case "MD"
          strWildPos = "MD*"
        Case "AX"
          strWildPos = "AX*"
        Case "N"
        Case "ADJ"
          strWildPos = "ADJ*"
        Case "ADV"
          strWildPos = "ADV*"
      End Select

      ' See what derivations are available for this lemma
      Dim rowsV() As DataRow = _
          tdlMorphDict.Tables("VernPos").Select("l='" & strLemma & "' AND Pos LIKE '" & strWildPos & "'", "Pos ASC")
      ' see where we are
      For i = 0 To rowsV.Length - 1
        Dim rowV As DataRow = rowsV(i)
        ' A derived form is added only when its Vern_Pos key is not yet in colForm, and the key is
        ' then recorded there.
        strIndex = rowV("Vern") & "_" & rowV("Pos")
        ' Try to add this derived form
        If Not colForm.Exists(strIndex) Then
          ' Add to the unique index
          colForm.AddUnique(strIndex)
          ' Add to out HTML report
          colHtml.Add("<tr><td><font color='blue'>" & strLemma & "</font></td><td>" & _
              rowV("Vern").ToString & "</td><td>" & _
              rowV("Pos").ToString & "</td><td>(Derived)<font color='green'>" & rowV("f").ToString & "</font></td></tr>")
        End If

        ' Remove the record
        rowV = Nothing
      Next i

      Return True
    Catch ex As Exception
      ' Show error message
      HandleErr("modMorph/AddDictLemmaForms error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' return failure
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Asks three questions. The first runs the SQL conversion, the second picks the forms_u1 or the
  ''' corpus table, and the third writes OElemma.csv from OElemma.xml. Answering No to the first
  ''' skips the conversion, so the third step reads an OElemma.xml left by an earlier run. Cancel at
  ''' any prompt returns False.
  ''' </summary>
  Public Function ReadMorphOEanalyzer() As Boolean
    ' Purpose   : read and possibly convert the OE corpus/forms_u1 into an XSD file and then in a monolib XML file
    ' Inputs    : 
    ' Outputs   : 
    ' Return    : success or failure
    ' Globals   : -
    ' Called by : 
    ' Calls     : 
    ' Remarks   : 
    ' History   : 07/04/2016 - creation as "ReadMorphOEanalyzer" / Cesax
    Dim dstOEcorpus As DataSet = Nothing  ' resulting Corpus of the forms in this page
    Dim dstLemDict As DataSet = Nothing   ' resulting Lemma dictionary
    Dim dstRes As New DataSet()  ' General result of any data creation function
    Dim rowLa As DataRow         ' One language row
    Dim rowsE() As DataRow       ' Found rows in the lemma dictionary
    Dim ar() As String           ' one touple of a row
    Dim arFld() As String        ' One field in [ar]
    Dim strA As String           ' Lines read from analyzer.sql
    Dim strP As String           ' The line that needs to be processed
    Dim strCsv As String         ' One line for the forms CSV file
    Dim strAll As String         ' Name of the destination file
    Dim sFullSql As String = ""  ' The INSERT statement we are looking for
    Dim iTouple As Integer       ' Counter for touples
    Dim strMsg As String
    Dim intI As Integer, intK As Integer
    Dim intPerc As Integer
    Dim colLemma As New StringColl
    Dim colTmp As New StringColl
    Dim srXML As StreamReader = Nothing    ' SQL source
    Dim swXML As StreamWriter = Nothing    ' XML target
    Dim swForm As StreamWriter = Nothing    ' Form CSV file with forms
    Dim blCorp As Boolean = False  ' Is this a Corpus [TEI] format file?
    Dim blDouble As Boolean = False  ' Is the file incoming in doubled BT format?
    Dim strOEanFile As String = "d:\xampp\htdocs\analyzer.sql"  ' Incoming OEanalyzer or list of morphs
    Dim strOEcorpus As String = "d:\xampp\htdocs\OEforms.xml"  ' Resulting forms(corpus) monolib file
    Dim strOEcorpT As String = "d:\xampp\htdocs\OEcorpus.xml"  ' Resulting corpus monolib file
    Dim strOEleml As String = "d:\xampp\htdocs\OElemma.xml" ' Resulting lemma monolib file
    Dim strOElemC As String = "d:\xampp\htdocs\OElemma.csv" ' Resulting lemma CSV file
    Dim strOEformC As String = "d:\xampp\htdocs\OEforms.csv" ' Resulting forms CSV file

    Try
      ' (1a) Check whether the source file is present
      If Not File.Exists(strOEanFile) Then
        ' Log this event
        Logging("SQL input file not found: " & strOEanFile, True)
        Return False
      End If


      ' Get the full contents of the OE corpus string
      Select Case MsgBox("Read analyzer.sql?", vbYesNoCancel)
        Case vbCancel
          Return False
        Case vbYes
          ' Read from the source file
          srXML = New StreamReader(strOEanFile)
          iTouple = 0 ' Number of tuples in the SQL sourcefile per line
          intK = 0
          ' Parameter: is the source file containing the "corpus" or the restricted "forms_u1" data?
          Select Case MsgBox("Would you like to extract info from [forms_u1](Y) or [corpus](N)?", vbYesNoCancel)
            Case vbCancel
              Return False
            Case vbYes
              ' Read from forms_u1 = most important corpus
              blCorp = False
            Case vbNo
              ' Read from corpus: BT, D, T
              blCorp = True
          End Select

          ' Make sure the format of the SQL source is checked
          If blCorp Then
            ' Yes, make sure we base our extracts on "corpus"
            sFullSql = "INSERT INTO `corpus` VALUES"
            strAll = strOEcorpT
          Else
            ' Make sure we base our extracts on "forms_u1"
            sFullSql = "INSERT INTO `forms_u1` VALUES"
            strAll = strOEcorpus
          End If

          ' Create a dataset to fill with data
          If Not CreateDataSet("BTlemma.xsd", dstOEcorpus) Then
            Return False
          End If

          ' Create a new row
          rowLa = Nothing

          ' Open the output file [strAll] for the entire XML file
          swXML = New StreamWriter(strAll, False, System.Text.Encoding.UTF8)

          ' Open the output file [strOEformC] for the forms
          swForm = New StreamWriter(strOEformC, False, System.Text.Encoding.UTF8)

          ' Write the beginning of the XML file
          strP = "<BT>"
          swXML.WriteLine(strP)

          ' Read the sql source file
          While Not srXML.EndOfStream
            ' Read another line from the sql source file
            strA = srXML.ReadLine()

            ' Process another line
            If InStr(strA, sFullSql) > 0 Then
              ' This may be a line in the form of a statement with VALUES
              ar = Split(strA, "(")
              ' Splitting on "(" gives one piece per tuple of a multi-row INSERT, and the piece
              ' before the first "(" holds the statement text. Field positions assume that no
              ' value contains a comma or "(".
              iTouple += 1

              For intI = 0 To ar.Length - 1
                ' Split into sublines if any
                arFld = Split(ar(intI), ",")

                ' See where we are
                Application.DoEvents()
                intPerc = ((intI + 1) * 100) \ ar.Length
                strMsg = "Reading sql line #" & iTouple & " with " & ar.Length & " entries " & intPerc & "%"
                ' The percentage counts the tuples of the current SQL line, not of the whole file.
                Status(strMsg, intPerc)

                ' The field-count tests skip pieces with too few fields, such as the leading
                ' statement text.
                If (Not blCorp) AndAlso arFld.Length > 18 Then
                  ' Base our inquiry on forms_u1 as an item

                  ' Create one item
                  intK += 1

                  If blDouble Then
                    ' Remove any "’" and "'"
                    arFld(1) = arFld(1).Replace("’", "").Replace("'", "") 'v
                    arFld(9) = arFld(9).Replace("’", "").Replace("'", "") 'glyph

                    ' Check if this OE form is already written
                    Dim rs() As DataRow = dstOEcorpus.Tables("V").Select("v='" & arFld(1).Replace("'", "''") & _
                                                                         "' AND bt=" & arFld(2) & _
                                                                         " AND f='" & arFld(9) & "'")
                    If rs.Length = 0 Then
                      arFld(3) = arFld(3).Replace("’", "").Replace("'", "") 'lv = part of v
                      arFld(13) = arFld(13).Replace("’", "").Replace("'", "") 'cr = corresp

                      ' Convert info in column format
                      If Not CreateNewRow(dstOEcorpus, "V", "id", intK, rowLa, _
                                          {intK, _
                                           arFld(1), _
                                           arFld(3), _
                                           arFld(9), _
                                           arFld(2), _
                                           arFld(13)}) Then Return False

                    End If
                  Else
                    ' Write this form as an XML line
                    strP = "<E id=""" & intK.ToString & """ v=" & arFld(1).Replace("’", "'") & _
                        " bt=""" & arFld(2) & _
                        """ f=" & arFld(9).Replace("’", "'") & " />"
                    ' v and f get no added quotes: the single quotes of the SQL string literal
                    ' serve as the attribute quotes.
                    swXML.WriteLine(strP)

                    ' Keep the lemma and POS per bt number
                    colLemma.AddUnique(arFld(2), arFld(3) & ";" & arFld(13))

                    ' Write the form to the CSV file
                    strCsv = arFld(1).Replace("’", "'").Replace("'", """") & "," & _
                        arFld(3).Replace("’", "'").Replace("'", """") & ",""http://www.bosworthtoller.com/" & _
                        Format(CInt(arFld(2)), "000000") & """," & _
                        arFld(9).Replace("’", "'").Replace("'", """") & "," & _
                        arFld(13).Replace("’", "'").Replace("'", """")
                    swForm.WriteLine(strCsv)
                  End If
                ElseIf blCorp AndAlso arFld.Length > 3 Then
                  ' Base our inquiry on corpus.bt (or .d, .t) as an item
                  intK += 1
                  ' Both typographic and plain single quotes become double quotes, so w is written
                  ' as a double-quoted attribute.
                  arFld(1) = arFld(1).Replace("’", """")
                  arFld(1) = arFld(1).Replace("'", """")
                  strP = "<C id=""" & intK.ToString & """ n=""" & arFld(0) & _
                      """ w=" & arFld(1).Replace("’", """") & _
                      " f=""" & arFld(2) & _
                      """ t=""" & arFld(3) & """ />"
                  ' Show this line
                  swXML.WriteLine(strP)

                  ' Make sure we keep the form+number combination updated
                  colLemma.AddUnique(arFld(1) & "_" & arFld(0))
                End If
              Next intI

            End If
          End While
          ' Add the terminator
          strP = "</BT>"
          swXML.WriteLine(strP)
          ' And go home...
          swXML.Close()
          ' Close the output file
          swForm.Close()

          ' Save the forms dataset in the doubled format
          If blDouble Then
            dstOEcorpus.WriteXml(strOEcorpus)
          End If

          ' (4) Write the lemmas to the appropriate .xml 
          If blCorp = False AndAlso blDouble = False Then
            ' Now write the first collection to 
            swXML = New StreamWriter(strOEleml, False, System.Text.Encoding.UTF8)
            ' Write the beginning of the XML file
            strP = "<BT>"
            swXML.WriteLine(strP)

            ' Run through all the lemma+POS records collected in colLemma 
            For intI = 0 To colLemma.Count - 1
              intPerc = ((intI + 1) * 100) \ colLemma.Count
              strMsg = "Lemma to BT " & intPerc & "%"
              Status(strMsg, intPerc)

              ' Read this one
              arFld = Split(colLemma.Exmp(intI), ";")
              ' Write the line
              strP = "<L id=""" & (intI + 1).ToString & """ bt=""" & colLemma(intI) & _
                  """ l=" & arFld(0).Replace("’", "'").Replace("'", """") & _
                  " ps=" & arFld(1).Replace("’", "'").Replace("'", """") & " />"
              swXML.WriteLine(strP)
            Next intI

            ' End the XML file
            strP = "</BT>"
            swXML.WriteLine(strP)

            ' Close all files
            srXML.Close()
            swXML.Close()

          End If
      End Select

      ' This step runs whatever the answer to the first prompt was, and only reads strOEleml.
      Select Case MsgBox("Would you like to sort the lemma dictionary into a csv file?", vbYesNoCancel)
        Case vbCancel
          Return False
        Case vbYes
          ' (5a) Use XML to reliably read all records from BTlemma.xml, split by <L> and attributes
          If Not ReadDataset("BTlemma.xsd", strOEleml, dstLemDict) Then
            strMsg = "Could not read lemma dictionary"
            Status(strMsg, -1)
            Return False
          End If
          ' (6) Get the lemmas
          rowsE = dstLemDict.Tables("L").Select("", "l ASC, bt ASC")
          ' Open the output file
          swXML = New StreamWriter(strOElemC, False, System.Text.Encoding.UTF8)
          ' Rows are sorted by lemma and then bt. Each CSV line gives the lemma, POS, bt and a
          ' Bosworth-Toller address with the bt number padded to six digits.
          For intI = 0 To rowsE.Length - 1
            ' (6a) Read one line
            Dim rowL As DataRow = rowsE(intI)
            ' Add the lemma informations to a single line
            strP = """" & rowL("l").ToString & """,""" & _
                rowL("ps").ToString & """," & _
                rowL("bt").ToString & ",""http://www.bosworthtoller.com/" & _
                Format(CInt(rowL("bt").ToString), "000000")
            swXML.WriteLine(strP)
            rowL = Nothing
          Next intI
          ' close the output file
          swXML.Close()
      End Select
      Return True
    Catch ex As Exception
      ' Show error message
      HandleErr("modMorph/ReadMorphOEanalyzer error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      If srXML IsNot Nothing Then srXML.Close()  ' close source while error
      If swXML IsNot Nothing Then swXML.Close()  ' close target if error
      Return False
    End Try

  End Function


End Module

Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Lithium

Partial Module modAdapt
  ''' <summary>
  ''' loc_arOEfrom and loc_arOEto are parallel arrays. Entry i of the first is replaced by entry i
  ''' of the second, so the second must be at least as long as the first.
  ''' </summary>
  Private loc_arOEfrom() As String
  Private loc_arOEto() As String
  ''' <summary>
  ''' This text is placed inside XPath predicates, so it must be a valid XPath boolean expression.
  ''' In the restricted query it is wrapped in parentheses and combined with "and".
  ''' </summary>
  Public strLeafCondition_NoFW As String

  ''' <summary>
  ''' The first file that fails stops the run and returns False. No report is written and the
  ''' dictionary is not saved. An empty folder still yields a report from the current Cat table.
  ''' </summary>
  Public Function MorphCategories(strDirIn As String, ByRef strCatRepFile As String) As Boolean
    Dim strOut As String = ""
    Dim slTmp As New StringColl
    Try
      Dim arFiles As String()
      Dim strFile As String
      arFiles = Directory.GetFiles(strDirIn, "*.psdx", SearchOption.AllDirectories)
      Status("Preparing categories report...", -1)
      Dim i As Integer
      Dim intProc As Integer
      For i = 0 To arFiles.Count - 1
        ' Integer percentage of files done. For example, file 3 of 12 gives 300 \ 12 = 25. The
        ' count is at least 1 inside the loop, so this never divides by zero.
        intProc = ((i + 1) * 100) \ arFiles.Count
        Status("Processing " & intProc & "%", intProc)
        strFile = arFiles(i)
        Logging("English POS-categories [" & Path.GetFileNameWithoutExtension(strFile) & "] (" & (i + 1) & "/" & arFiles.Count & ")", True)
        If Not OneMorphCatFile(strFile) Then
          Status("Error in processing: " & strFile, -1)
          Return False
        End If
      Next i
      ' Make a HTML report of this
      slTmp.Add("<html><body><h1>Categories report</h1><p><table><tr><td>POS</td><td>Head</td><td>Freq</td></tr>", "")
      Dim arRow() As DataRow
      ' Rows are ordered by POS, and within each POS by descending frequency.
      arRow = tdlMorphDict.Tables("Cat").Select("", "Pos ASC, Freq DESC")
      For i = 0 To arRow.Length - 1
        With arRow(i)
          slTmp.Add("<tr><td>" & .Item("Pos") & "</td><td>" & .Item("Head") & "</td><td>" & .Item("Freq") & "</td></tr>", "")
        End With
      Next i
      slTmp.Add("</table>", "")
      slTmp.Add("</body></html>", "")
      strOut = slTmp.Text
      strCatRepFile = GetDocDir() & "\CatReport.htm"
      File.WriteAllText(strCatRepFile, strOut)

      ' Make sure to save the tdlMorphDict file
      Status("Writing morphological dictionary...", -1)
      ' The dictionary is saved only after the report file has been written. A failed write skips
      ' this save.
      tdlMorphDict.WriteXml(strMorphDictFile)

      Status("Made categories report", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/MorphCategories error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function MakeTaggingReport(strDirIn As String, ByRef strTagRepFile As String, Optional strLabels As String = "", Optional strLngAbbr As String = "") As Boolean
    Dim strOut As String = ""
    Dim slTmp As New StringColl
    ' For stats
    Dim intDone As Integer = 0
    Dim intNeed As Integer = 0
    Dim intTotDone As Integer = 0
    Dim intTotNeed As Integer = 0

    Try
      Dim arFiles As String()
      Dim strFile As String
      arFiles = Directory.GetFiles(strDirIn, "*.psdx", SearchOption.AllDirectories)
      Status("Preparing English tagging report...", -1)
      Dim i As Integer
      Dim intProc As Integer
      For i = 0 To arFiles.Count - 1
        intProc = ((i + 1) * 100) \ arFiles.Count
        Status("Processing " & intProc & "%", intProc)
        strFile = arFiles(i)
        ' Try to tag this one file
        Logging("English tagging [" & Path.GetFileNameWithoutExtension(strFile) & "] (" & (i + 1) & "/" & arFiles.Count & ")", True)
        ' The per-file counts are added to the totals after each call, so each call must leave
        ' only that file's figures in them.
        If Not OneTaggingReportFile(strFile, intDone, intNeed, strLabels, strLngAbbr) Then
          Status("Error in processing: " & strFile, -1)
          Return False
        End If
        ' Show statistics
        intTotDone += intDone
        ' The totals feed the percentage row. For example, 30 done and 10 needed gives 100*30/40 =
        ' 75.00. With both at zero, the division gives NaN rather than an error. The restriction
        ' row says "verbs" for any non-empty strLabels.
        intTotNeed += intNeed
      Next i

      ' Make a HTML report of this
      slTmp.Add("<html><body><h1>Tag report</h1><p><table>" &
                "<tr><td>Restriction:</td><td align='right'>" & IIf(strLabels = "", "all", "verbs") & "</td></tr>" &
                "<tr><td>Done:</td><td align='right'>" & intTotDone & "</td></tr>" &
                "<tr><td>Need:</td><td align='right'>" & intTotNeed & "</td></tr>" &
                "<tr><td>Percentage:</td><td align='right'>" & Format(100 * intTotDone / (intTotDone + intTotNeed), "0.00") & "</td></tr>" &
                "</table></p>", "")
      slTmp.Add(TagReport(), "")
      slTmp.Add("</body></html>", "")
      strOut = slTmp.Text
      strTagRepFile = GetDocDir() & "\TaggingReport.htm"
      File.WriteAllText(strTagRepFile, strOut)

      Status("Made English tagging report", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/MakeTaggingReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function MakeRemainReport(strDirIn As String, ByRef strTagRepFile As String, strLngAbbr As String, Optional strLabels As String = "") As Boolean
    Dim strOut As String = ""
    Dim strPeriod As String = ""
    Dim slTmp As New StringColl
    Try
      ' Without the dictionary this fails before touching any file and shows no status.
      If tdlMorphDict Is Nothing Then Return False
      Dim arFiles As String()
      Dim strFile As String
      arFiles = Directory.GetFiles(strDirIn, "*.psdx", SearchOption.AllDirectories)
      Status("Preparing remain report...", -1)
      Dim i As Integer
      Dim intProc As Integer
      For i = 0 To arFiles.Count - 1
        intProc = ((i + 1) * 100) \ arFiles.Count
        Status("Processing " & intProc & "%", intProc)
        strFile = arFiles(i)
        ' Try to make a remain report from this one file
        Logging("Remain [" & Path.GetFileNameWithoutExtension(strFile) & "] (" & (i + 1) & "/" & arFiles.Count & ")", True)
        If Not OneRemainReportFile(strFile, strLngAbbr, strLabels) Then
          Status("Error in processing: " & strFile, -1)
          Return False
        End If
        ' The period is taken once, from the first file after which a document is loaded and
        ' GetPeriod gives text. If none gives text, the report is named RemainReport_.htm.
        If strPeriod = "" AndAlso Not pdxCurrentFile Is Nothing Then strPeriod = GetPeriod(pdxCurrentFile, True)
      Next i
      Status("Writing MorphDict with [Remain] section...", -1)
      ' The remain table is written before the HTML is built, so a later failure still leaves it
      ' on disk.
      tdlRemain.WriteXml(strMorphRemainFile)
      ' Make a HTML report of this
      slTmp.Add("<html><body>", "")
      slTmp.Add(RemainReport(), "")
      slTmp.Add("</body></html>", "")
      strOut = slTmp.Text
      strTagRepFile = GetDocDir() & "\RemainReport_" & strPeriod & ".htm"
      File.WriteAllText(strTagRepFile, strOut)

      Status("Made Remain report", -1)
      Return True
    Catch ex As Exception
      HandleErr("modAdapt/MakeRemainReport error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Each pair is tried on its own and only in the from-to direction. A word that needs two
  ''' different replacements to match is not found. If the arrays are unset, the error is caught and
  ''' the result is False.
  ''' </summary>
  Public Function OEtaggedWordsLike(strIn As String, strWord As String) As Boolean
    ' Purpose: determine for an OE-tagged word [strIn] something like Taggingword [strWord]
    ' This is necessary in order to deal with different ways of writing thorn/wynn
    Dim i As Integer
    Dim bReturn As Boolean
    Try
      bReturn = (strIn = strWord)
      If Not bReturn Then
        For i = 0 To loc_arOEfrom.Length - 1
          ' First try to get a wynn-thorn agreement
          If strIn = strWord.Replace(loc_arOEfrom(i), loc_arOEto(i)) Then
            bReturn = True
            Exit For
          End If
          ' Same, but now the other way around
          If strIn.Replace(loc_arOEfrom(i), loc_arOEto(i)) = strWord Then
            bReturn = True
            Exit For
          End If
        Next i
      End If
      If Not bReturn Then
        ' Try to get agreement for & versus and|ond
        If strIn = "&" AndAlso DoLike(strWord, "and|ond") Then
          bReturn = True
        ElseIf strWord = "&" AndAlso DoLike(strIn, "and|ond") Then
          bReturn = True
        End If
      End If
      ' Return the result
      Return bReturn
    Catch ex As Exception
      ' Show error
      HandleErr("modAdapt/OEtaggedWordsLike error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The pdxFile parameter hides the module-level pdxFile inside this function. Nothing is saved
  ''' here, and a failed delete returns False with earlier deletions still in the document.
  ''' </summary>
  Public Function OneEmptyLemmaCheck(ByRef pdxFile As XmlDocument, ByRef bChanged As Boolean) As Boolean
    Dim nBuild As XmlNode = Nothing     ' the eTree[@Label='BuildTree']
    Dim nM As XmlNode = Nothing
    Try
      ' Treat the currently opened XML document
      If pdxFile Is Nothing Then Return False
      pdxCurrentFile = pdxFile
      If Not GetFirstForest(pdxFile, nBuild) Then Return False
      Dim intCnt As Integer
      If nBuild Is Nothing Then
        intCnt = 0
      ElseIf nBuild.ParentNode Is Nothing Then
        intCnt = 0
      Else
        intCnt = nBuild.ParentNode.ChildNodes.Count
      End If
      Dim intProc As Integer
      ' Walk through every "forest"
      Do While Not nBuild Is Nothing
        ' intCnt counts every child of the forest's parent, not just forests, so the percentage is
        ' approximate. For example, forestId 5 with 20 children gives 25.
        intProc = CInt((CDbl(nBuild.Attributes("forestId").Value) * 100) \ intCnt)
        Status("OE-empty checking of [" & Path.GetFileNameWithoutExtension(strCurrentFile) & "] " & intProc & "%", intProc)

        ' (1) Check what the first word is - if [propVP_25-4-2013], then we are dealing with a subphrase
        ' Walk all embedded trees that have an [fs/f[@name='h'][value = propVP_25-4-2013]
        Dim intF As Integer
        ' All embedded trees
        With nBuild.SelectNodes("./descendant::eTree[child::fs/child::f[@name='h']/@value = 'propVP_25-4-2013']")
          ' Walk backwards so that removing a section never shifts the index of a match not yet
          ' visited.
          For intF = .Count - 1 To 0 Step -1
            nM = .ItemOf(intF).SelectSingleNode("./child::fs[@type='M']")
            If Not DelXmlNodeChild(nM, "f", "name;h") Then Return False
            If Not DelXmlNodeChild(nM, "f", "name;l") Then Return False
            ' Remove the whole [fs[@type='M']] section
            If Not DelXmlNodeChild(.ItemOf(intF), "fs", "type;M") Then Return False
            ' Signal that a change has been made
            bChanged = True
          Next intF
        End With

        ' Go to the next forest
        nBuild = nBuild.NextSibling
      Loop
      ' Return positively
      Return True
    Catch ex As Exception
      ' Show error
      HandleErr("modAdapt/OneEmptyLemmaCheck error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' intDone and intNeed are reset here, so they hold only this document's counts. The document is
  ''' saved only if a feature set was added, and the first failing step returns False without
  ''' saving.
  ''' </summary>
  Public Function OneTaggedCheckPdx(ByRef pdxFile As XmlDocument,
                                    ByRef intDone As Integer, ByRef intNeed As Integer,
                                    Optional strLabels As String = "", Optional strLngAbbr As String = "") As Boolean
    ' Purpose:    Check and correct lemmata in [eTree.M] (lemmata are from the upcoming Pwnet-psdx tagging)

    Dim nForest As XmlNode = Nothing     ' The eTree[@Label='Forest']
    Dim nM As XmlNode = Nothing                 ' Context for eLeaf-children
    Dim leaves As XmlNodeList            ' The cluster of nodes I'm looking for
    Dim data() As DataRow                ' Found morphology line               
    Dim strLemma As String = ""          ' The (first) Lemma from the [tdlMorphDict]
    Dim strLemmaSrc As String = ""       ' Source of a default lemma
    Dim strText As String = ""           ' Text of the (first) leaf
    Dim strPos As String = ""           ' The syntactic label of the (first) leaf
    Dim strOrg As String = ""           ' ME/OE of the original lemma
    Dim strNewOrg As String = ""        ' The corrected "org" value
    Dim intF As Integer                 ' Counter of eLeaf nodes
    Dim intI As Integer                 ' Counter to add or change features
    Dim bFound As Boolean               ' Found a combination of lemma and posthead
    Dim bFeatSetAdded As Boolean = False    ' Is a featureset added?
    Dim mdPosHead As New StringColl

    Try
      ' Check for NULL
      If pdxFile Is Nothing Then Return False

      ' Treat the currently opened XML document
      pdxCurrentFile = pdxFile
      SetXmlDocument(pdxCurrentFile, "")

      ' Get access to the first forest
      If Not GetFirstForest(pdxFile, nForest) Then Return False
      ' Retrieve the total nr of forests
      Dim intCnt As Integer
      If nForest Is Nothing Then
        intCnt = 0
      ElseIf nForest.ParentNode Is Nothing Then
        intCnt = 0
      Else
        intCnt = nForest.ParentNode.ChildNodes.Count
      End If
      ' Check the language
      Dim bTagLng As Boolean = (strLngAbbr = "MED" AndAlso Left(nForest.Attributes("TextId").Value.ToLower, 2) = "cm") OrElse (strLngAbbr = "OED")
      ' Initialisations for stats
      intDone = 0
      intNeed = 0
      ' Walk through every "forest"
      Dim intProc As Integer
      Do While Not nForest Is Nothing
        intProc = CInt((CDbl(nForest.Attributes("forestId").Value) * 100) \ intCnt)
        ' (1) Look at this tree/mother
        ' Walk all embedded trees above threshold that have an [fs/f[@name='h']/@value]
        If strLabels = "" Then
          leaves = nForest.SelectNodes("./descendant::eLeaf[" & strLeafCondition_NoFW & "]")
        Else
          ' With labels given, only leaves whose parent label matches strLabels as a regular
          ' expression are taken. The tb prefix is resolved through conTb.
          leaves = nForest.SelectNodes("./descendant::eLeaf[(" & strLeafCondition_NoFW & ") and  parent::eTree[tb:matches(@Label, '" & strLabels & "')] ]", conTb)
        End If
        ' Walk all the leaves found
        For intF = 0 To leaves.Count - 1
          ' Take the mother of this leaf
          nM = leaves.ItemOf(intF).ParentNode
          ' OEB only counts leaves by whether the source looks like BT plus digits. OED and MED
          ' also fill in missing lemmas. Any other code only counts.
          Select Case strLngAbbr
            Case "OEB"
              ' Tag current OE word according to the BT-dictionary
              strOrg = GetFeature(nM, "M", "s")
              If Regex.IsMatch(strOrg, "BT\d+") Then
                intDone += 1
              Else
                intNeed += 1
              End If
            Case "OED"
              ' Count nr done/need of lemmata done
              If nM.SelectSingleNode("./child::fs[@type='M']") Is Nothing Then
                ' The count is taken before any lookup, so a leaf filled in during this pass still
                ' counts as needed.
                intNeed += 1
              Else
                intDone += 1
              End If
              ' Gather necessary parameters
              strText = nM.SelectSingleNode("./descendant::eLeaf[@Type='Vern'][1]").Attributes("Text").Value
              ' The text comes from the first Vern leaf under the mother. If there is none, the
              ' error is caught and the whole file fails.
              strPos = nM.Attributes("Label").Value
              strLemma = GetFeature(nM, "M", "l")
              ' The lookup runs only when the source lacks a usable reference. Otherwise the
              ' existing one is checked by CheckMedNumber.
              strOrg = GetFeature(nM, "M", "src")
              ' Check if both lemma and source are there
              If strOrg = "" OrElse GetMEDorOED(strOrg) = "" Then
                ' Look up appropriate lemma/POS combination
                mdPosHead.Clear()
                ' Candidates are the text and then the lemma, each in both StringOEtoTagged modes.
                ' AddUnique skips repeats. "$" is dropped and apostrophes are doubled so the value
                ' fits a quoted DataTable.Select literal.
                mdPosHead.Add(StringOEtoTagged(strText, True).Replace("$", "").Replace("'", "''"), "")
                mdPosHead.AddUnique(StringOEtoTagged(strText, False).Replace("$", "").Replace("'", "''"), "")
                ' For an unknown reason, sometimes the LEMMA is written in bold. As a result, I need to systematically check for that
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, True).Replace("$", "").Replace("'", "''"), "")   ' This is the BOLD field
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, False).Replace("$", "").Replace("'", "''"), "")
                bFound = False
                ReDim data(0)
                For intI = 0 To mdPosHead.Count - 1
                  ' The first candidate with any hit wins, and VernPos is searched for all
                  ' candidates before Morph is tried.
                  data = tdlMorphDict.Tables("VernPos").Select("Vern='" & mdPosHead(intI) & "' AND Pos='" & strPos.Replace("'", "''") & "'")
                  If data.Length > 0 Then
                    bFound = True
                    Exit For
                  End If
                Next intI
                ' Alternatively, look for obvious other things
                If Not bFound Then
                  For intI = 0 To mdPosHead.Count - 1
                    data = tdlMorphDict.Tables("Morph").Select("Vern='" & mdPosHead(intI) & "' AND Label='" & strPos.Replace("'", "''") & "'")
                    If data.Length > 0 Then
                      bFound = True
                      Exit For
                    End If
                  Next intI
                End If
                ' Check how I should continue
                Select Case data.Length
                  ' Without a match, a default is added only for the listed labels. Any other leaf
                  ' is left unchanged.
                  Case 0
                    ' We didn't find a case, so no translation is necessary
                    If DoLike(strPos, "B*|*+B*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "beon")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "BT3713")
                    ElseIf DoLike(strPos, "HV*|*+HV*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "habban")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "BT17802")
                    End If
                  Case 1
                    ' Retrieve the data and add it in a complete featureset
                    With data(0)
                      ' Should translate
                      AddFeature(pdxCurrentFile, nM, "M", "l", .Item("l").ToString)
                      ' Antoher option to add multiple Fs at once
                      If Not AddFeatureSet(nM, "M", .Item("f").ToString) Then Return False
                      ' Indicate the fact that we need to save
                      bFeatSetAdded = True
                    End With
                  ' Several rows are merged: lemmas are joined with ";" and source references with
                  ' "|". For example, rows with lemmas a and b give "a;b". The source references
                  ' are appended to the existing src as "s=...".
                  Case Else
                    ' (2) Create a cumulative part of the features first
                    strOrg = ""      ' Collect ME/OE nrs of the original MED records
                    strLemma = ""    ' Collect the candidate modern lemmata namenu
                    For intI = 0 To data.Length - 1
                      ' Add this cluster to the total
                      AddSemiStack(strOrg, GetMEDorOED(data(intI).Item("f").ToString), True, "|")
                      AddSemiStack(strLemma, data(intI).Item("l").ToString, True, ";")
                    Next intI
                    ' Add the new lemmata and add the first value of the originals in order to be able to research
                    AddFeature(pdxCurrentFile, nM, "M", "l", strLemma)
                    strNewOrg = GetFeature(nM, "M", "src")
                    AddSemiStack(strNewOrg, "s=" & strOrg, False, ";")
                    If Not AddFeatureSet(nM, "M", strNewOrg) Then Return False
                    ' Indicate the fact that we need to save
                    bFeatSetAdded = True
                End Select
              Else
                If Not CheckMedNumber(strText, strPos, GetFeature(nM, "M", "l"), strOrg) Then Return False
              End If
            Case "MED"
              ' Count nr done/need of lemmata done
              If nM.SelectSingleNode("./child::fs[@type='M']") Is Nothing Then
                intNeed += 1
              Else
                intDone += 1
              End If
              ' Gather necessary parameters
              strText = nM.SelectSingleNode("./descendant::eLeaf[@Type='Vern'][1]").Attributes("Text").Value
              strPos = nM.Attributes("Label").Value
              strLemma = GetFeature(nM, "M", "l")
              ' Here the existing source counts as present only when it contains s=MED or s=OED.
              strOrg = GetFeature(nM, "M", "src")
              ' Check if both lemma and source are there
              If strOrg = "" OrElse Not DoLike(strOrg, "*s=[MO]ED*") Then
                ' Look up appropriate lemma/POS combination
                mdPosHead.Clear()
                mdPosHead.Add(StringOEtoTagged(strText, True).Replace("$", "").Replace("'", "''"), "")
                mdPosHead.AddUnique(StringOEtoTagged(strText, False).Replace("$", "").Replace("'", "''"), "")
                ' For an unknown reason, sometimes the LEMMA is written in bold. As a result, I need to systematically check for that
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, True).Replace("$", "").Replace("'", "''"), "")   ' This is the BOLD field
                mdPosHead.AddUnique(StringOEtoTagged(strLemma, False).Replace("$", "").Replace("'", "''"), "")
                bFound = False
                ReDim data(0)
                For intI = 0 To mdPosHead.Count - 1
                  data = tdlMorphDict.Tables("VernPos").Select("Vern='" & mdPosHead(intI) & "' AND Pos='" & strPos.Replace("'", "''") & "'")
                  If data.Length > 0 Then
                    bFound = True
                    Exit For
                  End If
                Next intI
                ' Alternatively, look for obvious other things
                If Not bFound Then
                  For intI = 0 To mdPosHead.Count - 1
                    data = tdlMorphDict.Tables("Morph").Select("Vern='" & mdPosHead(intI) & "' AND Label='" & strPos.Replace("'", "''") & "'")
                    If data.Length > 0 Then
                      bFound = True
                      Exit For
                    End If
                  Next intI
                End If
                ' Check how I should continue
                Select Case data.Length
                  Case 0
                    ' We didn't find a case, so no translation is necessary
                    If DoLike(strPos, "B*|*+B*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "ben")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "MED4048")
                    ElseIf DoLike(strPos, "HV*|*+HV*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "haven")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "MED20173")
                    ElseIf DoLike(strPos, "D[OA]*|*+D[OA]*") Then
                      ' Make a default correction
                      AddFeature(pdxCurrentFile, nM, "M", "l", "don")
                      AddFeature(pdxCurrentFile, nM, "M", "s", "MED12367")
                    ElseIf strPos = "MD" Then
                      ' What am I?
                      strLemmaSrc = ""
                      ' The order matters: "mo*t*" must come before "m*", and the first pattern
                      ' that matches wins. Text matching none of them is logged tab-separated and
                      ' left unchanged.
                      If DoLike(strText, "cu*|ca*|co*|k*") Then
                        strLemma = "connen"
                        strLemmaSrc = "MED9326"
                      ElseIf DoLike(strText, "au*|ac*|ag*|ah*|aw*|ow*") Then
                        strLemma = "ouen"
                        strLemmaSrc = "MED31051"
                      ElseIf DoLike(strText, "d*") Then
                        strLemma = "durren"
                        strLemmaSrc = "MED12843"
                      ElseIf DoLike(strText, "mo*t*") Then
                        strLemma = "moten"
                        strLemmaSrc = "MED28752"
                      ElseIf DoLike(strText, "m*") Then
                        strLemma = "mouen"
                        strLemmaSrc = "MED28782"
                      ElseIf DoLike(strText, "o*t|ou*|og*") Then
                        strLemma = "ouen"
                        strLemmaSrc = "MED31051"
                      ElseIf DoLike(strText, "s*|x*") Then
                        strLemma = "shulen"
                        strLemmaSrc = "MED40162"
                      ElseIf DoLike(strText, "w*") Then
                        strLemma = "willen"
                        strLemmaSrc = "MED52797"
                      End If
                      If strLemmaSrc = "" Then
                        Logging(StringOEtoTagged(strText, True) & vbTab & strPos & vbTab & strLemma & vbTab & "-", True)
                      Else
                        ' Make a default correction
                        AddFeature(pdxCurrentFile, nM, "M", "l", strLemma)
                        AddFeature(pdxCurrentFile, nM, "M", "s", strLemmaSrc)
                      End If
                    End If
                  Case 1
                    ' Retrieve the data and add it in a complete featureset
                    With data(0)
                      ' Should translate
                      AddFeature(pdxCurrentFile, nM, "M", "l", .Item("l").ToString)
                      ' Antoher option to add multiple Fs at once
                      If Not AddFeatureSet(nM, "M", .Item("f").ToString) Then Return False
                      ' Indicate the fact that we need to save
                      bFeatSetAdded = True
                    End With
                  ' This is the same merge as in the OED branch.
                  Case Else
                    ' (2) Create a cumulative part of the features first
                    strOrg = ""      ' Collect ME/OE nrs of the original MED records
                    strLemma = ""    ' Collect the candidate modern lemmata namenu
                    For intI = 0 To data.Length - 1
                      ' Add this cluster to the total
                      AddSemiStack(strOrg, GetMEDorOED(data(intI).Item("f").ToString), True, "|")
                      AddSemiStack(strLemma, data(intI).Item("l").ToString, True, ";")
                    Next intI
                    ' Add the new lemmata and add the first value of the originals in order to be able to research
                    AddFeature(pdxCurrentFile, nM, "M", "l", strLemma)
                    strNewOrg = GetFeature(nM, "M", "src")
                    AddSemiStack(strNewOrg, "s=" & strOrg, False, ";")
                    If Not AddFeatureSet(nM, "M", strNewOrg) Then Return False
                    ' Indicate the fact that we need to save
                    bFeatSetAdded = True
                End Select
              Else
                If Not CheckMedNumber(strText, strPos, GetFeature(nM, "M", "l"), strOrg) Then Return False
              End If
            Case Else
              ' Count nr done/need of lemmata done
              If nM.SelectSingleNode("./child::fs[@type='M']") Is Nothing Then
                intNeed += 1
              Else
                intDone += 1
              End If
          End Select
        Next intF
        ' Go to the next forest
        nForest = nForest.NextSibling
      Loop
      ' If a featureset was added, save the document
      If bFeatSetAdded Then pdxCurrentFile.Save(strCurrentFile)
      ' Return positively
      Return True
    Catch ex As Exception
      ' Show error
      HandleErr("modAdapt/OneTaggedCheckPdx error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

End Module

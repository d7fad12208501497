Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.IO

Partial Module modLemmatize
  Private w() As DataRow

  ''' <summary>
  ''' Walks every Entry of the lexicon, matches it by its "s" attribute to a div of the MED list,
  ''' and adds spelling variants and senses to it. Returns False on any missing file or failed step.
  ''' </summary>
  Function MEDextend(ByRef wbThis As WebBrowser) As Boolean
    ' PURPOSE: Extend the existing Cesax Morph Dict with words from the MED tdl file

    Dim dthis As String                   ' Declare variables.
    Dim dnew As String
    Dim pos As String
    Dim strSource As String
    Dim strPart As String
    Dim strMed As String
    Dim strEng As String
    Dim strAlt As String
    Dim strEngP As String
    Dim strResp As String
    Dim strAlsoValue As String
    Dim lPos() As String
    Dim bAdd As Boolean
    Dim nodSource As XmlNode
    Dim nodPart As XmlNode
    Dim nodMed As XmlNode
    Dim nodThis As XmlNode
    Dim pdxList As XmlNodeList
    Dim colAlso As New StringColl
    Dim colThis As New StringColl
    Dim nEntryId As Integer
    Dim nSense As Integer
    Dim N As Integer
    Dim I As Integer
    Dim xdMED As New XmlDocument
    Dim xdList As XmlDocument = Nothing
    Dim strAlsoList As String = "also*|?also*|* also*|cont.*|contraction*|early|earlier:|forms|later|etc.|spelled"
    Dim strMedList As String = "D:\Data files\Corpora\Dictionaries\MED\MED_list.xml"
    Dim strXfileIn As String = "d:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml"
    Dim strXfileOut As String

    Try 'Open the necessary files
      If Not File.Exists(strXfileIn) Then
        ' When the path is not found, the same path is retried on drive U.
        strXfileIn = "U" & Mid(strXfileIn, 2)
        If Not File.Exists(strXfileIn) Then
          Call Logging("File not found: " & strXfileIn, True)
          Return False
        End If
      End If
      If Not File.Exists(strMedList) Then
        Call Logging("File not found: " & strMedList, True)
        Return False
      End If
      ' The input is loaded into pdxCurrentFile, so a file already open there would be replaced.
      If Not pdxCurrentFile Is Nothing Then
        Call Logging("Close and enter the program again", True)
        Return False
      End If
      Call Status("Loading " & strXfileIn & "...", -1)
      If Not ReadXmlDoc(strXfileIn, pdxCurrentFile, "") Then
        Call Logging("Could not open file", True)
        Return False
      End If
      Call Status("Loading " & strMedList & "...", -1)
      If Not ReadXmlDoc(strMedList, xdList, "html.xsd") Then
        Call Logging("Could not open MED xml file", True)
        Return False
      End If
      If Not InitMEDpos() Then Return False

      N = 1
      nSense = 1
      strAlt = ""
      strEng = ""
      ' colMis is module-level, so it is cleared to hold only this run before it is shown as the
      ' report.
      colMis.Clear()
      ' nEntryId is 0 here, so the walk starts at the first Entry.
      If nEntryId = 0 Then
        nodSource = pdxCurrentFile.SelectSingleNode("./descendant::Entry[1]")
      Else
        nodSource = pdxCurrentFile.SelectSingleNode("./descendant::Entry[@EntryId = " & nEntryId & "]")
      End If
      nodPart = Nothing
      Do Until nodSource Is Nothing
        dthis = nodSource.Attributes("s").Value
        nEntryId = CInt(nodSource.Attributes("EntryId").Value)
        pos = nodSource.Attributes("Pos").Value
        ' Only entries with no child nodes are enriched; an entry that already holds Sense or
        ' other children is passed over unchanged.
        If nodSource.ChildNodes.Count = 0 Then
          nodMed = Nothing
          ' The list is searched forward from the previous match first, and the whole list only
          ' when that fails, so entries in the same order as the list divs are found without a
          ' full search each time.
          If nodPart IsNot Nothing Then nodPart = nodPart.SelectSingleNode("./following-sibling::div[@med = '" & dthis & "']")
          If nodPart Is Nothing Then nodPart = xdList.SelectSingleNode("./descendant::div[@med = '" & dthis & "']")
          Call SetXmlDocument(xdMED, "")
          colThis.Clear()
          colAlso.Clear()
          lPos = Nothing
          strPart = nodPart.Attributes("name").Value
          If strPart = "wersen" Then
            Stop
          End If
          If pos = "VAG" Then
            nodMed = Nothing
            If strPart Like "*ing" Then
              ' A participle lemma ending in "ing" is turned into its infinitive to find the
              ' matching VB entry, e.g. "loving" drops three letters and gains "en" to give
              ' "loven".
              strMed = Left(strPart, strPart.Length - 3) & "en"
              nodMed = pdxCurrentFile.SelectSingleNode("./descendant::Entry[@Pos='VB' and @l='" & strMed & "']")
            End If
          End If
          pdxList = nodPart.SelectNodes("./child::p")
          If pdxList.Count > 0 Then
            nodThis = pdxList(0).FirstChild
            strAlt = ""
            ' MedToEnglish gives the headword with brackets removed and returns in strAlt the form
            ' without the bracketed letters, e.g. "hal(e)" gives "hale" with strAlt "hal".
            strPart = MedToEnglish(nodThis.InnerText, strAlt)
            ' Check for an existing Entry
            Dim intPerc As Integer = 100 * nEntryId \ 54590
            ' Multiplying before the integer division keeps small ids from rounding to 0, e.g. id
            ' 27295 gives 2729500 \ 54590 = 50.
            Call Status("Looking at: " & dthis & " = " & Left(strPart, 3) & " " & intPerc & "%", intPerc)
            ' The lexicon lemma is replaced only when it normalizes to the same form as the list
            ' headword; otherwise the lexicon lemma is kept. The call on the next line also sets
            ' strAlt from the lexicon lemma.
            If Not strPart = nodSource.Attributes("l").Value Then
              ' Make sure it says the same
              If strPart = MedToEnglish(nodSource.Attributes("l").Value, strAlt) Then
                nodSource.Attributes("l").Value = strPart
              Else
                strPart = nodSource.Attributes("l").Value
              End If
            End If
            If Not AddLexFunItem(nodSource, nEntryId, nSense, pos, strPart) Then
              Call Logging("Problem with AddLexFun", True)
              Return False
            End If
            ' When a VB entry was found for a VAG lemma, each form is also added to that verb
            ' entry under the same sense number.
            If pos = "VAG" AndAlso Not nodMed Is Nothing Then
              If Not AddLexFunItem(nodMed, CInt(nodMed.Attributes("EntryId").Value), nSense, pos, strPart) Then
                Call Logging("Problem with AddLexFun", True)
                Return False
              End If
            End If
            If strAlt <> "" Then
              If Not AddLexFunItem(nodSource, nEntryId, nSense, pos, strAlt) Then
                Call Logging("Problem with AddLexFun", True)
                Return False
              End If
              If pos = "VAG" AndAlso Not nodMed Is Nothing Then
                If Not AddLexFunItem(nodMed, CInt(nodMed.Attributes("EntryId").Value), nSense, pos, strAlt) Then
                  Call Logging("Problem with AddLexFun", True)
                  Return False
                End If
              End If
            End If
            ' Handle first line with the lemma of the MED
            bAdd = (Not AscW(Left(strPart, 1)) = AscW(LCase(Left(strPart, 1)))) ' pos tags are not added for headwords starting with a capital
            nodThis = nodThis.NextSibling
            If Not nodThis Is Nothing Then
              strAlsoValue = Trim(nodThis.InnerText)
              ' Takes the first dotted abbreviation as the part of speech, e.g. "n." or "v.tr.".
              strEngP = Regex.Match(strAlsoValue, "\w+\.(\w+\.)*").Value ' Get the part of speech
              ' InStrRev gives 0 when there is no ")", so Mid then starts at 1 and the whole text
              ' is kept.
              strAlsoValue = Trim(Mid(strAlsoValue, InStrRev(strAlsoValue, ")") + 1))
              If InStr(nodThis.InnerText.ToLower(), " also") > 0 Then
                ' Walk forward and handle each <strong> element found before </span>
                colAlso.Clear()
                ' The variant list ends at the first node whose text starts with "." or ";".
                Do Until nodThis Is Nothing OrElse (Left(nodThis.InnerText, 1) = "." OrElse Left(nodThis.InnerText, 1) = ";")
                  ' Look at each node that is a <strong> element
                  If nodThis.Name = "strong" Then
                    strEng = ""
                    strAlt = MedToEnglish(nodThis.InnerText, strEng)
                    ' Forms ending in "-" are not added as variants.
                    If Not Right(strAlt, 1) = "-" Then
                      colAlso.Add(strAlt, "")
                      If Not AddLexFunItem(nodSource, nEntryId, nSense, pos, strAlt) Then
                        Call Logging("Problem with AddLexFun", True)
                        Return False
                      End If
                      If Not strEng = "" Then
                        If Not AddLexFunItem(nodSource, nEntryId, nSense, pos, strEng) Then
                          Call Logging("Problem with AddLexFun", True)
                          Return False
                        End If
                      End If
                    End If
                  End If
                  nodThis = nodThis.NextSibling
                Loop
                ' Figure out how to deal with things after the first "also" item until the first "."
                ' NOTE: the next item starts with a "." or ";" -- depending on type
                If Not nodThis Is Nothing AndAlso Not nodThis.NextSibling Is Nothing AndAlso _
                    (Left(nodThis.InnerText, 1) = "." OrElse Left(nodThis.InnerText, 1) = ";") Then
                  ' Deal with remaining portion after the first ".", which might itself be a different case
                  strAlsoValue = Trim(Mid(nodThis.InnerText, 2))
                  If Not strAlsoValue = "" Then
                    Dim oX = Regex.Match(strAlsoValue.ToLower(), "(forms:|forms|form:|form|froms)")
                    If oX.Success Then
                      ' Mid is 1-based, so Index + Length + 1 is the first character after the
                      ' match, e.g. "forms: hal" gives Mid from 7 and then "hal".
                      strAlsoValue = Trim(Mid(strAlsoValue, oX.Index + oX.Length + 1))
                    End If
                    oX = Nothing

                    ' Text matching one of the strAlsoList patterns is not passed to GetMEDpos.
                    If Not DoLike(strAlsoValue.ToLower(), strAlsoList) Then

                      If InStr(strAlsoValue, "also") > 0 OrElse _
                      InStr(strAlsoValue, "contract") > 0 Then Stop

                      lPos = GetMEDpos(strAlsoValue, bAdd, strEngP)
                    End If
                  End If
                End If
              ElseIf Not DoLike(strAlsoValue, "*)|,") AndAlso Not DoLike(strAlsoValue.ToLower(), strAlsoList) AndAlso _
                    Not nodThis.NextSibling Is Nothing AndAlso Not strAlsoValue = "" Then
                ' Deal with remaining portion after the first ")", which might itself be a different case
                Dim oX = Regex.Match(strAlsoValue.ToLower(), "(forms:|forms|form:|form|froms)")
                If oX.Success Then
                  strAlsoValue = Trim(Mid(strAlsoValue, oX.Index + oX.Length + 1))
                End If
                oX = Nothing
                If Not DoLike(strAlsoValue.ToLower(), strAlsoList) Then
                  If InStr(strAlsoValue.ToLower(), "also") > 0 OrElse _
                    InStr(strAlsoValue.ToLower(), "contract") > 0 Then Stop
                  lPos = GetMEDpos(strAlsoValue, bAdd, strEngP)
                End If
              End If
              ' Check if we have a special case
              If Not nodThis Is Nothing AndAlso Not nodThis.NextSibling Is Nothing Then
                If Regex.Match(nodThis.InnerText, "(forms:|forms|form:|form|froms)").Success OrElse _
                    Not lPos Is Nothing AndAlso lPos.Length > 0 Then
                  If lPos Is Nothing OrElse lPos.Length = 0 Then
                    ' Get the other part in case nothing was found yet
                    strAlsoValue = Trim(Mid(nodThis.InnerText, InStrRev(nodThis.InnerText, ":") + 1))
                    If InStr(strAlsoValue.ToLower(), "also") > 0 OrElse _
                    InStr(strAlsoValue.ToLower(), "contract") > 0 Then Stop
                    lPos = GetMEDpos(strAlsoValue, bAdd, strEngP)
                  End If
                  nodThis = nodThis.NextSibling
                  Do Until nodThis Is Nothing
                    If nodThis.Name = "#text" Then
                      strAlsoValue = Trim(nodThis.InnerText)
                      If Not DoLike(strAlsoValue.ToLower(), strAlsoList) Then
                        Select Case Left(strAlsoValue, 1)
                          Case ",", "&"
                            ' Do nothing: skip this
                          Case ";"
                            ' Add the first alternative meaning
                            strAlsoValue = Trim(Mid(strAlsoValue, 2))
                            If Not DoLike(strAlsoValue.ToLower(), strAlsoList) Then
                              If InStr(strAlsoValue.ToLower(), "also") > 0 OrElse _
                              InStr(strAlsoValue.ToLower(), "contract") > 0 Then Stop
                              lPos = GetMEDpos(strAlsoValue, bAdd, strEngP)
                            End If
                          Case "."
                        End Select
                      End If
                    ElseIf nodThis.Name = "strong" Then
                      ' Add this one as a Problem item to the current List of Translations
                      strAlt = MedToEnglish(nodThis.InnerText, strEng)
                      ' Bold forms starting with "-" are not added, and nothing is added until a
                      ' part of speech has been found.
                      If Not lPos Is Nothing AndAlso Not Left(strAlt, 1) = "-" Then
                        For I = 0 To lPos.Length - 1
                          ' GetMEDpos separates tags with "|", which are stored here with ";".
                          If Not AddLexFunItem(nodSource, nEntryId, nSense, lPos(I).Replace("|", ";"), strAlt) Then
                            Call Logging("Problem with AddLexFun", True)
                            Return False
                          End If
                          ' nSense is set to 1 only once, so sense numbers keep rising over the
                          ' whole run; the English form is added under the number after its
                          ' variant.
                          nSense += 1
                          If Not strEng = "" Then
                            If Not AddLexFunItem(nodSource, nEntryId, nSense, lPos(I).Replace("|", ";"), strEng) Then
                              Call Logging("Problem with AddLexFun", True)
                              Return False
                            End If
                          End If
                        Next I
                      End If
                    End If
                    nodThis = nodThis.NextSibling
                  Loop
                End If
              End If
              strMed = ""
              For I = 1 To pdxList.Count - 1
                ' A paragraph holding a single <strong> is a part-of-speech heading; it is put
                ' before the next definition's Def and then cleared.
                If pdxList(I).ChildNodes.Count = 1 AndAlso pdxList(I).FirstChild.Name = "strong" Then
                  strMed = pdxList(I).InnerText
                  ' This is the Part of Speech of the next definitions
                ElseIf Left(pdxList(I).InnerText, 1) = "[" Then
                  Call SetXmlDocument(pdxCurrentFile, "")
                  Call AddAttribute(nodSource, "c", pdxList(I).InnerText)
                Else
                  ' Add this one as a Problem item to the current List of Translations
                  colThis.Add(pdxList(I).InnerText, "")
                  '  EntryId is the key for this entry; SenseId is the key for this meaning
                  Call SetXmlDocument(pdxCurrentFile, "")
                  ' SenseId comes from N, which counts across all entries of the run, whereas the
                  ' attribute "N" is the sense's position within this entry because colThis is
                  ' cleared per entry.
                  Call AddXmlChild(nodSource, "Sense", {"EntryId", nEntryId, "attribute",
                                "SenseId", N, "attribute",
                                "l", strPart, "attribute", "N", colThis.Count(), "attribute", "Pos", pos, "attribute",
                                "Def", strMed & pdxList(I).InnerText, "attribute"})

                  N += 1
                  strMed = ""
                End If
              Next
            End If
          End If
        End If                  ' This is the end of processing this <entry> node
        ' Entries are walked as siblings, so all Entry elements have to share one parent.
        nodSource = nodSource.SelectSingleNode("./following-sibling::Entry[1]")
      Loop
      ' Save resulting file
      strXfileOut = Path.GetDirectoryName(strXfileIn) & "\" & Path.GetFileNameWithoutExtension(strXfileIn) & "_New.xml"
      Call pdxCurrentFile.Save(strXfileOut)
      Call Logging("Saved result: " & strXfileOut, True)

      frmMain.wbReport.DocumentText = colMis.Html("/")
      frmMain.TabControl1.SelectedTab = frmMain.tpReport

      ' All is well
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/MEDextend error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function
  ''' <summary>
  ''' Returns strIn with æ, ð, þ and their entities spelled out and brackets removed. strAlt gets
  ''' the form without bracketed letters, or "" when there is no "(" before a ")". Returns "" on
  ''' error.
  ''' </summary>
  Private Function MedToEnglish(strIn As String, ByRef strAlt As String) As String
    ' PURPOSE: Convert the input string strIn into an equivalent thing in modern English
    ' Feb 4, 2012

    Dim n1 As Integer
    Dim n2 As Integer

    Try
      ' Initialize
      strIn = strIn.Replace("æ", "ae")
      strIn = strIn.Replace("ð", "dh")
      strIn = strIn.Replace("þ", "th")
      strIn = strIn.Replace("&eth", "dh")
      strIn = strIn.Replace("&thorn", "th")

      ' Check if we have an alternative
      n1 = InStr(strIn, "(")
      n2 = InStr(strIn, ")")           ' Find the closing bracket
      If n1 > 0 AndAlso n2 > 0 AndAlso n2 > n1 Then
        ' Only bracketed word characters are removed; brackets around other text stay in strAlt.
        strAlt = Regex.Replace(strIn, "\(\w+\)", "")
      Else
        strAlt = ""
      End If

      ' Remove brackets
      strIn = strIn.Replace("(", "")
      strIn = strIn.Replace(")", "")
      Return strIn
    Catch ex As Exception
      HandleErr("modLemmatize/MedToEnglish error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function
  ''' <summary>
  ''' Adds verb lemmas from the MED lexicon to the MorphDict for strEngPer and writes the MorphDict
  ''' back.
  ''' </summary>
  Function MorphDictXmlToTdlMED(strEngPer As String) As Boolean
    ' PURPOSE: Take the XmlMorphDict file and turn it into a tdl morphdict file

    Dim ndxThis() As DataRow
    Dim dnew As String
    Dim dthis As String
    Dim pos As String
    Dim ltDct As String
    Dim strSource As String
    Dim numAdded As Integer = 0
    Dim N As Integer
    Dim ndx As Integer
    Dim percNow As Integer
    Dim EntryId As Integer
    Dim strXfileIn As String = "U:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml"
    Dim strXfileOut As String = "d:\data files\corpora\dictionaries\" & strEngPer & "dict_out.xml"

    Try
      ' Open the necessary files
      Call Status("Opening morphdict...", -1)
      Call MorphDictIni(False, "MorphDict" & strEngPer & ".xml")
      ' Nothing here means the MorphDict could not be opened, so nothing is changed.
      If tdlMorphDict Is Nothing Then
        Return False
      End If
      Call Status("Opening MED combined...", -1)
      If Not ReadDataset("OEdict.xsd", strXfileIn, tdlOEdict) Then
        Return False
      End If

      ' This selects every verb tag starting with V, but only rows tagged VB are added below.
      ndxThis = tdlOEdict.Tables("Entry").Select("Pos LIKE 'V*'")

      For ndx = 0 To ndxThis.Length - 1
        ' Using ndx + 1 lets the last row reach 100%, e.g. row 100 of 200 gives 50%.
        percNow = (ndx + 1) * 100 \ ndxThis.Length
        Call Status("MorphDict combine MED into Morph " & percNow & "%", percNow)
        With ndxThis(ndx)
          dthis = .Item("l").ToString()
          pos = .Item("Pos").ToString()
          strSource = "s=" & .Item("s").ToString()
          EntryId = .Item("EntryId")
        End With
        ' Only æ is spelled out here, so the lemma matches MorphDict forms written with "ae".
        dthis = dthis.Replace("æ", "ae")

        ' Check whether we have the current word in the MorphDict
        If pos = "VB" Then
          ltDct = "l"
          dnew = "Vb"
        Else
          ltDct = "d"
          dnew = "Vb"
        End If

        If ltDct = "l" Then         ' Make sure to add 'l' and not 'd', since we don't have a 'd' yet
          ' A lemma is added only when no Morph row has the same l and Pos, so running this again
          ' adds no duplicates.
          If tdlMorphDict.Tables("Morph").Select("l='" & dthis & "' AND Pos='" & pos & "'").Length = 0 Then
            ' Add an item to the MorphDict - make sure it is type 'l'
            With AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
              .Item("EntryId") = EntryId
              .Item("Vern") = dthis
              .Item("l") = dthis
              .Item("t") = ltDct
              .Item("f") = strSource
              .Item("Label") = pos
              .Item("Pos") = dnew
            End With
            numAdded += 1
          End If
        End If
      Next ndx

      Call Status("Saving...", -1)
      tdlMorphDict.WriteXml(strMorphDictFile)
      Call Logging("Added " & numAdded & " lemma's from MED to MorphDict", True)

      ' Show that there were no problems
      MorphDictXmlToTdlMED = True
    Catch ex As Exception
      HandleErr("modLemmatize/MorphDictXmlToTdlMED error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function
End Module

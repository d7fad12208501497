Imports System.Xml
Partial Module modAdapt
  ' ============ Module-wide variables ===================
  ' Used to store location of category
  ' Holders for period tables
  Private tblPeriod As DataTable
  ''' <summary>
  ''' Rows of PeriodFile link a file title to a PeriodId in tblPeriod.
  ''' </summary>
  Private tblPeriodFile As DataTable
  ' Table to store pronouns used in corpus
  Private tblCatTrack As DataTable
  '   The list (collection) of missing Categories of the indicated type (Accusative/...)
  Private colMissing As StringColl
  '   Basis of words that are considered animate or inanimate
  Private colHeadAnim As StringColl
  Private colHeadInanim As StringColl

  Private strHtmlHead As String

  ' ================== Local routines =====================
  Private Function OneChainAnim(ByRef ndxThis As XmlNode, _
      ByRef colDone As NodeColl, ByVal intPtc As Integer, ByVal bSbjOnly As Boolean) As Boolean
    Dim ndxThat As XmlNode
    Dim strTree As String = ""
    Dim strReftype As String
    Dim strAnim As String = ""
    Dim strPGN As String = ""
    Dim strNPtype As String = ""
    Dim strHead As String = ""
    Dim strLabel As String
    Dim strPOS As String
    Dim strAnimacy As String
    Dim colChain As New StringColl
    Dim bCrossSpeech As Boolean = False

    Try

      ' Sanity check
      If ndxThis Is Nothing OrElse colDone Is Nothing Then
        OneChainAnim = False
        Exit Function
      End If
      ' Start off my making this node and all its RefTypes to the correct animacy
      strReftype = CorefAttr(ndxThis, "RefType")
      Select Case strReftype
        Case "NewVar", "Inert", ""
          ' Do NOT change the animacy of these anchors
        Case "New", "Assumed", "Identity", "CrossSpeech", "Inferred"
          ' If asked for 'SubjectOnly', then make sure that what follows next (in the reference chain) really starts with a subject (in passive sentences it is possible it starts with an object)
          If bSbjOnly AndAlso GetFeature(ndxThis, "NP", "GrRole") <> "Subject" Then
            OneChainAnim = True
            Exit Function
          End If
          ' We only want to do the animacy of this Anchor if it is not yet done
          If colDone.Exists(ndxThis) Then
            OneChainAnim = True
            Exit Function
          End If
          ' Check what the current animacy is
          strAnimacy = GetFeature(ndxThis, "NP", "anim")
          ' Inference and the dialog run only while the anchor has no animacy. An existing value
          ' is still used to fill the head lists in the second pass.
          If strAnimacy = "" OrElse strAnimacy = "-" Then
            strAnim = "-"
            ' Initialise the chain display
            colChain.Clear()
            colChain.Add("<html><body>", "")
            ' First try to make sure we know what the head noun is - this helps in ambiguous cases
            ndxThat = ndxThis
            If GetHeadNoun(ndxThat, strHead) Then
              colChain.Add("Head=<font color='orange'>" & VernToEnglish(strHead) & "</font><br>", "")
              strPOS = GetHeadNounNode(ndxThat).Attributes("Label").Value
            Else
              colChain.Add("(head undetermined)<br>", "")
              strPOS = ""
            End If
            ' First pass, which only infers animacy. It stops at a node already done, at the end
            ' of the chain, or one step after a value is found. No feature is written here.
            Do While ndxThat IsNot Nothing AndAlso Not colDone.Exists(ndxThat) AndAlso Not bCrossSpeech
              If strAnim = "-" Then
                strLabel = ndxThat.Attributes("Label").Value
                strPGN = GetFeature(ndxThat, "NP", "PGN")
                ' Order matters and the first match wins. Person/number/gender decides before the
                ' label does: 1st or 2nd person and 3rd masculine or feminine are animate, and 3rd
                ' neuter singular is inanimate.
                If DoLike(strPGN, "1*|2*|3m*|3f*") Then
                  strAnim = "a"
                ElseIf DoLike(strPGN, "3ns") Then
                  strAnim = "i"
                ElseIf DoLike(strLabel, "CP*|IP*|*MSR*|*ADV*|*TMP*") Then
                  strAnim = "i"
                ElseIf DoLike(strPOS, "ADJ*") Then
                  strAnim = "i"
                ElseIf DoLike(strLabel, "*VOC*") Then
                  strAnim = "a"
                Else
                  ' Determine the NPtype
                  strNPtype = GetFeature(ndxThat, "NP", "NPtype")
                  If DoLike(strNPtype, "NumNP") Then
                    strAnim = "i"
                  ElseIf ndxThat.SelectSingleNode("./child::eTree[tb:Like(@Label, 'NUM*|CP-FRL*|IP-PPL*')]", conTb) IsNot Nothing Then
                    strAnim = "i"
                  ElseIf ndxThat.SelectSingleNode("./child::eTree[tb:Like(@Label, 'ONE|OTHERS')]", conTb) IsNot Nothing Then
                    ' "(an example of) one (of his way of behaviour)"
                    strAnim = "a"
                  Else
                    ' Check the head noun to see if it is animate or not
                    If GetHeadNoun(ndxThat, strHead) Then
                      ' These lists are filled by earlier answers and existing values below, so
                      ' guesses improve during a run. A head in both lists counts as animate
                      ' because that list is tested first.
                      If colHeadAnim.Exists(strHead) Then
                        strAnim = "a"
                      ElseIf colHeadInanim.Exists(strHead) Then
                        strAnim = "i"
                      ElseIf DoLike(strHead, "*ion|*ing") Then
                        ' Assume that Inf+ion = inanimate
                        strAnim = "i"
                      End If
                    End If
                  End If
                End If
              Else
                ' The animacy is known: stop after this node
                bCrossSpeech = True
              End If
              ' Adding to the chain
              If strAnim = "-" Then
                strTree = NodeInfoPlusChildren(ndxThat, "")
                colChain.Add(strTree & " - <font color='red'>" & strReftype & "</font>[<font color='green'>" & strNPtype & "</font>]<br>", "")
              End If
              ' Get the next node
              strReftype = CorefAttr(ndxThat, "RefType")
              ' Only Identity and CrossSpeech links keep the walk going; any other link type ends
              ' it once the destination has been fetched, and that destination is not examined.
              bCrossSpeech = bCrossSpeech OrElse Not DoLike(strReftype, "Identity|CrossSpeech")
              ndxThat = CorefDst(ndxThat)  ' this takes care of a possible crossing of file boundaries
            Loop
            ' After the loop ndxThat is the destination of the last link read. An Identity link to
            ' a clause counts as inanimate because a clause is never animate.
            If strAnim = "-" AndAlso strReftype = "Identity" AndAlso ndxThat IsNot Nothing AndAlso ndxThat.Attributes("Label").Value Like "IP*" Then
              ' Just in case this is a clause as the object of identity (especially 'ta' object of 'to be')
              strAnim = "i"
            End If
            ' Check for a possible identity in between (that has already been done)
            If strAnim = "-" Then
              ' The walk ended on a link of one of these types without deciding. Show the node
              ' after the current destination as well, since its context can help the user.
              If bCrossSpeech AndAlso DoLike(strReftype, "Identity|CrossSpeech|Inferred") Then
                ' Take the parent reft+dst information into account
                ndxThat = CorefDst(ndxThat)
                strTree = NodeInfoPlusChildren(ndxThat, "")
                colChain.Add(strTree & " - <font color='red'>" & strReftype & "</font>[<font color='green'>" & strNPtype & "</font>]<br>", "")
              End If
              ' Show the intro of this chain
              colChain.Add(NodeInfoPlusChildren(ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]"), VernToEnglish(strHead)) & "<br>", "")
              ndxThat = ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]/div[@lang='eng']/seg")
              If ndxThat IsNot Nothing Then
                colChain.Add("<font color='green'>" & ndxThat.InnerText & "</font><br>", "")
              End If
              colChain.Add("</body></html>", "")
              ' Ask the user what to do
              With frmAnimacy
                .Chain = colChain.Text
                .Percentage = intPtc
                Select Case .ShowDialog()
                  Case DialogResult.OK
                    strAnim = .Animacy
                  ' Cancel aborts the whole run: bInterrupt is raised and False is returned before
                  ' anything in this chain is written.
                  Case DialogResult.Cancel
                    bInterrupt = True
                    OneChainAnim = False
                    Exit Function
                  Case Else
                    ' Just leave it, for the moment
                End Select
              End With
            End If
          End If
          ' Change any remaining nodes
          ndxThat = ndxThis
          bCrossSpeech = False
          Do While ndxThat IsNot Nothing
            strAnimacy = GetFeature(ndxThat, "NP", "anim")
            If strAnimacy = "" OrElse strAnimacy = "-" Then
              ' Make change here
              If Not AddFeature(pdxCurrentFile, ndxThat, "NP", "anim", strAnim) Then
                OneChainAnim = False
                Exit Function
              End If
              bNeedSaving = True
              ' Also add to the head noun animacy list
              If strAnim <> "-" Then
                If GetHeadNoun(ndxThat, strHead) Then
                  If strAnim = "a" Then
                    colHeadAnim.AddUnique(strHead, "")
                  Else
                    colHeadInanim.AddUnique(strHead, "")
                  End If
                End If
              End If
            Else
              ' There is already a value - possibly add it to the head-specific lists
              If GetHeadNoun(ndxThat, strHead) Then
                Select Case GetFeature(ndxThat, "NP", "anim")
                  Case "a"
                    colHeadAnim.AddUnique(strHead, "")
                  Case "i"
                    colHeadInanim.AddUnique(strHead, "")
                End Select
              End If
            End If
            ' Marking each visited node as done stops later chains that share these nodes from
            ' asking the user again.
            colDone.AddUnique(ndxThat)
            strReftype = CorefAttr(ndxThat, "RefType")
            bCrossSpeech = Not DoLike(strReftype, "Identity|CrossSpeech")
            ndxThat = CorefDst(ndxThat)  ' this takes care of a possible crossing of file boundaries
            ' A revisited node would otherwise make a coreference cycle loop forever.
            If ndxThat Is Nothing OrElse colDone.Exists(ndxThat) Then Exit Do
            ' Same stopping rule as the first pass: values are only spread along Identity and
            ' CrossSpeech links.
            If bCrossSpeech Then Exit Do
          Loop
        Case Else
          ' An unknown RefType is only logged. The function still returns True, so processing
          ' continues.
          Logging("modAdapt/OneChainAnim unknown reference type = " & strReftype & " in: " & ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]").Attributes("File").Value, True)
      End Select

      OneChainAnim = True
    Catch ex As Exception
      HandleErr("modAdapt/OneChainAnim error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      OneChainAnim = False
    End Try
  End Function

  Public Sub InitCatTrack()
    ' (Re-)initialise the tracking table on categories

    Try
      ' The schema is built only once. Later calls keep the columns and only clear the rows.
      If tblCatTrack Is Nothing Then
        ' Initialise the process tracking table
        tblCatTrack = New DataTable("CatTrack")
        tblCatTrack.Columns.Add("Category", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Type", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Period", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Location", Type.GetType("System.String"))
        tblCatTrack.Columns.Add("Example", Type.GetType("System.String"))
      Else
        tblCatTrack.Rows.Clear()
      End If

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/InitProTrack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
  Public Function HasCatTrack() As Boolean
    ' Check current number of rows in tblCatTrack table

    Try
      ' If the table was never initialised, the error is handled and the function returns False.
      HasCatTrack = tblCatTrack.Rows.Count > 0

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/HasCatTrack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Function
  Private Function AddCatTrack(ByVal strPro As String, ByVal strType As String, ByVal strPeriod As String, ByRef ndxThis As XmlNode) As Boolean
    ' Add this category to the tracking table
    ' NOTE: we do it only ONCE per strPro+strType+strPeriod

    ' Initialisations
    AddCatTrack = False
    Dim strOrgLoc As String = ""    ' Location of the specific category
    Dim strOrgText As String        ' Text to be found there
    Dim ndxRows() As DataRow
    Dim ndxThisRow As DataRow

    Try
      ' Check if we have an appropriate table
      If tblCatTrack Is Nothing Then
        ' Without a prior InitCatTrack call, no row can be added and False is returned.
        MsgBox("modAdapt/AddCatTrack: pronoun tracking has not been properly initialised...")
        Exit Function
      End If
      ' Check if this one is already in there
      ndxRows = tblCatTrack.Select("Category='" & strPro.Replace("'", "''") & "' AND " & _
                                   "Type='" & Replace(strType, "'", "''") & "' AND " & _
                                   "Period='" & Replace(strPeriod, "'", "''") & "'")
      ' Only the first node found for each Category+Type+Period keeps its example and location;
      ' later occurrences are ignored.
      If ndxRows.Length = 0 Then
        ' Get the text and the location of the CURRENT category
        strOrgText = GetOrgText(ndxThis, strOrgLoc)
        ' Add the row
        ndxThisRow = tblCatTrack.NewRow
        ndxThisRow("Category") = strPro
        ndxThisRow("Type") = strType
        ndxThisRow("Period") = strPeriod
        ndxThisRow("Location") = strOrgLoc
        ndxThisRow("Example") = strOrgText
        tblCatTrack.Rows.Add(ndxThisRow)
      End If

      AddCatTrack = True

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddCatTrack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      AddCatTrack = False
    End Try
  End Function

  Public Function CatTrackHtml(strCategory As String) As String
    ' PURPOSE:  Show table of different Categories used in this corpus, structured by [type] and [chronological period]
    Dim contRefs() As DataRow
    Dim contPro() As DataRow = Nothing
    Dim tblPro As DataTable
    Dim strReport As String
    Dim strCurrentType As String = ""
    Dim strCurrentPeriod As String = ""
    Dim ixType As Integer
    Dim ixPeriod As Integer = 0
    Dim bRunningPeriodTable As Boolean = False

    Try
      ' Check if there is anything in the table
      If tblCatTrack Is Nothing Then Return ""
      If tblCatTrack.Rows.Count = 0 Then Return ""
      ' Read the 'Pronoun' table
      Select Case strCategory
        ' NP reports take their descriptions from the Pronoun settings table. Every other category
        ' uses the Category table.
        Case "NP"
          tblPro = tdlSettings.Tables("Pronoun")
        Case Else
          tblPro = tdlSettings.Tables("Category")
      End Select
      ' Get a list of all the possible settings that this text may be interested in
      contRefs = tblCatTrack.Select("", "Type ASC, Period ASC, Category ASC")
      ' Start the output string
      strReport = "<html>" & strHtmlHead & "<body><h1>" & vbCrLf & "Category report</h1><p>" & vbCrLf
      strReport = strReport & "(Last) file: " & IO.Path.GetFileNameWithoutExtension(strCurrentFile) & "<p>" & vbCrLf
      strReport = strReport & "Date: " & Format(Now(), "f") & "<p>" & vbCrLf
      ' Show all rows in table 'tblCatTrack' - grouped by Type
      For ixType = 0 To contRefs.Length - 1
        With contRefs(ixType)
          If strCurrentType <> .Item("Type") Then
            If bRunningPeriodTable Then
              strReport &= "</table></div><p>" & vbCrLf
              bRunningPeriodTable = False
            End If
            strCurrentType = .Item("Type")
            ' This counter numbers the type sections (1., 2., ...), not the periods.
            ixPeriod += 1
            strReport = strReport & "<p><h2>" & ixPeriod & ". " & strCurrentType & "</h2><br>" & vbCrLf
            ' Check if this gives rise to information from the 'Pronoun' table
            If tblPro IsNot Nothing Then
              contPro = tblPro.Select("Name='" & Replace(strCurrentType, "'", "''") & "'")
              If contPro.Length > 0 Then
                strReport &= contPro(0).Item("Descr") & "<br>" & vbCrLf
                If contPro(0).Item("Notes") & "" <> "" Then
                  strReport &= "<b>Note:</b><br>&nbsp'&nbsp;" & CStr(contPro(0).Item("Notes")).Replace(vbCrLf, "<br>") & "<br>" & vbCrLf
                End If
              End If
            End If
            ' When the settings table describes this type, its variants table is written and the
            ' first period table is opened here. The period is recorded so the check below does
            ' not open it a second time.
            If contPro IsNot Nothing AndAlso contPro.Length > 0 AndAlso Not bRunningPeriodTable Then
              ' Double check the types
              strReport &= "<table align='center'><tr><td>Period</td><td>Variants</td></tr>" & vbCrLf & _
                           "<tr><td>Old English</td><td>" & VernToEnglish(contPro(0).Item("OE").ToString) & "</td></tr>" & vbCrLf & _
                           "<tr><td>Middle English</td><td>" & VernToEnglish(contPro(0).Item("ME").ToString) & "</td></tr>" & vbCrLf & _
                           "<tr><td>early Modern English</td><td>" & VernToEnglish(contPro(0).Item("eModE").ToString) & "</td></tr>" & vbCrLf & _
                           "<tr><td>Modern British English</td><td>" & VernToEnglish(contPro(0).Item("MBE").ToString) & "</td></tr>" & vbCrLf & _
                           "</table>" & vbCrLf
              strCurrentPeriod = .Item("Period")
              strReport &= "<p>Period=" & strCurrentPeriod & "<br>" & vbCrLf
              strReport &= "Examples of this type and period:<br><div><table><tr><td><b>Category</b></td><td><b>Example</b></td></tr>" & vbCrLf
              bRunningPeriodTable = True
            End If
          End If
        End With
        ' Each change of period closes the open example table and starts a new one.
        If strCurrentPeriod <> contRefs(ixType).Item("Period") Then
          If bRunningPeriodTable Then
            strReport &= "</table></div>" & vbCrLf
            bRunningPeriodTable = False
          End If
          strCurrentPeriod = contRefs(ixType).Item("Period")
          strReport &= "<p>Period=" & strCurrentPeriod & "<br>" & vbCrLf
          If Not bRunningPeriodTable Then
            strReport &= "Examples of this type and period:<br><div><table><tr><td><b>Category</b></td><td><b>Example</b></td></tr>" & vbCrLf
            bRunningPeriodTable = True
          End If
        End If

        strReport &= "<tr><td>" & contRefs(ixType).Item("Category").ToString & "</td>" & _
                     "<td>" & contRefs(ixType).Item("Example").ToString & _
                              " [" & contRefs(ixType).Item("Location").ToString & "]" & _
                     "</td></tr>" & vbCrLf
      Next ixType
      If bRunningPeriodTable Then
        strReport &= "</table></div>" & vbCrLf
        bRunningPeriodTable = False
      End If
      strReport &= "</body></html>" & vbCrLf
      ' Return the result
      Return strReport

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/CatTrackHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Only the first row of dtrPro is read. strPeriod must be a column name: OE, ME, eModE or MBE.
  ''' </summary>
  Private Function VariantsHtml(ByRef dtrPro() As DataRow, ByVal strPeriod As String) As String
    ' PURPOSE:  Construct the <html> for a descriptoin of Variants in given [strPeriod]
    Dim strReport As String = ""
    Dim bRunning As Boolean = False
    Dim bShowOE As Boolean = False
    Dim bShowME As Boolean = False
    Dim bShowEMODE As Boolean = False

    Try
      If dtrPro Is Nothing Then
        ' No information found - indicate this in the report
        strReport &= "(No variant definitions for this type/period.)<br>" & vbCrLf
      ElseIf dtrPro(0)(strPeriod).ToString = "" Then
        strReport &= "(No variant definitions for this type/period.)<br>" & vbCrLf
      Else
        strReport &= "Variant definition:<br>" & _
                     "&nbsp;&nbsp;" & dtrPro(0)(strPeriod) & "<br>" & vbCrLf
        ' Add information on how this is derived from earlier periods
        Select Case strPeriod
          Case "OE"
            ' Nothing earlier to show
          Case "ME"
            bShowOE = True
          Case "eModE"
            bShowOE = True
            bShowME = True
          Case "MBE"
            bShowOE = True
            bShowME = True
            bShowEMODE = True
        End Select
        ' Do we need to show OE?
        If bShowOE AndAlso dtrPro(0)("OE").ToString <> "" Then
          strReport &= "&nbsp;&nbsp;OE: " & dtrPro(0)("OE") & "&nbsp;"
          bRunning = True
        End If
        ' Do we need to show ME?
        If bShowME AndAlso dtrPro(0)("ME").ToString <> "" Then
          strReport &= "&nbsp;&nbsp;ME: " & dtrPro(0)("ME") & "&nbsp;"
          bRunning = True
        End If
        ' Do we need to show eModE?
        If bShowEMODE AndAlso dtrPro(0)("eModE").ToString <> "" Then
          strReport &= "&nbsp;&nbsp;eModE: " & dtrPro(0)("eModE") & "&nbsp;"
          bRunning = True
        End If
        ' End off
        If bRunning Then
          strReport &= "<br>" & vbCrLf
        End If
      End If

      Return strReport

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/VariantsHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' =================== Exported routines ==================================
  Public Sub InitMissing()
    ' (Re-)initialise the tracking table on missing prounouns

    Try
      colMissing.Clear()

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/InitMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
  Public Function HasMissing() As Boolean
    ' Check current number of categories in collection

    Try
      HasMissing = colMissing.Count > 0

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/HasMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Function
  Private Sub AddMissing(ByVal strPro As String, ByVal strType As String, ByVal strPeriod As String, ByRef ndxThis As XmlNode)
    ' Add this category to the collection
    ' NOTE: each cat+type+period occurrence is only found ONCE.
    ' NOTE: also the example is ONCE
    '   Purpose: add a new missing category to the list
    '             This only occurs when a missing category is encountered
    '   Variables:   strKey:    unique key for this error...
    '                             the Category name, Type name, Period name
    '                strExample: text to be found there + type + period name

    ' Initialisations
    Dim strOrgLoc As String = ""    ' Location of the specific category
    Dim strKey As String            ' Unique key
    Dim strExample As String        ' Text to be found there

    Try
      ' Construct the unique key
      strKey = strPro & ";" & strType & ";" & strPeriod
      ' Get the text and the location of the CURRENT category
      strExample = GetOrgText(ndxThis, strOrgLoc)
      ' Add the example to the collection
      colMissing.AddUnique(strKey, strExample & " [" & strOrgLoc & "]")

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub
  Public Function MissingHtml(ByVal strCategory As String) As String
    '   Purpose: show the collection as an HTML table; including a mini-map for co-indexation
    '   Variables:   strKey:    unique key for this error...
    '                             the Category name, Type name, Period name

    ' Initialisations
    Dim strReport As String
    Dim arKeyElements() As String
    Dim ixRow As Integer
    Dim ixCol As Integer

    Try
      ' Start off
      strReport = "<html>" & strHtmlHead & "<body>" & vbCrLf
      strReport &= "Report of missing " & strCategory & "s<p>" & vbCrLf
      strReport &= "(Last) file: " & IO.Path.GetFileNameWithoutExtension(strCurrentFile) & "<p>" & vbCrLf
      strReport &= "Date: " & Format(Now(), "f") & "<p>" & vbCrLf
      strReport &= "<div><table><tr><td>#</td><td>" & strCategory & "</td><td>Type</td><td>Period</td><td>Example</td></tr>" & vbCrLf
      ' Walk the collection
      For ixRow = 0 To colMissing.Count - 1
        strReport &= "<tr><td>" & ixRow + 1 & "</td>"
        ' Split key into <td> elements: [0]="category",[1]="type",[2]="period"
        arKeyElements = Split(colMissing(ixRow), ";", , vbBinaryCompare)
        For ixCol = 0 To UBound(arKeyElements, 1)
          strReport &= "<td>" & arKeyElements(ixCol) & "</td>"
        Next ixCol
        ' Add the <td> element for the example string
        strReport &= "<td>" & colMissing.Exmp(ixRow) & "</td>"
        ' Finish off this row
        strReport &= "</tr>" & vbCrLf
      Next ixRow
      ' Make sure the table is closed
      strReport &= "</table></div></body></html>" & vbCrLf
      ' Return result
      Return strReport

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddMissing error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  Public Function AddPeriod(ByVal strFile As String, ByVal strPeriod As String) As Boolean
    ' PURPOSE: Store information on the chronological period for [strFile]
    '          The information is given by the user
    '          because we cannot parse XML that is not well-formed.
    Dim strText As String
    Dim strFileTitle As String
    Dim intPeriod As Integer
    Dim ndxRows() As DataRow
    Dim rowPeriod As DataRow
    Dim rowFile As DataRow

    Try

      ' checks
      If strFile = "" OrElse strPeriod = "" Then Return False

      ' strFile is either an existing full path, whose title is its lower-cased file name, or a
      ' bare name without "\" that stands for the currently loaded file. A path that does not
      ' exist returns False.
      If IO.File.Exists(strFile) Then
        ' Read the XML file (other than for the current file)
        strFileTitle = LCase(IO.Path.GetFileNameWithoutExtension(strFile))
      ElseIf InStr(strFile, "\") = 0 Then
        ' Read the currently loaded file
        strFileTitle = strFile
        strFile = strCurrentFile
        If strFile <> "" AndAlso IO.File.Exists(strFile) Then
          ' Fine - this is what we want: prepare to read this file
        Else
          Return False
        End If
      Else
        Return False
      End If

      ' Read the XML file to derive some information
      strText = "Add period: reading xml file " & strFileTitle & " to derive information..."
      Status(strText, -1)
      ' Make sure that the table with period information is loaded
      If tblPeriod Is Nothing OrElse tblPeriodFile Is Nothing Then
        tblPeriod = tdlPeriods.Tables("Period")
        tblPeriodFile = tdlPeriods.Tables("PeriodFile")
      End If
      ' Get information on [strPeriod]
      ndxRows = tblPeriod.Select("Name='" & Replace(strPeriod, "'", "''") & "'")
      ' The period name must already exist in the Period table; it is not created here.
      If ndxRows.Length = 0 Then Return False
      rowPeriod = ndxRows(0)
      intPeriod = rowPeriod.Item("PeriodId")
      ' Check if [strFile] exists
      ndxRows = tblPeriodFile.Select("Name='" & strFileTitle.Replace("'", "''") & "'")
      ' A file that already has a row is left unchanged and True is returned. An earlier period
      ' assignment is never overwritten here.
      If ndxRows.Length = 0 Then
        ' Read xml file [strFile]
        If Not ReadXmlDoc(strFile, pdxFile, "") Then Return False
        ' Add new row
        rowFile = tblPeriodFile.NewRow
        rowFile.Item("Name") = strFileTitle
        ' Calculate natural identification of file by means of textID
        rowFile.Item("Search") = pdxFile.SelectSingleNode("//forest[string-length(@TextId)>0]").Attributes("TextId").Value
        ' Counts of main clauses (IP-MAT) and subordinate clauses (IP-SUB) in the whole file.
        rowFile.Item("IPmat") = pdxFile.SelectNodes("//eTree[starts-with(@Label,'IP-MAT')]").Count
        rowFile.Item("IPsub") = pdxFile.SelectNodes("//eTree[starts-with(@Label,'IP-SUB')]").Count
        rowFile.Item("PeriodId") = intPeriod
        rowFile.Item("FileId") = GetUniqueId(tblPeriodFile, "FileId")
        rowFile.SetParentRow(rowPeriod)
        tblPeriodFile.Rows.Add(rowFile)
        ' Writing all of this to the period file
        tdlPeriods.WriteXml(strPeriodFile)
        strText = "Saved new period information to " & strPeriodFile
        Status(strText, -1)
      End If

      AddPeriod = True

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AddPeriod error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      AddPeriod = False
    End Try
  End Function
  Public Function AskUserPeriod(ByVal strFile As String, ByRef strPeriod As String) As Boolean
    ' PURPOSE: Ask the user which period belongs to the [strFile]

    Try
      ' Get information from the user
      With frmPeriod
        .FileName = strFile
        Select Case .ShowDialog()
          ' Both OK and Yes are accepted as confirmation.
          Case DialogResult.OK, DialogResult.Yes
            strPeriod = .Period
            ' strPeriod has already been set even when storing it fails. In that case the function
            ' returns its default, False.
            If Not AddPeriod(strFile, strPeriod) Then Exit Function
          Case Else
            Return False
        End Select
      End With

      ' Return results
      Return True

    Catch ex As Exception
      ' Some error occurred
      HandleErr("modAdapt/AskUserPeriod error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function
End Module

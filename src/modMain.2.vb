Imports System.IO
Imports System.Xml

Partial Module modMain
  ' ==========================================================================================
  '

  ' Global XML data.

  ' ==========================================================================================
  '   Constants and structures

  ' Namespace of the treebank extensions
  Public Const TREEBANK_EXTENSIONS As String = "http://www.university.example/letteren/xpath/tb"

  ' Categories

  ' Periods

  ' Internal id generation for <eTree> elements





  ' An interrupt may be caused by reading an intermediate or other file

  ' Period names

  ' ==========================================================================================
  ' Name:     MakeFeatDict
  ' Goal:     Add a feature to the dictionary
  ' History:
  '           5/09/2013  Created
  '
  ' ==========================================================================================
  Function MakeFeatDict(ByVal strCategory As String, Optional ByVal strFile As String = "") As Boolean
    Dim strVern As String = ""
    Dim strText As String = ""
    Dim strDelim As String = ""
    Try
      'Initialize the dictionary
      If FeatDictInit(True) = False Then Return False

      Select Case strCategory
        Case CAT_NP
        Case CAT_VB, CAT_VBTYPE
          ' Check if we have any parameters
          If strFile = "" Then Return False

          ' Open the file
          If File.Exists(strFile) = False Then Return False
          ' Try reading the contents of the file
          strText = File.ReadAllText(strFile)
          ' Divide into lines
          strDelim = GetDelim(strText, {vbCrLf, vbCr, vbLf})
          Dim arLines() As String = Split(strText, strDelim)
          ' Try reading the lines from the loaded file into a table
          Dim arItem() As String
          Dim iFill As Integer
          Dim i As Integer
          For i = 0 To arLines.Length - 1
            If arLines(i) <> "" Then
              ' Divide into items
              If InStr(arLines(i), ";") > 0 Then
                arItem = Split(arLines(i), ";")
              Else
                arItem = Split(arLines(i), vbTab)
              End If
              ' Lines with four or more fields are skipped without error.
              Select Case arItem.Length
                ' The fields are vern, source number and type. For VbType the middle field is
                ' stored in Seek; for Verb it is dropped. For example, "gan;12;motion" gives Vern
                ' "gan", Seek "12" and Type "motion".
                Case 3 ' vern, bare and seek version are identical
                  If AddFeatDict(strCategory, arItem(2), strCurrentPeriod, arItem(0), arItem(1)) = False Then Return False
                Case 2 ' vern and bare
                  If AddFeatDict(strCategory, arItem(1), strCurrentPeriod, arItem(0), "") = False Then Return False
                Case 1
                  ' A single-field line is the vern itself, stored with type "unacc".
                  If AddFeatDict(strCategory, "unacc", strCurrentPeriod, arLines(i), "") = False Then Return False
              End Select
            End If
          Next i
        Case CAT_PNORM
          ' Check if we have any parameters
          If strFile = "" Then Return False

          ' Open the file
          If File.Exists(strFile) = False Then Return False
          ' Try reading the contents of the file
          strText = File.ReadAllText(strFile)
          ' Divide into lines
          strDelim = GetDelim(strText, {vbCrLf, vbCr, vbLf})
          Dim arLines() As String = Split(strText, strDelim)
          ' Try reading the lines from the loaded file into a table
          Dim arItem() As String
          Dim i As Integer
          For i = 0 To arLines.Length - 1
            ' Blank lines give one field and are skipped, like any line without exactly two
            ' fields. Tabs are not accepted as separators here.
            arItem = Split(arLines(i), ";")
            ' Ignore all lines that do not start with the vernacular form
            If arItem.Length = 2 Then
              If AddFeatDict(strCategory, arItem(1), strCurrentPeriod, arItem(0)) = False Then Return False

            End If
          Next i
        Case CAT_ADV
          ' Iterate through adverb categories
          Dim arSelect() As DataRow = tdlSettings.Tables("Category").Select("Name LIKE 'Adv-*'", "Type ASC")
          Dim arItem() As String
          Dim i As Integer
          Dim j As Integer, k As Integer
          For i = 0 To arSelect.Length - 1
            With arSelect(i)
              strVern = .Item("Type")
              ' Walk through list of possible periods
              For j = 0 To UBound(arPeriod)
                ' Access the period and split it
                If .Item(arPeriod(j)).ToString <> "" Then
                  ' A cell holds "|"-separated verns. Each is stored with the row's Type under
                  ' that period, not under strCurrentPeriod.
                  arItem = Split(.Item(arPeriod(j)), "|")
                  ' Walk through block of values throughout the period
                  For k = 0 To UBound(arItem)
                    If AddFeatDict(strCategory, strVern, arPeriod(j), arItem(k)) = False Then Return False
                  Next k
                End If
              Next j
            End With
          Next i
      End Select

      ' Return positively
      MakeFeatDict = True
    Catch ex As Exception
      HandleErr("modMain/MakeFeatDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      MakeFeatDict = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     GetFeatLike
  ' Goal:     Get all the features in the dictionary that are like the parameter
  ' Return:   String of linefeed-separated values in the form "vern - type (period)"
  ' History:
  '           6/3/2014  Created
  '           3/8/2014  Make sure that the result contains the period too!
  '
  ' ==========================================================================================
  Function GetFeatLike(ByVal strCategory As String, ByVal strWord As String) As String
    Dim strText As String = ""
    Dim strBare As String = ""
    Dim strSeek As String = ""
    Try
      ' Validate
      If tblFeatDict Is Nothing Then Return "" ' The dictionary has not yet been loaded

      ' Normalize the word that comes in
      If BareAndSeek(strWord, strBare, strSeek) = False Then Return False
      ' Get all the matching rows
      Dim arRows() As DataRow = tblFeatDict.Select("Seek LIKE '" & strSeek.Replace("'", "''") & "'", "Bare ASC")
      Dim i As Integer
      For i = 0 To arRows.Length - 1
        With arRows(i)
          strText &= .Item("Vern") & " - " & .Item("Type") & " (" & .Item("Period") & ")" & vbCrLf
        End With
      Next i
      ' A placeholder line is returned when nothing matches. An empty result therefore means the
      ' dictionary is not loaded or an error occurred.
      If strText = "" Then strText = "(Found no like terms)" & vbCrLf

      ' Return positively
      GetFeatLike = strText
    Catch ex As Exception
      HandleErr("modMain/GetFeatLike error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      GetFeatLike = ""
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     GetFeatEntry
  ' Goal:     Check if a word has an entry with this type
  ' Return:   String of found type
  ' History:
  '           24/11/2013  Created
  '           05/06/2014  Work with strSrcNum
  '
  ' ==========================================================================================
  Function GetFeatEntry(ByVal strCategory As String, ByVal strWord As String, Optional ByVal strSrcNum As String = "") As String
    Dim strText As String = ""
    Try
      ' Validate
      If tblFeatDict Is Nothing Then Return "" ' The dictionary has not yet been loaded

      Dim arRows() As DataRow
      Select Case strCategory
        Case CAT_VB
          ' Try finding the vernacular in the dictionary
          arRows = tblFeatDict.Select("Vern = '" & strWord.Replace("'", "''") & "'")
          If arRows.Length = 0 Then
            strText = "other"
          Else
            strText = "unacc"
          End If
        Case CAT_VBTYPE
          If strSrcNum = "" Then
            arRows = tblFeatDict.Select("Vern = '" & strWord.Replace("'", "''") & "'")
          Else
            ' Seek holds the source number for VbType rows read with three fields, so this narrows
            ' the lookup to the entry of that source.
            arRows = tblFeatDict.Select("Vern = '" & strWord.Replace("'", "''") & "' AND Seek='" & strSrcNum.Replace("'", "''") & "'")
          End If
          If arRows.Length > 0 Then
            ' With several matches, the first row returned by Select is used. Categories not
            ' listed here give "".
            strText = arRows(0).Item("Type").ToString
          End If
        Case CAT_PNORM
          arRows = tblFeatDict.Select("Vern = '" & strWord.Replace("'", "''") & "'")
          If arRows.Length > 0 Then
            strText = arRows(0).Item("Type").ToString
          End If
      End Select

      ' Return positively
      GetFeatEntry = strText
    Catch ex As Exception
      HandleErr("modMain/GetFeatEntry error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      GetFeatEntry = ""
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     BareAndSeek
  ' Goal:     Produce bare and seek version of the text
  ' History:
  '           06/02/2014  Created
  '
  ' ==========================================================================================
  Private Function BareAndSeek(ByVal strVern As String, ByRef strBare As String, _
                               ByRef strSeek As String) As Boolean
    ' Characters that are only internally used here
    Dim VOCALS() As String = {"+", "a", "e", "i", "y", "u", "o"}
    Dim i As Integer

    Try
      ' Our bare entry has no references the object and no translations of
      ' sic keyword. They may have the nasal superscript and also the
      ' homorganic pseudo-syllabic nasal. So we have to remove these three
      ' characters to the bare entry. Please note that this operation is done
      ' after all characters have been standardized
      strBare = strVern.Replace("$", "")
      strBare = strBare.Replace("*", "")
      strBare = strBare.Replace("-", "")

      ' And our seek entry is the lowercased bare entry from which we also remove
      ' the vocalics and the pluses
      strSeek = LCase(strBare)
      For i = 0 To UBound(VOCALS)
        strSeek = strSeek.Replace(VOCALS(i), "")
      Next i
      ' Replace
      strSeek = strSeek.Replace("t", "d")
      strSeek = strSeek.Replace("hr", "r")

      ' Return positively
      BareAndSeek = True
    Catch ex As Exception
      HandleErr("modMain/BareAndSeek error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      BareAndSeek = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     AddFeatDict
  ' Purpose:  Add a dictionary entry
  ' History:
  '           09/11/2013  Created
  '
  ' ==========================================================================================
  Function AddFeatDict(ByVal strCategory As String, ByVal strType As String, _
                       ByVal strPeriod As String, ByVal strVern As String, _
                       Optional ByVal strSrcNum As String = "") As Boolean

    Dim strBare As String = ""
    Dim strSeek As String = ""
    Dim strSql As String

    Try
      ' Initialize the dictionary
      If FeatDictInit(False) = False Then Return False

      Select Case strCategory
        ' NP and unknown categories add nothing and still return True.
        Case CAT_NP
        Case CAT_VB
          ' Values are positional: vern, bare, seek, period, category, type. Non-adverb entries
          ' use the vern unchanged as bare and seek.
          tblFeatDict.Rows.Add(strVern, strVern, strVern, strPeriod, strCategory, strType)
        Case CAT_VBTYPE
          If strSrcNum = "" Then
            tblFeatDict.Rows.Add(strVern, strVern, strVern, strPeriod, strCategory, strType)
          Else
            tblFeatDict.Rows.Add(strVern, strVern, strSrcNum, strPeriod, strCategory, strType)
          End If
        Case CAT_PNORM
          tblFeatDict.Rows.Add(strVern, strVern, strVern, strPeriod, strCategory, strType)
        Case CAT_ADV
          If BareAndSeek(strVern, strBare, strSeek) = False Then Return False
          ' Write into the dictionary
          tblFeatDict.Rows.Add(strVern, strBare, strSeek, strPeriod, strCategory, strType)
        Case Else
          ' undefined action
      End Select
      ' Return positively
      AddFeatDict = True
    Catch ex As Exception
      HandleErr("modMain/AddFeatDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      AddFeatDict = False
    End Try
  End Function

  ' ==========================================================================================
  '   ADDING TRANSLATION INFORMATION
  ' ==========================================================================================

  ' ==========================================================================================
  ' Name:     ReadTranslation
  ' Goal:     Reading translation procedure
  ' History:
  '           13/05/11 Created
  ' Usage   : modMain.ReadTranslation(pdxTransFile)
  ' ==========================================================================================
  Function ReadTranslation(ByVal strFile As String) As Boolean
    Dim xdThis As New Xml.XmlDocument

    ' The result is True even when the file cannot be read or the translations cannot be
    ' processed. Only an exception gives False.
    Try

      ' Give a status message
      Status("Reading translation information...")

      ' Read the translation file
      If ReadXmlDoc(strFile, xdThis) Then
        ' Make sure the translations are observable (and writable)
        If DoTransRead(xdThis) Then
          ShowTranslation(True)
        End If
      End If
      xdThis = Nothing
      ' Return positively
      ReadTranslation = True
    Catch ex As Exception
      HandleErr("modMain/ReadTranslation error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ReadTranslation = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:                 TryReadPeriods
  ' Goal:                 Try to read the period information
  ' Status:               Functional
  ' History:
  '                       8/24/2017 Created
  ' ==========================================================================================
  Sub TryReadPeriods()
    Try
      If strPeriodFile <> "" Then
        ' Check if the file is there
        If File.Exists(strPeriodFile) Then
          '(1) Initialize the structure holding the periods
          Status("Reading period definitions...")
          '(2) Use the schema and the file to fill the structure
          If ReadDataset(strSchemaPer, strPeriodFile, tdlPeriods) = False Then _
            Logging("Unable to read valid dataset from Period Definitions file " & strPeriodFile)
          ' "Ready" is shown even after a failed read, which is only logged.
          Status("Ready")
        Else
          Logging("Period definition file not found: " & strPeriodFile)
        End If
      Else
        Logging("No period definition file has been specified")
      End If
    Catch ex As Exception
      HandleErr("modMain/TryReadPeriods error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ==========================================================================================
  '   CHD MAIN
  ' ==========================================================================================

  ' ==========================================================================================
  ' Name:     DoMainInit
  ' Goal:     Does initializations for this program
  ' Status:       Functional
  ' History:
  '           01/07/2020  Created
  ' ==========================================================================================
  Function DoMainInit() As Boolean
    ' conTb must already exist here, otherwise this returns False. The "tb" prefix is needed for
    ' XPath that uses the treebank extensions.
    Try
      ' Add the treebank extensions namespace to prefix `tb`
      conTb.AddNamespace("tb", TREEBANK_EXTENSIONS)

      ' Return positively
      DoMainInit = True
    Catch ex As Exception
      HandleErr("modMain/DoMainInit error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      DoMainInit = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:         Logging
  ' Goal:         Show string in log window
  ' History:
  ' 09/09/10      Adapted
  '
  ' ==========================================================================================
  Sub Logging(ByVal strIn As String, Optional ByVal bDoStatus As Boolean = True)
    Try
      Dim rtb As RichTextBox = frmMain.tbGenLog
      With rtb
        ' Add the string and a linefeed
        .AppendText(strIn & vbCrLf)
        ' End edit and scroll
        .SelectionStart = .TextLength
        .ScrollToCaret()
      End With
      ' The same text is also shown in the status bar unless bDoStatus is False.
      If bDoStatus Then Status(strIn)
    Catch ex As Exception
      HandleErr("modMain/Logging error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ==========================================================================================
  ' Name:     LoadOneFile
  ' Goal:     Try to open the intended file
  ' Status:   Incomplete
  ' History:
  '           03/09/2012 Leaving it initially functional to open Cesar files
  '           01/07/2020 Created stub so that the program compiles correctly
  '           05/01/2021 Rewrote to use XmlFileType
  ' ==========================================================================================
  Function LoadOneFile(ByVal strFile As String) As Boolean
    Dim strType As String ' Type of file we are opening
    Try
      ' Check the type of XML this is
      strType = XmlFileType(strFile)
      ' Adapt according to the file type
      Select Case strType
        ' Only TEI files are loaded. Other types return False before the recent list is touched.
        Case "TEI"
          ' Open the file
          frmMain.LoadPsdx(strFile, True, 0)
          ' Log this action in the TryAppendLog() procedure
          TryAppendLog("psdx", strFile)
        Case "CrpOview"
          ' Open the corpus database
          Status("Use Corpus/Load to open a corpus results database")
          Return False
        Case Else
          Status("Unknown file type")
          Return False
      End Select
      ' Set this as the most recently read file
      If SetRecent(strFile) = False Then Return False
      ' Adapt the items recently read
      frmMain.CheckRecent()

      ' Return positively
      Return True
    Catch ex As Exception
      HandleErr("frmMain/LoadOneFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     SetRecent
  ' Goal:     Set the most recent psdx files
  ' History:
  '           7/9/2020    Created
  '
  ' ==========================================================================================
  Function SetRecent(ByVal strFile As String) As Boolean
    Dim strName As String   ' Name of the file
    Dim intRecent As Integer    ' has this been one of the recently read files?
    Dim i As Integer
    Try
      ' Do we already have this one?
      intRecent = GetRecentNumber(strFile)
      ' Show what number we get
      If intRecent > 0 Then
        ' We do have this one already
        ' Move all from there to lower down
        For i = intRecent To 2 Step -1
          ' Get the one above
          SetTableSetting(tdlSettings, "Recent" & i, GetTableSetting(tdlSettings, "Recent" & (i - 1), ""))
          XmlSaveSettings(strSetFile)
        Next i
      Else
        ' We do *not* have this one already
        ' Shift 4 downto 1
        For i = 5 To 2 Step -1
          ' Get the one above
          SetTableSetting(tdlSettings, "Recent" & i, GetTableSetting(tdlSettings, "Recent" & (i - 1), ""))
        Next i
        XmlSaveSettings(strSetFile)
      End If
      ' Replace 1
      If strCurrentFile <> GetTableSetting(tdlSettings, "Recent1", "") Then
        SetTableSetting(tdlSettings, "Recent1", strCurrentFile)
        XmlSaveSettings(strSetFile)
      End If
      ' Return positively
      SetRecent = True
    Catch ex As Exception
      HandleErr("modMain/SetRecent error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      SetRecent = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     GetRecentNumber
  ' Goal:     Get the number of a file in the list of recent entries [1-5]
  '           If the file occurs, return: [1-5]; if the file does not occur, return -1
  ' History:
  '           7/9/2020    Created
  '
  ' ==========================================================================================
  Private Function GetRecentNumber(ByVal strFile As String) As Integer
    Dim i As Integer    ' counter
    Try
      ' Walk through all the values
      For i = 1 To 5
        If strFile = GetTableSetting(tdlSettings, "Recent" & i, "") Then Return i
      Next i
      ' Is not there
      Return -1
    Catch ex As Exception
      HandleErr("modMain/GetRecentNumber error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     GetCrpRecNumber
  ' Goal:     Get the number of a file in the list of recent corpus files [1-5]
  '           If the file sought occurs, return: [1-5]; if the file does not occur, return -1
  ' History:
  '           30/8/2023  Adapted from GetRecentNumber
  '
  ' ==========================================================================================
  Public Function GetCrpRecNumber(ByVal strFile As String) As Integer
    Dim i As Integer    ' counter
    Try
      ' Walk through all the values
      For i = 1 To 5
        ' This uses the same scheme as GetRecentNumber, on keys "CorpusRecent1" to
        ' "CorpusRecent5".
        If strFile = GetTableSetting(tdlSettings, "CorpusRecent" & i, "") Then Return i
      Next i
      ' Is not there
      Return -1
    Catch ex As Exception
      HandleErr("modMain/GetCrpRecNumber error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  ' ==========================================================================================
  ' Name:         ShowPsdx
  ' Goal:         Show the contents of the CES TreeBank
  ' History:
  ' 09/09/10      Adapted
  '
  ' ==========================================================================================
  Function ShowPsdx(ByRef rtbThis As System.Windows.Forms.RichTextBox, ByRef bChanged As Boolean) As Boolean
    Dim collTrans As New StringColl

    Try
      ' Initialize current file
      If InitCurrentFile() = False Then
        ' The box is made visible again on every failure path.
        rtbThis.Visible = True
        Return False
      End If

      ' Make sure there are sections
      If HasStartSection() = False Then
        ' Heading-based sections are tried first, and section <0> is added only when that fails.
        If AutoAddSections() Then
          Logging("Automatically made sections based on <heading> entries.")
        ElseIf AddStartSection() Then
          Logging("There were no sections, so I added section <0>")
        End If
        bChanged = True
      End If
      ' Sections are recomputed on every call, including right after they were added.
      SectionCalculate()

      ' Return positively
      ShowPsdx = True
    Catch ex As Exception
      HandleErr("modMain/ShowPsdx error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      rtbThis.Visible = True
      ShowPsdx = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:             InitCurrentFile
  ' Goal:             Initialize the current file
  ' History:
  ' 09/09/10          Adapted to VB
  '
  ' ==========================================================================================
  Function InitCurrentFile() As Boolean
    Try
      ' Get the <forest> elements
      pdxList = pdxCurrentFile.SelectNodes("./descendant::forest")
      If pdxList Is Nothing Then
        MsgBox("Could not derive data...")
        Return False
      End If

      If pdxList.Count = 0 Then
        MsgBox("The file you are trying to load does not contain <forest> elements")
        ' Only an empty forest list sets bInterrupt here. A missing @Id sets it inside
        ' StartIdCalculate.
        bInterrupt = True
        Return False
      End If

      ' Calculate and fix starting id's
      If StartIdCalculate() = False Then Return False

      ' Return positively
      InitCurrentFile = True
    Catch ex As Exception
      HandleErr("modMain/InitCurrentFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      InitCurrentFile = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     InitEtreeId
  ' Goal:     Calculate a new Etree-id for an <eTree> element
  ' History:
  ' 05/01/12  Adapted from VB code MARItransCES.clsTb
  '
  ' ==========================================================================================
  Function InitEtreeId() As Boolean
    Dim intId As Integer      ' Available integer

  End Function

  ' ==========================================================================================
  ' Name:     StartIdCalculate
  ' Goal:     Calculate and fix the starting Id's
  ' History:
  '           8/31/2012 Check @Id values
  '
  ' ==========================================================================================
  Private Function StartIdCalculate() As Boolean
    Dim f As Integer        ' Index on forest
    Dim e As Integer        ' Index on eTree
    Dim intId As Integer    ' Current <eTree> @Id
    Dim intPrev As Integer  ' Previous <eTree> @Id
    Dim arNodes As XmlNodeList    ' List of child nodes of <forest>
    Dim xnThis As XmlNode         ' Working node
    Dim iPercent As Integer

    Try
      ' Initialize array
      ReDim arLeftId(pdxList.Count - 1)

      ' Set default
      intPrev = -1
      intMaxEtreeId = 0

      ' Loop through all <forest> elements
      For f = 0 To pdxList.Count - 1
        ' Calculate percentage
        iPercent = (f + 1) * 100 \ pdxList.Count
        Status("Checking " & iPercent & "%", iPercent)
        ' Start calculations
        If f = 0 Then
          arLeftId(0) = -1
        Else
          ' A forest without <eTree> descendants keeps the previous forest's value. Before any
          ' <eTree> the value is -1.
          arLeftId(f) = arLeftId(f - 1)
        End If
        ' Access all the <eTree> child items
        arNodes = pdxList(f).SelectNodes(".//eTree")
        ' Iterate over all the Etree elements
        If arNodes.Count > 0 Then
          For e = 0 To arNodes.Count - 1
            ' Access element
            xnThis = arNodes(e)
            If (xnThis.Attributes("Id") Is Nothing) Then
              ' Log error and return
              MsgBox("The PSDX code is not correct: every <eTree> should have an @Id field")
              Status(" Interrupted!!")
              bInterrupt = True
              Return False
            End If
            ' Access the @Id under xn == eTree element
            intId = CInt(xnThis.Attributes("Id").Value)
            ' Check what the maximum Etree ID is
            If intId > intMaxEtreeId Then intMaxEtreeId = intId
            ' Check the @Id of the <eTree> element
            If intPrev = -1 Then
              ' The first <eTree> should have an @Id = 1
              If intId <> 1 Then
                intId = 1
                xnThis.Attributes("Id").Value = intId
                frmMain.SetDirty(True)
              End If
            ElseIf intId <> intPrev + 1 Then
              intId = intPrev + 1
              xnThis.Attributes("Id").Value = intId
              frmMain.SetDirty(True)
            End If
            intPrev = intId
          Next e
          ' Put the first Id in the array
          xnThis = arNodes(0)
          ' The Id is read back after renumbering, so the array holds the corrected first Id of
          ' this forest.
          intId = CInt(xnThis.Attributes("Id").Value)
          arLeftId(f) = intId
        End If
      Next f
      ' Return positively
      StartIdCalculate = True
    Catch ex As Exception
      HandleErr("modMain/StartIdCalculate error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      StartIdCalculate = False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:         SectionsLoad
  ' Goal:         Load sections into the listbox
  ' Note:         VOID pdxSection must be available
  ' History:
  ' 17/03/13  Adapted
  '
  ' ==========================================================================================
  Sub SectionsLoad(ByRef lboThis As System.Windows.Forms.ListBox)
    Dim strThis As String  ' section that we are displaying
    Dim iThis As Integer    ' Index on sections
    Dim iCount As Integer   ' Number of sections
    Try

      ' Validate
      If lboThis Is Nothing Then Exit Sub

      ' Calculate number of sections
      iCount = pdxSection.Count

      ' Empty dropdown listboxes
      lboThis.Items.Clear()

      ' Put new items in dropdown listboxes
      For iThis = 0 To iCount - 1
        ' Every section node needs a Location attribute, otherwise filling stops with an error.
        ' Numbers shown are 1-based. With no sections, selecting index 0 throws and is reported
        ' through HandleErr.
        strThis = CStr(iThis + 1) & ": [" & pdxSection(iThis).Attributes("Location").Value & _
                                           "] " & ForestText(pdxSection(iThis), "org")
        lboThis.Items.Add(strThis)
      Next iThis
      ' Set first element
      lboThis.SelectedIndex = 0
    Catch ex As Exception
      HandleErr("modMain/SectionsLoad error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub


  ' ==========================================================================================
  ' Name:     ShowTranslation
  ' Goal:     Show the information as contained in the translation database as HTML text
  ' History:
  '           28/07/11
  '
  ' ==========================================================================================
  Function ShowTranslation(ByVal bShowHtml As Boolean) As Boolean
    Dim intLine As Integer   ' Number of the *Rtf* line to show (zero-based)

    ' The translation window is moved to the line even when no HTML is built.
    Try
      ' IS there anything to show at all?
      If pdxList.Count = 0 Then Return False

      ' Get the current rtf line number we are in
      intLine = GetEdtLine()

      ' Go to the location in the translation [wbTrans] window
      frmMain.GotoTransLine(intLine)

      ' Is HTML display needed?
      If bShowHtml Then
        Dim strHtml As String
        ' Create report
        strHtml = GetTransHtml(frmMain.mnuTransSection.Checked, intLine)
        ' Pass on the synthesized HTML string
        frmMain.wbReport.DocumentText = strHtml
      End If
      ' Return positively
      ShowTranslation = True
    Catch ex As Exception
      HandleErr("modMain/ShowTranslation error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ShowTranslation = False
    End Try
  End Function

End Module

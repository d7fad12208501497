Imports System.IO
Imports System.Text.RegularExpressions

Module modUtil
  ' ==========================================================================================
  ' Name:     modUtil
  ' Goal:     Error reports, settings access, the documents folder, table and list helpers
  ' ==========================================================================================
  Public strSetFile As String = ""  ' The user's settings file (in the documents folder)
  Public Const SETTINGS_FILE As String = "CesaxSettings.xml"   ' Name of the user's settings file
  Public Const SETTINGS_DEFAULT As String = "CesaxDefault.xml" ' The default settings, beside the program
  Public Const SETTINGS_SCHEMA As String = "CesaxSettings.xsd" ' Schema of both
  Friend strDocDir As String = ""   ' The documents folder, once GetDocDir has found it
  Private colProfile As New Dictionary(Of String, Stopwatch)

  ' ------------------------------------------------------------------------------------
  ' Name:   HandleErr
  ' Goal:   Report an error in the log window and the status bar (and on standard error)
  ' ------------------------------------------------------------------------------------
  Public Sub HandleErr(ByVal strMsg As String)
    Console.Error.WriteLine(strMsg)
    Try
      frmMain.tbGenLog.AppendText(strMsg & vbCrLf)
      frmMain.tslStatus.Text = "Error: " & Split(strMsg, vbCrLf)(0)
    Catch ex As Exception
    End Try
  End Sub
  Public Sub HandleErr(ByVal strMsg As String, ByVal ex As Exception)
    HandleErr(strMsg & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   GetDocDir
  ' Goal:   The program's folder in the user's documents (made when missing), without "\"
  ' ------------------------------------------------------------------------------------
  Public Function GetDocDir() As String
    If (strDocDir = "") Then strDocDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Cesax")
    If (Not Directory.Exists(strDocDir)) Then Directory.CreateDirectory(strDocDir)
    Return strDocDir
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   InitSettings
  ' Goal:   At start-up: find the settings file in the documents folder, or make it from the
  '           default settings (whose period file lies beside the program), read it and the
  '           default (shadow) settings, and check them
  ' ------------------------------------------------------------------------------------
  Public Function InitSettings() As Boolean
    Dim strPeriod As String

    Try
      strSetFile = GetDocDir() & "\" & SETTINGS_FILE
      If (Not File.Exists(strSetFile)) Then
        If (Not ReadDataset(SETTINGS_SCHEMA, SETTINGS_DEFAULT, tdlSettings)) Then Return False
        strPeriod = GetTableSetting(tdlSettings, "PeriodDefinition", "")
        If (strPeriod <> "") AndAlso (Not Path.IsPathRooted(strPeriod)) Then
          SetTableSetting(tdlSettings, "PeriodDefinition", SchemaPath(strPeriod))
        End If
        If (Not XmlSaveSettings(strSetFile)) Then Return False
      End If
      If (Not ReadDataset(SETTINGS_SCHEMA, strSetFile, tdlSettings)) OrElse
         (Not ReadDataset(SETTINGS_SCHEMA, SETTINGS_DEFAULT, tdlShadow)) Then Return False
      ReadSettings()
      If (Not DoMainInit()) OrElse (Not CheckSettings()) Then Return False
      Status("ready")
      Return True
    Catch ex As Exception
      HandleErr("modUtil/InitSettings error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetSettingValue
  ' Goal:   The value of setting [strName] in the user's settings, or "" when absent
  ' ------------------------------------------------------------------------------------
  Public Function GetSettingValue(ByVal strName As String) As String
    Return GetTableSetting(modXML.tdlSettings, strName, "")
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetTableSetting
  ' Goal:   The value of [strName] in the Setting table (Name, Value) of the dataset
  ' ------------------------------------------------------------------------------------
  Public Function GetTableSetting(ByRef tdlThis As DataSet, ByVal strName As String, ByVal strDefault As String) As String
    Dim dtrFound() As DataRow

    Try
      If (tdlThis Is Nothing) OrElse (tdlThis.Tables("Setting") Is Nothing) Then Return strDefault
      dtrFound = tdlThis.Tables("Setting").Select("Name = '" & strName.Replace("'", "''") & "'")
      If (dtrFound.Length = 0) OrElse IsDBNull(dtrFound(0).Item("Value")) Then Return strDefault
      Return dtrFound(0).Item("Value").ToString
    Catch ex As Exception
      HandleErr("modUtil/GetTableSetting error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return strDefault
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SetTableSetting
  ' Goal:   Set [strName] in the Setting table of the dataset, adding the row when needed
  ' ------------------------------------------------------------------------------------
  Public Function SetTableSetting(ByRef tdlThis As DataSet, ByVal strName As String, ByVal strValue As String) As Boolean
    Dim dtrFound() As DataRow
    Dim dtrNew As DataRow

    Try
      With tdlThis.Tables("Setting")
        dtrFound = .Select("Name = '" & strName.Replace("'", "''") & "'")
        If (dtrFound.Length = 0) Then
          dtrNew = .NewRow
          dtrNew.Item("Name") = strName
          dtrNew.Item("Value") = strValue
          .Rows.Add(dtrNew)
        Else
          dtrFound(0).Item("Value") = strValue
        End If
      End With
      Return True
    Catch ex As Exception
      HandleErr("modUtil/SetTableSetting error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ClearTable
  ' Goal:   Remove all rows of the table
  ' ------------------------------------------------------------------------------------
  Public Sub ClearTable(ByRef tblThis As DataTable)
    If (tblThis IsNot Nothing) Then tblThis.Rows.Clear()
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   CopyTableRow
  ' Goal:   Add a copy of [dtrSrc] to [tblDst], below [dtrParent]
  ' ------------------------------------------------------------------------------------
  Public Function CopyTableRow(ByRef dtrSrc As DataRow, ByRef tblDst As DataTable, ByRef dtrParent As DataRow) As Boolean
    Dim dtrNew As DataRow

    Try
      dtrNew = tblDst.NewRow
      For Each dcThis As DataColumn In dtrSrc.Table.Columns
        If (tblDst.Columns.Contains(dcThis.ColumnName)) AndAlso (Not tblDst.Columns(dcThis.ColumnName).ReadOnly) Then
          dtrNew(dcThis.ColumnName) = dtrSrc(dcThis.ColumnName)
        End If
      Next
      If (dtrParent IsNot Nothing) Then dtrNew.SetParentRow(dtrParent)
      tblDst.Rows.Add(dtrNew)
      Return True
    Catch ex As Exception
      HandleErr("modUtil/CopyTableRow error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetFileName
  ' Goal:   Let the user choose a file in the dialog, starting in [strDir]
  ' ------------------------------------------------------------------------------------
  Public Function GetFileName(ByRef dlgThis As OpenFileDialog, ByVal strDir As String, ByRef strFile As String,
                              ByVal strFilter As String) As Boolean
    With dlgThis
      .InitialDirectory = strDir
      .Filter = strFilter
      .FileName = ""
      If (.ShowDialog() <> DialogResult.OK) Then Return False
      strFile = .FileName
    End With
    Return True
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetUniqueId
  ' Goal:   One more than the highest value in column [strColumn] of the table
  ' ------------------------------------------------------------------------------------
  Public Function GetUniqueId(ByRef tblThis As DataTable, ByVal strColumn As String) As Integer
    Dim intMax As Integer = 0

    For Each dtrThis As DataRow In tblThis.Rows
      If (dtrThis.RowState <> DataRowState.Deleted) AndAlso IsNumeric(dtrThis(strColumn)) AndAlso
         (CInt(dtrThis(strColumn)) > intMax) Then intMax = CInt(dtrThis(strColumn))
    Next
    Return intMax + 1
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ProfileStart, ProfileEnd
  ' Goal:   Time a step when the ProfileLevel setting reaches its level; the end logs it
  ' ------------------------------------------------------------------------------------
  Public Sub ProfileStart(ByVal strName As String, ByVal intLevel As Integer)
    If (intLevel > intProfileLevel) Then Exit Sub
    colProfile(strName) = Stopwatch.StartNew
  End Sub
  Public Sub ProfileEnd(ByVal strName As String, ByVal intLevel As Integer)
    If (intLevel > intProfileLevel) OrElse (Not colProfile.ContainsKey(strName)) Then Exit Sub
    Logging("Profile " & strName & ": " & colProfile(strName).ElapsedMilliseconds & " ms", False)
    colProfile.Remove(strName)
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   HtmlToText
  ' Goal:   The HTML as plain text for a dialog (Mono's WebBrowser shows no HTML): bold
  '           words in brackets, a line per paragraph or line break, no tags
  ' ------------------------------------------------------------------------------------
  Public Function HtmlToText(ByVal strHtml As String) As String
    Dim strText As String = Regex.Replace(strHtml, "\r?\n", "")

    strText = Regex.Replace(strText, "<b>", "[", RegexOptions.IgnoreCase)
    strText = Regex.Replace(strText, "</b>", "]", RegexOptions.IgnoreCase)
    strText = Regex.Replace(strText, "</p>|<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase)
    strText = Regex.Replace(strText, "<[^>]*>", "")
    Return Net.WebUtility.HtmlDecode(strText).Trim()
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetDelim
  ' Goal:   The first of the separators that occurs in the text, or ""
  ' ------------------------------------------------------------------------------------
  Public Function GetDelim(ByVal strText As String, ByVal arDelim() As String) As String
    For Each strDelim As String In arDelim
      If (InStr(strText, strDelim) > 0) Then Return strDelim
    Next
    Return ""
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddSemiStack
  ' Goal:   Append [strItem] to the [strSep]-separated list; with [bUnique] only when the
  '           list does not hold it yet
  ' ------------------------------------------------------------------------------------
  Public Sub AddSemiStack(ByRef strStack As String, ByVal strItem As String, ByVal bUnique As Boolean, ByVal strSep As String)
    If (bUnique) AndAlso (IsInSemiStack(strStack, strItem, strSep)) Then Exit Sub
    If (strStack = "") Then
      strStack = strItem
    Else
      strStack &= strSep & strItem
    End If
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   IsInSemiStack
  ' Goal:   Whether the [strSep]-separated list holds [strItem]
  ' ------------------------------------------------------------------------------------
  Public Function IsInSemiStack(ByVal strStack As String, ByVal strItem As String, ByVal strSep As String) As Boolean
    If (strStack = "") Then Return False
    Return Split(strStack, strSep).Contains(strItem)
  End Function
End Module

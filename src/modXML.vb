Imports System.IO
Imports System.Xml

Module modXML
  ' ==========================================================================================
  ' Name:     modXML
  ' Goal:     The settings datasets, reading and creating datasets from a schema, and the
  '             small helpers that build and read XML documents
  ' ==========================================================================================
  Public tdlSettings As DataSet = Nothing   ' The user's settings (file modUtil.strSetFile)
  Public tdlShadow As DataSet = Nothing     ' The default settings shipped with the program
  Private pdxBuild As XmlDocument = Nothing ' Document in which AddXmlChild and AddAttribute create nodes

  ' ------------------------------------------------------------------------------------
  ' Name:   SchemaPath
  ' Goal:   Schemas and data files are given as bare names and live beside the program; a
  '           name with a folder (d:\data files\...) stands as it is
  ' ------------------------------------------------------------------------------------
  Public Function SchemaPath(ByVal strSchema As String) As String
    If (Path.IsPathRooted(strSchema)) OrElse (strSchema.IndexOfAny({"\"c, "/"c}) >= 0) Then Return strSchema
    Return Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), strSchema)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   XmlSaveSettings
  ' Goal:   Save the settings dataset to the settings file
  ' ------------------------------------------------------------------------------------
  Public Function XmlSaveSettings(ByVal strFile As String) As Boolean
    Try
      If (strFile = "") OrElse (tdlSettings Is Nothing) Then Return False
      tdlSettings.WriteXml(strFile)
      Return True
    Catch ex As Exception
      HandleErr("modXML/XmlSaveSettings error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CreateDataSet
  ' Goal:   Make an empty dataset with the tables of the schema
  ' ------------------------------------------------------------------------------------
  Public Function CreateDataSet(ByVal strSchema As String, ByRef tdlThis As DataSet) As Boolean
    Try
      tdlThis = New DataSet
      tdlThis.ReadXmlSchema(SchemaPath(strSchema))
      Return True
    Catch ex As Exception
      HandleErr("modXML/CreateDataSet error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ReadDataset
  ' Goal:   Read the file into a new dataset with the tables of the schema
  ' ------------------------------------------------------------------------------------
  Public Function ReadDataset(ByVal strSchema As String, ByVal strFile As String, ByRef tdlThis As DataSet) As Boolean
    Try
      If (Not CreateDataSet(strSchema, tdlThis)) Then Return False
      tdlThis.ReadXml(SchemaPath(strFile), XmlReadMode.IgnoreSchema)
      tdlThis.AcceptChanges()
      Return True
    Catch ex As Exception
      HandleErr("modXML/ReadDataset error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ReadXmlDoc
  ' Goal:   Load an XML file into a new document; strSchema names a schema that is added
  '           to the document's schemas
  ' ------------------------------------------------------------------------------------
  Public Function ReadXmlDoc(ByVal strFile As String, ByRef pdxThis As XmlDocument, Optional ByVal strSchema As String = "") As Boolean
    Try
      pdxThis = New XmlDocument
      If (strSchema <> "") Then pdxThis.Schemas.Add(Nothing, SchemaPath(strSchema))
      pdxThis.Load(strFile)
      Return True
    Catch ex As Exception
      HandleErr("modXML/ReadXmlDoc error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetTableID
  ' Goal:   The value of [strIdField] in the first row where [strField] equals [strValue],
  '           or -1 when there is none
  ' ------------------------------------------------------------------------------------
  Public Function GetTableID(ByRef tdlThis As DataSet, ByVal strTable As String, ByVal strField As String,
                             ByVal strValue As String, ByVal strIdField As String, ByVal bExact As Boolean) As Integer
    Dim dtrFound() As DataRow

    Try
      dtrFound = tdlThis.Tables(strTable).Select(strField & " = '" & strValue.Replace("'", "''") & "'")
      If (dtrFound.Length = 0) Then Return -1
      Return CInt(dtrFound(0).Item(strIdField))
    Catch ex As Exception
      HandleErr("modXML/GetTableID error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   NextId
  ' Goal:   One more than the highest value in column [strIdField] of the table
  ' ------------------------------------------------------------------------------------
  Private Function NextId(ByRef tblThis As DataTable, ByVal strIdField As String) As Integer
    Dim intMax As Integer = 0

    For Each dtrThis As DataRow In tblThis.Rows
      If (dtrThis.RowState <> DataRowState.Deleted) AndAlso (Not IsDBNull(dtrThis(strIdField))) AndAlso
         (IsNumeric(dtrThis(strIdField))) AndAlso (CInt(dtrThis(strIdField)) > intMax) Then intMax = CInt(dtrThis(strIdField))
    Next
    Return intMax + 1
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddOneDataRow
  ' Goal:   Add a row to [strTable] below the (first) row of [strParentTable]. With [bSetId]
  '           its [strIdField] gets the next free number; otherwise the caller sets it.
  ' ------------------------------------------------------------------------------------
  Public Function AddOneDataRow(ByRef tdlThis As DataSet, ByVal strTable As String, ByVal strIdField As String,
                                ByVal strParentTable As String, ByVal bSetId As Boolean) As DataRow
    Dim dtrParent As DataRow = Nothing

    Try
      If (strParentTable <> "") Then
        With tdlThis.Tables(strParentTable)
          If (.Rows.Count = 0) Then .Rows.Add(.NewRow)
          dtrParent = .Rows(0)
        End With
      End If
      Return AddRow(tdlThis.Tables(strTable), strIdField, bSetId, dtrParent)
    Catch ex As Exception
      HandleErr("modXML/AddOneDataRow error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddOneDataRowWithParent
  ' Goal:   Add a row with the next free [strIdField] to [strTable] below [dtrParent]
  ' ------------------------------------------------------------------------------------
  Public Function AddOneDataRowWithParent(ByRef tdlThis As DataSet, ByVal strTable As String, ByVal strIdField As String,
                                          ByRef dtrParent As DataRow) As DataRow
    Try
      Return AddRow(tdlThis.Tables(strTable), strIdField, True, dtrParent)
    Catch ex As Exception
      HandleErr("modXML/AddOneDataRowWithParent error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  Private Function AddRow(ByRef tblThis As DataTable, ByVal strIdField As String, ByVal bSetId As Boolean,
                          ByRef dtrParent As DataRow) As DataRow
    Dim dtrNew As DataRow = tblThis.NewRow

    If (bSetId) AndAlso (strIdField <> "") Then dtrNew(strIdField) = NextId(tblThis, strIdField)
    If (dtrParent IsNot Nothing) Then dtrNew.SetParentRow(dtrParent)
    tblThis.Rows.Add(dtrNew)
    Return dtrNew
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CreateNewRow
  ' Goal:   Add a row to [strTable]; with [strIdField] it gets the next free number, which
  '           is also returned in [intId]. The values fill the columns in their order.
  ' ------------------------------------------------------------------------------------
  Public Function CreateNewRow(ByRef tdlThis As DataSet, ByVal strTable As String, ByVal strIdField As String,
                               ByRef intId As Integer, ByRef dtrNew As DataRow, ByVal ParamArray arValue() As Object) As Boolean
    Dim intI As Integer

    Try
      With tdlThis.Tables(strTable)
        dtrNew = .NewRow
        If (strIdField <> "") Then
          intId = NextId(tdlThis.Tables(strTable), strIdField)
          dtrNew(strIdField) = intId
        End If
        For intI = 0 To arValue.Length - 1
          dtrNew(intI) = arValue(intI)
        Next intI
        .Rows.Add(dtrNew)
      End With
      Return True
    Catch ex As Exception
      HandleErr("modXML/CreateNewRow error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SetXmlDocument
  ' Goal:   The document in which AddXmlChild and AddAttribute create their nodes
  ' ------------------------------------------------------------------------------------
  Public Sub SetXmlDocument(ByRef pdxThis As XmlDocument, ByVal strNs As String)
    pdxBuild = pdxThis
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   AddXmlChild
  ' Goal:   Add element [strTag] to [ndxParent]. The arguments come in threes: a name, a
  '           value, and "attribute" (set it on the new element) or "child" (add an element
  '           with that name and text below it).
  ' ------------------------------------------------------------------------------------
  Public Function AddXmlChild(ByRef ndxParent As XmlNode, ByVal strTag As String, ByVal ParamArray arArg() As Object) As XmlNode
    Dim ndxNew As XmlNode
    Dim ndxChild As XmlNode
    Dim intI As Integer

    Try
      ndxNew = pdxBuild.CreateElement(strTag)
      For intI = 0 To arArg.Length - 3 Step 3
        If (arArg(intI + 2).ToString = "child") Then
          ndxChild = pdxBuild.CreateElement(arArg(intI).ToString)
          ndxChild.InnerText = Convert.ToString(arArg(intI + 1))
          ndxNew.AppendChild(ndxChild)
        Else
          AddAttribute(ndxNew, arArg(intI).ToString, Convert.ToString(arArg(intI + 1)))
        End If
      Next intI
      ndxParent.AppendChild(ndxNew)
      Return ndxNew
    Catch ex As Exception
      HandleErr("modXML/AddXmlChild error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddAttribute
  ' Goal:   Set attribute [strName] of the node, adding it when it is not there
  ' ------------------------------------------------------------------------------------
  Public Function AddAttribute(ByRef ndxThis As XmlNode, ByVal strName As String, ByVal strValue As String) As Boolean
    Return AddXmlAttribute(pdxBuild, ndxThis, strName, strValue)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddXmlAttribute
  ' Goal:   Set attribute [strName] of the node in document [pdxThis], adding it when needed
  ' ------------------------------------------------------------------------------------
  Public Function AddXmlAttribute(ByRef pdxThis As XmlDocument, ByRef ndxThis As XmlNode, ByVal strName As String,
                                  ByVal strValue As String) As Boolean
    Dim atxThis As XmlAttribute

    Try
      atxThis = ndxThis.Attributes(strName)
      If (atxThis Is Nothing) Then
        atxThis = pdxThis.CreateAttribute(strName)
        ndxThis.Attributes.Append(atxThis)
      End If
      atxThis.Value = strValue
      Return True
    Catch ex As Exception
      HandleErr("modXML/AddXmlAttribute error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetAttrValue
  ' Goal:   The value of the attribute, or "" when the node does not have it
  ' ------------------------------------------------------------------------------------
  Public Function GetAttrValue(ByRef ndxThis As XmlNode, ByVal strName As String) As String
    If (ndxThis Is Nothing) OrElse (ndxThis.Attributes Is Nothing) OrElse (ndxThis.Attributes(strName) Is Nothing) Then Return ""
    Return ndxThis.Attributes(strName).Value
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   XmlString
  ' Goal:   The text with the characters that XML reserves written as entities
  ' ------------------------------------------------------------------------------------
  Public Function XmlString(ByVal strIn As String) As String
    Return Security.SecurityElement.Escape(strIn)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   DelXmlNodeChild
  ' Goal:   Remove the children [strChild] of the node whose attribute has the value given
  '           in [strAttrValue] as "attribute;value"
  ' ------------------------------------------------------------------------------------
  Public Function DelXmlNodeChild(ByRef ndxThis As XmlNode, ByVal strChild As String, ByVal strAttrValue As String) As Boolean
    Dim arAttr() As String = Split(strAttrValue, ";")

    Try
      If (ndxThis Is Nothing) Then Return True
      For Each ndxChild As XmlNode In ndxThis.SelectNodes("./" & strChild & "[@" & arAttr(0) & "='" & arAttr(1) & "']")
        ndxThis.RemoveChild(ndxChild)
      Next
      Return True
    Catch ex As Exception
      HandleErr("modXML/DelXmlNodeChild error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   XmlReaderGetNextNode
  ' Goal:   Read the next element [strElement] of the forward-only reader into [ndxThis]
  '           (a node of [pdxThis]); False at the end of the file
  ' ------------------------------------------------------------------------------------
  Public Function XmlReaderGetNextNode(ByRef xrThis As XmlReader, ByRef pdxThis As XmlDocument, ByVal strElement As String,
                                       ByRef ndxThis As XmlNode) As Boolean
    Try
      ndxThis = Nothing
      If (pdxThis Is Nothing) Then pdxThis = New XmlDocument
      If (xrThis.NodeType <> XmlNodeType.Element) OrElse (xrThis.Name <> strElement) Then
        If (Not xrThis.ReadToFollowing(strElement)) Then Return False
      End If
      ndxThis = pdxThis.ReadNode(xrThis)
      Return (ndxThis IsNot Nothing)
    Catch ex As Exception
      HandleErr("modXML/XmlReaderGetNextNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function
End Module

Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.IO
Imports System.ComponentModel
Imports System.Deployment.Application
Imports Lith = Lithium
Imports System.Boolean
Imports System.Text.RegularExpressions
Imports Lithium

Partial Module modMain


  ' ------------- FOLIA tags ---------------------------------------
  ' Namespace
  Public Const TREEBANK_EXTENSIONS As String = "http://www.ru.nl/letteren/xpath/tb"

  ' ------------- Category names required for extra information --------------
  Public Const CAT_NP As String = "NP"
  Public Const CAT_NPTYPE As String = "NPtype"
  Public Const CAT_GR As String = "GrRole"
  Public Const CAT_WH As String = "NPwh"
  Public Const CAT_VB As String = "Verb"
  Public Const CAT_VBTYPE As String = "VbType"
  Public Const CAT_VBUNACC As String = "VbUnacc"
  Public Const CAT_ADV As String = "Adverb"
  Public Const CAT_ANIM As String = "Animacy"
  Public Const CAT_COGN As String = "CognitiveState"
  Public Const CAT_PNORM As String = "PrepNorm"

  ' ------------------ Oe tagged strings --------------------------
  ' Maximum number of features allowed in the list
  Public Const NUM_FEATURES_ALLOWED As Integer = 24
  Public Const OE_TAGGED_DONE As String = "OE-tagged information added"

  ' ------------- Status descriptors ------------------------------
  Public Const STATUS_CHANGED As String = "Changed"
  Public Const STATUS_DONE As String = "Done"

  '----------------------------- LABEL DIVIDER -------------------------------------------
  Private Const LABEL_DIV As String = "-+^"
  Private Const LABEL_DIV_OE As String = "-^"

  ' ----------------- export variables -----------------------------------
  Public strWorkDir As String = ""
  Public strCrpDir As String = ""
  Public strCrpLast As String = ""
  Public strInputDir As String = ""
  Public strOutputDir As String = ""
  Public strSchemaFile As String = ""
  Public strSchemaPer As String = ""
  Public strSchemaCdict As String = ""
  Public strLastSyntaxLearn As String = ""
  Public strLastSyntaxUpdate As String = ""
  Public strLastConvert As String = ""
  Public strLastConvertDst As String = ""
  Public strLastFoliaSrc As String = ""
  Public strLastFoliaDst As String = ""
  Public strLastTagsetSrc As String = ""
  Public strLastTagsetDst As String = ""

  Public strLastDepDir As String = "" '-- Directory in which the dependency data are stored (in XML format)

  Public objCed As DgvHandle
  Public objSynEd As DgvHandle
  Public objPed As DgvHandle
  Public objPROed As DgvHandle
  Public objCatEd As DgvHandle
  Public objNPed As DgvHandle
  Public objCnsEd As DgvHandle
  Public objStaEd As DgvHandle
  Public objTmpEd As DgvHandle
  Public objMosEd As DgvHandle ' Morpho-syntactic tag editor
  Public objMosAcEd As DgvHandle ' Associated with [mosId] in [Alpino.Cat.Rel.Parse.Word]
  Public objTCed As DgvHandle
  Public objResEd As DgvHandle
  Public objDepEd As DgvHandle
  Public objRefItemEd As DgvHandle
  Public objRefChainEd As DgvHandle
  Public objQryEd As DgvHandle
  Public objQreRelEd As DgvHandle
  Public objXrelEd As DgvHandle
  Public objOEdictEd As DgvHandle
  Public objFRed As DgvHandle
  Public objLVed As DgvHandle
  Public objMetaEd As DgvHandle

  Public strPeriodFile As String = "" ' The file name containing the period definitions
  Public strChainDict As String = "" ' The name of the file containing the chain dictionary
  Public strResultDb As String = "" ' The file name containing the results database
  Public strCurrentDbFile As String = ""
  Public strDriveChange As String = ""
  ''' <summary>
  ''' This is only the startup default. ReadSettings replaces it with the stored UserName setting.
  ''' </summary>
  Public strUserName As String = My.User.Name
  Public strCurrentFile As String = "" ' The base name of the file that is currently open
  Public strCurrentTrans As String = "" ' Currently selected translated text
  Public strCurrentText As String = "" ' Currently selected text
  Public strCurrentPeriod As String = "" ' Currently selected period
  Public strCurrentTransLang As String = "" ' Currently selected language of the currently selected translated text
  Public strCurrentEthno As String = "" ' Currently selected ethnologue code
  Public strDbaseXpathFilter As String = ""
  Public bShowCode As Boolean ' Allow the showing of the code
  Public bUserProPGN As Boolean ' use the Person/gender/etc settings from the pronoun editor
  Public bDepWholeText As Boolean ' Assign dependency types automatically for the whole text or not
  Public bRefEditMode As Boolean ' Currently refcodes are being edited
  Public bCheckCat As Boolean ' Ask for check in the syntax if the defined categories have changed
  Public bCheckCns As Boolean ' Ask for check in the syntax if the constraints ranking has changed
  Public bShowAllAnt As Boolean ' Show all antecedent candidates
  Public bShowCmd As Boolean
  Public bEdtDirty As Boolean ' The editing of the syntax needs to be saved
  Public bDepChg As Boolean ' Whether or not dependency trees have changed
  Public bNeedSaving As Boolean ' Indicate whether the importer needs saving

  ' -----------------------------------------------------
  Public tdlPeriods As DataSet = Nothing ' Dataset containing a collection of time periods
  Public tdlChainDict As DataSet = Nothing ' Dataset of the chain dictionary
  Public tdlResults As DataSet = Nothing ' Searchresults for constituents/syntax and chain dict; [tdlResults] needs to be cleared when the file is changed!!
  Public tdlDependency As DataSet = Nothing ' Dataset of dependency relations
  Public tdlRefChain As DataSet = Nothing ' Referential chains data set
  Public tdlFindX As DataSet = Nothing ' Searchresults for Find Expert
  Public tdlChart As DataSet = Nothing ' Chart data for export
  Public tdlMorphTag As DataSet = Nothing ' Morphology tag scheme [Cgn.Taggs], [Cgn.Tags], [Oe.Taggs]
  Public tdlMorphDict As DataSet = Nothing ' Morphology tag dictionary
  Public tdlRemain As DataSet = Nothing ' Remains
  Public tdlMeta As DataSet = Nothing ' Meta information, including [Sch.Term] and [Sch.Options]

  Public ndxCurrentRes As XmlNode = Nothing ' Iterator pointing at currently selected search result
  Public ndxCurrentNode As XmlNode = Nothing ' Iterator pointing at currently selected Trns
  Public ndxCurrentTreeNode As XmlNode = Nothing ' Iterator pointing at currently selected tree TreeNode

  Public tblPhrType As DataTable = Nothing ' Defining what the [PhrTypeId] means
  Public tblRefType As DataTable = Nothing ' Defining what the [RefType] means
  Public tblFeatDict As DataTable = Nothing ' Defining symbols for morphological/syntactic features

  Public intCurrentDbFeatNN As Integer = -1 ' Currently chosen feature ==> values for [ChainNam] and [ChainType]
  Public intLastTransLine As Integer = -1 ' What is the last (TransLines (from the file) + 1)?
  Public intChainNum As Integer = 0 ' Current maximum chain number
  Public intLogBase As Integer = 2 ' The base for the log functions used
  Public intMaxEtreeId As Integer = 0 ' current 'maximum' ETreeId of the edited tree

  Public objFind As New frmFind
  Public objFindX As New frmFindX
  Public objFeat As New frmFeature
  Public conTb As New CustomContext

  Public strSbjSwitchDomain As String = "IP-MAT*" ' Needed for XTAG functions [subject_switch/1] and [object_switch/1]

  Public strCrpResults As String = "CrpResult.xsd"
  Public strMorphTagScheme As String = "MorphTag.xsd" '---scheme of morphology part of speech tag information taken from the dictionary
  Public strMorphTagFile As String = "OEtagpos.xml.txt" '--- file containing information for morphology part of speech tag information
  Public strMorphDictScheme As String = "MorphDict.xsd" '---schema of morphology dictionary
  Public strMorphDictFile As String = "" '--- name morphology dictionary with path
  Public strMorphRemainFile As String = "" '--- name remains dictionary with path
  Public strMorphDictName As String = "MorphDictOE.xml" '--- default name morphology dictionary without path

  ' ----- The number of allowed features in the FeatureDict table --------------
  Public intNumFeaturesAllowed As Integer = NUM_FEATURES_ALLOWED
  Public arPeriod() As String = {"MBE", "eModE", "ME", "OE"}
  Public strOEtaggedDir As String = "D:\Data files\Corpora\OE-tagged\corpus" ' Where the rocky roll-your-own OE-tagged files can be found

  ''' <summary>
  ''' This is the smallest valid period file, an empty PeriodList root.
  ''' </summary>
  Public strDefPeriodText As String = "<?xml version='1.0' standalone='yes'?>" & vbCrLf &
    "<PeriodList>" & vbCrLf & "</PeriodList>" & vbCrLf

  Public strSoftwareMsg As String = "https://software.example/Cesax/msg.txt"

  ' -------------------- local variables ----------------------------------
  Private bInit As Boolean = False
  Private bInitXresult As Boolean = False
  Private bSection As Boolean = False
  Private loc_intPlus As Integer = 0 ' Hack for dealing with asc/desc in [loc_strOrder]

  ''' <summary>
  ''' These are name and description pairs. ReadSettings adds any missing name to the Status table
  ''' with the description that follows it.
  ''' </summary>
  Private loc_arStatusDefault() As String = {
    "(none)", "No status has been assigned to this category (yet)",
    STATUS_DONE, "This item has been processed completely",
    STATUS_CHANGED, "This item has changed and not yet been looked into afterwards"}

  ''' <summary>
  ''' This is a DataTable sort expression, ascending on From, then Until, then PeriodId.
  ''' </summary>
  Private loc_strPeriodOrder As String = "From ASC, Until ASC, PeriodId ASC"

  Private SPACES As String = " " & vbTab & vbCrLf ' These are the possible spacing characters

  Private strLabelDivOE() As String =
    {"-NOM", "-GEN", "-INS", "-DAT", "-ACC", "-MAT", "-SUB"}

  Public dtrPhrType() As DataRow ' Sorted array according to [PhrTypeId]
  Public arLeft() As Integer ' Array of all left identifiers
  Public arLeftId() As Integer ' Correspondences of the array of all left identifiers

  ' ================= One-line properties =====================================
  Public pdxCurrentFile As XmlDocument ' Document containing all elements in current [psdx] file

  Public pdxList As XmlNodeList ' List of information in current [psdx] file
  Public pdxSection As XmlNodeList ' List containing all the sections
  Public pdxCoref As XmlNodeList ' List containing all the antecedents for pronouns
  Public pdxResults As XmlDataDocument ' The results structure
  Public pdxCrpDbase As XmlDocument ' Corpus structure
  Public intSectFirst As Integer
  Public intSectLast As Integer
  Public intSectSize As Integer ' =B2-B1
  Public intCurrentSection As Integer ' The index of the currently displayed section
  Public intMaxIPdist As Integer = -1 ' The maximum distance between the verb and the associated S (if distance > 1)
  Public intAbsMaxIPdist As Integer = -1 ' The absolute maximum distance between the verb and the associated S (if distance > 1)
  Public intProfileLevel As Integer = 0 ' The profile level (e.g. don't store OE intermediate results => 0; or do => 1)

  ' ================= Interrupt test variable ==================================
  Public bInterrupt As Boolean = False ' Actively break clause parsing
  Public bDebugging As Boolean = True ' Allow the debugging mode
  Public bAutoBusy As Boolean = False ' Currently executing 'AutoPopulate()'
  Public bColoring As Boolean = False ' Indication of whether the program is coloring
  Public bUpdStartup As Boolean = True ' Check for updates at startup

  ' ------------------------------------------------------------------------------------
  ' Name:   CheckSettings
  ' Goal:   Check whether the settings are valid, and copy new categories/constraints
  '           from the shadow settings when needed
  ' ------------------------------------------------------------------------------------
  Public Function CheckSettings() As Boolean
    Dim strFile As String
    Dim pdxSet As XmlDocument
    Dim ndxThis As XmlNode
    Dim intI As Integer
    Dim dtrFound() As DataRow
    Dim bCopyAll As Boolean = False
    Dim bCopy As Boolean = False

    Try
      ' Checks run in a fixed order and the first failure returns False, so the user sees one
      ' message per call and the category and constraint copying below only happens once all of
      ' these pass.
      If (Not Directory.Exists(strWorkDir)) Then
        MsgBox("You will first need to set a valid working directory in Tools/Settings/General")
        Return False
      End If
      If (Not File.Exists(strPeriodFile)) Then
        MsgBox("You will first need to set a valid period definition file in Tools/Settings/General." &
               "This XML file is supplied with the CorpusStudio program. It can also be downloaded separately.")
        Return False
      End If
      ' ReadSettings stores -1 when AbsMaxIPdist is not numeric, so a missing or garbled value
      ' always fails here, as does any value under 10.
      If (intAbsMaxIPdist < 10) Then
        MsgBox("You need to set the [Absolute maximum IP distance] to a value larger than 10." & vbCrLf &
               "Go to Tools/Settings/General, and adjust this value. Recommendation: 250.")
        Return False
      End If
      ' A missing corpus directory does not fail the check. The value from the CorpusStudio
      ' settings file is only tried, and if nothing is found strCrpDir stays as it was.
      If (Not Directory.Exists(strCrpDir)) Then
        ' Try to get the corpus directory from the CorpusStudio settings
        strFile = GetSetting("CorpusStudio", "Settings", "Location", "")
        If (strFile <> "") Then
          pdxSet = Nothing
          If (modXML.ReadXmlDoc(strFile, pdxSet, "")) Then
            ndxThis = pdxSet.SelectSingleNode("//Setting[@Name='WorkDir']")
            If (ndxThis IsNot Nothing) Then
              ' A Setting node without a Value attribute throws here, and the Catch below then
              ' makes the whole check return False.
              strCrpDir = ndxThis.Attributes("Value").Value
              ' This only changes the in-memory settings table. It reaches disk only when
              ' something later calls XmlSaveSettings.
              modUtil.SetTableSetting(modXML.tdlSettings, "CrpDir", strCrpDir)
            End If
          End If
        End If
      End If
      ' Check the categories
      If (bCheckCat) Then
        ' Shadow categories are compared by Name only, in CatId order, so a category whose Name
        ' already exists is never copied even if its other columns differ.
        dtrFound = modXML.tdlShadow.Tables("Category").Select("", "CatId ASC")
        For intI = 0 To dtrFound.Length - 1
          If (modXML.tdlSettings.Tables("Category").Select("Name='" & dtrFound(intI).Item("Name") & "'").Length = 0) Then
            ' Yes copies this category and every later missing one without asking again. No copies
            ' only this one. Cancel stops the scan, but categories copied before it stay.
            bCopy = False
            If (bCopyAll) Then
              bCopy = True
            Else
              Select Case MsgBox("I found a category (see Tools/Settings/Categories) in the shadow settings, " & vbCrLf &
                                 "which is not yet in your settings: [" & dtrFound(intI).Item("Name") & "]" & vbCrLf &
                                 "Shall I copy all new categories (Y), " & vbCrLf &
                                 "- Copy this new category (N)" & vbCrLf &
                                 "- Or would you like to skip this? (Cancel)?", MsgBoxStyle.YesNoCancel)
                Case MsgBoxResult.Cancel
                  Exit For
                Case MsgBoxResult.Yes
                  bCopyAll = True
                  bCopy = True
                Case MsgBoxResult.No
                  bCopy = True
              End Select
            End If
            If (bCopy) Then
              If (Not modUtil.CopyTableRow(dtrFound(intI), modXML.tdlSettings.Tables("Category"),
                                           modXML.tdlSettings.Tables("CategoryList").Rows(0))) Then
                ' On a failed copy, OK goes on with the next category and Cancel stops the scan.
                If (MsgBox("There was an error copying this row of categories: " & dtrFound(intI).Item("Name"),
                           MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel) Then
                  Exit For
                End If
              End If
            End If
          End If
        Next intI
      End If
      ' Check the constraints
      If (bCheckCns) Then
        dtrFound = modXML.tdlShadow.Tables("Constraint").Select("", "ConstraintId ASC")
        ' The first constraint missing from the user's ranking asks the question once: Yes
        ' replaces the whole ranking, No or Cancel keeps it.
        bCopy = False
        For intI = 0 To dtrFound.Length - 1
          If (modXML.tdlSettings.Tables("Constraint").Select("Name='" & dtrFound(intI).Item("Name") & "'").Length = 0) Then
            bCopy = (MsgBox("Your constraint ranking differs from the one suggested in the shadow settings." & vbCrLf &
                       "Would you like change to the new ranking?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes)
            Exit For
          End If
        Next intI
        ' The replacement is all or nothing. Every current constraint is removed, then all shadow
        ' constraints are copied in their table row order, not by ConstraintId.
        If (bCopy) Then
          ' Remove the current constraints
          With modXML.tdlSettings.Tables("Constraint")
            ' Rows are deleted from the last index down, because deleting an added row removes it
            ' from the collection and would shift the indexes still to visit.
            For intI = .Rows.Count - 1 To 0 Step -1
              .Rows(intI).Delete()
            Next intI
            ' Accepting the deletions takes the rows out of the table before the copies are added,
            ' so old and new constraints never coexist.
            .AcceptChanges()
          End With
          ' Copy the constraints from the shadow settings
          With modXML.tdlShadow.Tables("Constraint")
            For intI = 0 To .Rows.Count - 1
              If (Not modUtil.CopyTableRow(.Rows(intI), modXML.tdlSettings.Tables("Constraint"),
                                           modXML.tdlSettings.Tables("ConstraintList").Rows(0))) Then
                MsgBox("There was a problem copying the constraints from the shadow settings." & vbCrLf &
                       "Please contact your system administrator and quit the program.")
                ' By this point the old constraints are already gone, so the table keeps only the
                ' rows copied before the failure.
                Return False
              End If
            Next intI
          End With
        End If
      End If
      Return True
    Catch ex As Exception
      modUtil.HandleErr("modMain/CheckSettings error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ReadSettings
  ' Goal:   Read the settings into the global variables
  ' ------------------------------------------------------------------------------------
  Public Sub ReadSettings()
    Dim strValue As String
    Dim strPhrase As String
    Dim intI As Integer

    Try
      ' Without a settings file name nothing is read, and every global keeps its initial value.
      If (modUtil.strSetFile = "") Then Exit Sub
      With modXML.tdlSettings.Tables("Setting")
        ' Setting names must be unique. Assigning the key throws on duplicates, and the handler
        ' then skips the rest of the read.
        .PrimaryKey = New DataColumn() {.Columns("Name")}
      End With
      ' Make sure default values are there
      If (modUtil.GetTableSetting(modXML.tdlSettings, "CheckCns", "") = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "CheckCns", "True")
      End If
      If (modUtil.GetTableSetting(modXML.tdlSettings, "CheckCat", "") = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "CheckCat", "True")
      End If
      If (modUtil.GetTableSetting(modXML.tdlSettings, "AbsMaxIPdist", "") = "") Then
        ' 250 matches the recommendation in CheckSettings, so a fresh settings file passes its
        ' distance check.
        modUtil.SetTableSetting(modXML.tdlSettings, "AbsMaxIPdist", "250")
      End If
      If (modUtil.GetTableSetting(modXML.tdlSettings, "LogBase", "") = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "LogBase", "2")
      End If
      ' Get the working directory
      strWorkDir = modUtil.GetSettingValue("WorkDir")
      ' The fallback to the documents directory is saved at once, so the next start finds a valid
      ' WorkDir.
      If (strWorkDir = "") OrElse (Not Directory.Exists(strWorkDir)) Then
        strWorkDir = modUtil.GetDocDir()
        modUtil.SetTableSetting(modXML.tdlSettings, "WorkDir", strWorkDir)
        modXML.XmlSaveSettings(modUtil.strSetFile)
      End If
      strCrpDir = modUtil.GetSettingValue("CrpDir")
      strPeriodFile = modUtil.GetSettingValue("PeriodDefinition")
      strChainDict = modUtil.GetSettingValue("ChainDictionary")
      strCrpLast = modUtil.GetSettingValue("CrpLast")
      strLastSyntaxLearn = modUtil.GetSettingValue("LastSyntaxLearn")
      strLastSyntaxUpdate = modUtil.GetSettingValue("LastSyntaxUpdate")
      strLastConvert = modUtil.GetSettingValue("LastConvertDir")
      strLastConvertDst = modUtil.GetSettingValue("LastConvertDirDst")
      strLastFoliaSrc = modUtil.GetSettingValue("LastFoliaSrc")
      strLastFoliaDst = modUtil.GetSettingValue("LastFoliaDst")
      strLastTagsetSrc = modUtil.GetSettingValue("LastTagsetSrc")
      strLastTagsetDst = modUtil.GetSettingValue("LastTagsetDst")
      strLastDepDir = modUtil.GetSettingValue("LastDepDir")
      ' Show the most recent corpus file
      If (strCrpLast = "") Then
        My.Forms.frmMain.mnuCorpusRecent1.Visible = False
      Else
        My.Forms.frmMain.mnuCorpusRecent1.Visible = True
        ' The ampersand makes 1 the menu access key. Only the file name is shown, not the full
        ' path.
        My.Forms.frmMain.mnuCorpusRecent1.Text = "&1 " & Path.GetFileName(strCrpLast)
      End If
      If (strChainDict = "") Then
        ' This default path is stored in the table but not saved here. It is in effect before the
        ' chain dictionary is read below.
        strChainDict = modUtil.GetDocDir() & "\ChainDictionary.xml"
        modUtil.SetTableSetting(modXML.tdlSettings, "ChainDictionary", strChainDict)
      End If
      ' Only the exact, case-sensitive text "True" counts as set. "true", "1" or an empty value
      ' all give False.
      bShowCode = (modUtil.GetSettingValue("ShowCode") = "True")
      bUserProPGN = (modUtil.GetSettingValue("UserProPGN") = "True")
      bShowAllAnt = (modUtil.GetSettingValue("ShowAllAnt") = "True")
      bDebugging = (modUtil.GetSettingValue("Debugging") = "True")
      bCheckCat = (modUtil.GetSettingValue("CheckCat") = "True")
      bCheckCns = (modUtil.GetSettingValue("CheckCns") = "True")
      bUpdStartup = (My.Settings.UpdStartup = "True")
      strDriveChange = modUtil.GetSettingValue("DriveChange")
      ' This replaces the My.User.Name default even when the stored value is empty.
      strUserName = modUtil.GetSettingValue("UserName")
      ' Numerical settings
      strValue = modUtil.GetSettingValue("MaxIPdist")
      ' IsNumeric accepts fractions and CInt rounds them, so "12.7" gives 13. A value beyond the
      ' Integer range throws, and the remaining settings are then left unread.
      If (IsNumeric(strValue)) Then
        intMaxIPdist = CInt(strValue)
      Else
        ' -1 marks the value as unset. For AbsMaxIPdist it makes CheckSettings refuse to continue.
        intMaxIPdist = -1
      End If
      strValue = modUtil.GetSettingValue("AbsMaxIPdist")
      If (IsNumeric(strValue)) Then
        intAbsMaxIPdist = CInt(strValue)
      Else
        intAbsMaxIPdist = -1
      End If
      strValue = modUtil.GetSettingValue("ProfileLevel")
      If (IsNumeric(strValue)) Then
        intProfileLevel = CInt(strValue)
      Else
        intProfileLevel = 0
      End If
      strValue = modUtil.GetSettingValue("LogBase")
      If (IsNumeric(strValue)) Then
        intLogBase = CInt(strValue)
      Else
        intLogBase = 2
      End If
      ' Schema files
      strSchemaFile = "Psdx.xsd"
      strSchemaPer = "PeriodDef.xsd"
      strSchemaCdict = "ChainDict.xsd"
      ' This must stay after the period and chain dictionary file names are read and defaulted
      ' above, because both readers depend on them.
      TryReadPeriods()
      modDict.TryReadChainDict()
      tblPhrType = modXML.tdlSettings.Tables("PhrType")
      tblRefType = modXML.tdlSettings.Tables("RefType")
      ' This is a sorted snapshot. PhrType rows added later do not appear in it until ReadSettings
      ' runs again.
      dtrPhrType = modXML.tdlSettings.Tables("PhrType").Select("", "PhrTypeId ASC")
      ' Phrase types to include and exclude
      strPhrase = modUtil.GetSettingValue("PhraseInclude")
      ' An empty setting saves the current default from modAuto. A stored value instead replaces
      ' that default for the session.
      If (strPhrase = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "PhraseInclude", modAuto.strNPsourceTypes)
        modXML.XmlSaveSettings(modUtil.strSetFile)
      Else
        modAuto.strNPsourceTypes = strPhrase
      End If
      strPhrase = modUtil.GetSettingValue("PhraseExclude")
      If (strPhrase = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "PhraseExclude", modAuto.strNPnoSourceTypes)
        modXML.XmlSaveSettings(modUtil.strSetFile)
      Else
        modAuto.strNPnoSourceTypes = strPhrase
      End If
      ' Read the morphological tag dictionary
      If (tdlMorphTag Is Nothing) AndAlso (Not modXML.ReadDataset(strMorphTagScheme, strMorphTagFile, tdlMorphTag)) Then
        Logging("Could not read morphological tag dictionary: " & strMorphTagFile, True)
        modAux.Status("Could not read morphological tag dictionary: " & strMorphTagFile, -1)
      End If
      ' Make sure the default status values are there
      For intI = 0 To loc_arStatusDefault.Length - 1 Step 2
        If (modXML.GetTableID(modXML.tdlSettings, "Status", "Name", loc_arStatusDefault(intI), "StatusId", True) < 0) Then
          Dim dtrNew As DataRow = modXML.AddOneDataRow(modXML.tdlSettings, "Status", "StatusId", "StatusList", True)
          dtrNew.Item("Name") = loc_arStatusDefault(intI)
          dtrNew.Item("Descr") = loc_arStatusDefault(intI + 1)
          ' The settings are saved after each status row added, so a later exception does not lose
          ' the earlier additions.
          modXML.XmlSaveSettings(modUtil.strSetFile)
        End If
      Next intI
    Catch ex As Exception
      modUtil.HandleErr("modMain/ReadSettings error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphDictIni
  ' Goal:   Initialise the morphology dictionary
  ' ------------------------------------------------------------------------------------
  Public Sub MorphDictIni(Optional ByVal bForce As Boolean = False, Optional ByVal strDictName As String = "")
    Try
      ' The dictionary is loaded only once per session unless bForce asks for a reload.
      If (tdlMorphDict Is Nothing) OrElse (bForce) Then
        If (strDictName = "") Then
          ' The file always sits in the documents directory, so strDictName must be a bare file
          ' name, not a path.
          strMorphDictFile = modUtil.GetDocDir() & "\" & strMorphDictName
        Else
          strMorphDictFile = modUtil.GetDocDir() & "\" & strDictName
        End If
        ' A missing file gives a new empty dataset built from the schema. It is not written to
        ' disk here.
        If (strMorphDictFile = "") OrElse (Not File.Exists(strMorphDictFile)) Then
          ' Create a new dictionary
          If (Not modXML.CreateDataSet(strMorphDictScheme, tdlMorphDict)) Then
            Logging("Could not create OE morphological information dictionary: " & strMorphDictFile, True)
            modAux.Status("Could not create OE morphological information dictionary: " & strMorphDictFile, -1)
            Exit Sub
          End If
        Else
          modAux.Status("Loading morphology dictionary information...", -1)
          If (Not modXML.ReadDataset(strMorphDictScheme, strMorphDictFile, tdlMorphDict)) Then
            Logging("Could not read OE morphological information dictionary: " & strMorphDictFile, True)
            modAux.Status("Could not read OE morphological information dictionary: " & strMorphDictFile, -1)
            Exit Sub
          End If
          ' A forced reload keeps the other tables of the file but empties Morph. Accepting the
          ' changes makes the empty table the new unchanged baseline.
          If (bForce) Then
            modUtil.ClearTable(tdlMorphDict.Tables("Morph"))
            tdlMorphDict.AcceptChanges()
          End If
        End If
      End If
      ' The remains file sits beside the dictionary: MorphDictOE.xml has MorphDictOE_Remain.xml,
      ' and another dictionary brings its own. Without that file the remains start empty.
      If (strMorphDictFile <> "") AndAlso (strMorphRemainFile <> Path.ChangeExtension(strMorphDictFile, Nothing) & "_Remain.xml") Then
        strMorphRemainFile = Path.ChangeExtension(strMorphDictFile, Nothing) & "_Remain.xml" : tdlRemain = Nothing
      End If
      If (tdlRemain Is Nothing) AndAlso (strMorphRemainFile <> "") AndAlso (Not File.Exists(strMorphRemainFile)) Then modXML.CreateDataSet(strMorphDictScheme, tdlRemain)
      ' Read the remains dictionary
      If (tdlRemain Is Nothing) AndAlso (strMorphRemainFile <> "") AndAlso
         (Not modXML.ReadDataset(strMorphDictScheme, strMorphRemainFile, tdlRemain)) Then
        Logging("Could not read remain dictionary: " & strMorphRemainFile, True)
        modAux.Status("Could not read remain dictionary: " & strMorphRemainFile, -1)
        ' This failure also skips the OE lexicon step and the ready status below.
        Exit Sub
      End If
      ' This test sits outside the load block, so the OE lexicon is processed on every call, even
      ' when the dictionary was not reloaded. The match is case-sensitive, and the default name
      ' MorphDictOE.xml satisfies it.
      If (InStr(strMorphDictFile, "OE.xml") > 0) AndAlso (Not modMorph.MorphReadTaggedLexicon()) Then
        Logging("Could not process OE lemma's dictionary", True)
        modAux.Status("Could not process OE lemma's dictionary", -1)
        Exit Sub
      End If
      modAux.Status("ready", -1)
    Catch ex As Exception
      modUtil.HandleErr("modMain/MorphDictIni error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   FeatDictInit
  ' Goal:   Create or reset the feature dictionary table
  ' ------------------------------------------------------------------------------------
  Public Function FeatDictInit(ByVal bReset As Boolean) As Boolean
    Try
      ' The table is built only once, with six string columns. On that first call bReset has no
      ' effect, since the new table is already empty.
      If (tblFeatDict Is Nothing) Then
        tblFeatDict = New DataTable("FeatDict")
        With tblFeatDict
          .Columns.Add("Vern", System.Type.GetType("System.String"))
          .Columns.Add("Bare", System.Type.GetType("System.String"))
          .Columns.Add("Seek", System.Type.GetType("System.String"))
          .Columns.Add("Period", System.Type.GetType("System.String"))
          .Columns.Add("Cat", System.Type.GetType("System.String"))
          .Columns.Add("Type", System.Type.GetType("System.String"))
        End With
      ElseIf (bReset) Then
        ' A reset keeps the column layout and removes only the rows.
        modUtil.ClearTable(tblFeatDict)
      End If
      Return True
    Catch ex As Exception
      modUtil.HandleErr("modMain/FeatDictInit error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ==========================================================================================
  ' Name:     MakeFeatDict
  ' Goal:     Add a feature to the dictionary
  ' History:
  '           5/09/2013  Created
  '
  ' ==========================================================================================
  Function MakeFeatDict(ByVal strCategory As String, Optional ByVal strFile As String = "") As Boolean
    Dim strType As String = ""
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
              strType = .Item("Type")
              ' Walk through list of possible periods
              For j = 0 To UBound(arPeriod)
                ' Access the period and split it
                If .Item(arPeriod(j)).ToString <> "" Then
                  ' A cell holds "|"-separated verns. Each is stored with the row's Type under
                  ' that period, not under strCurrentPeriod.
                  arItem = Split(.Item(arPeriod(j)), "|")
                  ' Walk through block of values throughout the period
                  For k = 0 To UBound(arItem)
                    If AddFeatDict(strCategory, strType, arPeriod(j), arItem(k)) = False Then Return False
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
      If BareAndSeek(strWord, strBare, strSeek) = False Then Return ""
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
      If ReadPsdxDoc(strFile, xdThis) Then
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
      With frmMain.tbGenLog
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
          If Not frmMain.LoadPsdx(strFile, True, 0) Then Return False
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
      If strFile <> GetTableSetting(tdlSettings, "Recent1", "") Then
        SetTableSetting(tdlSettings, "Recent1", strFile)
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
    Dim intLine As Integer   ' Number of the line to show (zero-based, in the whole text)

    ' The translation window is moved to the line even when no HTML is built.
    Try
      ' IS there anything to show at all?
      If pdxList.Count = 0 Then Return False

      ' Get the line the caret is in: its rtf line number within the shown section
      intLine = GetEdtLine() + intSectFirst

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




    Public Function MakeChart(ByVal bDoSub As Boolean, ByVal bAllSc As Boolean, ByVal strOutType As String,
      ByVal intV1ptc As Integer, ByVal intV2ptc As Integer, ByVal intSptc As Integer) As Boolean
        'Based on the outlines produced by specified function, produce a chart of the form
        'Visualize each outline with the lexical tree horizontally at each node.
        Dim intV1, intV2, intSlotNumber As Integer
        Dim intPct As Integer
        Dim strChartContent As String = ""
        Dim strSlotChart As String = ""
        Dim strLoc As String = ""
        Dim strEngText, strOrgText As String
        Dim strOutName As String
        Dim intSectionLineFirst, intSectionLineLast As Integer
        Dim ndStart, ndFinish As XmlNode
        Dim ndClauseKid As XmlNode
        Dim drowClause As DataRow
        Dim colstrChart As StringColl = New StringColl
        Dim strWordChart As StringColl = New StringColl

        Try
            If InitChart() = False Then
                Status("Could not initialize [Chart]", -1)
                Return False
            End If

            If bAllSc = True Then
                'Make a chart for the entire corpus

                ndStart = pdxList(0)
                If ndStart Is Nothing Then
                    Status("MakeChart error: cannot find first line", -1)
                    Return False
                End If
                ndFinish = pdxList(pdxList.Count - 1)
            Else
                'Make a chart for the current section
                ndStart = pdxSection(intCurrentSection)
                If ndStart Is Nothing Then
                    Status("MakeChart error: cannot find first line", -1)
                    Return False
                End If

                If intCurrentSection = pdxSection.Count - 1 Then
                    ' The last section has no following section start, so it runs to the last
                    ' forest sibling.
                    ndFinish = ndStart.SelectSingleNode("./following-sibling::forest[last()]")
                Else
                    ' A section ends on the sibling just before the next section's first forest.
                    ndFinish = pdxSection(intCurrentSection + 1)
                    ndFinish = ndFinish.PreviousSibling
                End If
            End If

            If ndFinish Is Nothing Then
                ' With no finish node, the bound falls back to the corpus line count, so the loop
                ' then stops at the last sibling.
                intSectionLineLast = pdxList.Count
            Else
                ' The line count is the forestId span of the range, counted inclusively. For
                ' example, start forestId 12 and finish forestId 20 give 9 lines, and this bounds
                ' the loop below.
                intSectionLineLast = CInt(CDbl(ndFinish.Attributes("forestId").Value) -
                         CDbl(ndStart.Attributes("forestId").Value) + 1)
            End If

            colstrChart.Add("<html><head><style type=""Text/css"">" & vbCrLf &
                 "tr.top td { border-top: 1px solid black; }" & vbCrLf &
                 "tr.bottom td { border-bottom: 1px solid black; }" & vbCrLf &
                 "tr.row td:first-child { border-left: thin solid black; }" & vbCrLf &
                 "tr.row td:last-child { border-right: thin solid black; }" & vbCrLf &
                 "td.verb { background: lightyellow; }" & vbCrLf &
                 "</style></head><body>", "")
            strWordChart.Add("<table><tr><td>Line</td><td>Const</td><td>Text</td></tr>", "")

            intSectionLineFirst = 1
            ' The loop stops at whichever comes first: the end of the siblings or the computed
            ' line count.
            Do While (Not ndStart Is Nothing) AndAlso (intSectionLineFirst <= intSectionLineLast)
                intPct = (intSectionLineFirst * 100) \ intSectionLineLast
                Status("Charting " & intPct & "%", intPct)
                If GetForestLoc(ndStart, strLoc) = False Then
                    Status("MakeChart error: cannot find location of line " & intSectionLineFirst, -1)
                    Return False
                End If
                strEngText = GetSeg(ndStart, strCurrentTransLang)
                strOrgText = GetSeg(ndStart, "org")
                strWordChart.Add("<tr><td>" & strLoc & "</td><td>", "")

                ' Add the full vernacular text to Chart table first
                drowClause = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                drowClause("Vern") = strOrgText
                drowClause("Eng") = strEngText
                drowClause("LocId") = strLoc
                drowClause("Type") = "Full"

                ndClauseKid = ndStart.FirstChild
                Do Until ndClauseKid Is Nothing
                    If ndClauseKid.Name = "eTree" Then
                        ' if this is the main clausal consituent in the funtional category vector
                        If DoLike(ndClauseKid.Attributes("Label").Value, "IP-MAT*|S|CP-QUE*|CP-EXL*") Then
                            drowClause = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            drowClause("Vern") = NodeText(ndClauseKid, False)
                            drowClause("Eng") = "" ' This is a manual field - no translation for now
                            drowClause("LocId") = strLoc
                            ' A few samples of how to evaluate the label
                            If DoLike(ndClauseKid.Attributes("Label").Value, "CP-QUE*|CP-EXL*") Then
                                drowClause("Type") = "MainWh"
                            Else
                                drowClause("Type") = "Main"
                            End If
                            strWordChart.Add(ChartNode(ndClauseKid, drowClause, bDoSub, False), "")
                            ' This is a sub clause
                        ElseIf DoLike(ndClauseKid.Attributes("Label").Value, "IP*|SBAR") Then
                            drowClause = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            drowClause("Vern") = NodeText(ndClauseKid, False)
                            drowClause("Eng") = "" ' This is a manual field - no translation for now
                            drowClause("LocId") = strLoc
                            ' A few samples of how to evaluate the label
                            If DoLike(ndClauseKid.Attributes("Label").Value, "IP-IMP*") Then
                                drowClause("Type") = "MainImp"
                            Else
                                drowClause("Type") = "Sub"
                            End If
                            ' Subordinate clauses always get a Clause row, but their word-order
                            ' text is only added for "Chart" output.
                            If strOutType = "Chart" Then
                                strWordChart.Add(
                 ChartNode(ndClauseKid, drowClause, bDoSub, drowClause("Type") = "Sub"), "")
                            End If
                        ElseIf ndClauseKid.Attributes("Label").Value <> "CODE" Then
                            strWordChart.Add("(" & ndClauseKid.Attributes("Label").Value & " " & NodeText(ndClauseKid, False) & ")", "")
                        End If
                    End If
                    ndClauseKid = ndClauseKid.NextSibling
                Loop

                strWordChart.Add("</td><td>" & strOrgText & "</td></tr>", "")
                ' Conditionally add the full English text to WordChart
                If strEngText <> "" Then strWordChart.Add("<tr><td colspan=2>-</td><td>" & strEngText & "</td></tr>", "")
                ndStart = ndStart.NextSibling
                intSectionLineFirst = intSectionLineFirst + 1
            Loop
            strWordChart.Add("</table>", "")

            Select Case strOutType
                Case "WordOrder"
                    colstrChart.Add(strWordChart.Text, "")
                Case "Chart"
                    'Add Chart Slotting
                    colstrChart.Add("<h1>Slotting</h1>", "")
                    ' intSlotNumber, intV1 and intV2 are not set anywhere else in this function.
                    ' The quantity and table steps use whatever values they hold after this call.
                    ' A failure here is only logged, and the report is still written.
                    If Not DoChartSlots(intSlotNumber, intV1ptc, intV2ptc, intSptc, intV1, intV2, strSlotChart) Then
                        Logging("Problem determining chart slots", True)
                    End If
                    colstrChart.Add(strSlotChart, "")
                    colstrChart.Add(DoChartQuant(intSlotNumber, intV1, intV2), "")
                    colstrChart.Add(DoChartTable(intSlotNumber, intV1, intV2), "")
            End Select
            colstrChart.Add("</body></html>", "")
            strChartContent = colstrChart.Text
            ' For example, "C:\a\text.psdx" with "Chart" becomes "C:\a\text_Chart.htm". An
            ' existing file is overwritten.
            strOutName = Path.GetDirectoryName(strCurrentFile) & "\" & Path.GetFileNameWithoutExtension(strCurrentFile) & "_" & strOutType & ".htm"
            File.WriteAllText(strOutName, strChartContent, System.Text.Encoding.UTF8)
            frmMain.wbReport.DocumentText = strChartContent
            Status("File has been saved: " & strOutName, -1)
            ' The chart DataSet is saved next to the source file as "<name>_chart.xml".
            strOutName = Path.GetDirectoryName(strCurrentFile) & "\" & Path.GetFileNameWithoutExtension(strCurrentFile) & "_chart.xml"
            tdlChart.WriteXml(strOutName)
            Return True

        Catch ex As Exception
            HandleErr("modMain/MakeChart error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function
    Private Function DoChartQuant(ByVal intSlotNumber As Integer, ByVal intV1 As Integer, ByVal intV2 As Integer) As String
        Dim drowC(), drowSo() As DataRow
        Dim strOut As StringColl = New StringColl
        Dim intSlot, intClause, intCCTot As Integer
        Dim dbEntropy, dbUsage, dbFit As Double
        Dim colstrLabels As StringColl = New StringColl

        Try
            If tdlChart Is Nothing Then Return ("")
            If tdlChart.Tables("Clause").Rows.Count = 0 Then Return ("")
            If tdlChart.Tables("Const").Rows.Count = 0 Then Return ("")

            strOut.Add("<h3>Chart quantities</h3><table><tr><td><b>Slot</b></td><td><b>Entropy</b></td><td><b>Usage</b></td><td><b>Fit</b></td></tr>", "")


            drowC = tdlChart.Tables("Clause").Select("", "ClauseId ASC")
            If drowC.Length = 0 Then Return ("")

            For intSlot = 1 To intSlotNumber
                Dim intPct As Integer = (100 * intSlot) \ intSlotNumber
                Status("Quantities " & intPct & "%", intPct)
                ' For each slot, cycle through each clause, find its constituent (if any)
                ' in the current slot, get its label, and record if that label is new.
                ' Then determine entropy, usage, and fit for that slot.
                intCCTot = 0
                colstrLabels.Clear()
                ' A clause counts once per slot, and only the label of its first constituent in
                ' that slot is recorded.
                For intClause = 0 To drowC.Length - 1
                    drowSo = tdlChart.Tables("Const").Select("ClauseId=" & drowC(intClause)("ClauseId") & _
                                       " AND SlotNo=" & intSlot)
                    If drowSo.Length > 0 Then
                        intCCTot = intCCTot + 1
                        colstrLabels.AddUnique(drowSo(0)("Label").ToString, "")
                    End If
                Next intClause
                ' Entropy is distinct labels per filled clause, times 100. For example, 3 labels
                ' over 12 filled clauses gives 25. With one or no filled clause it is -1.
                If intCCTot > 1 Then
                    dbEntropy = 100 * (CDbl(colstrLabels.Count()) / CDbl(intCCTot))
                Else
                    dbEntropy = -1
                End If
                ' Share of all clauses that fill this slot. For example, 12 of 40 gives 30.
                dbUsage = 100 * (CDbl(intCCTot) / CDbl(drowC.Length))
                ' For example, Log(30 / 25) is about 0.18. When entropy is -1, the ratio is not
                ' positive and Math.Log yields NaN, or -Infinity when the share is 0.
                dbFit = Math.Log(dbUsage / dbEntropy)
                ' Each row contains its slot number, so AddUnique never drops a row here.
                strOut.AddUnique("<tr><td>" &
                            intSlot & "</td><td>" & Format(dbEntropy, "0.00") & "</td><td>" &
                            Format(dbUsage, "0.00") & "</td><td>" & Format(dbFit, "0.00") & "</td></tr>", "")
            Next intSlot
            strOut.Add("</table>", "") ' Close out the table

            Return strOut.Text
        Catch ex As Exception
            HandleErr("modMain/DoChartQuant error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ("")
        End Try
    End Function
    Private Function DoChartTable(ByRef intSlotNumber As Integer, ByVal intV1 As Integer, ByVal intV2 As Integer) As String
        Dim i, J, x, intPct, intClauseId As Integer
        Dim strText, strLabel As String
        Dim strOut As StringColl = New StringColl

        Try
            If tdlChart Is Nothing Then Return ("")
            If tdlChart.Tables("Clause").Rows.Count = 0 Then Return ("")
            If tdlChart.Tables("Const").Rows.Count = 0 Then Return ("")

            strOut.Add("<table><tr class=""bottom""><td><b>LocId</b></td>", "")
            Dim drowC(), drowSo() As DataRow
            For i = 1 To intSlotNumber
                ' Slot 1 is always headed Conj, even if intV1 or intV2 equals 1. Its cells are
                ' still shaded as a verb slot in that case.
                If i = 1 Then
                    strOut.Add("<td><b>Conj</b></td>", "")
                ElseIf i = intV1 Then
                    strOut.Add("<td><b>V1</b></td>", "")
                ElseIf i = intV2 Then
                    strOut.Add("<td><b>V2</b></td>", "")
                Else
                    strOut.Add("<td><b>Slot" & i & "</b></td>", "")
                End If
            Next i
            strOut.Add("</tr>", "")
            drowC = tdlChart.Tables("Clause").Select("", "ClauseId ASC")
            For i = 0 To drowC.Length - 1
                intPct = (100 * (i + 1)) \ drowC.Length
                Status("Charting " & intPct & "%", intPct)
                ' Clauses without constituent rows under the "Clause_Const" relation are left out
                ' of the table.
                If drowC(i).GetChildRows("Clause_Const").Length > 0 Then
                    intClauseId = drowC(i)("ClauseId")
                    ' Create vernacular constituent text line
                    strOut.Add("<tr><td>" & drowC(i)("LocId") & "</td>", "")

                    'Do the language first
                    For J = 1 To intSlotNumber
                        drowSo = tdlChart.Tables("Const").Select("ClauseId=" & intClauseId &
                                                                 " AND SlotNo='" & J & "'")
                        strText = ""
                        ' A single constituent shows only its text. Several show "(Label Text)"
                        ' joined by line breaks, and an empty slot leaves the cell blank.
                        If drowSo.Length = 1 Then
                            strText = drowSo(0)("Text")
                        Else
                            ' Multiple constituents in this slot here
                            For x = 0 To drowSo.Length - 1
                                If strText <> "" Then
                                    strText = strText & "<br>"
                                End If

                                strText = strText & "(" &
                                   drowSo(x)("Label") & " " & drowSo(x)("Text") & ")"
                            Next x
                        End If
                        If J = intV1 OrElse J = intV2 Then
                            ' Mark any verb slots (if marked)
                            strOut.Add("<td class=""verb"">" & strText & "</td>", "")
                        Else
                            strOut.Add("<td>" & strText & "</td>", "")
                        End If
                    Next J
                    strOut.Add("</tr>", "")
                    'Do the label now
                    If drowC(i)("Type") = "Main" Then
                        strOut.Add("<tr class=""bottom""><td>&nbsp;</td>", "")
                    Else
                        strOut.Add("<tr class=""bottom""><td><font color='red' size='1'>" & drowC(i)("Type") & "</font></td>", "")
                    End If
                    For J = 1 To intSlotNumber
                        drowSo = tdlChart.Tables("Const").Select("ClauseId=" & intClauseId &
                                                                 " AND SlotNo='" & J & "'")
                        ' The label text starts non-empty, so every label is preceded by a space.
                        strLabel = "<font color='blue' size='1'>"
                        For x = 0 To drowSo.Length - 1
                            If strLabel <> "" Then strLabel = strLabel & " "
                            strLabel = strLabel & drowSo(x)("Label")
                            If drowSo(x)("Label").ToString = "" Then strLabel = strLabel & "&nbsp;"
                        Next x
                        ' An empty slot gets a non-breaking space so the label cell is not empty.
                        If drowSo.Length = 0 Then strLabel = strLabel & "&nbsp;"
                        If J = intV1 OrElse J = intV2 Then
                            strOut.Add("<td class=""verb"">" & strLabel & "</font></td>", "")
                        Else
                            strOut.Add("<td>" & strLabel & "</font></td>", "")
                        End If
                    Next J

                    strOut.Add("</tr>", "")

                End If
            Next i

            strOut.Add("</table>", "")

            Return strOut.Text
        Catch ex As Exception
            HandleErr("modMain/DoChartTable error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ("")
        End Try

    End Function



  '--generates slot numbers for chart constituents (consts) in tdlChart
  Private Function DoChartSlots _
    (ByRef intSlotNumber As Integer, intV1perc As Integer, intV2perc As Integer, intSperc As Integer, _
     ByRef intV1 As Integer, ByRef intV2 As Integer, ByRef strMsg As String) _
    As Boolean

    Dim colInitial As New Collection
    Dim intClauseId As Integer
    Dim dtrLast As DataRow, dtrChildren() As DataRow, dtr As DataRow

    Try
      ' Returns False without touching intSlotNumber when the chart is missing or either table is
      ' empty.
      If (tdlChart Is Nothing) Then Return False
      If tdlChart.Tables("Clause").Rows.Count = 0 Then Return False
      If tdlChart.Tables("Const").Rows.Count = 0 Then Return False

      ' At least two columns always exist, since a non-Conj first constituent takes column 2.
      intSlotNumber = 2

      'now go through children; if the 1st is Conj give it slot 1, else slot 2
      Dim intXX As Integer, intChild As Integer, intPercentComplete As Integer, strCompareField As Object
      Dim intExtra As Integer, intV1slot As Integer, intV2slot As Integer
      Dim x As Integer, intMin As Integer, intMax As Integer
      Dim intSbjSlot As Integer, intSlot As Integer, intPrevSlot As Integer
      Dim intOblCounter As Integer, intLastSlot As Integer
      Dim dtrClauses() As DataRow

      ' This pass covers only clauses whose Type is not 'Full'; later phases treat all clauses.
      dtrClauses = tdlChart.Tables("Clause").Select("Type <> 'Full'", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        ' Using intXX + 1 makes the last clause report exactly 100, e.g. 3 clauses give 33, 66,
        ' 100.
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Conjunctions " & intPercentComplete & "%", intPercentComplete)

        ' Child-row order is treated as word order throughout; every phase compares neighbouring
        ' children.
        dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

        intSlot = 1

        If dtrChildren.Length > 0 Then

          dtr = dtrChildren(0)
          If dtr IsNot Nothing Then
            ' A leading Conj takes column 1; any other first constituent starts at column 2.
            If (dtr("Label") = "Conj") Then
              dtr("SlotNo") = 1
            Else
              dtr("SlotNo") = 2
              intSlot = 2
            End If
          End If

          dtrLast = dtr
          For intChild = 1 To dtrChildren.Length - 1
            dtr = dtrChildren(intChild)
            If (dtrLast Is Nothing) Then
              intSlot = intSlot + 1
              dtr("SlotNo") = intSlot
              If (intSlot > intSlotNumber) Then intSlotNumber = intSlot
            Else
              ' Appos and a run of equal labels share the preceding constituent's column; any
              ' other label opens the next column.
              If (dtr("Label") = "Appos") Then
                dtr("SlotNo") = intSlot
              ElseIf (dtr("Label") = dtrLast("Label")) Then
                dtr("SlotNo") = intSlot
              Else
                intSlot = intSlot + 1
                dtr("SlotNo") = intSlot
                If (intSlot > intSlotNumber) Then intSlotNumber = intSlot
              End If
            End If

            dtrLast = dtr
          Next
        End If
      Next

      '#### Phase One: get the basic, pre-V1 slots

      'conflate the adverbial constituents before V1 into one slot
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Conflating " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'v1 exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='V1'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1
            strCompareField = dtrChildren(intChild)("Label")
            If (strCompareField = "V1") Then
              Exit For
            ElseIf (strCompareField = "AP" Or _
                    strCompareField = "PP" Or _
                    strCompareField = "PpCl" Or _
                    strCompareField = "SubCl" Or _
                    strCompareField = "AdjP") Then
              ' The first pre-V1 adverbial keeps its slot; each later one takes that slot and all
              ' children after it move one column left to close the gap. Example: AP 2, PP 3, V1 4
              ' becomes AP 2, PP 2, V1 3.
              If (intSlot < 0) Then
                intSlot = dtrChildren(intChild)("SlotNo")
              Else
                dtrChildren(intChild)("SlotNo") = intSlot
                For x = intChild + 1 To dtrChildren.Length - 1
                  dtrChildren(x)("SlotNo") = dtrChildren(x)("SlotNo") - 1
                Next
              End If
            End If
          Next
        End If
      Next

      'make another pass to get V1
      strMsg = ""
      ' strMsg was just cleared and now collects each frequency table as HTML. V1 defaults to
      ' column 3 when the cut-off is never exceeded; V2 below uses intV1 as its minimum.
      If GetChartSlot("V1", intV1perc, 2, intV1, strMsg) = False Then
        modAux.Status("Could not get V1 slot", -1)
        Return False
      End If

      'find out how much to shift V1 and the right argts
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting V1 " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'v1 exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='V1'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          'find V1
          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1

            If (dtrChildren(intChild)("Label") = "V1") Then
              'v1
              If (dtrChildren(intChild)("SlotNo") >= intV1) Then
                'already fixed
                Exit For
              Else
                ' V1 and every constituent after it shift by the same amount, keeping their
                ' relative spacing.
                intExtra = intV1 - dtrChildren(intChild)("SlotNo")
                For x = intChild To dtrChildren.Length - 1
                  dtrChildren(x)("SlotNo") = dtrChildren(x)("SlotNo") + intExtra
                Next
                ' After the loop x equals the child count, so x - 1 is the last child; its new
                ' slot is the widest reached and can raise the column count.
                If (dtrChildren(x - 1)("SlotNo") > intSlotNumber) Then
                  intSlotNumber = dtrChildren(x - 1)("SlotNo")
                End If

                'v1 already there, don't continue
                Exit For
              End If
            End If
          Next
        End If
      Next

      '#### Phase Two: V2

      'get the V2 slot
      If GetChartSlot("V2", intV2perc, intV1, intV2, strMsg) = False Then
        modAux.Status("Could not get V2 slot", -1)
        Return False
      End If

      'find out how much to shift V2 and the right argts
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting V2 " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'v2 exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='V2'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          'find V2
          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1

            If (dtrChildren(intChild)("Label") = "V2") Then
              'v2
              If (dtrChildren(intChild)("SlotNo") >= intV2) Then
                'already fixed
                Exit For
              Else
                intExtra = intV2 - dtrChildren(intChild)("SlotNo")
                For x = intChild To dtrChildren.Length - 1
                  dtrChildren(x)("SlotNo") = dtrChildren(x)("SlotNo") + intExtra
                Next
                ' As for V1, x - 1 is the last child here, so the shifted tail can widen the
                ' chart.
                If (dtrChildren(x - 1)("SlotNo") > intSlotNumber) Then
                  intSlotNumber = dtrChildren(x - 1)("SlotNo")
                End If
                Exit For
              End If
            End If
          Next
        Else
          'no v2 in this clause, push the constituents from the V2 slot onwards one slot to the right
          dtrChildren = tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND SlotNo >= " & intV2, "SlotNo ASC")
          For intChild = 0 To dtrChildren.Length - 1
            dtr = dtrChildren(intChild)
            dtr("SlotNo") = dtr("SlotNo") + 1
            If (dtr("SlotNo") > intSlotNumber) Then intSlotNumber = dtr("SlotNo")
          Next
        End If
      Next

      '#### Phase Three:  subject

      'get the Sbj
      If GetChartSlot("S", intSperc, 2, intSbjSlot, strMsg) = False Then
        modAux.Status("Could not get Sbj slot", -1)
        Return False
      End If

      'check if sbj has landed on v2 slot
      If intV2 = intSbjSlot Then
        If (intSbjSlot > 2) Then
          intSbjSlot = intSbjSlot - 1
          strMsg = strMsg & "<br>Sbj slot shifted left to avoid collision with V2 slot" & vbCrLf
        End If
      End If
      If intV1 = intSbjSlot Then
        If (intSbjSlot > 2) Then
          intSbjSlot = intSbjSlot - 1
          strMsg = strMsg & "<br>Sbj slot shifted left to avoid collision with V1 slot" & vbCrLf
        End If
      End If
      If intV1 = intSbjSlot OrElse intV2 = intSbjSlot Then
        strMsg = strMsg & "<br>Sbj slot collides with V1 or V2 slot, but this is unavoidable here" & vbCrLf
      End If

      'find out how much to shift S and the right argts
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting S " & intPercentComplete & "%", intPercentComplete)
        intClauseId = dtrClauses(intXX).Item("ClauseId")

        'S exists
        If tdlChart.Tables("Const").Select("ClauseId = " & intClauseId & " AND Label='S'").Length > 0 Then

          dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")

          'find S
          intSlot = -1
          For intChild = 0 To dtrChildren.Length - 1
            If (dtrChildren(intChild)("Label") = "S") Then
              intSlot = dtrChildren(intChild)("SlotNo")
              If intSlot >= intSbjSlot Then
                Exit For
              ElseIf intSlot < intV1 - 1 Then
                ' When at least two constituents follow S, S moves up next to the one after it;
                ' otherwise it goes just before the V1 column.
                If intChild + 1 < dtrChildren.Length - 1 Then
                  intLastSlot = dtrChildren(intChild + 1)("SlotNo")
                  If intSlot >= intLastSlot - 1 Then Exit For
                  dtrChildren(intChild)("SlotNo") = intLastSlot - 1
                Else
                  dtrChildren(intChild)("SlotNo") = intV1 - 1
                End If
                Exit For
              End If
            End If
          Next
        End If
      Next

      'final adverbial, infinitive and subordinate clauses all go into the last slot
      dtrClauses = tdlChart.Tables("Clause").Select("", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Shifting final clauses " & intPercentComplete & "%", intPercentComplete)
        dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")
        If dtrChildren.Length > 0 Then
          intChild = dtrChildren.Length - 1
          If (DoLike(dtrChildren(intChild)("Label"), "AdvCl|InfCl|SubCl")) Then
            ' intSlotNumber is the widest column tracked so far, so these clauses share the
            ' rightmost column wherever the shifts left them.
            dtrChildren(intChild)("SlotNo") = intSlotNumber
          End If
        End If
      Next

      'now that final clauses have been done:
      'time to count the XPs in the middlefield.
      Dim intXP As Integer, strClause As String, intV1ch As Integer, intV2ch As Integer
      intXP = 0
      intOblCounter = 0

      dtrClauses = tdlChart.Tables("Clause").Select("Type LIKE 'Sub*'", "ClauseId ASC")

      For intXX = 0 To dtrClauses.Length - 1
        intPercentComplete = 100 * (intXX + 1) \ dtrClauses.Length
        modAux.Status("Middlefield " & intPercentComplete & "%", intPercentComplete)

        dtrChildren = dtrClauses(intXX).GetChildRows("Clause_Const")
        intV1ch = -1
        intV2ch = -1
        For intChild = 0 To dtrChildren.Length - 1
          If (dtrChildren(intChild)("Label") = "V1") Then
            intV1ch = intChild
          ElseIf (dtrChildren(intChild)("Label") = "V2") Then
            intV2ch = intChild
            Exit For
          End If
        Next

        ' Index 0 is excluded, so a clause starting with V1 is not counted; intV1ch is the last V1
        ' before the first V2, and a V2 ahead of every V1 leaves the clause out.
        If intV1ch > 0 AndAlso intV2ch > 0 Then
          'count the arguments between V1 and V2
          intOblCounter = intOblCounter + 1
          ' One constituent between V1 and V2 is marked red unless its label matches
          ' NEG*|Neg*|AP|FP|ALSO; two or more are always red; adjacent verbs are listed unmarked.
          If intV1ch + 2 = intV2ch Then
            If (Not DoLike(dtrChildren(intV1ch + 1)("Label"), "NEG*|Neg*|AP|FP|ALSO")) Then
              intXP = intXP + 1
              strMsg = strMsg & "<br><font color='red'>" & intOblCounter & " " & ChartClause(dtrChildren) & "</font>" & vbCrLf
            End If
          ElseIf intV1ch + 2 < intV2ch Then
            intXP = intXP + 1
            strMsg = strMsg & "<br><font color='red'>" & intOblCounter & " " & ChartClause(dtrChildren) & "</font>" & vbCrLf
          Else
            strMsg = strMsg & "<br>" & intOblCounter & " " & ChartClause(dtrChildren) & vbCrLf
          End If
        End If
      Next

      strMsg = strMsg & "<br>V1...V2 = " & intOblCounter & " while V1-XP-V2 = " & intXP & vbCrLf

      ' The slot count is prepended so it heads the report.
      strMsg = "<br>Number of slots = " & intSlotNumber & "<br><br>" & strMsg & vbCrLf

      modAux.Status("", -1)

      Return True

    Catch ex As Exception
      HandleErr("modMain/DoChartSlots error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Renders each constituent as [Label text] separated by spaces; Nothing yields an empty string.
  ''' </summary>
  Private Function ChartClause(ByRef dtrChildren() As DataRow) As String
    Dim strReturn As String, intChild As Integer

    strReturn = ""
    Try
      If (dtrChildren Is Nothing) Then Return ""
      For intChild = 0 To dtrChildren.Length - 1
        If strReturn <> "" Then strReturn = strReturn & " "
        strReturn = strReturn & "[" & dtrChildren(intChild)("Label") & " " & VernToEnglish(dtrChildren(intChild)("Text")) & "]"
      Next

      Return strReturn
    Catch ex As Exception
      HandleErr("modMain/ChartClause error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  '--gets the slot at which the cumulative frequency of a label in main clauses exceeds the given percentage
  Private Function GetChartSlot _
    (strLabel As String, dblPerc As Double, intMinSlot As Integer, ByRef intSlot As Integer, ByRef strMsg As String) As Boolean

    Dim intX As Integer
    Dim dtrs() As DataRow, intMin As Integer, intMax As Integer, intFreq() As Integer
    Dim dblTotal As Double, dblCount As Double
    Dim strBegin As String = "(Parent.Type = 'Main') AND Label='"

    Try
      ' Parent.Type reads the Type of the related Clause row; DataTable expressions allow this
      ' only while Const has a single parent relation.
      dtrs = tdlChart.Tables("Const").Select(strBegin & strLabel & "'", "SlotNo ASC")

      ' With no main-clause constituent of this label, intSlot keeps the caller's value, nothing
      ' is reported and the result is still True.
      If dtrs.Length > 0 Then
        dblTotal = dtrs.Length
        intMin = dtrs(0).Item("SlotNo")
        intMax = dtrs(dtrs.Length - 1).Item("SlotNo")
        intSlot = intMinSlot + 1
        strMsg = strMsg & vbCrLf & "<br>Frequencies for " & strLabel & ":" & vbCrLf
        ' A label found at one slot only takes that slot, ignoring the cut-off and intMinSlot.
        If intMin = intMax Then
            intSlot = intMin
            strMsg = strMsg & "<br>(minimum and maximum slot both are " & intMin & ")" & vbCrLf
        Else
            strMsg = strMsg & "<table><tr><td>Position</td><td>Frequency</td><td>Percentage</td></tr>" & vbCrLf
            ReDim intFreq(intMax - intMin)
            dblCount = 0
            For intX = intMin To intMax
                intFreq(intX - intMin) = tdlChart.Tables("Const").Select(strBegin & strLabel & "' AND SlotNo = " & intX).Count
                dblCount = dblCount + intFreq(intX - intMin)
                strMsg = strMsg & "<tr><td>" & intX & "</td><td>" & intFreq(intX - intMin) & "</td><td>" & Format(100 * dblCount / dblTotal, "0.0") & "%</td></tr>" & vbCrLf
            Next
            strMsg = strMsg & "</table>" & vbCrLf
            dblCount = 0
            ' Picks the first slot where the running percentage strictly exceeds dblPerc. Example:
            ' slots 2, 2, 3, 4 give 50, 75, 100 percent, so a cut-off of 60 yields slot 3. At 100
            ' or more no slot qualifies and intSlot stays intMinSlot + 1.
            For intX = 0 To intMax - intMin
                dblCount = dblCount + intFreq(intX)
                If 100 * dblCount / dblTotal > dblPerc Then
                    intSlot = intX + intMin
                    Exit For
                End If
            Next
        End If
        strMsg = strMsg & "<br>Cut-off = " & Format(dblPerc, "0") & " > " & strLabel & " slot = " & intSlot & "<p></p>" & vbCrLf
      End If

      Return True
    Catch ex As Exception
      HandleErr("modMain/GetChartSlot error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function AddChartConst _
    (ByRef dtrParent As DataRow, ByVal strLabel As String, ByVal strText As String) As Boolean

    Dim dtr As DataRow

    Try
      If dtrParent Is Nothing Then Return False

      dtr = AddOneDataRowWithParent(tdlChart, "Const", "ConstId", dtrParent)
      dtr.Item("Label") = strLabel
      dtr.Item("Text") = strText
      ' SlotNo -1 marks a constituent not yet placed; ClauseId is copied so Select filters on
      ' ClauseId find the row.
      dtr.Item("SlotNo") = -1
      dtr.Item("ClauseId") = dtrParent.Item("ClauseId")
      Return True

    Catch ex As Exception
      HandleErr("modMain/AddChartConst error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function



    'Chart building

    Public Function ChartNode(ByRef ndxThis As XmlNode, ByRef dtrParent As DataRow, ByVal bDoSub As Boolean,
      ByVal bIsSubCl As Boolean) As String

        Dim ndxChild As XmlNodeList = Nothing   ' child list
        Dim dtrChild As DataRow = Nothing
        Dim strLabel As String                  ' child's label
        Dim strText As String = ""              ' child's text
        Dim strResult As String                 ' return result
        Dim clsHead As New StringColl
        Dim clsMod As New StringColl
        Dim clsTemp As New StringColl           ' temporary list of invariable labels
        Dim ii As Integer                       ' loop integer
        Dim intVerbPos As Integer = -1          ' position of basic verb
        Dim intModPos As Integer = -1           ' position of modal verb
        Dim bSubject As Boolean = False         ' subject already there

        Try
            If ndxThis Is Nothing Then Return ""
            If ndxThis.Name <> "eTree" Then Return ""

            ' For a sub-clause with a C child, the constituents before its IP are charted on this
            ' row. ndxChild is then replaced by the IP's children, so the main loop charts the
            ' IP's contents.
            If bIsSubCl AndAlso ndxThis.SelectSingleNode("./child::eTree[@Label = 'C']") IsNot Nothing Then

                ' If is sub-clause, look into conjuction
                ndxChild = ndxThis.SelectNodes("./child::eTree")
                For ii = 0 To (ndxChild.Count - 1)
                    strLabel = ndxChild(ii).Attributes("Label").Value
                    strText = VernToEnglish(NodeText(ndxChild(ii), False))
                    If strLabel = "C" Then
                        clsHead.Add("C", "")
                        AddChartConst(dtrParent, "C", strText)
                    ElseIf strLabel Like "FP*" Then
                        clsHead.Add("FP", "")
                        AddChartConst(dtrParent, "FP", strText)
                    ElseIf strLabel Like "IP*" Then
                        ' ndxChild has just been replaced, so the loop must stop at once rather
                        ' than keep indexing the new list.
                        ndxChild = ndxChild(ii).SelectNodes("./child::eTree")
                        Exit For
                    Else
                        clsHead.Add("Other[" & strLabel & "]", "")
                        AddChartConst(dtrParent, "Other[" & strLabel & "]", strText)
                    End If
                Next

            ElseIf bIsSubCl AndAlso (ndxThis.Attributes("Label").Value Like "CONJP*") Then

                ' If is conjunction clause, look at the head
                ndxChild = ndxThis.SelectNodes("./child::eTree")
                For ii = 0 To (ndxChild.Count - 1)
                    strLabel = ndxChild(ii).Attributes("Label").Value
                    strText = VernToEnglish(NodeText(ndxChild(ii), False))

                    If strLabel = "CONJ" Then
                        clsHead.Add("Conj", "")
                        AddChartConst(dtrParent, "Conj", strText)

                    ElseIf strLabel Like "IP*" Then
                        ndxChild = ndxChild(ii).SelectNodes("./child::eTree")
                        Exit For
                    Else
                        clsHead.Add("Other[" & strLabel & "]", "")
                        AddChartConst(dtrParent, "Other[" & strLabel & "]", strText)
                    End If
                Next

            Else
                ndxChild = ndxThis.SelectNodes("./child::eTree")
            End If

            For ii = 0 To (ndxChild.Count - 1)

                ' Children that contain an empty (Star) leaf add nothing to the chart.
                If ndxChild(ii).SelectSingleNode("./child::eLeaf[@Type='Star']") Is Nothing Then

                    strLabel = ndxChild(ii).Attributes("Label").Value
                    strText = VernToEnglish(NodeText(ndxChild(ii), False))

                    ' Branches are tried in order and the first match wins. The finite verb is
                    ' tested before any verb, subject labels before the generic NP*, and PP before
                    ' the AP catch-all.
                    If DoLike(strLabel, strFiniteVerb) Then
                        clsHead.Add("V1", "")
                        AddChartConst(dtrParent, "V1", strText)
                        intVerbPos = clsHead.Count() - 1

                    ElseIf DoLike(strLabel, strAnyVerb) Then
                        clsHead.Add("V2", "")
                        AddChartConst(dtrParent, "V2", strText)
                        intModPos = clsHead.Count() - 1

                    ElseIf DoLike(strLabel, "*NOM*|*SBJ*") AndAlso (Not strLabel Like "*PRD*") Then
                        ' subject can be "hidden"
                        If strText = "" Then strText = "___"
                        ' The first subject-like constituent becomes S, and any further one in the
                        ' same clause is charted as O1.
                        If bSubject Then
                            clsHead.Add("O1", "")
                            AddChartConst(dtrParent, "O1", strText)
                        Else
                            clsHead.Add("S", "")
                            AddChartConst(dtrParent, "S", strText)
                            bSubject = True
                        End If

                    ElseIf DoLike(strLabel, "NP*OB1*|NP*PRD*|NP-ACC*") Then
                        clsHead.Add("O1", "")
                        AddChartConst(dtrParent, "O1", strText)

                    ElseIf DoLike(strLabel, "NP*OB2*|NP-DAT*|NP-INS*") Then
                        clsHead.Add("O2", "")
                        AddChartConst(dtrParent, "O2", strText)

                    ElseIf strLabel Like "NEG" Then
                        clsHead.Add("Neg", "")
                        AddChartConst(dtrParent, "Neg", strText)

                    ElseIf strLabel Like "PP*" Then
                        ' The tb:Like function is resolved through conTb, so conTb must be
                        ' initialised before charting. A PP containing a CP child is charted as
                        ' PpCl.
                        If ndxChild(ii).SelectSingleNode("./child::eTree[tb:Like(string(@Label), 'CP*')]", conTb) Is Nothing Then
                            clsHead.Add("PP", "")
                            AddChartConst(dtrParent, "PP", strText)
                        Else
                            clsHead.Add("PpCl", "")
                            AddChartConst(dtrParent, "PpCl", strText)
                        End If

                    ElseIf DoLike(strLabel, "NP*|ADV*|PTP*|INTJ|FP|ALSO") Then
                        clsHead.Add("AP", "")
                        AddChartConst(dtrParent, "AP", strText)

                    ElseIf strLabel Like "*PRN*" Then
                        clsHead.Add("Appos", "")
                        AddChartConst(dtrParent, "Appos", strText)

                    ElseIf DoLike(strLabel, "CONJ|CONJ-*") Then
                        clsHead.Add("Conj", "")
                        AddChartConst(dtrParent, "Conj", strText)

                    ElseIf strLabel Like "ADJP*" Then
                        clsHead.Add("AdjP", "")
                        AddChartConst(dtrParent, "AdjP", strText)
                        ' ADJP takes the V2 position only when no non-finite verb has been seen
                        ' earlier in the clause.
                        If intModPos < 0 Then intModPos = clsHead.Count() - 1

                    ElseIf DoLike(strLabel, "CP-REL*|CP-CLF*") Then
                        clsHead.Add("RC", "")
                        AddChartConst(dtrParent, "RC", strText)

                    ElseIf DoLike(strLabel, "IP-MAT*|CP-THT*|CP-CAR*|CP-EXL*|CONJP*") Then
                        'complement clause, that is, "subordinate"

                        If bDoSub Then
                            ' IP-MAT and CONJP always get their own Sub clause row. Other
                            ' complement labels get one only when IsSubClause finds an overt
                            ' complementizer; otherwise they stay a single SubCl cell.
                            If IsSubClause(ndxChild(ii)) OrElse DoLike(strLabel, "IP-MAT*|CONJP*") Then
                                dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                                ' Sub-clause rows share the parent's LocId, so all rows of one
                                ' sentence stay linked to the same location.
                                dtrChild("LocId") = dtrParent("LocId")
                                dtrChild("Type") = "Sub"
                                dtrChild("Eng") = ""
                                dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                                ' Only complement clauses recurse with bIsSubCl True, so their
                                ' conjunction or complementizer is looked into. The adverbial,
                                ' infinitive and question branches pass False.
                                clsHead.Add("SubCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, True) & "]", "")
                            Else
                                clsHead.Add("SubCl", "")
                                AddChartConst(dtrParent, "SubCl", strText)
                            End If
                        Else
                            clsHead.Add("SubCl", "")
                            AddChartConst(dtrParent, "SubCl", strText)
                        End If

                    ElseIf DoLike(strLabel, "CP-ADV*|IP-PPL*") Then
                        'adverbial clause
                        If bDoSub Then
                            dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            dtrChild("LocId") = dtrParent("LocId")
                            dtrChild("Type") = "Sub"
                            dtrChild("Eng") = ""
                            dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                            clsHead.Add("AdvCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, False) & "]", "")
                        Else
                            clsHead.Add("AdvCl", "")
                            AddChartConst(dtrParent, "AdvCl", strText)
                        End If

                    ElseIf DoLike(strLabel, "CP-INF*|IP-INF*") Then
                        'infinitive clause
                        If bDoSub Then
                            dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            dtrChild("LocId") = dtrParent("LocId")
                            dtrChild("Type") = "Sub"
                            dtrChild("Eng") = ""
                            dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                            clsHead.Add("InfCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, False) & "]", "")
                        Else
                            clsHead.Add("InfCl", "")
                            AddChartConst(dtrParent, "InfCl", strText)
                        End If

                    ElseIf strLabel Like "CP-QUE*" Then
                        'question clause
                        If bDoSub Then
                            dtrChild = AddOneDataRow(tdlChart, "Clause", "ClauseId", "", True)
                            dtrChild("LocId") = dtrParent("LocId")
                            dtrChild("Type") = "Sub"
                            dtrChild("Eng") = ""
                            dtrChild("Vern") = VernToEnglish(NodeText(ndxChild(ii), False))

                            clsHead.Add("WhCl[" & ChartNode(ndxChild(ii), dtrChild, bDoSub, False) & "]", "")
                        Else
                            clsHead.Add("WhCl", "")
                            AddChartConst(dtrParent, "WhCl", strText)
                        End If

                    ElseIf DoLike(strLabel, ",|.|'|:|;|[?]|!|CODE|E_S|""") Then
                        ' Punctuation and code labels are dropped; the assignment leaves strLabel
                        ' unchanged.
                        strLabel = strLabel

                    Else
                        ' unrecognized label
                        clsHead.Add("Other[" & strLabel & "]", "")
                        AddChartConst(dtrParent, "Other[" & strLabel & "]", strText)
                    End If
                End If
            Next

            If intVerbPos >= 0 AndAlso intModPos >= 0 Then
                Select Case intVerbPos
                    Case 0
                    Case 1
                    Case 2
                End Select

            ElseIf intVerbPos >= 0 Then
                Select Case intVerbPos
                    Case 0
                    Case 1
                    Case 2
                End Select

            ElseIf intModPos >= 0 Then
                Select Case intModPos
                    Case 0
                    Case 1
                    Case 2
                End Select

            Else
                clsMod.Add("", "")
            End If

            ' Children are joined with spaces. A bracket opens before the finite verb's entry and
            ' closes after the V2/AdjP entry. For children S, V1, V2, O1 this gives "S [V1 V2]
            ' O1". Positions are entry indices, and the first entry never gets a bracket.
            If clsHead.Count() > 0 Then
                strResult = clsHead.Item(0)
                For ii = 1 To clsHead.Count() - 1
                    If ii = intVerbPos Then
                        strResult &= " [" & clsHead.Item(ii)
                    ElseIf ii = intModPos Then
                        strResult &= " " & clsHead.Item(ii) & "]"
                    Else
                        strResult &= " " & clsHead.Item(ii)
                    End If
                Next
            Else
                strResult = ""
            End If

            Return strResult

        Catch ex As Exception
            HandleErr("modMain/ChartNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    Private Function IsSubClause(ByRef ndxThis As XmlNode) As Boolean

        Try
            If ndxThis Is Nothing Then Return False

            ' Returns True only when a C child exists and no C child holds an empty complementizer
            ' leaf with Text '0'.
            If ndxThis.SelectSingleNode("./child::eTree[@Label = 'C']") IsNot Nothing Then
                If ndxThis.SelectSingleNode("./child::eTree[@Label = 'C' and child::eLeaf[@Text = '0']]") Is Nothing Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False

        Catch ex As Exception
            HandleErr("modMain/IsSubClause error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function AddTransLang(ByVal strLang As String, ByRef bChanges As Boolean) As Boolean
        Dim ndxForest As XmlNode = Nothing
        Dim intNum As Integer
        Dim intTot, intPercent As Integer
        Dim intAdded As Integer = 0

        Try
            If pdxCurrentFile Is Nothing Then
                Logging("AddTransLang: no file loaded", True)
                Return False
            End If

            ' load first forest
            If Not GetFirstForest(pdxCurrentFile, ndxForest) Then
                Logging("AddTransLang error: cannot find first line", True)
                ' Exit Try skips the Return statements, so the function ends with its default
                ' value False.
                Exit Try
            End If
            ' intTot counts every child of the parent, the forest included, so it is at least 1.
            ' The percentage can stay below 100 when non-forest siblings exist.
            intTot = ndxForest.ParentNode.ChildNodes.Count

            SetXmlDocument(pdxCurrentFile, "")
            intNum = 1

            While Not (ndxForest Is Nothing)
                intPercent = (intNum * 100) \ intTot
                Status("Adding language " & intPercent & "%", intPercent)
                ' Only forests without a seg in strLang get a new div, so running this twice for
                ' one language adds nothing the second time.
                If ndxForest.SelectSingleNode("./div[@lang='" & strLang & "']/seg") Is Nothing Then
                    AddXmlChild(ndxForest, "div", "lang", strLang, "attribute", "seg", "", "child")
                    intAdded += 1
                End If

                ndxForest = ndxForest.SelectSingleNode("./following-sibling::forest")
                intNum += 1
            End While

            ' bChanges is only ever set to True here. A True passed in by the caller is kept.
            If intAdded > 0 Then bChanges = True
            Return True

        Catch ex As Exception
            HandleErr("modMain/AddTransLang error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Sub ViewFileContent(ByVal strLang As String, Optional strGloss As String = "")

        Dim intNum As Integer
        Dim intPercent As Integer
        Dim intTot As Integer
        Dim ndxForest As XmlNode = Nothing
        Dim intSection As Integer = 0
        Dim strLoc As String = ""
        Dim strText As String = ""
        Dim strGl As String = ""
        Dim strFile As String = ""
        Dim strBody As String = ""
        Dim clsReport As New StringColl

        Try
            ' The output is written beside the current file as name-lang.html, and an existing
            ' file of that name is replaced.
            strFile = IO.Path.GetDirectoryName(strCurrentFile) & "\" &
                IO.Path.GetFileNameWithoutExtension(strCurrentFile) & "-" & strLang & ".html"

            ' load first forest
            If Not GetFirstForest(pdxCurrentFile, ndxForest) Then
                Status("ViewFile error: cannot find first line", -1)
                Exit Sub
            End If
            intTot = ndxForest.ParentNode.ChildNodes.Count

            'set up file
            clsReport.Add("<html><body>", "")

            ' The column prompt appears only when a gloss language is given. Answering No still
            ' shows the gloss inline in parentheses.
            If strGloss = "" OrElse MsgBox("View gloss in column?", vbYesNo) = vbNo Then

                'without gloss column
                intNum = 1
                While Not ndxForest Is Nothing
                    intPercent = (intNum * 100) \ intTot
                    Status("Loading " & strFile & " " & intPercent & "%", intPercent)

                    ' process this forest
                    If Not GetForestLoc(ndxForest, strLoc) Then
                        Status("ViewFile error: cannot find location of line " & intNum, -1)
                        Exit Sub
                    End If

                    ' location, if a section, new paragraph if sub section
                    If Not ndxForest.Attributes("Section") Is Nothing Then
                        intSection += 1
                        clsReport.Add("<p> --- Section " & intSection & " --- <p>", "")

                    ElseIf Not ndxForest.Attributes("Para") Is Nothing Then
                        clsReport.Add("<p></p>", "")
                    End If

                    ' OK, now print line
                    strText = GetSeg(ndxForest, strLang)
                    If strGloss = "" Then
                        clsReport.Add("<font color='blue' size='1'>[" & strLoc & "] </font>" & strText & " ", "")
                    Else
                        strGl = GetSeg(ndxForest, strGloss)
                        clsReport.Add("<font color='blue' size='1'>[" & strLoc & "] </font>" & strText & " <i>(" & strGl & ")</i> ", "")
                    End If

                    ' NextSibling takes any following node. A non-forest node makes GetForestLoc
                    ' fail, which ends the export with a status message and no file written.
                    ndxForest = ndxForest.NextSibling
                    intNum += 1
                End While
            Else

                'with gloss in column
                clsReport.Add("<table><tr><td>#</td><td><b>Org</b></td><td><b>" & strGloss & "</b></td></tr>", "")

                ' The table layout ignores Section and Para markers and labels each row with
                ' forestId.
                intNum = 1
                While Not ndxForest Is Nothing
                    intPercent = (intNum * 100) \ intTot
                    Status("Loading " & strFile & " " & intPercent & "%", intPercent)

                    ' process this forest
                    If Not GetForestLoc(ndxForest, strLoc) Then
                        Status("ViewFile error: cannot find location of line " & intNum, -1)
                        Exit Sub
                    End If

                    ' OK, now print line
                    strText = GetSeg(ndxForest, strLang)
                    strGl = GetSeg(ndxForest, strGloss)
                    clsReport.Add("<tr><td align='top'>" & ndxForest.Attributes("forestId").Value & "</td><td align='top'>" &
                        strText & "</td><td align='top'>" & strGl & "</td></tr>", "")

                    ndxForest = ndxForest.NextSibling
                    intNum += 1
                End While

                clsReport.Add("</table>", "")
            End If

            clsReport.Add("</body></html>", "")
            strBody = clsReport.Text
            ' Encoding.UTF8 makes WriteAllText write a byte-order mark before the HTML.
            System.IO.File.WriteAllText(strFile, strBody, System.Text.Encoding.UTF8)

            frmMain.wbReport.DocumentText = strBody
            Status("File has been saved: " & strFile, -1)
        Catch ex As Exception
            HandleErr("modViewer/ViewLineLoad error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            bInit = False
        End Try
    End Sub

    Public Function GetForestLoc(ByRef ndxThis As XmlNode, ByRef strLoc As String) As Boolean

        Try
            If ndxThis Is Nothing Then Return False
            If ndxThis.Name <> "forest" Then Return False

            ' A forest without a Location attribute throws here and is reported through HandleErr,
            ' so the result is False.
            strLoc = ndxThis.Attributes("Location").Value
            Return True

        Catch ex As Exception
            HandleErr("modMain/GetForestLoc error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function GetSeg(ByRef ndThis As XmlNode, ByVal strLang As String) As String
        Dim ndxSeg As XmlNode

        Try
            If ndThis Is Nothing Then Return ""

            ndxSeg = ndThis.SelectSingleNode("./div[@lang='" & strLang & "']/seg")
            If ndxSeg Is Nothing Then Return ""

            Return ndxSeg.InnerText
        Catch ex As Exception
            HandleErr("modParse/GetSeg error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    Public Function LineToSection(ByVal intLine As Integer) As Integer

        Try
            If intLine < 0 Then Return 0
            If pdxSection Is Nothing Then Return 0
            If pdxSection.Count = 0 Then Return 0

            For intI As Integer = 0 To pdxSection.Count - 1
                ' forestId is a string compared with an Integer, so the comparison is numeric. The
                ' result is the last section whose forestId is not above intLine. For ids 1, 40,
                ' 90 and intLine 39 the result is 0. Below the first id the result is -1.
                If pdxSection(intI).Attributes("forestId").Value > intLine Then
                    Return intI - 1
                End If
            Next
            Return pdxSection.Count - 1

        Catch ex As Exception
            HandleErr("modParse/LineToSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return 0
        End Try
    End Function

    Public Function GotoSection(ByVal intSection As Integer) As Boolean

        Try
            If intSection < 0 OrElse intSection > pdxSection.Count - 1 Then Return False

            intCurrentSection = intSection
            ' forestId is one-based and intSectFirst is a zero-based index into pdxList, hence the
            ' - 1. pdxSection must be set; when it is Nothing, the exception path returns False.
            intSectFirst = CInt(pdxSection(intSection).Attributes("forestId").Value - 1)
            If intSection = pdxSection.Count - 1 Then
                intSectLast = pdxList.Count - 1
                ' If the last section starts past the end of pdxList, this falls back to a
                ' one-line section at index 0.
                If intSectLast < intSectFirst Then
                    intSectFirst = 0
                    intSectLast = 0
                    intSectSize = 1
                Else
                    intSectSize = intSectLast - intSectFirst + 1
                End If
            Else
                ' For a section that is not the last, intSectLast is the index before the first
                ' one of the next section. For ids 1 and 40 that gives first 0, last 38 and size
                ' 39, covering 0..38. intSectLast is inclusive and intSectSize is the line count
                ' in both cases.
                intSectLast = CInt(pdxSection(intSection + 1).Attributes("forestId").Value - 1) - 1
                intSectSize = intSectLast - intSectFirst + 1
            End If
            Return True

        Catch ex As Exception
            HandleErr("modMain/GotoSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Public Function ShowSection(ByRef rtbThis As RichTextBox, ByVal intSection As Integer) As Boolean
        Dim strLine As String                   ' text of one line
        Dim strLoc As String                    ' location of one line
        Dim intI, intJ, intPercent As Integer   ' loop integers
        Dim clsText As New StringColl
        Dim ndxList As XmlNodeList
        Dim ndxForest As XmlNode

        Try
            ' bSection blocks re-entry: Application.DoEvents below lets UI events run mid-load,
            ' and a second call must not rebuild the box underneath the first. The error path and
            ' the two failed-lookup paths reset it before returning.
            If bSection OrElse rtbThis Is Nothing Then Return False
            bSection = True

            If pdxSection Is Nothing Then
                frmMain.SectionText("Section " & (intSection + 1))
            Else
                frmMain.SectionText("Section " & (intSection + 1) & "/" & pdxSection.Count)
            End If

            If Not GotoSection(intSection) Then
                bSection = False
                Return False
            End If

            ' The box stays hidden while its text and colours are rebuilt.
            rtbThis.Visible = False
            clsText.Clear()
            ' arLeft(i) is the character offset where line i starts in the box, so it needs
            ' intSectSize + 1 slots. The +1 per line counts one line-break character. For lines
            ' "ab" and "cde" the offsets are 0, 3, 7.
            ReDim arLeft(intSectSize)
            arLeft(0) = 0

            ' Both passes run over section-relative positions 0 to intSectSize - 1.
            For intI = 0 To intSectSize - 1
                If intI = intSectSize Then Stop
                intPercent = (100 * intI) \ intSectSize
                Status("Reading section " & intSection & " " & intPercent & "%", intPercent)
                Application.DoEvents()

                ndxForest = GetForest(intI)
                If ndxForest Is Nothing Then
                    bSection = False
                    Return False
                End If

                With ndxForest
                    ' Lines with no Location are shown as "(code)" rather than as text.
                    If .Attributes("Location") Is Nothing OrElse .Attributes("Location").Value = "" Then
                        strLine = "(code)"
                        If .ChildNodes.Count > 0 Then
                            If .FirstChild.FirstChild.Name = "eLeaf" Then
                            End If
                        End If
                    Else
                        strLoc = .Attributes("Location").Value
                        strLine = ForestText(ndxForest, "org")
                    End If

                    clsText.Add(strLine, "")
                    If intI < intSectSize Then
                        arLeft(intI + 1) = arLeft(intI) + 1 + Len(strLine)
                    End If
                End With
            Next

            ' All text is placed in the box before the colouring pass, because the highlight
            ' helpers work on text already present.
            rtbThis.Clear()
            rtbThis.SelectionColor = Color.Black
            ' The lines are joined by a single LF, the one character per break that arLeft counts
            ' (a RichTextBox may keep a CRLF as two).
            rtbThis.Text = clsText.Text.Replace(vbCrLf, vbLf)
            rtbThis.Font = New Font(rtbThis.Font, FontStyle.Regular)
            rtbThis.SelectionFont = rtbThis.Font

            For intI = 0 To intSectSize - 1
                intPercent = (100 * intI) \ intSectSize
                Status("Processing coreference " & intPercent & "%", intPercent)
                Application.DoEvents()

                ndxForest = GetForest(intI)
                If ndxForest Is Nothing Then
                    bSection = False
                    Return False
                End If

                ndxList = ndxForest.SelectNodes("./descendant::fs[@type='coref']")
                If ndxList IsNot Nothing AndAlso ndxList.Count > 0 Then
                    For intJ = 0 To ndxList.Count - 1
                        ShowOneCoref(rtbThis, ndxList(intJ).ParentNode)
                    Next
                End If

                ndxList = ndxForest.SelectNodes("./descendant::eTree[@Label='FW']")
                If ndxList IsNot Nothing AndAlso ndxList.Count > 0 Then
                    For intJ = 0 To ndxList.Count - 1
                        ShowOneEtree(rtbThis, ndxList(intJ), Color.DarkGray)
                    Next
                End If

                ndxList = ndxForest.SelectNodes("./descendant::eTree[@Label='META']")
                rtbThis.BackColor = Color.White
                If ndxList IsNot Nothing AndAlso ndxList.Count > 0 Then
                    For intJ = 0 To ndxList.Count - 1
                        ' META nodes are drawn in white on the white background.
                        ShowOneEtree(rtbThis, ndxList(intJ), Color.White)
                    Next
                End If

                If ndxForest.Attributes("Section") Is Nothing Then
                    LineItalic(rtbThis, intI, False)
                    If ndxForest.Attributes("Para") IsNot Nothing Then
                        rtbThis.SelectionIndent = 0
                    Else
                        rtbThis.SelectionIndent = 0
                    End If
                Else
                    ' Lines that start a section are shown in italics.
                    LineItalic(rtbThis, intI, True)
                End If
            Next

            rtbThis.SelectionStart = 0
            rtbThis.SelectionLength = 0
            Status("Section has been read", -1)
            rtbThis.Visible = True
            bSection = False
            Return True

        Catch ex As Exception
            HandleErr("modMain/ShowSection error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            rtbThis.Visible = True
            bSection = False
            Return False
        End Try
    End Function

    Public Function ForestText(ByRef ndxForest As XmlNode, Optional ByVal strLanguage As String = "org") As String
        Dim strText As String
        Dim ndxSeg As XmlNode

        Try
            If ndxForest Is Nothing Then Return ""

            ndxSeg = ndxForest.SelectSingleNode("./div[@lang='" & strLanguage & "']/seg")
            If ndxSeg IsNot Nothing Then
                strText = ndxSeg.InnerText
            Else
                ' A missing seg gives "(empty line)" here, whereas GetSeg returns "" for the same
                ' case.
                strText = "(empty line)"
            End If
            Return strText

        Catch ex As Exception
            HandleErr("modMain/ForestText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function



    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetForestNode
    '
    ' PURPOSE:  Get the XML node for the current forest.
    '
    ' INPUT:    ndxThis - current XML node
    '           ndxForest - the forest top node
    ' RETURNS:  True for success, False if not done
    '---------------------------------------------------------------------------------------
    '
    Public Function GetForestNode(ByRef ndxThis As XmlNode, ByRef ndxForest As XmlNode) As Boolean
        Dim blnFound As Boolean = False

        Try
            If ndxThis Is Nothing Then Return False

            ' The search starts at the node itself, so a forest node finds itself. On True,
            ' ndxForest holds the nearest forest at or above ndxThis.
            ndxForest = ndxThis
            blnFound = (ndxForest.Name = "forest")

            While ndxForest IsNot Nothing AndAlso Not blnFound
                ndxForest = ndxForest.ParentNode
                blnFound = (ndxForest.Name = "forest")
            End While

            Return blnFound
        Catch ex As Exception
            HandleErr("modMain/GetForestNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' GetForestNode

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetOrgText
    '
    ' PURPOSE:  Get the original sentence (no edits) from eTree[@Label = 'CODE'].
    '           Also returns the location string in strLoc.
    '
    ' INPUT:    ndxThis - current XML node
    ' RETURNS:  source text
    '---------------------------------------------------------------------------------------
    '
    Public Function GetOrgText(ByRef ndxThis As XmlNode,
                               ByRef strLoc As String) As String
        Dim ndxForest As XmlNode = Nothing

        Try
            If GetForestNode(ndxThis, ndxForest) Then
                ' strLoc becomes TextId and Location joined by a comma. Without a forest, both the
                ' result and strLoc are "".
                strLoc = ndxForest.Attributes("TextId").Value & "," &
                         ndxForest.Attributes("Location").Value
                Return ForestText(ndxForest, "org")
            Else
                strLoc = ""
                Return ""
            End If
        Catch ex As Exception
            HandleErr("modMain/GetOrgText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' GetOrgText

    '---------------------------------------------------------------------------------------
    ' FUNCTION: ShowOneCoref
    '
    ' PURPOSE:  Show given coref in rtfThis text box. ndxEtree is an eTree with
    '           attributes from and to.
    '
    ' INPUT:    rtfThis - text box
    '           ndxEtree - XML node
    ' RETURNS:  True for success, False if not done
    '---------------------------------------------------------------------------------------
    '
    Public Function ShowOneCoref(ByRef rtfThis As RichTextBox,
                                 ByRef ndxEtree As XmlNode) As Boolean
        Dim strCoref As String
        Dim intLine As Integer
        Dim intFrom As Integer
        Dim intTo As Integer
        Dim intToRestore As Integer
        Dim intLenRestore As Integer

        Try
            If rtfThis Is Nothing OrElse ndxEtree Is Nothing Then Return False

            strCoref = CorefAttr(ndxEtree, "RefType")
            With ndxEtree
                intFrom = .Attributes("from").Value
                intTo = .Attributes("to").Value
                ' Only spans with to greater than from are coloured. A one-character span, where
                ' to equals from, is left as it is, yet the function still returns True.
                If intTo > intFrom Then
                    ' The forest's forestId minus intSectFirst gives the line within the shown
                    ' section, and arLeft is indexed one below that line.
                    intLine = .SelectSingleNode("./ancestor::forest[1]").Attributes("forestId").Value - intSectFirst
                    ' bColoring is True only while the selection is moved for colouring.
                    bColoring = True
                    With rtfThis
                        ' The user's selection is saved here and put back after colouring, so the
                        ' caret does not move.
                        intToRestore = .SelectionStart
                        intLenRestore = .SelectionLength
                        If intLine >= arLeft.Length Then
                            Logging("Unable to show the coref", True)
                            Return False
                        Else
                            ' from and to are 1-based character offsets within the line. With
                            ' arLeft(0) = 0, from = 3 and to = 5, the selection starts at 2 with
                            ' length 3.
                            .SelectionStart = arLeft(intLine - 1) + intFrom - 1
                        End If

                        .SelectionLength = intTo - intFrom + 1
                        .SelectionColor = GetRefColor(strCoref)
                        .SelectionStart = intToRestore
                        .SelectionLength = intLenRestore
                    End With
                End If
                bColoring = False
            End With

            Return True
        Catch ex As Exception
            HandleErr("modMain/ShowOneCoref error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' ShowOneCoref

    '---------------------------------------------------------------------------------------
    ' FUNCTION: ShowOneEtree
    '
    ' PURPOSE:  Show given node in rtfThis text box. ndxEtree is an eTree with
    '           attributes from and to. These values are converted to text box positions.
    '
    ' INPUT:    rtfThis - text box
    '           ndxEtree - XML node
    '           colThis - color to use
    ' RETURNS:  True if the node has no position, False otherwise
    '---------------------------------------------------------------------------------------
    '
    Public Function ShowOneEtree(ByRef rtfThis As RichTextBox,
                                 ByRef ndxEtree As XmlNode,
                                 colThis As Color) As Boolean
        Dim intLine As Integer
        Dim intFrom As Integer
        Dim intTo As Integer
        Dim fntNormal As New Font(rtfThis.Font, FontStyle.Regular)
        Dim fntBold As New Font(rtfThis.Font, FontStyle.Bold)

        Try
            If rtfThis Is Nothing OrElse ndxEtree Is Nothing Then Return False

            With ndxEtree
                ' A node without from or to has no position in the text, and True reports that. A
                ' node that does get coloured falls through to the default False.
                If .Attributes("from") Is Nothing OrElse .Attributes("to") Is Nothing Then
                    Return True
                End If

                intFrom = .Attributes("from").Value
                intTo = .Attributes("to").Value

                ' Get internal line numbers
                intLine = .SelectSingleNode("./ancestor::forest[1]").Attributes("forestId").Value - intSectFirst

                ' Unlike ShowOneCoref, the selection is left on the coloured span.
                With rtfThis
                    .SelectionStart = arLeft(intLine - 1) + intFrom - 1
                    .SelectionLength = intTo - intFrom + 1
                    ' White is taken as a request for highlighting: dark blue text on light yellow
                    ' instead of a white foreground.
                    If colThis = Color.White Then
                        .SelectionColor = Color.DarkBlue
                        .SelectionBackColor = Color.LightYellow
                    Else
                        .SelectionColor = colThis
                    End If
                End With
            End With
        Catch ex As Exception
            HandleErr("modMain/ShowOneEtree error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' ShowOneEtree

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetRefColor
    '
    ' PURPOSE:  Get the color associated with a REFTYPE.
    '
    ' INPUT:    strName - name of REFTYPE
    ' RETURNS:  color
    '---------------------------------------------------------------------------------------
    '
    Public Function GetRefColor(strName As String) As Color
        Dim strColor As String
        Dim dtrCur() As DataRow

        Try
            ' An empty type gives Black and a name not found in tblRefType gives Purple. Otherwise
            ' the row's Color column is read as a color name.
            If strName = "" Then
                strColor = "Black"
            Else
                ' Single quotes are doubled so that a name containing one stays inside the quoted
                ' literal of the DataTable filter.
                dtrCur = tblRefType.Select("Name='" & strName.Replace("'", "''") & "'")
                If dtrCur Is Nothing OrElse dtrCur.Length = 0 Then
                    strColor = "Purple"
                Else
                    strColor = dtrCur(0)("Color")
                End If
            End If

            Return Color.FromName(strColor)
        Catch ex As Exception
            HandleErr("modMain/GetRefColor error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return Color.Black
        End Try
    End Function   ' GetRefColor

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetPde
    '
    ' PURPOSE:  get pde sentence associated with the forest currently shown in frmDoc.rtfPdx
    '
    ' INPUT:    intLine - internal line number
    ' RETURNS:  pde sentence
    '---------------------------------------------------------------------------------------
    '
    Public Function GetPde(intLine As Integer) As String
        Try
            ' intLine counts from 0 within the shown section, and its node sits at intLine +
            ' intSectFirst in pdxList. A line outside the section gives "".
            If intLine < 0 OrElse intLine >= intSectSize Then Return ""
            ' Only the seg under the div whose lang equals strCurrentTransLang is read.
            Return pdxList(intLine + intSectFirst).SelectSingleNode("./" &
                     "div[@lang='" & strCurrentTransLang & "']/seg").InnerText
        Catch ex As Exception
            HandleErr("modMain/GetPde error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' GetPde

    '---------------------------------------------------------------------------------------
    ' FUNCTION: SetPde
    '
    ' PURPOSE:  set pde sentence in pdxList. pdxList ends at seg
    '
    ' INPUT:    intLine - internal line number
    '           strPde - sentence
    ' RETURNS:  nothing
    '---------------------------------------------------------------------------------------
    '
    Public Sub SetPde(intLine As Integer,
                      strPde As String)
        Try
            ' The same range rule as in GetPde applies, and a line out of range changes nothing.
            If intLine < 0 OrElse intLine >= intSectSize Then Exit Sub
            pdxList(intLine + intSectFirst).SelectSingleNode("./" &
            "div[@lang='" & strCurrentTransLang & "']/seg").InnerText = strPde
        Catch ex As Exception
            HandleErr("modMain/SetPde error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
        End Try
    End Sub   ' SetPde

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetRtfLineNumber
    '
    ' PURPOSE:  get lne number for position in form
    '
    ' INPUT:    rtfThis - relevant box
    '           intPos - position
    ' RETURNS:  True for succes, False for failure
    '---------------------------------------------------------------------------------------
    '
    Public Function GetRtfLineNumber(ByRef rtfThis As RichTextBox,
                                     intPos As Integer,
                                     ByRef intLineNum As Integer
                                     ) As Boolean
        Try
            If intPos < 0 Then Return False
            If arLeft Is Nothing Then
                Return False
            ElseIf intPos = 0 Then
                intLineNum = 0
            Else
                intLineNum = modEditor.GetSectionLineNum(intPos, 0, UBound(arLeft))
            End If

            Return True
        Catch ex As Exception
            HandleErr("modMain/GetRtfPosition error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' GetRtfLineNumber

    '---------------------------------------------------------------------------------------
    ' FUNCTION: GetRtfPosition
    '
    ' PURPOSE:  get line and character number for current position in form
    '
    ' INPUT:    intPos - position
    '           intLineNum - line number
    '           intCharNum - character number
    '           intMyLeft - start of line
    ' RETURNS:  True for succes, False for failure
    '---------------------------------------------------------------------------------------
    '
    Public Function GetRtfPosition(intPos As Integer,
                                   ByRef intLineNum As Integer,
                                   ByRef intCharNum As Integer,
                                   ByRef intMyLeft As Integer) As Boolean
        Try
            If intPos < 0 Then
                Return False
            ElseIf intPos = 0 Then
                ' At position 0, intMyLeft is not set and keeps the caller's value.
                intLineNum = 0
                intCharNum = 0
            Else
                intLineNum = modEditor.GetSectionLineNum(intPos, 0, UBound(arLeft))
                intMyLeft = arLeft(intLineNum)
                ' intCharNum is the offset from the start of the line: with arLeft(2) = 40 and
                ' position 47 it is 7.
                intCharNum = intPos - intMyLeft
            End If

            Return True
        Catch ex As Exception
            HandleErr("modMain/GetRtfPosition error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' GetRtfPosition

    '---------------------------------------------------------------------------------------
    ' FUNCTION: IsStarred
    '
    ' PURPOSE:  Check whether the first eLeaf child of the given node has Type="Star".
    '
    ' INPUT:    ndxThis - current XML node
    ' RETURNS:  True if set, False if not done
    '---------------------------------------------------------------------------------------
    '
    Public Function IsStarred(ByRef ndxThis As XmlNode) As Boolean
        Dim ndxNod As XmlNode

        Try
            If ndxThis Is Nothing Then Return False

            ' Look up node
            ndxNod = ndxThis.FirstChild
            ' Only direct children are scanned, and only the first eLeaf counts. A node without an
            ' eLeaf child is not starred.
            Do While ndxNod IsNot Nothing
                If ndxNod.Name = "eLeaf" Then Exit Do
                ndxNod = ndxNod.NextSibling
            Loop

            If ndxNod Is Nothing Then Return False
            Return (ndxNod.Attributes("Type").Value = "Star")
        Catch ex As Exception
            HandleErr("modMain/IsStarred error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' IsStarred

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LeafText
    '
    ' PURPOSE:  get content of first eLeaf child
    '
    ' INPUT:    ndxThis - start node
    ' RETURNS:  content or "" if none
    '---------------------------------------------------------------------------------------
    '
    Public Function LeafText(ByRef ndxThis As XmlNode) As String
        Dim ndxNod As XmlNode

        Try
            If ndxThis Is Nothing Then Return ""

            ' Only a direct eLeaf child counts, not leaves further down.
            ndxNod = ndxThis.SelectSingleNode("./child::eLeaf[1]")

            If ndxNod Is Nothing Then
                Return ""
            Else
                Return ndxNod.Attributes("Text").Value
            End If
        Catch ex As Exception
            HandleErr("modMain/LeafText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' LeafText

    '---------------------------------------------------------------------------------------
    ' FUNCTION: IsPPfirst
    '
    ' PURPOSE:  check whether preposition is meant
    '
    ' INPUT:    ndxThis - top node
    ' RETURNS:  True of yes, False if not
    '---------------------------------------------------------------------------------------
    '
    Public Function IsPPfirst(ByRef ndxThis As XmlNode) As Boolean
        Try
            If ndxThis Is Nothing Then Return False
            If ndxThis.Name <> "eTree" Then Return False
            ' True only for an NP whose parent is a PP with a P child, whose grandparent is IP-MAT
            ' but not IP-MAT=..., and where the PP is the first child of the grandparent that the
            ' CONJ|CODE|META* filter lets through.
            If Not DoLike(ndxThis.Attributes("Label").Value,
                          "NP*") Then Return False

            ' Check for PP mother, and for preposition sister

            Dim ndxMom As XmlNode = ndxThis.SelectSingleNode("./parent::eTree[starts-with(@Label, 'PP')]")
            If ndxMom Is Nothing Then Return False
            If ndxMom.SelectSingleNode("./child::eTree[@Label = 'P']") Is Nothing Then Return False

            ' Check for IP-MAT grandmother, and for verb sister

            Dim ndxGran As XmlNode = ndxMom.SelectSingleNode("./parent::eTree[tb:matches(@Label, 'IP-MAT*') and not(tb:matches(@Label, 'IP-MAT=*'))]", conTb)
            If ndxGran Is Nothing Then Return False

            Dim ndxSis As XmlNode = ndxGran.SelectSingleNode("./child::eTree[not(tb:matches(@Label, 'CONJ|CODE|META*'))]", conTb)
            ' The Id attributes are compared to tell whether that first child is the PP itself.
            Return (ndxSis IsNot Nothing AndAlso ndxSis.Attributes("Id").Value = ndxMom.Attributes("Id").Value)
        Catch ex As Exception
            HandleErr("modMain/IsPPfirst error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' IsPPfirst

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LabelType
    '
    ' PURPOSE:  determine label type
    '
    ' INPUT:    ndxThis - node (use its Label attribute)
    ' RETURNS:  one of " MayAny MayDst Must"
    '
    ' NOTE:     Must is strongest, MayAny MayDst are weak
    '---------------------------------------------------------------------------------------
    '
    Public Function LabelType(ByRef ndxThis As XmlNode) As String
        Dim strCur As String
        Dim intCur As Integer
        Dim strLeaf As String
        Dim ndxNod As XmlNode
        Dim blnOK As Boolean

        Try
            If ndxThis Is Nothing Then Return ""
            strCur = ndxThis.Attributes("Label").Value

            ' Rows of dtrPhrType are tried in order. The first row whose Node and Child patterns
            ' fit and whose Type and Target are recognised gives the result. A "Can" row with a
            ' Target other than Any or Dst falls through to the next row, and "" is returned when
            ' no row fits.
            For intCur = 0 To dtrPhrType.Length - 1
                With dtrPhrType(intCur)

                    If LabelMatch(.Item("Node"), strCur) Then
                        ' strCur has pattern, check label of child
                        blnOK = True

                        If .Item("Child") <> "" Then
                            ' Check the label of the first non-CODE child
                            ndxNod = ndxThis.SelectSingleNode("./eTree[not(@Label='CODE')]")
                            If ndxNod Is Nothing Then
                                strLeaf = LeafText(ndxThis)
                                If strLeaf = "" Then
                                    blnOK = False
                                ElseIf LabelMatch(.Item("Child"), strLeaf) = False Then
                                    blnOK = False
                                End If
                            ElseIf LabelMatch(.Item("Child"), ndxNod.Attributes("Label").Value) = False Then
                                blnOK = False
                            End If
                        End If

                        If blnOK Then
                            ' Return type
                            Select Case .Item("Type")
                                Case "Must"
                                    Return "Must"
                                Case "Can"
                                    Select Case .Item("Target")
                                        Case "Any"
                                            Return "MayAny"
                                        Case "Dst"
                                            Return "MayDst"
                                    End Select
                            End Select
                        End If
                    End If

                End With
            Next intCur

            Return ""
        Catch ex As Exception
            HandleErr("modMain/LabelType error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function   ' LabelType

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LabelMatch
    '
    ' PURPOSE:  check label pattern match
    '
    ' INPUT:    strLabel - pattern. Format: "XXX*" means XXX with anything after,
    '                      "*XXX" means something containing XXX,
    '                      "XXX*YYY" means XXX followed by something containing YYY.
    '                      Just "XXX" compares with the main part of strIn if bTakeMainPart is True,
    '                           with strIn itself if bTakeMainPart is False.
    '           strIn - string to check
    '           bTakeMainPart - use main part of strIn
    ' RETURNS:  True for match, False for none
    '---------------------------------------------------------------------------------------
    '
    Public Function LabelMatch(strLabel As String,
                               strIn As String,
                               Optional bTakeMainPart As Boolean = True) As Boolean
        Dim intLenLabel As Integer
        Dim intStar As Integer

        Try
            If Right(strLabel, 1) = "*" Then
                ' Ignore extra parts if search label ends in *
                strLabel = Left(strLabel, Len(strLabel) - 1)
                intLenLabel = Len(strLabel)
            Else
                intLenLabel = Len(strLabel)
                ' No * at end of strLabel. Take the main part of strIn
                ' if no -+^ in strLabel
                If InStr(strLabel, LABEL_DIV) = 0 Then
                    ' Unless the pattern ends in '*' or bTakeMainPart is False, strIn is cut to
                    ' its main part here, so the later '*' checks only see that part. For example,
                    ' "IP*SBJ" tested on "IP-MAT-SBJ" is compared against "IP" and fails.
                    If bTakeMainPart Then strIn = Labelmain(strIn)
                End If
                ' Taking the longer of the two lengths turns the final Left comparison into an
                ' exact match. "NP" matches "NP-SBJ", whose main part is "NP", but not "NPR".
                If Len(strIn) > intLenLabel Then intLenLabel = Len(strIn)
            End If

            If Left(strLabel, 1) = "*" Then
                strLabel = Mid(strLabel, 2)
                ' A leading '*' means the rest may occur anywhere in strIn. "*XXX*" behaves the
                ' same, since the trailing '*' was already removed.
                Return InStr(strIn, strLabel) > 0
            Else
                If InStr(strLabel, "*") > 0 Then
                    intStar = InStr(strLabel, "*")
                    ' Both parts must hold: the text before '*' must equal the start of strIn, and
                    ' the text after it must occur from position intStar + 1 on. That search start
                    ' skips one character past the prefix, so "A*B" does not match "AB" but does
                    ' match "AxB".
                    Return Left(strLabel, intStar - 1) = Left(strIn, intStar - 1) And
                                InStr(intStar + 1, strIn, Mid(strLabel, intStar + 1)) > 0
                Else
                    Return Left(strLabel, intLenLabel) = Left(strIn, intLenLabel)
                End If
            End If
        Catch ex As Exception
            HandleErr("modMain/LabelMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function   ' LabelMatch

    '---------------------------------------------------------------------------------------
    ' FUNCTION: LabelmainOE
    '
    ' PURPOSE:  Strip edition-dependent part from label
    '
    ' INPUT:    strIn - label
    '           strDiv - divider to use
    ' RETURNS:  label main part, input if not OK
    '---------------------------------------------------------------------------------------
    '
    Public Function LabelmainOE(strIn As String,
                                Optional strDiv As String = LABEL_DIV_OE) As String
        Dim intPos As Integer = 0, i As Integer

        Try
            ' Entries of strLabelDivOE are tried in array order, and the first one found anywhere
            ' in strIn wins, not the one that comes earliest in strIn. The label is kept up to and
            ' including that entry: entry "-Y" in "N-Y-Z" is found at 2 and gives Left(strIn, 2 +
            ' 2 - 1) = "N-Y".
            For i = 0 To strLabelDivOE.Length - 1
                intPos = InStr(strIn, strLabelDivOE(i))
                If intPos > 0 Then
                    ' General case "XXX-YYY" with YYY in the set
                    Return Left(strIn, intPos + Len(strLabelDivOE(i)) - 1)
                End If
            Next i

            intPos = 1
            ' Scan string until end or divider is found
            While InStr(strDiv, Mid(strIn, intPos, 1)) = 0 AndAlso intPos <= Len(strIn)
                intPos = intPos + 1
            End While
            ' With the default "-^" divider a '+' is kept: "ADV+P-1" gives "ADV+P", where
            ' Labelmain gives "ADV".
            Return Left(strIn, intPos - 1)
        Catch ex As Exception
            HandleErr("modMain/LabelMainOE error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return strIn
        End Try
    End Function   ' LabelMainOE

    Public Function LabelLemmaOE(ByVal strIn As String) As String
        ' strIn is a POS tag without diacriticals

        Try
            ' Only "-^" is used as divider here, so '+' stays in the tag and compound tags can
            ' reach the "*+ADV" and "WADV+*" tests below.
            strIn = LabelmainOE(strIn, LABEL_DIV_OE)

            'check if the remaining tag is one of the more frequent ones:
            Select Case strIn
                Case "NS"
                    Return "N"
                Case "ADJ", "ADV", "C", "CONJ",
                         "N", "NR", "NUM", "P", "PRO", "PRO$",
                         "D", "Q", "RP", "WADV", "WADJ", "WPRO", "INTJ"
                    Return strIn
                Case Else
                    'check if it is a verb form
                    If strIn Like "V*" Then Return "VB"
                    If strIn Like "DO*" Then Return "DO"
                    If strIn Like "B*" Then Return "BE"

                    'check if it is any form of an adjective:
                    If strIn Like "ADJ*" Then Return "ADJ"
                    If strIn Like "ADV*" Then Return "ADV"   'Adverbial
                    If strIn Like "HV*" Then Return "HV" 'Auxiliary Verb
                    If strIn Like "NEG*" Then Return "NEG"
                    If strIn Like "Q*" Then Return "Q"
                    If strIn Like "RP*" Then Return "RP"
                    If strIn Like "*+ADV" Then Return "ADV"   'Adverbs
                    If strIn Like "P21" Then Return "P"   'preposition: a preposition may have a POS tag
                    If strIn Like "PP" Then Return "P"
                    If strIn Like "UTP" Then Return "RP" ' Prefix to a separable Phrasal verb

                    'Question Words:
                    If strIn Like "WQ" Then Return "WPRO"
                    If strIn Like "WADV+*" Then Return "WADV"
                    If strIn Like "X*" Then Return "X"
                    If strIn Like "MAN*" Then Return "MAN"
                    If strIn Like "NP*" Then Return "N"
                    Stop
                    Return strIn
            End Select
        Catch ex As Exception
            HandleErr("modMain/LabelMainOE error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return strIn
        End Try
    End Function


    '---------------------------------------------------------------------------------------
    ' FUNCTION: Labelmain
    '
    ' PURPOSE:  Strip edition-dependent part from label
    '
    ' INPUT:    strIn - label
    ' RETURNS:  label main part, input if not OK
    '---------------------------------------------------------------------------------------
    '
    Public Function Labelmain(strIn As String) As String
        Dim strDiv As String = LABEL_DIV
        Dim intPos As Integer = 0

        Try
            intPos = 1
            ' Scan string until end or divider is found
            While InStr(strDiv, Mid(strIn, intPos, 1)) = 0 AndAlso intPos <= Len(strIn)
                intPos = intPos + 1
            End While
            Return Left(strIn, intPos - 1)
        Catch ex As Exception
            HandleErr("modMain/LabelMain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return strIn
        End Try
    End Function   ' LabelMain


  ''' <summary>
  ''' Merges translations from pdxThis into pdxCurrentFile for the current translation language.
  ''' Returns False on a null document or when the segment counts differ.
  ''' </summary>
  Public Function DoTransRead(ByRef pdxThis As System.XML.XmlDocument) As Boolean

    Try
      If pdxThis Is Nothing Then Return False

      ' Segments are matched by position, so both documents must list the same segments in the
      ' same order.
      Dim pdxTransNodes As XmlNodeList = pdxThis.SelectNodes("//seg[parent::div[@lang='" & strCurrentTransLang & "']]")
      Dim pdxCurrentNodes As XmlNodeList = pdxCurrentFile.SelectNodes("//seg[parent::div[@lang='" & strCurrentTransLang & "']]")
      If pdxTransNodes.Count <> pdxCurrentNodes.Count Then
        MsgBox("modMain/DoTransRead: cannot read the file, since the numbers don't match the currently loaded file")
        Return False
      End If
      For n As Integer = 0 To pdxTransNodes.Count - 1
        ' An empty translation in the file being read never overwrites an existing one.
        If pdxTransNodes(n).InnerText <> "" Then
          If pdxTransNodes(n).InnerText <> pdxCurrentNodes(n).InnerText Then pdxCurrentNodes(n).InnerText = pdxTransNodes(n).InnerText
        End If
      Next n
      Return True

    Catch ex As Exception
      HandleErr("modMain/DoTransSave error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Returns the index of the first segment whose current-language translation is empty, or -1 when
  ''' every segment is filled in.
  ''' </summary>
  Public Function GetFirstTrans() As Integer
    Dim tloTrans = New StringColl, tloPsd = New StringColl
    Dim intPercentage As Integer

    Try
      If pdxList Is Nothing Then Return -1
      For n As Integer = 0 To pdxList.Count - 1
        ' Example: at n=0 of 4 segments this gives (1*100)\4 = 25%.
        intPercentage = ((n + 1) * 100) \ pdxList.Count
        Status("Translation part 1 (" & intPercentage & "%)", intPercentage)
        If pdxList(n).SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']").InnerText = "" Then Return n
      Next n

      Return -1 ' All translations are provided

    Catch ex As Exception
      HandleErr("modMain/GetFirstTrans error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Splits the range into text before intLine, the line itself, and text after it. If intLine is
  ''' outside the range, the Prev and This outputs are not assigned, and all lines go into Next.
  ''' </summary>
  Public Function GetTextTrans(intLine As Integer, bSection As Boolean, ByRef strPrevOrg As String, ByRef strPrevTrn As String,
                               ByRef strThisOrg As String, ByRef strThisTrn As String,
                               ByRef strNextOrg As String, ByRef strNextTrn As String) As String

    Dim tloOrg = New StringColl, tloTrn = New StringColl, pdxThis As XmlNode
    Dim strTrans As String = "", strPsd As String = "", strLine As String = ""
    Dim strThisTrans As String = ""
    Dim strOrgLine As String = "", strTrnLine As String = ""
    Dim parts(2) As String, intFirst As Integer, intLast As Integer, intPercentage As Integer

    Try
      If pdxList Is Nothing Then Return ""

      If bSection Then
        intFirst = intSectFirst
        intLast = intSectLast
      Else
        intFirst = 0
        intLast = pdxList.Count - 1
      End If
      For n As Integer = intFirst To intLast
        intPercentage = ((n + 1 - intFirst) * 100) \ (intLast - intFirst + 1)
        Status("Reading text (" & intPercentage & "%)", intPercentage)
        pdxThis = pdxList(n)
        strLine = pdxThis.Attributes("Location").Value
        strPsd = pdxThis.SelectSingleNode("./div[@lang='org']").InnerText
        ' A segment without a div for the current language gets one here, so the read on the next
        ' line finds a node.
        If pdxThis.SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']") Is Nothing Then
          SetXmlDocument(pdxCurrentFile, "")
          AddXmlChild(pdxThis, "div", "lang", strCurrentTransLang, "attribute", "seg", "", "child")
        End If
        strTrans = pdxThis.SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']").InnerText
        strOrgLine = strLine & ": " & strPsd
        strTrnLine = strLine & ": " & strTrans
        If n < intLine Then
          tloOrg.Add(strOrgLine, "")
          tloTrn.Add(strTrnLine, "")
        ElseIf n = intLine Then
          ' AddLastTrans writes into this line, so it must be the line shown to the user.
          intLastTransLine = intLine    ' Remember the last line processed
          strThisTrans = strTrans
          strThisOrg = strOrgLine
          strThisTrn = strTrnLine
          strPrevOrg = tloOrg.Text
          strPrevTrn = tloTrn.Text
          ' The buffer is emptied so that from here on it collects only the lines after intLine.
          tloOrg.Clear()
          tloTrn.Clear()
        Else
          tloOrg.Add(strOrgLine, "")
          tloTrn.Add(strTrnLine, "")
        End If
      Next n
      strNextOrg = tloOrg.Text
      strNextTrn = tloTrn.Text
      Status("Translation ready", -1)

      Return strThisTrans
    Catch ex As Exception
      HandleErr("modMain/GetTextTrans error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' With the default intLine of -1 no row is highlighted, because n never equals -1.
  ''' </summary>
  Public Function GetTransHtml(bSection As Boolean, Optional intLine As Integer = -1) As String

    Dim tloTrans = New StringColl
    Dim strPsd As String = "", strTrans As String = "", strLine As String = ""
    Dim intFirst As Integer, intLast As Integer, intPercentage As Integer

    Try
      If pdxList Is Nothing Then Return ""

      If bSection Then
        intFirst = intSectFirst
        intLast = intSectLast
      Else
        intFirst = 0
        intLast = pdxList.Count - 1
      End If
      ' Start table
      tloTrans.Add("<html><body><p><h2>" & IO.Path.GetFileNameWithoutExtension(strCurrentFile) _
                   & "</h2><p><table>", "")
      For n As Integer = intFirst To intLast
        intPercentage = ((n + 1 - intFirst) * 100) \ (intLast - intFirst + 1)
        Status("Reading text (" & intPercentage & "%)", intPercentage)
        With pdxList(n)
          strLine = .Attributes("Location").Value
          strPsd = .SelectSingleNode("./div[@lang='org']").InnerText
          strTrans = .SelectSingleNode("./div[@lang='" & strCurrentTransLang & "']").InnerText
          If intLine = n Then
            tloTrans.Add("<tr><td  valign=top>" & strLine & "</td><td  valign=top><font color='red'>" &
                         strPsd & "</font></td><td  valign=top><font color='blue'>" & strTrans & "</font></td></tr>", "")
          Else
            tloTrans.Add("<tr><td  valign=top>" & strLine & "</td><td  valign=top>" & strPsd & "</td><td  valign=top>" & strTrans & "</td></tr>", "")
          End If
        End With
      Next n
      tloTrans.Add("</table></body></html>", "")
      Status("The translation also is available in the [Report] tabpage", -1)
      Return tloTrans.Text

    Catch ex As Exception
      HandleErr("modMain/GetTransHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try

  End Function

  ''' <summary>
  ''' Writes strText into the segment last shown by GetTextTrans. Returns False when that line is
  ''' out of range or has no div for the current language.
  ''' </summary>
  Public Function AddLastTrans(strText As String) As Boolean
    ' Vars
    Dim ndThis As XmlNode

    Try
      ' Validate
      If pdxList Is Nothing Then Return False
      If intLastTransLine >= pdxList.Count Then Return False
      ' Add the translation
      ndThis = pdxList(intLastTransLine)
      If ndThis IsNot Nothing Then
        ndThis = ndThis.FirstChild
        Do While ndThis IsNot Nothing
          If ndThis.Name = "div" AndAlso ndThis.Attributes("lang").Value = strCurrentTransLang Then
            ' Creates the seg child on demand, so FirstChild below is never Nothing.
            If ndThis.ChildNodes.Count = 0 Then
              SetXmlDocument(pdxCurrentFile, "")
              AddXmlChild(ndThis, "seg")
            End If
            ndThis.FirstChild.InnerText = strText
            Return True
          End If
          ndThis = ndThis.NextSibling
        Loop
      End If
      Return False

    Catch ex As Exception
      HandleErr("modMain/GetFirstTrans error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function


  Public Function DoTransSave(strFile As String) As Boolean
    Dim pdxBackup As New XmlDocument

    Try
      Dim ndxForest As XmlNodeList
      Dim ndxChild As XmlNode
      Dim intI As Integer, intJ As Integer
      ' Indicate what is happening
      Status("Copying the translation file...", -1)
      ' XmlDocument.Clone is deep. Removing eTree nodes from the copy leaves the loaded document
      ' untouched.
      pdxBackup = pdxCurrentFile.Clone
      ' Explaining what's going on
      Status("Saving the translation file...", -1)
      ' Reduce the size - temporarily - of this backup
      ' Remove all "eTree" data (because we haven't got the "forest" now)
      ndxForest = pdxBackup.SelectNodes("//forest")
      ' Both loops run backwards because RemoveChild shifts the indexes of the later children.
      For intI = ndxForest.Count - 1 To 0 Step -1
        For intJ = ndxForest(intI).ChildNodes.Count - 1 To 0 Step -1
          ndxChild = ndxForest(intI).ChildNodes(intJ)
          If ndxChild.Name = "eTree" Then ndxForest(intI).RemoveChild(ndxChild)
        Next intJ
      Next intI
      pdxBackup.Save(strFile)
      Status("Translation file has been saved: " & strFile & " (" & Now & ")", -1)
      pdxBackup = Nothing
      Return True

    Catch ex As Exception
      HandleErr("modMain/DoTransSave error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Strips CR, LF, tab, space and non-breaking space (ChrW 160) before the final Trim.
  ''' </summary>
  Public Function MyTrim(strIn As String) As String
    ' Trim 160 = "\xA0"
    Dim tcsTrim As String = vbCrLf & vbTab & " " & ChrW(160)
    Dim intI As Integer = 1

    Try
      ' Mid is 1-based. The intI < Length bound always leaves at least the last character.
      Do While InStr(tcsTrim, Mid(strIn, intI, 1), vbBinaryCompare) > 0 AndAlso intI < strIn.Length
        intI += 1
      Loop
      strIn = Mid(strIn, intI)
      intI = strIn.Length()
      Do While intI > 1 AndAlso (InStr(tcsTrim, Mid(strIn, intI, 1), vbBinaryCompare) > 0 AndAlso intI <= strIn.Length)
        intI -= 1
      Loop
      strIn = Left(strIn, intI)
      Return Trim(strIn)

    Catch ex As Exception
      HandleErr("modMain/MyTrim error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return strIn
    End Try
  End Function

  Public Function TrySaveResDb(strFile As String) As Boolean

    Try
      ' The check is on the DataSet, but what gets written is pdxCrpDbase.
      If tdlResults Is Nothing Then Return False
      ' Rows added to the tables (CorpusAddFile) make the XmlDataDocument put a DataSet element
      ' above CrpOview, so CrpOview is written as the root of the file.
      Using wrThis As XmlWriter = XmlWriter.Create(strFile, New XmlWriterSettings With {.Indent = True})
        pdxCrpDbase.SelectSingleNode("//CrpOview").WriteTo(wrThis)
      End Using
      Status("Saved results database " & strFile & " at: " & Format(Now, "g"), -1)
      Return True

    Catch ex As Exception
      HandleErr("modMain/TrySaveResDb error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function GetResFieldValues(ByRef dtrFound() As DataRow, strField As String, Optional bSort As Boolean = False) As String()
    ' Calculations
    Dim strValue As String = ""
    Dim intI As Integer
    Dim strList() As String

    Try
      ' Validate
      If dtrFound Is Nothing Then Return Nothing
      If dtrFound.Length = 0 Then Return Nothing
      ' Collect from the table using the list of row numbers
      For intI = 0 To dtrFound.Length - 1
        ' Semicolons inside values become underscores here so Split on ";" does not break them up.
        ' The loop below turns them back.
        AddSemiStack(strValue, dtrFound(intI)(strField).ToString.Replace(";", "_"), True, ";")
      Next intI
      strList = Split(strValue, ";")
      ' The sort runs while values still hold underscores, so the order follows that form.
      If bSort = True Then Array.Sort(strList)
      ' Also replace underscores by semicolons in the array
      For intI = 0 To UBound(strList)
        strList(intI) = strList(intI).Replace("_", ";")
      Next intI
      Return strList
    Catch ex As Exception
      HandleErr("modMain/GetResFieldValues error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' A linear search that returns the index of strPeriod in arPeriod. Returns -1 for a null array,
  ''' an empty name, or no match.
  ''' </summary>
  Public Function GetPerVal(ByRef arPeriod() As String, strPeriod As String) As Integer

    Try
      If arPeriod Is Nothing Then Return -1
      If strPeriod = "" Then Return -1
      For n As Integer = 0 To UBound(arPeriod)
        If arPeriod(n) = strPeriod Then Return n
      Next n
      Return -1

    Catch ex As Exception
      HandleErr("modMain/GetPerVal error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return -1
    End Try
  End Function

  Public Function CorpusReOrder(strFile As String) As Boolean
    ' Calculations
    Dim pdxThis As XmlDocument = Nothing
    Dim pdxItem As XmlNode
    Dim intId As Integer = 1

    Try
      ' Validate
      If strFile = "" Then Return False
      ' Make sure the file exists
      If Not File.Exists(strFile) Then Return False
      ' Read the content
      If Not ReadXmlDoc(strFile, pdxThis, "") Then Return False
      ' Renumber
      pdxItem = pdxThis.SelectSingleNode("//Result")
      ' Numbers the first Result and its following siblings 1, 2, 3… in document order, then
      ' overwrites the same file.
      Do While pdxItem IsNot Nothing
        pdxItem.Attributes("ResId").Value = intId
        intId += 1
        pdxItem = pdxItem.NextSibling
      Loop
      ' Save the file
      pdxThis.Save(strFile)
      ' Return positive
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusReOrder error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  Public Function CorpusOrderBy() As Boolean
    Dim pdxItem As XmlNode     ' Any result item node from the XML files
    Dim intResId As Integer = 1

    Try
      If tdlResults Is Nothing OrElse tdlResults.Tables("Result") Is Nothing Then Return False
      If tdlResults.Tables("Result").Rows.Count = 0 Then Return False

      ' Add period no to the Database
      pdxItem = pdxCrpDbase.SelectSingleNode("./descendant::Result")
      Do While pdxItem IsNot Nothing
        AddXmlAttribute(pdxCrpDbase, pdxItem, "PeriodNo", GetPeriodId(GetAttrValue(pdxItem, "Period")))
        pdxItem = pdxItem.NextSibling
      Loop

      ' Reorder the items in pdxCrpDbase
      Status("Sorting XmlDocument...", -1)
      If Not SortResultsXml(pdxCrpDbase) Then Return False

      ' Renumber
      pdxItem = pdxCrpDbase.SelectSingleNode("./descendant::Result")
      intResId = 1
      Do While pdxItem IsNot Nothing
        pdxItem.Attributes("ResId").Value = intResId
        intResId += 1
        pdxItem = pdxItem.NextSibling
      Loop

      Status("Ready", -1)
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusOrderBy error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Starts at the document element. For an XmlDocument argument this overload is chosen over the
  ''' XmlNode one.
  ''' </summary>
  Private Function SortResultsXml(ByRef pdxIn As XmlDocument) As Boolean
    Dim ndRoot As XmlNode ' Root node

    Try
      ' Start with the <Result> item node set
      ndRoot = pdxIn.DocumentElement
      ' Call the recursive sorting routine
      If Not SortResultsXml(ndRoot) Then Return False
      ' Return positively
      Return True

    Catch ex As Exception
      HandleErr("modMain/SortResultsXml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Sorts the children of this node first and only then recurses into them. Sorting a child's own
  ''' children never reorders this node's ChildNodes, so the For Each below walks a stable list.
  ''' </summary>
  Private Function SortResultsXml(ByRef ndRoot As XmlNode) As Boolean
    Dim ndItem As XmlNode

    Try
      ' First sort the *direct* children of ndRoot
      If Not SortResultElements(ndRoot) Then Return False
      ' Then treat all the children of ndRoot in recursive manner
      For Each ndItem In ndRoot.ChildNodes
        If Not SortResultsXml(ndItem) Then Return False
      Next
      ' Return positively
      Return True

    Catch ex As Exception
      HandleErr("modMain/SortResultsXml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function SortResultElements(ByRef ndThis As XmlNode) As Boolean
    Dim n As Integer, intPercentage As Integer
    Dim ndCurr As XmlNode, ndPrev As XmlNode, ndIns As XmlNode, ndTmp As XmlNode
    Dim intCount As Integer
    Dim bChanges As Boolean = True  ' TRUE as long as sorting means changes

    Try
      ' Keep on sorting until we have had a clean run
      Do While bChanges
        bChanges = False
        intCount = 0
        For n = 1 To ndThis.ChildNodes.Count - 1
          ' Show the percentage of progress
          intPercentage = (n * 100) \ ndThis.ChildNodes.Count
          Status("Sorting after [" & intCount & "] changes " & intPercentage & "%", intPercentage)
          ' An interrupt returns False with the children left partly sorted.
          If bInterrupt Then Return False
          ' Check the two nodes
          ndCurr = ndThis.ChildNodes(n)         ' Current one
          ndPrev = ndThis.ChildNodes(n - 1)     ' previous one
          ' Only adjacent pairs that are both Result elements are compared, so other nodes between
          ' Results are never moved.
          If ndCurr.Name = "Result" AndAlso ndPrev.Name = "Result" AndAlso SortResultCompare(ndCurr, ndPrev) Then
            ' Move this node forward in the sequence
            ndTmp = ndPrev.PreviousSibling
            ndIns = ndPrev
            ' Find the point where this node needs to be inserted
            Do While ndTmp IsNot Nothing AndAlso SortResultCompare(ndCurr, ndTmp)
              ndIns = ndTmp
              ndTmp = ndTmp.PreviousSibling
            Loop
            ' Insert this one
            ndThis.InsertBefore(ndCurr, ndIns)
            ' Indicate that there have been changes
            bChanges = True
            ' Increment the counter
            intCount += 1
          End If
        Next n
      Loop
      ' Return positive
      Return True

    Catch ex As Exception
      HandleErr("modMain/SortResultElements error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns True when ndxCurr belongs before ndxPrev. The keys are PeriodNo as a number, then
  ''' TextId as a string, then forestId as a number. TextId is compared by characters, so "T10"
  ''' sorts before "T9".
  ''' </summary>
  Private Function SortResultCompare(ByRef ndxCurr As XmlNode, ByRef ndxPrev As XmlNode) As Boolean
    Dim bBefore As Boolean = False

    Try
      If CInt(GetAttrValue(ndxCurr, "PeriodNo")) < CInt(GetAttrValue(ndxPrev, "PeriodNo")) Then
        bBefore = True
      ElseIf CInt(GetAttrValue(ndxCurr, "PeriodNo")) = CInt(GetAttrValue(ndxPrev, "PeriodNo")) Then
        If GetAttrValue(ndxCurr, "TextId") < GetAttrValue(ndxPrev, "TextId") Then
          bBefore = True
        ElseIf GetAttrValue(ndxCurr, "TextId") = GetAttrValue(ndxPrev, "TextId") Then
          If CInt(GetAttrValue(ndxCurr, "forestId")) < CInt(GetAttrValue(ndxPrev, "forestId")) Then bBefore = True
        End If
      End If
      Return bBefore

    Catch ex As Exception
      HandleErr("modMain/SortResultCompare error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' A PeriodNo or forestId that CInt cannot convert lands here, and the pair then counts as
      ' already in order.
      Return False
    End Try
  End Function

  Public Function CorpusAddFile(strFile As String) As Boolean
    Dim pdxThis As XmlDocument = Nothing, pdxItem As XmlNode, intTotal As Integer, intPt As Integer
    Dim intPer As Integer, intCount As Integer
    Dim strMsg As String
    Dim tdrNew() As DataRow

    Try
      ' Validate
      If strFile = "" Then Return False
      ' Is there anything in the current corpus?
      If tdlResults Is Nothing OrElse tdlResults.Tables("Result").Rows.Count = 0 Then Return False
      ' Read the current file, two-step process with message
      If Not File.Exists(strFile) Then Return False
      If Not ReadXmlDoc(strFile, pdxThis, "") Then Return False
      ' Go span the nodes to be added with a percentage indication
      pdxItem = pdxThis.SelectSingleNode("//Result")
      ' Counts every child of the Results' parent, so the percentage is only approximate if other
      ' nodes sit between the Results.
      intTotal = pdxItem.ParentNode.ChildNodes.Count
      intPt = 1
      Do While pdxItem IsNot Nothing
        ' Calculate the percentage progress
        intPer = (intPt * 100) \ intTotal
        intPt += 1
        strMsg = "Adding [" & pdxItem.Attributes("Period").Value & "-" &
             pdxItem.Attributes("TextId").Value & "] " & intPer & "%"
        Status(strMsg, intPer)
        ' Items whose Status is "Remove" are skipped. Items with no Status attribute are added.
        If pdxItem.Attributes("Status") Is Nothing OrElse pdxItem.Attributes("Status").Value <> "Remove" Then
          If Not CorpusAddLine(pdxItem) Then Return False
        End If
        pdxItem = pdxItem.NextSibling
      Loop
      ' Renumber all the entries in RESULT according to their new order
      tdrNew = tdlResults.Tables("Result").Select("", "ResId ASC")
      For intCount = 0 To tdrNew.Length - 1
        ' Calculate the percentage progress
        intPer = ((intCount + 1) * 100) \ tdrNew.Length
        strMsg = "Renumbering " & intPer & "%"
        Status(strMsg, intPer)
        tdrNew(intCount).Item("ResId") = intCount + 1
      Next intCount
      strMsg = STATUS_DONE
      Status(strMsg, -1)
      ' Return success
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusAddFile error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function CorpusAddLine(ByRef ndxThis As XmlNode) As Boolean
    ' Calculations
    Dim intPeriod As Integer
    Dim strTextId As String, strFeatName As String, strFeatValue As String
    Dim intResId As Integer = 1         ' ResId counter
    Dim intI As Integer                 ' Counter: insertion point in Results
    Dim intJ As Integer                 ' Counter: general counter
    Dim intM As Integer                 ' Counter to what's passed on in result
    Dim intRowPeriod As Integer         ' Period id of the row being compared
    Dim drxResRow As DataRow = Nothing  ' Row object
    Dim drxFeatRow As DataRow = Nothing ' Row object
    Dim drxOview As DataRow = Nothing
    Dim drxRow As DataRow
    Dim ndxFld As XmlNode
    Dim tcsResId() As String = {"OviewId", "File", "Search", "TextId", "Cat", "forestId", "eTreeId", "Period",
                                "Notes", "Select", "Status"}   ' Result level data fields
    Dim tcsRes() As String = {"Text", "Psd"}  ' Result children


    Try
      ' Validate
      If ndxThis Is Nothing Then Return False
      ' Is there anything in the current corpus?
      If tdlResults Is Nothing OrElse tdlResults.Tables("Result").Rows.Count = 0 Then Return False
      intPeriod = GetPeriodId(ndxThis.Attributes("Period").Value)
      ' An unknown period makes CorpusAddFile stop. Lines added before this one stay in the table.
      If intPeriod < 0 Then
        Status("Cannot find period", -1) : Return False
      End If
      strTextId = ndxThis.Attributes("TextId").Value
      Dim intForestId = CInt(ndxThis.Attributes("forestId").Value)  ' NOTE: don't actually need this variable
      ' Make sure we walk the Results array in the right sequence
      With tdlResults.Tables("Result")
        ' Find the parent row - if there are no rows yet
        If .Rows.Count = 0 Then
          drxOview = tdlResults.Tables("CrpOview").Rows(0)
        Else
          ' The new row hangs under the same CrpOview parent as the first existing row.
          drxOview = .Rows(0).GetParentRow("CrpOview_Result")
        End If
        ' Sort the row in the right sequence
        For intI = 0 To .Rows.Count - 1
          drxRow = .Rows(intI)
          intRowPeriod = GetPeriodId(drxRow("Period"))
          If intRowPeriod >= intPeriod AndAlso
             (intRowPeriod <> intPeriod OrElse drxRow("TextId") > strTextId) Then Exit For
          drxRow = Nothing
        Next intI
        ' Insert a new Result row at this point
        intJ = .Rows.Count
        If Not CreateNewRow(tdlResults, "Result", "ResId", intResId, drxResRow) Then Return False
        drxResRow.SetParentRow(drxOview)
        ' Add attributes
        For intM = 0 To UBound(tcsResId)
          If ndxThis.Attributes(tcsResId(intM)) Is Nothing Then
            ' Missing attributes are stored as empty strings, so every listed column is filled.
            drxResRow(tcsResId(intM)) = ""
          Else
            drxResRow(tcsResId(intM)) = ndxThis.Attributes(tcsResId(intM)).Value
          End If
        Next intM
        ' Add children
        For intM = 0 To UBound(tcsRes)
          ' Text and Psd children are required. A Result without one throws, and the method
          ' returns False.
          drxResRow(tcsRes(intM)) = ndxThis.SelectSingleNode("./" & tcsRes(intM)).InnerText
        Next intM
        ' Set a status
        If drxResRow("Status").ToString = STATUS_DONE Then drxResRow("Status") = "DoneImp"
        ' The ResId will become - oh, they're still in order: 1, 2, 3, 4, 5, ...
        If intI < .Rows.Count Then
          intResId = .Rows(intI)("ResId") - 1
        Else
          intResId = .Rows.Count
        End If
        drxResRow("ResId") = intResId
        ' All *features* need to be added now
        ndxFld = ndxThis.FirstChild
        Do While ndxFld IsNot Nothing
          If ndxFld.Name = "Feature" Then
            If ndxFld.Attributes("Value") Is Nothing Then
              strFeatValue = ""
            Else
              strFeatValue = ndxFld.Attributes("Value").Value
            End If
            strFeatName = ndxFld.Attributes("Name").Value
            ' Add this row
            If Not CreateNewRow(tdlResults, "Feature", "", intResId, drxFeatRow, strFeatName, strFeatValue) Then Return False
            ' Set the correct parent row
            drxFeatRow.SetParentRow(drxResRow)
          End If
          ndxFld = ndxFld.NextSibling
        Loop
        ' Commit all changes made to the tdlResults
        tdlResults.AcceptChanges()
      End With
      ' Return success
      Return True

    Catch ex As Exception
      HandleErr("modMain/CorpusAddLine error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function



    ''' <summary>
    ''' Returns the 1-based position in the sort order given by loc_strPeriodOrder. It returns 0
    ''' when there is no period list or on error, and -1 when the name is not found.
    ''' </summary>
    Public Function GetPeriodId(strPeriod As String) As Integer
        'Purpose: get the INDEX of the period with name strPeriod
        Dim dtrPeriods() As DataRow
        Dim intPeriod As Integer 'counter
        Try
            'validate
            If tdlPeriods Is Nothing OrElse tdlPeriods.Tables("Period").Rows.Count = 0 Then Return 0
            'loop through all the rows in the order the should be sorted
            dtrPeriods = tdlPeriods.Tables("Period").Select("", loc_strPeriodOrder)

            For intPeriod = 0 To dtrPeriods.Length - 1
                'find the row with the period name
                If dtrPeriods(intPeriod)("Name") = strPeriod Then
                    'return the index of this period
                    Return intPeriod + 1
                End If
            Next intPeriod
            'not found...
            Return -1
        Catch e As Exception
            'general error
            HandleErr("modMain/GetPeriodId error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Stat rows are rebuilt from scratch on each call. Column 0 holds the length and global rows,
    ''' and 1 to 7 hold the named blocks. Any False return leaves partial results.
    ''' </summary>
    Public Function RefListStat(ByRef tdlThis As DataSet, strFile As String) As Boolean
        'Purpose: statistics on referent chains
        Dim dtrRows As DataRow()
        Dim strType As String
        Dim intI As Integer
        Dim intTotal As Integer
        Dim intHigh As Integer

        Try
            'validate
            If tdlThis Is Nothing OrElse strFile = "" Then Return False
            ' Without chains nothing is computed, and any old Stat rows stay in place.
            If tdlThis.Tables("ChainList").Rows.Count = 0 Then Return False
            If tdlThis.Tables("Chain").Rows.Count = 0 Then Return False

            'length of chains...
            If tdlThis.Tables("Stat") IsNot Nothing Then
                'remove first...
                dtrRows = tdlThis.Tables("Stat").Select("")
                ' Deleting runs backwards over a snapshot array, so the loop does not depend on
                ' how Delete changes the row collection.
                For intI = dtrRows.Length - 1 To 0 Step -1
                    dtrRows(intI).Delete()
                Next intI
                'save back
                tdlThis.AcceptChanges()
            End If

            'get highest length for requested base
            strType = "Length (with Trace)"
            Status("Chain length...")
            ' Sorted ascending, so intHigh only grows and one row is added per distinct length.
            ' Its count covers the chains of exactly that length, out of all chains. Lengths 1, 1,
            ' 3 give rows for 1 (2 of 3) and 3 (1 of 3).
            dtrRows = tdlThis.Tables("Chain").Select("", "Len ASC") 'don't exclude length-1
            intHigh = 0
            For intI = 0 To dtrRows.Length - 1
                ' An interrupt returns False and leaves the Stat rows added so far.
                If bInterrupt Then Return False
                If dtrRows(intI)("Len") > intHigh Then
                    'new high...
                    intHigh = dtrRows(intI)("Len")
                    'add a specific row for this highest (zero chains only - the zero will get overwritten)
                    If Not AddStatRow(tdlThis, strFile, 0, intHigh, intHigh, strType, tdlThis.Tables("Chain").Select("Len=" & intHigh).Length, dtrRows.Length, "One") Then Return False
                End If
            Next intI

            'again, no trace
            strType = "Length (no Trace)"
            ' Here the total is only the chains with at least one non-trace item.
            dtrRows = tdlThis.Tables("Chain").Select("NoTraceLen>0", "NoTraceLen ASC") 'don't include chains of length zero, but do include length-1
            intHigh = 0
            For intI = 0 To dtrRows.Length - 1
                'any interrupts to handle?
                If bInterrupt Then Return False
                If dtrRows(intI)("NoTraceLen") > intHigh Then
                    'new high...
                    intHigh = dtrRows(intI)("NoTraceLen")
                    'add a specific row for this highest (zero chains only - the zero will get overwritten)
                    If Not AddStatRow(tdlThis, strFile, 0, intHigh, intHigh, strType, tdlThis.Tables("Chain").Select("NoTraceLen=" & intHigh).Length, dtrRows.Length, "One") Then Return False
                End If
            Next intI

            'frequency distribution of length...
            Status("Chain length distribution...")
            'first with traces
            If Not ChainStatFreq(tdlThis, strFile, 1, "Distribution (with Trace)", True) Then Return False
            'then without traces
            If Not ChainStatFreq(tdlThis, strFile, 2, "Distribution (no Trace)", False) Then Return False

            'percentage of subject chains
            Status("Subject percentages...")
            'with traces
            If Not ChainStatSbj(tdlThis, strFile, 3, "Subject (with Trace)", True) Then Return False
            'without traces
            If Not ChainStatSbj(tdlThis, strFile, 4, "Subject (no Trace)", False) Then Return False
            If Not ChainStatPro(tdlThis, strFile, 5, "Pronoun (no Trace)") Then Return False

            'how many of prodrop are first third subjects
            Status("Pronoun antecedent distribution...")
            'antecedents for 3s-
            If Not ChainStatProDist(tdlThis, strFile, 6, "ProDist3s-", "IPnum") Then Return False
            'antecedents per forest
            If Not ChainStatProDist(tdlThis, strFile, 7, "ProDist3s-", "Forest") Then Return False

            'ellipsis and complete clauses
            'get number of [items that are NOT trace]
            intTotal = tdlThis.Tables("Item").Select("NPtype <> 'Trace'").Length
            'ellipsis
            Status("Ellipsis...")
            ' ZeroSbj items are counted inside intTotal, since only Trace items are excluded from
            ' it.
            intI = tdlThis.Tables("Item").Select("NPtype = 'ZeroSbj'").Length
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "Ellipsis", intI, intTotal, "Global") Then Return False
            'exact subject
            Status("Subject chains...")
            intI = tdlThis.Tables("Item").Select("NPtype <> 'ZeroSbj' AND NPtype <> 'Trace' AND GrRole = 'Subject'").Length
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "Subject (not empty)", intI, intTotal, "Global") Then Return False
            'combination
            If Not DoChainSbjSwitch(tdlThis, intI) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectChainSwitch", intI, intTotal, "Global") Then Return False

            'subject referent switch
            Status("Subject referent switch...")
            'per ip class
            If Not DoSbjRefSwitch(tdlThis, intI, "ipcls", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[ipcls]", intI, intTotal, "Global") Then Return False
            'per ipmat type1
            If Not DoSbjRefSwitch(tdlThis, intI, "ipmat", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[ipmat]", intI, intTotal, "Global") Then Return False
            'per ipmat type3
            If Not DoSbjRefSwitch(tdlThis, intI, "ipmat3", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[ipmat3]", intI, intTotal, "Global") Then Return False
            'per forest
            If Not DoSbjRefSwitch(tdlThis, intI, "forest", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[forest]", intI, intTotal, "Global") Then Return False
            'per chunk
            If Not DoSbjRefSwitch(tdlThis, intI, "chunk", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[chunk]", intI, intTotal, "Global") Then Return False

            'number of subject referents
            Status("Subject referent counting...")
            If Not DoSbjRefSwitch(tdlThis, intI, "CountIpMat", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefCount[ipmat]", intI, intTotal, "Global") Then Return False
            If Not DoSbjRefSwitch(tdlThis, intI, "CountIpMat3", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefCount[ipmat3]", intI, intTotal, "Global") Then Return False
            If Not DoSbjRefSwitch(tdlThis, intI, "CountIpAll", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefCount[all]", intI, intTotal, "Global") Then Return False

            'protagonist subject ratio
            Status("Protagonist subject ratio...")
            If Not DoProtSbjRatio(tdlThis, intI) Then Return False

            Status("Statistics ready")
            Return True
        Catch e As Exception
            'general error
            HandleErr("modMain/RefListStat error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All Stat rows hang under the one StatList row, which is created on the first call and reused
    ''' afterwards.
    ''' </summary>
    Private Function AddStatRow(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, _
            intFrom As Integer, intUntil As Integer, strName As String, _
            intCount As Integer, intTotal As Integer, strType As String) As Boolean
        'Purpose: add one row to the statistics list (maintain parent/child relationships)
        Dim intStatId As Integer
        Dim dtrCurList As DataRow = Nothing
        Dim dtrCurStat As DataRow = Nothing

        Try
            'validate
            If tdlThis Is Nothing Then Return False
            If strFile = "" OrElse strName = "" Then Return False

            'check if there is a StatList
            If tdlThis.Tables("StatList") Is Nothing OrElse tdlThis.Tables("StatList").Rows.Count = 0 Then
                'create a StatList
                If Not CreateNewRow(tdlThis, "StatList", "", intStatId, dtrCurList) Then Return False
            Else
                'we already have a StatList, re-use it
                dtrCurList = tdlThis.Tables("StatList").Rows(0)
            End If 'statlist existing or new

            'add one stat row
            If Not CreateNewRow(tdlThis, "Stat", "StatId", intStatId, dtrCurStat) Then Return False
            'assign parent
            With dtrCurStat
                .SetParentRow(dtrCurList)
                'put values in fields
                .Item("StatId") = intStatId
                ' Only the bare file name is stored, so "texts\abc.psdx" becomes "abc".
                .Item("File") = Path.GetFileNameWithoutExtension(strFile)
                .Item("Name") = strName
                .Item("From") = intFrom
                .Item("Until") = intUntil
                .Item("Count") = intCount
                .Item("Total") = intTotal
                .Item("Type") = strType
                .Item("Column") = intColumn
            End With
            Return True
        Catch e As Exception
            'general error
            HandleErr("modMain/RefListStat error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

  Public Function RefListXML(ByRef tdlThis As DataSet, strFile As String) As Boolean
    'Purpose: travel all the referent chains
    Dim lngNodeId As Integer  'the newly created Id will be stored here
    Dim nodCurrent As XmlNode
    Dim colNodes As New NodeColl
    Dim dtrLevel As DataRow = Nothing
    Dim intProcent As Integer
    Dim intI As Integer
    Dim intIm As Integer
    Dim intLen As Integer
    Dim dtrRows As DataRow()
    Dim dtrItems As DataRow()
    Dim strPGN As String
    Dim strPgnNew As String
    Dim strPeriod As String = ""
    Dim scErr As New StringColl

    Try
      'validate
      If pdxCurrentFile Is Nothing Then Return False
      'make sure this file is initialized
      If Not InitCurrentFile() Then Return False
      'set table parameters: File, Date, LogBase, Period
      SetTableSetting(tdlThis, "File", strFile)
      ' The date is formatted as general date with short time in the current culture.
      SetTableSetting(tdlThis, "Date", Format(Now, "g"))
      SetTableSetting(tdlThis, "LogBase", CStr(intLogBase))
      If HasPeriod(strFile, strPeriod, True) Then
        SetTableSetting(tdlThis, "Period", strPeriod)
      Else
        SetTableSetting(tdlThis, "Period", "(unknown)")
      End If
      'need to add chainlist
      If Not CreateNewRow(tdlThis, "ChainList", "", lngNodeId, dtrLevel) Then Return False
      ' Chain numbering restarts for every run.
      intChainNum = 0
      'get list of all the root etreeId nodes
      intLen = pdxList.Count
      'reset the saving state
      bNeedSaving = False
      For intI = intLen - 1 To 0 Step -1
        If bInterrupt Then Return False
        'calculate percentage
        intProcent = ((intLen - intI) * 100) \ intLen
        'update status bar
        Status("Processing chainlist [" & Path.GetFileNameWithoutExtension(strFile) & "] " & intProcent & "%", intProcent)
        nodCurrent = pdxList(intI)
        'analyse and insert this node
        If Not TravEtreeBack(nodCurrent, colNodes, tdlThis) Then Return False
      Next intI

      'save file if necessary
      If bNeedSaving Then pdxCurrentFile.Save(strFile)

      'calculate relative items for each of the chains
      dtrRows = tdlThis.Tables("Chain").Select("NoTraceLen>1")
      For intIm = 0 To dtrRows.Length - 1
        lngNodeId = dtrRows(intIm).Item("ChainId")
        dtrItems = tdlThis.Tables("Item").Select("ChainId=" & lngNodeId, "ItemId ASC")
        'check all 'real' items
        For intI = 0 To dtrItems.Length - 2
          ' Distances are to the next item in ItemId order, and the last item gets none. If IPnum
          ' is 12 and the next item has 9, DistIPnum is 3.
          dtrItems(intI).Item("DistIPnum") = dtrItems(intI).Item("IPnum") - dtrItems(intI + 1).Item("IPnum")
          dtrItems(intI).Item("DistForest") = dtrItems(intI).Item("forestId") - dtrItems(intI + 1).Item("forestId")
        Next intI
      Next intIm
      'look for overlapping chains
      scErr.Add("<h1>Overlapping chains</h1><table><tr><td>Higher chain</td><td>Len</td><td>Overlap</td><td>Len</td><td>Root</td></tr>", "")

      dtrRows = tdlThis.Tables("Chain").Select("")
      Dim strSyntax As String()
      ReDim strSyntax(0 To dtrRows.Length - 1)

      Status("Checking for overlapping chains...")
      For intIm = 0 To dtrRows.Length - 1
        lngNodeId = dtrRows(intIm).Item("ChainId")
        dtrItems = tdlThis.Tables("Item").Select("ChainId=" & lngNodeId, "ItemId ASC")
        'check all 'real' items
        strPGN = ""
        ' Every chain needs at least one item; with none, this index throws and the catch makes
        ' the function return False.
        strSyntax(intIm) = dtrItems(0).Item("Syntax")
        For intI = 0 To dtrItems.Length - 1
          strPgnNew = dtrItems(intI).Item("PGN")
          ' Once the chain PGN is one of these fully specified values it is frozen, and later
          ' items cannot change it.
          If Not DoLike(strPGN, "1s|1p|3p|3fs|3ms|3ns|2s|2p") Then
            'New Version of PGN may not contradict oldversions
            If MoreSpecific(strPgnNew, strPGN) Then
              strPGN = strPgnNew
            End If
          End If
          'update animacy value for chain
          If dtrRows(intIm).Item(CAT_ANIM) = "-" Then
            If DoLike(strPgnNew, "3fs|3ms|1p|1s") Then
              '1s, 1p, 3ms, 3fs can always be animate
              dtrRows(intIm).Item(CAT_ANIM) = "a"
            ElseIf DoLike(strPgnNew, "3ns") Then
              '3ns can always be inanimate
              dtrRows(intIm).Item(CAT_ANIM) = "i"
            End If
          End If

        Next intI
        dtrRows(intIm).Item("PGN") = strPGN

      Next intIm
      scErr.Add("</table>", "")
      'show error report
      frmMain.wbError.DocumentText = scErr.Text

      Return True
    Catch e As Exception
      'general error
      HandleErr("modMain/RefListXML error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Requires pdxCurrentFile to be loaded; the XPath query runs against it directly.
  ''' </summary>
  Public Function AnimacyPerculate(intChainId As Integer, strAnimValue As String) As Boolean
    'Purpose: handle animacy value for one chain: navigate back from root to leaf, and change or add all <NP> with the animacy feature
    Dim nodsNPs As XmlNodeList
    Dim strValue As String
    Dim intI As Integer
    Try
      'validate
      If intChainId <= 0 Then Return False
      ' Only "-", "a" and "i" are accepted as animacy values.
      If Not DoLike(strAnimValue, "-|a|i") Then Return False

      'go through list nodsNPs of root nodes (== chainId)
      nodsNPs = pdxCurrentFile.SelectNodes("//eTree[child::fs/child::f[@name='ChainId' and @value='" & CStr(intChainId) & "']]")
      For intI = 0 To nodsNPs.Count - 1
        strValue = GetFeature(nodsNPs(intI), CAT_NP, "anim")
        ' In effect the value is written whenever the stored one is missing or differs.
        If strValue = "" OrElse ((strValue = "-" AndAlso strAnimValue <> "-") OrElse strValue <> strAnimValue) Then
          If Not AddFeature(pdxCurrentFile, nodsNPs(intI), CAT_NP, "anim", strAnimValue) Then Return False
          ' Marks the document for saving so that RefListXML writes it back to its file.
          bNeedSaving = True
        End If
      Next intI
      'looks ok
      Return True
    Catch e As Exception
      'general error
      HandleErr("modMain/AnimacyPerculate error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function CheckOverlap(bAuto As Boolean) As Boolean
    'purpose: Get list of referent chains and see if any items in any chains overlap
    'first analyse chain list
    Try
      'validate
      If tdlRefChain Is Nothing Then Return False
      Dim dtrChains() As DataRow = tdlRefChain.Tables("Chain").Select("", "ChainId ASC")
      Dim dtrItems() As DataRow
      'prev chain
      Dim lSubRootId As Integer
      'remember root of this chain
      Dim lRootEtreeId As Integer
      'root of parent chain
      Dim dtrHighItems() As DataRow
      Dim lOverlapId As Integer
      Dim nodHigh As XmlNode
      Dim nodLow As XmlNode
      Dim strHigh As String
      Dim strLow As String
      Dim strCopy As String
      Dim lChainId As Integer
      Dim iTaken As Integer
      Dim iPerc As Integer
      Dim iItem As Integer

      For iTaken = 0 To dtrChains.Length - 1
        ' Progress for n chains; with 4 chains it reports 25, 50, 75 and 100.
        iPerc = (iTaken + 1) * 100 \ dtrChains.Length
        Status("Overlap " & iPerc, iPerc)

        lChainId = dtrChains(iTaken)("ChainId")
        lRootEtreeId = dtrChains(iTaken).Item("RootEtreeId")
        dtrItems = tdlRefChain.Tables("Item").Select("ChainId=" & lChainId, "eTreeId ASC")
        ' Chains whose first item has PRN in its Syntax are skipped as main chains.
        If dtrItems.Length > 0 AndAlso Not (dtrItems(0).Item("Syntax") Like "*PRN*") Then
          'only top level chains are of interest
          For iItem = iTaken + 1 To dtrChains.Length - 1
            If (lRootEtreeId = dtrChains(iItem).Item("RootEtreeId")) Then
              'we found a subordinate chain!
              'is it a group of items or is this a subordinate chain?
              dtrHighItems = tdlRefChain.Tables("Item").Select("ChainId=" & dtrChains(iItem).Item("ChainId"), "ItemId ASC")
              If dtrHighItems.Length > 0 AndAlso Not (dtrHighItems(0).Item("Syntax") Like "*PRN*") Then
                'yes, the order should be from low to high in dtrChains
                'the lowest items now is the root node of the subordinate chain...
                'get the chainlink from the subordinate chain's root node
                lSubRootId = dtrHighItems(0).Item("eTreeId")
                IdToNode(lSubRootId)
                'now get the corresponding node in the main chain: to be higher than the last copied chain item (lOverlapId) but lower than the lowest of the subordinate chain's root node
                'get the item BELOW the current item (there MUST be a higher item with a higher eTreeId)
                Dim iSub As Integer
                ' A value of -1 means no main-chain item above the subordinate root has been found yet.
                lOverlapId = (-1)
                For iSub = 0 To dtrItems.Length - 1
                  ' Takes the first main-chain item whose eTreeId exceeds the subordinate root,
                  ' which needs dtrItems in eTreeId ascending order. For main items 3, 8, 15 and
                  ' subordinate root 10, the main node is 15.
                  If dtrItems(iSub).Item("eTreeId") > lSubRootId Then
                    lOverlapId = dtrItems(iSub).Item("eTreeId")
                    Exit For
                  End If
                Next iSub
                If lOverlapId >= 0 Then

                  ' In manual mode the check stops at the first overlap found and selects the
                  ' pair. It returns True so the caller does not treat this as an error, and the
                  ' user restarts the check after resolving it.
                  If bAuto Then

                    'get the corresponding node id's
                    nodHigh = IdToNode(lOverlapId)
                    nodLow = IdToNode(lSubRootId)

                    'get the sentences where those eTrees are located in
                    strHigh = GetIpAncestor(nodHigh).Attributes("Label").Value
                    strLow = GetIpAncestor(nodLow).Attributes("Label").Value

                    'find out whether they are cross-sentential (one is an embedded root clause) or both are in the same clause (identity)
                    If (InStr(strHigh, "SPE") > 0 AndAlso InStr(strLow, "SPE") = 0) OrElse (InStr(strHigh, "SPE") = 0 AndAlso InStr(strLow, "SPE") > 0) Then
                      strCopy = strRefCross
                    Else
                      strCopy = strRefIdentity
                    End If
                    'link it
                    If CorefFromTo(nodHigh, nodLow, strCopy, True) Then
                      'copy Copyfeatures from Source to Target node
                      CopyFeaturesNode(nodHigh, nodLow, strCopy)
                      'copy ChainId from Source to Target, overwrite
                      CopyChainId(nodHigh, nodLow, strCopy)
                      If Not AddHistory(nodHigh, "coref", "OverlapRepair") Then Return False
                      frmMain.SetDirty(True)
                    Else
                      'abort
                      frmMain.wbError.DocumentText = "Error" & _
                      "<p>Source: " & NodeInfo(nodHigh) & _
                      "<p>Target: " & NodeInfo(nodLow)
                      Return False
                    End If
                  Else

                    'select the two corresponding nodes for manual resolving
                    SelectNode(IdToNode(lOverlapId), "source")
                    SelectNode(IdToNode(lSubRootId), "target")
                    Status("Resolve overlap here, then restart overlap checking")
                    Return True
                  End If
                End If
              End If
            End If 'if root matched
          Next iItem
        End If
      Next iTaken
      'looks ok
      Return True

    Catch e As Exception
      'general error
      HandleErr("modMain/CheckOverlap error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function OverlapRepair(bAuto As Boolean) As Boolean
    'Purpose: (automatically or manually) force item of subordinate chain to have same referents as the superior chain
    Try
      Return True
    Catch e As Exception
      'general error
      HandleErr("modMain/OverlapRepair error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function MoreSpecific(strPgnNew As String, strPgnOld As String) As Boolean
    'purpose: return true if New improves Old
    Dim strOldPerson As String = ""
    Dim strOldGender As String = ""
    Dim strOldNumber As String = ""
    Dim strNewPerson As String = ""
    Dim strNewGender As String = ""
    Dim strNewNumber As String = ""
    'First get the values from both new and old
    'examples of data: 2p;;   unknown   ;;empty   ;;         ;;3fp;;3s;;3ms;;3p;3fp
    Try
      'no ceasura! -> no copy
      If InStr(strPgnNew, ";") > 0 Then Return False
      ' A missing, "unknown" or "empty" old value is always improved on.
      If strPgnOld = "unknown" OrElse strPgnOld = "empty" OrElse strPgnOld = "" Then Return True
      'now get all parts of the data...
      If Not SplitAgree(strPgnNew, strNewPerson, strNewGender, strNewNumber) Then Return False
      'reasonably similar
      If Not SplitAgree(strPgnOld, strOldPerson, strOldGender, strOldNumber) Then Return False

      ' Otherwise the new value wins only when one of the parts SplitAgree returns for the old
      ' value is empty.
      If strOldNumber = "" Then Return True
      If strOldGender = "" Then Return True
      If strOldPerson = "" Then Return True
      Return False
    Catch e As Exception
      'general error
      HandleErr("modMain/MoreSpecific error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try

  End Function



  ' Calculate the percentage of referential ties from a core-ref list depending on the file
  Public Function RefListGlobal(ByRef tdlThis As DataSet, strFile As String, ByRef colThis As StringColl, ByRef colProt As StringColl) As Boolean
    ' tdlThis contains the coref lists
    ' strFile is the name of the file

    Dim arThis() As DataRow
    Dim arItem() As DataRow
    Dim strPeriod As String = ""
    Dim rowThis As DataRow
    Dim intC As Integer
    Dim strText As String = ""

    Try

      If tdlThis Is Nothing OrElse strFile = "" Then Return False

      ' Adapt the filename
      If Not HasPeriod(strFile, strPeriod, False) Then
        ' Get the period from the file's contents
        strPeriod = GetFileSubType(pdxCurrentFile)
        ' A file whose period cannot be found is still reported, under "unknown".
        If strPeriod = "" Then
          Logging("Could not determine subtype/period", True)
          strPeriod = "unknown"
        End If
      End If
      ' Get the file name without extensions
      strFile = Path.GetFileNameWithoutExtension(strFile)

      ' Walk all the NPtypes that are available - from the table of statistics
      arThis = tdlThis.Tables("Stat").Select("Type='Global'", "Name DESC")
      ' Header tables are added only while colThis has fewer entries than there are global
      ' statistics, so the first file creates them and later files only append rows.
      If colThis.Count() < arThis.Length Then
        For intC = 0 To arThis.Length - 1
          ' Show the percentage for this 
          colThis.Add("<h4>" & arThis(intC)("Name") & "</h4>" & _
                      "<table><tr><td>Period</td><td>File</td><td align='middle'>Count</td><td align='middle'>Total</td>" & _
                      "<td align='middle'>Percentage</td></tr>", "")
        Next intC
        ' Table for protagonists
        colProt.Add("<h4>Protagonists</h4><table>" & _
                 "<tr><td>Period</td><td>File</td><td>ChainId</td><td>ProtIsSbj</td><td>ProtSwSbj</td>" & _
                  "<td>SbjCount</td><td>Pro</td><td>SbjPro</td><td>SbjNme</td><td>SbjZero</td>" & _
                  "<td>Length</td><td>Protagonist</td></tr>", "")
      End If
      For intC = 0 To arThis.Length - 1
        ' Get this row
        rowThis = arThis(intC)
        ' Calculate percentage
        strText = "<tr><td>" & strPeriod & "</td><td>" & strFile & "</td><td align='middle'>" & rowThis("Count") & _
                 "</td><td align='middle'>" & rowThis("Total") & "</td><td align='middle'>" & _
                 Format(rowThis("Count") / rowThis("Total"), "p") & "</td></tr>"
        ' Rows are appended by position, so every file must yield the same global names in the
        ' same Name DESC order, or rows land under the wrong heading.
        colThis(intC) += strText & vbCrLf
        rowThis = Nothing
      Next intC

      ' Table of the top-10 protagonists
      arThis = tdlThis.Tables("Chain").Select("PGN='3s' OR PGN='3fs' OR PGN='3ms' OR PGN='3ns' OR PGN='3'", "Len DESC")
      ' When no third-person chain exists, the upper bound is -1 and no protagonist row is added.
      For intC = 0 To Math.Min(9, arThis.Length - 1)
        ' Get this row
        rowThis = arThis(intC)
        ' Create info
        arItem = tdlThis.Tables("Item").Select("ChainId=" & rowThis("ChainId"), "eTreeId ASC")
        strText = "<tr><td>" & strPeriod & "</td><td>" & strFile & "</td><td align='middle'>" & rowThis("ChainId") & _
                  "</td><td align='middle'>" & rowThis("SbjIsProt") & "</td><td align='middle'>" & rowThis("SbjSwProtX") & "</td><td align='middle'>" & rowThis("SbjCount") & _
                  "</td><td align='middle'>" & rowThis("ProAll") & "</td><td align='middle'>" & rowThis("ProSbj") & _
                  "</td><td align='middle'>" & rowThis("NmeSbj") & "</td><td align='middle'>" & rowThis("SbjZero") & _
                  "</td><td align='middle'>" & rowThis("Len") & "</td><td align='left'>" & arItem(0)("Node") & "</td></tr>"
        colProt.Add(strText, "")
        rowThis = Nothing
      Next intC

      ' Return positively
      Return True
    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/RefListGlobal error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function

  ' Convert the list of referents to HTML
  Public Function RefListHTML(ByRef colThis As StringColl, ByRef tdlThis As DataSet) As Boolean
    ' Declarations
    Dim arThis() As DataRow
    Dim colChGram As New NodeColl
    Dim colChGrText As New StringColl
    Dim colSubSum As StringColl = New StringColl
    Dim colIndex As StringColl = New StringColl    ' Index
    Dim strIndex As String         ' One row of index text
    Dim intC, intR, intP As Integer
    Dim intNumRows As Integer = 0
    Dim intRowsDone As Integer
    Dim intFrom As Integer = 0
    Dim intUntil As Integer = 0
    Dim intMaxColumn As Integer = 0
    Dim intPerc, intIntervalRows As Integer


    Try

      ' Check
      If tdlThis Is Nothing Then Return False
      ' Both checks run before anything is added, so an empty dataset leaves colThis untouched.
      If tdlThis.Tables("ChainList").Rows.Count = 0 Then Return False
      If tdlThis.Tables("Chain").Rows.Count = 0 Then Return False

      ' First show general information
      strIndex = "<html><body><h3>Coreferential chain list</h3>" & _
                 "<table>" & _
                 "<tr><td>File:</td><td>" & System.IO.Path.GetFileNameWithoutExtension(GetTableSetting(tdlThis, "File", "")) & "</td></tr>" & _
                 "<tr><td>Date:</td><td>" & GetTableSetting(tdlThis, "Date", "") & "</td></tr>" & _
                 "<tr><td>Period:</td><td>" & GetTableSetting(tdlThis, "Period", "") & "</td></tr>" & _
                 "</table><p>"
      colThis.Add(strIndex, "")

      ' Show all the results
      intChainNum = 0

      ' Add global statistics
      colThis.Add("<h4>" & "General statistics</h4>" & _
                        "<table>", "")
      arThis = tdlThis.Tables("Stat").Select("Type='Global'", "Name ASC")
      colThis.Add("<tr><td>Name</td><td align='middle'>Count</td><td align='middle'>Total</td><td align='middle'>Percentage</td></tr>", "")
      For intR = 0 To arThis.Length - 1
        colThis.Add("<tr><td>" & arThis(intR)("Name") & _
                    "</td><td align='middle'>" & arThis(intR)("Count") & _
                    "</td><td align='middle'>" & arThis(intR)("Total") & _
                    "</td><td align='middle'>" & Format(arThis(intR)("Count") / arThis(intR)("Total"), "p") & _
                    "</td></tr>", "")
      Next intR
      colThis.Add("</table>", "")

      ' Add statistics over intervals
      colThis.Add("<h4>Statistics over intervals (logbase=" & intLogBase & ")</h4>" & _
                  "<table><tr><td></td><td></td>", "")
      ' Rows are sorted by Column, so all rows of one column are adjacent. A header cell is added
      ' each time the Name changes.
      arThis = tdlThis.Tables("Stat").Select("Type='Interval'", "Column ASC, StatId ASC")
      strIndex = ""
      For intR = 0 To arThis.Length - 1
        If arThis(intR)("Name") <> strIndex Then
          strIndex = arThis(intR)("Name")
          colThis.Add("<td align='middle' colspan='3'>" & strIndex & "</td>", "")
        End If
      Next intR
      colThis.Add("</tr><tr><td>From</td><td>Until</td>", "")
      strIndex = ""
      For intR = 0 To arThis.Length - 1
        If arThis(intR)("Name") <> strIndex Then
          strIndex = arThis(intR)("Name")
          colThis.Add("<td align='middle'>Count</td><td align='middle'>Total</td><td align='middle'>Perc</td>", "")
        End If
      Next intR
      colThis.Add("</tr>", "")

      ' Process input
      arThis = tdlThis.Tables("Stat").Select("Type='Interval'", "Column DESC")
      ' Highest column number. It throws when there are no Interval rows, and the function then
      ' returns False.
      intMaxColumn = arThis(0)("Column")
      ' The loop below stops once every Interval row has been placed in a table row.
      intNumRows = tdlThis.Tables("Stat").Select("Type='Interval'").Length

      intRowsDone = 0
      intFrom = 1
      intUntil = 1
      ' If intLogBase is below 2, the intervals never grow past the stored ones and this loop does
      ' not end.
      Do While intRowsDone < intNumRows
        ' Get this row from the current chain-length 
        arThis = tdlThis.Tables("Stat").Select("Type='Interval' AND From >= " & intFrom & " AND Until <= " & intUntil, "StatId ASC")
        intIntervalRows = arThis.Length
        colThis.Add("<tr><td>" & intFrom & "</td><td>" & intUntil & "</td>", "")
        ' Walk through all the columns in the row
        intP = 0
        For intC = 1 To intMaxColumn
          ' intP moves only on a match, so rows in StatId order must also be in Column order. A
          ' column without a row gets dashes.
          If intP < arThis.Length AndAlso arThis(intP)("Column") = intC Then
            With arThis(intP)
              ' Show this item
              colThis.Add("<td align='middle'>" & .Item("Count") & "</td><td align='middle'>" & .Item("Total") & "</td>" & _
                          "<td align='middle'>" & Format(.Item("Count") / .Item("Total"), "p") & "</td>", "")
            End With
            intP += 1
          Else
            ' Nothing to show here
            colThis.Add("<td align='middle'>-</td><td align='middle'>-</td><td align='middle'>-</td>", "")
          End If
        Next intC

        ' Finishing this row
        colThis.Add("</tr>", "")

        ' Calculate the start and end of chainlengths
        intRowsDone += intIntervalRows
        ' Same interval rule as ChainStatSbj. With logbase 2 this gives 1-1, 2-2, 3-4, 5-8, 9-16.
        ' With logbase 10 it gives 1-1, 2-10, 11-100.
        intUntil *= intLogBase
        intFrom = intUntil \ intLogBase + 1
      Loop

      ' Close the table
      colThis.Add("</table>", "")

      ' Add statistics for the totals count and totals
      arThis = tdlThis.Tables("Stat").Select("Type='One'", "Name ASC, StatId ASC")
      strIndex = ""
      For intR = 0 To arThis.Length - 1
        ' Rows are sorted by Name, so each Name gets one table. The previous table is closed
        ' before the next one opens.
        If arThis(intR)("Name") <> strIndex Then
          If strIndex <> "" Then colThis.Add("</table>", "")
          strIndex = arThis(intR)("Name")
          colThis.Add("<h4>" & strIndex & "</h4>" & _
                      "<table><tr><td>From</td><td>Until</td><td>Count</td><td>Total</td><td>Percentage</td></tr>", "")
        End If
        colThis.Add("<tr><td>" & arThis(intR)("From") & _
                    "</td><td>" & arThis(intR)("Until") & _
                    "</td><td>" & arThis(intR)("Count") & _
                    "</td><td>" & arThis(intR)("Total") & _
                    "</td><td>" & Format(arThis(intR)("Count") / arThis(intR)("Total"), "p") & _
                    "</td></tr>", "")
      Next intR
      ' Close the table
      colThis.Add("</table>", "")

      ' Walk the chains
      arThis = tdlThis.Tables("Chain").Select("", "Len DESC, ChainId ASC")
      For intC = 0 To arThis.Length - 1
        ' Progress in percent, e.g. 50 chains and intC=24 gives 25*100\50 = 50.
        intPerc = (intC + 1) * 100 \ arThis.Length
        Status("RefListHtml " & intPerc, intPerc)
        ' Returning here leaves a partial report in colThis.
        If bInterrupt Then Return False
        ' Show one chain
        If Not ShowOneChain(tdlThis, arThis(intC)("ChainId"), colSubSum, colIndex) Then
          ' Return failure
          Return False
        End If
      Next intC
      ' Add the list of chains and the index
      colThis.Add("<h4>List of chains</h4>", "")
      colThis.Add(colSubSum.Text, "")
      ' Add the index
      colThis.Add("<h4>Index</h4>" & _
                  "<table><tr><td>Length</td><td>Chain number</td></tr>", "")
      For intC = 0 To colIndex.Count() - 1
        colThis.Add("<tr><td>" & colIndex(intC) & "</td><td>" & colIndex.Exmp(intC) & "</td></tr>", "")
      Next intC
      colThis.Add("</table>", "")

      ' Add list of subject referents
      colThis.Add("<p>Here are several lists of subject-referents in main clauses." & vbCrLf & _
                  "<p>The first list is for <i>all</i> subjects, <br>" & _
                  "The second list is for all <i>main</i> clause subjects, <br>" & _
                  "the third one for <i>3rd person</i> main clause subjects.<p>" & _
                  "Each list only gives the <i>first</i> occurrance of a subject-referent.", "")
      ' The three lists follow the order given in the text just above.
      colThis.Add(SbjRefList(tdlThis, "SbjRefAll"), "")
      colThis.Add(SbjRefList(tdlThis, "SbjRefMat"), "")
      colThis.Add(SbjRefList(tdlThis, "SbjRefMat3"), "")

      ' Closing
      colThis.Add("</body></html>", "")

      Status("Ready", -1)

      ' Return positive result
      Return True
    Catch ex As Exception
      HandleErr("modMain/RefListHTML error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' Convert the list of subject referents in the main clauses to HTML
  Private Function SbjRefList(ByRef tdlThis As DataSet, strType As String) As String
    ' Declarations
    Dim arThis() As DataRow
    Dim intC As Integer
    Dim colBuffer As New StringColl
    Dim nodRoot As XmlNode
    Dim strNodeText As String

    Try
      ' Check
      If tdlThis Is Nothing Then Return ""

      ' Index subject-referents in main clauses
      arThis = tdlThis.Tables("Item").Select("GrRole='Subject' AND " & strType & "='True'", "forestId ASC")
      colBuffer.Add("<h4>" & strType & "</h4><table>" & _
                    "<tr><td>Loc</td><td>ChainId</td><td>PGN</td><td>RefType</td><td>NPtype</td><td>Node</td></tr>", "")
      For intC = 0 To arThis.Length - 1
        With arThis(intC)
          ' Get the root node from the text node
          nodRoot = GetRootNode(IdToNode(arThis(intC)("eTreeId")))
          ' Convert to HTML
          strNodeText = NodeText(nodRoot, False)
          ' Add to collection
          colBuffer.Add("<tr><td>" & .Item("Loc") & "</td>" & _
                        "<td>" & .Item("ChainId") & "</td>" & _
                        "<td>" & .Item("PGN") & "</td>" & _
                        "<td>" & .Item("RefType") & "</td>" & _
                        "<td>" & .Item(CAT_NPTYPE) & "</td>" & _
                        "<td>" & strNodeText & "</td></tr>", "")
        End With
      Next intC
      ' Closing
      colBuffer.Add("</table>", "")

      ' Return positive
      Return (colBuffer.Text)

    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/SbjRefList error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try

  End Function

  ' Chain stat of subjects
  Private Function ChainStatSbj(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String, bTrace As Boolean) As Boolean
    ' Declarations
    Dim arThis() As DataRow
    Dim intC, intChainId As Integer
    Dim intSumSbj As Integer = 0
    Dim intFrom, intUntil, intNumRows As Integer
    Dim intSbjCount, intRefCount, intLenCount As Integer
    Dim intSbjTotal As Integer = 0
    Dim intRefTotal As Integer = 0

    Try
      ' Check
      If tdlThis Is Nothing Then Return False

      ' Initializaitons
      intFrom = 1
      intUntil = 1
      intNumRows = tdlThis.Tables("Item").Rows.Count
      ' Walk the stages
      Do
        ' Chains with a length inside the current interval. The first interval is always 1-1.
        arThis = tdlThis.Tables("Chain").Select("Len >= " & intFrom & " AND Len <= " & intUntil)
        intLenCount = 0
        intSbjCount = 0
        intRefCount = 0
        For intC = 0 To arThis.Length - 1
          intLenCount += arThis(intC)("Len")
          intChainId = arThis(intC)("ChainId")
          ' With bTrace set, Trace items count as references and as subjects. Without it, they are
          ' left out of both.
          If bTrace Then
            intRefCount += tdlThis.Tables("Item").Select("ChainId=" & intChainId).Length
          Else
            intRefCount += tdlThis.Tables("Item").Select("ChainId=" & intChainId & " AND NPtype<>'Trace'").Length
          End If
          If bTrace Then
            intSbjCount += tdlThis.Tables("Item").Select("ChainId=" & intChainId & " AND GrRole='Subject'").Length
          Else
            intSbjCount += tdlThis.Tables("Item").Select("ChainId=" & intChainId & " AND GrRole='Subject' AND NPtype<>'Trace'").Length
          End If
        Next intC
        intSbjTotal += intSbjCount
        intRefTotal += intRefCount
        ' Add row for this chainsize
        If Not AddStatRow(tdlThis, strFile, intColumn, intFrom, intUntil, strName, intSbjCount, intRefCount, "Interval") Then
          ' Return failure
          Return False
        End If

        ' Preparations for next round
        intSumSbj += intLenCount
        intUntil *= intLogBase
        ' e.g. logbase 3: 1-1, 2-3, 4-9, 10-27.
        intFrom = intUntil \ intLogBase + 1
      Loop While intSumSbj < intNumRows

      ' Add row for global chainsize
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, strName, intSbjTotal, intRefTotal, "Global") Then
        ' Return failure
        Return False
      End If

      ' Return positive result
      Return True

    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/ChainStatSbj error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function


  ' Chain stat protagonists
  Private Function ChainStatPro(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String) As Boolean
    ' Declarations
    Dim arThis() As DataRow
    Dim intC, intChainId As Integer
    Dim intSumSbj As Integer = 0
    Dim intNumRef As Integer      ' The number of items in a chain that are not traces
    Dim intNumPro As Integer
    Dim intFrom, intUntil As Integer
    Dim intRefCountChain As Integer = 0
    Dim intRefCount As Integer = 0
    Dim intProCount As Integer
    Dim intNumRows As Integer

    Try
      ' Check
      If tdlThis Is Nothing Then Return False

      ' Initializations
      intFrom = 1
      intUntil = 1
      intNumRows = tdlThis.Tables("Item").Rows.Count

      ' Walk the stages
      Do
        ' Collect the chains 
        arThis = tdlThis.Tables("Chain").Select("Len >= " & intFrom & " AND Len <= " & intUntil)
        ' Initialize counters
        intProCount = 0
        intNumPro = 0
        intNumRef = 0
        ' Walk chains
        For intC = 0 To arThis.Length - 1
          ' First summarize the length of all the chains
          intNumPro += arThis(intC)("Len")

          ' Determine what is a subject per chain
          intChainId = arThis(intC)("ChainId")
          ' Then all the non-traces in total
          intNumRef += tdlThis.Tables("Item").Select("ChainId=" & intChainId & " AND NPtype<>'Trace'").Length
          ' Per chain, the count of non-trace and "pronominal" that could refer back
          intProCount += tdlThis.Tables("Item").Select("ChainId=" & intChainId & " AND (NPtype='Pro' OR NPtype='PossPro' OR NPtype='ZeroSbj' OR NPtype='Dem')").Length
        Next intC

        ' Add chainsize row
        intRefCount += intProCount
        intSumSbj += intNumRef
        If Not AddStatRow(tdlThis, strFile, intColumn, intFrom, intUntil, strName, intProCount, intNumRef, "Interval") Then
          ' Return failure
          Return False
        End If

        ' Preparations for next round
        intRefCountChain += intNumPro
        intUntil *= intLogBase
        intFrom = intUntil \ intLogBase + 1
      Loop While intRefCountChain < tdlThis.Tables("Item").Rows.Count

      ' Add row for global chainsize
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, strName, intRefCount, intSumSbj, "Global") Then
        ' Return failure
        Return False
      End If
      ' Counted over the whole Item table and without ZeroSbj. The denominator is still the
      ' non-trace count summed over the intervals.
      intRefCount = tdlThis.Tables("Item").Select("NPtype='Pro' OR NPtype='PossPro' OR NPtype='Dem'").Length
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "NonZero" & strName, intRefCount, intSumSbj, "Global") Then
        ' Return failure
        Return False
      End If
      intRefCount = tdlThis.Tables("Item").Select("(NPtype='Pro' OR NPtype='PossPro' OR NPtype='Dem') AND GrRole='Subject'").Length
      ' Here the denominator is every non-trace subject in the table, not only those in walked
      ' chains.
      intSumSbj = tdlThis.Tables("Item").Select("NPtype<>'Trace' AND GrRole='Subject'").Length
      If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "NonZeroSbj" & strName, intRefCount, intSumSbj, "Global") Then
        ' Return failure
        Return False
      End If


      ' Return positive result
      Return True
    Catch ex As Exception
      ' Give error message
      HandleErr("modMain/ChainStatPro error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function



    Private Function ChainStatProDist(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String,
                                      strDistType As String) As Boolean
        'Purpose : Chain statistics based on Dist values; strDistType = 1 to 4
        Dim dtbChain() As DataRow
        ' Selects third-person singular pronouns, possessive pronouns, zero subjects and
        ' demonstratives by NPtype and PGN.
        Const cstrProSb = "(NPtype='Pro' OR NPtype='PossPro' OR NPtype='ZeroSbj' OR NPtype='Dem') AND (PGN='3s' OR PGN='3ms' OR PGN='3fs' OR PGN='3ns')"
        Dim intStep As Integer, intInt1 As Integer, intInt2 As Integer, intMax As Integer, intTotal As Integer
        Dim intSum As Integer, intCount As Integer
        Dim i As Integer, intCountItem As Integer, intCountChain As Integer, intResi As Integer

        Try
            If tdlThis Is Nothing Then Return False

            intInt1 = 1
            intInt2 = 1
            intCountItem = 0
            intCountChain = 0
            ' count the pronouns with a Dist value that refer to subjects
            dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & ">0 AND " & cstrProSb)
            intMax = dtbChain.Length
            Do
                dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & " >= " & intInt1 & " AND Dist" &
                                                         strDistType & " <= " & intInt2 & " AND " & cstrProSb, "Dist" &
                                                         strDistType & " ASC")
                intCountChain = dtbChain.Length
                intCountItem += intCountChain
                If Not AddStatRow(tdlThis, strFile, intColumn, intInt1, intInt2, strName & strDistType, intCountChain,
                                  intMax, "Interval") Then Return False
                ' Intervals grow geometrically. With intLogBase 2 they are [1,1], [2,2], [3,4],
                ' [5,8], [9,16]. With base 10 they are [1,1], [2,10], [11,100]. The Do loop runs
                ' at least once, so an empty selection still writes one row with count 0.
                intInt2 *= intLogBase
                intInt1 = intInt2 \ intLogBase + 1
            Loop Until intCountItem >= intMax
            ' find the biggest Dist value and its chain
            If intCountChain > 0 Then
                ' dtbChain still holds the last interval, sorted ascending, so its final row has
                ' the largest Dist overall. intMax is reused to carry that row's ChainId. This
                ' interval is never empty when any pronoun matched, because it is the one that
                ' brought intCountItem up to intMax.
                intResi = dtbChain(intCountChain - 1)("Dist" & strDistType)
                intMax = dtbChain(intCountChain - 1)("ChainId")
            Else
                intResi = 0
                intMax = 1
            End If
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, strName & strDistType, intResi, intMax, "Global") Then
                Return False
            End If
            ' get the avg Dist value of all pronouns referred to subjects
            dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & ">0 AND " & cstrProSb)
            ' Sum and count go to AddStatRow separately, so an empty selection passes 0 and 0 with
            ' no division here.
            intTotal = 0 : intMax = dtbChain.Length
            For i = 0 To dtbChain.Length - 1
                intTotal += dtbChain(i)("Dist" & strDistType)
            Next
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "Avg" & strName & strDistType, intTotal, intMax, "Global") Then _
                Return False
            ' get the avg Dist value of subject-referring pronouns
            dtbChain = tdlThis.Tables("Item").Select("Dist" & strDistType & ">0 AND " & cstrProSb & " AND GrRole='Subject'")
            intTotal = 0 : intMax = dtbChain.Length
            For i = 0 To dtbChain.Length - 1
                intTotal += dtbChain(i)("Dist" & strDistType)
            Next
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "AvgSbj" & strName & strDistType, intTotal, intMax, "Global") _
                Then Return False
            Return True
        Catch ex As Exception
            HandleErr("modMain/ChainStatProDist error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function DoChainSbjSwitch(ByRef tdlThis As DataSet, ByRef intCount As Integer) As Boolean
        'Purpose:   Count switches in subject function within chains
        Dim dtbChain() As DataRow, dtbItem() As DataRow
        Dim i As Integer, j As Integer, intChain As Integer

        Try
            If tdlThis Is Nothing Then Return False
            intCount = 0
            dtbChain = tdlThis.Tables("Chain").Select("Len > 1")
            For i = 0 To dtbChain.Length - 1
                intChain = dtbChain(i)("ChainId")
                ' Traces are dropped first, so a trace between two items neither breaks nor
                ' creates a switch. ItemId order decides which items are neighbours.
                dtbItem = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND NPtype <> 'Trace'", "ItemId ASC")
                For j = 1 To dtbItem.Length - 1
                    ' Only a step from subject to non-subject counts, not the step back. Roles
                    ' Subject, Object, Subject, Object give 2.
                    If dtbItem(j)(CAT_GR) <> "Subject" AndAlso dtbItem(j - 1)(CAT_GR) = "Subject" Then
                        intCount = intCount + 1
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            HandleErr("modMain/DoChainSbjSwitch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function DoProtSbjRatio(ByRef tdlThis As DataSet, ByRef intCount As Integer) As Boolean
        'Purpose:   Calculate prot / total ratio, switch / total ratio
        Const cstrPro = "(NPtype='Pro' OR NPtype='PossPro')"
        Dim dtbChain() As DataRow, dtbItem() As DataRow
        Dim i As Integer, j As Integer, intChain As Integer
        Dim intPro As Integer, intIsProt As Integer, intTotal As Integer, intSwitch As Integer
        Dim intFirstForestId As Integer, intLastForestId As Integer, intChainId As Integer
        Dim dblProt As Double, dblTot As Double
        Dim intProAll As Integer, intProSbj As Integer, intNmeSbj As Integer, intSbjZero As Integer

        Try
            If tdlThis Is Nothing Then Return False
            ' intCount returns the number of chains processed.
            intCount = 0 : dblProt = 0 : dblTot = 0
            ' look at each chain
            dtbChain = tdlThis.Tables("Chain").Select("NoTraceLen > 1")
            For i = 0 To dtbChain.Length - 1
                intChain = dtbChain(i)("ChainId")
                dtbItem = tdlThis.Tables("Item").Select("ChainId=" & intChain, "ItemId ASC")
                ' NoTraceLen > 1 is relied on to give at least one item row here. A chain without
                ' items throws and ends the method with False.
                intFirstForestId = dtbItem(0)("forestId")
                intLastForestId = dtbItem(dtbItem.Length - 1)("forestId")
                ' how many items of the chain are subjects
                intIsProt = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND GrRole='Subject'").Length
                ' total prot in between first and last occurance of chain, within each forest (=sum of separate chains)
                intTotal = tdlThis.Tables("Item").Select("forestId>=" & intLastForestId & " AND forestId<=" &
                                                         intFirstForestId & " AND GrRole='Subject'").Length
                dtbItem = tdlThis.Tables("Item").Select("forestId>=" & intLastForestId & " AND forestId<=" &
                                                        intFirstForestId & " AND GrRole='Subject'", "forestId ASC")
                ' Counts changes of ChainId between subjects taken in forestId order; ChainIds 5,
                ' 5, 7, 5 give 2. Subjects within one forest have no set order among themselves.
                intSwitch = 0
                If dtbItem.Length > 0 Then
                    intChainId = dtbItem(0)("ChainId")
                    For j = 1 To dtbItem.Length - 1
                        If intChainId <> dtbItem(j)("ChainId") Then
                            intChainId = dtbItem(j)("ChainId")
                            intSwitch += 1
                        End If
                    Next
                End If
                ' count number of pronouns and Proper Names and Zeros
                intProAll = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND " & cstrPro).Length
                ' ProAll counts Pro and PossPro in any role, while ProSbj counts only plain Pro
                ' subjects. SbjZero counts ZeroSbj regardless of GrRole.
                intProSbj = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND GrRole='Subject' AND NPtype='Pro'").Length
                intNmeSbj = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND GrRole='Subject' AND NPtype='Proper'").Length
                intSbjZero = tdlThis.Tables("Item").Select("ChainId=" & intChain & " AND NPtype='ZeroSbj'").Length
                ' Save values
                With dtbChain(i)
                    .Item("SbjIsProt") = intIsProt
                    .Item("SbjCount") = intTotal
                    .Item("SbjSwProtX") = intSwitch
                    .Item("ProAll") = intProAll
                    .Item("ProSbj") = intProSbj
                    .Item("NmeSbj") = intNmeSbj
                    .Item("SbjZero") = intSbjZero
                    ' back to averaging
                    dblProt += intIsProt : dblTot += intTotal
                    intCount += 1
                End With
            Next
            Return True
        Catch ex As Exception
            HandleErr("modMain/DoProtSbjRatio error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function DoSbjRefSwitch(ByRef tdlThis As DataSet, ByRef intCount As Integer, strDomain As String,
                                    ByRef intMaxId As Integer) As Boolean
        'Purpose:   Count switches in subject reference, only to forests in which subj pro occurs
        '           (strDomain = "chunk" / "forest" / "ipcls" / "ipmat" / "ipmat3" / "CountIpAll" / "CountIpMat" / "CountIpMat3")
        Dim dtbItem() As DataRow, strPGN As String
        Dim i As Integer, intCurrent As Integer, intChainId As Integer
        Dim colSeen As StringColl, intMaxCount As Integer = 0

        colSeen = New StringColl()
        Try
            If tdlThis Is Nothing Then Return False
            intCount = 0
            intCurrent = -1
            ' An unknown strDomain matches no case and returns True, with intCount 0 and intMaxId
            ' unchanged.
            Select Case strDomain
                Case "chunk"
                    ' find max ipnum value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPnum DESC")(0)("IPnum")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPnum=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            ' Only the first subject row of a unit is used when it holds several.
                            ' Units without a subject are skipped and do not reset intCurrent, so
                            ' each unit is compared with the previous one that had a subject.
                            ' intMaxId returns the highest id here.
                            intChainId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intChainId
                            ElseIf intCurrent <> intChainId Then
                                intCurrent = intChainId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                Case "forest"
                    ' find max forestId value
                    intMaxId = tdlThis.Tables("Item").Select("", "forestId DESC")(0)("forestId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("forestId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            intChainId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intChainId
                            ElseIf intCurrent <> intChainId Then
                                intCurrent = intChainId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                Case "ipcls"
                    ' find max IPclsId value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPclsId DESC")(0)("IPclsId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPclsId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            intMaxCount += 1
                            intChainId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intChainId
                            ElseIf intCurrent <> intChainId AndAlso intChainId >= 0 Then
                                intCurrent = intChainId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                    ' From here on intMaxId returns the number of units that had a subject, not
                    ' the highest id.
                    intMaxId = intMaxCount
                Case "ipmat"
                    ' find max IPmatId value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPmatId DESC")(0)("IPmatId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPmatId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            intMaxCount += 1
                            intChainId = dtbItem(0)("ChainId")
                            If intCurrent < 0 Then
                                intCurrent = intChainId
                            ElseIf intCurrent <> intChainId AndAlso intChainId >= 0 Then
                                intCurrent = intChainId ' switch
                                intCount = intCount + 1
                            End If
                        End If
                    Next
                    intMaxId = intMaxCount
                Case "ipmat3"
                    ' find max IPmatId value
                    intMaxId = tdlThis.Tables("Item").Select("", "IPmatId DESC")(0)("IPmatId")
                    For forestId = 1 To intMaxId
                        dtbItem = tdlThis.Tables("Item").Select("IPmatId=" & forestId & " AND GrRole='Subject'")
                        If dtbItem.Length > 0 Then
                            ' PGN comes from the parent Chain row. An item without one makes
                            ' GetParentRow return Nothing, and the method ends with False. Only
                            ' PGN values starting with "3" take part.
                            strPGN = dtbItem(0).GetParentRow("Chain_Item")("PGN").ToString
                            If strPGN <> "" AndAlso Left(strPGN, 1) = "3" Then
                                intMaxCount += 1
                                intChainId = dtbItem(0)("ChainId")
                                If intCurrent < 0 Then
                                    intCurrent = intChainId
                                ElseIf intCurrent <> intChainId AndAlso intChainId >= 0 Then
                                    intCurrent = intChainId ' switch
                                    intCount = intCount + 1
                                End If
                            End If
                        End If
                    Next
                    intMaxId = intMaxCount
                Case "CountIpAll"
                    dtbItem = tdlThis.Tables("Item").Select("GrRole='Subject'", "IPmatId DESC")
                    intMaxCount = dtbItem.Length
                    For i = 0 To dtbItem.Length - 1 ' each clause
                        intChainId = dtbItem(i)("ChainId")
                        If Not colSeen.Exists(intChainId) Then
                            ' Rows come sorted by IPmatId descending, so the flag lands on each
                            ' chain's first subject row in that order. intCount is the number of
                            ' distinct chains serving as subject; intMaxId is the number of
                            ' subject rows.
                            colSeen.Add(dtbItem(i)("ChainId"), "")
                            dtbItem(i)("SbjRefAll") = "True"
                        End If
                    Next
                    intCount = colSeen.Count()
                    intMaxId = intMaxCount
                Case "CountIpMat"
                    ' Keeps only clause labels beginning with IP-MAT.
                    dtbItem = tdlThis.Tables("Item").Select("GrRole='Subject' AND IPclsLb LIKE 'IP-MAT*'",
                                                            "IPmatId DESC")
                    intMaxCount = dtbItem.Length
                    For i = 0 To dtbItem.Length - 1 ' each clause
                        intChainId = dtbItem(i)("ChainId")
                        If Not colSeen.Exists(intChainId) Then
                            colSeen.Add(dtbItem(i)("ChainId"), "")
                            dtbItem(i)("SbjRefMat") = "True"
                        End If
                    Next
                    intCount = colSeen.Count()
                    intMaxId = intMaxCount
                Case "CountIpMat3"
                    dtbItem = tdlThis.Tables("Item").Select("GrRole='Subject' AND IPclsLb LIKE 'IP-MAT*'",
                                                            "IPmatId DESC")
                    intMaxCount = 0
                    For i = 0 To dtbItem.Length - 1 ' each clause
                        intChainId = dtbItem(i)("ChainId")
                        strPGN = dtbItem(i).GetParentRow("Chain_Item")("PGN").ToString
                        If strPGN <> "" AndAlso Left(strPGN, 1) = "3" Then
                            If Not colSeen.Exists(intChainId) Then
                                colSeen.Add(dtbItem(i)("ChainId"), "")
                                dtbItem(i)("SbjRefMat3") = "True"
                            End If
                            ' intMaxCount counts every qualifying subject row, repeats included,
                            ' while intCount counts each chain once.
                            intMaxCount += 1
                        End If
                    Next
                    intCount = colSeen.Count()
                    intMaxId = intMaxCount
            End Select
            Return True
        Catch ex As Exception
            HandleErr("modMain/DoSbjRefSwitch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function ChainStatFreq(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, strName As String,
                                   Optional bTraces As Boolean = True) As Boolean
        'Purpose:   Frequency statistics for a chain characteristic
        Dim dtbChain() As DataRow
        Dim intStep As Integer, intInt1 As Integer, intInt2 As Integer, intMax As Integer, intCount As Integer = 0

        Try
            If tdlThis Is Nothing Then Return False
            ' count chains of length <=1, <=2, <=4, ...
            intInt1 = 1
            intInt2 = 1
            If bTraces Then
                ' Every chain counts here, so each needs a Len of at least 1 for the loop to end.
                intMax = tdlThis.Tables("Chain").Rows.Count
            Else
                ' Chains with NoTraceLen 0 fall in no interval starting at 1, so they are left out
                ' of intMax. Counting them would keep the loop from ever reaching it.
                intMax = tdlThis.Tables("Chain").Select("NoTraceLen > 0").Length
            End If
            Do
                If bTraces Then
                    dtbChain = tdlThis.Tables("Chain").Select("Len >= " & intInt1 & " AND Len <= " & intInt2)
                Else
                    dtbChain =
                        tdlThis.Tables("Chain").Select("NoTraceLen >= " & intInt1 & " AND NoTraceLen <= " & intInt2)
                End If
                If Not AddStatRow(tdlThis, strFile, intColumn, intInt1, intInt2, strName, dtbChain.Length, intMax,
                                  "Interval") Then Return False
                intCount += dtbChain.Length
                intInt2 *= intLogBase
                intInt1 = intInt2 \ intLogBase + 1
            Loop Until intCount >= intMax
            Return True
        Catch ex As Exception
            HandleErr("modMain/ChainStatFreq error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function ShowOneChain(ByRef tdlThis As DataSet, intChainId As Integer, ByRef colThis As StringColl,
                                  ByRef colIndex As StringColl) As Boolean
        'Purpose:   Show one chain as an HTML table and add a link to it to colIndex
        Dim dtbChain() As DataRow, dtbItem() As DataRow, dtrItem As DataRow
        Dim i As Integer, intLen As Integer = 0, colList As StringColl = New StringColl, strNode As String = ""

        Try
            If tdlThis Is Nothing OrElse colThis Is Nothing Then Return False
            ' build a list of all the items in <chainid>
            colList.Add( _
                "<tr><td nowrap>Loc:</td><td nowrap>RefType</td><td nowrap>Syntax</td><td nowrap>NPtype</td><td nowrap>GrRole</td><td nowrap>Node</td></tr>", "")
            dtbItem = tdlThis.Tables("Item").Select("ChainId=" & intChainId)
            intLen = dtbItem.Length
            For i = 0 To intLen - 1
                dtrItem = dtbItem(i)
                strNode = dtrItem("Node")
                colList.Add( _
                    "<tr><td nowrap>" & dtrItem("Loc") & "</td>" & "<td nowrap>" & dtrItem("RefType") & "</td>" &
                    "<td nowrap>" & dtrItem("Syntax") & "</td>" & "<td nowrap>" & dtrItem(CAT_NPTYPE) & "</td>" &
                    "<td nowrap>" & dtrItem(CAT_GR) & "</td>" & "<td>" & strNode & "</td>", "")
                dtrItem = Nothing
                ' Every row but the last ends with a "points to..." cell. Rows follow the order
                ' Select returned, which is not sorted explicitly.
                If i < intLen - 1 Then
                    colList.Add("<td nowrap>points to...</td></tr>", "")
                Else
                    colList.Add("<td></td></tr>", "")
                End If
            Next
            colList.Add("</table>", "")
            ' Output order is heading, optional statistics, then the table. "<br><table>" opens it
            ' below, and colList already ends with "</table>".
            colThis.Add("<p><a name='" & GetAnchor(intChainId) & "'><b>" & "Antecedent chain #" & intChainId &
                        " </b></a> (len=" & intLen & ")", "")
            ' These Chain columns are filled by DoProtSbjRatio, which handles only chains with
            ' NoTraceLen > 1.
            If intLen > 1 Then
                dtbChain = tdlThis.Tables("Chain").Select("ChainId=" & intChainId)
                If dtbChain.Length > 0 Then colThis.Add(" ProtIsSbj=" & dtbChain(0)("SbjIsProt") & " ProtSbjSw=" &
                                                         dtbChain(0)("SbjSwProtX") & " NumSbj=" & dtbChain(0)("SbjCount") &
                                                         " ProAll=" & dtbChain(0)("ProAll") & " ProSbj=" &
                                                         dtbChain(0)("ProSbj") & " NmeSbj=" & dtbChain(0)("NmeSbj") &
                                                         " SbjZero=" & dtbChain(0)("SbjZero"), "")
            End If

            colThis.Add("<br><table>", "")
            colThis.Add(colList.Text, "")
            ' colIndex is keyed by chain length. strNode is the Node of the last listed item, or
            ' empty for a chain without items.
            colIndex.Add(intLen, "<a href='#" & GetAnchor(intChainId) & "'>" & intChainId & "</a> (" & strNode & ")")
            Return True
        Catch ex As Exception
            HandleErr("modMain/ShowOneChain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    Private Function GetAnchor(intNum As Integer) As String
        Try
            ' Pads to four digits: 7 gives "a0007", 12345 gives "a12345". Link and target both
            ' come from here, so they always match.
            Return "a" & Format(intNum, "0000")
        Catch ex As Exception
            HandleErr("modMain/GetAnchor error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function


    Public Function GetName(strQuestion As String, Optional strDefault As String = "") As String
        'Purpose:   Ask the name of something
        Dim frmThis As Cesax.frmGetName, strLine As String = ""

        Try
            ' My.Forms gives the default instance, so the same form is reused; Text and
            ' DefaultValue are reset on each call.
            frmThis = My.Forms.frmGetName
            frmThis.Text = strQuestion
            frmThis.DefaultValue = strDefault
            ' Any result other than OK returns an empty string, as does OK with only blanks.
            ' Callers cannot tell a cancel from an empty entry.
            Select Case frmThis.ShowDialog()
                Case Windows.Forms.DialogResult.OK : strLine = frmThis.ElementName
                Case Windows.Forms.DialogResult.Cancel : Return ""
            End Select
            frmThis = Nothing
            strLine = Trim(strLine)
            Return strLine
        Catch ex As Exception
            HandleErr("modMain/GetName error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    Public Function RefChainSave() As Boolean
        'Purpose:   Save a file with the table of chains.
        Dim strFile As String
        Try
            ' A Nothing string equals "" in this comparison, so an unset strCurrentFile also
            ' returns False.
            Select Case strCurrentFile
                Case "" : Return False
            End Select
            If tdlRefChain Is Nothing Then Return False
            ' find a file name
            strFile = Path.GetDirectoryName(strCurrentFile) & "\" & Path.GetFileNameWithoutExtension(strCurrentFile) &
                      "_Chains.xml"
            tdlRefChain.WriteXml(strFile)

            Status("Saved: " & strFile, -1)
            Return True
        Catch ex As Exception
            HandleErr("modMain/RefChainSave error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function



  Public Function GetRefChain(ByVal intChainId As Integer) As String
    ' ------------------------------------------------------------------
    ' Purpose:      Retrieve the referenced chain, sort by ItemId
    ' Parameters:   int index in RC
    ' Returns:      String with ItemId's
    ' Note:
    ' See also:     Tables RefChain in DataSet
    ' ------------------------------------------------------------------
    Dim strBack As String
    Dim dtdRel() As DataRow
    Dim XnThis As XmlNode, intTreeIdLast As Integer
    Dim intItem As Integer
    ' tdlReChain is defined in modMain
    Dim slThis As StringColl = New StringColl()

    ' Initialisations
    strBack = ""

    ' A negative intChainId, or a chain with no rows, ends with an empty string. An empty chain
    ' fails on the last-row index, and the Catch returns "".
    Try
      ' Investigate the current reference chain (tdlRefChain)
      If tdlRefChain Is Nothing Then Return ""

      ' Check whether there are selected items in RC
      If intChainId >= 0 Then
        ' Yes: select them by ChainId and sort them by ItemId
        dtdRel = tdlRefChain.Tables("Item").Select("ChainId=" & intChainId, "ItemId ASC")

        ' Retrieve the ROOT node on the last ItemId in the list
        intTreeIdLast = dtdRel(dtdRel.Length - 1).Item("eTreeid")

        ' A negative eTreeid means there is no tree node, so the ROOT line is left out.
        If intTreeIdLast >= 0 Then
          XnThis = IdToNode(intTreeIdLast)

          ' Make sure the ROOT node is explicitely shown
          slThis.Add("ROOT--[" & NodeText(GetRootNode(XnThis), False) & "]", "")
        End If

        ' Add every item in this chain to the list
        For intItem = 0 To dtdRel.Length - 1
          With dtdRel(intItem)
            slThis.Add(.Item("Loc") _
              & " [" & .Item("Syntax") _
              & " " & .Item("Node") _
              & "]", "")
          End With
        Next intItem

        ' Show the text
        strBack = slThis.Text
      End If

      ' Return this value
      Return strBack
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/GetRefChain error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' This only sets the once-only flag. It returns True unless an exception occurs.
  ''' </summary>
  Public Function InitXresult() As Boolean
    ' ------------------------------------------------------------------
    ' Purpose:      Initialise the Data set for XResult
    ' Parameters:   -
    ' Returns:      Success or not
    ' ------------------------------------------------------------------

    Try
      ' Do this only once
      If bInitXresult Then Return True

      ' Indicate this is finished
      bInitXresult = True

      ' Return positively
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/InitXresult error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function InitChart() As Boolean
    ' ------------------------------------------------------------------
    ' Purpose:      Initialise the constituents chart data
    ' Parameters:   -
    ' Returns:      Success or not
    ' ------------------------------------------------------------------

    Try
      ' The first call builds the DataSet from the schema. Later calls only empty its two tables,
      ' so the same DataSet object stays in use.
      If tdlChart Is Nothing Then
        If Not CreateDataSet("Chart.xsd", tdlChart) Then Return False
      Else
        ClearTable(tdlChart.Tables("Const"))
        ClearTable(tdlChart.Tables("Clause"))
      End If

      ' Return positively
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/InitChart error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function FindControl(ByRef ctlThis As Control, ByVal strName As String) As Control
    ' ------------------------------------------------------------------
    ' Purpose:      Try to find control having name strName in ctlThis
    ' Parameters:   ctlThis - a given control, strName - the name we look for
    ' Returns:      The control that we needed
    ' Note:         Use recursion to search through the control.Controls() array
    ' ------------------------------------------------------------------
    Try
      ' Check the current one first
      For Each ctlLook As Control In ctlThis.Controls
        ' Does it have the name we need?
        If strName = ctlLook.Name Then Return (ctlLook)

        ' If we haven't found it yet and ctlFind has children, look at them.
        If ctlThis.HasChildren Then
          ' The search is depth-first. A match inside an earlier child is returned before a later
          ' sibling is checked.
          Dim ctlFind As Control = FindControl(ctlLook, strName)
          ' FindControl will return something if it locates the control. 
          If Not ctlFind Is Nothing Then Return (ctlFind)
        End If
      Next
      ' Wasn't found
      Return Nothing
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/FindControl error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  Public Function XmlFileType(ByVal strFile As String) As String
    '------------------------------------------------------------------
    ' Purpose:   Get the first element after the <?xml> element
    ' Parameters: strFile - Name and path of the file
    ' Returns:      Name of the first element, or empty
    ' Created:      010617
    '------------------------------------------------------------------
    Dim strFirst As String, objThis As StreamReader
    Dim ipStart As Integer, ipEnd As Integer
    ' Get the document element of the sentence
    Try
      If Not File.Exists(strFile) Then
        ' A missing file gives the same empty result as a file without an element, apart from the
        ' log line.
        Logging("File not found: " & strFile, True)
        Return ""
      End If

      ' Get the first line of the file
      objThis = New StreamReader(strFile)
      strFirst = objThis.ReadLine
      ' Only one leading "<?xml" line is skipped. The element must start on the next line.
      If InStr(strFirst, "<?xml") > 0 Then strFirst = objThis.ReadLine
      objThis.Close()

      ' Get the string between "<" and ">"
      ipStart = InStr(strFirst, "<")
      ' An empty file makes ReadLine return Nothing. InStr then gives 0, so the result is empty.
      If ipStart = 0 Then Return ""
      ipEnd = InStr(strFirst, ">")
      If ipEnd = 0 Then Return ""
      ' For the line "<TEI>", ipStart = 1 and ipEnd = 5, so Mid(s, 2, 3) gives "TEI". The name
      ' ends at the first space, so "<TEI xmlns=...>" also gives "TEI".
      Return Split(Mid(strFirst, ipStart + 1, ipEnd - ipStart - 1), " ")(0)
    Catch ex As System.Exception
      ' Error in XMLFileType
      HandleErr("modMain/XmlFileType error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  Public Function TransLangCheck(ByRef bChanged As Boolean) As Boolean
    ' --------------------------------------------------------------------------------
    ' Purpose:      Make sure that the @lang attributes are correct
    ' Parameters:   -
    ' Returns:      Success or not
    ' Note:         Every sentence should have a <div> per allowed language
    ' --------------------------------------------------------------------------------
    Dim XnForest As XmlNode = Nothing
    Dim intI As Integer, intJ As Integer, strLang As String = ""
    ' "org" comes first, so the original layer is added before the re-analysis that uses the
    ' forest.
    Dim arLang() As String = {"org", "eng"}

    Try
      'Check input
      If pdxCurrentFile Is Nothing Then Status("TransLangCheck: first load a text", -1) : Return False
      If Not GetFirstForest(pdxCurrentFile, XnForest) Then Status("TransLangCheck: could not find <forest>", -1) : Return False

      ' Walk through all the languages
      For intI = 0 To arLang.Length - 1
        strLang = arLang(intI)
        ' Make sure the language is present
        If XnForest.SelectNodes("./child::div[@lang = '" & strLang & "']").Count = 0 Then
          ' The language is not there - we need to add it
          If Not AddTransLang(strLang, bChanged) Then Status("TransLangCheck: could not add language @" & strLang, -1) : Return False
        End If
        ' The original language is a special case: re-analyse the sentence and recalculate sentence
        If strLang = "org" Then
          ' Re-analysis runs on every call, even when the "org" layer already existed. With an
          ' empty pdxList the loop is skipped, so there is no division by zero.
          For intJ = 0 To pdxList.Count - 1
            ' Integer division gives whole percentages that end at exactly 100. With 4 sentences,
            ' intJ = 0 gives 25 and intJ = 3 gives 100.
            Dim intPerc As Integer = ((intJ + 1) * 100) \ pdxList.Count
            Status("Re-analyzing " & intPerc & "%", intPerc)
            ' bChanged is only ever set to True here, never reset, so the caller must start it at
            ' False.
            If eTreeSentence(pdxList(intJ), XnForest, True, False, True) Then bChanged = True
          Next intJ
        End If
      Next intI

      ' Appreciate the efforts
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/TransLangCheck error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function TransLangInit(ByRef cboThis As System.Windows.Forms.ComboBox) As Boolean
    ' --------------------------------------------------------------------------------
    ' Purpose:      Initialize the combobox [cboThis]
    ' Parameters:   cboThis - combobox to initialize
    ' Returns:      Success or not
    ' --------------------------------------------------------------------------------
    Dim XnForest As XmlNode = Nothing, xnlThis As XmlNodeList
    Dim intI As Integer, intEngIndex As Integer

    Try
      'Check input
      If pdxCurrentFile Is Nothing Then Status("TransLangInit: first load a text", -1) : Return False
      If Not GetFirstForest(pdxCurrentFile, XnForest) Then Status("TransLangInit: could not find <forest>", -1) : Return False

      ' Walk through all the DIV elements with @lang except 'org'
      xnlThis = XnForest.SelectNodes("./child::div[@lang != 'org']")

      ' Initialise the combobox
      With cboThis
        .Items.Clear()
        intEngIndex = 0
        For intI = 0 To xnlThis.Count - 1
          .Items.Add(xnlThis(intI).Attributes("lang").Value)
          ' Is this English?
          If xnlThis(intI).Attributes("lang").Value = "eng" Then intEngIndex = intI
        Next intI
        ' Set the right index
        If .Items.Count > 0 Then .SelectedIndex = intEngIndex
      End With

      ' Return positively
      Return True
    Catch ex As Exception
      ' Show the error
      HandleErr("modMain/TransLangInit error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   eTreeSentence
  ' Goal:   Re-derive the sentence of the forest from its trees: the texts of its eLeaf
  '           elements in order, separated by spaces, leaving out the empty ones (Type Star
  '           or Zero) and those below a CODE node.
  '           [bDoOrg]: the sentence becomes the seg of the org layer
  '           [bDoEng]: an empty seg of the eng layer gets the sentence (in letters)
  '           [bAdapt]: each eTree gets the @from/@to positions (1-based, within the
  '             sentence) of its first and last character; one without words loses them
  '           [ndxTarget] is the node the caller works from; the sentence is made from
  '           [ndxForest] alone.
  '         Returns True when the forest has changed
  ' ------------------------------------------------------------------------------------
  Public Function eTreeSentence(ByRef ndxForest As XmlNode, ByRef ndxTarget As XmlNode, ByVal bDoOrg As Boolean, ByVal bDoEng As Boolean, ByVal bAdapt As Boolean) As Boolean
    Dim colPos As New Dictionary(Of XmlNode, Integer) ' Start (1-based) of each word leaf
    Dim strSent As String = ""  ' The sentence
    Dim strText As String       ' Text of one leaf
    Dim bChanged As Boolean = False
    Dim intFrom As Integer
    Dim intTo As Integer
    Dim ndxSeg As XmlNode

    Try
      If (ndxForest Is Nothing) Then Return False
      For Each ndxLeaf As XmlNode In ndxForest.SelectNodes("./descendant::eLeaf")
        strText = GetAttrValue(ndxLeaf, "Text")
        If (strText = "") OrElse DoLike(GetAttrValue(ndxLeaf, "Type"), "Star|Zero") OrElse
           (ndxLeaf.SelectSingleNode("./ancestor::eTree[@Label='CODE']") IsNot Nothing) Then Continue For
        If (strSent <> "") Then strSent &= " "
        colPos(ndxLeaf) = strSent.Length + 1
        strSent &= strText
      Next
      SetXmlDocument(ndxForest.OwnerDocument, "")
      ' The layers
      If (bDoOrg) Then
        ndxSeg = ndxForest.SelectSingleNode("./div[@lang='org']/seg")
        If (ndxSeg Is Nothing) Then
          AddXmlChild(ndxForest, "div", "lang", "org", "attribute", "seg", strSent, "child")
          bChanged = True
        ElseIf (ndxSeg.InnerText <> strSent) Then
          ndxSeg.InnerText = strSent
          bChanged = True
        End If
      End If
      If (bDoEng) Then
        ndxSeg = ndxForest.SelectSingleNode("./div[@lang='eng']/seg")
        If (ndxSeg Is Nothing) Then
          AddXmlChild(ndxForest, "div", "lang", "eng", "attribute", "seg", VernToEnglish(strSent), "child")
          bChanged = True
        ElseIf (ndxSeg.InnerText = "") AndAlso (strSent <> "") Then
          ndxSeg.InnerText = VernToEnglish(strSent)
          bChanged = True
        End If
      End If
      ' The positions of the constituents
      If (bAdapt) Then
        For Each ndxTree As XmlNode In ndxForest.SelectNodes("./descendant::eTree")
          intFrom = 0 : intTo = 0
          For Each ndxLeaf As XmlNode In ndxTree.SelectNodes("./descendant::eLeaf")
            If (colPos.ContainsKey(ndxLeaf)) Then
              If (intFrom = 0) Then intFrom = colPos(ndxLeaf)
              intTo = colPos(ndxLeaf) + GetAttrValue(ndxLeaf, "Text").Length - 1
            End If
          Next
          If (intFrom = 0) Then
            If (ndxTree.Attributes("from") IsNot Nothing) Then ndxTree.Attributes.RemoveNamedItem("from") : bChanged = True
            If (ndxTree.Attributes("to") IsNot Nothing) Then ndxTree.Attributes.RemoveNamedItem("to") : bChanged = True
          ElseIf (GetAttrValue(ndxTree, "from") <> CStr(intFrom)) OrElse (GetAttrValue(ndxTree, "to") <> CStr(intTo)) Then
            AddXmlAttribute(ndxForest.OwnerDocument, ndxTree, "from", intFrom)
            AddXmlAttribute(ndxForest.OwnerDocument, ndxTree, "to", intTo)
            bChanged = True
          End If
        Next
      End If
      Return bChanged
    Catch ex As Exception
      HandleErr("modMain/eTreeSentence error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   TravEtreeBack
  ' Goal:   Add the chains that start in forest [nodThis] to the chain dataset [tdlThis].
  '           Its eTrees with a coreference status (RefType), last to first, that are not in
  '           an earlier chain yet ([colNodes]) each start chain number intChainNum + 1. The
  '           chain follows the identity links (Identity, CrossSpeech) back to the antecedent
  '           and stops after a node with another kind of link, or before a node that is in
  '           an earlier chain already (RootEtreeId still gives the root of the whole chain).
  '           Every item gets the chain number as ChainId in its coref features, and
  '           bNeedSaving is set when that changes the text.
  ' ------------------------------------------------------------------------------------
  Public Function TravEtreeBack(ByRef nodThis As XmlNode, ByRef colNodes As NodeColl, ByRef tdlThis As DataSet) As Boolean
    Dim ndxList As XmlNodeList  ' The eTrees of this forest with a coreference status
    Dim ndxItem As XmlNode      ' The item of the chain that is being added
    Dim ndxIp As XmlNode        ' Its clause
    Dim dtrChain As DataRow     ' The new chain
    Dim dtrItem As DataRow = Nothing  ' One item of it
    Dim tblChainList As DataTable
    Dim intI As Integer
    Dim intItemId As Integer
    Dim intLen As Integer       ' Number of items in the chain
    Dim intNoTrace As Integer   ' Number of items that are no trace
    Dim strAnim As String       ' Animacy of the chain

    Try
      If (nodThis Is Nothing) OrElse (colNodes Is Nothing) OrElse (tdlThis Is Nothing) Then Return False
      tblChainList = tdlThis.Tables("ChainList")
      ndxList = nodThis.SelectNodes(".//eTree[fs[@type='coref']/f[@name='RefType']]")
      For intI = ndxList.Count - 1 To 0 Step -1
        ndxItem = ndxList(intI)
        If (Not colNodes.Exists(ndxItem)) Then
          ' A new chain, below the chain list that RefListXML made last
          intChainNum += 1
          dtrChain = tdlThis.Tables("Chain").NewRow
          dtrChain.Item("ChainId") = intChainNum
          dtrChain.SetParentRow(tblChainList.Rows(tblChainList.Rows.Count - 1))
          tdlThis.Tables("Chain").Rows.Add(dtrChain)
          dtrChain.Item("RootEtreeId") = CInt(GetRootNode(ndxItem).Attributes("Id").Value)
          intLen = 0 : intNoTrace = 0 : strAnim = "-"
          Do While (ndxItem IsNot Nothing) AndAlso (Not colNodes.Exists(ndxItem))
            colNodes.AddUnique(ndxItem)
            ndxIp = GetIpAncestor(ndxItem)
            If (Not CreateNewRow(tdlThis, "Item", "ItemId", intItemId, dtrItem)) Then Return False
            With dtrItem
              .SetParentRow(dtrChain)
              .Item("ChainId") = intChainNum
              .Item("eTreeId") = CInt(ndxItem.Attributes("Id").Value)
              ' The clauses are counted anew at the first item of a run
              .Item("IPnum") = ChainIpNum(ndxItem, (intChainNum = 1) AndAlso (intLen = 0))
              If (ndxIp IsNot Nothing) Then
                .Item("IPclsId") = CInt(ndxIp.Attributes("Id").Value)
                .Item("IPclsLb") = GetAttrValue(ndxIp, "Label")
              End If
              ndxIp = ndxItem.SelectSingleNode("./ancestor::eTree[starts-with(@Label,'IP-MAT')][1]")
              If (ndxIp IsNot Nothing) Then .Item("IPmatId") = CInt(ndxIp.Attributes("Id").Value)
              .Item("forestId") = CInt(GetAttrValue(ndxItem.SelectSingleNode("./ancestor::forest[1]"), "forestId"))
              .Item("Syntax") = GetAttrValue(ndxItem, "Label")
              .Item("PGN") = GetFeature(ndxItem, CAT_NP, "PGN")
              .Item(CAT_NPTYPE) = GetFeature(ndxItem, CAT_NP, CAT_NPTYPE)
              .Item(CAT_GR) = GetFeature(ndxItem, CAT_NP, CAT_GR)
              .Item("RefType") = CorefAttr(ndxItem, "RefType")
              .Item("Loc") = GetLocation(ndxItem)
              .Item("Node") = VernToEnglish(NodeText(ndxItem, False))
              intLen += 1
              If (.Item(CAT_NPTYPE) <> "Trace") Then intNoTrace += 1
            End With
            ' The animacy of the first item that has one is the chain's
            If (strAnim = "-") AndAlso (DoLike(GetFeature(ndxItem, CAT_NP, "anim"), "a|i")) Then strAnim = GetFeature(ndxItem, CAT_NP, "anim")
            ' The text keeps the chain number of its items
            If (CorefAttr(ndxItem, "ChainId") <> CStr(intChainNum)) Then
              If (Not AddFeature(pdxCurrentFile, ndxItem, "coref", "ChainId", CStr(intChainNum))) Then Return False
              bNeedSaving = True
            End If
            ' Only an identity link goes on to the same referent
            If (Not DoLike(CorefAttr(ndxItem, "RefType"), strRefIdentity & "|" & strRefCross)) Then Exit Do
            ndxItem = CorefDst(ndxItem)
          Loop
          dtrChain.Item("Len") = intLen
          dtrChain.Item("NoTraceLen") = intNoTrace
          dtrChain.Item(CAT_ANIM) = strAnim
        End If
      Next intI
      Return True
    Catch ex As Exception
      HandleErr("modMain/TravEtreeBack error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private loc_pdxIpNum As XmlDocument = Nothing  ' The text whose clauses ChainIpNum counted
  Private loc_dicIpNum As Dictionary(Of XmlNode, Integer) = Nothing ' The number of each of its clauses

  ' ------------------------------------------------------------------------------------
  ' Name:   ChainIpNum
  ' Goal:   The number of the clause of [ndxThis] (its nearest IP ancestor) among all the
  '           clauses (eTrees labelled IP*) of its text, counted from 1 in the order of the
  '           text; 0 without a clause. With [bRenew] the clauses are counted anew.
  ' ------------------------------------------------------------------------------------
  Private Function ChainIpNum(ByRef ndxThis As XmlNode, ByVal bRenew As Boolean) As Integer
    Dim ndxIp As XmlNode = GetIpAncestor(ndxThis)
    Dim intNum As Integer

    If (bRenew) OrElse (loc_pdxIpNum IsNot ndxThis.OwnerDocument) OrElse
       ((ndxIp IsNot Nothing) AndAlso (Not loc_dicIpNum.ContainsKey(ndxIp))) Then
      loc_pdxIpNum = ndxThis.OwnerDocument
      loc_dicIpNum = New Dictionary(Of XmlNode, Integer)
      For Each ndxClause As XmlNode In loc_pdxIpNum.SelectNodes("//eTree[starts-with(@Label,'IP')]")
        intNum += 1
        loc_dicIpNum(ndxClause) = intNum
      Next
    End If
    If (ndxIp Is Nothing) OrElse (Not loc_dicIpNum.ContainsKey(ndxIp)) Then Return 0
    Return loc_dicIpNum(ndxIp)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetRootNode
  ' Goal:   The root of the chain of [ndxThis]: the first mention of its referent, reached
  '           by following the identity links (Identity, CrossSpeech) back
  ' ------------------------------------------------------------------------------------
  Public Function GetRootNode(ByRef ndxThis As XmlNode) As XmlNode
    Dim ndxRoot As XmlNode = ndxThis
    Dim ndxNext As XmlNode
    Dim colSeen As New NodeColl   ' Guards against a circle of links

    Try
      If (ndxThis Is Nothing) Then Return Nothing
      Do While DoLike(CorefAttr(ndxRoot, "RefType"), strRefIdentity & "|" & strRefCross)
        colSeen.AddUnique(ndxRoot)
        ndxNext = CorefDst(ndxRoot)
        If (ndxNext Is Nothing) OrElse (colSeen.Exists(ndxNext)) Then Exit Do
        ndxRoot = ndxNext
      Loop
      Return ndxRoot
    Catch ex As Exception
      HandleErr("modMain/GetRootNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetIpAncestor
  ' Goal:   The nearest clause (eTree labelled IP*) above the node, or Nothing
  ' ------------------------------------------------------------------------------------
  Public Function GetIpAncestor(ByRef ndxThis As XmlNode) As XmlNode
    If (ndxThis Is Nothing) Then Return Nothing
    Return ndxThis.SelectSingleNode("./ancestor::eTree[starts-with(@Label,'IP')][1]")
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SplitAgree
  ' Goal:   Split an agreement value such as "3ms" into person ("3"), gender ("m", which may
  '           be more letters) and number ("s"); a part that is not there is "unknown", and
  '           "unknown" or "empty" as a whole gives that value for all three parts
  ' ------------------------------------------------------------------------------------
  Public Function SplitAgree(ByVal strPGN As String, ByRef strPerson As String, ByRef strGender As String, ByRef strNumber As String) As Boolean
    Try
      strPGN = Trim(strPGN)
      If (strPGN = "") OrElse (strPGN = "unknown") OrElse (strPGN = "empty") Then
        strPerson = If(strPGN = "empty", "empty", "unknown")
        strGender = strPerson
        strNumber = strPerson
        Return True
      End If
      strPerson = "unknown"
      strNumber = "unknown"
      If (Left(strPGN, 1) Like "[123]") Then strPerson = Left(strPGN, 1) : strPGN = Mid(strPGN, 2)
      If (Right(strPGN, 1) Like "[sp]") Then strNumber = Right(strPGN, 1) : strPGN = Left(strPGN, Len(strPGN) - 1)
      strGender = If(strPGN = "", "unknown", strPGN)
      Return True
    Catch ex As Exception
      HandleErr("modMain/SplitAgree error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddHistory
  ' Goal:   Add who changed the node, and when, to the History feature of its feature set
  '           [strCat] (e.g. coref); entries are separated by "|"
  ' ------------------------------------------------------------------------------------
  Public Function AddHistory(ByRef ndxThis As XmlNode, ByVal strCat As String, ByVal strWho As String) As Boolean
    Dim strHistory As String

    If (ndxThis Is Nothing) Then Return False
    strHistory = GetFeature(ndxThis, strCat, "History")
    AddSemiStack(strHistory, strWho & " " & Format(Now, "s"), False, "|")
    Return AddFeature(ndxThis.OwnerDocument, ndxThis, strCat, "History", strHistory)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   HasPeriod
  ' Goal:   The period of text [strFile] from the period definitions: the PeriodFile row of
  '           its file title. With [bAsk] the user is asked when there is none
  '           (AskUserPeriod, which stores the answer).
  ' ------------------------------------------------------------------------------------
  Public Function HasPeriod(ByVal strFile As String, ByRef strPeriod As String, ByVal bAsk As Boolean) As Boolean
    Dim dtrFound() As DataRow

    Try
      If (strFile = "") OrElse (tdlPeriods Is Nothing) Then Return False
      dtrFound = tdlPeriods.Tables("PeriodFile").Select("Name='" & LCase(Path.GetFileNameWithoutExtension(strFile)).Replace("'", "''") & "'")
      If (dtrFound.Length > 0) Then
        dtrFound = tdlPeriods.Tables("Period").Select("PeriodId=" & dtrFound(0).Item("PeriodId"))
        If (dtrFound.Length > 0) Then
          strPeriod = dtrFound(0).Item("Name").ToString
          Return True
        End If
      End If
      If (bAsk) Then Return AskUserPeriod(strFile, strPeriod)
      Return False
    Catch ex As Exception
      HandleErr("modMain/HasPeriod error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetFileSubType
  ' Goal:   The period of a text from its contents: the period of the PeriodFile row whose
  '           Search is the TextId of its forests, or ""
  ' ------------------------------------------------------------------------------------
  Public Function GetFileSubType(ByRef pdxThis As XmlDocument) As String
    Dim dtrFound() As DataRow
    Dim strTextId As String

    Try
      If (pdxThis Is Nothing) OrElse (tdlPeriods Is Nothing) Then Return ""
      strTextId = GetAttrValue(pdxThis.SelectSingleNode("//forest[string-length(@TextId)>0]"), "TextId")
      If (strTextId = "") Then Return ""
      dtrFound = tdlPeriods.Tables("PeriodFile").Select("Search='" & strTextId.Replace("'", "''") & "'")
      If (dtrFound.Length = 0) Then Return ""
      dtrFound = tdlPeriods.Tables("Period").Select("PeriodId=" & dtrFound(0).Item("PeriodId"))
      If (dtrFound.Length = 0) Then Return ""
      Return dtrFound(0).Item("Name").ToString
    Catch ex As Exception
      HandleErr("modMain/GetFileSubType error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ----------- Labels of the head word of an NP (DoLike), for GetNPhead ---------------------
  Private Const HEAD_NOUN As String = "N|NS|NPR|NPRS|NR|NRS|N$|NS$|NPR$|NPRS$|NR$|NRS$|N^*|NS^*|NR^*|NRS^*|NPR^*|NPRS^*"
  Private Const HEAD_OTHER As String = "PRO|PRO$|PRO+N|PRO^*|PRO$^*|MAN|MAN^*|ONE|ONE^*|ONES|OTHER|OTHER^*|OTHERS|" &
    "Q|Q^*|QS|QR|NUM|NUM^*|ADJ|ADJ^*|ADJS|ADJR|D|D^*|WPRO|WPRO^*|WD|WD^*|EX"

  ' ----------- Clause numbers of the eTrees of a text, for GetIpNumber ---------------------
  Private loc_pdxClauseNum As XmlDocument = Nothing
  Private loc_strClauseTypes As String = ""
  Private loc_dicClauseNum As Dictionary(Of XmlNode, Integer) = Nothing

  ' ------------------------------------------------------------------------------------
  ' Name:   GetParentNode
  ' Goal:   The nearest eTree above the node whose label matches [strPattern] (DoLike), or
  '           Nothing when the forest, or a label matching [strStop] (when not ""), comes first
  ' ------------------------------------------------------------------------------------
  Public Function GetParentNode(ByRef ndxThis As XmlNode, ByVal strPattern As String, ByVal strStop As String) As XmlNode
    Dim ndxParent As XmlNode
    Dim strLabel As String

    Try
      If (ndxThis Is Nothing) Then Return Nothing
      ndxParent = ndxThis.ParentNode
      Do While (ndxParent IsNot Nothing) AndAlso (ndxParent.Name = "eTree")
        strLabel = GetAttrValue(ndxParent, "Label")
        If (DoLike(strLabel, strPattern)) Then Return ndxParent
        If (strStop <> "") AndAlso (DoLike(strLabel, strStop)) Then Return Nothing
        ndxParent = ndxParent.ParentNode
      Loop
      Return Nothing
    Catch ex As Exception
      HandleErr("modMain/GetParentNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetHeadNoun
  ' Goal:   The word that heads the NP (see GetNPhead) in [strHead]; False when the NP has
  '           no head or its head has no vernacular word (an empty element)
  ' ------------------------------------------------------------------------------------
  Public Function GetHeadNoun(ByRef ndxThis As XmlNode, ByRef strHead As String) As Boolean
    Dim ndxLeaf As XmlNode

    Try
      ndxLeaf = GetHeadNounNode(ndxThis)
      If (ndxLeaf Is Nothing) Then Return False
      ndxLeaf = ndxLeaf.SelectSingleNode("./descendant-or-self::eLeaf[@Type='Vern'][1]")
      If (ndxLeaf Is Nothing) Then Return False
      strHead = GetAttrValue(ndxLeaf, "Text")
      Return (strHead <> "")
    Catch ex As Exception
      HandleErr("modMain/GetHeadNoun error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetHeadNounNode
  ' Goal:   The node that heads the NP, looking into its first NP child where needed (see
  '           GetNPhead), or Nothing
  ' ------------------------------------------------------------------------------------
  Public Function GetHeadNounNode(ByRef ndxThis As XmlNode) As XmlNode
    Dim ndxHead As XmlNode = Nothing

    If (GetNPhead(ndxThis, ndxHead, True)) Then Return ndxHead
    Return Nothing
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetNPhead
  ' Goal:   The head of the NP in [ndxHead]: its last noun child, else its first pronoun or
  '           other nominal word child, else (with [bDeep]) the head of its first NP child.
  '           A node without eTree children (a word, or an NP of an empty element) is its own
  '           head. False when there is no head.
  ' ------------------------------------------------------------------------------------
  Public Function GetNPhead(ByRef ndxThis As XmlNode, ByRef ndxHead As XmlNode, ByVal bDeep As Boolean) As Boolean
    Dim ndxOther As XmlNode = Nothing
    Dim ndxNP As XmlNode = Nothing
    Dim strLabel As String

    Try
      ndxHead = Nothing
      If (ndxThis Is Nothing) Then Return False
      If (ndxThis.SelectSingleNode("./eTree") Is Nothing) Then ndxHead = ndxThis : Return True
      For Each ndxChild As XmlNode In ndxThis.SelectNodes("./eTree")
        strLabel = GetAttrValue(ndxChild, "Label")
        If (DoLike(strLabel, HEAD_NOUN)) Then
          ' The last noun heads the NP ("the king's son", "the White House")
          ndxHead = ndxChild
        ElseIf (ndxOther Is Nothing) AndAlso (DoLike(strLabel, HEAD_OTHER)) Then
          ndxOther = ndxChild
        ElseIf (ndxNP Is Nothing) AndAlso (DoLike(strLabel, "NP|NP-*")) Then
          ndxNP = ndxChild
        End If
      Next
      If (ndxHead Is Nothing) Then ndxHead = ndxOther
      If (ndxHead Is Nothing) AndAlso (bDeep) AndAlso (ndxNP IsNot Nothing) Then Return GetNPhead(ndxNP, ndxHead, True)
      Return (ndxHead IsNot Nothing)
    Catch ex As Exception
      HandleErr("modMain/GetNPhead error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   SomeChild
  ' Goal:   The first eTree child of the node whose label matches [strPattern] (DoLike), in
  '           [ndxChild] (Nothing when there is none)
  ' ------------------------------------------------------------------------------------
  Public Function SomeChild(ByRef ndxThis As XmlNode, ByVal strPattern As String, ByRef ndxChild As XmlNode) As Boolean
    Try
      ndxChild = Nothing
      If (ndxThis Is Nothing) Then Return False
      For Each ndxItem As XmlNode In ndxThis.SelectNodes("./eTree")
        If (DoLike(GetAttrValue(ndxItem, "Label"), strPattern)) Then ndxChild = ndxItem : Return True
      Next
      Return False
    Catch ex As Exception
      HandleErr("modMain/SomeChild error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   HasSister
  ' Goal:   Whether an eTree beside the node (before or after it) has a label matching
  '           [strPattern]
  ' ------------------------------------------------------------------------------------
  Public Function HasSister(ByRef ndxThis As XmlNode, ByVal strPattern As String) As Boolean
    Dim ndxSister As XmlNode = Nothing

    Return GetSister(ndxThis, strPattern, ndxSister)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetSister
  ' Goal:   The first eTree beside the node (in text order) whose label matches [strPattern],
  '           in [ndxSister]
  ' ------------------------------------------------------------------------------------
  Public Function GetSister(ByRef ndxThis As XmlNode, ByVal strPattern As String, ByRef ndxSister As XmlNode) As Boolean
    Try
      ndxSister = Nothing
      If (ndxThis Is Nothing) OrElse (ndxThis.ParentNode Is Nothing) Then Return False
      For Each ndxItem As XmlNode In ndxThis.ParentNode.SelectNodes("./eTree")
        If (ndxItem IsNot ndxThis) AndAlso (DoLike(GetAttrValue(ndxItem, "Label"), strPattern)) Then
          ndxSister = ndxItem
          Return True
        End If
      Next
      Return False
    Catch ex As Exception
      HandleErr("modMain/GetSister error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetClauseMood
  ' Goal:   How the clause is marked: the function in its label (IP-MAT gives MAT, IP-IMP
  '           IMP, IP-INF INF), and for a subordinate clause the function of the CP above it
  '           (REL, ADV, THT, QUE, FRL...); "" when the label has none
  ' ------------------------------------------------------------------------------------
  Public Function GetClauseMood(ByRef ndxIP As XmlNode) As String
    Dim strMood As String

    Try
      If (ndxIP Is Nothing) Then Return ""
      strMood = LabelCategory(ndxIP, "function")
      If (strMood = "SUB") AndAlso (ndxIP.ParentNode IsNot Nothing) AndAlso
         (GetAttrValue(ndxIP.ParentNode, "Label") Like "CP-*") Then
        strMood = LabelCategory(ndxIP.ParentNode, "function")
      End If
      Return If(strMood = "-", "", strMood)
    Catch ex As Exception
      HandleErr("modMain/GetClauseMood error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetIpNumber
  ' Goal:   The number of the clause the node is in, counted through the text: [intNum] is
  '           how many clauses (eTrees of modAuto.strIPtypes) begin at or before the node.
  '           The numbers of all eTrees are counted at once, and again for another text,
  '           another clause pattern or a node that was not there yet.
  ' ------------------------------------------------------------------------------------
  Public Function GetIpNumber(ByRef ndxThis As XmlNode, ByRef intNum As Integer) As Boolean
    Dim intCount As Integer = 0

    Try
      intNum = -1
      If (ndxThis Is Nothing) OrElse (ndxThis.OwnerDocument Is Nothing) Then Return False
      If (loc_dicClauseNum Is Nothing) OrElse (loc_pdxClauseNum IsNot ndxThis.OwnerDocument) OrElse
         (loc_strClauseTypes <> modAuto.strIPtypes) OrElse (Not loc_dicClauseNum.ContainsKey(ndxThis)) Then
        loc_dicClauseNum = New Dictionary(Of XmlNode, Integer)
        For Each ndxNode As XmlNode In ndxThis.OwnerDocument.SelectNodes("//eTree")
          If (DoLike(GetAttrValue(ndxNode, "Label"), modAuto.strIPtypes)) Then intCount += 1
          loc_dicClauseNum(ndxNode) = intCount
        Next
        loc_pdxClauseNum = ndxThis.OwnerDocument
        loc_strClauseTypes = modAuto.strIPtypes
      End If
      If (Not loc_dicClauseNum.ContainsKey(ndxThis)) Then Return False
      intNum = loc_dicClauseNum(ndxThis)
      Return True
    Catch ex As Exception
      HandleErr("modMain/GetIpNumber error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetIpPosition
  ' Goal:   Where the node stands in its clause (modAuto.strIPtypes): the place (1, 2, ...)
  '           among the clause's eTree children of the child that holds the node; "0" when
  '           the node is in no clause
  ' ------------------------------------------------------------------------------------
  Public Function GetIpPosition(ByRef ndxThis As XmlNode) As String
    Dim ndxIP As XmlNode
    Dim ndxChild As XmlNode

    Try
      ndxIP = GetParentNode(ndxThis, modAuto.strIPtypes, "")
      If (ndxIP Is Nothing) Then Return "0"
      ndxChild = ndxThis
      Do While (ndxChild.ParentNode IsNot ndxIP)
        ndxChild = ndxChild.ParentNode
      Loop
      Return CStr(ndxChild.SelectNodes("./preceding-sibling::eTree").Count + 1)
    Catch ex As Exception
      HandleErr("modMain/GetIpPosition error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return "0"
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetFirstWord
  ' Goal:   The first vernacular word below the node, or ""
  ' ------------------------------------------------------------------------------------
  Public Function GetFirstWord(ByRef ndxThis As XmlNode) As String
    If (ndxThis Is Nothing) Then Return ""
    Return GetAttrValue(ndxThis.SelectSingleNode("./descendant-or-self::eLeaf[@Type='Vern'][1]"), "Text")
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   IsSpeechIp
  ' Goal:   Whether the node is, or is inside, a clause of direct speech (a label with -SPE,
  '           such as IP-MAT-SPE)
  ' ------------------------------------------------------------------------------------
  Public Function IsSpeechIp(ByRef ndxThis As XmlNode) As Boolean
    If (ndxThis Is Nothing) Then Return False
    Return (ndxThis.SelectSingleNode("./ancestor-or-self::eTree[contains(@Label, '-SPE')]") IsNot Nothing)
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetLocation
  ' Goal:   The Location of the forest that holds the node
  ' ------------------------------------------------------------------------------------
  Public Function GetLocation(ByRef ndxThis As XmlNode) As String
    If (ndxThis Is Nothing) Then Return ""
    Return GetAttrValue(ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]"), "Location")
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   LabelCategory
  ' Goal:   A part of the node's label: with [strKind] "phrase" its main part (NP of
  '           NP-SBJ-1), with "function" its function (SBJ of NP-SBJ-1, "-" when it has none)
  ' ------------------------------------------------------------------------------------
  Public Function LabelCategory(ByRef ndxThis As XmlNode, ByVal strKind As String) As String
    Dim arPart() As String
    Dim strPart As String

    Try
      arPart = Split(GetAttrValue(ndxThis, "Label"), "-")
      If (strKind = "phrase") Then Return Labelmain(arPart(0))
      For intI As Integer = 1 To arPart.Length - 1
        strPart = Split(arPart(intI), "=")(0)
        If (strPart <> "") AndAlso (Not IsNumeric(strPart)) Then Return strPart
      Next intI
      Return "-"
    Catch ex As Exception
      HandleErr("modMain/LabelCategory error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return "-"
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetResultsDbaseFeatures
  ' Goal:   Put the [strAttr] values of the <Feature> children of the <Result> [ndxRes] in
  '           [arPreds], in the order of the feature names in the ";"-list [strPreds]. An
  '           empty [strPreds] gets the names of this Result's features, so that the next
  '           Results give their values in the same columns; a feature a Result lacks gives ""
  ' ------------------------------------------------------------------------------------
  Public Function GetResultsDbaseFeatures(ByRef strPreds As String, ByRef arPreds() As String, ByVal strAttr As String, ByRef ndxRes As XmlNode) As Boolean
    Dim arName() As String  ' Names of the features, one per column
    Dim intI As Integer     ' Counter

    Try
      If (ndxRes Is Nothing) Then Return False
      If (strPreds = "") Then
        For Each ndxFeat As XmlNode In ndxRes.SelectNodes("./Feature")
          AddSemiStack(strPreds, GetAttrValue(ndxFeat, "Name"), True, ";")
        Next
      End If
      arName = Split(strPreds, ";")
      ReDim arPreds(arName.Length - 1)
      For intI = 0 To arName.Length - 1
        arPreds(intI) = ""
        For Each ndxFeat As XmlNode In ndxRes.SelectNodes("./Feature")
          If (GetAttrValue(ndxFeat, "Name") = arName(intI)) Then
            arPreds(intI) = GetAttrValue(ndxFeat, strAttr)
            Exit For
          End If
        Next
      Next intI
      Return True
    Catch ex As Exception
      HandleErr("modMain/GetResultsDbaseFeatures error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CorpusLoad
  ' Goal:   Read the corpus results database [strFile] (root CrpOview) with its schema into
  '           tdlResults, with pdxCrpDbase the same data as an XML document, and remember it
  '           as the last corpus file (setting CrpLast)
  ' ------------------------------------------------------------------------------------
  Public Function CorpusLoad(ByVal strFile As String) As Boolean
    Dim tdlThis As DataSet = Nothing      ' The results tables
    Dim pdxThis As XmlDataDocument        ' The same data as XML

    Try
      If (strFile = "") OrElse (Not File.Exists(strFile)) Then
        Status("Cannot find the corpus results database " & strFile)
        Return False
      End If
      Status("Loading corpus results database " & strFile & "...")
      If (Not CreateDataSet(strCrpResults, tdlThis)) Then Return False
      ' The XmlDataDocument keeps the XML and the tables one; the XML may only be edited
      ' (CorpusOrderBy) when the constraints are not enforced
      tdlThis.EnforceConstraints = False
      pdxThis = New XmlDataDocument(tdlThis)
      pdxThis.Load(strFile)
      ' The loaded rows count as unchanged, as after CorpusAddFile
      tdlThis.AcceptChanges()
      If (pdxThis.DocumentElement Is Nothing) OrElse (pdxThis.DocumentElement.Name <> "CrpOview") Then
        Status("Not a corpus results database: " & strFile)
        Return False
      End If
      tdlResults = tdlThis
      pdxResults = pdxThis
      pdxCrpDbase = pdxThis
      strResultDb = strFile
      ' Remember it for the next start
      strCrpLast = strFile
      SetTableSetting(tdlSettings, "CrpLast", strCrpLast)
      XmlSaveSettings(strSetFile)
      Logging("Corpus results database " & strFile & " holds " & tdlResults.Tables("Result").Rows.Count & " results")
      Return True
    Catch ex As Exception
      HandleErr("modMain/CorpusLoad error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   CorpusPrepareTimbl
  ' Goal:   Write Timbl training and test files [strFile]... from the Results of the
  '           database of the periods [arPerSel], by method "one" (one split with [intTrain]
  '           percent for training), "ten" (tenfold) or "pla" (plain); log the files written
  ' ------------------------------------------------------------------------------------
  Public Function CorpusPrepareTimbl(ByVal strFile As String, ByVal strMethod As String, ByVal intTrain As Integer,
                                     ByRef arPerSel() As String, ByRef strReport As String) As Boolean
    Dim objTimbl As New Timbl   ' The preparer
    Dim ndxRes As XmlNode       ' First Result
    Dim intNum As Integer       ' Number of nodes Prepare visits
    Dim intI As Integer         ' Counter

    Try
      strReport = ""
      If (pdxCrpDbase Is Nothing) OrElse (strFile = "") Then Return False
      ndxRes = pdxCrpDbase.SelectSingleNode("//Result")
      If (ndxRes Is Nothing) Then Return False
      ' Prepare walks the siblings of the first Result
      intNum = ndxRes.ParentNode.ChildNodes.Count
      objTimbl.Method = strMethod
      objTimbl.Train = intTrain
      bInterrupt = False
      If (Not objTimbl.Prepare(strFile, ndxRes, intNum, arPerSel, strReport)) Then
        Status("Timbl preparation failed")
        Return False
      End If
      ' Log the files written
      Select Case strMethod
        Case "one"
          Logging("Timbl files written: " & strFile & ".train, " & strFile & ".test", False)
        Case "ten"
          For intI = 1 To 10
            Logging("Timbl files written: " & strFile & "_" & intI & ".train, " & strFile & "_" & intI & ".test", False)
          Next intI
        Case "pla"
          Logging("Timbl file written: " & strFile & ".timbl", False)
      End Select
      Status("Timbl files ready")
      Return True
    Catch ex As Exception
      HandleErr("modMain/CorpusPrepareTimbl error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   ClauseToHtml
  ' Goal:   The HTML of the clause around the node (the nearest IP at or above it, else its
  '           forest): the location, then the words of the clause, with the words of the
  '           node itself in bold red
  ' ------------------------------------------------------------------------------------
  Public Function ClauseToHtml(ByRef ndxThis As XmlNode) As String
    Dim ndxClause As XmlNode
    Dim lstOwn As New List(Of XmlNode)
    Dim colHtml As New StringColl
    Dim strWord As String

    Try
      If (ndxThis Is Nothing) Then Return ""
      ndxClause = ndxThis.SelectSingleNode("./ancestor-or-self::eTree[starts-with(@Label,'IP')][1]")
      If (ndxClause Is Nothing) Then ndxClause = ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]")
      If (ndxClause Is Nothing) Then ndxClause = ndxThis
      For Each ndxLeaf As XmlNode In ndxThis.SelectNodes("./descendant-or-self::eLeaf")
        lstOwn.Add(ndxLeaf)
      Next
      For Each ndxLeaf As XmlNode In ndxClause.SelectNodes("./descendant-or-self::eLeaf")
        If (DoLike(GetAttrValue(ndxLeaf, "Type"), "Star|Zero")) Then Continue For
        strWord = Net.WebUtility.HtmlEncode(VernToEnglish(GetAttrValue(ndxLeaf, "Text")))
        If (lstOwn.Contains(ndxLeaf)) Then strWord = "<b><font color='red'>" & strWord & "</font></b>"
        colHtml.Add(strWord)
      Next
      Return "<html><body><p><small>[" & Net.WebUtility.HtmlEncode(GetAttrValue(ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]"), "Location")) &
        "]</small></p><p>" & colHtml.Text.Replace(vbCrLf, " ") & "</p></body></html>"
    Catch ex As Exception
      HandleErr("modMain/ClauseToHtml error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddRevDesc
  ' Goal:   Note a revision of the text in its header: a <change who= when=>what</change>
  '           in teiHeader/revisionDesc, each made when the text has none yet
  ' ------------------------------------------------------------------------------------
  Public Function AddRevDesc(ByRef pdxThis As XmlDocument, ByVal strUser As String, ByVal strDate As String, ByVal strWhat As String) As Boolean
    Dim ndxRoot As XmlNode    ' The document element (TEI)
    Dim ndxHeader As XmlNode  ' Its teiHeader
    Dim ndxRevDesc As XmlNode ' The revisionDesc of the header
    Dim ndxChange As XmlNode  ' The new change

    Try
      If (pdxThis Is Nothing) OrElse (pdxThis.DocumentElement Is Nothing) Then Return False
      ndxRoot = pdxThis.DocumentElement
      ndxHeader = ndxRoot.SelectSingleNode("./*[local-name()='teiHeader']")
      If (ndxHeader Is Nothing) Then
        ndxHeader = ndxRoot.PrependChild(pdxThis.CreateElement("teiHeader", ndxRoot.NamespaceURI))
      End If
      ndxRevDesc = ndxHeader.SelectSingleNode("./*[local-name()='revisionDesc']")
      If (ndxRevDesc Is Nothing) Then
        ndxRevDesc = ndxHeader.AppendChild(pdxThis.CreateElement("revisionDesc", ndxRoot.NamespaceURI))
      End If
      ndxChange = ndxRevDesc.AppendChild(pdxThis.CreateElement("change", ndxRoot.NamespaceURI))
      If (Not AddXmlAttribute(pdxThis, ndxChange, "who", strUser)) OrElse
         (Not AddXmlAttribute(pdxThis, ndxChange, "when", strDate)) Then Return False
      ndxChange.InnerText = strWhat
      Return True
    Catch ex As Exception
      HandleErr("modMain/AddRevDesc error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ----------- The eTrees of the open text by Id, for IdToNode ------------------------------
  Private loc_pdxIdIndex As XmlDocument = Nothing
  Private loc_dicIdIndex As Dictionary(Of Integer, XmlNode) = Nothing

  ' ------------------------------------------------------------------------------------
  ' Name:   IdToNode
  ' Goal:   The eTree of the open text with this Id (the first one), or Nothing. The eTrees
  '           are indexed by Id once (the coreference resolution looks up thousands of them);
  '           the index is made again for another text, or when a node is not found or no
  '           longer in the text with that Id.
  ' ------------------------------------------------------------------------------------
  Public Function IdToNode(ByVal objId As Object) As XmlNode
    Dim ndxThis As XmlNode = Nothing
    Dim intId As Integer

    Try
      If (pdxCurrentFile Is Nothing) OrElse (Not IsNumeric(objId)) Then Return Nothing
      intId = CInt(objId)
      If (loc_pdxIdIndex Is pdxCurrentFile) AndAlso (loc_dicIdIndex.TryGetValue(intId, ndxThis)) AndAlso
         (ndxThis.ParentNode IsNot Nothing) AndAlso (Val(GetAttrValue(ndxThis, "Id")) = intId) Then Return ndxThis
      loc_dicIdIndex = New Dictionary(Of Integer, XmlNode)
      For Each ndxNode As XmlNode In pdxCurrentFile.SelectNodes("//eTree[@Id]")
        If (IsNumeric(ndxNode.Attributes("Id").Value)) AndAlso (Not loc_dicIdIndex.ContainsKey(CInt(ndxNode.Attributes("Id").Value))) Then
          loc_dicIdIndex(CInt(ndxNode.Attributes("Id").Value)) = ndxNode
        End If
      Next
      loc_pdxIdIndex = pdxCurrentFile
      If (loc_dicIdIndex.TryGetValue(intId, ndxThis)) Then Return ndxThis
      Return Nothing
    Catch ex As Exception
      HandleErr("modMain/IdToNode error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return Nothing
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   NodeText
  ' Goal:   The text of the leaves below the node, separated by spaces. With [bVernOnly]
  '           the empty elements (traces and other Star or Zero leaves) are left out.
  ' ------------------------------------------------------------------------------------
  Public Function NodeText(ByRef ndxThis As XmlNode, ByVal bVernOnly As Boolean) As String
    Dim colText As New StringColl

    Try
      If (ndxThis Is Nothing) Then Return ""
      For Each ndxLeaf As XmlNode In ndxThis.SelectNodes("./descendant-or-self::eLeaf")
        If (bVernOnly) AndAlso (DoLike(GetAttrValue(ndxLeaf, "Type"), "Star|Zero")) Then Continue For
        colText.Add(GetAttrValue(ndxLeaf, "Text"))
      Next
      Return colText.Text.Replace(vbCrLf, " ")
    Catch ex As Exception
      HandleErr("modMain/NodeText error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   NodeInfo
  ' Goal:   Short description of a node for reports: [location] label (id): text
  ' ------------------------------------------------------------------------------------
  Public Function NodeInfo(ByRef ndxThis As XmlNode) As String
    Try
      If (ndxThis Is Nothing) Then Return "(none)"
      Return "[" & GetAttrValue(ndxThis.SelectSingleNode("./ancestor-or-self::forest[1]"), "Location") & "] " &
        GetAttrValue(ndxThis, "Label") & " (" & GetAttrValue(ndxThis, "Id") & "): " & VernToEnglish(NodeText(ndxThis, True))
    Catch ex As Exception
      HandleErr("modMain/NodeInfo error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetFeature
  ' Goal:   The value of feature [strName] in the feature set <fs type=[strFsType]> of the
  '           node, or ""
  ' ------------------------------------------------------------------------------------
  Public Function GetFeature(ByRef ndxThis As XmlNode, ByVal strFsType As String, ByVal strName As String) As String
    Try
      If (ndxThis Is Nothing) Then Return ""
      Return GetAttrValue(ndxThis.SelectSingleNode("./fs[@type='" & strFsType & "']/f[@name='" & strName & "']"), "value")
    Catch ex As Exception
      HandleErr("modMain/GetFeature error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddFeature
  ' Goal:   Set feature [strName] in the feature set <fs type=[strFsType]> of the node,
  '           making the set and the feature where they are missing
  ' ------------------------------------------------------------------------------------
  Public Function AddFeature(ByRef pdxThis As XmlDocument, ByRef ndxThis As XmlNode, ByVal strFsType As String,
                             ByVal strName As String, ByVal strValue As String) As Boolean
    Dim ndxFs As XmlNode
    Dim ndxF As XmlNode

    Try
      If (ndxThis Is Nothing) Then Return False
      If (pdxThis Is Nothing) Then pdxThis = ndxThis.OwnerDocument
      ndxFs = ndxThis.SelectSingleNode("./fs[@type='" & strFsType & "']")
      If (ndxFs Is Nothing) Then
        ndxFs = pdxThis.CreateElement("fs")
        AddXmlAttribute(pdxThis, ndxFs, "type", strFsType)
        ' Feature sets go before the child constituents and leaves of the node
        ndxThis.PrependChild(ndxFs)
      End If
      ndxF = ndxFs.SelectSingleNode("./f[@name='" & strName & "']")
      If (ndxF Is Nothing) Then
        ndxF = pdxThis.CreateElement("f")
        AddXmlAttribute(pdxThis, ndxF, "name", strName)
        ndxFs.AppendChild(ndxF)
      End If
      Return AddXmlAttribute(pdxThis, ndxF, "value", strValue)
    Catch ex As Exception
      HandleErr("modMain/AddFeature error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   AddFeatureSet
  ' Goal:   Set every "name=value" item of the ";"-separated list as a feature of the set
  '           <fs type=[strFsType]> of the node; items without "=" are skipped
  ' ------------------------------------------------------------------------------------
  Public Function AddFeatureSet(ByRef ndxThis As XmlNode, ByVal strFsType As String, ByVal strList As String) As Boolean
    Dim intEq As Integer

    Try
      For Each strItem As String In Split(strList, ";")
        intEq = InStr(strItem, "=")
        If (intEq > 1) Then
          If (Not AddFeature(ndxThis.OwnerDocument, ndxThis, strFsType, Left(strItem, intEq - 1), Mid(strItem, intEq + 1))) Then Return False
        End If
      Next
      Return True
    Catch ex As Exception
      HandleErr("modMain/AddFeatureSet error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   GetFirstForest
  ' Goal:   The first <forest> of the document; False when there is none
  ' ------------------------------------------------------------------------------------
  Public Function GetFirstForest(ByRef pdxThis As XmlDocument, ByRef ndxForest As XmlNode) As Boolean
    Try
      ndxForest = Nothing
      If (pdxThis Is Nothing) Then Return False
      ndxForest = pdxThis.SelectSingleNode("//forest")
      Return (ndxForest IsNot Nothing)
    Catch ex As Exception
      HandleErr("modMain/GetFirstForest error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   VernToEnglish
  ' Goal:   Show the transcription codes of the vernacular text (+t, +d, +a, +g, +e) as the
  '           letters they stand for
  ' ------------------------------------------------------------------------------------
  Public Function VernToEnglish(ByVal strIn As String) As String
    Dim arCode() As String = {"+t", "+d", "+a", "+g", "+e", "+T", "+D", "+A", "+G", "+E"}
    Dim arLetter() As String = {"þ", "ð", "æ", "ȝ", "ę", "Þ", "Ð", "Æ", "Ȝ", "Ę"}
    Dim intI As Integer

    If (strIn Is Nothing) Then Return ""
    For intI = 0 To arCode.Length - 1
      strIn = strIn.Replace(arCode(intI), arLetter(intI))
    Next intI
    Return strIn
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   TryAppendLog
  ' Goal:   Note in the program's log file (documents folder) that a file was opened
  ' ------------------------------------------------------------------------------------
  Public Sub TryAppendLog(ByVal strType As String, ByVal strFile As String)
    Try
      File.AppendAllText(GetDocDir() & "\Cesax.log", Format(Now, "g") & vbTab & strType & vbTab & strFile & vbCrLf)
    Catch ex As Exception
      Logging("Could not write to the log file: " & ex.Message, False)
    End Try
  End Sub

  ' ------------------------------------------------------------------------------------
  ' Name:   RefChainMake
  ' Goal:   Fill the chain dataset tdlRefChain (schema RefChain.xsd) anew with the chains
  '           of the open text [strFile] (RefListXML) and their statistics (RefListStat)
  ' ------------------------------------------------------------------------------------
  Public Function RefChainMake(ByVal strFile As String) As Boolean
    Try
      If (pdxCurrentFile Is Nothing) OrElse (strFile = "") Then Return False
      If (Not CreateDataSet("RefChain.xsd", tdlRefChain)) Then Return False
      If (Not RefListXML(tdlRefChain, strFile)) Then Return False
      If (tdlRefChain.Tables("Chain").Rows.Count = 0) Then
        Status("There are no referential chains in " & Path.GetFileName(strFile))
        Return False
      End If
      Return RefListStat(tdlRefChain, strFile)
    Catch ex As Exception
      HandleErr("modMain/RefChainMake error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   RefListSummary
  ' Goal:   Open each of the texts [arFiles] in turn, fill its chains and add it to the
  '           summary tables of RefListGlobal; return those tables as an HTML page. A text
  '           that cannot be opened or has no chains is only logged.
  ' ------------------------------------------------------------------------------------
  Public Function RefListSummary(ByRef arFiles() As String) As String
    Dim colThis As New StringColl   ' One table per global statistic
    Dim colProt As New StringColl   ' The table of protagonists
    Dim colHtml As New StringColl
    Dim intI As Integer

    Try
      For intI = 0 To arFiles.Length - 1
        If (bInterrupt) Then Return ""
        If (LoadOneFile(arFiles(intI))) Then
          If (RefChainMake(strCurrentFile)) Then
            If (Not RefListGlobal(tdlRefChain, strCurrentFile, colThis, colProt)) Then Return ""
            Continue For
          End If
        End If
        Logging("No chains from " & arFiles(intI), False)
      Next intI
      colHtml.Add("<html><body><h3>Coreferential chains of " & arFiles.Length & " texts</h3>")
      For intI = 0 To colThis.Count - 1
        colHtml.Add(colThis(intI) & "</table>")
      Next intI
      If (colProt.Count > 0) Then colHtml.Add(colProt.Text & "</table>")
      colHtml.Add("</body></html>")
      Status("Summary ready")
      Return colHtml.Text
    Catch ex As Exception
      HandleErr("modMain/RefListSummary error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

End Module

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
  Public intNumFeaturesAllowed As Integer = 24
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
        ' bCopy is set once, before the loop, and is never reset. A single Yes among several
        ' prompts is enough to replace the whole ranking, and No or Cancel does not end the loop.
        bCopy = False
        For intI = 0 To dtrFound.Length - 1
          If (modXML.tdlSettings.Tables("Constraint").Select("Name='" & dtrFound(intI).Item("Name") & "'").Length = 0) Then
            If (MsgBox("Your constraint ranking differs from the one suggested in the shadow settings." & vbCrLf &
                       "Would you like change to the new ranking?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes) Then
              bCopy = True
            End If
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
      If (modUtil.GetTableSetting(modXML.tdlSettings, "CheckCns", "").ToString = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "CheckCns", "True")
      End If
      If (modUtil.GetTableSetting(modXML.tdlSettings, "CheckCat", "").ToString = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "CheckCat", "True")
      End If
      If (modUtil.GetTableSetting(modXML.tdlSettings, "AbsMaxIPdist", "").ToString = "") Then
        ' 250 matches the recommendation in CheckSettings, so a fresh settings file passes its
        ' distance check.
        modUtil.SetTableSetting(modXML.tdlSettings, "AbsMaxIPdist", "250")
      End If
      If (modUtil.GetTableSetting(modXML.tdlSettings, "LogBase", "").ToString = "") Then
        modUtil.SetTableSetting(modXML.tdlSettings, "LogBase", "2")
      End If
      ' Get the working directory
      strWorkDir = If(modUtil.GetSettingValue("WorkDir"), "")
      ' The fallback to the documents directory is saved at once, so the next start finds a valid
      ' WorkDir.
      If (strWorkDir = "") OrElse (Not Directory.Exists(strWorkDir)) Then
        strWorkDir = modUtil.GetDocDir()
        modUtil.SetTableSetting(modXML.tdlSettings, "WorkDir", strWorkDir)
        modXML.XmlSaveSettings(modUtil.strSetFile)
      End If
      strCrpDir = If(modUtil.GetSettingValue("CrpDir"), "")
      strPeriodFile = If(modUtil.GetSettingValue("PeriodDefinition"), "")
      strChainDict = If(modUtil.GetSettingValue("ChainDictionary"), "")
      strCrpLast = If(modUtil.GetSettingValue("CrpLast"), "")
      strLastSyntaxLearn = If(modUtil.GetSettingValue("LastSyntaxLearn"), "")
      strLastSyntaxUpdate = If(modUtil.GetSettingValue("LastSyntaxUpdate"), "")
      strLastConvert = If(modUtil.GetSettingValue("LastConvertDir"), "")
      strLastConvertDst = If(modUtil.GetSettingValue("LastConvertDirDst"), "")
      strLastFoliaSrc = If(modUtil.GetSettingValue("LastFoliaSrc"), "")
      strLastFoliaDst = If(modUtil.GetSettingValue("LastFoliaDst"), "")
      strLastTagsetSrc = If(modUtil.GetSettingValue("LastTagsetSrc"), "")
      strLastTagsetDst = If(modUtil.GetSettingValue("LastTagsetDst"), "")
      strLastDepDir = If(modUtil.GetSettingValue("LastDepDir"), "")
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

End Module

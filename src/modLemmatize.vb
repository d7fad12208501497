' Builds and maintains the morphological dictionary and guesses lemmas for forms. GCIDE text files
' are turned, one letter at a time, into Entry/Sense/LexFun XML; the loaded MED combined file is
' extended with tagged LexFun forms; and MED numbers and lemmas are merged into the Morph and
' VernPos tables of tdlMorphDict through a chain of dialog-driven steps. VernPos rows are then
' created from Morph and copied into psdx texts, and verb lemmas are guessed from fixed modal
' lists or from Levenshtein scores against Morph forms and rewrite variants. InitWebsterPos must
' run before DoWebsterPos, and InitMEDpos before GetMEDpos, because both lookups read module
' tables that only those loaders fill. Most other routines need the shared tdlMorphDict and
' tdlOEdict datasets to be open already.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions
Imports Cesax.modAuto
Imports Cesax.modConcord
Imports Cesax.modMain
Imports Cesax.modMorph
Imports Cesax.modUtil
Imports System.Linq
Imports System.Data
Imports Lithium
Imports VB = Microsoft.VisualBasic

Partial Module modLemmatize

  ''' <summary>
  ''' One line of the Webster part-of-speech conversion: category, example, tag and features.
  ''' </summary>
  Public Structure WebsterPos
    ''' <summary>
    ''' Taken from column 0 of a WebsterPos line. GetWebsterPosEntry compares it exactly with a
    ''' Webster category, such as the text of a &lt;pos&gt; element, after trimming that text and
    ''' collapsing runs of spaces into one.
    ''' </summary>
    Dim cat As String
    ''' <summary>
    ''' Taken from column 1 of the table line. Nothing in the shown conversion code reads it again.
    ''' </summary>
    Dim examp As String
    ''' <summary>
    ''' A comma-separated list of tags from column 2. DoWebsterPos splits it, so one Webster
    ''' category can stand for several tags, and each tag gets the feats of the same row.
    ''' </summary>
    Dim pos As String
    ''' <summary>
    ''' Features from column 3. DoWebsterPos appends them after ";" to every tag of the row, for
    ''' example "NNS;number=pl". When this field is empty the tags stay bare.
    ''' </summary>
    Dim feats As String
  End Structure

  ' === Variables local to this module ===
  Private arFormName() As String
  ''' <summary>
  ''' The three form arrays are parallel. Index i in arFormName, arFormPos and arFormFeat all comes
  ''' from line i of the Gutenberg file, and InitGutenberg resizes and fills them together, so an
  ''' index returned by GutenbergIndex is valid in all three.
  ''' </summary>
  Private arFormPos() As String
  Private arFormFeat() As String
  ''' <summary>
  ''' FormToLemma stores one of these weights with each rewrite variant. GetMorphDictMatch subtracts
  ''' (REW_BEST - weight) from the similarity score. With REW_BEST at 10, a spelling-changed variant
  ''' loses 4 points, a variant of the unchanged form loses 6 and a prefix rewrite of the unchanged
  ''' form loses 8.
  ''' </summary>
  Private Const REW_SPCHG = 6
  ''' <summary>
  ''' The weight for the single spelling-change variant of the unchanged form in FormToLemma.
  ''' </summary>
  Private Const REW_NOCHG = 4
  ''' <summary>
  ''' The lowest weight, used for prefix rewrites of the unchanged form. These are the least trusted
  ''' variants because no suffix rule confirmed them.
  ''' </summary>
  Private Const REW_WORSE = 2
  ''' <summary>
  ''' One element per line of the WebsterPos table. It only holds data after InitWebsterPos has set
  ''' bWebsterPos.
  ''' </summary>
  Private arWebster() As WebsterPos
  ' === Properties local to this module ===
  Private loc_strGutenberg As String = "Gutenberg.txt"  ' The name of the Gutenberg file 
  ''' <summary>
  ''' Set only after all three arrays are filled. Later calls of InitGutenberg then return True at
  ''' once, without reading the file again.
  ''' </summary>
  Private bInitGutenberg As Boolean = False     ' Has Gutenberg been initialized?
  Public bMorphVernPosChanged As Boolean = False  ' Changes in morphology => to be saved
  Private loc_strEndIndicator As String = "*—*|*. From *|*.*"
  Private loc_strNoEnd As String = "*.,*|*;*"
  ' Values for the intermediate verb categories
  Private loc_arVerbCat() As String = {"1", "1 p. pr. pl.", "1 pr. pl.", "1 pr. s.", "2 pr. s.", "2 pr. s. subj.", "2 pt. s.", "pr. p.", "pr. pl.", "pr. s.", "pr. p.", "pt.", "pt. pl.", "pt. pr.", "pt. s.", "pt. s. impers.", "pt. s. reflex.", "pt. t.", "pt.-pr. s. impers."}
  ''' <summary>
  ''' One shared instance supplies LevenDist to GetMorphDictMatch. The code keeps the highest value
  ''' as the best, so it treats the result as a similarity score: larger means closer.
  ''' </summary>
  Private objSim As New Similarity
  ''' <summary>
  ''' A tab-separated table with the columns category, example, tag list and features, read once by
  ''' InitWebsterPos. A missing file makes the Webster conversion stop before it starts.
  ''' </summary>
  Private loc_strWebsterPosFile As String = "d:\data files\corpora\dictionaries\WebsterPos.csv"
  ''' <summary>
  ''' While this is False, GetWebsterPosEntry returns -1 for every category. DoWebsterPos then
  ''' reports every category as unknown, so InitWebsterPos must have succeeded first.
  ''' </summary>
  Private bWebsterPos As Boolean = False
  ''' <summary>
  ''' Each item is the key "class label", for example "v pt. pl.", with its comma-separated tags
  ''' stored as the item's example. InitMEDpos fills it and GetMEDpos searches it line by line.
  ''' </summary>
  Private colMEDpos As New StringColl
  ''' <summary>
  ''' Grammar labels that GetMEDpos could not find in colMEDpos, each stored once. MEDextend clears
  ''' it at the start and shows it as HTML in the report tab at the end.
  ''' </summary>
  Private colMis As New StringColl
  ''' <summary>
  ''' The entries are ordered from longest to shortest.
  ''' </summary>
  Private arPreVb() As String = {"aefter", "nither", "under", "forth", "thurh", "aweg", "fore", "from", "ofer", "uppa", "with", "for", "ful", "uta", "ymb", "am", "an", "be", "of", "on", "to", "up", "ut"}
  ''' <summary>
  ''' Parallel to arDictUrl: index i pairs a dictionary abbreviation with the base address for that
  ''' dictionary.
  ''' </summary>
  Private arDictAbbr() As String = {"BT", "MED", "OED"}
  Private arDictUrl() As String = {"http://www.bosworthtoller.com/", "http://quod.lib.umich.edu/cgi/m/mec/med-idx?type=id&id=MED", "http://www.oed.com/view/Entry/"}
  Private loc_wbDom As New WebBrowser
  Private loc_strCss As String = "body{margin:0;padding:0;background:#f5f6f7;font:12px/170% Verdana,sans-serif;color:#707070;}input{font:12px/100% Verdana,sans-serif;color:#707070;}.entry-content{border:1px solid #E9EFF3;clear:both;padding:0.5em;text-align:justify;font-size:110%;}.entry-content p{margin-top:0;margin-bottom:0;}.entry-content i{font-weight:bold;}.entry-content b{font-weight:bolder;color:#303030;}.intext-title{color:#303030;float:left;font-weight:bolder;margin-right:0.3em;}input#edit-3{width:90%;}.ext-links form{display:inline;}.diacritics{text-align:center;border-style:dotted;border-width:thin;border-color:#b4d7f0;margin-left:auto;margin-right:auto;width:600px;padding:5px;font-size:90%;}edit{color:red;font-weight:bold;padding-right:5px;padding-left:5px;}#entry-content grammar,.cke_show_borders grammar{display:block;margin-bottom:25px;}grammar{color:brown;}#entry-content sense,.cke_show_borders sense{display:block;padding:5px;padding-left:27px;text-indent:-22px;clear:both;border-style:dotted;border-bottom:none;border-width:thin;border-color:#D8D1D1;}#entry-content snum,.cke_show_borders snum{font-weight:bold;font-size:110%;color:black;}#entry-content def,.cke_show_borders def{text-indent:0px;font-size:110%;background-color:#F7F7F7;padding:5px 5px 5px 10px;color:#454545;}def{font-weight:bold;color:#black;}#entry-content examples,.cke_show_borders examples{display:block;text-indent:0px;}#entry-content ex,.cke_show_borders ex{list-style:disc inside  none;display:list-item;padding:15px 5px 0px 25px;text-indent:-12px;}#entry-content oe,.cke_show_borders oe{width:40%;text-align:left;font-size:110%;}#entry-content hebrew,.cke_show_borders hebrew{color:brown;unicode-bidi:bidi-override;}#entry-content greek,.cke_show_borders greek{color:brown;}#entry-content rune,.cke_show_borders rune{color:brown;font-size:150%;font-family:Junicode,Segoe UI,FreeSerif,Verdana,sans-serif;}#entry-content thornbar,.cke_show_borders thornbar{font-family:Segoe UI,FreeSerif,Cardo,DejaVu Sans,Junicode,Verdana,sans-serif;}#entry-content trans,.cke_show_borders trans{font-weight:bold;color:#4E4B74;width:40%;text-align:left;font-style:italic;}#entry-content trans:before{content:'Â»';}#entry-content trans:after{content:'Â«';}#entry-content references,.cke_show_borders references{font-weight:bold;color:#6A83AD;display:block;text-align:right;font-size:8pt;width:100%;border-bottom-style:dotted;border-width:thin;border-color:#D8D1D1;float:right;}#entry-content  a.tips{border-bottom:1px dotted;}#entry-content references a.tips{font-size:8pt;}#entry-content etym,.cke_show_borders etym{background-color:#FDF2F2;display:block;padding:10px;margin:10px;clear:both;}#entry-content der,.cke_show_borders der{background-color:#FFFCDA;display:block;padding:10px;margin:10px;clear:both;}#entry-content see,.cke_show_borders see{background-color:#F2FAFF;display:block;padding:10px;margin:10px;clear:both;}.cite{float:right;}"

  ' ====================================================================================
  ' Initialize the Gutenberg dictionary 
  ' The Gutenberg file is expected in the *same* directory as the executable
  '     so that it can be updated  
  ' ====================================================================================
  Private Function InitGutenberg() As Boolean
    ' Filled only after the early return, so a second call never touches the disk.
    Dim strFile As String = "" ' Path to file
    Try
      ' Check if Gutenberg has already been initialized
      If bInitGutenberg Then Return True
      ' Get the path to the Gutenberg file
      strFile = Path.GetDirectoryName(Application.ExecutablePath) & "\" & loc_strGutenberg
      ' A missing file returns False without any error report. bInitGutenberg stays False, so the
      ' next call tries again.
      If Not File.Exists(strFile) Then Return False
      ' Read the complete database into an array of strings
      Dim arFile() As String = IO.File.ReadAllLines(strFile)
      ' Get the length of the database
      Dim iLen As Integer = arFile.Length
      ' Resize the array
      ReDim arFormFeat(iLen - 1)
      ' Each array gets one slot per line. With an empty file iLen is 0, ReDim (-1) creates arrays
      ' of length zero, and the flag is still set.
      ReDim arFormPos(iLen - 1)
      ReDim arFormName(iLen - 1)
      ' Copy the separate fields to their respective places
      For i As Integer = 0 To iLen - 1
        ' Each line is split on plain commas, without quote handling, and only the first three
        ' fields are kept. A line with fewer than three fields throws at arField(2); the Catch
        ' reports it and returns False with the flag still False, so a later call reads the whole
        ' file again.
        Dim arField() As String = Split(arFile(i), ",")
        arFormName(i) = arField(0)
        arFormPos(i) = arField(1)
        arFormFeat(i) = arField(2)
      Next
      ' Now we can claim that Gutenberg has been initialized
      bInitGutenberg = True
      ' Return positively
      Return True
    Catch ex As Exception
      ' Error position 
      HandleErr("modLemmatize/InitGutenberg error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    End Try
  End Function

  ' ======================================= GutenbergIndex ==============================================
  ' Purpose:   Retrieve the index of [strForm] in the Gutenberg POS dictionary
  ' ======================================= GutenbergIndex ==============================================
  Private Function GutenbergIndex(ByVal strForm As String) As Integer
    ' This is a linear search for an exact, case-sensitive match of the whole form, and the first
    ' matching line wins. If InitGutenberg has not filled the arrays yet, arFormName is Nothing
    ' and reading Length throws; the Catch then reports it and returns -1.
    Try
      ' Check the input
      If strForm = "" Then Return -1
      ' Find the best one (if any)
      For i As Integer = 0 To arFormName.Length - 1
        If strForm = arFormName(i) Then Return i
      Next i
      ' Return failure
      Return -1
    Catch ex As Exception
      ' error position 
      HandleErr("modLemmatize/GutenbergIndex error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return -1
    End Try
  End Function

  ' ======================================= GetVerbLemmaPos =============================================
  ' Purpose:   Determine the POS for lemma [strLemma] with the category indicated in [strPos]
  '            Forms of "have" and "be" get their own tags
  ' Datum:     12/nov/2005
  ' ======================================= GetVerbLemmaPos =============================================
  Private Function GetVerbLemmaPos(ByVal strLemma As String, ByVal strPos As String) As String

    Try

      ' Only the four verb tags are refined. A lemma matching one of the "have" spellings replaces
      ' the "VB" part with "HV", and "be" replaces it with "BE", keeping the ending:
      ' ("have","VBD") gives HVD and ("be","VBI") gives BEI. Any other tag, such as VBN, comes
      ' back unchanged whatever the lemma.
      Select Case strPos
        Case "VB"
          If DoLike(strLemma, "hauen|have") Then
            Return "HV"
          ElseIf DoLike(strLemma, "be") Then
            Return "BE"
          Else
            Return "VB"
          End If
        Case "VBP"
          If DoLike(strLemma, "hauen|have") Then
            Return "HVP"
          ElseIf DoLike(strLemma, "be") Then
            Return "BEP"
          Else
            Return "VBP"
          End If
        Case "VBD"
          If DoLike(strLemma, "hauen|have") Then
            Return "HVD"
          ElseIf DoLike(strLemma, "be") Then
            Return "BED"
          Else
            Return "VBD"
          End If
        Case "VBI"
          If DoLike(strLemma, "hauen|have") Then
            Return "HVI"
          ElseIf DoLike(strLemma, "be") Then
            Return "BEI"
          Else
            Return "VBI"
          End If
        Case Else
          Return strPos
      End Select

    Catch ex As Exception
      ' error position 
      HandleErr("modLemmatize/GetVerbLemmaPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return the POS unchanged
      Return strPos
    End Try
  End Function

  ' ======================================= MorphDictWebsterToTdl =======================================
  ' Purpose:   Convert the Webster dictionary text files (CIDE.?.txt) into an XML file
  ' Datum:     12/Nov/2005
  ' ======================================= MorphDictWebsterToTdl =======================================
  Public Function MorphDictWebsterToTdl() As Boolean
    ' Holds the current line wrapped in a single <webster> root, so LoadXml accepts a line with
    ' several sibling elements.
    Dim strDoc As String = "" ' The document XML
    ' The feature string of the current entry, such as "mark=obs". It is written as the f
    ' attribute of <Entry> and reset at each new <ent>.
    Dim strFlect As String = ""
    ' strMaster is the current headword, lower-cased and XML-escaped. strPos is the raw Webster
    ' category of the first <pos> on the last line that held an <ent>.
    Dim strMaster, strPos As String
    ' Refilled by every DoWebsterPos call. Element 0 becomes the Pos attribute of <Entry>, and the
    ' other elements become extra LexFun lines for the headword.
    Dim arTdlPos(0) As String
    ' strPosPrev and strAnnotPrev keep the category and definition text of the last Sense written,
    ' so the same pair on later lines is not written twice. strMasterPrev collects the alternate
    ' spellings from extra <ent> and from <asp> elements, joined with ";".
    Dim strPosPrev, strAnnotPrev, strMasterPrev As String
    Dim arPos() As String
    Dim loc_strLine As String = ""
    Dim loc_strBuf As String = ""
    Dim loc_strIn As String = "d:\data files\corpora\dictionaries\GutenbergWebsters_v2.xml"
    Dim loc_strOut As String = ""
    ' The folder holding the CIDE.?.txt inputs. The per-letter Webster_?.xml outputs are written
    ' here as well, because the output path is built from the input's folder.
    Dim loc_strPathTdlData As String = "D:\Data files\Corpora\Dictionaries\GCIDE\"
    Dim loc_strPathTdlOut As String = "d:\data files\corpora\dictionaries\"
    Dim loc_arFiles() As String
    Dim loc_strLetter As String
    Dim loc_srd As StreamReader = Nothing
    Dim loc_xDoc As New XmlDocument
    Dim loc_xLemma, loc_xSub, loc_xSub2, loc_xPos As XmlNode
    Dim loc_xRd, loc_xRdSub As XmlNodeList
    ' The lines of one letter's output file. It is cleared for each letter and written out once
    ' that letter is done.
    Dim loc_colOutput As New StringColl
    Dim loc_colPosLemma As New StringColl
    ' The LexFun and Sense lines of the entry being read. They are written after that entry's
    ' <Entry> tag and cleared when a new <ent> starts.
    Dim loc_colPosLemmaFun As New StringColl
    Dim loc_colLem As New StringColl
    ' Together these two flags detect a comment that opens on one line and closes on a later line.
    Dim loc_bStartComment As Boolean = False
    Dim loc_bEndComment As Boolean = False
    ' These ids are set to 0 only once, before the file loop. EntryId, LexFunId and SenseId
    ' therefore keep counting across all letters converted in one run.
    Dim intEntryId, intFunId, intSenseId As Integer
    Dim intTotal As Integer = 0
    ' intCount numbers the senses within one entry (the N attribute). It is reset at each <ent>.
    Dim intCount, intPercentage, intDotPos As Integer
    Dim intActual As Integer = 0
    Dim idxSub As Integer
    Dim idxRd As Integer = 0

    Try
      Dim idxPos, iFile As Integer

      ' Prepare the WebsterPos code
      If Not InitWebsterPos() Then
        ' Show what happens
        Status("Could not read WebsterPos conversion", -1)
        ' Return failure
        Return False
      End If

      ' Make sure people know we are starting
      Status("Converting Webster XML into MorphDict...", -1)

      ' Initialisations
      strPos = ""
      strMaster = ""
      intEntryId = 0
      intSenseId = 0
      intFunId = 0
      strMasterPrev = ""

      ' Make a list of all the files that are there
      loc_arFiles = Directory.GetFiles(loc_strPathTdlData, "CIDE.?.txt", SearchOption.TopDirectoryOnly)
      ' In letter order: the first file gets the header and the letters are combined as A, B, ...
      Array.Sort(loc_arFiles)
      ' Visit all the files in there and transform them into an XML whole
      For iFile = 0 To loc_arFiles.Length - 1
        ' Get the filename
        loc_strIn = loc_arFiles(iFile)
        ' Initialisation
        intActual = 0
        intTotal = 0
        ' Get the letter
        If Path.GetExtension(loc_strIn) = ".txt" Then
          ' For a path ending in "CIDE.A.txt", InStrRev finds the last ".", Left drops ".txt" to
          ' leave "...CIDE.A", and the extension of that, without its dot, gives the letter "A".
          intDotPos = InStrRev(loc_strIn, ".")
          loc_strLetter = Left(loc_strIn, intDotPos - 1)
          loc_strLetter = Mid(Path.GetExtension(loc_strLetter), 2)
        Else
          Stop
          loc_strLetter = ""
        End If
        ' Skip this letter if the output of the next letter already exists
        loc_strOut = Path.GetDirectoryName(loc_strIn) & "\" & "Webster_" & Chr(Asc(loc_strLetter) + 1) & ".xml"
        ' A letter counts as done when the next letter's output exists; for "A" the test is on
        ' Webster_B.xml. A rerun therefore redoes the last letter that already has output, plus
        ' every letter after it.
        If Not File.Exists(loc_strOut) Then
          ' The letter is the name of the output file
          loc_strOut = Path.GetDirectoryName(loc_strIn) & "\" & "Webster_" & loc_strLetter & ".xml"
          ' Count the number of lines
          loc_srd = New StreamReader(loc_strIn)
          ' This first pass only counts the lines, to give the progress percentage a total. The
          ' reader is then closed and reopened, so the second pass starts again from the top.
          intTotal = 0
          Do While Not loc_srd.EndOfStream
            loc_strLine = loc_srd.ReadLine()
            intTotal += 1
          Loop
          ' Make sure we get rid of the output already
          If File.Exists(loc_strOut) Then File.Delete(loc_strOut)
          ' The output collection is shared between letters, so it is emptied before this letter's
          ' lines are added.
          loc_colOutput.Clear()
          ' The first file gets the header
          If iFile = 0 Then
            ' Only the file at index 0 gets the XML declaration and opening tags, and only the
            ' last file gets the closing tags. The per-letter files are therefore not complete
            ' documents on their own; they form one document only when appended in sorted order.
            loc_colOutput.Add("<?xml version='1.0' standalone='yes'?>", "")
            loc_colOutput.Add("<OEdict>", "")
            loc_colOutput.Add(" <EntryList>", "")
          End If
          ' Reset the entry information
          loc_xLemma = Nothing
          ' Entry state is reset for each letter. An entry still open at the end of the previous
          ' letter has already been written by the end-of-letter block.
          strPos = ""
          strMasterPrev = ""
          strAnnotPrev = ""
          strPosPrev = ""
          loc_colPosLemmaFun.Clear()
          intCount = 0
          strFlect = ""
          ' Start reading the file again
          loc_srd.Close()
          ' The reader is reopened for the real pass, after the counting pass reached the end of
          ' the stream.
          loc_srd = New StreamReader(loc_strIn)
          Do While Not loc_srd.EndOfStream
            ' Make sure people know it continues
            intPercentage = ((intActual + 1) * 100) \ intTotal
            Status("WebsterToTdl " & loc_strLetter & " " & intPercentage & "%", intPercentage)
            loc_strLine = loc_srd.ReadLine()
            ' Check for comments
            loc_bStartComment = InStr(loc_strLine, "<--") > 0
            loc_bEndComment = InStr(loc_strLine, "-->") > 0
            ' Combine continued lines and comments into one line
            Do While Not loc_srd.EndOfStream AndAlso (Right(loc_strLine, 4) = "<br/" OrElse (loc_bStartComment And Not loc_bEndComment))
              loc_strBuf = loc_srd.ReadLine()
              intActual += 1
              loc_strLine &= loc_strBuf
              ' The close can be found anywhere in the joined text, or at the very start of the
              ' newly read line.
              loc_bEndComment = InStr(loc_strLine, "-->") > 0 OrElse InStr(loc_strBuf, "-->") = 1
            Loop
            ' Only process lines with relevant information
            If InStr(loc_strLine, "<Xpage") = 0 AndAlso DoLike(loc_strLine, "*<ent>*|*<pos>*|*<def>*|*<vmorph>*|*<amorph>*|*<nmorph>*|*<wordforms>*|*<altsp>*") Then
              ' prepare and load the document
              strDoc = "<webster>" & WebsterString(loc_strLine) & "</webster>"
              ' Only lines without a page marker, and holding one of the listed tags, reach this
              ' point. A line that is still not well-formed after WebsterString makes LoadXml
              ' throw, and the Catch then ends the whole conversion with False.
              intActual += 1
              ' Read this XML string into the document
              loc_xDoc.LoadXml(strDoc)
              ' A definition of the previous line's document is no starting point in this one
              loc_xLemma = Nothing
              ' Get all the lemmas
              loc_xRd = loc_xDoc.SelectNodes("./descendant::ent")
              ' A line holding <ent> starts a new entry. The entry collected so far is complete,
              ' so it is written out before the state is reset for the new headword.
              If loc_xRd.Count > 0 Then
                ' Check if a FLEX has to be added
                If strMaster <> "" AndAlso strPos <> "" Then
                  ' Convert the POS
                  If Not DoWebsterPos(strPos, arTdlPos) Then Return False
                  If arTdlPos.Length = 0 Then Stop
                  ' Add the proper sort tag
                  loc_colOutput.Add("  <Entry EntryId=""" & intEntryId & """ l=""" & strMaster & """ Pos=""" & arTdlPos(0) & """" & IIf(strFlect = "", "", " f=""" & strFlect & """") & ">", "")
                  ' Visit and add the related POS
                  For idxPos = 1 To arTdlPos.Length - 1
                    ' Add this POS to the stack of pos'es for this lemma
                    WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos), strMaster)
                  Next idxPos
                  ' Check if there is any additional spelling
                  If strMasterPrev <> "" Then
                    ' Show the orthographical variants
                    arPos = Split(strMasterPrev, ";")
                    ' Visit all the previous spellings (if any)
                    For idxRd = 0 To arPos.Length - 1
                      ' Visit and add them
                      For idxPos = 0 To arTdlPos.Length - 1
                        ' Each alternate spelling gets every tag, including tag 0. For example,
                        ' two spellings and two tags give four LexFun lines.
                        WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos), arPos(idxRd))
                      Next idxPos
                      If arPos(idxRd) = "" Then Stop
                    Next idxRd
                  End If
                  ' Anything added?
                  If loc_colPosLemmaFun.Count > 0 Then
                    ' Add all the functions
                    For idxPos = 0 To loc_colPosLemmaFun.Count - 1
                      ' The collected Sense and LexFun lines follow the opening tag in the order
                      ' they were gathered.
                      loc_colOutput.Add(loc_colPosLemmaFun(idxPos), "")
                    Next
                  End If
                  ' Add the end of each Entry
                  loc_colOutput.Add("  </Entry>", "")
                End If
                ' Get the latest master
                strMaster = LCase(loc_xRd(0).InnerText)
                ' The new headword is the lower-cased text of the first <ent> on the line.
                loc_xLemma = Nothing
                strPos = ""
                strMasterPrev = ""
                strPosPrev = ""
                strAnnotPrev = ""
                ' Clear this buffer with PosLemmaFun
                loc_colPosLemmaFun.Clear()
                intCount = 0
                strFlect = ""
                ' The headword is escaped once here. WebsterAddLexFun and WebsterAddSense undo the
                ' escaping before escaping again, so the text is never escaped twice.
                strMaster = XmlString(strMaster)
                ' Increment the entry count
                intEntryId += 1
                ' Other forms of the lemma
                For idxRd = 1 To loc_xRd.Count - 1
                  ' Any further <ent> on the same line is a spelling variant. It is kept in
                  ' strMasterPrev and only receives tags when the entry is written, once its
                  ' category is known.
                  AddSemiStack(strMasterPrev, loc_xRd(idxRd).InnerText, False, ";")
                Next
              End If
              ' Is there an entry?
              If loc_xDoc.SelectNodes("./descendant::ent").Count > 0 Then
                ' Get the POS
                loc_xRd = loc_xDoc.SelectNodes("./descendant::pos")
                ' The category is read only from lines that also hold an <ent>. A <pos> on a later
                ' line of the same entry is not read here, but it can still be reached through
                ' following-sibling searches on that line.
                If loc_xRd.Count > 0 Then
                  ' The first <pos> of the line gives the category of the entry.
                  strPos = loc_xRd(0).InnerText
                  If strPos <> "" Then
                    ' Convert the POS
                    If Not DoWebsterPos(strPos, arTdlPos) Then Return False
                    If arTdlPos.Length = 0 Then Stop
                    ' Check for an alternate POS
                    If loc_xRd.Count > 0 AndAlso loc_xRd(0).SelectSingleNode("./following-sibling::pos") IsNot Nothing Then
                      ' Check for the sense, etc.
                      loc_xLemma = loc_xRd(0).SelectSingleNode("./following-sibling::def")
                      ' Is the sense the same?
                      If loc_xLemma Is Nothing Then
                        ' See if something needs adding
                        If strPosPrev <> strPos OrElse strAnnotPrev <> "-" Then
                          ' Add the new one if it is different from the previous one
                          For idxPos = 0 To arTdlPos.Length - 1
                            ' With no definition, one Sense per tag is written with "-", which
                            ' WebsterAddSense leaves out of the Def attribute.
                            WebsterAddSense(loc_colPosLemmaFun, intEntryId, intSenseId, arTdlPos(idxPos), strMaster, intCount, "-")
                          Next idxPos
                          ' Set the new previous ones
                          strPosPrev = strPos
                          strAnnotPrev = "-"
                        End If
                      ElseIf strPosPrev <> strPos OrElse strAnnotPrev <> loc_xLemma.InnerText Then
                        ' Add the new one if it is different from the previous one
                        For idxPos = 0 To arTdlPos.Length - 1
                          ' Each tag of the category gets its own Sense line carrying the same
                          ' definition text, and intCount goes up once per line.
                          WebsterAddSense(loc_colPosLemmaFun, intEntryId, intSenseId, arTdlPos(idxPos), strMaster, intCount, loc_xLemma.InnerText)
                        Next idxPos
                        ' Set the new previous ones
                        strPosPrev = strPos
                        strAnnotPrev = loc_xLemma.InnerText
                      End If
                    End If
                    ' Check for an obsolete mark
                    loc_xSub = loc_xRd(0).SelectSingleNode("./following-sibling::mark")
                    ' The mark must read "[Obs.]", where "[[]" matches a literal bracket. It must
                    ' also not follow a sense number (<sn>), so only a mark that covers the whole
                    ' entry sets "mark=obs" in the entry's f attribute.
                    If loc_xSub IsNot Nothing AndAlso DoLike(loc_xSub.InnerText, "[[]Obs.]") AndAlso loc_xSub.SelectSingleNode("./preceding-sibling::sn") Is Nothing Then
                      AddSemiStack(strFlect, "mark=obs", True, "|")
                    End If
                    ' Each further <pos> on the line is handled by its parent. Inside a vmorph,
                    ' amorph, nmorph or plu block it introduces inflected forms; at the top level
                    ' it can be followed by a plural block.
                    For idxRd = 1 To loc_xRd.Count - 1
                      Select Case loc_xRd(idxRd).ParentNode.Name
                        Case "vmorph", "amorph", "nmorph", "plu"
                          ' Check the following sibling
                          loc_xRdSub = loc_xRd(idxRd).SelectNodes("./following-sibling::conjf | ./following-sibling::adjf | ./following-sibling::decf | ./following-sibling::plw | ./following-sibling::pos")
                          For idxSub = 0 To loc_xRdSub.Count - 1
                            Select Case loc_xRdSub(idxSub).Name
                              Case "pos"
                                Exit For
                              Case "conjf", "adjf", "decf", "plw"
                                ' Handle the different parent nodes
                                If DoLike(loc_xRd(idxRd).ParentNode.Name, "[anv]morph|plu") Then
                                  ' Each form takes its tag from the nearest <pos> before it
                                  ' anywhere in the document, not only from the sibling that
                                  ' started this scan.
                                  loc_xSub2 = loc_xRdSub(idxSub).SelectSingleNode("./preceding::pos[1]")
                                  If loc_xSub2 Is Nothing Then
                                    Stop
                                  Else
                                    ' This call overwrites arTdlPos. A top-level <pos> handled
                                    ' later in the same loop then uses these tags rather than the
                                    ' entry's own.
                                    If Not DoWebsterPos(loc_xSub2.InnerText, arTdlPos) Then Return False
                                    If arTdlPos.Length = 0 Then Stop
                                    ' Add the new morpho to all the POS
                                    For idxPos = 0 To arTdlPos.Length - 1
                                      ' An inflected form gets one LexFun per tag. The form is
                                      ' plain text; it is lower-cased and escaped when the line is
                                      ' built.
                                      WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos), loc_xRdSub(idxSub).InnerText)
                                    Next idxPos
                                    If loc_xRdSub(idxSub).InnerText = "" Then Stop
                                  End If
                                End If
                            End Select
                          Next
                        Case "webster"
                          ' A <pos> that comes after a cross-reference text containing "see" or
                          ' "from" belongs to another word, so it is skipped.
                          If DoLike(LCase(loc_xRd(idxRd).PreviousSibling.InnerText), "*see*|*from*") Then Exit Select
                          ' Get the latest PLU
                          loc_xSub2 = loc_xRd(idxRd).SelectSingleNode("./following-sibling::plu")
                          If Not loc_xSub2 Is Nothing Then
                            ' Get the first PLW
                            loc_xSub2 = loc_xSub2.SelectSingleNode("./child::plw[1]")
                            If Not loc_xSub2 Is Nothing Then
                              ' Add the new "pl" to all the POS
                              For idxPos = 0 To arTdlPos.Length - 1
                                ' Only the first <plw> of the following <plu> is used. Every tag
                                ' currently in arTdlPos gets ";number=pl" appended, for example
                                ' "NN" becomes "NN;number=pl".
                                WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos) & ";number=pl", loc_xSub2.InnerText)
                              Next idxPos
                            End If
                          End If
                        ' These parents need no work here; their content is handled by the
                        ' definition, wordforms and altsp passes.
                        Case "wordforms", "def", "see", "altsp", "mark"
                          ' Nothing to do for these
                        Case Else
                          Stop
                      End Select
                    Next idxRd
                  End If
                End If
              End If
              ' If necessary, create a list of all the definitions
              If loc_xLemma Is Nothing Then
                ' With no anchor set above, every <def> on the line is visited. Otherwise only the
                ' <def> elements after the anchor are visited, because the anchor itself has
                ' already been written.
                loc_xRd = loc_xDoc.SelectNodes("./descendant::def")
              Else
                ' Adapt to the latest
                loc_xRd = loc_xLemma.SelectNodes("./following::def")
              End If
              ' Process definitions (if any)
              For idxRd = 0 To loc_xRd.Count - 1
                ' Set the latest definition
                loc_xLemma = loc_xRd(idxRd)
                ' See if something needs adding
                If strPosPrev <> strPos OrElse strAnnotPrev <> loc_xLemma.InnerText Then
                  ' A <def> whose category and text equal the last Sense written is skipped.
                  ' strPos may still hold the category of an earlier line of the same entry, so
                  ' definitions on later lines are filed under that category.
                  If strPos <> "" Then
                    ' Convert the POS
                    If Not DoWebsterPos(strPos, arTdlPos) Then Return False
                    If arTdlPos.Length = 0 Then Stop
                    ' Add the new one
                    For idxPos = 0 To arTdlPos.Length - 1
                      ' One Sense per tag, each with the same definition text and its own number
                      ' within the entry.
                      WebsterAddSense(loc_colPosLemmaFun, intEntryId, intSenseId, arTdlPos(idxPos), strMaster, intCount, loc_xLemma.InnerText)
                    Next idxPos
                    ' Set the new previous ones
                    strPosPrev = strPos
                    strAnnotPrev = loc_xLemma.InnerText
                  End If
                End If
              Next idxRd

              ' Additional handling of the word forms
              loc_xSub2 = loc_xDoc.SelectSingleNode("./descendant::wordforms")
              If loc_xSub2 IsNot Nothing Then
                ' The <er> children of <wordforms> are inflected forms. Each is tagged by the
                ' nearest preceding sibling <pos> inside the same block; an <er> with no such
                ' <pos> before it is left out.
                loc_xRd = loc_xSub2.SelectNodes("./child::er")
                For idxSub = 0 To loc_xRd.Count - 1
                  ' Get the first sibling [pos] before this [er]
                  loc_xPos = loc_xRd(idxSub).SelectSingleNode("./preceding-sibling::pos[1]")
                  If loc_xPos IsNot Nothing Then
                    ' An unknown category here also ends the whole conversion with False.
                    If Not DoWebsterPos(loc_xPos.InnerText, arTdlPos) Then Return False
                    For idxPos = 0 To arTdlPos.Length - 1
                      WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos), loc_xRd(idxSub).InnerText)
                    Next idxPos
                    If loc_xRd(idxSub).InnerText = "" Then Stop
                  End If
                Next idxSub
              End If
              ' Additional handling of "asp"
              loc_xSub2 = loc_xDoc.SelectSingleNode("./descendant::altsp")
              If loc_xSub2 IsNot Nothing Then
                ' The <asp> alternates join strMasterPrev. They get every tag of the entry only
                ' when the entry is written, because the category may still change.
                loc_xRd = loc_xSub2.SelectNodes("./child::asp")
                ' Handle all the forms
                For idxSub = 0 To loc_xRd.Count - 1
                  ' Alternative spelling should be possible for each part of speech of this lemma
                  AddSemiStack(strMasterPrev, loc_xRd(idxSub).InnerText, False, ";")
                Next idxSub
              End If
            End If
          Loop
          ' The letter's reader is closed here. The Finally block closes it again only on an early
          ' return or an error.
          loc_srd.Close()
          ' The last entry of the letter has no next <ent> to write it
          If strMaster <> "" AndAlso strPos <> "" Then
            ' The category is converted again because the last call may have come from a morph
            ' block or a wordforms block.
            If Not DoWebsterPos(strPos, arTdlPos) Then Return False
            loc_colOutput.Add("  <Entry EntryId=""" & intEntryId & """ l=""" & strMaster & """ Pos=""" & arTdlPos(0) & """" & IIf(strFlect = "", "", " f=""" & strFlect & """") & ">", "")
            For idxPos = 1 To arTdlPos.Length - 1
              WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos), strMaster)
            Next idxPos
            If strMasterPrev <> "" Then
              arPos = Split(strMasterPrev, ";")
              For idxRd = 0 To arPos.Length - 1
                For idxPos = 0 To arTdlPos.Length - 1
                  WebsterAddLexFun(loc_colPosLemmaFun, intEntryId, intFunId, arTdlPos(idxPos), arPos(idxRd))
                Next idxPos
              Next idxRd
            End If
            For idxPos = 0 To loc_colPosLemmaFun.Count - 1
              loc_colOutput.Add(loc_colPosLemmaFun(idxPos), "")
            Next
            ' This closes the last entry. Every Entry written to this letter's output is now
            ' closed.
            loc_colOutput.Add("  </Entry>", "")
          End If
          ' The last file gets the closing tags
          If iFile = loc_arFiles.Length - 1 Then
            ' Only the last file in sorted order closes the EntryList and root element.
            loc_colOutput.Add(" </EntryList>", "")
            loc_colOutput.Add("</OEdict>", "")
          End If
          ' Write the output of this letter
          File.WriteAllText(loc_strOut, loc_colOutput.Text, Encoding.UTF8)
        End If
      Next

      ' Show what happens
      Status("Combining letters into one file...", -1)

      ' Understand how to combine all the files
      loc_strOut = loc_strPathTdlOut & "ModEdict_out.xml"
      ' Make sure we get rid of the output already
      If File.Exists(loc_strOut) Then File.Delete(loc_strOut)
      ' Read and concatenate all the letters
      For iFile = 0 To loc_arFiles.Length - 1
        ' Compute how far we are
        intPercentage = ((iFile + 1) * 100) \ loc_arFiles.Length
        ' Indicate where we are
        Status("Combining " & intPercentage & "%", intPercentage)
        ' Get the name of the extended file
        loc_strIn = loc_strPathTdlData & "Webster_" & Chr(65 + iFile) & ".xml"
        ' Read the complete file
        File.AppendAllText(loc_strOut, File.ReadAllText(loc_strIn))
      Next iFile

      ' Positive end of routine
      Return True
    Catch ex As Exception
      ' Logging
      HandleErr("modLemmatize/MorphDictWebsterToTdl error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      ' Return failure
      Return False
    Finally
      ' An early return or an error leaves the letter's reader open
      If loc_srd IsNot Nothing Then loc_srd.Close()
    End Try

  End Function



  ''' <summary>
  ''' Walks every Entry of the MED combined file in document order. For each Entry that has no
  ''' children yet, it finds the list div whose med attribute equals the Entry's s attribute and
  ''' adds the headword and alternate forms as LexFun children. The "also" and "forms" parts of the
  ''' first paragraph become tagged LexFun forms through GetMEDpos, and later paragraphs become
  ''' Sense children. The result is saved next to the input with "_New" added to the name, and the
  ''' unknown grammar labels are shown in the report tab.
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
    ' True for a headword starting with a capital letter. GetMEDpos then returns no tags, so the
    ' forms listed under such a headword get no LexFun rows.
    Dim bAdd As Boolean
    Dim nodSource As XmlNode
    Dim nodPart As XmlNode
    Dim nodMed As XmlNode
    Dim nodThis As XmlNode
    Dim pdxList As XmlNodeList
    Dim colAlso As New StringColl
    Dim colThis As New StringColl
    ' Never assigned before use, so it is 0 when the walk starts.
    Dim nEntryId As Integer
    ' The number given to LexFun rows. It goes up only after each tagged form in the "forms" walk,
    ' and it is not reset between entries.
    Dim nSense As Integer
    ' The SenseId of Sense children. It counts across all entries, starting at 1.
    Dim N As Integer
    Dim I As Integer
    Dim xdMED As New XmlDocument
    Dim xdList As XmlDocument = Nothing
    ' A DoLike pattern of label words such as "also", "forms" and "later". Text matching it is a
    ' label rather than a grammar description, so it is not passed to GetMEDpos.
    Dim strAlsoList As String = "also*|?also*|* also*|cont.*|contraction*|early|earlier:|forms|later|etc.|spelled"
    Dim strMedList As String = "D:\Data files\Corpora\Dictionaries\MED\MED_list.xml"
    Dim strXfileIn As String = "d:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml"
    Dim strXfileOut As String

    Try 'Open the necessary files
      ' When the file is not found, the same path is tried again with "U" as the drive letter. If
      ' that also fails, the run stops.
      If Not File.Exists(strXfileIn) Then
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
      ' The combined file is loaded into the shared pdxCurrentFile. A document already open there
      ' stops the run instead of being replaced.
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
      ' The list is validated against the html.xsd schema while it is read.
      If Not ReadXmlDoc(strMedList, xdList, "html.xsd") Then
        Call Logging("Could not open MED xml file", True)
        Return False
      End If
      ' colMEDpos must be filled before GetMEDpos is called in the loop below.
      If Not InitMEDpos() Then Return False

      N = 1
      nSense = 1
      strAlt = ""
      strEng = ""
      ' Unknown labels from an earlier run are dropped, so the final report shows only this run.
      colMis.Clear()
      ' nEntryId is still 0 here, so the walk starts at the first Entry in the document.
      If nEntryId = 0 Then
        nodSource = pdxCurrentFile.SelectSingleNode("./descendant::Entry[1]")
      Else
        nodSource = pdxCurrentFile.SelectSingleNode("./descendant::Entry[@EntryId = " & nEntryId & "]")
      End If
      nodPart = Nothing
      Do Until nodSource Is Nothing
        ' The s attribute holds the MED number, which is used to find the list div with the same
        ' med attribute.
        dthis = nodSource.Attributes("s").Value
        nEntryId = CInt(nodSource.Attributes("EntryId").Value)
        pos = nodSource.Attributes("Pos").Value
        ' Entries that already have child nodes are left as they are. Only bare entries get LexFun
        ' and Sense children.
        If nodSource.ChildNodes.Count = 0 Then
          nodMed = Nothing
          ' The search first looks only at divs after the last one found, which is quick when both
          ' files are in the same order, and otherwise falls back to the whole list. If the number
          ' is in neither, nodPart stays Nothing, the attribute read below throws, and the Catch
          ' ends the run.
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
          ' For a VAG entry whose list name ends in "ing", the verb entry is found by swapping
          ' "ing" for "en": "loving" gives "loven", looked up as a VB Entry. Every form added to
          ' the VAG entry is then also added to that verb entry.
          If pos = "VAG" Then
            nodMed = Nothing
            If strPart Like "*ing" Then
              strMed = Left(strPart, strPart.Length - 3) & "en"
              nodMed = pdxCurrentFile.SelectSingleNode("./descendant::Entry[@Pos='VB' and @l='" & strMed & "']")
            End If
          End If
          ' The paragraphs of the div hold the headword line first and then the definitions.
          pdxList = nodPart.SelectNodes("./child::p")
          If pdxList.Count > 0 Then
            ' The first child of the first paragraph holds the headword, possibly with letters in
            ' brackets.
            nodThis = pdxList(0).FirstChild
            strAlt = ""
            ' MedToEnglish returns the headword with its bracketed letters kept, and puts a
            ' spelling without them into strAlt.
            strPart = MedToEnglish(nodThis.InnerText, strAlt)
            ' Check for an existing Entry
            Dim intPerc As Integer = 100 * nEntryId \ 54590
            Call Status("Looking at: " & dthis & " = " & Left(strPart, 3) & " " & intPerc & "%", intPerc)
            ' When the converted headword differs from the Entry's l attribute, l is updated only
            ' if converting l itself gives the same text; otherwise l wins. This second conversion
            ' also overwrites strAlt.
            If Not strPart = nodSource.Attributes("l").Value Then
              ' Make sure it says the same
              If strPart = MedToEnglish(nodSource.Attributes("l").Value, strAlt) Then
                nodSource.Attributes("l").Value = strPart
              Else
                strPart = nodSource.Attributes("l").Value
              End If
            End If
            ' The headword becomes a LexFun of the entry with the entry's own tag. AddLexFunItem
            ' skips a form that is already there with that tag.
            If Not AddLexFunItem(nodSource, nEntryId, nSense, pos, strPart) Then
              Call Logging("Problem with AddLexFun", True)
              Return False
            End If
            If pos = "VAG" AndAlso Not nodMed Is Nothing Then
              If Not AddLexFunItem(nodMed, CInt(nodMed.Attributes("EntryId").Value), nSense, pos, strPart) Then
                Call Logging("Problem with AddLexFun", True)
                Return False
              End If
            End If
            ' The spelling without the bracketed letters is added as a second form with the same
            ' tag.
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
            ' The node after the headword holds the grammar text. Its first dotted abbreviation
            ' gives the word class passed to GetMEDpos as strEngP.
            nodThis = nodThis.NextSibling
            If Not nodThis Is Nothing Then
              strAlsoValue = Trim(nodThis.InnerText)
              ' "\w+\.(\w+\.)*" takes the first run of abbreviations with no spaces between them.
              ' "v.tr." yields "v.tr.", while "v. tr." yields only "v.". The next line keeps only
              ' the text after the last ")".
              strEngP = Regex.Match(strAlsoValue, "\w+\.(\w+\.)*").Value ' Get the part of speech
              strAlsoValue = Trim(Mid(strAlsoValue, InStrRev(strAlsoValue, ")") + 1))
              ' When the grammar text mentions " also", the bold elements that follow are
              ' alternate spellings of the headword.
              If InStr(nodThis.InnerText.ToLower(), " also") > 0 Then
                ' Walk forward and handle each <strong> element found before </span>
                colAlso.Clear()
                ' Every <strong> form is collected until a node starting with "." or ";" ends the
                ' "also" list. Forms ending in "-" are prefixes and are skipped; each other form
                ' is added with the entry's own tag, together with its bracket-free spelling.
                Do Until nodThis Is Nothing OrElse (Left(nodThis.InnerText, 1) = "." OrElse Left(nodThis.InnerText, 1) = ";")
                  ' Look at each node that is a <strong> element
                  If nodThis.Name = "strong" Then
                    strEng = ""
                    strAlt = MedToEnglish(nodThis.InnerText, strEng)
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
                  ' The node that stopped the walk may carry further text after its first
                  ' character. A "forms" label is cut off there, and the rest is converted to tags
                  ' unless it is itself one of the label words.
                  If Not strAlsoValue = "" Then
                    ' The longer alternatives come first, so a colon is consumed with its label.
                    ' "Forms: pl." lower-cased matches "forms:" at index 0 with length 6; Mid from
                    ' 7 then gives " pl.", trimmed to "pl.".
                    Dim oX = Regex.Match(strAlsoValue.ToLower(), "(forms:|forms|form:|form|froms)")
                    If oX.Success Then
                      strAlsoValue = Trim(Mid(strAlsoValue, oX.Index + oX.Length + 1))
                    End If
                    oX = Nothing

                    If Not DoLike(strAlsoValue.ToLower(), strAlsoList) Then

                      If InStr(strAlsoValue, "also") > 0 OrElse _
                      InStr(strAlsoValue, "contract") > 0 Then Stop

                      ' The resulting tags apply to the forms that follow this label in the walk
                      ' below.
                      lPos = GetMEDpos(strAlsoValue, bAdd, strEngP)
                    End If
                  End If
                End If
              ElseIf Not DoLike(strAlsoValue, "*)|,") AndAlso Not DoLike(strAlsoValue.ToLower(), strAlsoList) AndAlso _
                    Not nodThis.NextSibling Is Nothing AndAlso Not strAlsoValue = "" Then
                ' Deal with remaining portion after the first ")", which might itself be a different case
                Dim oX = Regex.Match(strAlsoValue.ToLower(), "(forms:|forms|form:|form|froms)")
                ' Without "also", the text after the last ")" is used when it neither ends in ")"
                ' nor is a lone comma, is not a label word, is not empty, and more nodes follow.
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
                ' The forms walk runs when the node mentions a "forms" label or tags were already
                ' found. Bold elements after this node are tagged with lPos.
                If Regex.Match(nodThis.InnerText, "(forms:|forms|form:|form|froms)").Success OrElse _
                    Not lPos Is Nothing AndAlso lPos.Length > 0 Then
                  ' When no tags are known yet, the text after the last ":" of the current node is
                  ' taken as the grammar label.
                  If lPos Is Nothing OrElse lPos.Length = 0 Then
                    ' Get the other part in case nothing was found yet
                    strAlsoValue = Trim(Mid(nodThis.InnerText, InStrRev(nodThis.InnerText, ":") + 1))
                    If InStr(strAlsoValue.ToLower(), "also") > 0 OrElse _
                    InStr(strAlsoValue.ToLower(), "contract") > 0 Then Stop
                    lPos = GetMEDpos(strAlsoValue, bAdd, strEngP)
                  End If
                  ' The walk covers every remaining sibling of the headword paragraph.
                  nodThis = nodThis.NextSibling
                  Do Until nodThis Is Nothing
                    If nodThis.Name = "#text" Then
                      strAlsoValue = Trim(nodThis.InnerText)
                      If Not DoLike(strAlsoValue.ToLower(), strAlsoList) Then
                        ' Inside text nodes, a ";" starts a new grammar label whose tags replace
                        ' lPos for the forms after it. A "," or "&" joins more forms under the
                        ' same label, and label words are ignored.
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
                      ' Each bold form gets one LexFun per tag, with "|" in the tag turned into
                      ' ";", so "VBP|number=pl" becomes "VBP;number=pl". Forms starting with "-"
                      ' are suffixes and are skipped. nSense goes up after each tag, so the
                      ' bracket-free spelling is filed one number higher than the form itself.
                      If Not lPos Is Nothing AndAlso Not Left(strAlt, 1) = "-" Then
                        For I = 0 To lPos.Length - 1
                          If Not AddLexFunItem(nodSource, nEntryId, nSense, lPos(I).Replace("|", ";"), strAlt) Then
                            Call Logging("Problem with AddLexFun", True)
                            Return False
                          End If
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
              ' strMed is reused here as a grammar heading. A paragraph holding only a <strong>
              ' child sets it, it is put in front of the next definition's Def, and it is then
              ' cleared.
              strMed = ""
              For I = 1 To pdxList.Count - 1
                If pdxList(I).ChildNodes.Count = 1 AndAlso pdxList(I).FirstChild.Name = "strong" Then
                  strMed = pdxList(I).InnerText
                  ' This is the Part of Speech of the next definitions
                ElseIf Left(pdxList(I).InnerText, 1) = "[" Then
                  ' A paragraph starting with "[" is stored on the Entry as attribute c instead of
                  ' becoming a Sense.
                  Call SetXmlDocument(pdxCurrentFile, "")
                  Call AddAttribute(nodSource, "c", pdxList(I).InnerText)
                Else
                  ' Add this one as a Problem item to the current List of Translations
                  colThis.Add(pdxList(I).InnerText, "")
                  '  EntryId is the key for this entry; SenseId is the key for this meaning
                  Call SetXmlDocument(pdxCurrentFile, "")
                  ' SenseId comes from N, which runs over all entries. The N attribute is the
                  ' number of definitions of this entry so far, taken from colThis, which is
                  ' cleared for each entry.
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
        ' The next sibling Entry, or Nothing after the last one, which ends the loop.
        nodSource = nodSource.SelectSingleNode("./following-sibling::Entry[1]")
      Loop
      ' Save resulting file
      strXfileOut = Path.GetDirectoryName(strXfileIn) & "\" & Path.GetFileNameWithoutExtension(strXfileIn) & "_New.xml"
      ' The input is never overwritten; the output sits in the same folder with "_New" before the
      ' extension.
      Call pdxCurrentFile.Save(strXfileOut)
      Call Logging("Saved result: " & strXfileOut, True)

      ' Labels that no MED grammar table line covered are shown so the table can be extended.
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
  ''' Replaces Old English letters and their entity names with two-letter spellings, then returns
  ''' the text without brackets. strAlt receives the text with each bracketed word removed, or ""
  ''' when there is no "(" before a ")". Example: "þo(u)ght" becomes "tho(u)ght", so strAlt is
  ''' "thoght" and the result is "thought".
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
      strIn = strIn.Replace("&eth;", "dh")
      strIn = strIn.Replace("&thorn;", "th")

      ' Check if we have an alternative
      n1 = InStr(strIn, "(")
      n2 = InStr(strIn, ")")           ' Find the closing bracket
      If n1 > 0 AndAlso n2 > 0 AndAlso n2 > n1 Then
        ' Only brackets around word characters are removed in strAlt, together with their content.
        ' The brackets themselves are always stripped from the returned text below.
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
  ''' Adds the VB lemmas of the MED combined dataset to the Morph table of the MorphDict for period
  ''' strEngPer, then writes that MorphDict back. Verb entries with another tag are read but never
  ''' added.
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
      ' MorphDictIni is expected to load tdlMorphDict. When it stays Nothing, the method returns
      ' False without a message.
      Call MorphDictIni(False, "MorphDict" & strEngPer & ".xml")
      If tdlMorphDict Is Nothing Then
        Return False
      End If
      Call Status("Opening MED combined...", -1)
      If Not ReadDataset("OEdict.xsd", strXfileIn, tdlOEdict) Then
        Return False
      End If

      ' Every entry whose tag starts with V is visited; the test below narrows this to VB.
      ndxThis = tdlOEdict.Tables("Entry").Select("Pos LIKE 'V*'")

      For ndx = 0 To ndxThis.Length - 1
        percNow = (ndx + 1) * 100 \ ndxThis.Length
        Call Status("MorphDict combine MED into Morph " & percNow & "%", percNow)
        With ndxThis(ndx)
          dthis = .Item("l").ToString()
          pos = .Item("Pos").ToString()
          strSource = "s=" & .Item("s").ToString()
          ' With Option Strict Off the cell value is converted to Integer implicitly. A
          ' non-numeric EntryId throws and ends the run through the Catch.
          EntryId = .Item("EntryId")
        End With
        ' "æ" is written "ae", in the same way as MedToEnglish does.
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
          ' An existing Morph row with this lemma and Pos keeps it from being added again.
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
      ' The whole dataset is written to the shared MorphDict path, including any rows added
      ' earlier by other code.
      tdlMorphDict.WriteXml(strMorphDictFile)
      Call Logging("Added " & numAdded & " lemma's from MED to MorphDict", True)

      ' Show that there were no problems
      MorphDictXmlToTdlMED = True
    Catch ex As Exception
      HandleErr("modLemmatize/MorphDictXmlToTdlMED error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

    ''' <summary>
    ''' Looks in table strTable for rows of the trimmed old lemma whose Pos fits the category list
    ''' of strPosMain. It returns the lemma and the first "BT" number found in their f. It also
    ''' returns True when nothing is found, leaving strMed "" and strLemma unchanged; only an
    ''' exception gives False.
    ''' </summary>
    Private Function MorphDictAdaptFindBT(ByVal strTable As String, ByVal strLemmaOld As String, ByVal strPosMain As String, ByRef strLemma As String, ByRef strMed As String) As Boolean
        Try
            Dim tblRow As DataRow
            Dim tblRowAll() As DataRow
            Dim strFeat As String
            Dim strPosMainList As String

            strPosMainList = MorphCatList(strPosMain, True)
            strMed = ""
            ' Quotes in the lemma are doubled so the Select filter stays valid for lemmas with an
            ' apostrophe.
            tblRowAll = tdlMorphDict.Tables(strTable).Select("l='" & MyTrim(strLemmaOld).Replace("'", "''") & "'")
            For Each tblRow In tblRowAll
                If DoLike(tblRow("Pos").ToString, strPosMainList) Then
                    strFeat = tblRow("f").ToString
                    If Regex.IsMatch(strFeat, "BT\d+") Then
                        strLemma = CStr(tblRow("l"))
                        strMed = Regex.Match(strFeat, "BT\d+").Value
                        Return True
                    End If
                End If
            Next tblRow

            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictAdaptFindBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Renames every fitting row of the old lemma to strLemma. Rows whose f has no BT number yet
    ''' get "s=" plus strMed. bChanged and intNum report only rows whose f changed, not rows that
    ''' were only renamed.
    ''' </summary>
    Private Function MorphDictAdaptOneLemmaBT(ByVal strTable As String, ByVal strLemmaOld As String, ByVal strLemma As String, ByVal strMed As String, ByVal strPosMain As String, ByRef bChanged As Boolean, ByRef intNum As Integer) As Boolean
        Try
            Dim tblRow As DataRow
            Dim tblRowAll() As DataRow
            Dim strFeat As String
            Dim strPosMainList As String

            strPosMainList = MorphCatList(strPosMain, True)
            ' Only the apostrophes are escaped; the lemma is not trimmed here, unlike in
            ' MorphDictAdaptFindBT.
            tblRowAll = tdlMorphDict.Tables(strTable).Select("l='" & strLemmaOld.Replace("'", "''") & "'")
            For Each tblRow In tblRowAll
                If DoLike(tblRow("Pos").ToString, strPosMainList) Then
                    tblRow("l") = strLemma

                    strFeat = tblRow("f").ToString
                    If Not Regex.IsMatch(strFeat, "BT\d+") Then
                        AddSemiStack(strFeat, "s=" & strMed, False, ";")
                        tblRow("f") = strFeat

                        bChanged = True
                        intNum += 1
                    End If
                End If
            Next tblRow

            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictAdaptOneLemmaBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A chain of optional steps, each behind its own dialog. Cancel on any Yes/No/Cancel dialog
    ''' returns False, and the steps finished before it stay saved because each step writes the
    ''' MorphDict itself. In f, a dictionary number is kept as "s=MED…" or "s=OED…", and most steps
    ''' add one only when none is present, so running a step again does not stack numbers.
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
        Dim intMO, intMD, intMax, intML, intJ As Integer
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
        ' Despite its name, this counts Morph rows that were added or changed in most steps, not
        ' only deletions.
        Dim intToDelete As Integer = 0
        Dim intChanged As Integer = 0

        Try
            If tdlMorphDict Is Nothing Then
                Logging("The morphdict is not opened", True)
                MorphDictAdaptMed = False
                Exit Function
            End If

            ' The same relative path is tried on U: first and then on D:, so when both exist the
            ' U: copy is used. GetFullPath leaves these paths as they are on Windows; under Mono
            ' it puts them below the working folder, where File.Exists can find them.
            If File.Exists(Path.GetFullPath("U:" & strMedFile)) Then
                strMedFile = Path.GetFullPath("U:" & strMedFile)
            ElseIf File.Exists(Path.GetFullPath("D:" & strMedFile)) Then
                strMedFile = Path.GetFullPath("D:" & strMedFile)
            Else
                Logging("Could not find MED dictionary: " & strMedFile, True)
                MorphDictAdaptMed = False
                Exit Function
            End If

            '-------------------------------------------------------------------------------------------------------------
            ' the MED data is contained in a dataset
            '-------------------------------------------------------------------------------------------------------------
            Status("Opening MED combined...", -1)
            If Not ReadDataset("OEdict.xsd", strMedFile, tdlOEdict) Then
                Logging("Could not open MED combined", True)
                MorphDictAdaptMed = False
                Exit Function
            End If

            '-------------------------------------------------------------------------------------------------------------
            ' Indicate which subset has to be used
            '-------------------------------------------------------------------------------------------------------------
            Select Case strType.ToLower
                ' Only "verb" or "verbs" sets a filter. Any other strType leaves strConstr "",
                ' which Select treats as no filter, so step 7 then walks every MED Entry.
                Case "verbs", "verb"
                    strConstr = "Pos = 'VB'"
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("1. Would you like to delete superfluous entries from [Morph]?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                ' Step 1 removes duplicate Morph lemma rows for a form, keeping the one that
                ' carries the lemma row's own MED number.
                Case MsgBoxResult.Yes
                    '-------------------------------------------------------------------------------------------------------------
                    ' Make a shadow copy of the [Morph] table
                    '-------------------------------------------------------------------------------------------------------------
                    dsnXml = Nothing
                    ' A separate dataset is used as a shadow copy, so lookups by hyphen-free form
                    ' do not see the edits made to the live table below.
                    If Not CreateDataSet("MorphDict.xsd", dsnXml) Then
                        MorphDictAdaptMed = False
                        Exit Function
                    End If

                    ' The shadow copy holds every Morph row with hyphens removed from Vern and l.
                    ' The live table also loses the hyphens in Vern, but keeps them in l.
                    lxrAll = tdlMorphDict.Tables("Morph").Select("", "l ASC")
                    Status("Shadow copy...", -1)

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
                        If InStr(lxrAll(intML).Item("Vern").ToString, "-") > 0 Then
                            lxrAll(intML).Item("Vern") = lxrAll(intML).Item("Vern").ToString.Replace("-", "")
                        End If
                    Next

                    ' Only VB lemmas whose f starts with a MED number are checked for duplicates.
                    lxrAll = tdlMorphDict.Tables("Morph").Select("Label='VB' AND f LIKE 's=MED*'", "l ASC")
                    For intML = 0 To lxrAll.Length - 1
                        dtrCurrent = lxrAll(intML)
                        strInvs = dtrCurrent.Item("f").ToString
                        strPrevious = dtrCurrent.Item("l").ToString

                        intMD = ((intML + 1) * 100) \ lxrAll.Length
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                        ' The MED number of this lemma row decides which of the duplicates
                        ' survives.
                        If Regex.IsMatch(strInvs, "MED\d+") Then
                            strMED = Regex.Match(strInvs, "MED\d+").Value
                        Else
                            strMED = ""
                        End If
                        strCurrent = ""
                        If strMED <> "" Then
                            If InStr(strPrevious, "-") = 0 Then
                                lxrRows = dsnXml.Tables("Morph").Select("Label='VB' AND Vern='" & strPrevious & "'")
                            Else
                                lxrRows = dsnXml.Tables("Morph").Select("Label='VB' AND (Vern='" & strPrevious & "' OR Vern='" & strPrevious.Replace("-", "") & "')")
                            End If
                            intMO = -1
                            bFound = False
                            ' The search runs from the last candidate backwards, so the candidate
                            ' kept is the last one carrying the same MED number, or the first
                            ' candidate when none does.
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
                                ' When that lemma differs from the kept row's and contains a
                                ' hyphen, every Morph and VernPos row using the hyphenated lemma
                                ' is renamed to the kept row's lemma.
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
                    ' The marked rows are deleted, and AcceptChanges commits the deletions before
                    ' saving.
                    For intML = lxrAll.Length - 1 To 0 Step -1
                        lxrAll(intML).Delete()
                    Next intML
                    tdlMorphDict.AcceptChanges()

                    Logging("Deleted items: " & intToDelete, True)

                    '-------------------------------------------------------------------------------------------------------------
                    ' Save the adapted morphlogical dictionary
                    '-------------------------------------------------------------------------------------------------------------
                    Status("Saving: " & strMorphDictFile, -1)
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select

            ' Step 2 links each VernPos row to its Morph lemma row through MorphId.
            Select Case MsgBox("2. Would you like to set @MorphId links in [VernPos]?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    '-------------------------------------------------------------------------------------------------------------
                    ' Walk through the whole of the VernPos and set MorphId correctly, if possible
                    '-------------------------------------------------------------------------------------------------------------
                    lxrpos = tdlMorphDict.Tables("VernPos").Select("", "l ASC")
                    strPrevious = ""
                    intMax = lxrpos.Length
                    intMorphId = -1
                    strMED = ""
                    ' VernPos is walked sorted by lemma. The Morph lookup is redone only when the
                    ' lemma or its MED/OED number changes, so a run of rows with the same pair
                    ' reuses intMorphId.
                    For intML = 0 To intMax - 1
                        If strPrevious <> lxrpos(intML)("l").ToString OrElse
                                strMED <> Regex.Match(lxrpos(intML)("f").ToString, "(M|O)ED\d+").Value Then
                            strPrevious = lxrpos(intML)("l").ToString
                            strMED = Regex.Match(lxrpos(intML)("f").ToString, "(M|O)ED\d+").Value

                            ' Only VB lemma rows (t='l') can be link targets.
                            lxrAll = tdlMorphDict.Tables("Morph").Select("Label='VB' AND l='" & strPrevious & "' AND t='l'")
                            If lxrAll.Length = 0 Then
                                intMorphId = -1
                            ElseIf lxrAll.Length > 1 Then
                                ' With several lemma rows, the one carrying the same MED or OED
                                ' number wins.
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
                                        ' A MED entry found this way produces a new VB lemma row
                                        ' in Morph with "s=" plus the number. Its new MorphId
                                        ' becomes the link for this lemma.
                                        If lxrentries.Length > 0 Then
                                            lngEntryID = lxrentries(0)("EntryId")
                                            strCurrentPos = "VB"
                                            strCurrentVern = strPrevious
                                            dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                            dtrCurrent("EntryId") = lngEntryID
                                            dtrCurrent("Vern") = strCurrentVern
                                            dtrCurrent("Pos") = strCurrentPos
                                            dtrCurrent("Label") = strCurrentPos
                                            dtrCurrent("l") = strPrevious
                                            dtrCurrent("f") = "s=" & strMED
                                            dtrCurrent("t") = "l"
                                            intMorphId = dtrCurrent("MorphId").ToString
                                            intToDelete += 1
                                        Else
                                            ' Numbers without any MED entry are logged as
                                            ' tab-separated lines, except OED numbers.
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
                        ' The percentage is computed over all VernPos rows, including those that
                        ' reused the previous lookup.
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                        ' Only rows without a link (empty, -1 or 0) receive intMorphId, which may
                        ' itself be -1. A Src that mentions MorphId is then set to "Auto".
                        If lxrpos(intML)("MorphId").ToString = "" OrElse lxrpos(intML)("MorphId").ToString = "-1" OrElse lxrpos(intML)("MorphId").ToString = "0" Then
                            lxrpos(intML)("MorphId") = intMorphId
                            If lxrpos(intML)("Src").ToString Like "*MorphId*" Then
                                lxrpos(intML)("Src") = "Auto"
                            End If
                        End If
                    Next intML
                    '
                    Status("Saving: " & strMorphDictFile, -1)
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            If MsgBox("3. Load csv file with matches between [Morph] and MED?", vbYesNo) = MsgBoxResult.Yes Then
                ' Step 3 reads tab-separated match files. The file dialog is shown again after
                ' each file until GetFileName returns False, so several files can be loaded in
                ' turn.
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
                            ' The columns are 0 form, 1 tag, 2 current lemma, 3 new lemma and 4
                            ' dictionary number. A line with fewer than five tab fields throws,
                            ' and the Catch ends the whole method with False.
                            Dim strFields() As String = Split(strLines(intML), vbTab)
                            ' Initialize
                            strCurrent = strFields(2)
                            strCurrentPos = strFields(1)
                            strCurrentVern = strFields(0)
                            strPrevious = strFields(3)
                            strMED = strFields(4) ' The number for finding OED data

                            ' Look for matching lemma in [Morph]
                            lxrAll = tdlMorphDict.Tables("Morph").Select("t='l' AND l='" & strCurrent & "'")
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
                                ' The list rows of the old lemma are renamed and numbered, unless
                                ' they already carry a number.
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
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("l='" & strCurrent & "'")
                                ' [VernPos] rows are selected by the old lemma from field 2 and
                                ' get the new lemma from field 3.
                                For intJ = 0 To lxrpos.Length - 1
                                    With lxrpos(intJ)
                                        strInvs = .Item("f").ToString
                                        If Not DoLike(strInvs, "*[OM]ED*") Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            .Item("f") = strInvs
                                            .Item("l") = strPrevious
                                            ' Each changed VernPos row is relinked to the lemma
                                            ' row found above.
                                            If .Item("MorphId").ToString <> intMorphId.ToString Then
                                                .Item("MorphId") = intMorphId
                                            End If
                                            intChanged += 1
                                        End If
                                    End With
                                Next intJ
                            End If
                        End If
                    Next intML
                    ' Saving depends on intToDelete, which here counts only the non-lemma Morph
                    ' rows changed for this file.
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
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                ' Step 4 fills missing MED numbers in two passes: first from other Morph rows,
                ' then from the MED LexFun table.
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
                    ' Part a: a verb row other than a lemma row, with a hyphenated lemma and no
                    ' number, looks for the VB lemma row spelled without hyphens. Lemma "a-risen"
                    ' looks for "arisen", and every V* row of "a-risen" is then renamed "arisen".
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
                                    ' The number of the first hyphen-free lemma row is copied to
                                    ' rows that have none.
                                    strMED = Regex.Match(strInvs, "(O|M)ED\d+").Value
                                    ' Then change all relevant fields and lemma's
                                    lxrAll = tdlMorphDict.Tables("Morph").Select("Label LIKE 'V*' AND l='" & strCurrent & "'")
                                    For intJ = 0 To lxrAll.Length - 1
                                        lxrAll(intJ)("l") = strPrevious
                                        strInvs = lxrAll(intJ)("f").ToString
                                        If Not strInvs Like "*[OM]ED*" Then
                                            AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                            lxrAll(intJ)("f") = strInvs
                                        End If
                                        ' Every renamed row is counted, whether or not its f
                                        ' changed.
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
                    ' Part b: each VB lemma row without a number is looked up as a VB form in the
                    ' MED LexFun table.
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
                                ' A lemma not found as a VB form is tried again without hyphens.
                                ' The hyphen-free spelling is then also used for the Morph and
                                ' VernPos lookups below.
                                If lxrs.Length = 0 AndAlso InStr(strCurrent, "-") > 0 Then
                                    strCurrent = strCurrent.Replace("-", "")
                                    lxrs = tdlOEdict.Tables("LexFun").Select("lf='VB' AND lv='" & strCurrent & "'")
                                End If
                                If lxrs.Length > 0 Then
                                    ' Walk through all lxrs to get the s values
                                    strMED = ""
                                    For intJ = 0 To lxrs.Length - 1
                                        ' The numbers of all parent entries are collected with ";"
                                        ' as the separator, so a form listed under two MED entries
                                        ' records both numbers.
                                        AddSemiStack(strMED, lxrs(intJ).GetParentRow("Entry_LexFun")("s").ToString, True, ";")
                                    Next intJ
                                    '-------------------------------------------------------------------------------------------------------------
                                    ' Look for the same lemmas in Morph, and change the [Morph].f (only if no [OM]ED identifiers are used there)
                                    '-------------------------------------------------------------------------------------------------------------
                                    strPrevious = lxrs(0).GetParentRow("Entry_LexFun")("l").ToString
                                    ' The lemma row takes the lemma of the first matching MED
                                    ' entry, together with the collected numbers.
                                    strInvs = .Item("f").ToString
                                    AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                    .Item("f") = strInvs
                                    .Item("l") = strPrevious
                                    intMorphId = .Item("MorphId").ToString
                                    intToDelete += 1

                                    ' The list rows and VernPos rows are searched under
                                    ' strCurrent, which may be the hyphen-free spelling.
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
                                    lxrpos = tdlMorphDict.Tables("VernPos").Select("l='" & strCurrent & "'")
                                    For intJ = 0 To lxrpos.Length - 1
                                        With lxrpos(intJ)
                                            strInvs = .Item("f").ToString
                                            If Not DoLike(strInvs, "*[OM]ED*") Then
                                                AddSemiStack(strInvs, "s=" & strMED, False, ";")
                                                .Item("f") = strInvs
                                                .Item("l") = strPrevious
                                                If .Item("MorphId").ToString <> intMorphId.ToString Then
                                                    .Item("MorphId") = intMorphId
                                                End If
                                                intChanged += 1
                                            End If
                                        End With
                                    Next intJ
                                Else
                                    ' An unmatched lemma is logged in the same five-column order
                                    ' that the csv steps read: form, label, lemma, "-", "-".
                                    Logging(.Item("Vern").ToString & vbTab & .Item("Label").ToString & vbTab & .Item("l").ToString & vbTab & "-" & vbTab & "-", True)
                                End If
                            End If
                        End With
                    Next intML

                    '-----------------------------------------------------------------------------------------------------
                    ' Report to user
                    '-----------------------------------------------------------------------------------------------------
                    If intToDelete > 0 Then
                        ' The VernPos count is logged even though saving depends on the Morph
                        ' count only.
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
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                ' Step 5: every MED VB entry stamps its number onto the Morph lemma row of the
                ' same spelling, if that row has none, and then onto that lemma's list rows and
                ' VernPos rows.
                Case MsgBoxResult.Yes
                    lxrentries = tdlOEdict.Tables("Entry").Select("Pos='VB'")
                    For intML = 0 To lxrentries.Length - 1
                        strPrevious = lxrentries(intML)("l").ToString
                        strMED = lxrentries(intML)("s").ToString
                        intMD = ((intML + 1) * 100) \ lxrentries.Length
                        Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                        ' get the current row from [Morph]
                        lxrAll = tdlMorphDict.Tables("Morph").Select("l='" & strPrevious & "' AND t='l'")
                        ' Only the first lemma row found is used.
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

                                        ' VernPos rows are relinked to the lemma row even when
                                        ' they already carried a number.
                                        If .Item("MorphId").ToString <> intMorphId.ToString Then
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
                    ' Part 2 spreads the number of every VB lemma row that has a MED number to its
                    ' list rows and VernPos rows, and relinks those VernPos rows.
                    For intML = 0 To lxrAll.Length - 1
                        intMD = ((intML + 1) * 100) \ lxrAll.Length
                        Status("MorphDictAdapt " & intMD & "%", intMD)

                        With lxrAll(intML)
                            strInvs = .Item("f").ToString
                            strPrevious = .Item("l").ToString
                            ' Only MED numbers qualify here; a lemma row with only an OED number
                            ' is skipped.
                            If DoLike(strInvs, "*s=MED*") Then ' This row can be adapted
                                strMED = Regex.Match(strInvs, "MED\d+").Value
                                intMorphId = .Item("MorphId").ToString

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

                                        If .Item("MorphId").ToString <> intMorphId.ToString Then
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
                    tdlMorphDict.WriteXml(strMorphDictFile)
                Case MsgBoxResult.No
            End Select


            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("6a. Would you like to adapt the lemma's in [VernPos] (using L)?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    ' Step 6a looks up each VernPos lemma without a number as a VB form (Vern) in
                    ' Morph, first as written and then without hyphens.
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
                            If lxrAll.Length = 0 AndAlso InStr(strCurrent, "-") > 0 Then
                                lxrAll = tdlMorphDict.Tables("Morph").Select("Vern='" & strCurrent.Replace("-", "") & "' AND Label = 'VB'")
                            End If
                            If lxrAll.Length > 0 Then
                                strPrevious = lxrAll(0)("l").ToString
                                intMorphId = lxrAll(0)("MorphId").ToString
                                strInvs = lxrAll(0).Item("f").ToString
                                strMED = Regex.Match(strInvs, "MED\d+").Value
                                Logging(strCurrent & vbTab & strPrevious & vbTab & strMED, True)
                                ' Every VernPos row with that lemma, not only the current one,
                                ' takes the Morph row's lemma, number and MorphId. Rows already
                                ' numbered are skipped, so later rows of the same lemma fail the
                                ' number test and are passed over.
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
                        ' Pending changes are committed before saving.
                        tdlMorphDict.AcceptChanges()
                        tdlMorphDict.WriteXml(strMorphDictFile)
                    End If
                Case MsgBoxResult.No
            End Select

            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            '---------------------------------------------------------------------------------------------------------------
            Select Case MsgBox("6b. Would you like to adapt the lemma's in [VernPos] (Using VB)?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes
                    ' Step 6b works like 6a, but the lookup key is the VernPos form (Vern) instead
                    ' of its lemma, and OED numbers are taken as well as MED numbers.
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
                                ' Every VernPos row with the current row's lemma is updated.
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
                ' Step 6c reads match files for VernPos, in the same five columns as step 3, until
                ' GetFileName returns False.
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

                            ' Lines with an empty or "-" new lemma, or an empty number, are
                            ' skipped.
                            If strPrevious <> "" AndAlso strMED <> "" AndAlso strPrevious <> "-" AndAlso strMED <> "" Then
                                ' Only rows with the exact form and old lemma are changed, and
                                ' only those that have no number yet.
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
                                            ' a. Morph is checked for any row of the new lemma
                                            ' that already has a number; the first such row
                                            ' supplies the MorphId.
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
                                                    dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                                    dtrCurrent("EntryId") = lngEntryID
                                                    dtrCurrent("Vern") = strCurrentVern
                                                    dtrCurrent("Pos") = strCurrentPos
                                                    dtrCurrent("Label") = strCurrentPos
                                                    dtrCurrent("l") = strPrevious
                                                    dtrCurrent("f") = "s=" & strMED
                                                    dtrCurrent("t") = "l"
                                                    intMorphId = dtrCurrent("MorphId").ToString
                                                    intToDelete += 1
                                                    lxrpos(intJ)("MorphId") = intMorphId
                                                ElseIf strMED Like "OED*" Then
                                                    lxrpos(intJ)("MorphId") = -1
                                                Else
                                                    ' An exception must be made, so notify the user
                                                    Logging(strLines(intML), True)
                                                End If
                                            Else
                                                ' intL still holds the index where the search
                                                ' stopped on a numbered row.
                                                intMorphId = lxrAll(intL)("MorphId").ToString
                                                lxrpos(intJ)("MorphId") = intMorphId
                                            End If
                                        End If
                                    Next intJ
                                End If
                            End If
                        End If
                    Next intML
                    ' Saving depends only on new Morph rows.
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
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                ' Step 7: for every selected MED Entry, each LexFun form gets a Morph row with
                ' that form, its first tag as Label and Pos, the entry's lemma and "s=" plus the
                ' number. This is skipped when a Morph row with that form and label already
                ' carries the same number.
                Case MsgBoxResult.Yes
                    intToDelete = 0
                    intChanged = 0
                    ' Get all MED entries with condition strConstr
                    lxrentries = tdlOEdict.Tables("Entry").Select(strConstr)
                    intMax = lxrentries.Length
                    For intL = 0 To intMax - 1
                        With lxrentries(intL)
                            strPrevious = .Item("l").ToString
                            strMED = .Item("s").ToString
                            lngEntryID = .Item("EntryId").ToString
                            intMD = ((intL + 1) * 100) \ intMax
                            Status("MorphDictAdaptMed " & Left(strPrevious, 3) & " " & intMD & "%", intMD)

                            lxrs = tdlOEdict.Tables("LexFun").Select("EntryId=" & lngEntryID)
                            For intML = 0 To lxrs.Length - 1

                                ' lf can hold features after the tag, such as "VBP;number=pl". The
                                ' tag becomes the Label, and f becomes "s=" plus the number
                                ' followed by those features.
                                strMatches = Split(lxrs(intML)("lf").ToString, ";")
                                strCurrentVern = lxrs(intML)("lv").ToString

                                ' Forms starting with "-" (suffixes) or containing a comma are
                                ' skipped.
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
                                    ' Only verb tags create rows. A VBN form is matched against
                                    ' VBN or VAN rows, and each new VBN row gets a VAN twin with
                                    ' the same data.
                                    If strCurrentPos Like "V*" Then
                                        If strCurrentPos = "VBN" Then
                                            strConstr = "(Label = 'VBN' OR Label = 'VAN') AND Vern='" & strCurrentVern & "'"
                                        Else
                                            strConstr = "Label = '" & strCurrentPos & "' AND Vern='" & strCurrentVern & "'"
                                        End If
                                        lxrRows = tdlMorphDict.Tables("Morph").Select(strConstr, "Vern ASC, Pos ASC, l ASC")
                                        If lxrRows.Length = 0 Then
                                            dtrCurrent = AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                                            dtrCurrent("EntryId") = lngEntryID
                                            dtrCurrent("Vern") = strCurrentVern
                                            dtrCurrent("Pos") = strCurrentPos
                                            dtrCurrent("Label") = strCurrentPos
                                            dtrCurrent("l") = strPrevious
                                            dtrCurrent("f") = strInvs
                                            ' t is "l" when the form equals the lemma, and "d"
                                            ' otherwise.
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
                                            For intJ = 0 To lxrRows.Length - 1
                                                ' An existing row blocks a new one only when it
                                                ' carries the same number. Another number for the
                                                ' same form and label still leads to an extra row.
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
                    intToDelete = 0
                    intChanged = 0
                    ' Step 8 tries to give a lemma and number to Morph rows that have none. A row
                    ' whose f is null does not satisfy NOT LIKE and is not selected, unlike in the
                    ' checks further down.
                    lxrRows = tdlMorphDict.Tables("Morph").Select("(f NOT LIKE '*s=MED*') AND (f NOT LIKE '*s=OED*') ")
                    intMax = lxrRows.Length
                    For intML = 0 To intMax - 1
                        dtrCurrent = lxrRows(intML)
                        strCurrent = dtrCurrent("l").ToString
                        strPrevious = ""
                        ' A one-slot array holding Nothing. TryGetMEDlemma always replaces it with
                        ' a Select result, because its spelling list holds at least the old lemma.
                        lxrentries = New DataRow(0) {}
                        strCurrentVern = dtrCurrent("Vern").ToString
                        intMD = ((intML + 1) * 100) \ intMax
                        Status("MorphDictAdaptMed " & Left(strCurrent, 3) & " " & intMD & "%", intMD)
                        If Not TryGetMEDlemma(strCurrentVern, strCurrent, strPrevious, strMED, lxrentries) Then
                            MorphDictAdaptMed = False
                            Exit Function
                        End If
                        ' The first MED entry found gives the new lemma and number. The row's f
                        ' keeps any number it already had.
                        If lxrentries.Length > 0 Then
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
                            ' The VernPos rows of this form, tag and old lemma follow the change,
                            ' or are created when missing.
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
                ' Step 9 reads only one file, unlike steps 3 and 6c.
                If GetFileName(frmMain.OpenFileDialog1, GetDocDir, strFile, "tab-separated text file (*.csv)|*.csv") Then
                    strLines = File.ReadAllLines(strFile)
                    intToDelete = 0
                    intChanged = 0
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

                            ' Every Morph row with this form, label and old lemma is renamed. Each
                            ' one also brings its VernPos rows in line through
                            ' MorphDictAdaptVernPos.
                            lxrAll = tdlMorphDict.Tables("Morph").Select("Vern = '" & strCurrentVern & "' AND Label = '" & strCurrentPos & "' AND l = '" & strCurrent & "'")
                            For intJ = 0 To lxrAll.Length - 1
                                dtrCurrent = lxrAll(intJ)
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

            ' In this file, "-" as the new lemma deletes the matching VernPos rows. Otherwise, the
            ' Morph row with this form, tag and new lemma supplies the MorphId (or -1 when
            ' missing), and MorphDictAdaptVernPos adds or updates the VernPos row.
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
                            strInvs = "s=" & strMED
                            If strPrevious = "-" Then
                                lxrpos = tdlMorphDict.Tables("VernPos").Select("Vern='" & strCurrentVern & "' AND Pos='" & strCurrentPos & "' AND l='" & strCurrent & "'")
                                If lxrpos.Length > 0 Then
                                    For intJ = lxrpos.Length - 1 To 0 Step -1
                                        lxrpos(intJ).Delete()
                                    Next intJ
                                    intChanged += lxrpos.Length
                                    ' Deletions are committed at once, so later lines of the file
                                    ' no longer select the deleted rows.
                                    tdlMorphDict.AcceptChanges()
                                End If
                            Else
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
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    ' Builds an HTML table of every Morph row and then every VernPos row without a
                    ' MED or OED number (or with a null f). Each row shows the lemma and number
                    ' that TryGetMEDlemma suggests, or "-" when there is no suggestion.
                    strResult.Add("<html><body><table><tr><td>Vern</td><td>Pos</td>" _
                                                                  & "<td>Lemma</td><td>Suggestion</td><td>MED</td></tr>", "")
                    lxrRows = tdlMorphDict.Tables("Morph").Select("(f IS Null) OR ( (f NOT LIKE '*s=MED*') AND (f NOT LIKE '*s=OED*') )")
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
                                ' The second test catches the one-slot placeholder array.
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
                    ' The report is shown in the report tab, and nothing is saved by this step.
                    frmMain.wbReport.DocumentText = (strResult.Text)
                    frmMain.TabControl1.SelectedTab = frmMain.tpReport
                Case MsgBoxResult.No
            End Select

            Select Case MsgBox("Would you like to copy [Morph] information to [VernPos]?", vbYesNoCancel)
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    ' VernPos rows without a number take l and f from the first Morph row with the
                    ' same form and label.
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
                            dtrCurrent("l") = lxrAll(0)("l").ToString
                            dtrCurrent("f") = lxrAll(0)("f").ToString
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
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    intToDelete = 0
                    ' Each Morph row with a MED number is checked. When the MED LexFun table lists
                    ' this form and tag under an entry with the same number, that entry's lemma
                    ' replaces a different l (logged with "a"). Otherwise the entry with that
                    ' number gives the lemma, but only for lemmas without a hyphen (logged with
                    ' "b").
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
                                bFound = False
                                For intJ = 0 To lxrs.Length - 1
                                    If lxrs(intJ).GetParentRow("Entry_LexFun").Item("s").ToString = strMED Then
                                        bFound = True
                                        Exit For
                                    End If
                                Next intJ

                                If bFound Then
                                    ' intJ still holds the index where the loop stopped on the
                                    ' match.
                                    strPrevious = lxrs(intJ).GetParentRow("Entry_LexFun").Item("l").ToString
                                    If strPrevious <> strCurrent Then
                                        Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & strPrevious & vbTab & strMED & vbTab & "a", True)
                                        dtrCurrent("l") = strPrevious
                                        intToDelete += 1
                                    End If
                                Else
                                    ' There is no row in LexFun with the same lv and lf and this MED number
                                    lxrentries = tdlOEdict.Tables("Entry").Select("s='" & strMED & "'")
                                    If lxrentries.Length > 0 Then
                                        strPrevious = lxrentries(0)("l").ToString
                                        If strPrevious <> strCurrent AndAlso InStr(strCurrent, "-") = 0 Then
                                            Logging(strCurrentVern & vbTab & strCurrentPos & vbTab & strCurrent & vbTab & strPrevious & vbTab & strMED & vbTab & "b", True)
                                            dtrCurrent("l") = strPrevious
                                            intToDelete += 1
                                        End If
                                    Else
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
                Case MsgBoxResult.Cancel
                    MorphDictAdaptMed = False
                    Exit Function
                Case MsgBoxResult.Yes, MsgBoxResult.OK
                    intChanged = 0
                    ' The same check as the "b" case above, for VernPos rows: the MED entry with
                    ' the row's number decides the lemma of a lemma without a hyphen.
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
            HandleErr("modLemmatize/MorphDictAdaptMed error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            MorphDictAdaptMed = False
        End Try
    End Function




    ' 20170702-
    Public Function CheckMedNumber(strVern As String, strLabel As String, strLemma As String, strF As String) As Boolean
        ' Makes sure Morph holds a row for form strVern with label strLabel, lemma strLemma and
        ' the dictionary number in strF. The form is tried as given and then in two tagged
        ' spellings. With no row at all, a new lemma row is added; with exactly one row, its lemma
        ' is set and its number replaced. It returns False only for empty input, input without a
        ' number, or an error.
        Dim strMEDorOED As String = GetMEDorOED(strF)
        Try
            ' A strF without any MED, OED or BT number is refused.
            If strVern = "" OrElse strLabel = "" OrElse strF = "" OrElse strMEDorOED = "" Then Return False
            ' 20170827
            Dim dtrMorph As DataRow() = tdlMorphDict.Tables("Morph").Select($"Vern='{strVern.Replace("'", "''")}' AND Label='{strLabel.Replace("'", "''")}'")
            ' 20220317
            If dtrMorph.Length = 0 Then dtrMorph = tdlMorphDict.Tables("Morph").Select($"Vern='{StringOEtoTagged(strVern, True).Replace("'", "''")}' AND Label='{strLabel.Replace("'", "''")}'")
            ' Each fallback spelling is tried only when the previous lookup found nothing.
            If dtrMorph.Length = 0 Then dtrMorph = tdlMorphDict.Tables("Morph").Select($"Vern='{StringOEtoTagged(strVern, False).Replace("'", "''")}' AND Label='{strLabel.Replace("'", "''")}'")
            Dim bFound As Boolean = False
            ' A row counts as matching only when both its number and its lemma agree.
            For i As Integer = 0 To dtrMorph.Length - 1
                ' 20200722-
                If GetMEDorOED(dtrMorph(i).Item("f").ToString) = strMEDorOED AndAlso
                    dtrMorph(i).Item("l").ToString = strLemma Then bFound = True : Exit For
            Next
            If Not bFound Then
                ' 20170827
                Select Case dtrMorph.Length
                    Case 0
                        ' A row added here has no MED entry behind it, so EntryId is -1.
                        With AddOneDataRow(tdlMorphDict, "Morph", "MorphId", "MorphList", True)
                            .Item("EntryId") = -1
                            .Item("Vern") = strVern
                            .Item("Pos") = strLabel
                            .Item("Label") = strLabel
                            .Item("l") = strLemma
                            .Item("f") = strF
                            .Item("t") = "l"
                        End With
                    Case 1
                        With dtrMorph(0)
                            .Item("l") = strLemma
                            ' Every dictionary item in f is replaced, while other features stay.
                            ' "s=MED123;number=pl" with the new number OED45 becomes
                            ' "s=OED45;number=pl".
                            Dim arrF As String() = Split(dtrMorph(0).Item("f").ToString, ";")
                            For k As Integer = 0 To arrF.Length - 1
                                If DoLike(arrF(k), "s=[OM]ED*|s=BT*") Then arrF(k) = "s=" & strMEDorOED
                            Next k
                            strF = Join(arrF, ";")
                            .Item("f") = strF
                        End With
                    Case Else
                        Stop
                End Select
            End If
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/CheckMedNumber error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A MED or OED number takes priority. A BT number is returned only when neither is present,
    ''' and "" when there is none. "s=BT12;s=MED34" gives "MED34".
    ''' </summary>
    Public Function GetMEDorOED(strIn As String) As String
        Dim strOut As String = ""
        Try
            strOut = _
                Regex.Match(strIn, "(M|O)ED\d+").Value
            If strOut = "" Then strOut = Regex.Match(strIn, "BT\d+").Value
            Return strOut
        Catch ex As Exception
            HandleErr("modLemmatize/GetMEDorOED error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Tests a letter context for MakeMEDlemmaList: "C" means a consonant, "V" a vowel and "N" one
    ''' of b, f, m or p; any other pattern must equal the text exactly. An empty text or pattern
    ''' always matches. MatchEnv("t","C") is True and MatchEnv("e","C") is False.
    ''' </summary>
    Private Function MatchEnv(strIn As String, strPattern As String) As Boolean
        Dim strV As String = "aeiouy"
        Dim strC As String = "bcdfghjklmnpqrstvwxz"
        Dim strN As String = "bfmp"
        Try
            If strIn = "" OrElse strPattern = "" Then Return True
            If strPattern = "C" Then Return InStr(strC, strIn) > 0
            If strPattern = "V" Then Return InStr(strV, strIn) > 0
            If strPattern = "N" Then Return InStr(strN, strIn) > 0
            Return strIn = strPattern
        Catch ex As Exception
            HandleErr("modLemmatize/MatchEnv error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries each spelling from MakeMEDlemmaList in order, first as a VB Entry lemma and then as a
    ''' VB form in LexFun; the first hit sets strLemma, strMed and dtrEntry. Afterwards every LexFun
    ''' row with the form strVern and a V* tag overrides them, so the last such row wins and is
    ''' logged. With no hit at all, strLemma holds the last spelling tried and dtrEntry an empty
    ''' result.
    ''' </summary>
    Private Function TryGetMEDlemma(strVern As String, strLemmaOld As String, ByRef strLemma As String,
        ByRef strMed As String, ByRef dtrEntry() As DataRow) As Boolean
        Dim dtrLexFun() As DataRow
        Dim cllLemma As New StringColl
        Try
            If Not MakeMEDlemmaList(strVern, strLemmaOld, cllLemma) Then Return False
            For i As Integer = 0 To cllLemma.Count - 1
                strLemma = cllLemma(i)
                dtrEntry = tdlOEdict.Tables("Entry").Select("l='" & strLemma & "' AND Pos='VB'")
                ' 20200728:
                ' NB: If no VB but a VBG and verb lemma, then try that
                If dtrEntry.Length = 0 Then
                    ' A spelling that is no VB lemma may still be listed as a VB form of another
                    ' entry, which is then used.
                    dtrLexFun = tdlOEdict.Tables("LexFun").Select($"lv='{strLemma}' AND lf='VB'")
                    If dtrLexFun.Length > 0 Then
                        dtrEntry = tdlOEdict.Tables("Entry").Select("EntryId = " & dtrLexFun(0).Item("EntryId").ToString)
                    End If
                End If
                If dtrEntry.Length > 0 Then
                    strLemma = dtrEntry(0).Item("l").ToString
                    strMed = dtrEntry(0).Item("s").ToString
                    Exit For
                End If
            Next i
            ' 20200731: look in LexFun for MED verb form
            dtrLexFun = tdlOEdict.Tables("LexFun").Select($"lv='{strVern}'")
            ' This search runs even after a hit above and replaces it.
            If dtrLexFun.Length > 0 Then
                For i = 0 To dtrLexFun.Length - 1
                    If dtrLexFun(i).Item("lf").ToString Like "V*" Then
                        dtrEntry = tdlOEdict.Tables("Entry").Select("EntryId = " & dtrLexFun(i).Item("EntryId").ToString)
                        If dtrEntry(0).Item("Pos").ToString = "VB" Then
                            strLemma = dtrEntry(0).Item("l").ToString
                            strMed = dtrEntry(0).Item("s").ToString
                            Logging($"Replace lemma [{strLemmaOld}] by [{strLemma}] {strMed}", True)
                        Else
                            strLemma = dtrEntry(0).Item("l").ToString
                            strMed = dtrEntry(0).Item("s").ToString
                            Logging($"Look for lemma [{strLemmaOld}] at [{strLemma}/{dtrEntry(0).Item("Pos").ToString}] {strMed}", True)
                        End If
                    End If
                Next i
            End If
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/TryGetMEDlemma error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the spellings under which a Morph lemma may appear in MED. The list holds the lemma
    ''' itself, a form without hyphens or an unchanged copy, every single substitution whose context
    ''' fits, and an extra "n" ending for every form that ends in a vowel. colLemma is cleared
    ''' first, so it holds only this lemma's spellings.
    ''' </summary>
    Public Function MakeMEDlemmaList(strVern As String, strLemmaOld As String,
    ByRef colLemma As StringColl) As Boolean
        Dim strLemma As String = "", strL As String, strF As String, strLemmaNew As String
        Dim strN As String, strM As String, intL As Integer, intLN As Integer

        ' Construct dictionary lemma from MED lemma
        Dim arrSubst() As String = {
            "w", "u", "V", "V", "y", "i", "", ' 20200725
            "C", "ie", "y", "C", "#",
            "y", "i", "V", "V", "y", "i", "C", "#",
            "y", "3", "", "",
            "ye",   "ie",       "C", "C",
            "ey",   "ei",       "C", "",
            "ey",   "ai",       "C", "C",
            "ay",   "ei",       "C", "",
            "ay",   "ai",       "C", "",
            "u",    "v",        "V", "V",
            "u",    "v",        "C", "V",
            "u",    "ou",       "C", "C",
            "ow",   "ou",       "C", "C",
            "oy",   "oi",       "C", "C",
            "dh",   "th",       "",  "",
            "ck",   "kk",       "",  "",
            "sch",  "sh",       "",  "",
            "sch",  "ssh",      "",  "",
            "s",    "ss",       "V", "V", ' 20141110
            "ns",   "nc",       "V", "V",
            "ss",   "sh",       "V", "V",
            "k",    "c",        "#", "",
            "cw",   "qu",       "",  "V",
            "ien",  "en",       "C", "",
            "in",   "en",       "C", "#",
            "yn",   "en",       "C", "#",
            "y",    "3",        "#", "V",
            "neh",  "neigh",    "#", "",
            "vm",   "um",       "#", "",
            "n",    "m",        "",  "N"
        }
        ' arrSubst is read four items at a time: the text to find, its replacement, the context
        ' before it and the context after it. A context is "C", "V", "N" or literal text checked
        ' by MatchEnv, "#" for the word edge, or "" for any.
        Try
            colLemma.Clear()
            colLemma.Add(strLemmaOld, "")
            intL = InStr(strLemmaOld, "-")
            ' A hyphenated lemma also gets its hyphen-free spelling. Without a hyphen intL is 0,
            ' and Mid from position 1 adds an unchanged copy of the lemma.
            If intL > 0 Then
                strLemmaNew = strLemmaOld.Replace("-", "")
                colLemma.Add(strLemmaNew, "")
            Else
                ' 20200725:
                If Left(strLemmaOld, 2) = "y-" Then
                    strLemmaNew = "i" & Mid(strLemmaOld, 3)
                    colLemma.Add(strLemmaNew, "")
                End If
                strLemmaNew = Mid(strLemmaOld, intL + 1)
                colLemma.Add(strLemmaNew, "")
            End If
            ' 20200725-
            For a = 0 To arrSubst.Length - 1 Step 4
                strL = arrSubst(a + 2)
                strN = arrSubst(a + 3)
                strM = arrSubst(a)
                For i = 0 To colLemma.Count - 1
                    strLemma = colLemma(i)
                    intLN = strLemma.Length
                    For intL = 1 To intLN
                        ' Each occurrence gives its own new form with only that occurrence
                        ' replaced. The rule "ck" to "kk" with no context turns "bicken" into
                        ' "bikken".
                        If Mid(strLemma, intL, strM.Length) = strM Then
                            ' The left context must fit in the text before the match and pass
                            ' MatchEnv, or be "#" with the match at position 1. The rule "k" to
                            ' "c" with "#" turns "kepen" into "cepen".
                            If strL = "" OrElse
                        (intL - 1 >= strL.Length AndAlso MatchEnv(Mid(strLemma, intL - strL.Length, strL.Length), strL)) OrElse
                        (intL = 1 AndAlso strL = "#") Then
                                ' The right context is tested on the text after the match, or it
                                ' is "#" when the match ends the word. The rule "in" to "en" with
                                ' "C" and "#" turns "comin" into "comen", because "m" is a
                                ' consonant and "in" ends the word.
                                If strN = "" OrElse
                            (strLemma.Length - intL - strM.Length >= strN.Length AndAlso MatchEnv(Mid(strLemma, intL + strM.Length, strN.Length), strN)) OrElse
                            (intL + strM.Length - 1 = strLemma.Length AndAlso strN = "#") Then
                                    strLemmaNew = Left(strLemma, intL - 1) & arrSubst(a + 1) & Mid(strLemma, intL + strM.Length)
                                    colLemma.Add(strLemmaNew, "")
                                End If
                            End If
                        End If
                    Next intL
                Next i
            Next a
            ' The bound is fixed at the start, so the forms with the added "n" are not extended
            ' again. "make" also gives "maken".
            For i = 0 To colLemma.Count - 1
                If InStr("aeiuoy", Right(colLemma(i), 1)) > 0 Then
                    strLemmaNew = colLemma(i) & "n"
                    colLemma.Add(strLemmaNew, "")
                End If
            Next i
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MakeMEDlemmaList error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Brings the VernPos rows of form strLv, tag strLf and the old lemma in line with a Morph
    ''' decision. When there are none, it adds a row with the new lemma, plus a VAN twin for VBN.
    ''' Otherwise it updates the first row and deletes the other matches. intVPnum counts the rows
    ''' added.
    ''' </summary>
    Private Function MorphDictAdaptVernPos(strLv As String, strLf As String, strLemma As String,
        strLemmaOld As String, bLemmaAmbi As Boolean, strMed As String, intMorphId As Integer, ByVal strF As String, ByRef intVPnum As Integer) As Boolean
        Dim st As String
        Dim dtrList() As DataRow
        Try
            If strLf = "VBN" Then
                ' A VBN form also matches VAN rows, because the two tags are kept as pairs.
                st = "Vern = '" & strLv & "' AND (Pos = 'VBN' OR Pos = 'VAN') AND l = '" & strLemmaOld & "'"
            Else
                st = "Vern = '" & strLv & "' AND Pos = '" & strLf & "' AND l = '" & strLemmaOld & "'"
            End If
            dtrList = tdlMorphDict.Tables("VernPos").Select(st)
            Select Case dtrList.Length
                Case 0
                    If Not MorphAddOneVernPos(strLv, strLemma, strLf, strF, "AutoMED", False, intMorphId) Then
                        Logging("MorphDictAdaptMED: could not add VernPos entry", True)
                        Return False
                    Else
                        intVPnum = intVPnum + 1
                    End If
                    If strLf = "VBN" Then
                        If Not MorphAddOneVernPos(strLv, strLemma, "VAN", strF, "AutoMED", False, intMorphId) Then
                            Logging("MorphDictAdaptMED: could not add VernPos entry", True)
                            Return False
                        Else
                            intVPnum = intVPnum + 1
                        End If
                    End If
                    Logging("Added VernPos [" & strLv & ", " & strLemma & ", " & strLf & ", " & strF & "]", True)
                Case Else
                    ' When the lemma changed and is not marked as ambiguous, every verb VernPos
                    ' row of the old lemma follows the change. Those rows also get the number when
                    ' they have none.
                    If strLemma <> strLemmaOld AndAlso
                    Not bLemmaAmbi AndAlso strLemmaOld <> strLemma Then
                        dtrList(0).Item("l") = strLemma
                        Dim dtrListL As DataRow() = tdlMorphDict.Tables("VernPos").Select(
                            "Pos LIKE 'V*' AND l='" & strLemmaOld & "'")
                        For n As Integer = 0 To dtrListL.Length - 1
                            With dtrListL(n)
                                .Item("l") = strLemma
                                strF = .Item("f").ToString
                                If Not DoLike(strF, "*[OM]ED*") Then
                                    AddSemiStack(strF, "s=" & strMed, False, ";")
                                    .Item("f") = strF
                                End If
                            End With

                        Next n
                    End If
                    strF = dtrList(0).Item("f").ToString
                    If Not DoLike(strF, "*[OM]ED*") Then
                        ' The first matching row gets the number only when it has none, and it is
                        ' always relinked to intMorphId.
                        AddSemiStack(strF, "s=" & strMed, True, ";")
                        dtrList(0).Item("f") = strF ' 20170905
                    End If
                    dtrList(0).Item("Type") = IIf(bLemmaAmbi, "LemmaAmbi", "LemmaFeat")
                    dtrList(0).Item("MorphId") = intMorphId
                    ' Do not accept multiple (deviant) entries for the same vernpos
                    If dtrList.Length > 1 Then

                        ' Rows after the first are deleted and committed at once with
                        ' AcceptChanges.
                        For i As Integer = dtrList.Length - 1 To 1 Step -1
                            dtrList(i).Delete()
                        Next
                        tdlMorphDict.AcceptChanges()
                    End If
            End Select
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictAdaptVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds VernPos from Morph. Rows are sorted by form, tag, lemma and EntryId; a row repeating
    ''' the previous hyphen-free form, label and lemma is counted as a double and skipped. Each
    ''' first row of a new key adds one VernPos row, unless a row with the same v, Pos and l already
    ''' exists. Forms with a space or comma get no row, and the whole MorphDict is saved at the end.
    ''' </summary>
    Public Function MorphDictCreateVernPos() As Boolean
        Dim strLastVern As String = "", strLastLabel As String = "", strLastLemma As String = "", intLastEntryId As Integer = 0
        Dim strLastFeat As String = "", colSub As DataRow(), i As Integer
        Dim intPc As Integer
        Dim intSkipped As Integer = 0

        Try
            If tdlMorphDict Is Nothing Then Return False
            ' The sort brings doubles next to each other, so comparing each row with the previous
            ' key is enough.
            colSub = tdlMorphDict.Tables("Morph").Select("", "Vern ASC, Pos ASC, l ASC, EntryId ASC")
            For i = 0 To colSub.Length - 1
                intPc = ((i + 1) * 100) \ colSub.Length
                Status("Creating VernPos " & intPc & "%", intPc)
                With colSub(i)
                    If strLastVern = .Item("Vern").ToString.Replace("-", "") AndAlso
                        strLastLabel = .Item("Label").ToString AndAlso
                        strLastLemma = .Item("l").ToString Then
                        ' If same vern, pos and lemma, and no entry or the same entry, then skip
                        If intLastEntryId < 0 OrElse .Item("EntryId").ToString = "" OrElse
                            intLastEntryId = CInt(.Item("EntryId").ToString) Then intSkipped += 1 : GoTo NextI
                    End If
                    ' Any repeat of the previous key is counted in intSkipped and adds no row, whatever
                    ' its EntryId.
                    If strLastVern = .Item("Vern").ToString.Replace("-", "") AndAlso
                        strLastLabel = .Item("Label").ToString AndAlso
                    strLastLemma = .Item("l").ToString Then
                        intSkipped += 1
                    Else
                        strLastVern = .Item("Vern").ToString : strLastLabel = .Item("Label").ToString
                        strLastLemma = .Item("l").ToString : strLastFeat = .Item("f").ToString
                        ' Only cases with no space and no comma
                        If InStr(strLastVern, " ") = 0 AndAlso InStr(strLastVern, ",") = 0 Then
                            If .Item("EntryId").ToString = "" Then
                                intLastEntryId = -1
                            Else
                                intLastEntryId = CInt(.Item("EntryId").ToString)
                            End If
                            ' The existing-row check uses v, which keeps hyphens, while Vern is
                            ' stored without them.
                            If tdlMorphDict.Tables("VernPos").Select(
                            "v='" & strLastVern.Replace("'", "''") & "' AND Pos='" & strLastLabel & "' AND l='" & strLastLemma.Replace("'", "''") & "'").Length = 0 Then
                                With AddOneDataRow(tdlMorphDict, "VernPos", "VernPosId", "VernPosList", True)
                                    .Item("Vern") = strLastVern.Replace("-", "")
                                    .Item("Pos") = strLastLabel
                                    .Item("Type") = IIf(strLastFeat = "", "LemmaOnly", "LemmaFeat")
                                    .Item("l") = strLastLemma
                                    .Item("f") = strLastFeat
                                    .Item("Lev") = 1
                                    ' Rows that came from a Morph row with an EntryId record that
                                    ' row's MorphId in Src.
                                    If intLastEntryId >= 0 Then .Item("Src") = "LinkToMorphId=" & colSub(i).Item("MorphId").ToString
                                    .Item("v") = strLastVern
                                End With
                            End If
                        End If
                    End If
NextI:
                End With ' 20220407/03
            Next i
            Status("Saving: " & strMorphDictFile, -1)
            tdlMorphDict.WriteXml(strMorphDictFile)
            If intSkipped > 0 Then
                Logging("MorphDictCreateVernPos: there were " & intSkipped & " double entries skipped", True)
            End If
            Status("Ready", -1)
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictCreateVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs OneMorphPropaDict on every .psdx file below strDirIn, including subfolders. Each output
    ''' is written directly in strDirOut under the input's file name, so same-named files from
    ''' different folders overwrite each other. The first failing file stops the run.
    ''' </summary>
    Public Function MorphSpreadVernPos(strDirIn As String, strDirOut As String, strLngAbbr As String, strDoTags As String) As Boolean
        Try
            If tdlMorphDict Is Nothing Then Return False

            Dim saFileIn As String() = IO.Directory.GetFiles(strDirIn, "*.psdx", IO.SearchOption.AllDirectories)
            Dim intPc As Integer
            Dim strFileIn As String, strFileOut As String
            For n As Integer = 0 To saFileIn.Count - 1
                intPc = ((n + 1) * 100) \ saFileIn.Count
                Status($"Processing {intPc}%", intPc)
                strFileIn = saFileIn(n)
                strFileOut = strDirOut & "\" & Path.GetFileName(strFileIn)
                Logging($"Morphdict [VernPos] propagation [{Path.GetFileNameWithoutExtension(strFileIn)}] ({n + 1}/{saFileIn.Count})", True)
                ' 20191106
                If Not OneMorphPropaDict(strFileIn, strFileOut, strLngAbbr, strDoTags) Then
                    Status("Error in processing: " & strFileIn, -1)
                    Return False
                End If
            Next n
            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictCreateVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function



  ''' <summary>
  ''' Rewrite variants carry a weight of at most this value. GetMorphDictMatch subtracts
  ''' (REW_BEST - weight) from a match, so a variant at this weight loses nothing.
  ''' </summary>
  Private Const REW_BEST As Integer = 10             ' highest score for a rewrite rule


  ''' <summary>
  ''' Returns a lemma only for auxiliaries and modals, decided first by tag pattern and then by how
  ''' the spelling begins. It returns True when a lemma was set and False otherwise. Period names
  ''' other than those listed give False.
  ''' </summary>
  Function MorphPosToLemma(ByVal strPeriod As String, ByVal strVern As String, ByVal strPos As String,
          ByRef strLemma As String, ByRef strFeat As String) As Boolean
    ' Lemmatize vernacular MD or V* and return its lemma
    Try
      strFeat = ""  '  reserve this for future use
      Select Case strPeriod
        Case "ME"
          If DoLike(strPos, modAuto.strVerbBe) Then
            strLemma = "be"
          ElseIf DoLike(strPos, modAuto.strVerbHv) Then
            strLemma = "hauen"
          ElseIf DoLike(strPos, modAuto.strVerbDo) Then
            strLemma = "don"
          Else
            ' For ME modals the order matters: "mo*t*" is tested before "m*", so "moste" gives
            ' "mot" and "mihte" gives "maei".
            If DoLike(strPos, "MD*") Then
              If DoLike(strVern, "cu*|ca*|co*|k*") Then
                strLemma = "kunnen"
                Return True
              ElseIf DoLike(strVern, "au*|ac*|ag*|ah*|aw*|ow*") Then
                strLemma = "owen"
                Return True
              ElseIf DoLike(strVern, "d*") Then
                strLemma = "dar"
                Return True
              ElseIf DoLike(strVern, "l*") Then
                strLemma = "let"
                Return True
              ElseIf DoLike(strVern, "mo*t*") Then
                strLemma = "mot"
                Return True
              ElseIf DoLike(strVern, "m*") Then
                strLemma = "maei"
                Return True
              ElseIf DoLike(strVern, "o*t|ou*|og*") Then
                strLemma = "oht"
                Return True
              ElseIf DoLike(strVern, "s*|x*") Then
                strLemma = "schal"
                Return True
              ElseIf DoLike(strVern, "w*") Then
                strLemma = "wille"
                Return True
              End If
            End If
            ' An MD form not caught by the list falls through to here. A plain MD tag then fails
            ' this test and returns False.
            If DoLike(strPos, "NEG+MD*") Then
              If DoLike(strVern, "n*l*") Then
                strLemma = "nelle"
              ElseIf DoLike(strVern, "n*b*") Then
                strLemma = "nabben"
              Else
                Return False
              End If
            Else
              Return False
            End If
          End If
        Case "eModE", "LmodE", "lModE", "ModE", "lmode", "emode"
          If DoLike(strPos, modAuto.strVerbBe) Then
            strLemma = "be"
          ElseIf DoLike(strPos, modAuto.strVerbHv) Then
            strLemma = "have"
          ElseIf DoLike(strPos, modAuto.strVerbDo) Then
            strLemma = "do"
          ElseIf DoLike(strPos, "MD*") Then
            ' The tests go in order and the first match wins. "ought" misses the "will" list,
            ' whose "ou" patterns need "ld" or "d", and reaches "ought"; "might" and "mought" both
            ' give "may".
            If DoLike(strVern, "cu*|ca*|co*|k*") Then
              strLemma = "can"
            ElseIf DoLike(strVern, "l*") Then
              strLemma = "let"
            ElseIf DoLike(strVern, "mu*s*|m*st*") Then
              strLemma = "must"
            ElseIf DoLike(strVern, "sh*|s*a*l*|s*h*[ou]ld*") Then
              strLemma = "shall"
            ElseIf DoLike(strVern, "wi*|[yi]l|[iy]ll|'ll|vi*l|w[iy]*l*|'d|'ld|w[ou]*ld*|old*|owld*|ould*|oud*|twil*|twoul*|wo|wol|woll|wou*") Then
              strLemma = "will"
            ElseIf DoLike(strVern, "a*t*|ou*t*|ow*t*") Then
              strLemma = "ought"
            ElseIf DoLike(strVern, "mi*t*|m*[iy]*|mot*|mought*") Then
              strLemma = "may"
            ElseIf DoLike(strVern, "n*d*") Then
              strLemma = "need"
            ElseIf DoLike(strVern, "d*r*") Then
              strLemma = "dare"
            Else
              Return False
            End If
          Else
            Return False
          End If
        Case Else
          Return False
      End Select
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/MorphDictCreateVernPos error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Finds the Morph row that best matches a form. "Form" compares the rows of the same tag with
  ''' the form; "Rewrite" compares the VB rows with each FormToLemma variant. The score is the
  ''' LevenDist value, minus 3 for an obsolete row, minus 3 when the row's lemma starts with another
  ''' letter than the form, and for rewrites minus (REW_BEST - weight), floored at 0; the highest
  ''' score wins. With no candidate it returns True with lemma "" and score 0; an unknown type gives
  ''' False.
  ''' </summary>
  Function GetMorphDictMatch(ByVal strVern As String, ByVal strPos As String,
      ByVal strType As String, ByRef strLemma As String, ByRef intScore As Integer,
      ByRef strDerivation As String, ByRef strFeats As String) As Boolean
    Dim i As Integer, j As Integer
    Dim intWork As Integer, intMax As Integer, intBest As Integer

    Dim maRows2() As DataRow
    Dim colRew As New StringColl
    Dim strLemmaMax As String, strVernMax As String, strRewMax As String
    Dim strFeatsMax As String = ""
    Dim bActive As Boolean
    Try
      If tdlMorphDict Is Nothing Then Return False

      ' Compound tags are reduced: "NEG+VBP" becomes "VBP". VBP is tested first, so a tag holding
      ' more than one of these takes VBP.
      If strPos Like "*VBP*" Then
        strPos = "VBP"
      ElseIf strPos Like "*VBD*" Then
        strPos = "VBD"
      ElseIf strPos Like "*VBI*" Then
        strPos = "VBI"
      End If

      strDerivation = "(no information)"
      ' Hyphens are removed so that hyphenated spellings compare like plain ones.
      If InStr(strVern, "-", CompareMethod.Binary) > 0 Then
        strVern = strVern.Replace("-", "")
      End If
      Select Case strType
        Case "Form"
          maRows2 = tdlMorphDict.Tables("Morph").Select("Pos = '" & strPos.Replace("'", "''") & "'", "")
          intBest = -1
          strLemmaMax = ""
          strVernMax = ""
          strFeatsMax = ""
          For i = 0 To maRows2.Length - 1
            bActive = True
            ' For verb tags, a candidate is kept only when its lemma exists as a VB form in Morph.
            ' Rows whose lemma has no VB row are left out.
            If DoLike(strPos, strAnyVerb) Then  '  weed out AUX and MODAL verbs
              Dim strCheck As String = maRows2(i)("l").ToString
              bActive = (tdlMorphDict.Tables("Morph").Select("Pos='VB' AND Vern='" & strCheck.Replace("'", "''") & "'").Length > 0)
            End If
            If bActive Then
              intWork = objSim.LevenDist(maRows2(i)("Vern").ToString, strVern, intMax)
              If InStr(maRows2(i)("f").ToString, "=obs", CompareMethod.Binary) > 0 Then intWork = intWork - 3
              If Left(maRows2(i)("l").ToString, 1) <> Left(strVern, 1) Then
                intWork = intWork - 3
              End If
              If intWork < 0 Then intWork = 0
              ' Ties keep the first row found.
              If intWork > intBest Then
                intBest = intWork
                strLemmaMax = maRows2(i)("l")
                strVernMax = maRows2(i)("Vern")
                strFeatsMax = maRows2(i)("f").ToString
              End If
            End If
          Next i
          If strLemmaMax = "" Then
            intScore = 0
            strLemma = ""
            strFeats = "(none)"
            strDerivation = "(none)"
            Return True
          End If
          intScore = intBest
          strLemma = strLemmaMax
          strDerivation = "MatchForm= " & strPos & "[" & strVernMax & "]"
          strFeats = strFeatsMax
        Case "Rewrite"
          If Not FormToLemma(strVern, strPos, colRew) Then
            Return False
          End If
          intBest = -1
          strLemmaMax = ""
          strVernMax = ""
          strRewMax = ""
          strFeatsMax = ""
          For i = 0 To colRew.Count - 1
            ' The same VB rows are fetched again for every variant.
            maRows2 = tdlMorphDict.Tables("Morph").Select("Pos = 'VB'")
            For j = 0 To maRows2.Length - 1
              intWork = objSim.LevenDist(maRows2(j)("Vern").ToString, colRew(i), intMax)
              ' A variant of weight REW_SPCHG (6) with distance score 9 gives 9 - (10 - 6) = 5,
              ' before the obsolete and first-letter penalties.
              intWork = CInt(intWork - (REW_BEST - colRew.Exmp(i)))
              If InStr(maRows2(j)("f").ToString, "=obs", CompareMethod.Binary) > 0 Then intWork = intWork - 3
              If Left(maRows2(j)("l").ToString, 1) <> Left(strVern, 1) Then
                intWork = intWork - 3
              End If
              If intWork < 0 Then intWork = 0
              If intWork > intBest Then
                intBest = intWork
                strLemmaMax = maRows2(j)("l").ToString
                strVernMax = maRows2(j)("Vern")
                strRewMax = colRew(i)
                strFeatsMax = maRows2(j)("f").ToString
              ElseIf intWork = intBest AndAlso InStr(maRows2(j)("f").ToString, "=obs", CompareMethod.Binary) = 0 Then
                intBest = intWork
                strLemmaMax = maRows2(j)("l").ToString
                strVernMax = maRows2(j)("Vern")
                strRewMax = colRew(i)
                strFeatsMax = maRows2(j)("f").ToString
              End If
            Next j
          Next i
          If strLemmaMax = "" Then
            intScore = 0
            strLemma = ""
            strFeats = "(none)"
            strDerivation = "(none)"
            Return True
          End If
          intScore = intBest
          strLemma = strLemmaMax
          strDerivation = "MatchRewr=[" & strRewMax & "/" & strVernMax & "]"
          strFeats = strFeatsMax
        Case Else
          Return False
      End Select
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/GetMorphDictMatch error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Builds rewrite variants of a form in colRew, each with a weight. Suffix rules from the Derive
  ''' table give REW_BEST, one spelling change of each gives REW_SPCHG, and Prefix rules applied to
  ''' them give REW_SPCHG. Then one spelling variant and the prefix variants of the unchanged form
  ''' follow with REW_NOCHG and REW_WORSE. The form itself is not added.
  ''' </summary>
  Function FormToLemma(ByVal strVern As String, ByVal strPos As String, ByRef colRew As StringColl) As Boolean
    ' use an MD or V* vernacular or modern form and generate rewrite rule variants
    Static strPOSPrev As String
    Static arDeriv() As DataRow
    Static arPrefix() As DataRow

    Dim strSfx As String, strPre As String, strRew As String, strPreRew As String
    Dim intLenSfx As Integer, intLenPre As Integer
    Dim i As Integer, j As Integer

    Try
      If strVern = "" OrElse strPos = "" Then Return False
      ' Static locals survive between calls. On the first call strPOSPrev is Nothing, which
      ' compares equal to "", so both caches start empty; afterwards the Prefix rows stay cached
      ' and the Derive rows are fetched again only when the tag changes.
      If strPOSPrev = "" Then
        arDeriv = Nothing
        arPrefix = Nothing
      End If
      colRew.Clear()

      If arPrefix Is Nothing Then
        ' Without a Prefix table, an empty array lets the prefix loops run zero times.
        If tdlMorphDict.Tables("Prefix") Is Nothing Then
          arPrefix = New DataRow() {}
        Else
          arPrefix = tdlMorphDict.Tables("Prefix").Select("", "Size DESC")
        End If
      End If

      If strPos <> strPOSPrev Then
        strPOSPrev = strPos
        If strPos Like "AD[JV]*" Then
          ' Adjective and adverb tags match Derive rows on their first three letters, so "ADJR"
          ' also uses "ADJ" rules; WADJ and WADV use four letters. Other tags must match exactly.
          ' Only rules with Freq above 2 are used, the most frequent first.
          arDeriv = tdlMorphDict.Tables("Derive").Select("Pos LIKE '" & VB.Left(strPos, 3) & "*' AND Freq > 2", "Freq DESC")
        ElseIf strPos Like "WAD[JV]*" Then
          arDeriv = tdlMorphDict.Tables("Derive").Select("Pos LIKE '" & VB.Left(strPos, 4) & "*' AND Freq > 2", "Freq DESC")
        Else
          arDeriv = tdlMorphDict.Tables("Derive").Select("Pos='" & strPos.Replace("'", "''") & "' AND Freq > 2", "Freq DESC")
        End If
      End If

      For i = 0 To arDeriv.Length - 1
        strSfx = arDeriv(i)("Sfx")
        intLenSfx = strSfx.Length
        ' A rule with Sfx "ede" and Rew "en" turns "lovede" into "loven".
        If VB.Right(strVern, intLenSfx) = strSfx Then
          strRew = VB.Left(strVern, strVern.Length - intLenSfx) & arDeriv(i)("Rew")
          colRew.AddUnique(strRew, REW_BEST)
          ' Only the first spelling change that applies is tried, in this order: dh to th, th to
          ' dh, ui to wi/fi/vi, yng, uing, gg, k. Replace changes every occurrence in the form.
          If InStr(strRew, "dh") > 0 Then
            colRew.AddUnique(strRew.Replace("dh", "th"), REW_SPCHG)
          ElseIf InStr(strRew, "th") > 0 Then
            colRew.AddUnique(strRew.Replace("th", "dh"), REW_SPCHG)
          ElseIf InStr(strRew, "ui") > 0 Then
            colRew.AddUnique(strRew.Replace("ui", "wi"), REW_SPCHG)
            colRew.AddUnique(strRew.Replace("ui", "fi"), REW_SPCHG)
            colRew.AddUnique(strRew.Replace("ui", "vi"), REW_SPCHG)
          ElseIf InStr(strRew, "yng") > 0 Then
            colRew.AddUnique(strRew.Replace("yng", "ing"), REW_SPCHG)
          ElseIf InStr(strRew, "uing") > 0 Then
            colRew.AddUnique(strRew.Replace("uing", "ving"), REW_SPCHG)
          ElseIf InStr(strRew, "gg") > 0 Then
            colRew.AddUnique(strRew.Replace("gg", "cg"), REW_SPCHG)
          ElseIf InStr(strRew, "k") > 0 Then
            colRew.AddUnique(strRew.Replace("k", "c"), REW_SPCHG)
          End If
          '  prefix rewrite
          For j = 0 To arPrefix.Length - 1
            strPre = arPrefix(j)("Pre")
            intLenPre = strPre.Length
            ' The Prefix rows are sorted by Size, largest first, and every prefix that matches
            ' adds a variant, not only the longest one.
            If VB.Left(strRew, intLenPre) = strPre Then
              strPreRew = arPrefix(j)("Rew") & VB.Mid(strRew, intLenPre + 1)
              colRew.AddUnique(strPreRew, REW_SPCHG)
              If InStr(strPreRew, "dh") > 0 Then
                colRew.AddUnique(strPreRew.Replace("dh", "th"), REW_SPCHG)
              ElseIf InStr(strPreRew, "th") > 0 Then
                colRew.AddUnique(strPreRew.Replace("th", "dh"), REW_SPCHG)
              ElseIf InStr(strPreRew, "ui") > 0 Then
                colRew.AddUnique(strPreRew.Replace("ui", "wi"), REW_SPCHG)
                colRew.AddUnique(strPreRew.Replace("ui", "fi"), REW_SPCHG)
                colRew.AddUnique(strPreRew.Replace("ui", "vi"), REW_SPCHG)
              ElseIf InStr(strPreRew, "yng") > 0 Then
                colRew.AddUnique(strPreRew.Replace("yng", "ing"), REW_SPCHG)
              ElseIf InStr(strPreRew, "uing") > 0 Then
                colRew.AddUnique(strPreRew.Replace("uing", "ving"), REW_SPCHG)
              ElseIf InStr(strPreRew, "gg") > 0 Then
                colRew.AddUnique(strPreRew.Replace("gg", "cg"), REW_SPCHG)
              ElseIf InStr(strPreRew, "k") > 0 Then
                colRew.AddUnique(strPreRew.Replace("k", "c"), REW_SPCHG)
              End If
            End If
          Next j
        End If
      Next i
      ' The unchanged form gets only spelling and prefix variants, at lower weights, because no
      ' suffix rule supported it.
      strRew = strVern
      If InStr(strRew, "dh") > 0 Then
        colRew.AddUnique(strRew.Replace("dh", "th"), REW_NOCHG)
      ElseIf InStr(strRew, "th") > 0 Then
        colRew.AddUnique(strRew.Replace("th", "dh"), REW_NOCHG)
      ElseIf InStr(strRew, "ui") > 0 Then
        colRew.AddUnique(strRew.Replace("ui", "wi"), REW_NOCHG)
        colRew.AddUnique(strRew.Replace("ui", "fi"), REW_NOCHG)
        colRew.AddUnique(strRew.Replace("ui", "vi"), REW_NOCHG)
      ElseIf InStr(strRew, "yng") > 0 Then
        colRew.AddUnique(strRew.Replace("yng", "ing"), REW_NOCHG)
      ElseIf InStr(strRew, "uing") > 0 Then
        colRew.AddUnique(strRew.Replace("uing", "ving"), REW_NOCHG)
      ElseIf InStr(strRew, "gg") > 0 Then
        colRew.AddUnique(strRew.Replace("gg", "cg"), REW_NOCHG)
      ElseIf InStr(strRew, "k") > 0 Then
        colRew.AddUnique(strRew.Replace("k", "c"), REW_NOCHG)
      End If
      '  prefix rewrite
      For j = 0 To arPrefix.Length - 1
        strPre = arPrefix(j)("Pre")
        intLenPre = strPre.Length
        If VB.Left(strRew, intLenPre) = strPre Then
          strPreRew = arPrefix(j)("Rew") & VB.Mid(strRew, intLenPre + 1)
          ' A prefix rewrite of the unchanged form gets the lowest weight, REW_WORSE.
          colRew.AddUnique(strPreRew, REW_WORSE)
          If InStr(strPreRew, "dh") > 0 Then
            colRew.AddUnique(strPreRew.Replace("dh", "th"), REW_WORSE)
          ElseIf InStr(strPreRew, "th") > 0 Then
            colRew.AddUnique(strPreRew.Replace("th", "dh"), REW_WORSE)
          ElseIf InStr(strPreRew, "ui") > 0 Then
            colRew.AddUnique(strPreRew.Replace("ui", "wi"), REW_WORSE)
            colRew.AddUnique(strPreRew.Replace("ui", "fi"), REW_WORSE)
            colRew.AddUnique(strPreRew.Replace("ui", "vi"), REW_WORSE)
          ElseIf InStr(strPreRew, "yng") > 0 Then
            colRew.AddUnique(strPreRew.Replace("yng", "ing"), REW_WORSE)
          ElseIf InStr(strPreRew, "uing") > 0 Then
            colRew.AddUnique(strPreRew.Replace("uing", "ving"), REW_WORSE)
          ElseIf InStr(strPreRew, "gg") > 0 Then
            colRew.AddUnique(strPreRew.Replace("gg", "cg"), REW_WORSE)
          ElseIf InStr(strPreRew, "k") > 0 Then
            colRew.AddUnique(strPreRew.Replace("k", "c"), REW_WORSE)
          End If
        End If
      Next j
      Return True
    Catch ex As Exception
      HandleErr("modMorph/FormToLemma error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Loads the tab-separated WebsterPos file into arWebster once; every line becomes a row. A line
  ''' with fewer than four tab fields throws, the Catch returns False, and bWebsterPos stays False,
  ''' so the next call reads the file again.
  ''' </summary>
  Private Function InitWebsterPos() As Boolean
    Try
      Dim arLine() As String
      If bWebsterPos Then Return True
      If Not File.Exists(loc_strWebsterPosFile) Then Return False
      arLine = File.ReadAllLines(loc_strWebsterPosFile)
      Dim ar() As String
      ReDim arWebster(arLine.Length - 1)
      For i As Integer = 0 To arLine.Length - 1
        ar = Split(arLine(i), vbTab)
        With arWebster(i)
          .cat = ar(0)
          .examp = ar(1)
          .pos = ar(2)
          .feats = ar(3)
        End With
      Next
      bWebsterPos = True
      Return True
    Catch ex As Exception
      HandleErr("modMorph/InitWebsterPos error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns the index of the row whose category equals the text after trimming and collapsing
  ''' spaces, so " v.  t. " matches "v. t.". The comparison is exact and case-sensitive. It returns
  ''' -1 before InitWebsterPos has run, or when the category is absent.
  ''' </summary>
  Private Function GetWebsterPosEntry(ByVal strCat As String) As Integer
    Try
      If Not bWebsterPos Then Return -1
      strCat = Trim(strCat)
      ' The loop repeats because a single Replace of "  " can leave double spaces behind in a run
      ' of three or more.
      While InStr(strCat, "  ") > 0
        strCat = strCat.Replace("  ", " ")
      End While
      For i As Integer = 0 To arWebster.Length - 1
        If arWebster(i).cat = strCat Then Return i
      Next
      Return -1
    Catch ex As Exception
      HandleErr("modMorph/GetWebsterPosEntry error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return -1
    End Try
  End Function

  ' ======================================= InitMEDpos ==================================================
  ' Purpose:   Load the table that turns MED grammar labels into tags (MEDpos.txt beside the program)
  '            Each line: word class of the headword (n, v, adj, adv...) TAB grammar label TAB tags
  '            The tags are separated by ","; a tag carries its features after "|" (VBP|number=pl)
  ' ======================================= InitMEDpos ==================================================
  Private Function InitMEDpos() As Boolean
    Dim strFile As String = SchemaPath("MEDpos.txt")
    Dim arField() As String

    Try
      ' The table is emptied first, so a second call reloads it instead of adding duplicate keys.
      colMEDpos.Clear()
      If Not File.Exists(strFile) Then
        Logging("Could not find the MED grammar table: " & strFile, True)
        Return False
      End If
      For Each strLine As String In File.ReadAllLines(strFile, Encoding.UTF8)
        ' Skip empty lines and comments
        If Trim(strLine) = "" OrElse Left(strLine, 1) = "#" Then Continue For
        arField = Split(strLine, vbTab)
        ' Lines with fewer than three tab fields are passed over silently.
        If arField.Length >= 3 Then
          ' Key "class label", e.g. "v pt. pl.", with the tags as its example
          colMEDpos.Add(Trim(arField(0)) & " " & MEDgrammar(arField(1)), Trim(arField(2)))
        End If
      Next
      ' A file without any usable line counts as a failure.
      Return (colMEDpos.Count > 0)
    Catch ex As Exception
      HandleErr("modLemmatize/InitMEDpos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ======================================= GetMEDpos ===================================================
  ' Purpose:   Turn MED grammar text (e.g. "pl.", "pt. & ppl.") of a headword of class [strEngP]
  '            (e.g. "v.", "n.") into tags, one per array item, features after "|"
  '            Labels that are not in the table go to the report [colMis]
  '            No tags are given for a headword with a capital ([bAdd] True)
  ' ======================================= GetMEDpos ===================================================
  Private Function GetMEDpos(ByVal strText As String, ByVal bAdd As Boolean, ByVal strEngP As String) As String()
    Dim colTag As New StringColl
    Dim strClass As String
    Dim strKey As String
    Dim bFound As Boolean
    Dim arTag() As String

    Try
      ' Headwords starting with a capital get no tags
      If bAdd Then Return New String() {}
      ' The class is the first abbreviation: "v." or "v.tr." gives "v"
      strClass = LCase(Split(Trim(strEngP), ".")(0))
      ' Several labels may share the forms that follow: "pt. & ppl.", "pt., ppl."
      For Each strPart As String In Regex.Split(strText, "&|,| and ")
        strPart = MEDgrammar(strPart)
        If strPart = "" Then Continue For
        strKey = strClass & " " & strPart
        bFound = False
        For intI As Integer = 0 To colMEDpos.Count - 1
          If colMEDpos(intI) = strKey Then
            ' The tags of all parts are merged, and each tag is kept once.
            For Each strTag As String In Split(colMEDpos.Exmp(intI), ",")
              If Trim(strTag) <> "" Then colTag.AddUnique(Trim(strTag))
            Next
            bFound = True
            Exit For
          End If
        Next
        ' Report what cannot be placed
        If Not bFound Then colMis.AddUnique(Trim(strEngP) & " " & strPart)
      Next
      ' With no tags, ReDim (-1) returns an empty array rather than Nothing.
      ReDim arTag(colTag.Count - 1)
      For intI As Integer = 0 To colTag.Count - 1
        arTag(intI) = colTag(intI)
      Next
      Return arTag
    Catch ex As Exception
      HandleErr("modLemmatize/GetMEDpos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return New String() {}
    End Try
  End Function

  ' ======================================= MEDgrammar ==================================================
  ' Purpose:   One way of writing a MED grammar label: lower case, one space after each ".",
  '            no trailing ":" or ";" ("P.ppl.:" gives "p. ppl.")
  ' ======================================= MEDgrammar ==================================================
  Private Function MEDgrammar(ByVal strLabel As String) As String
    ' Replacing "." with ". " can add a space before ":" or at the end. The space collapse and the
    ' trims remove it, so "v." and "v. " give the same key.
    strLabel = LCase(Trim(strLabel)).Replace(".", ". ")
    strLabel = Regex.Replace(strLabel, "\s+", " ")
    Return Trim(Trim(strLabel).TrimEnd(":"c, ";"c))
  End Function

  ' ======================================= AddLexFunItem ===============================================
  ' Purpose:   Add the form [strForm] with tag(s) [strPos] as a <LexFun> child of the MED entry
  '            [ndEntry], under sense number [intSense]; a form with the same tag is added once
  ' ======================================= AddLexFunItem ===============================================
  Private Function AddLexFunItem(ByRef ndEntry As XmlNode, ByVal intEntryId As Integer, ByVal intSense As Integer, ByVal strPos As String, ByVal strForm As String) As Boolean
    Dim ndLexFun As XmlElement

    Try
      ' An empty or blank form adds nothing and still counts as success.
      strForm = Trim(strForm)
      If strForm = "" Then Return True
      ' Is this form already there with this tag?
      For Each ndChild As XmlNode In ndEntry.ChildNodes
        ' A form already present with the same tag is not added again. The sense number plays no
        ' part in this test.
        If ndChild.Name = "LexFun" AndAlso GetAttrValue(ndChild, "lv") = strForm AndAlso GetAttrValue(ndChild, "lf") = strPos Then Return True
      Next
      ' The entry belongs to the lexicon, so the node is made in the entry's own document
      ndLexFun = ndEntry.OwnerDocument.CreateElement("LexFun")
      ndLexFun.SetAttribute("EntryId", intEntryId.ToString)
      ndLexFun.SetAttribute("N", intSense.ToString)
      ndLexFun.SetAttribute("lf", strPos)
      ndLexFun.SetAttribute("lv", strForm)
      ndEntry.AppendChild(ndLexFun)
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/AddLexFunItem error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ======================================= DoWebsterPos ================================================
  ' Purpose:   Convert a Webster part of speech (e.g. "v. t." or "imp. & p. p.") into tags with their
  '            features ("NNS;number=pl") through the WebsterPos table
  '            A category that is in the table as a whole is taken as a whole, otherwise each part
  '            between "&" is looked up. An unknown category stops the conversion (False), so that
  '            it can be added to the table first
  ' ======================================= DoWebsterPos ================================================
  Private Function DoWebsterPos(ByVal strPos As String, ByRef arTdlPos() As String) As Boolean
    Dim colPos As New StringColl
    Dim arPart() As String
    Dim intIdx As Integer

    Try
      ' The whole category is looked up first. "imp. & p. p." is used as one row when the table
      ' has it; otherwise it is split into "imp. " and " p. p.", which GetWebsterPosEntry trims.
      If GetWebsterPosEntry(strPos) >= 0 Then
        arPart = {strPos}
      Else
        arPart = Split(strPos, "&")
      End If
      For Each strPart As String In arPart
        intIdx = GetWebsterPosEntry(strPart)
        If intIdx < 0 Then
          Logging("Webster part of speech [" & Trim(strPart) & "] of [" & strPos & "] is not in " & loc_strWebsterPosFile, True)
          ' The first unknown part fails the whole category and is logged, so the table can be
          ' extended.
          Return False
        End If
        ' One category may stand for several tags
        With arWebster(intIdx)
          For Each strTag As String In Split(.pos, ",")
            ' Each tag gets the row's features after ";", and duplicates across parts are dropped.
            ' The order of first appearance decides which tag becomes element 0, the Pos of the
            ' Entry.
            If Trim(strTag) <> "" Then colPos.AddUnique(Trim(strTag) & IIf(Trim(.feats) = "", "", ";" & Trim(.feats)))
          Next
        End With
      Next
      If colPos.Count = 0 Then
        Logging("Webster part of speech [" & strPos & "] has no tag in " & loc_strWebsterPosFile, True)
        Return False
      End If
      ' Callers get a fresh array with exactly one element per distinct tag.
      ReDim arTdlPos(colPos.Count - 1)
      For intIdx = 0 To colPos.Count - 1
        arTdlPos(intIdx) = colPos(intIdx)
      Next
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/DoWebsterPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ======================================= WebsterAddLexFun ============================================
  ' Purpose:   Add the XML line of one <LexFun> (form [strForm] with tag [strPos]) of entry [intEntryId]
  ' ======================================= WebsterAddLexFun ============================================
  Private Sub WebsterAddLexFun(ByRef colThis As StringColl, ByVal intEntryId As Integer, ByRef intFunId As Integer, ByVal strPos As String, ByVal strForm As String)
    Try
      ' The lemma comes in as XML text already, the other forms as plain text
      strForm = strForm.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
      ' A running counter kept by the caller across all entries, so LexFunId values do not repeat
      ' within a run.
      intFunId += 1
      ' The form is lower-cased and trimmed before it is stored in lv.
      colThis.Add("    <LexFun LexFunId=""" & intFunId & """ EntryId=""" & intEntryId & """ lf=""" & XmlString(strPos) &
                  """ lv=""" & XmlString(LCase(Trim(strForm))) & """ />", "")
    Catch ex As Exception
      HandleErr("modLemmatize/WebsterAddLexFun error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ======================================= WebsterAddSense =============================================
  ' Purpose:   Add the XML line of one <Sense> of entry [intEntryId]: [intSenseId] counts all senses,
  '            [intCount] the senses of this entry; [strDef] is "-" when there is no definition
  ' ======================================= WebsterAddSense =============================================
  Private Sub WebsterAddSense(ByRef colThis As StringColl, ByVal intEntryId As Integer, ByRef intSenseId As Integer, ByVal strPos As String, ByVal strLemma As String, ByRef intCount As Integer, ByVal strDef As String)
    Try
      ' The lemma comes in as XML text already
      strLemma = strLemma.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
      ' intSenseId counts across all entries, while intCount restarts at each <ent> and becomes N.
      intSenseId += 1
      intCount += 1
      ' A definition of "-" leaves the Def attribute out entirely.
      colThis.Add("    <Sense SenseId=""" & intSenseId & """ EntryId=""" & intEntryId & """ l=""" & XmlString(strLemma) &
                  """ N=""" & intCount & """ Pos=""" & XmlString(strPos) & """" &
                  IIf(strDef = "-", "", " Def=""" & XmlString(Trim(strDef)) & """") & " />", "")
    Catch ex As Exception
      HandleErr("modLemmatize/WebsterAddSense error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Try
  End Sub

  ' ======================================= WebsterString ===============================================
  ' Purpose:   Make one (combined) line of the GCIDE text into XML that loads below <webster>:
  '            comments and paragraph tags go, "<br/" becomes "<br/>", characters written as
  '            "<name/" (e.g. "<ae/", "<eacute/") become the character, a bare "&" becomes "&amp;"
  ' ======================================= WebsterString ===============================================
  Private Function WebsterString(ByVal strLine As String) As String
    Try
      ' Comments are removed non-greedily within the joined line; comments spanning lines were
      ' joined by the caller first.
      strLine = Regex.Replace(strLine, "<--.*?-->", "")
      strLine = Regex.Replace(strLine, "</?p>", "")
      ' The lookahead leaves a complete "<br/>" unchanged.
      strLine = Regex.Replace(strLine, "<br/(?!>)", "<br/>")
      ' This matches "<" plus a name free of "<", ">", "/" and spaces, followed by a "/" that is
      ' not followed by ">". Tags such as "<br/>" or "</def>" therefore never match.
      strLine = Regex.Replace(strLine, "<([^<>/\s]+)/(?!>)",
        Function(mtThis As Match) As String
          Dim strName As String = mtThis.Groups(1).Value
          ' "<eacute/" gives "e" plus a combining acute, and FormC composes them into a single
          ' "é".
          Dim mtDia As Match = Regex.Match(strName, "^([A-Za-z])(acute|grave|circ|cir|uml|tilde|til|cedil|ced|mac|cr|dot|ring)$")
          ' A letter with a diacritic: the letter plus the combining mark
          If mtDia.Success Then
            Dim strMark As String = ""
            Select Case mtDia.Groups(2).Value
              Case "acute" : strMark = ChrW(&H301)
              Case "grave" : strMark = ChrW(&H300)
              Case "circ", "cir" : strMark = ChrW(&H302)
              Case "uml" : strMark = ChrW(&H308)
              Case "tilde", "til" : strMark = ChrW(&H303)
              Case "cedil", "ced" : strMark = ChrW(&H327)
              Case "mac" : strMark = ChrW(&H304)
              Case "cr" : strMark = ChrW(&H306)
              Case "dot" : strMark = ChrW(&H307)
              Case "ring" : strMark = ChrW(&H30A)
            End Select
            Return (mtDia.Groups(1).Value & strMark).Normalize(NormalizationForm.FormC)
          End If
          Select Case strName
            Case "ae" : Return "æ"
            Case "AE" : Return "Æ"
            Case "oe" : Return "œ"
            Case "OE" : Return "Œ"
            Case "eth", "edh" : Return "ð"
            Case "thorn" : Return "þ"
            Case "szlig" : Return "ß"
            Case "frac12" : Return "½"
            Case "frac14" : Return "¼"
            Case "frac34" : Return "¾"
            Case "deg" : Return "°"
            Case "pound" : Return "£"
            Case "cent" : Return "¢"
            Case "sect" : Return "§"
            Case "para" : Return "¶"
            Case "middot" : Return "·"
            Case "times" : Return "×"
            Case "?" : Return "?"
            ' Names not listed are dropped from the text.
            Case Else : Return ""
          End Select
        End Function)
      ' A bare "&" (GCIDE writes "imp. & p. p.")
      strLine = Regex.Replace(strLine, "&(?!(#[0-9]+|#x[0-9a-fA-F]+|[A-Za-z]+);)", "&amp;")
      Return strLine
    Catch ex As Exception
      HandleErr("modLemmatize/WebsterString error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return ""
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   MorphAddOneVernPos
  ' Goal:   Add a [VernPos] row for form [strVern] with tag [strPos], lemma [strLemma] and
  '           features [strF], taken from [strSrc] and linked to the [Morph] row [intMorphId].
  '           [bLemmaAmbi] marks the lemma as ambiguous. A row with the same form, tag and
  '           lemma is not added a second time.
  ' ------------------------------------------------------------------------------------
  Public Function MorphAddOneVernPos(ByVal strVern As String, ByVal strLemma As String, ByVal strPos As String, ByVal strF As String, ByVal strSrc As String, ByVal bLemmaAmbi As Boolean, ByVal intMorphId As Integer) As Boolean
    Try
      ' When a row with the same Vern, Pos and l exists, the call returns True without adding or
      ' updating anything.
      If (tdlMorphDict.Tables("VernPos").Select("Vern='" & strVern.Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") &
                                                "' AND l='" & strLemma.Replace("'", "''") & "'").Length > 0) Then Return True
      With AddOneDataRow(tdlMorphDict, "VernPos", "VernPosId", "VernPosList", True)
        .Item("Vern") = strVern
        .Item("Pos") = strPos
        ' An ambiguous lemma is marked "LemmaAmbi" whatever its features; otherwise the Type
        ' depends on whether strF is empty.
        .Item("Type") = If(bLemmaAmbi, "LemmaAmbi", If(strF = "", "LemmaOnly", "LemmaFeat"))
        .Item("l") = strLemma
        .Item("f") = strF
        .Item("Lev") = 1
        .Item("Src") = strSrc
        ' v holds the same form as Vern.
        .Item("v") = strVern
        .Item("MorphId") = intMorphId
      End With
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/MorphAddOneVernPos error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ' ------------------------------------------------------------------------------------
  ' Name:   OneMorphPropaDict
  ' Goal:   Give each word of the text [strFileIn] whose tag fits [strDoTags] (a DoLike
  '           pattern such as "VB*|N*"; empty for every tag) the lemma and the features of
  '           its [VernPos] row (same form, same tag) in its feature set M, and write the
  '           text to [strFileOut]. The form is looked up in its tagged spelling
  '           (StringOEtoTagged); for a language other than "OE" also with yogh as "3".
  '           With several rows the lemmas are joined by ";" and the numbers by "|", as in
  '           OneTaggedCheckPdx.
  ' ------------------------------------------------------------------------------------
  Public Function OneMorphPropaDict(ByVal strFileIn As String, ByVal strFileOut As String, ByVal strLngAbbr As String, ByVal strDoTags As String) As Boolean
    Dim pdxThis As XmlDocument = Nothing  ' The text
    Dim dtrFound() As DataRow             ' The [VernPos] rows of one word
    Dim colVern As New StringColl         ' The spellings to look up
    Dim strPos As String                  ' Tag of the word
    Dim strText As String                 ' Text of the word
    Dim strLemma As String                ' Lemma(s) of the word
    Dim strSrc As String                  ' Dictionary number(s) of the word
    Dim intI As Integer                   ' Counter

    Try
      If (Not ReadXmlDoc(strFileIn, pdxThis)) Then Return False
      ' Only trees whose first leaf is vernacular text are visited.
      For Each ndxTree As XmlNode In pdxThis.SelectNodes("//eTree[child::eLeaf[1][@Type='Vern']]")
        strPos = GetAttrValue(ndxTree, "Label")
        ' An empty strDoTags takes every tag.
        If (strDoTags <> "") AndAlso (Not DoLike(strPos, strDoTags)) Then Continue For
        strText = GetAttrValue(ndxTree.SelectSingleNode("./child::eLeaf[1]"), "Text")
        colVern.Clear()
        ' The "$" markers of the tagged spelling are removed before the lookup.
        colVern.Add(StringOEtoTagged(strText, False).Replace("$", ""), "")
        ' For languages other than "OE" a second spelling is tried, and the first spelling that
        ' finds rows wins.
        If (strLngAbbr <> "OE") Then colVern.AddUnique(StringOEtoTagged(strText, True).Replace("$", ""), "")
        dtrFound = New DataRow() {}
        For intI = 0 To colVern.Count - 1
          dtrFound = tdlMorphDict.Tables("VernPos").Select("Vern='" & colVern(intI).Replace("'", "''") & "' AND Pos='" & strPos.Replace("'", "''") & "'")
          If (dtrFound.Length > 0) Then Exit For
        Next intI
        Select Case dtrFound.Length
          Case 0
            ' This word is not in [VernPos]
          Case 1
            ' With one row, the word gets the lemma and the row's whole feature string in its set
            ' M.
            If (Not AddFeature(pdxThis, ndxTree, "M", "l", dtrFound(0).Item("l").ToString)) Then Return False
            If (Not AddFeatureSet(ndxTree, "M", dtrFound(0).Item("f").ToString)) Then Return False
          Case Else
            ' With several rows, the lemmas are joined with ";" and the numbers with "|". The
            ' other features of f are not copied.
            strLemma = "" : strSrc = ""
            For intI = 0 To dtrFound.Length - 1
              AddSemiStack(strLemma, dtrFound(intI).Item("l").ToString, True, ";")
              If (GetMEDorOED(dtrFound(intI).Item("f").ToString) <> "") Then AddSemiStack(strSrc, GetMEDorOED(dtrFound(intI).Item("f").ToString), True, "|")
            Next intI
            If (Not AddFeature(pdxThis, ndxTree, "M", "l", strLemma)) Then Return False
            If (strSrc <> "") AndAlso (Not AddFeature(pdxThis, ndxTree, "M", "s", strSrc)) Then Return False
        End Select
      Next ndxTree
      ' The text is saved even when no word changed.
      pdxThis.Save(strFileOut)
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/OneMorphPropaDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

End Module

Imports System.IO
Imports System.Text
Imports System.Xml

Partial Module modLemmatize

  ' === Variables local to this module ===
  Private arFormName() As String
  Private arFormPos() As String
  Private arFormFeat() As String
  Private Const REW_SPCHG = 6
  Private Const REW_NOCHG = 4
  Private Const REW_WORSE = 2
  Private arWebster() As WebsterPos
  ' === Properties local to this module ===
  Private loc_strGutenberg As String = "Gutenberg.txt"  ' The name of the Gutenberg file 
  Private bInitGutenberg As Boolean = False     ' Has Gutenberg been initialized?
  Public bMorphVernPosChanged As Boolean = False  ' Changes in morphology => to be saved
  Private loc_strEndIndicator As String = "*—*|*. From *|*.*"
  Private loc_strNoEnd As String = "*.,*|*;*"
  ' Values for the intermediate verb categories
  Private loc_arVerbCat() As String = {"1", "1 p. pr. pl.", "1 pr. pl.", "1 pr. s.", "2 pr. s.", "2 pr. s. subj.", "2 pt. s.", "pr. p.", "pr. pl.", "pr. s.", "pr. p.", "pt.", "pt. pl.", "pt. pr.", "pt. s.", "pt. s. impers.", "pt. s. reflex.", "pt. t.", "pt.-pr. s. impers."}
  Private objSim As New Similarity
  Private loc_strWebsterPosFile As String = "d:\data files\corpora\dictionaries\WebsterPos.csv"
  Private bWebsterPos As Boolean = False
  Private colMEDpos As New StringColl
  Private colMis As New StringColl
  Private arPreVb() As String = {"aefter", "nither", "under", "forth", "thurh", "aweg", "fore", "from", "ofer", "uppa", "with", "for", "ful", "uta", "ymb", "am", "an", "be", "of", "on", "to", "up", "ut"}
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
    Dim strFile As String = "" ' Path to file
    Try
      ' Check if Gutenberg has already been initialized
      If bInitGutenberg Then Return True
      ' Get the path to the Gutenberg file
      strFile = Path.GetDirectoryName(Application.ExecutablePath) & "\" & loc_strGutenberg
      ' A missing file returns False without setting bInitGutenberg, so the next call tries the
      ' file again.
      If Not File.Exists(strFile) Then Return False
      ' Read the complete database into an array of strings
      Dim arFile() As String = IO.File.ReadAllLines(strFile)
      ' Get the length of the database
      Dim iLen As Integer = arFile.Length
      ' Resize the array
      ReDim arFormFeat(iLen - 1)
      ReDim arFormPos(iLen - 1)
      ReDim arFormName(iLen - 1)
      ' Copy the separate fields to their respective places
      For i As Integer = 0 To iLen - 1
        ' Each line must have at least three comma-separated fields (form, POS, features). A
        ' shorter line throws, and the catch returns False with bInitGutenberg still False. Fields
        ' are cut at every comma, so a comma inside a field shifts the later fields.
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

      Select Case strPos
        Case "VB"
          ' The "have" test comes before "be", so a lemma matching both patterns gets the HV tag.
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
    Dim strDoc As String = "" ' The document XML
    Dim strFlect As String = ""
    Dim strMaster, strPos As String
    Dim arTdlPos(0) As String
    Dim strPosPrev, strAnnotPrev, strMasterPrev As String
    Dim arPos() As String
    Dim loc_strLine As String = ""
    Dim loc_strBuf As String = ""
    Dim loc_strIn As String = "d:\data files\corpora\dictionaries\GutenbergWebsters_v2.xml"
    Dim loc_strOut As String = ""
    Dim loc_strPathTdlData As String = "D:\Data files\Corpora\Dictionaries\GCIDE\"
    Dim loc_strPathTdlOut As String = "d:\data files\corpora\dictionaries\"
    Dim loc_arFiles() As String
    Dim loc_strLetter As String
    Dim loc_srd As StreamReader = Nothing
    Dim loc_xDoc As New XmlDocument
    Dim loc_xLemma, loc_xSub, loc_xSub2, loc_xPos As XmlNode
    Dim loc_xRd, loc_xRdSub As XmlNodeList
    Dim loc_colOutput As New StringColl
    Dim loc_colPosLemma As New StringColl
    Dim loc_colPosLemmaFun As New StringColl
    Dim loc_colLem As New StringColl
    Dim loc_bStartComment As Boolean = False
    Dim loc_bEndComment As Boolean = False
    Dim fLem, fFun, nPos As Integer
    Dim intTotal As Integer = 0
    Dim intCount, intPercentage, intEntryPos As Integer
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
      fLem = 0
      nPos = 0
      fFun = 0
      strMasterPrev = ""

      ' Make a list of all the files that are there
      loc_arFiles = Directory.GetFiles(loc_strPathTdlData, "CIDE.?.txt", SearchOption.TopDirectoryOnly)
      ' Visit all the files in there and transform them into an XML whole
      For iFile = 0 To loc_arFiles.Length - 1
        ' Get the filename
        loc_strIn = loc_arFiles(iFile)
        ' Initialisation
        intActual = 0
        intTotal = 0
        ' Get the letter
        If Path.GetExtension(loc_strIn) = ".txt" Then
          ' The letter is taken from the second extension, e.g. "...\CIDE.A.txt" becomes
          ' "...\CIDE.A", GetExtension gives ".A", and Mid(…, 2) gives "A".
          intEntryPos = InStrRev(loc_strIn, ".")
          loc_strLetter = Left(loc_strIn, intEntryPos - 1)
          loc_strLetter = Mid(Path.GetExtension(loc_strLetter), 2)
        Else
          Stop
          loc_strLetter = ""
        End If
        ' Skip this letter if the output of the next letter already exists
        loc_strOut = Path.GetDirectoryName(loc_strIn) & "\" & "Webster_" & Chr(Asc(loc_strLetter) + 1) & ".xml"
        If Not File.Exists(loc_strOut) Then
          ' The letter is the name of the output file
          loc_strOut = Path.GetDirectoryName(loc_strIn) & "\" & "Webster_" & loc_strLetter & ".xml"
          ' Count the number of lines
          loc_srd = New StreamReader(loc_strIn)
          ' The first pass only counts lines so the percentage below has a total. The reader is
          ' then closed and reopened to start again from the beginning.
          intTotal = 0
          Do While Not loc_srd.EndOfStream
            loc_strLine = loc_srd.ReadLine()
            intTotal += 1
          Loop
          ' Make sure we get rid of the output already
          If File.Exists(loc_strOut) Then File.Delete(loc_strOut)
          loc_colOutput.Clear()
          ' The first file gets the header
          If iFile = 0 Then
            loc_colOutput.Add("<?xml version='1.0' standalone='yes'?>", "")
            loc_colOutput.Add("<OEdict>", "")
            loc_colOutput.Add(" <EntryList>", "")
          End If
          ' Reset the entry information
          loc_xLemma = Nothing
          strPos = ""
          strMasterPrev = ""
          strAnnotPrev = ""
          strPosPrev = ""
          loc_colPosLemmaFun.Clear()
          intCount = 0
          strFlect = ""
          ' Start reading the file again
          loc_srd.Close()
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
              loc_bEndComment = InStr(loc_strLine, "-->") > 0 OrElse InStr(loc_strBuf, "-->") = 1
            Loop
            ' Only process lines with relevant information
            If InStr(loc_strLine, "<Xpage") = 0 AndAlso DoLike(loc_strLine, "*<ent>*|*<pos>*|*<def>*|*<vmorph>*|*<amorph>*|*<nmorph>*|*<wordforms>*|*<altsp>*") Then
              ' prepare and load the document
              strDoc = "<webster>" & WebsterString(loc_strLine) & "</webster>"
              intActual += 1
              ' Read this XML string into the document
              loc_xDoc.LoadXml(strDoc)
              ' Get all the lemmas
              loc_xRd = loc_xDoc.SelectNodes("./descendant::ent")
              If loc_xRd.Count > 0 Then
                ' Check if a FLEX has to be added
                If strMaster <> "" AndAlso strPos <> "" Then
                  ' Convert the POS
                  If Not DoWebsterPos(strPos, arTdlPos) Then Return False
                  If arTdlPos.Length = 0 Then Stop
                  ' Add the proper sort tag
                  loc_colOutput.Add("  <Entry EntryId=""" & fLem & """ l=""" & strMaster & """ Pos=""" & arTdlPos(0) & """" & IIf(strFlect = "", "", " f=""" & strFlect & """") & ">", "")
                  ' Visit and add the related POS
                  For idxPos = 1 To arTdlPos.Length - 1
                    ' Add this POS to the stack of pos'es for this lemma
                    WebsterAddLexFun(loc_colPosLemmaFun, fLem, fFun, arTdlPos(idxPos), strMaster)
                  Next idxPos
                  ' Check if there is any additional spelling
                  If strMasterPrev <> "" Then
                    ' Show the orthographical variants
                    arPos = Split(strMasterPrev, ";")
                    ' Visit all the previous spellings (if any)
                    For idxRd = 0 To arPos.Length - 1
                      ' Visit and add them
                      For idxPos = 0 To arTdlPos.Length - 1
                        WebsterAddLexFun(loc_colPosLemmaFun, fLem, fFun, arTdlPos(idxPos), arPos(idxRd))
                      Next idxPos
                      If arPos(idxRd) = "" Then Stop
                    Next idxRd
                  End If
                  ' Anything added?
                  If loc_colPosLemmaFun.Count > 0 Then
                    ' Add all the functions
                    For idxPos = 0 To loc_colPosLemmaFun.Count - 1
                      loc_colOutput.Add(loc_colPosLemmaFun(idxPos), "")
                    Next
                  End If
                  ' Add the end of each Entry
                  loc_colOutput.Add("  </Entry>", "")
                End If
                ' Get the latest master
                strMaster = LCase(loc_xRd(0).InnerText)
                loc_xLemma = Nothing
                strPos = ""
                strMasterPrev = ""
                strPosPrev = ""
                strAnnotPrev = ""
                ' Clear this buffer with PosLemmaFun
                loc_colPosLemmaFun.Clear()
                intCount = 0
                strFlect = ""
                strMaster = XmlString(strMaster)
                ' Increment the entry count
                fLem += 1
                ' Other forms of the lemma
                For idxRd = 1 To loc_xRd.Count - 1
                  AddSemiStack(strMasterPrev, loc_xRd(idxRd).InnerText, False, ";")
                Next
              End If
              ' Is there an entry?
              If loc_xDoc.SelectNodes("./descendant::ent").Count > 0 Then
                ' Get the POS
                loc_xRd = loc_xDoc.SelectNodes("./descendant::pos")
                If loc_xRd.Count > 0 Then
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
                            WebsterAddSense(loc_colPosLemmaFun, fLem, nPos, arTdlPos(idxPos), strMaster, intCount, "-")
                          Next idxPos
                          ' Set the new previous ones
                          strPosPrev = strPos
                          strAnnotPrev = "-"
                        End If
                      ElseIf strPosPrev <> strPos OrElse strAnnotPrev <> loc_xLemma.InnerText Then
                        ' Add the new one if it is different from the previous one
                        For idxPos = 0 To arTdlPos.Length - 1
                          WebsterAddSense(loc_colPosLemmaFun, fLem, nPos, arTdlPos(idxPos), strMaster, intCount, loc_xLemma.InnerText)
                        Next idxPos
                        ' Set the new previous ones
                        strPosPrev = strPos
                        strAnnotPrev = loc_xLemma.InnerText
                      End If
                    End If
                    ' Check for an obsolete mark
                    loc_xSub = loc_xRd(0).SelectSingleNode("./following-sibling::mark")
                    ' "[Obs.]" is applied to the whole entry only when no sense number <sn>
                    ' precedes the mark. The flag goes into the f attribute with "|" as separator.
                    If loc_xSub IsNot Nothing AndAlso DoLike(loc_xSub.InnerText, "[[]Obs.]") AndAlso loc_xSub.SelectSingleNode("./preceding-sibling::sn") Is Nothing Then
                      AddSemiStack(strFlect, "mark=obs", True, "|")
                    End If
                    ' The first <pos> was handled above. Later ones are dispatched on the element
                    ' they sit in.
                    For idxRd = 1 To loc_xRd.Count - 1
                      Select Case loc_xRd(idxRd).ParentNode.Name
                        Case "vmorph", "amorph", "nmorph", "plu"
                          ' Check the following sibling
                          loc_xRdSub = loc_xRd(idxRd).SelectNodes("./following-sibling::conjf | ./following-sibling::pos")
                          ' The scan over following siblings stops at the next <pos>. This ties
                          ' each inflected form only to the POS just before it.
                          For idxSub = 0 To loc_xRdSub.Count - 1
                            Select Case loc_xRdSub(idxSub).Name
                              Case "pos"
                                Exit For
                              Case "conjf", "adjf", "decf", "plw"
                                ' Handle the different parent nodes
                                If DoLike(loc_xRd(idxRd).ParentNode.Name, "[anv]morph|plu") Then
                                  ' preceding::pos[1] is the closest earlier <pos> in document
                                  ' order. The inflection is added under that POS, not under the
                                  ' entry's main POS.
                                  loc_xSub2 = loc_xRdSub(idxSub).SelectSingleNode("./preceding::pos[1]")
                                  If loc_xSub2 Is Nothing Then
                                    Stop
                                  Else
                                    If Not DoWebsterPos(loc_xSub2.InnerText, arTdlPos) Then Return False
                                    If arTdlPos.Length = 0 Then Stop
                                    ' Add the new morpho to all the POS
                                    For idxPos = 0 To arTdlPos.Length - 1
                                      WebsterAddLexFun(loc_colPosLemmaFun, fLem, fFun, arTdlPos(idxPos), loc_xRdSub(idxSub).InnerText)
                                    Next idxPos
                                    If loc_xRdSub(idxSub).InnerText = "" Then Stop
                                  End If
                                End If
                            End Select
                          Next
                        Case "webster"
                          ' A <pos> preceded by text containing "see" or "from" is treated as a
                          ' reference, and no plural is taken from it.
                          If DoLike(LCase(loc_xRd(idxRd).PreviousSibling.InnerText), "*see*|*from*") Then Exit Select
                          ' Get the latest PLU
                          loc_xSub2 = loc_xRd(idxRd).SelectSingleNode("./following-sibling::plu")
                          If Not loc_xSub2 Is Nothing Then
                            ' Get the first PLW
                            loc_xSub2 = loc_xSub2.SelectSingleNode("./child::plw[1]")
                            If Not loc_xSub2 Is Nothing Then
                              ' Add the new "pl" to all the POS
                              For idxPos = 0 To arTdlPos.Length - 1
                                ' Only the first <plw> of the following <plu> is used. It is added
                                ' as a plural for every POS currently in arTdlPos.
                                WebsterAddLexFun(loc_colPosLemmaFun, fLem, fFun, arTdlPos(idxPos) & ";number=pl", loc_xSub2.InnerText)
                              Next idxPos
                            End If
                          End If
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
                  If strPos <> "" Then
                    ' Convert the POS
                    If Not DoWebsterPos(strPos, arTdlPos) Then Return False
                    If arTdlPos.Length = 0 Then Stop
                    ' Add the new one
                    For idxPos = 0 To arTdlPos.Length - 1
                      WebsterAddSense(loc_colPosLemmaFun, fLem, nPos, arTdlPos(idxPos), strMaster, intCount, loc_xLemma.InnerText)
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
                loc_xRd = loc_xSub2.SelectNodes("./child::er")
                For idxSub = 0 To loc_xRd.Count - 1
                  ' Get the first sibling [pos] before this [er]
                  loc_xPos = loc_xRd(idxSub).SelectSingleNode("./preceding-sibling::pos[1]")
                  If loc_xPos IsNot Nothing Then
                    WebsterAddLexFun(loc_colPosLemmaFun, fLem, fFun, loc_xPos.InnerText, loc_xRd(idxSub).InnerText)
                    If loc_xRd(idxSub).InnerText = "" Then Stop
                  End If
                Next idxSub
              End If
              ' Additional handling of "asp"
              loc_xSub2 = loc_xDoc.SelectSingleNode("./descendant::altsp")
              If loc_xSub2 IsNot Nothing Then
                loc_xRd = loc_xSub2.SelectNodes("./child::asp")
                ' Handle all the forms
                For idxSub = 0 To loc_xRd.Count - 1
                  ' Alternative spelling should be possible for each part of speech of this lemma
                  AddSemiStack(strMasterPrev, loc_xRd(idxSub).InnerText, False, ";")
                Next idxSub
              End If
            End If
          Loop
          ' The last file gets the closing tags
          If iFile = loc_arFiles.Length - 1 Then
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
    End Try

  End Function


End Module

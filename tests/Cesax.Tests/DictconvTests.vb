Imports Cesax

' The dictionary conversions of the Dictionary menu, each on a small input made for it. The jobs read
' and write the fixed paths their code names (e.g. "d:\data files\..."); the tests work in a fresh
' folder and put the input below it as "d:/data files/...", where Mono's MONO_IOMAP=all opens it.
Public Class DictconvTests
  Private Const DICT As String = "d:\data files\corpora\dictionaries\"

  Private Declare Function symlink Lib "libc" (ByVal strTarget As String, ByVal strLink As String) As Integer

  ' A fresh documents folder and working folder, and the program started as it starts itself
  Private Sub StartIn()
    Dim strDir As String = Path.Combine(Path.GetTempPath(), "cesax-dict-" & Guid.NewGuid.ToString("N"))

    TestEnv.NewDocDir()
    Directory.CreateDirectory(Path.Combine(strDir, "d:/data files/corpora/dictionaries"))
    Directory.SetCurrentDirectory(strDir)
    ' Windows finds "D:\Data files" and "d:\data files" alike: one tree, with links for the other
    ' spellings the code uses
    symlink("d:", "D:")
    symlink("data files", "d:/Data files")
    symlink("data files", "d:/Data Files")
    symlink("corpora", "d:/data files/Corpora")
    symlink("dictionaries", "d:/data files/corpora/Dictionaries")
    modMain.pdxCurrentFile = Nothing
    modMain.tdlMorphDict = Nothing
    Assert.True(modUtil.InitSettings())
  End Sub

  ' Put test file [strData] at the path [strCodePath] that the code names
  Private Sub PutFile(ByVal strCodePath As String, ByVal strData As String, Optional ByVal bCrLf As Boolean = False)
    Dim strFile As String = Path.GetFullPath(strCodePath.Replace("\", "/"))
    Dim arLine() As String = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "dictconv", strData))

    Directory.CreateDirectory(Path.GetDirectoryName(strFile))
    File.WriteAllText(strFile, String.Join(If(bCrLf, vbCrLf, vbLf), arLine) & If(bCrLf, vbCrLf, vbLf))
    LinkAs(strCodePath, strFile)
  End Sub

  ' Mono opens "d:\x\y" as "d:/x/y", but its File.Exists and Directory.GetFiles look for a name
  ' spelled with the backslashes, which a link of that name gives them
  Private Sub LinkAs(ByVal strCodePath As String, ByVal strTarget As String)
    If (Not File.Exists(strCodePath)) AndAlso (Not Directory.Exists(strCodePath)) Then symlink(strTarget, strCodePath)
  End Sub

  ' The text of an output file at the path the code names
  Private Function ReadOut(ByVal strCodePath As String) As String
    Return File.ReadAllText(strCodePath.Replace("\", "/"))
  End Function

  Private Function LoadOut(ByVal strCodePath As String) As XmlDocument
    Dim pdxThis As New XmlDocument

    pdxThis.Load(strCodePath.Replace("\", "/"))
    Return pdxThis
  End Function

  <Fact>
  Public Sub SfmToXmlGivesEntriesSensesAndVerbForms()
    StartIn()
    PutFile(DICT & "OEdict_input.sfm", "OEdict_input.sfm", True)

    Assert.True(modMorph.MorphDictSfmToXml())
    Dim tdlOut As DataSet = Nothing
    Assert.True(modXML.ReadDataset("OEdict.xsd", DICT & "OEdict_out.xml", tdlOut))
    Dim arEntry() As DataRow = tdlOut.Tables("Entry").Select("", "EntryId ASC")
    Assert.Equal({"lufian", "hus"}, arEntry.Select(Function(r) r("l").ToString).ToArray)
    Assert.Equal({"Vb", "N"}, arEntry.Select(Function(r) r("Pos").ToString).ToArray)
    Dim arSense() As DataRow = tdlOut.Tables("Sense").Select("", "SenseId ASC")
    Assert.Equal({"to love", "house"}, arSense.Select(Function(r) r("Def").ToString).ToArray)
    ' The verb forms with their tense, each below its entry
    Dim arForm() As DataRow = tdlOut.Tables("LexFun").Select("", "LexFunId ASC")
    Assert.Equal({"pastSg=lufode", "pastPl=lufodon", "ptp=gelufod"},
                 arForm.Select(Function(r) r("lf").ToString & "=" & r("lv").ToString).ToArray)
    Assert.Equal("lufian", arForm(2).GetParentRow("Entry_LexFun")("l").ToString)
    Dim strSfm As String = ReadOut(DICT & "OEdict_adapt.sfm")
    Assert.Contains("\lex lufian" & vbCrLf & "\c Vb" & vbCrLf & "\lf pastSg" & vbCrLf & "\lv lufode", strSfm)
  End Sub

  <Fact>
  Public Sub SfmPastOfGoesToTheSenseOfItsOwnEntry()
    StartIn()
    PutFile(DICT & "OEdict_input.sfm", "OEdict_past.sfm", True)

    ' "\lex sang" with "\txt past of singan;" and no "\sn" after the entry "singan" with a sense
    Assert.True(modMorph.MorphDictSfmToXml())
    Dim tdlOut As DataSet = Nothing
    Assert.True(modXML.ReadDataset("OEdict.xsd", DICT & "OEdict_out.xml", tdlOut))
    Assert.Equal({"singan:Vb:", "sang:Vb/past:singan"},
                 tdlOut.Tables("Sense").Select("", "SenseId ASC").Select(Function(r) r("l") & ":" & r("Pos") & ":" & r("Cf")).ToArray)
  End Sub

  <Fact>
  Public Sub MakeDictSplitsTheTextIntoMarkers()
    StartIn()
    PutFile(DICT & "2013_OEdict_db.txt", "2013_OEdict_db.txt", True)

    Assert.True(modMorph.MorphMakeDict())
    Dim strSfm As String = ReadOut(DICT & "2013_OEdict_db.sfm")
    Assert.Contains("\lex gan" & vbCrLf & "\cf gangan" & vbCrLf, strSfm)
    Assert.Contains("\lex lufian" & vbCrLf & "\mp w2 " & vbCrLf & "\txt lufian" & vbCrLf & "\c Vb", strSfm)
  End Sub

  <Fact>
  Public Sub AnalyzerDumpGivesFormsAndSortedLemmas()
    StartIn()
    PutFile("d:\xampp\htdocs\analyzer.sql", "analyzer.sql")

    TestEnv.AnswerMessageBoxes("Yes", "Yes", "Yes")
    Assert.True(modMorph.ReadMorphOEanalyzer())
    Dim pdxForms As XmlDocument = LoadOut("d:\xampp\htdocs\OEforms.xml")
    Assert.Equal(3, pdxForms.SelectNodes("/BT/E").Count)
    Assert.Equal("ind.past.pl", pdxForms.SelectSingleNode("/BT/E[@v='lufodon']/@f").Value)
    Assert.Equal(2, LoadOut("d:\xampp\htdocs\OElemma.xml").SelectNodes("/BT/L").Count)
    Assert.Contains("""lufode"",""lufian"",""http://www.bosworthtoller.com/012345"",""ind.past.3sg"",""v""",
                    ReadOut("d:\xampp\htdocs\OEforms.csv"))
    ' Sorted on the lemma, each line with its quotes closed
    Assert.Equal({"""hus"",""n"",20001,""http://www.bosworthtoller.com/020001""",
                  """lufian"",""v"",12345,""http://www.bosworthtoller.com/012345"""},
                 ReadOut("d:\xampp\htdocs\OElemma.csv").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
  End Sub

  <Fact>
  Public Sub AnalyzerCorpusRunKeepsTheFormsCsv()
    StartIn()
    PutFile("d:\xampp\htdocs\analyzer.sql", "analyzer.sql")

    ' The forms run, then the corpus run
    TestEnv.AnswerMessageBoxes("Yes", "Yes", "No")
    Assert.True(modMorph.ReadMorphOEanalyzer())
    TestEnv.AnswerMessageBoxes("Yes", "No", "No")
    Assert.True(modMorph.ReadMorphOEanalyzer())
    Assert.Equal(2, LoadOut("d:\xampp\htdocs\OEcorpus.xml").SelectNodes("/BT/C").Count)
    Assert.Contains("""lufodon"",""lufian""", ReadOut("d:\xampp\htdocs\OEforms.csv"))
  End Sub

  ' Run the Webster job on the test files [arData] as the letters A, B, ... and give its output
  Private Function WebsterOut(ByVal ParamArray arData() As String) As XmlDocument
    Dim strGcide As String = "D:\Data files\Corpora\Dictionaries\GCIDE\"

    PutFile(DICT & "WebsterPos.csv", "WebsterPos.csv")
    For intI As Integer = 0 To arData.Length - 1
      PutFile(strGcide & "CIDE." & Chr(65 + intI) & ".txt", arData(intI))
    Next
    LinkAs(strGcide, Path.GetFullPath(strGcide.Replace("\", "/")))
    Assert.True(modLemmatize.MorphDictWebsterToTdl())
    Return LoadOut(DICT & "ModEdict_out.xml")
  End Function

  <Fact>
  Public Sub WebsterTakesAdjectiveFormsAndDefinitionsOfLaterLines()
    StartIn()
    Dim pdxOut As XmlDocument = WebsterOut("CIDE.big.txt")
    Assert.Equal({"JJR=bigger", "JJS=biggest"},
                 pdxOut.SelectNodes("//Entry[@l='big']/LexFun").Cast(Of XmlNode).Select(
                   Function(n) n.Attributes("lf").Value & "=" & n.Attributes("lv").Value).ToArray)
    ' The second sense stands on a line of its own
    Assert.Equal({"Of great size.", "Full of pride."},
                 pdxOut.SelectNodes("//Entry[@l='big']/Sense/@Def").Cast(Of XmlNode).Select(Function(n) n.Value).ToArray)
  End Sub

  <Fact>
  Public Sub WebsterGivesEveryEntryOfEachLetter()
    StartIn()
    Dim pdxOut As XmlDocument = WebsterOut("CIDE.A.txt", "CIDE.B.txt")
    Dim ndxList As XmlNodeList = pdxOut.SelectNodes("/OEdict/EntryList/Entry")
    Assert.Equal({"abandon=VB", "abacus=NN", "back=NN", "bake=VB"},
                 ndxList.Cast(Of XmlNode).Select(Function(n) n.Attributes("l").Value & "=" & n.Attributes("Pos").Value).ToArray)
    Assert.Equal("A table for counting, æra style.",
                 pdxOut.SelectSingleNode("//Entry[@l='abacus']/Sense/@Def").Value)
    Assert.Equal({"VBD=baked", "VBN=baked", "VBG=baking", "NN=baking"},
                 pdxOut.SelectNodes("//Entry[@l='bake']/LexFun").Cast(Of XmlNode).Select(
                   Function(n) n.Attributes("lf").Value & "=" & n.Attributes("lv").Value).ToArray)
    Assert.NotNull(pdxOut.SelectSingleNode("//Entry[@l='abacus']/LexFun[@lf='NN;number=pl' and @lv='abaci']"))
    ' A word form takes the tag of the part of speech before it
    Assert.NotNull(pdxOut.SelectSingleNode("//Entry[@l='back']/LexFun[@lf='NN' and @lv='backs']"))
  End Sub

  <Fact>
  Public Sub MedExtendAddsFormsSensesAndComment()
    StartIn()
    PutFile("d:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml", "MED_combined.xml")
    PutFile("D:\Data files\Corpora\Dictionaries\MED\MED_list.xml", "MED_list.xml")

    Assert.True(modLemmatize.MEDextend(Nothing))
    Dim pdxOut As XmlDocument = LoadOut("d:\Data Files\Research\2013\V2_ME\Data\MED_combined_New.xml")
    Assert.Equal({"VB=loven", "VB=luven", "VB=lufen", "VBD=lovede", "VBD=loved", "VBN=loved", "VBP;person=3;number=sg=loveth"},
                 pdxOut.SelectNodes("//Entry[@l='loven']/LexFun").Cast(Of XmlNode).Select(
                   Function(n) n.Attributes("lf").Value & "=" & n.Attributes("lv").Value).ToArray)
    Assert.Equal({"N=thing", "N=thinge", "N=dhing", "NS=thinges"},
                 pdxOut.SelectNodes("//Entry[@l='thing']/LexFun").Cast(Of XmlNode).Select(
                   Function(n) n.Attributes("lf").Value & "=" & n.Attributes("lv").Value).ToArray)
    Assert.Equal("(a) To feel love for (sb.).", pdxOut.SelectSingleNode("//Entry[@l='loven']/Sense/@Def").Value)
    Assert.Equal("[OE lufian.]", pdxOut.SelectSingleNode("//Entry[@l='loven']/@c").Value)
  End Sub

  <Fact>
  Public Sub MedVerbsGoIntoTheMorphDictOfThePeriod()
    StartIn()
    Dim strDict As String = Path.Combine(modUtil.GetDocDir(), "MorphDictME.xml")
    PutFile("U:\Data Files\Research\2013\V2_ME\Data\MED_combined.xml", "MED_combined.xml")

    Assert.True(modLemmatize.MorphDictXmlToTdlMED("ME"))
    modMain.tdlMorphDict = Nothing
    Dim tdlOut As DataSet = Nothing
    Assert.True(modXML.ReadDataset("MorphDict.xsd", strDict, tdlOut))
    File.Delete(strDict)
    Dim arMorph() As DataRow = tdlOut.Tables("Morph").Select()
    Assert.Equal(1, arMorph.Length)
    Assert.Equal({"loven", "loven", "Vb", "VB", "l", "s=MED26214"},
                 {"Vern", "l", "Pos", "Label", "t", "f"}.Select(Function(c) arMorph(0)(c).ToString).ToArray)
  End Sub
End Class

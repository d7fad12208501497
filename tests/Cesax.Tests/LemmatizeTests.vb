Imports Cesax

' The lemmatizing jobs of the Lemma menu, on a small MorphDict (a verb with past forms, a noun,
' a word that needs a suffix rewrite), its remains list and a small OE dictionary
Public Class LemmatizeTests
  ''' <summary>
  ''' Every test data file is read from this folder below the test binaries, so the Data\lemmatize
  ''' files must be copied next to the built assembly.
  ''' </summary>
  Private Shared ReadOnly strData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "lemmatize")

  ' A fresh start: documents folder with the dictionary and its remains, and a working folder
  ' that holds the fixed d:\data files\... paths the code names
  Private Shared Sub StartLemma()
    ' The settings are read only after a new documents folder has been made, so that GetDocDir
    ' below names that fresh folder.
    TestEnv.NewDocDir()
    Assert.True(modUtil.InitSettings())
    ' These shared dictionaries, their file names and the open text stay set from one test to the
    ' next, so each start clears them before any job runs.
    modMain.tdlMorphDict = Nothing : modMain.tdlRemain = Nothing
    modMain.strMorphDictFile = "" : modMain.strMorphRemainFile = ""
    modMorph.tdlOEdict = Nothing : modMorph.tdlBT = Nothing
    modMain.strCurrentFile = "" : modMain.pdxCurrentFile = Nothing
    ' The documents folder gets the OE dictionary and its remains list, and later asserts read the
    ' resulting files from this same folder.
    DataCopy("MorphDictOE.xml", modUtil.GetDocDir() & "\MorphDictOE.xml")
    DataCopy("MorphDictOE_Remain.xml", modUtil.GetDocDir() & "\MorphDictOE_Remain.xml")
    ' The "N" format gives the GUID as 32 hex digits with no hyphens, so every start gets a
    ' working folder of its own.
    Dim strWork As String = Path.Combine(Path.GetTempPath(), "cesax-lemma-" & Guid.NewGuid.ToString("N"))
    Directory.CreateDirectory(strWork)
    Directory.SetCurrentDirectory(strWork)
    ' This copy is made only after the working folder has become current, so where the fixed path
    ' counts as relative it lands below that folder.
    DataCopy("OEdict_out.xml", "d:\data files\corpora\dictionaries\OEdict_out.xml")
  End Sub

  Private Shared Sub DataCopy(ByVal strName As String, ByVal strTo As String)
    ' GetDirectoryName gives "" for a bare file name, and then no folder is made; CreateDirectory
    ' does nothing when the folder exists.
    If (Path.GetDirectoryName(strTo) <> "") Then Directory.CreateDirectory(Path.GetDirectoryName(strTo))
    ' With overwrite True, a second copy to the same target replaces the file, so tests can copy
    ' the same file again.
    File.Copy(Path.Combine(strData, strName), strTo, True)
  End Sub

  Private Shared Function VernPos(ByVal strVern As String, ByVal strLemma As String) As DataRow()
    ' Both the form and the lemma must match in the filter; with no match, Select returns an empty
    ' array.
    Return modMain.tdlMorphDict.Tables("VernPos").Select("Vern='" & strVern & "' AND l='" & strLemma & "'")
  End Function

  Private Shared Function DocFile(ByVal strKind As String) As String
    ' The file name joins the kind, the day number and the full month name (MonthName with False),
    ' so "Simi" gives MorphDictSimi_, then the day, then the month, then -auto.csv, for today.
    Return modUtil.GetDocDir() & "\MorphDict" & strKind & "_" & Today.Day & MonthName(Month(Today), False) & "-auto.csv"
  End Function

  <Fact>
  Public Sub LemmatizeByDictAddsVernPosAndWritesCsv()
    StartLemma()
    Cesax.My.MyProject.Forms.frmMain.mnuLemmaByDict.PerformClick()

    Assert.Single(VernPos("sang", "singan"))
    Assert.Single(VernPos("cyning", "cyning"))
    Assert.Contains("sang (VBD) l=singan", Cesax.My.MyProject.Forms.frmMain.tbGenSource.Text)
    ' The 77 in this line is the value that SimpleSimilarity gives for cyninc against cyning in
    ' StringMeasuresUseTheirCosts.
    Assert.Contains("""cyninc"";""N"";""N"";77;""OEdict"";""cyning""", File.ReadAllText(DocFile("Simi")))
    Assert.Contains("""hopode""", File.ReadAllText(DocFile("Hand")))
    Assert.True(File.Exists(DocFile("Mult")))
    Assert.Contains("singan", File.ReadAllText(modMain.strMorphDictFile))
  End Sub

  <Fact>
  Public Sub RemainsFollowTheDictionaryLoaded()
    StartLemma()
    ' A job on the ME dictionary first (it has no remains)
    modMain.MorphDictIni(False, "MorphDictME.xml")
    ' After loading the ME dictionary, the remains table is empty; the job below must still find
    ' sang, which is in the OE remains list.
    Assert.Equal(0, modMain.tdlRemain.Tables("Remain").Rows.Count)

    Cesax.My.MyProject.Forms.frmMain.mnuLemmaByDict.PerformClick()
    Assert.Single(VernPos("sang", "singan"))
  End Sub

  <Fact>
  Public Sub BestMatchReportSortsByScore()
    StartLemma()
    Cesax.My.MyProject.Forms.frmMain.mnuLemmaBestMatch.PerformClick()

    Assert.Contains("""cyning"";""N"";""Vb"";100", File.ReadAllText(DocFile("Full")))
    Assert.Contains("""cyninc"";""N"";""Vb"";83", File.ReadAllText(DocFile("Simi")))
    Assert.Contains("""hopode""", File.ReadAllText(DocFile("Hand")))
    Assert.Contains("""cyninc""", Cesax.My.MyProject.Forms.frmMain.tbGenRevision.Text)
  End Sub

  <Fact>
  Public Sub RewriteAndSweepAddVernPos()
    StartLemma()
    Cesax.My.MyProject.Forms.frmMain.mnuLemmaRewrite.PerformClick()
    ' The rewrite job marks the rows it adds with Type LemmaOnly; the sweep below marks its rows
    ' LemmaFeat.
    Assert.Equal("LemmaOnly", VernPos("hopode", "hopian")(0)("Type"))

    Cesax.My.MyProject.Forms.frmMain.mnuLemmaSweep.PerformClick()
    ' The two rows of lufode count once; cyning has its lemma from the Morph table
    Assert.Contains("MorphSweep found [2] matches", Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
    Assert.Equal("case=nm", VernPos("cyning", "cyning")(0)("f"))
    Assert.Equal("LemmaFeat", VernPos("cyning", "cyning")(0)("Type"))
    Assert.Contains("hopian", File.ReadAllText(modMain.strMorphDictFile))
  End Sub

  <Fact>
  Public Sub SweepLeavesAFormWhoseLemmasShareIt()
    StartLemma()
    modMain.MorphDictIni()
    ' "bec" is boc once and bece once: neither lemma reaches the 95 % a lemma needs
    For Each strLemma As String In {"boc", "bece"}
      ' Two Morph rows with Freq 1 each give boc and bece half of the form each, which is far
      ' below the 95 % share.
      Dim dtrMorph As DataRow = modMain.tdlMorphDict.Tables("Morph").NewRow
      dtrMorph("Vern") = "bec" : dtrMorph("Pos") = "N" : dtrMorph("l") = strLemma : dtrMorph("f") = "" : dtrMorph("Freq") = 1
      modMain.tdlMorphDict.Tables("Morph").Rows.Add(dtrMorph)
    Next
    ' The form must also be in the remains, or the sweep would not take it up at all.
    Dim dtrRemain As DataRow = modMain.tdlRemain.Tables("Remain").NewRow
    dtrRemain("Vern") = "bec" : dtrRemain("Pos") = "N" : dtrRemain("Freq") = 2
    modMain.tdlRemain.Tables("Remain").Rows.Add(dtrRemain)

    Cesax.My.MyProject.Forms.frmMain.mnuLemmaSweep.PerformClick()
    Assert.Empty(modMain.tdlMorphDict.Tables("VernPos").Select("Vern='bec'"))
    ' The sweep still adds cyning, so the missing bec row comes from its tied lemmas and not from
    ' a sweep that did nothing.
    Assert.Single(VernPos("cyning", "cyning"))
  End Sub

  <Fact>
  Public Sub ResolveFromBosworthTollerSavesDictionary()
    StartLemma()
    ' Only this job reads the Bosworth-Toller files, so only this test copies them to their fixed
    ' path.
    DataCopy("OEbtDict.xml", "d:\data files\dbase\OEbtDict.xml")
    DataCopy("BTlemma.xml", "d:\data files\dbase\BTlemma.xml")
    Cesax.My.MyProject.Forms.frmMain.mnuLemmaResolveBT.PerformClick()

    ' lufode is the first BT entry: its VernPos row and the Morph rows of its lemma get the number
    Assert.Equal("s=BT022222", modMain.tdlMorphDict.Tables("Morph").Select("Vern='lufian'")(0)("f"))
    ' sang, a remaining word, gets a Morph row and a VernPos row
    Assert.Single(modMain.tdlMorphDict.Tables("Morph").Select("Vern='sang' AND l='singan'"))
    ' Each remaining word gets the number of its own BT entry, which is not the number of lufode.
    Assert.Equal("s=BT33333", VernPos("sang", "singan")(0)("f"))
    Assert.Contains("s=BT022222", File.ReadAllText(modMain.strMorphDictFile))
  End Sub

  <Fact>
  Public Sub ReportsForOldAndEarlyModernEnglish()
    StartLemma()
    Dim strFile As String = ""
    modMain.MorphDictIni()
    ' strFile is passed ByRef and gets the path of the report that was written.
    Assert.True(modMorph.MakeVernposReport("OE", strFile))
    Assert.Contains("lufode;VBD;lufian;B&T;;", File.ReadAllText(strFile))

    ' Clearing the dictionary makes MakeDictReport load the eModE dictionary instead of reusing
    ' the OE one that is still loaded.
    modMain.tdlMorphDict = Nothing
    DataCopy("MorphDicteModE.xml", modUtil.GetDocDir() & "\MorphDicteModE.xml")
    DataCopy("eModEdict_out.xml", "d:\data files\corpora\dictionaries\eModEdict_out.xml")
    Assert.True(modMorph.MakeDictReport("eModE", strFile))
    Dim strHtml As String = File.ReadAllText(strFile)
    Assert.Contains("to hold dear", strHtml)
    Assert.Contains("<td>loved</td><td>VBD</td>", strHtml)
  End Sub

  <Fact>
  Public Sub AskForLemmaInContextAndAlternative()
    StartLemma()
    ' The text is open already (Mono's folder search does not map the Windows path of the corpus)
    modMain.strCurrentFile = "d:\data files\corpora\english\xml\adapted\text1.psdx"
    DataCopy("text1.psdx", modMain.strCurrentFile)
    Assert.True(modXML.ReadXmlDoc(modMain.strCurrentFile, modMain.pdxCurrentFile, ""))
    modMain.MorphDictIni()
    Dim strContext As String = ""
    Dim intChoices As Integer = -1
    Dim frmAsk As frmLemmaAsk = Cesax.My.MyProject.Forms.frmLemmaAsk
    ' The handler stands in for the user: it reads what the modal window shows, then sets a lemma
    ' and an OK result, which closes the window.
    Dim hShown As EventHandler = Sub(sender, e)
                                   strContext = frmAsk.Context
                                   intChoices = frmAsk.MorphLemma.Length
                                   frmAsk.Lemma = "hopian"
                                   frmAsk.DialogResult = Windows.Forms.DialogResult.OK
                                 End Sub
    ' frmLemmaAsk is the shared default instance, so the handler is removed in Finally; otherwise
    ' it would stay attached for later tests.
    AddHandler frmAsk.Shown, hShown
    Dim strLemma As String = ""
    Try
      Assert.True(modMorph.AskOEdictEntry("hopode", "VBD", "text1", 1, 3, strLemma))
    Finally
      RemoveHandler frmAsk.Shown, hShown
    End Try
    Assert.Equal("hopian", strLemma)
    ' In the expected context the asked word is marked in bold red among its neighbours.
    Assert.Contains("he <b><font color='red'>hopode</font></b> to gode", strContext)
    Assert.True(intChoices > 0)

    ' The alternative is a dictionary headword near the word, never the word itself
    Dim strAlt As String = ""
    Assert.True(modMorph.GetOEdictEntryAlt("lufean", "lufan", "VBD", 4, strAlt))
    Assert.Equal("lufian", strAlt)
    ' With these arguments no alternative is found, and the call gives False.
    Assert.False(modMorph.GetOEdictEntryAlt("singan", "lufian", "VB", 4, strAlt))
  End Sub

  <Fact>
  Public Sub StringMeasuresUseTheirCosts()
    TestEnv.NewDocDir()
    ' The two forms differ in one letter (o against a), and the asserted distance of 2 shows a
    ' substitution costs 2 with these arguments.
    Assert.Equal(2, modMorph.SimpleDistance("lufode", "lufade", "", 0, 99))
    Assert.Equal(93, modMorph.SimpleSimilarity("lufode", "lufade"))
    Assert.Equal(77, modMorph.SimpleSimilarity("cyninc", "cyning"))
    ' lufdoe is lufode with "od" swapped, and the asserted distance of 1 shows a transposition
    ' costs 1.
    Assert.Equal(1, modMorph.DamerauLevenshteinDistance("lufode", "lufdoe"))
    Dim intMax As Integer
    ' This is the same pair that gave 93 from SimpleSimilarity; LevenDist rates it 83. intMax
    ' receives a ByRef value that the test does not check.
    Assert.Equal(83, New Similarity().LevenDist("lufode", "lufade", intMax))
  End Sub

  <Fact>
  Public Sub LemmaGetWeighsFrequencyAndKeepsDictionaryFeatures()
    TestEnv.NewDocDir()
    ' The dictionary is built empty from its schema, so only the four rows below are in [Morph].
    Assert.True(modXML.CreateDataSet("MorphDict.xsd", modMain.tdlMorphDict))
    ' bana has rows of 50 and 10 for lemma bana and 40 for bona: 60 of 100, so no lemma has the 95
    ' % it needs.
    For Each arRow As Object() In {New Object() {"bana", "N", "bana", "", 50}, New Object() {"bana", "N", "bona", "", 40},
                                  New Object() {"bana", "N", "bana", "", 10}, New Object() {"cyninges", "N^G", "cyning", "number=sg", 2}}
      Dim dtrNew As DataRow = modXML.AddOneDataRow(modMain.tdlMorphDict, "Morph", "MorphId", "MorphList", True)
      dtrNew("Vern") = arRow(0) : dtrNew("Pos") = arRow(1) : dtrNew("l") = arRow(2) : dtrNew("f") = arRow(3) : dtrNew("Freq") = arRow(4)
    Next
    Dim strLemma As String = "", strFeat As String = ""
    ' bona has 40 of the 100: bana does not reach 95%
    Assert.False(modMorph.MorphLemmaGet(Nothing, "bana", "N", strLemma, strFeat))
    Assert.Equal("", strLemma)
    Assert.True(modMorph.MorphLemmaGet(Nothing, "cyninges", "N^G", strLemma, strFeat))
    Assert.Equal("cyning", strLemma)
    ' The row's own "number=sg" comes first; the case feature is not in the row, so it comes from
    ' the tag N^G.
    Assert.Equal("number=sg;case=gn", strFeat)
  End Sub
End Class

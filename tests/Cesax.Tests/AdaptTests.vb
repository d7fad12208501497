Imports Cesax

' The jobs of the Adapt menu, on a small text (a verb, nouns, a word with two candidate lemmas, a
' foreign word) and a MorphDict made for it
Public Class AdaptTests
  ''' <summary>
  ''' Fixture files live in a Data\adapt folder beside the test binaries. StartAdapt copies them
  ''' out, so each test changes only its own copies and the fixtures stay as they are.
  ''' </summary>
  Private Shared ReadOnly strData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "adapt")
  Private strDir As String   ' Folder of the texts

  ' A fresh start: documents folder with the dictionary loaded, and a folder with the text
  Private Sub StartAdapt()
    ' The order matters: a fresh documents folder comes first, then the settings. The dictionary
    ' file is copied into that folder before MorphDictIni runs.
    TestEnv.NewDocDir()
    Assert.True(modUtil.InitSettings())
    ' The modMain fields are module-level and outlive a single test. Clearing the dictionaries,
    ' file names and interrupt flag keeps one test's state from reaching the next.
    modMain.tdlMorphDict = Nothing : modMain.tdlRemain = Nothing
    modMain.strMorphDictFile = "" : modMain.strMorphRemainFile = ""
    modMain.strCurrentFile = "" : modMain.pdxCurrentFile = Nothing
    modMain.bInterrupt = False
    File.Copy(Path.Combine(strData, "MorphDictOE.xml"), Path.Combine(modUtil.GetDocDir(), "MorphDictOE.xml"))
    modMain.MorphDictIni()
    ' A GUID in format "N" (hex digits, no dashes) gives each run its own temp folder. Only
    ' text.psdx goes into it, so folder-wide jobs see exactly one text.
    strDir = Path.Combine(Path.GetTempPath(), "cesax-adapt-" & Guid.NewGuid.ToString("N"))
    Directory.CreateDirectory(strDir)
    File.Copy(Path.Combine(strData, "text.psdx"), Path.Combine(strDir, "text.psdx"))
  End Sub

  ''' <summary>
  ''' The file is read fresh from disk, so assertions check what a job actually wrote, not a
  ''' document still held in memory.
  ''' </summary>
  Private Shared Function Load(ByVal strFile As String) As XmlDocument
    Dim pdxThis As New XmlDocument

    pdxThis.Load(strFile)
    Return pdxThis
  End Function

  Private Shared Function Feat(ByVal pdxThis As XmlDocument, ByVal intId As Integer, ByVal strName As String) As String
    Return modMain.GetFeature(pdxThis.SelectSingleNode("//eTree[@Id=" & intId & "]"), "M", strName)
  End Function

  ' Answer each showing of the dialog (Shown comes only once in a form's life)
  Private Shared Function Answer(ByVal frmAsk As Windows.Forms.Form, ByVal actAnswer As Action) As EventHandler
    ' VisibleChanged fires on hide as well as show, so the handler acts only when the form is
    ' visible. BeginInvoke queues the answer on the form's message queue instead of running it
    ' inside the event. The handler is returned so the caller can remove it.
    Dim hAnswer As EventHandler = Sub(sender, e)
                                    If frmAsk.Visible Then frmAsk.BeginInvoke(actAnswer)
                                  End Sub
    AddHandler frmAsk.VisibleChanged, hAnswer
    Return hAnswer
  End Function

  <Fact>
  Public Sub PropagateVerbsThenAllWords()
    StartAdapt()
    Dim strText As String = Path.Combine(strDir, "text.psdx")
    ' After the verb pass, verb Id 12 has lemma lufian and Id 4 has tense pa. Noun Id 3 still has
    ' no lemma, and the first revision entry records the pass.
    Assert.True(modAdapt.OneMorphPropaVerb(strText))
    Dim pdxText As XmlDocument = Load(strText)
    Assert.Equal("lufian", Feat(pdxText, 12, "l"))
    Assert.Equal("pa", Feat(pdxText, 4, "tense"))
    Assert.Equal("", Feat(pdxText, 3, "l"))
    Assert.Equal("MorphPropagate Verb", pdxText.SelectSingleNode("/TEI/teiHeader/revisionDesc/change").InnerText)

    ' The other words; the verbs have theirs already
    Dim bDataset As Boolean = False
    ' The text pass must report through bDataset ByRef. Id 4 ends with exactly one l feature,
    ' which proves the verb's lemma was not added twice. The second change entry is appended after
    ' the first, and ban gets exactly one VernPos row.
    Assert.True(modAdapt.OneMorphPropaText(strText, bDataset))
    Assert.True(bDataset)
    pdxText = Load(strText)
    Assert.Equal("cyning", Feat(pdxText, 10, "l"))
    Assert.Equal("ac", Feat(pdxText, 6, "case"))
    Assert.Equal("", Feat(pdxText, 13, "l"))
    Assert.Equal(1, pdxText.SelectNodes("//eTree[@Id=4]/fs[@type='M']/f[@name='l']").Count)
    Assert.Equal("MorphPropagate Text", pdxText.SelectSingleNode("//revisionDesc/change[2]").InnerText)
    Assert.Single(modMain.tdlMorphDict.Tables("VernPos").Select("Vern='ban' AND Pos='N' AND l='ban'"))
  End Sub

  <Fact>
  Public Sub PropagateFromDictionaryAsksAndWritesOutFile()
    StartAdapt()
    Dim strText As String = Path.Combine(strDir, "text.psdx")
    Dim strOut As String = Path.Combine(strDir, "out.psdx")
    ' The handler is attached to the My.Forms default instance, so it answers only the prompts
    ' shown on that same instance.
    Dim frmAsk As frmMorph = Cesax.My.MyProject.Forms.frmMorph
    Dim colAsked As New List(Of String)
    Dim hAnswer As EventHandler = Answer(frmAsk, Sub()
                                                   ' Each prompt's Sentence is recorded. The test then
                                                   ' demands exactly two prompts, the first with ban in
                                                   ' bold red.
                                                   colAsked.Add(frmAsk.Sentence)
                                                   If (colAsked.Count = 1) Then
                                                     ' ban: two entries, the second one
                                                     frmAsk.Choice = 1
                                                   Else
                                                     ' lufode under IP-SUB: from now on the whole entry
                                                     frmAsk.Choice = 0
                                                     frmAsk.Scope = "full"
                                                   End If
                                                   frmAsk.DialogResult = Windows.Forms.DialogResult.OK
                                                 End Sub)
    Try
      Assert.True(modAdapt.OneMorphPropaFile(strText, strOut, True))
    Finally
      ' Finally removes the handler even if the job throws. Otherwise it would stay on the shared
      ' default form and answer dialogs in later tests.
      RemoveHandler frmAsk.VisibleChanged, hAnswer
    End Try
    Assert.Equal(2, colAsked.Count)
    Assert.Contains("<b><font color='red'>ban</font></b>", colAsked(0))

    Dim pdxOut As XmlDocument = Load(strOut)
    Assert.Equal("bana", Feat(pdxOut, 6, "l"))
    Assert.Equal("pl", Feat(pdxOut, 6, "number"))
    Assert.Equal("cyning", Feat(pdxOut, 3, "l"))
    ' cyning under NP-ACC: the Gen table says lemma only
    Assert.Equal("cyning", Feat(pdxOut, 10, "l"))
    Assert.Equal("", Feat(pdxOut, 10, "case"))
    Assert.Equal("sg", Feat(pdxOut, 12, "number"))
    Assert.Equal("MorphPropagation", pdxOut.SelectSingleNode("//revisionDesc/change").InnerText)
    ' The input stays as it was
    Assert.Equal(0, Load(strText).SelectNodes("//fs").Count)
    ' What was learned
    With modMain.tdlMorphDict
      ' The answers are stored as semicolon-separated name=value pairs. Here h is restr for cyning
      ' under NP-ACC and full for lufode, the second prompt's scope. MorphDictGenType then reports
      ' full for VBD under IP-SUB.
      Assert.Equal("case=nm;h=restr", .Tables("Morph").Select("Vern='cyning' AND Label='NP-ACC'")(0)("f"))
      Assert.Equal("number=sg;h=full", .Tables("Morph").Select("Vern='lufode' AND Label='IP-SUB'")(0)("f"))
      Assert.Equal("full", modMorph.MorphDictGenType("VBD", "IP-SUB"))
    End With
  End Sub

  <Fact>
  Public Sub CheckFillsDefaultLemmaAndRemovesEarlierRun()
    StartAdapt()
    Dim strCheck As String = Path.Combine(strDir, "check.psdx")
    File.Copy(Path.Combine(strData, "check.psdx"), strCheck)
    ' LoadOneFile fills pdxCurrentFile, which is then passed to the check. Both counters start at
    ' -1, so the asserted 1s prove the call set them.
    Assert.True(modMain.LoadOneFile(strCheck))

    Dim intDone As Integer = -1
    Dim intNeed As Integer = -1
    Assert.True(modAdapt.OneTaggedCheckPdx(modMain.pdxCurrentFile, intDone, intNeed, "", "OED"))
    Assert.Equal(1, intDone)
    Assert.Equal(1, intNeed)
    ' The default lemma of a form of "to be" alone makes the text saved
    Dim pdxSaved As XmlDocument = Load(strCheck)
    Assert.Equal("beon", Feat(pdxSaved, 4, "l"))
    Assert.Equal("BT3713", Feat(pdxSaved, 4, "s"))

    ' The lemmas of the run of 25-4-2013 go; the text is marked changed
    Cesax.My.MyProject.Forms.frmMain.mnuAdaptLemmaEmpty.PerformClick()
    ' After the menu click, Id 3 has no feature set at all, while Id 4 keeps beon. bEdtDirty shows
    ' the in-memory text is marked changed.
    Assert.Null(modMain.pdxCurrentFile.SelectSingleNode("//eTree[@Id=3]/fs"))
    Assert.Equal("beon", Feat(modMain.pdxCurrentFile, 4, "l"))
    Assert.True(modMain.bEdtDirty)
  End Sub

  <Fact>
  Public Sub FolderReportsOfCategoriesTaggingAndRemains()
    StartAdapt()
    Dim strFile As String = ""
    ' Each report job writes an HTML file and returns its path in strFile by reference; the next
    ' job reuses the variable. FW must not appear anywhere in the categories report.
    Assert.True(modAdapt.MorphCategories(strDir, strFile))
    Dim strHtml As String = File.ReadAllText(strFile)
    Assert.Contains("<tr><td>N</td><td>N</td><td>3</td></tr>", strHtml)
    Assert.Contains("<tr><td>VBD</td><td>VB</td><td>2</td></tr>", strHtml)
    Assert.DoesNotContain("FW", strHtml)

    Assert.True(modAdapt.MakeTaggingReport(strDir, strFile, "", "OEB"))
    strHtml = File.ReadAllText(strFile)
    Assert.Contains("<td>Need:</td><td align='right'>5</td>", strHtml)
    Assert.Contains("<tr><td>text</td><td align='right'>0</td><td align='right'>5</td>", strHtml)

    ' The text has no period yet: the user gives it (in the test's own copy of the definitions)
    modMain.strPeriodFile = Path.Combine(modUtil.GetDocDir(), "Periods.xml")
    ' The periods dataset is written into this test's documents folder, and strPeriodFile points
    ' there, before the dialog can set a period.
    modMain.tdlPeriods.WriteXml(modMain.strPeriodFile)
    Dim frmAsk As frmPeriod = Cesax.My.MyProject.Forms.frmPeriod
    Dim hAnswer As EventHandler = Answer(frmAsk, Sub()
                                                   frmAsk.Period = "OE"
                                                   frmAsk.DialogResult = Windows.Forms.DialogResult.OK
                                                 End Sub)
    Try
      Assert.True(modAdapt.MakeRemainReport(strDir, strFile, "OEB"))
    Finally
      RemoveHandler frmAsk.VisibleChanged, hAnswer
    End Try
    ' The returned report name ends with the period chosen in the dialog, OE. rex must be missing
    ' from the Remain table, while lufode appears as a quoted Vern attribute in the remain file.
    Assert.EndsWith("RemainReport_OE.htm", strFile)
    Assert.Contains("<td>cyning</td><td>N</td><td align='right'>2</td><td>text</td>", File.ReadAllText(strFile))
    Assert.Empty(modMain.tdlRemain.Tables("Remain").Select("Vern='rex'"))
    Assert.Contains("Vern=""lufode""", File.ReadAllText(modMain.strMorphRemainFile))
  End Sub

  <Fact>
  Public Sub TaggedSpellingsAreAlike()
    ' Only a fresh documents folder is set up; no dictionary or text is loaded for these string
    ' checks.
    TestEnv.NewDocDir()
    ' Spellings that differ only in dh/th or 3/y count as alike, while different words do not.
    ' StringOEtoTagged turns þù into thu.
    Assert.True(modAdapt.OEtaggedWordsLike("cwaedh", "cwaeth"))
    Assert.True(modAdapt.OEtaggedWordsLike("3ear", "year"))
    Assert.False(modAdapt.OEtaggedWordsLike("cyning", "lufode"))
    Assert.Equal("thu", modAdapt.StringOEtoTagged("þù"))
  End Sub
End Class

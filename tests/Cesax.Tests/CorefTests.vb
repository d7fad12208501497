Imports Cesax

' The coreference jobs: resolve the open text automatically or with questions, through the
' constraint ranking, the agreement rules and the chain dictionary
Public Class CorefTests
  ' Start as the program does and open one of the test texts
  Private Sub OpenText(ByVal strName As String)
    TestEnv.NewDocDir()
    Assert.True(modUtil.InitSettings())
    Assert.True(modMain.LoadOneFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "coref", strName & ".psdx")))
  End Sub

  Private Function Coref(ByVal intId As Integer, ByVal strName As String) As String
    Return modMain.GetFeature(modMain.IdToNode(intId), "coref", strName)
  End Function

  <Fact>
  Public Sub ResolveAutomaticallyLinksPronounToProperNoun()
    OpenText("coref1")

    Assert.True(modAuto.AutoPopulate(True))
    ' "John" (NP 2) is a first mention, "He" (NP 8) refers back to it
    Assert.Equal("New", Coref(2, "RefType"))
    Assert.Equal("", Coref(2, "Ref"))
    Assert.Equal("Identity", Coref(8, "RefType"))
    Assert.Equal("2", Coref(8, "Ref"))
    Assert.StartsWith("Auto ", Coref(8, "History"))
    Assert.True(modMain.bEdtDirty)
    Assert.False(modMain.bAutoBusy)
  End Sub

  <Fact>
  Public Sub ResolveWithQuestionsLinksWithoutAskingWhenNothingIsDoubtful()
    OpenText("coref1")

    Assert.True(modAuto.AutoPopulate(False))
    Assert.False(modAuto.bIsFullyAuto)
    Assert.Equal("New", Coref(2, "RefType"))
    Assert.Equal("2", Coref(8, "Ref"))
  End Sub

  <Fact>
  Public Sub ChainDictionaryLetsAHeadReferToAnother()
    ' "John came in. The king sat down.": without an entry "The king" (NP 8) is New
    OpenText("dict")
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("New", Coref(8, "RefType"))

    ' The chain dictionary lets "king" refer back to "John" (NP 2)
    File.WriteAllText(modMain.strChainDict, "<ChainDictionary><Entry EntryId='1' Head='king' Ant='John' /></ChainDictionary>")
    Assert.True(modDict.TryReadChainDict())
    Assert.True(modMain.LoadOneFile(modMain.strCurrentFile))
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("Identity", Coref(8, "RefType"))
    Assert.Equal("2", Coref(8, "Ref"))
  End Sub

  <Fact>
  Public Sub RankingDecidesBetweenNearObjectAndFarSubject()
    ' "John came in. Mary saw Bill. He left.": "He" (NP 15) has two candidates
    OpenText("rank")
    Assert.True(modAuto.AutoPopulate(True))
    ' IPdist ranks above GrRoleDst: the nearer "Bill" (NP 11)
    Assert.Equal("11", Coref(15, "Ref"))

    OpenText("rank")
    For Each dtrCns As DataRow In modXML.tdlSettings.Tables("Constraint").Rows
      If dtrCns("Name") = "GrRoleDst" Then dtrCns("Level") = 3
      If dtrCns("Name") = "IPdist" Then dtrCns("Level") = 4
    Next
    Assert.True(modAuto.AutoPopulate(True))
    ' GrRoleDst ranks above IPdist: the subject "John" (NP 2)
    Assert.Equal("2", Coref(15, "Ref"))
  End Sub

  <Fact>
  Public Sub GenderOrNumberMismatchBlocksALink()
    ' "Mary came in. The men sat down. He left.": "He" (NP 15) agrees with neither
    OpenText("agree")
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("New", Coref(15, "RefType"))
    Assert.Equal("", Coref(15, "Ref"))
    Assert.Equal("New", Coref(8, "RefType"))
  End Sub

  <Fact>
  Public Sub AnchoredNPCanBeAnAntecedent()
    ' "John came in. His dog barked. It fell.": "His dog" (NP 7) is anchored by "His" (8), and
    '   "It" (NP 13) refers back to it
    OpenText("anchored")
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("8", Coref(7, "Ref"))
    Assert.Equal("7", Coref(13, "Ref"))
  End Sub

  <Fact>
  Public Sub LinkToAFarReflexiveIsKeptWhenTheUserSaysOK()
    ' "He washed himself. Wait, wait, wait. He slept. He woke.": "He" (NP 17) was linked to
    '   "himself" (NP 5), which is New and too far away to be relocated; OK keeps the link, and
    '   "He" (NP 22) then refers to NP 17
    OpenText("reflexive")
    TestEnv.AnswerMessageBoxes("OK")
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("5", Coref(17, "Ref"))
    Assert.Equal("17", Coref(22, "Ref"))
  End Sub

  <Fact>
  Public Sub ResolvingAgainKeepsTheLinks()
    ' "John came in. John loved his mother.": NP 8 refers to NP 2, "his" (12) to NP 8
    OpenText("rerun")
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("2", Coref(8, "Ref"))
    Assert.Equal("8", Coref(12, "Ref"))

    ' A second run keeps them ("his" is resolved first, and its chain leads back through NP 8)
    Assert.True(modAuto.AutoPopulate(True))
    Assert.Equal("2", Coref(8, "Ref"))
    Assert.Equal("8", Coref(12, "Ref"))
  End Sub
End Class

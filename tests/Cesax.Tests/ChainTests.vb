Imports Cesax
Imports Lithium

' The chain jobs of the Chains menu, on a small text with two referents: "the king" (New) with
' "He" and "him" both linked to it (so two chains share their root), and "the people" (New)
' with "They"
Public Class ChainTests

  ' Start as the program does and open a copy of the test text as [strName] (its period is OE)
  Private Function OpenText(ByVal strName As String) As String
    Dim strFile As String = Path.Combine(TestEnv.NewDocDir(), strName & ".psdx")
    Dim dtrFile As DataRow

    Assert.True(modUtil.InitSettings())
    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "chains", "chains.psdx"), strFile)
    dtrFile = modMain.tdlPeriods.Tables("PeriodFile").NewRow
    dtrFile("Name") = strName : dtrFile("Search") = strName : dtrFile("PeriodId") = 1
    dtrFile.SetParentRow(modMain.tdlPeriods.Tables("Period").Select("PeriodId=1")(0))
    modMain.tdlPeriods.Tables("PeriodFile").Rows.Add(dtrFile)
    Assert.True(modMain.LoadOneFile(strFile))
    Return strFile
  End Function

  Private Function Stat(ByVal strName As String) As DataRow
    Return modMain.tdlRefChain.Tables("Stat").Select("Type='Global' AND Name='" & strName & "'")(0)
  End Function

  <Fact>
  Public Sub ChainReport()
    Dim strFile As String = OpenText("chains")
    Dim colHtml As New StringColl

    Assert.True(modMain.RefChainMake(strFile))
    With modMain.tdlRefChain
      Assert.Equal("OE", modUtil.GetTableSetting(modMain.tdlRefChain, "Period", ""))
      ' Walking back: him > the king, They > the people, and He, whose antecedent is taken
      Assert.Equal("2,2,1", String.Join(",", .Tables("Chain").Select("", "ChainId ASC").Select(Function(r) r("Len").ToString)))
      Assert.Equal("19,2", String.Join(",", .Tables("Item").Select("ChainId=1", "ItemId ASC").Select(Function(r) r("eTreeId").ToString)))
      Assert.Equal(2, .Tables("Chain").Select("ChainId=3")(0)("RootEtreeId"))
      Assert.Equal("3ms", .Tables("Chain").Select("ChainId=1")(0)("PGN"))
      ' him is two clauses after the king
      Assert.Equal(2, .Tables("Item").Select("eTreeId=19")(0)("DistIPnum"))
    End With
    ' Only "They" (subject) > "the people" (object) switches from the subject in a chain
    Assert.Equal(1, Stat("SubjectChainSwitch")("Count"))
    Assert.Equal(3, Stat("Subject (not empty)")("Count"))
    ' "He" got the number of its own chain, and the text was saved with it
    Assert.Contains("<f name=""ChainId"" value=""3"" />", File.ReadAllText(strFile))
    Assert.True(modMain.RefListHTML(colHtml, modMain.tdlRefChain))
    Assert.Contains("Antecedent chain #1", colHtml.Text)
    Assert.Contains("<td>SubjectChainSwitch</td><td align='middle'>1</td>", colHtml.Text)
  End Sub

  <Fact>
  Public Sub SaveChains()
    Dim strFile As String = OpenText("chains")
    Dim tdlSaved As DataSet = Nothing

    Assert.True(modMain.RefChainMake(strFile))
    Assert.True(modMain.RefChainSave())
    Assert.True(modXML.ReadDataset("RefChain.xsd", Path.Combine(Path.GetDirectoryName(strFile), "chains_Chains.xml"), tdlSaved))
    Assert.Equal(3, tdlSaved.Tables("Chain").Rows.Count)
    Assert.Equal(5, tdlSaved.Tables("Item").Rows.Count)
  End Sub

  <Fact>
  Public Sub ChainText()
    Assert.True(modMain.RefChainMake(OpenText("chains")))
    Assert.Equal("ROOT--[The king]" & vbCrLf & "chains.2 [NP-SBJ He]", modMain.GetRefChain(3))
  End Sub

  <Fact>
  Public Sub SummaryOverTexts()
    Dim strOne As String = OpenText("chains")
    Dim strTwo As String = Path.Combine(Path.GetDirectoryName(strOne), "other.psdx")
    Dim strHtml As String
    Dim dtrFile As DataRow

    File.Copy(strOne, strTwo)
    dtrFile = modMain.tdlPeriods.Tables("PeriodFile").NewRow
    dtrFile("Name") = "other" : dtrFile("PeriodId") = 2
    dtrFile.SetParentRow(modMain.tdlPeriods.Tables("Period").Select("PeriodId=2")(0))
    modMain.tdlPeriods.Tables("PeriodFile").Rows.Add(dtrFile)
    strHtml = modMain.RefListSummary({strOne, strTwo})
    Assert.Contains("<h4>SubjectChainSwitch</h4>", strHtml)
    Assert.Contains("<tr><td>OE</td><td>chains</td><td align='middle'>1</td><td align='middle'>5</td>", strHtml)
    Assert.Contains("<tr><td>ME</td><td>other</td><td align='middle'>1</td><td align='middle'>5</td>", strHtml)
    ' The two third-person singular chains of each text
    Assert.Equal(4, (strHtml.Length - strHtml.Replace("<td align='left'>", "").Length) \ "<td align='left'>".Length)
  End Sub

  ' Add chain [intChain] with [intLen] and root [intRoot] and one item, the eTree [intTree]
  Private Sub AddChain(ByVal intChain As Integer, ByVal intLen As Integer, ByVal intRoot As Integer, ByVal intTree As Integer)
    Dim dtrChain As DataRow = modMain.tdlRefChain.Tables("Chain").NewRow
    Dim dtrItem As DataRow = modMain.tdlRefChain.Tables("Item").NewRow

    dtrChain("ChainId") = intChain : dtrChain("Len") = intLen : dtrChain("RootEtreeId") = intRoot : dtrChain("PGN") = "3ms"
    modMain.tdlRefChain.Tables("Chain").Rows.Add(dtrChain)
    dtrItem("ItemId") = intChain + 10 : dtrItem("ChainId") = intChain : dtrItem("eTreeId") = intTree
    dtrItem("Syntax") = modMain.IdToNode(intTree).Attributes("Label").Value
    modMain.tdlRefChain.Tables("Item").Rows.Add(dtrItem)
  End Sub

  <Fact>
  Public Sub SummaryShowsTenProtagonists()
    Dim colThis As New StringColl
    Dim colProt As New StringColl
    Dim intI As Integer

    Assert.True(modMain.RefChainMake(OpenText("chains")))
    For intI = 4 To 12
      AddChain(intI, 2, intI, 19)
    Next intI
    Assert.True(modMain.RefListGlobal(modMain.tdlRefChain, modMain.strCurrentFile, colThis, colProt))
    ' The header and the ten longest of the twelve chains
    Assert.Equal(11, colProt.Count)
  End Sub

  <Fact>
  Public Sub OverlapLinksBranchIntoOneChain()
    Dim ndxHim As XmlNode

    Assert.True(modMain.RefChainMake(OpenText("chains")))
    ' A branch whose last item (the final ".") comes after every item of the main chain
    AddChain(4, 1, 2, 21)
    ' By hand: "him" and "He" are selected (the target last), and nothing is linked yet
    Assert.True(modMain.CheckOverlap(False))
    Assert.Same(modMain.IdToNode(8), modMain.ndxCurrentTreeNode)
    Assert.Equal("2", modAuto.CorefAttr(modMain.IdToNode(19), "Ref"))
    modMain.bEdtDirty = False
    Assert.True(modMain.CheckOverlap(True))
    ' "him" now points to "He", not to the branch after it, and "He" takes its chain
    ndxHim = modMain.IdToNode(19)
    Assert.Equal("8", modAuto.CorefAttr(ndxHim, "Ref"))
    Assert.Equal("1", modAuto.CorefAttr(modMain.IdToNode(8), "ChainId"))
    Assert.StartsWith("OverlapRepair ", modMain.GetFeature(ndxHim, "coref", "History"))
    Assert.True(modMain.bEdtDirty)
    Assert.True(modMain.RefChainMake(modMain.strCurrentFile))
    Assert.Equal("3,2", String.Join(",", modMain.tdlRefChain.Tables("Chain").Select("", "ChainId ASC").Select(Function(r) r("Len").ToString)))
  End Sub

  <Fact>
  Public Sub AnimacyAlongChain()
    Assert.True(modMain.RefChainMake(OpenText("chains")))
    Assert.True(modMain.AnimacyPerculate(1, "a"))
    Assert.Equal("a", modMain.GetFeature(modMain.IdToNode(2), "NP", "anim"))
    Assert.Equal("a", modMain.GetFeature(modMain.IdToNode(19), "NP", "anim"))
    Assert.Equal("", modMain.GetFeature(modMain.IdToNode(8), "NP", "anim"))
    Assert.False(modMain.AnimacyPerculate(1, "x"))
  End Sub
End Class

Imports Cesax

' The chart jobs (Chart menu), the feature dictionary (Tools menu) and the tag rules (tagset)
Public Class ChartTests
  ' A fresh start, with a copy of the test file [strName] of Data/chart in a folder of its own
  Private Function NewCopy(ByVal strName As String) As String
    Dim strDir As String = Path.Combine(Path.GetTempPath(), "cesax-chart-" & Guid.NewGuid.ToString("N"))
    Dim strFile As String = Path.Combine(strDir, strName)

    TestEnv.NewDocDir()
    Assert.True(modUtil.InitSettings())
    Directory.CreateDirectory(strDir)
    File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "chart", strName), strFile)
    Return strFile
  End Function

  ' Labels and slots of the constituents of a clause, as "Label:Slot ..."
  Private Function ClauseConsts(ByVal intClauseId As Integer) As String
    Return Join(modMain.tdlChart.Tables("Const").Select("ClauseId=" & intClauseId, "ConstId ASC").
                Select(Function(r) r("Label") & ":" & r("SlotNo")).ToArray(), " ")
  End Function

  <Fact>
  Public Sub ChartOfText()
    Dim strFile As String = NewCopy("chart.psdx")
    Dim strBase As String = Path.Combine(Path.GetDirectoryName(strFile), "chart")

    Assert.True(modMain.LoadOneFile(strFile))
    ' Word order of the whole text: the verbs of line 2 are bracketed, past its comma
    Assert.True(modMain.MakeChart(False, True, "WordOrder", 0, 0, 0))
    Assert.Contains("<td>" & vbCrLf & "S [V1 O1 V2] InfCl" & vbCrLf & "</td>", File.ReadAllText(strBase & "_WordOrder.htm"))

    ' The slot chart: a full and a main clause per line; the dative object is O2, the
    '   infinitive an infinitive clause, and the V2 slot stays free in line 1
    Assert.True(modMain.MakeChart(False, True, "Chart", 50, 50, 50))
    Assert.Equal("Full Main Full Main", Join(modMain.tdlChart.Tables("Clause").Select("", "ClauseId ASC").
                                             Select(Function(r) r("Type").ToString).ToArray(), " "))
    Assert.Equal("S:2 V1:3 O2:4 O1:6", ClauseConsts(2))
    Assert.Equal("S:2 V1:3 O1:4 V2:5 InfCl:6", ClauseConsts(4))
    Assert.Contains("<td class=""verb"">don</td>", File.ReadAllText(strBase & "_Chart.htm"))
    Assert.Contains("Label=""O2"" Text=""þæm men""", File.ReadAllText(strBase & "_chart.xml"))
  End Sub

  <Fact>
  Public Sub ClauseWithoutV2WidensTheChart()
    Dim strFile As String = NewCopy("chart.psdx")

    ' Without its infinitive, line 2 ends in V2 (slot 5); the O1 of line 1 goes past the V2 slot
    Assert.True(modMain.LoadOneFile(strFile))
    modMain.pdxCurrentFile.SelectSingleNode("//eTree[@Id='11']").RemoveChild(modMain.pdxCurrentFile.SelectSingleNode("//eTree[@Id='19']"))
    Assert.True(modMain.MakeChart(False, True, "Chart", 50, 50, 50))
    Assert.Equal("S:2 V1:3 O2:4 O1:6", ClauseConsts(2))
    Assert.Contains("Number of slots = 6", File.ReadAllText(Path.Combine(Path.GetDirectoryName(strFile), "chart_Chart.htm")))
  End Sub

  <Fact>
  Public Sub FeatureDictionaryOfVerbs()
    Dim strFile As String = NewCopy("verbs.txt")

    ' Three lines vern;src;type
    Assert.True(modMain.MakeFeatDict(modMain.CAT_VBTYPE, strFile))
    Assert.Equal(3, modMain.tblFeatDict.Rows.Count)
    Assert.Equal("unacc", modMain.GetFeatEntry(modMain.CAT_VBTYPE, "feallan"))
    Assert.Equal("", modMain.GetFeatEntry(modMain.CAT_VBTYPE, "feallan", "3"))
    Assert.Equal("(Found no like terms)" & vbCrLf, modMain.GetFeatLike(modMain.CAT_VBTYPE, "feallan"))
    ' As Verb, a word is unaccusative when it is listed
    Assert.True(modMain.MakeFeatDict(modMain.CAT_VB, strFile))
    Assert.Equal("unacc", modMain.GetFeatEntry(modMain.CAT_VB, "arisan"))
    Assert.Equal("other", modMain.GetFeatEntry(modMain.CAT_VB, "singan"))
  End Sub

  <Fact>
  Public Sub TagRuleForNode()
    Dim pdxThis As New XmlDocument

    pdxThis.LoadXml("<forest><eTree Label='ROOT'><eTree Label='S'><eTree Label='NP'><eTree Label='PRP'><eLeaf Text='He'/></eTree></eTree>" &
                    "<eTree Label='VP'><eTree Label='VBZ'><eLeaf Text='Is'/></eTree></eTree></eTree></eTree></forest>")
    Dim tsThis As New tagset
    ' The first rule that matches: "is" makes VBZ a form of BE; NP under S is the subject
    Assert.Equal("BEP", tsThis.action(pdxThis.SelectSingleNode("//eTree[@Label='VBZ']")).dst)
    Assert.Equal("NP-SBJ", tsThis.action(pdxThis.SelectSingleNode("//eTree[@Label='NP']")).dst)
    Assert.Equal("IP-MAT", tsThis.action(pdxThis.SelectSingleNode("//eTree[@Label='S']")).dst)
  End Sub
End Class

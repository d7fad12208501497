Imports Cesax

' The Corpus menu: a corpus results database (load, add, order, renumber, save) and Timbl files
Public Class ResultsTests
  ' Start as the program does, with a copy of a test database in a folder of its own
  Private Function StartWith(ByVal strName As String) As String
    ' Each test works on a copy in a fresh folder, so saves and renumbering never change the
    ' shipped test data.
    Dim strDir As String = Path.Combine(Path.GetTempPath(), "cesax-results-" & Guid.NewGuid.ToString("N"))
    Dim strFile As String = Path.Combine(strDir, strName)

    TestEnv.NewDocDir()
    Directory.CreateDirectory(strDir)
    ' The copy is made before the settings are read.
    File.Copy(DataFile(strName), strFile)
    Assert.True(modUtil.InitSettings())
    Return strFile
  End Function

  Private Function DataFile(ByVal strName As String) As String
    Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "results", strName)
  End Function

  ' The Results of a saved database, in their order, as "ResId:PeriodNo TextId forestId/Features"
  Private Function SavedKeys(ByVal strSaved As String) As String
    ' Each Result becomes "ResId:PeriodNo TextId forestId/Features", for example ResId 1, period
    ' 1, text a, forest 1 and two Features give "1:1a1/2".
    Dim pdxSaved As New XmlDocument
    Dim lstKey As New List(Of String)

    pdxSaved.Load(strSaved)
    For Each ndxRes As XmlNode In pdxSaved.SelectNodes("/CrpOview/Result")
      lstKey.Add(GetAttrValue(ndxRes, "ResId") & ":" & GetAttrValue(ndxRes, "PeriodNo") & GetAttrValue(ndxRes, "TextId") &
                 GetAttrValue(ndxRes, "forestId") & "/" & ndxRes.SelectNodes("./Feature").Count)
    Next
    Return String.Join(" ", lstKey)
  End Function

  <Fact>
  Public Sub LoadReadsTheDatabaseAndOffersItAtTheNextStart()
    Dim strFile As String = StartWith("dbase.xml")

    Assert.True(modMain.CorpusLoad(strFile))
    Assert.Equal(4, modMain.tdlResults.Tables("Result").Rows.Count)
    Assert.Equal(8, modMain.tdlResults.Tables("Feature").Rows.Count)
    Assert.Equal("CrpOview", modMain.pdxCrpDbase.DocumentElement.Name)
    ' The tables and the document are one
    modMain.tdlResults.Tables("Result").Rows(2)("Cat") = "XP"
    ' Changing a table cell is seen in the matching XML node, so after a load the tables and the
    ' document stay in step.
    Assert.Equal("XP", GetAttrValue(modMain.pdxCrpDbase.SelectNodes("//Result")(2), "Cat"))
    Assert.Contains("holds 4 results", Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
    ' The next start offers it as the recent corpus file
    modMain.strCrpLast = ""
    Assert.True(modUtil.InitSettings())
    Assert.Equal(strFile, modMain.strCrpLast)
    ' The "&1" is the menu's accelerator prefix in front of the file name.
    Assert.Equal("&1 dbase.xml", Cesax.My.MyProject.Forms.frmMain.mnuCorpusRecent1.Text)
  End Sub

  <Fact>
  Public Sub AddOrderAndSaveGiveOneOrderedDatabase()
    Dim strFile As String = StartWith("dbase.xml")
    Dim strSaved As String = Path.Combine(Path.GetDirectoryName(strFile), "saved.xml")

    Assert.True(modMain.CorpusLoad(strFile))
    ' The Result with Status "Remove" stays out
    Assert.True(modMain.CorpusAddFile(DataFile("more.xml")))
    Assert.Equal(5, modMain.tdlResults.Tables("Result").Rows.Count)
    Assert.True(modMain.CorpusOrderBy())
    Assert.True(modMain.TrySaveResDb(strSaved))
    ' The saved order is by period, then text (b before d), then forest, and the ResIds are
    ' renumbered 1 to 5 in that order.
    Assert.Equal("1:1a1/2 2:1a2/2 3:2b4/2 4:2d3/2 5:3c7/2", SavedKeys(strSaved))
    Dim pdxSaved As New XmlDocument
    pdxSaved.Load(strSaved)
    ' The imported Result from text d is saved with Status DoneImp.
    Assert.Equal("DoneImp", GetAttrValue(pdxSaved.SelectSingleNode("//Result[@TextId='d']"), "Status"))
  End Sub

  <Fact>
  Public Sub LoadOrderAndSaveKeepEveryResult()
    Dim strFile As String = StartWith("dbase.xml")
    Dim strSaved As String = Path.Combine(Path.GetDirectoryName(strFile), "saved.xml")

    Assert.True(modMain.CorpusLoad(strFile))
    Assert.True(modMain.CorpusOrderBy())
    Assert.True(modMain.TrySaveResDb(strSaved))
    ' Without an added file, ordering and saving keep all four Results and their Features.
    Assert.Equal("1:1a1/2 2:1a2/2 3:2b4/2 4:3c7/2", SavedKeys(strSaved))
  End Sub

  <Fact>
  Public Sub ReOrderRenumbersTheFileOnDisk()
    Dim strFile As String = StartWith("more.xml")
    Dim pdxThis As New XmlDocument

    ' ReOrder works on the file on disk without loading it first, and the test reads the
    ' renumbered ResIds back from that file.
    Assert.True(modMain.CorpusReOrder(strFile))
    pdxThis.Load(strFile)
    Assert.Equal("1", GetAttrValue(pdxThis.SelectNodes("//Result")(0), "ResId"))
    Assert.Equal("2", GetAttrValue(pdxThis.SelectNodes("//Result")(1), "ResId"))
  End Sub

  <Fact>
  Public Sub TenfoldTimblFilesHoldOneResultALine()
    Dim strFile As String = StartWith("dbase.xml")
    Dim strOut As String = Path.Combine(Path.GetDirectoryName(strFile), "tb")
    Dim strReport As String = ""
    Dim lstLine As List(Of String)

    Assert.True(modMain.CorpusLoad(strFile))
    Assert.True(modMain.CorpusPrepareTimbl(strOut, "ten", 70, {"OE", "ME"}, strReport))
    Assert.Contains("tb_1.train", strReport)
    ' Each of the ten folds splits the same Results between train and test, so in every fold the
    ' two files together sorted give the same three lines.
    For intI As Integer = 1 To 10
      ' The eModE Result stays out; features go in the columns of the first Result (NPtype, GrRole)
      lstLine = File.ReadAllLines(strOut & "_" & intI & ".train").Concat(File.ReadAllLines(strOut & "_" & intI & ".test")).
        Where(Function(s) s <> "").OrderBy(Function(s) s).ToList()
      Assert.Equal("DefNP,Subject,NP|Pro,Subject,NP|Pro,Subject,NP", String.Join("|", lstLine))
    Next
  End Sub
End Class

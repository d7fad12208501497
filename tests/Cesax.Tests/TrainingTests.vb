Imports Cesax

' Coreference training data, on a resolved text ("John came in. John loved his mother.": NP 2
' New, NP 8 Identity to 2, NP 11 New, "his" (12) Identity to 8)
Public Class TrainingTests
  Private ReadOnly strText As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "training", "resolved.psdx")

  ' Start as the program does; the period of the text is known, so none is asked
  Private Sub Start()
    Dim dtrFile As DataRow

    TestEnv.NewDocDir()
    Assert.True(modUtil.InitSettings())
    dtrFile = modMain.tdlPeriods.Tables("PeriodFile").NewRow
    dtrFile("Name") = "resolved" : dtrFile("Search") = "resolved" : dtrFile("PeriodId") = 1
    dtrFile.SetParentRow(modMain.tdlPeriods.Tables("Period").Select("PeriodId=1")(0))
    modMain.tdlPeriods.Tables("PeriodFile").Rows.Add(dtrFile)
  End Sub

  <Fact>
  Public Sub MakeTrainingDataGivesALinePerReferringNode()
    Dim strOut As String
    Dim arLine() As String

    Start()
    strOut = Path.Combine(modUtil.GetDocDir(), "training.csv")
    ' A text is open in the editor, and stays so
    Assert.True(modMain.LoadOneFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "coref", "coref1.psdx")))
    Dim pdxOpen As XmlDocument = modMain.pdxCurrentFile

    ' The full vector: 26 features and the state, the nodes in document order (2, 8, 11, 12)
    Assert.True(modAuto.MakeTrainingData({strText}, False, strOut))
    arLine = File.ReadAllLines(strOut)
    Assert.Equal(4, arLine.Length)
    Assert.All(arLine, Sub(s) Assert.Equal(27, s.Split(","c).Length))
    Assert.Equal("New,Linked,New,Linked", String.Join(",", arLine.Select(Function(s) s.Split(","c).Last)))
    Assert.StartsWith("NP-SBJ,Proper,Subject,", arLine(0))
    Assert.Contains("Training data: 4 lines from " & strText, Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
    Assert.Same(pdxOpen, modMain.pdxCurrentFile)
    Assert.EndsWith("coref1.psdx", modMain.strCurrentFile)

    ' The small vector (made anew): 6 features and the state; the sixth says whether the head
    ' was mentioned before ("John" of NP 8 after NP 2)
    Assert.True(modAuto.MakeTrainingData({strText}, True, strOut))
    Assert.Equal({"SBJ,NPR,-,-,Proper,0,New", "SBJ,NPR,-,-,Proper,1,Linked", "OB1,N,A,-,DefNP,0,New", "-,PRO$,-,N,PossPro,0,Linked"},
                 File.ReadAllLines(strOut))
  End Sub

  <Fact>
  Public Sub CollectingTrainingDataWritesTheCandidatesBesideTheTrainingFile()
    Dim arLine() As String
    Dim frmThis As frmMain = Cesax.My.MyProject.Forms.frmMain

    Start()
    modAuto.strTrainingFile = Path.Combine(modUtil.GetDocDir(), "training.csv")
    Assert.True(modMain.LoadOneFile(strText))
    ' Resolving again with Collect training data on: a state line for each source that has its
    ' link, and for the linked ones a line per candidate antecedent (the first source comes when
    ' there is none yet)
    frmThis.mnuCorefCollect.PerformClick()
    Try
      Assert.True(modAuto.bTraining)
      frmThis.mnuCorefAuto.PerformClick()
    Finally
      frmThis.mnuCorefCollect.PerformClick()
    End Try
    Assert.False(modAuto.bTraining)
    ' Switched off, a resolution adds nothing
    frmThis.mnuCorefAuto.PerformClick()
    Assert.Equal(4, File.ReadAllLines(modAuto.strTrainingFile).Length)
    arLine = File.ReadAllLines(Path.Combine(modUtil.GetDocDir(), "training-coref.csv"))
    ' Stack features of the source and the candidate (11 each), 5 constraints and the label
    Assert.Equal(5, arLine.Length)
    Assert.All(arLine, Sub(s) Assert.Equal(28, s.Split(","c).Length))
    ' NP 8 with its antecedent NP 2 among the candidates
    Assert.Single(arLine, Function(s) s.EndsWith(",Identity"))
  End Sub
End Class

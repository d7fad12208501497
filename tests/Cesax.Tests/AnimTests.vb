Imports Cesax

' The animacy, category and period jobs of the Adapt menu, on a small text of the period eModE
' (by the period file of the tests) with one chain: "they" (Identity) > "The stones" (New); the
' pronoun "hem" is in no chain
Public Class AnimTests

  ' Start as the program does, with the period file of the tests, and open a copy of the test
  ' text as [strName] (another name than anim leaves the text without a period)
  Private Function OpenText(ByVal strName As String) As String
    Dim strDir As String = TestEnv.NewDocDir()
    Dim strFile As String = Path.Combine(strDir, strName & ".psdx")
    Dim strData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "anim")

    Assert.True(modUtil.InitSettings())
    modMain.strPeriodFile = Path.Combine(strDir, "periods.xml")
    File.Copy(Path.Combine(strData, "periods.xml"), modMain.strPeriodFile)
    modMain.TryReadPeriods()
    File.WriteAllText(strFile, File.ReadAllText(Path.Combine(strData, "anim.psdx")).Replace("anim", strName))
    Assert.True(modMain.LoadOneFile(strFile))
    Return strFile
  End Function

  Private Function Anim(ByVal intId As Integer) As String
    Return modMain.GetFeature(modMain.IdToNode(intId), "NP", "anim")
  End Function

  <Fact>
  Public Sub AnimacyAlongTheChain()
    Dim frmAsk As frmAnimacy = Cesax.My.MyProject.Forms.frmAnimacy
    Dim strChain As String = ""
    Dim hShown As EventHandler = Sub(sender, e)
                                   strChain = frmAsk.Chain
                                   frmAsk.Animacy = "i"
                                   frmAsk.DialogResult = Windows.Forms.DialogResult.OK
                                 End Sub

    OpenText("anim")
    ' Third person plural: nothing tells, so the user is asked once for the chain
    AddHandler frmAsk.Shown, hShown
    Try
      Assert.True(modAdapt.ChainAnimText(False))
    Finally
      RemoveHandler frmAsk.Shown, hShown
    End Try
    Assert.Contains("they", strChain)
    Assert.Contains("stones", strChain)
    Assert.Equal("i", Anim(10))
    Assert.Equal("i", Anim(2))
    ' An anchor that has a value already gives it to the chain (no question)
    Assert.True(modMain.AddFeature(modMain.pdxCurrentFile, modMain.IdToNode(10), "NP", "anim", "a"))
    Assert.True(modMain.AddFeature(modMain.pdxCurrentFile, modMain.IdToNode(2), "NP", "anim", ""))
    Assert.True(modAdapt.ChainAnimText(False))
    Assert.Equal("a", Anim(2))
  End Sub

  <Fact>
  Public Sub PronounsUsedAndMissing()
    Dim strHtml As String

    OpenText("anim")
    strHtml = modAdapt.CategoryReport({}, modMain.CAT_NP)
    ' they: used, under the settings' row 3p, with its variants
    Assert.Contains("<h2>1. 3p</h2><br>" & vbCrLf & "Third person plural<br>", strHtml)
    Assert.Contains("<tr><td>they</td><td>Then they broke . [anim,anim.2]</td></tr>", strHtml)
    ' hem: missing for eModE, with what the settings have for 3p in eModE and before
    Assert.Contains("<tr><td>1</td><td>hem</td><td>3p</td><td>eModE</td><td>Men saw hem soon . [anim,anim.3]</td></tr>", strHtml)
    Assert.Contains("<b>3p</b> (eModE):<br>Variant definition:<br>&nbsp;&nbsp;they|them|their|theirs<br>", strHtml)
    Assert.Contains("ME: hi|heo|+tei|thei|they|hem", strHtml)
  End Sub

  <Fact>
  Public Sub AskAndStorePeriod()
    Dim frmAsk As frmPeriod = Cesax.My.MyProject.Forms.frmPeriod
    Dim tdlSaved As DataSet = Nothing
    Dim hShown As EventHandler = Sub(sender, e)
                                   frmAsk.Period = "ME"
                                   frmAsk.DialogResult = Windows.Forms.DialogResult.OK
                                 End Sub

    OpenText("other")
    AddHandler frmAsk.Shown, hShown
    Try
      Assert.Equal("ME", modAdapt.GetPeriod(modMain.pdxCurrentFile, True))
    Finally
      RemoveHandler frmAsk.Shown, hShown
    End Try
    ' Stored in the period file, where it is found from now on
    Assert.True(modXML.ReadDataset("PeriodDef.xsd", modMain.strPeriodFile, tdlSaved))
    Assert.Equal(2, tdlSaved.Tables("PeriodFile").Select("Name='other' AND Search='other'")(0)("PeriodId"))
    Assert.Equal("ME", modAdapt.GetPeriod(modMain.pdxCurrentFile, False))
  End Sub

End Class

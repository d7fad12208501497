Imports Cesax
Imports System.Windows.Forms

' The MED jobs of the Lemma menu: adapt the MorphDict to MED, build [VernPos] from [Morph], and
' spread the [VernPos] lemmas over a folder of texts
Public Class MedTests
  Implements IDisposable
  Private Shared ReadOnly strData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "med")

  ' Answers the modal windows a job opens, one after the other: a DialogResult closes a message
  ' box with that answer, a String is the file chosen in the open-file dialog, Nothing cancels
  ' the dialog. When the list is used up, message boxes get No and dialogs Cancel.
  Private Class Answers
    Implements IDisposable
    Private ReadOnly tmrAsk As New Timer With {.Interval = 50}
    Private ReadOnly colAnswer As Queue(Of Object)
    Private ReadOnly colAnswered As New HashSet(Of Form)

    Public Sub New(ByVal arAnswer() As Object)
      colAnswer = New Queue(Of Object)(arAnswer)
      AddHandler tmrAsk.Tick, AddressOf Answer
      tmrAsk.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
      For Each frmAsk As Form In Application.OpenForms
        If (Not frmAsk.Modal) OrElse (Not frmAsk.Visible) OrElse colAnswered.Contains(frmAsk) Then Continue For
        ' The open-file dialog is shown again and again by the same form
        colAnswered.Add(frmAsk)
        AddHandler frmAsk.VisibleChanged, Sub() If (Not frmAsk.Visible) Then colAnswered.Remove(frmAsk)
        Dim bBox As Boolean = (frmAsk.GetType().Name = "MessageBoxForm")
        Dim objAnswer As Object = If(colAnswer.Count > 0, colAnswer.Dequeue(), Nothing)
        If (TypeOf objAnswer Is String) Then
          ' Type the file name and press Open
          Dim colCtl As New List(Of Control)({frmAsk})
          Dim intI As Integer = 0
          Do While (intI < colCtl.Count)
            colCtl.AddRange(colCtl(intI).Controls.Cast(Of Control))
            intI += 1
          Loop
          colCtl.OfType(Of ComboBox).First(Function(cboThis) cboThis.DropDownStyle = ComboBoxStyle.DropDown AndAlso cboThis.GetType() Is GetType(ComboBox)).Text = CStr(objAnswer)
          colCtl.OfType(Of Button).First(Function(cmdThis) cmdThis.Text.Replace("&", "") = "Open").PerformClick()
        ElseIf (objAnswer Is Nothing) Then
          frmAsk.DialogResult = If(bBox, DialogResult.No, DialogResult.Cancel)
        Else
          frmAsk.DialogResult = CType(objAnswer, DialogResult)
        End If
        Exit For
      Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      tmrAsk.Dispose()
    End Sub
  End Class

  ' Start as the program does, with the test MorphDict open. Mono reads HOME only once, so the
  ' documents folder may be the user's own: the MorphDict is removed after each test.
  Private Shared Sub OpenDict()
    File.Copy(Path.Combine(strData, "MorphDictME.xml"), Path.Combine(TestEnv.NewDocDir(), "MorphDictME.xml"), True)
    Assert.True(modUtil.InitSettings())
    modMain.tdlMorphDict = Nothing
    modMain.MorphDictIni(False, "MorphDictME.xml")
    Cesax.My.MyProject.Forms.frmMain.tbGenLog.Clear()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    modMain.tdlMorphDict = Nothing
    File.Delete(Path.Combine(modUtil.GetDocDir(), "MorphDictME.xml"))
  End Sub

  Private Shared Function Rows(ByVal strTable As String, ByVal strFilter As String) As DataRow()
    Return modMain.tdlMorphDict.Tables(strTable).Select(strFilter)
  End Function

  ' MorphDictAdaptMed for the verbs, with the MED file where its code looks for it (below the
  ' working folder) and the questions answered in order
  Private Shared Function AdaptMed(ParamArray arAnswer() As Object) As Boolean
    Dim strWork As String = Path.Combine(Path.GetTempPath(), "cesax-med-" & Guid.NewGuid.ToString("N"))
    Dim strMed As String = Path.Combine(strWork, "D:", "Data Files", "Research", "2013", "V2_ME", "Data")
    Dim strCwd As String = Environment.CurrentDirectory

    Directory.CreateDirectory(strMed)
    File.Copy(Path.Combine(strData, "MED_combinedRes.xml"), Path.Combine(strMed, "MED_combinedRes.xml"))
    Environment.CurrentDirectory = strWork
    Try
      Using New Answers(arAnswer)
        Return modLemmatize.MorphDictAdaptMed("verbs")
      End Using
    Finally
      Environment.CurrentDirectory = strCwd
      Directory.Delete(strWork, True)
    End Try
  End Function

  ' MorphDictAdaptMed, steps 2, 3, 4 and 7 (the other questions answered No)
  <Fact>
  Public Sub AdaptMedSetsNumbersLinksAndForms()
    Dim Y As DialogResult = DialogResult.Yes, N As DialogResult = DialogResult.No

    OpenDict()
    Assert.True(AdaptMed(N, Y, Y, Path.Combine(strData, "step3.csv"), Nothing, Y, N, N, N, N, Y))
    ' 2: "taken" has no lemma row for MED300 yet; the new one carries that number
    Dim dtrNew As DataRow() = Rows("Morph", "l='taken' AND f='s=MED300' AND t='l' AND EntryId=3")
    Assert.Single(dtrNew)
    Assert.Equal(dtrNew(0)("MorphId"), Rows("VernPos", "Vern='toke'")(0)("MorphId"))
    ' 3: the [VernPos] row with the old lemma gets the new lemma, the number and the link
    Dim dtrVp As DataRow = Rows("VernPos", "Vern='luvede'")(0)
    Assert.Equal({"loven", "s=MED200", "3"}, {dtrVp("l"), dtrVp("f"), dtrVp("MorphId").ToString})
    Assert.Contains("Changes to [VernPos]: 1", Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
    ' 4: beren gets its number from MED, and its [VernPos] row the link to the beren row
    Assert.Equal("s=MED100", Rows("Morph", "MorphId=4")(0)("f"))
    Assert.Equal(4, Rows("VernPos", "Vern='bar'")(0)("MorphId"))
    ' 7: the MED verb forms missing from [Morph] are added, a VBN with its VAN twin
    Assert.Contains("Additions to [Morph]: 5" & vbCrLf & "Additions to [VernPos]: 0", Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
    Assert.Single(Rows("Morph", "Vern='born' AND Label='VAN' AND l='beren' AND f='s=MED100'"))
    ' All is saved
    Dim dsSaved As DataSet = Nothing
    Assert.True(modXML.ReadDataset("MorphDict.xsd", modMain.strMorphDictFile, dsSaved))
    Assert.Equal(14, dsSaved.Tables("Morph").Rows.Count)
  End Sub

  ' MorphDictAdaptMed, step 5, step 6c and the copy of [Morph] to [VernPos]
  <Fact>
  Public Sub AdaptMedSpreadsNumbersAndCopiesMorph()
    Dim Y As DialogResult = DialogResult.Yes, N As DialogResult = DialogResult.No

    OpenDict()
    Assert.True(AdaptMed(N, N, N, N, Y, N, N, Y, Path.Combine(strData, "step6c.csv"), Nothing, N, N, N, N, N, Y))
    ' 5: each [VernPos] row is linked to the lemma row of its own lemma
    Assert.Equal(5, Rows("VernPos", "Vern='wente'")(0)("MorphId"))
    Assert.Equal(4, Rows("VernPos", "Vern='bar'")(0)("MorphId"))
    ' 6c: the [Morph] lemma row added for speken carries the number of the line
    Assert.Equal("s=MED500", Rows("Morph", "Vern='speken' AND t='l'")(0)("f"))
    Assert.Equal("s=MED500", Rows("VernPos", "Vern='spak'")(0)("f"))
    ' Copy: "loved" takes lemma and number of its [Morph] row
    Dim dtrVp As DataRow = Rows("VernPos", "Vern='loved'")(0)
    Assert.Equal({"loven", "s=MED200"}, {dtrVp("l"), dtrVp("f")})
  End Sub

  ' MorphDictCreateVernPos: one [VernPos] row for each form, tag and lemma of [Morph], linked to its [Morph] row
  <Fact>
  Public Sub CreateVernPosFromMorph()
    OpenDict()
    Assert.True(modLemmatize.MorphDictCreateVernPos())
    Dim dtrNew As DataRow() = Rows("VernPos", "v='taken'")
    Assert.Single(dtrNew)
    Assert.Equal({"taken", "VB", "LemmaFeat", "s=MED301", "LinkToMorphId=1"},
                 {dtrNew(0)("Vern"), dtrNew(0)("Pos"), dtrNew(0)("Type"), dtrNew(0)("f"), dtrNew(0)("Src")})
    Assert.Contains("there were 1 double entries skipped", Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
    Dim dsSaved As DataSet = Nothing
    Assert.True(modXML.ReadDataset("MorphDict.xsd", modMain.strMorphDictFile, dsSaved))
    Assert.Equal(14, dsSaved.Tables("VernPos").Rows.Count)
  End Sub

  ' MorphSpreadVernPos: the verbs of each text (subfolders too) get lemma and features; the texts are written
  ' to the output folder and the input stays as it was
  <Fact>
  Public Sub SpreadVernPosOverTexts()
    Dim strOut As String = Path.Combine(Path.GetTempPath(), "cesax-out-" & Guid.NewGuid.ToString("N"))
    Dim pdxOut As XmlDocument = Nothing

    OpenDict()
    Directory.CreateDirectory(strOut)
    Assert.True(modLemmatize.MorphSpreadVernPos(Path.Combine(strData, "texts"), strOut, "ME", "VB*"))
    Assert.True(modXML.ReadXmlDoc(Path.Combine(strOut, "a.psdx"), pdxOut))
    Dim ndxVerb As XmlNode = pdxOut.SelectSingleNode("//eTree[@Id=4]")
    Assert.Equal({"taken", "MED300"}, {modMain.GetFeature(ndxVerb, "M", "l"), modMain.GetFeature(ndxVerb, "M", "s")})
    Assert.Null(pdxOut.SelectSingleNode("//eTree[@Id=3]/fs"))
    Assert.True(modXML.ReadXmlDoc(Path.Combine(strOut, "b.psdx"), pdxOut))
    Assert.Equal("speken", modMain.GetFeature(pdxOut.SelectSingleNode("//eTree[@Id=4]"), "M", "l"))
    Assert.DoesNotContain("<fs", File.ReadAllText(Path.Combine(strData, "texts", "a.psdx")))
    Directory.Delete(strOut, True)
  End Sub

  ' A form with an apostrophe gets its [Morph] row like any other
  <Fact>
  Public Sub CheckMedNumberTakesApostrophes()
    OpenDict()
    Assert.True(modLemmatize.CheckMedNumber("'ll", "MD", "willen", "s=MED52797"))
    Assert.Single(Rows("Morph", "Vern='''ll' AND Label='MD' AND l='willen'"))
  End Sub
End Class

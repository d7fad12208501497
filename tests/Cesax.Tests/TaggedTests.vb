Imports Cesax

' Morphology from the tagged OE corpus (Adapt menu) on a small text and a tagged file made for it,
' whose tokens line up with the leaves but for one word that the text splits (for + +t+am)
Public Class TaggedTests
  Private Shared ReadOnly strData As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "tagged")

  Private Shared Function Feature(ByVal intId As Integer, ByVal strName As String) As String
    Return modMain.GetFeature(modMain.pdxCurrentFile.SelectSingleNode("//eTree[@Id='" & intId & "']"), "M", strName)
  End Function

  <Fact>
  Public Sub ImportGivesTaggedFeaturesAndJoinsTheSplitWord()
    TestEnv.NewDocDir()
    modMain.tdlMorphTag = Nothing
    Assert.True(modUtil.InitSettings())
    ' The TorCam row of the text's code names its tagged file in the tagged corpus folder
    modMain.strOEtaggedDir = strData
    modMain.tdlMorphTag.Tables("TorCam").Rows.Add("T03001", "T03001.txt")
    Assert.True(modMain.LoadOneFile(Path.Combine(strData, "text.psdx")))
    Assert.False(modMain.bEdtDirty)

    Cesax.My.MyProject.Forms.frmMain.mnuAdaptTagged.PerformClick()

    ' The forest before the code has no tagged file: it keeps its features
    Assert.Equal("cwe+tan", Feature(2, "l"))
    ' The tagged word forthaem goes to the second part of the split word
    Assert.Equal("", Feature(6, "lemma"))
    Assert.Equal("forthaem", Feature(7, "lemma"))
    Assert.Equal("C", Feature(7, "comType"))
    Assert.Equal("n|s|m|D", Feature(9, "case") & "|" & Feature(9, "number") & "|" & Feature(9, "gender") & "|" & Feature(9, "comType"))
    Assert.Equal("cuman|p|i|3", Feature(11, "lemma") & "|" & Feature(11, "tense") & "|" & Feature(11, "mood") & "|" & Feature(11, "person"))
    Assert.True(modMain.bEdtDirty)
    Assert.Contains("Tagged OE morphology: features added", Cesax.My.MyProject.Forms.frmMain.tbGenLog.Text)
  End Sub
End Class

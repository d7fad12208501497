Imports Cesax

' The start job: a first start makes the settings file from the shipped defaults and reads it
Public Class StartTests
  <Fact>
  Public Sub FirstStartCreatesAndReadsSettings()
    TestEnv.NewDocDir()

    Assert.True(modUtil.InitSettings())
    Assert.True(File.Exists(modUtil.strSetFile))
    Assert.Equal(250, modMain.intAbsMaxIPdist)
    Assert.Equal(2, modMain.intLogBase)
    Assert.True(File.Exists(modMain.strPeriodFile))
    Assert.Equal(4, modMain.tdlPeriods.Tables("Period").Rows.Count)
    Assert.True(modMain.CheckSettings())
  End Sub
End Class

Imports Cesax

' Test helper: each test gets its own, empty documents folder
Public Module TestEnv
  Public Function NewDocDir() As String
    modUtil.strDocDir = Path.Combine(Path.GetTempPath(), "cesax-test-" & Guid.NewGuid.ToString("N"))
    Return modUtil.GetDocDir()
  End Function
End Module

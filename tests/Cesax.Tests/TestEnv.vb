Imports Cesax

' Test helper: each test gets its own, empty documents folder (HOME under Mono)
Public Module TestEnv
  Public Function NewDocDir() As String
    Dim strHome As String = Path.Combine(Path.GetTempPath(), "cesax-test-" & Guid.NewGuid.ToString("N"))

    Directory.CreateDirectory(strHome)
    Environment.SetEnvironmentVariable("HOME", strHome)
    Return modUtil.GetDocDir()
  End Function
End Module

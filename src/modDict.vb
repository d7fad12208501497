Imports System.IO

Module modDict
  ' ------------------------------------------------------------------------------------
  ' Name:   TryReadChainDict
  ' Goal:   Read the chain dictionary (strChainDict, schema strSchemaCdict) into
  '           tdlChainDict; without the file, the dictionary starts empty
  ' ------------------------------------------------------------------------------------
  Public Function TryReadChainDict() As Boolean
    Try
      If (strChainDict <> "") AndAlso (File.Exists(strChainDict)) Then
        Return ReadDataset(strSchemaCdict, strChainDict, tdlChainDict)
      End If
      Return CreateDataSet(strSchemaCdict, tdlChainDict)
    Catch ex As Exception
      HandleErr("modDict/TryReadChainDict error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function
  Public Function ChainDictHas(ByVal strHead As String, ByVal objAntHead As Object, ByVal objAntEqual As Object) As Boolean
    Throw New NotImplementedException()
  End Function
End Module

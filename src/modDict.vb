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

  ' ------------------------------------------------------------------------------------
  ' Name:   ChainDictHas
  ' Goal:   Whether the chain dictionary (TryReadChainDict) has an entry that lets an NP
  '           with head [strHead] refer back to an antecedent with head [objAntHead], or with
  '           one of the heads in the ";"-list [objAntEqual] (the heads of its chain)
  ' ------------------------------------------------------------------------------------
  Public Function ChainDictHas(ByVal strHead As String, ByVal objAntHead As Object, ByVal objAntEqual As Object) As Boolean
    Dim strAnt As String

    Try
      If (tdlChainDict Is Nothing) OrElse (strHead = "") Then Return False
      For Each dtrEntry As DataRow In tdlChainDict.Tables("Entry").Select("Head = '" & strHead.Replace("'", "''") & "'")
        strAnt = dtrEntry("Ant") & ""
        If (strAnt <> "") AndAlso ((strAnt = (objAntHead & "")) OrElse (IsInSemiStack(objAntEqual & "", strAnt, ";"))) Then Return True
      Next
      Return False
    Catch ex As Exception
      HandleErr("modDict/ChainDictHas error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function
End Module

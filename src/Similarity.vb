' ----------------------------------------------------------------------------------------
' Name:   Similarity
' Goal:   Similarity of two words (higher is more alike)
' ----------------------------------------------------------------------------------------
Public Class Similarity
  ' ------------------------------------------------------------------------------------
  ' Name:   LevenDist
  ' Goal:   The similarity of strA and strB in percent: 100 less the share of the longer
  '           word that the Levenshtein distance (insertions, deletions and substitutions
  '           of one letter each) takes, e.g. "lufode"/"lufade" 83. intMax returns the
  '           length of the longer word.
  ' ------------------------------------------------------------------------------------
  Public Function LevenDist(ByVal strA As String, ByVal strB As String, ByRef intMax As Integer) As Integer
    Dim arPrev() As Integer
    Dim arThis() As Integer
    Dim intI As Integer
    Dim intJ As Integer

    Try
      intMax = Math.Max(strA.Length, strB.Length)
      If (intMax = 0) Then Return 100
      ' One row of the distance matrix after the other
      ReDim arPrev(strB.Length)
      ReDim arThis(strB.Length)
      For intJ = 0 To strB.Length
        arPrev(intJ) = intJ
      Next intJ
      For intI = 1 To strA.Length
        arThis(0) = intI
        For intJ = 1 To strB.Length
          arThis(intJ) = Math.Min(Math.Min(arPrev(intJ) + 1, arThis(intJ - 1) + 1),
                                  arPrev(intJ - 1) + If(strA(intI - 1) = strB(intJ - 1), 0, 1))
        Next intJ
        Dim arSwap() As Integer = arPrev : arPrev = arThis : arThis = arSwap
      Next intI
      Return (100 * (intMax - arPrev(strB.Length))) \ intMax
    Catch ex As Exception
      HandleErr("Similarity/LevenDist error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return 0
    End Try
  End Function
End Class

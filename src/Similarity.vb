' ----------------------------------------------------------------------------------------
' Name:   Similarity
' Goal:   Similarity of two words (higher is more alike)
' ----------------------------------------------------------------------------------------
Public Class Similarity
  Public Function LevenDist(ByVal strA As String, ByVal strB As String, ByRef intMax As Integer) As Integer
    Throw New NotImplementedException()
  End Function
End Class

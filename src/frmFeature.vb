' ----------------------------------------------------------------------------------------
' Name:   frmFeature
' Goal:   Plain form that modMain creates at start-up; the program shows none of its own.
' ----------------------------------------------------------------------------------------
Public Class frmFeature
  Inherits Form
End Class

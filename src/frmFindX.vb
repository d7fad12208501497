' ----------------------------------------------------------------------------------------
' Name:   frmFindX
' Goal:   Plain form that modMain creates at start-up; the program shows none of its own.
' ----------------------------------------------------------------------------------------
Public Class frmFindX
  Inherits Form
End Class

' ----------------------------------------------------------------------------------------
' Name:   frmFind
' Goal:   Plain form that modMain creates at start-up; the program shows none of its own.
' ----------------------------------------------------------------------------------------
Public Class frmFind
  Inherits Form
End Class

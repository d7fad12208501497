' ----------------------------------------------------------------------------------------
' Name:   frmPeriod
' Goal:   Asks the user for the period of a text
' ----------------------------------------------------------------------------------------
Public Class frmPeriod
  Inherits Form

  ' The text asked about
  Public Property FileName() As String
    Get
      Return tbFile.Text
    End Get
    Set(ByVal value As String)
      tbFile.Text = value
    End Set
  End Property

  ' The period chosen: the Name of a Period of the period definitions (tdlPeriods)
  Public Property Period() As String
    Get
      Return If(cboPeriod.SelectedIndex < 0, "", Split(cboPeriod.SelectedItem.ToString, " ")(0))
    End Get
    Set(ByVal value As String)
      cboPeriod.SelectedIndex = -1
      For intI As Integer = 0 To cboPeriod.Items.Count - 1
        If (Split(cboPeriod.Items(intI).ToString, " ")(0) = value) Then cboPeriod.SelectedIndex = intI
      Next
    End Set
  End Property

  ' The periods to choose from: those of the period definitions, with their description
  Private Sub frmPeriod_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
    cboPeriod.Items.Clear()
    If (tdlPeriods Is Nothing) Then Exit Sub
    For Each dtrThis As DataRow In tdlPeriods.Tables("Period").Select("", "From ASC")
      cboPeriod.Items.Add(dtrThis("Name").ToString & " (" & dtrThis("Descr").ToString & ")")
    Next
  End Sub

  Private Sub cboPeriod_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboPeriod.SelectedIndexChanged
    cmdOk.Enabled = (cboPeriod.SelectedIndex >= 0)
  End Sub
End Class

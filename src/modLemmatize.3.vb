Imports System.Text.RegularExpressions

Imports Cesax.modAuto
Imports Cesax.modConcord
Imports Cesax.modMain
Imports Cesax.modMorph
Imports Cesax.modUtil

Partial Module modLemmatize
    ''' <summary>
    ''' Returns True even when no row carries a BT reference; then strMed is empty and strLemma
    ''' keeps its value. Returns False only on an error.
    ''' </summary>
    Private Function MorphDictAdaptFindBT(ByVal strTable As String, ByVal strLemmaOld As String, ByVal strPosMain As String, ByRef strLemma As String, ByRef strMed As String) As Boolean
        Try
            Dim tblRow As DataRow
            Dim tblRowAll() As DataRow
            Dim strFeat As String
            Dim strPosMainList As String

            strPosMainList = MorphCatList(strPosMain, True)
            strMed = ""
            ' Single quotes are doubled so the lemma stays one literal in the DataTable.Select
            ' filter.
            tblRowAll = tdlMorphDict.Tables(strTable).Select("l='" & MyTrim(strLemmaOld).Replace("'", "''") & "'")
            For Each tblRow In tblRowAll
                If DoLike(tblRow("Pos").ToString, strPosMainList) Then
                    strFeat = tblRow("f").ToString
                    If Regex.IsMatch(strFeat, "BT\d+") Then
                        strLemma = CStr(tblRow("l"))
                        ' Stops at the first matching row, taking its first BT code, e.g. "BT12".
                        strMed = Regex.Match(strFeat, "BT\d+").Value
                        Return True
                    End If
                End If
            Next tblRow

            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictAdaptFindBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function
    Private Function MorphDictAdaptOneLemmaBT(ByVal strTable As String, ByVal strLemmaOld As String, ByVal strLemma As String, ByVal strMed As String, ByVal strPosMain As String, ByRef bChanged As Boolean, ByRef intNum As Integer) As Boolean
        Try
            Dim tblRow As DataRow
            Dim tblRowAll() As DataRow
            Dim strFeat As String
            Dim strPosMainList As String

            strPosMainList = MorphCatList(strPosMain, True)
            tblRowAll = tdlMorphDict.Tables(strTable).Select("l='" & strLemmaOld.Replace("'", "''") & "'")
            For Each tblRow In tblRowAll
                If DoLike(tblRow("Pos").ToString, strPosMainList) Then
                    ' Every matching row is renamed, but only rows without a BT code are counted
                    ' below.
                    tblRow("l") = strLemma

                    strFeat = tblRow("f").ToString
                    If Not Regex.IsMatch(strFeat, "BT\d+") Then
                        AddSemiStack(strFeat, "s=" & strMed, False, ";")
                        tblRow("f") = strFeat

                        bChanged = True
                        ' intNum is never reset here, so it adds up across calls.
                        intNum += 1
                    End If
                End If
            Next tblRow

            Return True
        Catch ex As Exception
            HandleErr("modLemmatize/MorphDictAdaptOneLemmaBT error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
            Return False
        End Try
    End Function
End Module

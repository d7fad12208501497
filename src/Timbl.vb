Option Strict Off
Option Explicit On

Imports Lithium.StringHelpers ' Needed in order to use
Imports System.IO
Imports System.Text
Imports System.IO.File
Imports System.Xml
Imports System.Xml.XPath
Imports Lithium.XmlHelpers
Imports Autographs = System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String))
Imports Fingerprint = System.Collections.Generic.List(Of System.Tuple(Of String, Double))
Imports Tokens = System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, String))))

Public Class Timbl
  Public Method As String = ""
  ''' <summary>
  ''' This is the percentage of lines sent to the training set. Only PrepareOne reads it.
  ''' </summary>
  Public Train As Integer = 70

  Public Sub New()
    ' The default is tenfold cross-validation, so a new instance runs PrepareTen unless Method is
    ' changed.
    Method = "ten"
  End Sub

  ''' <summary>
  ''' ndxRes is passed ByRef down to the preparers, which walk it with NextSibling, so after a full
  ''' run the caller's reference is Nothing.
  ''' </summary>
  Function Prepare(ByVal strFile As String, ByRef ndxRes As XmlNode, intNum As Integer, arPerSel As String(),
                   ByRef strReport As String) As Boolean
    ' Purpose:   Prepare Timbl training  and test sets
    '            For every sentence in the corpus, store the (selected)
    '            features, current word, current Cat
    ' Parameters: (strFile)   - Sets filename as to be saved
    '             (ndxRes)   - Results of the Corpus query
    '             (intNum)   - Number of items to be processed
    '             (arPerSel)  - Selection of periods
    '             (strReport) - Output
    Try
      ' The match on Method is case-sensitive. Any value other than "one", "ten" or "pla" returns
      ' False and writes no file.
      Select Case Me.Method
        Case "one" : Return PrepareOne(strFile, ndxRes, intNum, arPerSel, strReport)
        Case "ten" : Return PrepareTen(strFile, ndxRes, intNum, arPerSel, strReport)
        Case "pla" : Return PreparePlain(strFile, ndxRes, intNum, arPerSel, strReport)
        Case Else
          Return False
      End Select
    Catch ex As Exception
      HandleErr("Timbl/Prepare error: ", ex)
      Return False
    End Try
  End Function

  Private Function PrepareTen(ByVal strFile As String, ByRef ndxRes As XmlNode, intNum As Integer, arPerSel() As String,
                               ByRef strReport As String) As Boolean
    Dim strSep As String = ","
    Dim strPreds As String = ""             ' Features that should be from a dictionary
    Dim arPreds(0) As String                ' Array of features
    Dim strCurrword As String
    Dim strCurrcat As String
    ' Only indices 0 to 9 are created and filled, one bucket per fold.
    Dim arLines(10) As List(Of String)      ' Columns of lines
    Dim intBucket As Integer                ' Bucket number for this line
    Dim strLine As String                   ' One output line
    Dim intCurr As Integer                  ' Current item
    Dim intProc As Integer                  ' Processed value
    Dim strStatus As String                 ' Status
    Dim strPeriod As String                 ' Current period
    Dim arReport As List(Of String)         ' The report being made

    ' Initialize overall constants
    strReport = ""

    Try
      ' Initialize the collections
      For k = 0 To 9
        arLines(k) = New List(Of String)
      Next k
      intCurr = 0
      ' Visit every entry in the results
      Do While Not ndxRes Is Nothing
        ' Get the information from the result
        intProc = ((intCurr + 1) * 100) \ intNum
        ' The percentage counts every node, selected or not, so with intNum 200 the 50th node
        ' reports 25%. An intNum of 0 throws on the division, and the handler then returns False.
        strStatus = "preparing timbl " & intProc & "%"
        Call Status(strStatus, intProc)
        ' An interrupt returns here before any file is written.
        If bInterrupt Then Return False
        strPeriod = GetAttrValue(ndxRes, "Period")

        ' A node with an empty Period is always skipped, even if arPerSel holds an empty entry. A
        ' Nothing arPerSel throws, so the call returns False.
        If strPeriod <> "" AndAlso Array.Exists(arPerSel, Function(strThis) strThis = strPeriod) Then

          ' Copy all known features into the features array
          If Not GetResultsDbaseFeatures(strPreds, arPreds, "Value", ndxRes) Then
            strStatus = "Timbl/PrepareTen problem"
            Call Status(strStatus)
            Return False
          End If
          ' The features array needs to be filled to the brim
          For intC = 0 To arPreds.Length - 1 : If arPreds(intC) = "" Then arPreds(intC) = "-"
          Next
          ' Get the word and cat themselves
          strCurrcat = GetAttrValue(ndxRes, "Cat")
          ' An empty Cat becomes "-", like empty features, so every line keeps the same number of
          ' columns.
          If strCurrcat = "" Then strCurrcat = "-"

          ' The Cat is always the last column. Features {"a", "-"} with Cat "NP" give "a,-,NP".
          strLine = Join(arPreds, strSep) & strSep & strCurrcat

          ' Put the line in a random bucket
          intBucket = CInt(Math.Floor(Rnd() * 10))
          ' Rnd() lies in [0,1), so the floor of Rnd() * 10 is always 0 to 9, which is a valid
          ' bucket index.
          Try
            arLines(intBucket).Add(strLine)
          Catch ex As Exception
            Stop
          End Try
        End If

        ' Go to the next sibling
        ndxRes = ndxRes.NextSibling
        intCurr += 1
      Loop

      ' Write the training sets and the test files
      For intC = 1 To 10
        ' Fold intC uses bucket intC - 1 as its test set. A strFile of "x" gives x_1.test through
        ' x_10.test.
        Dim strTestfile As String = strFile & "_" & intC & ".test"
        Dim strTrainfile As String = strFile & "_" & intC & ".train"

        ' Create the test- and training-file text
        Call WriteAllText(strTestfile, String.Join(vbLf, arLines(intC - 1)), System.Text.Encoding.UTF8)
        ' AppendAllText adds to an existing file. Without this delete, a rerun would stack new
        ' folds onto the old training data.
        If File.Exists(strTrainfile) Then Call Delete(strTrainfile)
        For intD = 1 To 10
          If intD <> intC Then
            ' Each training file gets the nine buckets other than its own test bucket. Each line
            ' of a bucket ends in LF, so the next bucket starts on a line of its own.
            Call AppendAllText(strTrainfile, String.Join(vbLf, arLines(intD - 1)) & If(arLines(intD - 1).Count > 0, vbLf, ""), System.Text.Encoding.UTF8)
          End If
        Next intD
      Next intC

      ' Create report
      arReport = New List(Of String)
      arReport.Add("<html><body>" & _
                    "<h3>Timbl preparation for tenfold cross-validation</h3>" & _
                    "<table>")
      arReport.Add("<tr><td>training sets:</td><td>" & strFile & "_1.train (and _2, _3, ... _10)</td></tr>")
      arReport.Add("<tr><td>test sets:</td><td>" & strFile & "_1.test (and _2, _3, ... _10)</td></tr>")
      ' strSep is always "," here. The IIf would show a tab separator as the word TAB.
      arReport.Add("<tr><td>delimiter:</td><td>" & IIf(strSep = vbTab, "TAB", strSep).ToString & "</td></tr>")
      arReport.Add("</table>")
      arReport.Add("</body></html>")
      ' The report uses CRLF, while the data files separate lines with LF only.
      strReport = String.Join(vbCrLf, arReport)
      Return True
    Catch ex As Exception
      HandleErr("Timbl/PrepareTen error: ", ex)
      Return False
    End Try
  End Function

  Private Function PreparePlain(ByVal strFile As String, ByRef ndxRes As XmlNode, intNum As Integer, arPerSel() As String,
                               ByRef strReport As String) As Boolean
    Dim strSep As String = ","
    Dim strPreds As String = ""             ' Features that should be from a dictionary
    Dim arPreds(0) As String                ' Array of features
    Dim strCurrword As String
    Dim strCurrcat As String
    Dim arLines As List(Of String)          ' List with lines
    Dim strLine As String                   ' One output line
    Dim intCurr As Integer                  ' Current item
    Dim intProc As Integer                  ' Processed value
    Dim strStatus As String                 ' Status
    Dim strPeriod As String                 ' Current period
    Dim arReport As List(Of String)         ' The report being made

    ' Initialize overall constants
    strReport = ""

    Try
      ' Initialize the collections
      arLines = New List(Of String)
      intCurr = 0
      ' Visit every entry in the results
      Do While Not ndxRes Is Nothing
        ' Get the information from the result
        intProc = ((intCurr + 1) * 100) \ intNum
        strStatus = "preparing timbl " & intProc & "%"
        Call Status(strStatus, intProc)
        If bInterrupt Then Return False
        strPeriod = GetAttrValue(ndxRes, "Period")

        If strPeriod <> "" AndAlso Array.Exists(arPerSel, Function(strThis) strThis = strPeriod) Then

          ' Copy all known features into the features array
          If Not GetResultsDbaseFeatures(strPreds, arPreds, "Value", ndxRes) Then
            strStatus = "Timbl/PreparePlain problem"
            Call Status(strStatus)
            Return False
          End If
          ' The features array needs to be filled to the brim
          For intC = 0 To arPreds.Length - 1 : If arPreds(intC) = "" Then arPreds(intC) = "-"
          Next
          ' Get the word and cat themselves
          strCurrcat = GetAttrValue(ndxRes, "Cat")
          If strCurrcat = "" Then strCurrcat = "-"

          strLine = Join(arPreds, strSep) & strSep & strCurrcat

          Call Convert.ToInt32(Rnd() * 10)
          arLines.Add(strLine)
        End If

        ' Go to the next sibling
        ndxRes = ndxRes.NextSibling
        intCurr += 1
      Loop

      ' Write the all-the-data file
      Call WriteAllText(strFile & ".timbl", String.Join(vbLf, arLines), System.Text.Encoding.UTF8)

      ' Create report
      arReport = New List(Of String)
      arReport.Add("<html><body>" &
                    "<h3>Timbl plain preparation</h3>" &
                    "<table>")
      arReport.Add("<tr><td>all the data:</td><td>" & strFile & ".timbl</td></tr>")
      arReport.Add("<tr><td>delimiter:</td><td>" & IIf(strSep = vbTab, "TAB", strSep).ToString & "</td></tr>")
      arReport.Add("</table>")
      arReport.Add("</body></html>")
      strReport = String.Join(vbCrLf, arReport)
      Return True
    Catch ex As Exception
      HandleErr("Timbl/PreparePlain error: ", ex)
      Return False
    End Try
  End Function

  Private Function PrepareOne(ByVal strFile As String, ByRef ndxRes As XmlNode, intNum As Integer, arPerSel() As String,
                               ByRef strReport As String) As Boolean
    ' Purpose:   Write the features for every test-case on the output
    ' Paramters: (strFile) - Name of the output file
    '            (ndxRes)  - The pointer 
    '            (intNum)  - The number of items to be processed (in nodes) 
    Dim collTrain As New StringColl
    Dim collTest As New StringColl
    Dim collReport As New StringColl
    Dim strSep As String = ","
    Dim strPreds As String = ""             ' Features that should be from a dictionary
    Dim arPreds(0) As String                ' Array of features
    Dim strCurrword As String
    Dim strCurrcat As String
    Dim strLine As String                   ' One output line
    Dim intCurr As Integer                  ' Current item
    Dim intProc As Integer                  ' Processed value
    Dim intTrain As Integer                 ' Number that we need for training
    Dim strStatus As String                 ' Status
    Dim strPeriod As String                 ' Current period

    ' Initialize overall constants
    strReport = ""
    Try
      ' Create the training and test files, empty
      Call WriteAllText(strFile & ".train", "", System.Text.Encoding.UTF8)
      Call WriteAllText(strFile & ".test", "", System.Text.Encoding.UTF8)
      ' Percentage used as training
      intTrain = Train
      ' Visit every sentence in the corpus
      intCurr = 0
      Do While Not ndxRes Is Nothing
        ' Get the information from the result
        intProc = ((intCurr + 1) * 100) \ intNum
        strStatus = "preparing timbl " & intProc & "%"
        Call Status(strStatus, intProc)
        ' An interrupt leaves .train and .test holding only the lines already flushed.
        If bInterrupt Then Return False
        strPeriod = GetAttrValue(ndxRes, "Period")

        If strPeriod <> "" AndAlso Array.Exists(arPerSel, Function(strThis) strThis = strPeriod) Then


          ' Copy all known features into the features array
          If Not GetResultsDbaseFeatures(strPreds, arPreds, "Value", ndxRes) Then
            strStatus = "frmMain/CorpusPrepareTimbl problem"
            Call Status(strStatus)
            Return False
          End If
          ' The features array needs to be filled to the brim
          For intC = 0 To arPreds.Length - 1 : If arPreds(intC) = "" Then arPreds(intC) = "-"
          Next
          ' Get the word and cat themselves
          strCurrcat = GetAttrValue(ndxRes, "Cat")
          If strCurrcat = "" Then strCurrcat = "-"

          strLine = Join(arPreds, strSep) & strSep & strCurrcat

          ' Determine where it should go
          If Rnd() * 100 <= intTrain Then
            ' Rnd() * 100 lies in [0,100). A Train of 70 sends about 70% of lines here, and 100 or
            ' more sends every line.
            collTrain.Add(strLine)
            ' The buffer is written out and cleared once it passes 512 lines, so at most 513 lines
            ' per set are held in memory.
            If collTrain.Count() > 512 Then
              collTrain.Flush(strFile & ".train")
              collTrain.Clear()
            End If
          Else
            collTest.Add(strLine)
            If collTest.Count() > 512 Then
              collTest.Flush(strFile & ".test")
              collTest.Clear()
            End If
          End If

        End If

        ' Go to the next sibling
        ndxRes = ndxRes.NextSibling

        intCurr += 1
      Loop

      ' This writes the leftover lines that never reached the 512-line threshold.
      collTrain.Flush(strFile & ".train")
      collTrain.Clear()
      collTest.Flush(strFile & ".test")
      collTest.Clear()

      ' Create report
      Call collReport.Add("<html><body>" & _
                         "<h3>Timbl preparation (method 'one')</h3>" & _
                         "<table>")
      Call collReport.Add("<tr><td>training set:</td><td>" & strFile & ".train</td></tr>")
      Call collReport.Add("<tr><td>test set:</td><td>" & strFile & ".test</td></tr>")
      Call collReport.Add("<tr><td>delimiter:</td><td>" & IIf(strSep = vbTab, "TAB", strSep).ToString & "</td></tr>")
      Call collReport.Add("</table>")
      Call collReport.Add("</body></html>")
      strReport = collReport.Text
      Return True
    Catch ex As Exception
      HandleErr("Timbl/PrepareOne error: ", ex)
      Return False
    End Try

  End Function


End Class

Imports System.IO
Imports System.Xml

Partial Module modMain

    ''' <summary>
    ''' Returns the 1-based position in the sort order given by loc_strPeriodOrder. It returns 0
    ''' when there is no period list or on error, and -1 when the name is not found.
    ''' </summary>
    Public Function GetPeriodId(strPeriod As String) As Integer
        'Purpose: get the INDEX of the period with name strPeriod
        Dim dtrPeriods() As DataRow
        Dim intPeriod As Integer 'counter
        Try
            'validate
            If tdlPeriods Is Nothing OrElse tdlPeriods.Tables("Period").Rows.Count = 0 Then Return 0
            'loop through all the rows in the order the should be sorted
            dtrPeriods = tdlPeriods.Tables("Period").Select("", loc_strPeriodOrder)

            For intPeriod = 0 To dtrPeriods.Length - 1
                'find the row with the period name
                If dtrPeriods(intPeriod)("Name") = strPeriod Then
                    'return the index of this period
                    Return intPeriod + 1
                End If
            Next intPeriod
            'not found...
            Return -1
        Catch e As Exception
            'general error
            HandleErr("modMain/GetPeriodId error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Stat rows are rebuilt from scratch on each call. Column 0 holds the length and global rows,
    ''' and 1 to 7 hold the named blocks. Any False return leaves partial results.
    ''' </summary>
    Public Function RefListStat(ByRef tdlThis As DataSet, strFile As String) As Boolean
        'Purpose: statistics on referent chains
        Dim dtrRows As DataRow()
        Dim strType As String
        Dim intI As Integer
        Dim intTotal As Integer
        Dim intHigh As Integer

        Try
            'validate
            If tdlThis Is Nothing OrElse strFile = "" Then Return False
            ' Without chains nothing is computed, and any old Stat rows stay in place.
            If tdlThis.Tables("ChainList").Rows.Count = 0 Then Return False
            If tdlThis.Tables("Chain").Rows.Count = 0 Then Return False

            'length of chains...
            If tdlThis.Tables("Stat") IsNot Nothing Then
                'remove first...
                dtrRows = tdlThis.Tables("Stat").Select("")
                ' Deleting runs backwards over a snapshot array, so the loop does not depend on
                ' how Delete changes the row collection.
                For intI = dtrRows.Length - 1 To 0 Step -1
                    dtrRows(intI).Delete()
                Next intI
                'save back
                tdlThis.AcceptChanges()
            End If

            'get highest length for requested base
            strType = "Length (with Trace)"
            Status("Chain length...")
            ' Sorted ascending, so intHigh only grows and one row is added per distinct length.
            ' Its count covers the chains of exactly that length, out of all chains. Lengths 1, 1,
            ' 3 give rows for 1 (2 of 3) and 3 (1 of 3).
            dtrRows = tdlThis.Tables("Chain").Select("", "Len ASC") 'don't exclude length-1
            intHigh = 0
            For intI = 0 To dtrRows.Length - 1
                ' An interrupt returns False and leaves the Stat rows added so far.
                If bInterrupt Then Return False
                If dtrRows(intI)("Len") > intHigh Then
                    'new high...
                    intHigh = dtrRows(intI)("Len")
                    'add a specific row for this highest (zero chains only - the zero will get overwritten)
                    If Not AddStatRow(tdlThis, strFile, 0, intHigh, intHigh, strType, tdlThis.Tables("Chain").Select("Len=" & intHigh).Length, dtrRows.Length, "One") Then Return False
                End If
            Next intI

            'again, no trace
            strType = "Length (no Trace)"
            ' Here the total is only the chains with at least one non-trace item.
            dtrRows = tdlThis.Tables("Chain").Select("NoTraceLen>0", "NoTraceLen ASC") 'don't include chains of length zero, but do include length-1
            intHigh = 0
            For intI = 0 To dtrRows.Length - 1
                'any interrupts to handle?
                If bInterrupt Then Return False
                If dtrRows(intI)("NoTraceLen") > intHigh Then
                    'new high...
                    intHigh = dtrRows(intI)("NoTraceLen")
                    'add a specific row for this highest (zero chains only - the zero will get overwritten)
                    If Not AddStatRow(tdlThis, strFile, 0, intHigh, intHigh, strType, tdlThis.Tables("Chain").Select("NoTraceLen=" & intHigh).Length, dtrRows.Length, "One") Then Return False
                End If
            Next intI

            'frequency distribution of length...
            Status("Chain length distribution...")
            'first with traces
            If Not ChainStatFreq(tdlThis, strFile, 1, "Distribution (with Trace)", True) Then Return False
            'then without traces
            If Not ChainStatFreq(tdlThis, strFile, 2, "Distribution (no Trace)", False) Then Return False

            'percentage of subject chains
            Status("Subject percentages...")
            'with traces
            If Not ChainStatSbj(tdlThis, strFile, 3, "Subject (with Trace)", True) Then Return False
            'without traces
            If Not ChainStatSbj(tdlThis, strFile, 4, "Subject (no Trace)", False) Then Return False
            If Not ChainStatPro(tdlThis, strFile, 5, "Pronoun (no Trace)") Then Return False

            'how many of prodrop are first third subjects
            Status("Pronoun antecedent distribution...")
            'antecedents for 3s-
            If Not ChainStatProDist(tdlThis, strFile, 6, "ProDist3s-", "IPnum") Then Return False
            'antecedents per forest
            If Not ChainStatProDist(tdlThis, strFile, 7, "ProDist3s-", "Forest") Then Return False

            'ellipsis and complete clauses
            'get number of [items that are NOT trace]
            intTotal = tdlThis.Tables("Item").Select("NPtype <> 'Trace'").Length
            'ellipsis
            Status("Ellipsis...")
            ' ZeroSbj items are counted inside intTotal, since only Trace items are excluded from
            ' it.
            intI = tdlThis.Tables("Item").Select("NPtype = 'ZeroSbj'").Length
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "Ellipsis", intI, intTotal, "Global") Then Return False
            'exact subject
            Status("Subject chains...")
            intI = tdlThis.Tables("Item").Select("NPtype <> 'ZeroSbj' AND NPtype <> 'Trace' AND GrRole = 'Subject'").Length
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "Subject (not empty)", intI, intTotal, "Global") Then Return False
            'combination
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectChainSwitch", intI, intTotal, "Global") Then Return False

            'subject referent switch
            Status("Subject referent switch...")
            'per ip class
            If Not DoSbjRefSwitch(tdlThis, intI, "ipcls", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[ipcls]", intI, intTotal, "Global") Then Return False
            'per ipmat type1
            If Not DoSbjRefSwitch(tdlThis, intI, "ipmat", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[ipmat]", intI, intTotal, "Global") Then Return False
            'per ipmat type3
            If Not DoSbjRefSwitch(tdlThis, intI, "ipmat3", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[ipmat3]", intI, intTotal, "Global") Then Return False
            'per forest
            If Not DoSbjRefSwitch(tdlThis, intI, "forest", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[forest]", intI, intTotal, "Global") Then Return False
            'per chunk
            If Not DoSbjRefSwitch(tdlThis, intI, "chunk", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefSwitch[chunk]", intI, intTotal, "Global") Then Return False

            'number of subject referents
            Status("Subject referent counting...")
            If Not DoSbjRefSwitch(tdlThis, intI, "CountIpMat", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefCount[ipmat]", intI, intTotal, "Global") Then Return False
            If Not DoSbjRefSwitch(tdlThis, intI, "CountIpMat3", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefCount[ipmat3]", intI, intTotal, "Global") Then Return False
            If Not DoSbjRefSwitch(tdlThis, intI, "CountIpAll", intTotal) Then Return False
            If Not AddStatRow(tdlThis, strFile, 0, 0, 0, "SubjectRefCount[all]", intI, intTotal, "Global") Then Return False

            'chain subject switch
            If Not DoChainSbjSwitch(tdlThis, intI) Then Return False

            'protagonist subject ratio
            Status("Protagonist subject ratio...")
            If Not DoProtSbjRatio(tdlThis, intI) Then Return False

            Status("Statistics ready")
            Return True
        Catch e As Exception
            'general error
            HandleErr("modMain/RefListStat error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' All Stat rows hang under the one StatList row, which is created on the first call and reused
    ''' afterwards.
    ''' </summary>
    Private Function AddStatRow(ByRef tdlThis As DataSet, strFile As String, intColumn As Integer, _
            intFrom As Integer, intUntil As Integer, strName As String, _
            intCount As Integer, intTotal As Integer, strType As String) As Boolean
        'Purpose: add one row to the statistics list (maintain parent/child relationships)
        Dim intStatId As Integer
        Dim dtrCurList As DataRow = Nothing
        Dim dtrCurStat As DataRow = Nothing

        Try
            'validate
            If tdlThis Is Nothing Then Return False
            If strFile = "" OrElse strName = "" Then Return False

            'check if there is a StatList
            If tdlThis.Tables("StatList") Is Nothing OrElse tdlThis.Tables("StatList").Rows.Count = 0 Then
                'create a StatList
                If Not CreateNewRow(tdlThis, "StatList", "", intStatId, dtrCurList) Then Return False
            Else
                'we already have a StatList, re-use it
                dtrCurList = tdlThis.Tables("StatList").Rows(0)
            End If 'statlist existing or new

            'add one stat row
            If Not CreateNewRow(tdlThis, "Stat", "StatId", intStatId, dtrCurStat) Then Return False
            'assign parent
            With dtrCurStat
                .SetParentRow(dtrCurList)
                'put values in fields
                .Item("StatId") = intStatId
                ' Only the bare file name is stored, so "texts\abc.psdx" becomes "abc".
                .Item("File") = Path.GetFileNameWithoutExtension(strFile)
                .Item("Name") = strName
                .Item("From") = intFrom
                .Item("Until") = intUntil
                .Item("Count") = intCount
                .Item("Total") = intTotal
                .Item("Type") = strType
                .Item("Column") = intColumn
            End With
            Return True
        Catch e As Exception
            'general error
            HandleErr("modMain/RefListStat error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
            Return False
        End Try

    End Function

  Public Function RefListXML(ByRef tdlThis As DataSet, strFile As String) As Boolean
    'Purpose: travel all the referent chains
    Dim lngNodeId As Integer  'the newly created Id will be stored here
    Dim nodCurrent As XmlNode
    Dim colNodes As New NodeColl
    Dim dtrLevel As DataRow = Nothing
    Dim intProcent As Integer
    Dim intI As Integer
    Dim intIm As Integer
    Dim intLen As Integer
    Dim dtrRows As DataRow()
    Dim dtrItems As DataRow()
    Dim strPGN As String
    Dim strPgnNew As String
    Dim strPeriod As String = ""
    Dim scErr As New StringColl

    Try
      'validate
      If pdxCurrentFile Is Nothing Then Return False
      'make sure this file is initialized
      If Not InitCurrentFile() Then Return False
      'set table parameters: File, Date, LogBase, Period
      SetTableSetting(tdlThis, "File", strFile)
      ' The date is formatted as general date with short time in the current culture.
      SetTableSetting(tdlThis, "Date", Format(Now, "g"))
      SetTableSetting(tdlThis, "LogBase", CStr(intLogBase))
      If HasPeriod(strFile, strPeriod, True) Then
        SetTableSetting(tdlThis, "Period", strPeriod)
      Else
        SetTableSetting(tdlThis, "Period", "(unknown)")
      End If
      'need to add chainlist
      If Not CreateNewRow(tdlThis, "ChainList", "", lngNodeId, dtrLevel) Then Return False
      ' Chain numbering restarts for every run.
      intChainNum = 0
      'get list of all the root etreeId nodes
      intLen = pdxList.Count
      'reset the saving state
      bNeedSaving = False
      For intI = intLen - 1 To 0 Step -1
        If bInterrupt Then Return False
        'calculate percentage
        intProcent = ((intLen - intI) * 100) \ intLen
        'update status bar
        Status("Processing chainlist [" & Path.GetFileNameWithoutExtension(strFile) & "] " & intProcent & "%", intProcent)
        nodCurrent = pdxList(intI)
        'analyse and insert this node
        If Not TravEtreeBack(nodCurrent, colNodes, tdlThis) Then Return False
      Next intI

      'save file if necessary
      If bNeedSaving Then pdxCurrentFile.Save(strFile)

      'calculate relative items for each of the chains
      dtrRows = tdlThis.Tables("Chain").Select("NoTraceLen>1")
      For intIm = 0 To dtrRows.Length - 1
        lngNodeId = dtrRows(intIm).Item("ChainId")
        dtrItems = tdlThis.Tables("Item").Select("ChainId=" & lngNodeId, "ItemId ASC")
        'check all 'real' items
        For intI = 0 To dtrItems.Length - 2
          ' Distances are to the next item in ItemId order, and the last item gets none. If IPnum
          ' is 12 and the next item has 9, DistIPnum is 3.
          dtrItems(intI).Item("DistIPnum") = dtrItems(intI).Item("IPnum") - dtrItems(intI + 1).Item("IPnum")
          dtrItems(intI).Item("DistForest") = dtrItems(intI).Item("forestId") - dtrItems(intI + 1).Item("forestId")
        Next intI
      Next intIm
      'look for overlapping chains
      scErr.Add("<h1>Overlapping chains</h1><table><tr><td>Higher chain</td><td>Len</td><td>Overlap</td><td>Len</td><td>Root</td></tr>", "")

      dtrRows = tdlThis.Tables("Chain").Select("")
      Dim strSyntax As String()
      ReDim strSyntax(0 To dtrRows.Length - 1)

      Status("Checking for overlapping chains...")
      For intIm = 0 To dtrRows.Length - 1
        lngNodeId = dtrRows(intIm).Item("ChainId")
        dtrItems = tdlThis.Tables("Item").Select("ChainId=" & lngNodeId, "ItemId ASC")
        'check all 'real' items
        strPGN = ""
        ' Every chain needs at least one item; with none, this index throws and the catch makes
        ' the function return False.
        strSyntax(intIm) = dtrItems(0).Item("Syntax")
        For intI = 0 To dtrItems.Length - 1
          strPgnNew = dtrItems(intI).Item("PGN")
          ' Once the chain PGN is one of these fully specified values it is frozen, and later
          ' items cannot change it.
          If Not DoLike(strPGN, "1s|1p|3p|3fs|3ms|3ns|2s|2p") Then
            'New Version of PGN may not contradict oldversions
            If MoreSpecific(strPgnNew, strPGN) Then
              strPGN = strPgnNew
            End If
          End If
          'update animacy value for chain
          If dtrRows(intIm).Item(CAT_ANIM) = "-" Then
            If DoLike(strPgnNew, "3fs|3ms|1p|1s") Then
              '1s, 1p, 3ms, 3fs can always be animate
              dtrRows(intIm).Item(CAT_ANIM) = "a"
            ElseIf DoLike(strPgnNew, "3ns") Then
              '3ns can always be inanimate
              dtrRows(intIm).Item(CAT_ANIM) = "i"
            End If
          End If

        Next intI
        dtrRows(intIm).Item("PGN") = strPGN

      Next intIm
      scErr.Add("</table>", "")
      'show error report
      frmMain.wbError.DocumentText = scErr.Text

      Return True
    Catch e As Exception
      'general error
      HandleErr("modMain/RefListXML error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Requires pdxCurrentFile to be loaded; the XPath query runs against it directly.
  ''' </summary>
  Public Function AnimacyPerculate(intChainId As Integer, strAnimValue As String) As Boolean
    'Purpose: handle animacy value for one chain: navigate back from root to leaf, and change or add all <NP> with the animacy feature
    Dim nodsNPs As XmlNodeList
    Dim strValue As String
    Dim intI As Integer
    Try
      'validate
      If intChainId <= 0 Then Return False
      ' Only "-", "a" and "i" are accepted as animacy values.
      If Not DoLike(strAnimValue, "-|a|i") Then Return False

      'go through list nodsNPs of root nodes (== chainId)
      nodsNPs = pdxCurrentFile.SelectNodes("//eTree[child::fs/child::f[@name='ChainId' and @value='" & CStr(intChainId) & "']]")
      For intI = 0 To nodsNPs.Count - 1
        strValue = GetFeature(nodsNPs(intI), CAT_NP, "anim")
        ' In effect the value is written whenever the stored one is missing or differs.
        If strValue = "" OrElse ((strValue = "-" AndAlso strAnimValue <> "-") OrElse strValue <> strAnimValue) Then
          If Not AddFeature(pdxCurrentFile, nodsNPs(intI), CAT_NP, "anim", strAnimValue) Then Return False
          ' Marks the document for saving so that RefListXML writes it back to its file.
          bNeedSaving = True
        End If
      Next intI
      'looks ok
      Return True
    Catch e As Exception
      'general error
      HandleErr("modMain/AnimacyPerculate error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function CheckOverlap(bAuto As Boolean) As Boolean
    'purpose: Get list of referent chains and see if any items in any chains overlap
    'first analyse chain list
    Try
      'validate
      If tdlRefChain Is Nothing Then Return False
      Dim dtrChains() As DataRow = tdlRefChain.Tables("Chain").Select("", "ChainId ASC")
      Dim dtrItems() As DataRow
      'prev chain
      Dim lPrevChain As Integer
      'remember root of this chain
      Dim lRootEtreeId As Integer
      'root of parent chain
      Dim dtrHighItems() As DataRow
      Dim lOverlapId As Integer
      Dim nodHigh As XmlNode
      Dim nodLow As XmlNode
      Dim strHigh As String
      Dim strLow As String
      Dim strCopy As String
      Dim lChainId As Integer
      Dim iTaken As Integer
      Dim iLast As Integer
      Dim iItem As Integer

      For iTaken = 0 To dtrChains.Length - 1
        ' Progress for n chains; with 4 chains it reports 25, 50, 75 and 100.
        iLast = (iTaken + 1) * 100 \ dtrChains.Length
        Status("Overlap " & iLast, iLast)

        lChainId = dtrChains(iTaken)("ChainId")
        lRootEtreeId = dtrChains(iTaken).Item("RootEtreeId")
        ' A value of -1 means no main-chain item above the subordinate root has been found yet.
        lOverlapId = (-1)
        dtrItems = tdlRefChain.Tables("Item").Select("ChainId=" & lChainId, "eTreeId ASC")
        ' Chains whose first item has PRN in its Syntax are skipped as main chains.
        If dtrItems.Length > 0 AndAlso Not (dtrItems(0).Item("Syntax") Like "*PRN*") Then
          'only top level chains are of interest
          For iItem = iTaken + 1 To dtrChains.Length - 1
            If (lRootEtreeId = dtrChains(iItem).Item("RootEtreeId")) Then
              'we found a subordinate chain!
              'is it a group of items or is this a subordinate chain?
              dtrHighItems = tdlRefChain.Tables("Item").Select("ChainId=" & dtrChains(iItem).Item("ChainId"), "ItemId ASC")
              If dtrHighItems.Length > 0 AndAlso Not (dtrHighItems(0).Item("Syntax") Like "*PRN*") Then
                'yes, the order should be from low to high in dtrChains
                'the lowest items now is the root node of the subordinate chain...
                'get the chainlink from the subordinate chain's root node
                lPrevChain = dtrHighItems(0).Item("eTreeId")
                IdToNode(lPrevChain)
                'now get the corresponding node in the main chain: to be higher than the last copied chain item (lOverlapId) but lower than the lowest of the subordinate chain's root node
                'get the item BELOW the current item (there MUST be a higher item with a higher eTreeId)
                Dim iSub As Integer
                For iSub = 0 To dtrItems.Length - 1
                  ' Takes the first main-chain item whose eTreeId exceeds the subordinate root,
                  ' which needs dtrItems in eTreeId ascending order. For main items 3, 8, 15 and
                  ' subordinate root 10, the main node is 15.
                  If dtrItems(iSub).Item("eTreeId") > lPrevChain Then
                    lOverlapId = dtrItems(iSub).Item("eTreeId")
                    Exit For
                  End If
                Next iSub
                If lOverlapId >= 0 Then

                  ' In manual mode the check stops at the first overlap found and selects the
                  ' pair. It returns True so the caller does not treat this as an error, and the
                  ' user restarts the check after resolving it.
                  If bAuto Then

                    'get the corresponding node id's
                    nodHigh = IdToNode(lOverlapId)
                    nodLow = IdToNode(lPrevChain)

                    'get the sentences where those eTrees are located in
                    strHigh = GetIpAncestor(nodHigh).Attributes("Label").Value
                    strLow = GetIpAncestor(nodLow).Attributes("Label").Value

                    'find out whether they are cross-sentential (one is an embedded root clause) or both are in the same clause (identity)
                    If (InStr(strHigh, "SPE") > 0 AndAlso InStr(strLow, "SPE") = 0) OrElse (InStr(strHigh, "SPE") = 0 AndAlso InStr(strLow, "SPE") > 0) Then
                      strCopy = strRefCross
                    Else
                      strCopy = strRefIdentity
                    End If
                    'link it
                    If CorefFromTo(nodHigh, nodLow, strCopy, True) Then
                      'copy Copyfeatures from Source to Target node
                      CopyFeaturesNode(nodHigh, nodLow, strCopy)
                      'copy ChainId from Source to Target, overwrite
                      CopyChainId(nodHigh, nodLow, strCopy)
                      If Not AddHistory(nodHigh, "coref", "OverlapRepair") Then Return False
                      frmMain.SetDirty(True)
                    Else
                      'abort
                      frmMain.wbError.DocumentText = "Error" & _
                      "<p>Source: " & NodeInfo(nodHigh) & _
                      "<p>Target: " & NodeInfo(nodLow)
                      Return False
                    End If
                  Else

                    'select the two corresponding nodes for manual resolving
                    SelectNode(IdToNode(lOverlapId), "source")
                    SelectNode(IdToNode(lPrevChain), "target")
                    Status("Resolve overlap here, then restart overlap checking")
                    Return True
                  End If
                End If
              End If
            End If 'if root matched
          Next iItem
        End If
      Next iTaken
      'looks ok
      Return True

    Catch e As Exception
      'general error
      HandleErr("modMain/CheckOverlap error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Public Function OverlapRepair(bAuto As Boolean) As Boolean
    'Purpose: (automatically or manually) force item of subordinate chain to have same referents as the superior chain
    Try
      Return True
    Catch e As Exception
      'general error
      HandleErr("modMain/OverlapRepair error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function MoreSpecific(strPgnNew As String, strPgnOld As String) As Boolean
    'purpose: return true if New improves Old
    Dim strInPgnOld As String = ""
    Dim strInGnum As String = ""
    Dim strInPers As String = ""
    Dim strInPgnNew As String = ""
    Dim strInGnum2 As String = ""
    Dim strInPers2 As String = ""
    'First get the values from both new and old
    'examples of data: 2p;;   unknown   ;;empty   ;;         ;;3fp;;3s;;3ms;;3p;3fp
    Try
      'no ceasura! -> no copy
      If InStr(strPgnNew, ";") > 0 Then Return False
      ' A missing, "unknown" or "empty" old value is always improved on.
      If strPgnOld = "unknown" OrElse strPgnOld = "empty" OrElse strPgnOld = "" Then Return True
      'now get all parts of the data...
      If Not SplitAgree(strPgnNew, strInPgnNew, strInGnum2, strInPers2) Then Return False
      'reasonably similar
      If Not SplitAgree(strPgnOld, strInPgnOld, strInGnum, strInPers) Then Return False

      ' Otherwise the new value wins only when one of the parts SplitAgree returns for the old
      ' value is empty.
      If strInPers = "" Then Return True
      If strInGnum = "" Then Return True
      If strInPgnOld = "" Then Return True
      Return False
    Catch e As Exception
      'general error
      HandleErr("modMain/MoreSpecific error: " & e.Message & vbCrLf & e.StackTrace & vbCrLf)
      Return False
    End Try

  End Function

End Module

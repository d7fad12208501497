Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports Lith
Partial Module modLemmatize

  ''' <summary>
  ''' Rewrite variants carry a weight of at most this value. GetMorphDictMatch subtracts (10 -
  ''' weight) from a match, so a variant at this weight loses nothing. That code uses the literal
  ''' 10, which must stay equal to this value.
  ''' </summary>
  Private Const REW_BEST As Integer = 10             ' highest score for a rewrite rule


  ''' <summary>
  ''' Fixed lemmas for be/have/do and modals. Returns False when the period or POS is not covered,
  ''' or when no modal spelling pattern fits.
  ''' </summary>
  Function MorphPosToLemma(ByVal strPeriod As String, ByVal strVern As String, ByVal strPos As String,
          ByRef strLemma As String, ByRef strFeat As String) As Boolean
    ' Lemmatize vernacular MD or V* and return its lemma
    Try
      strFeat = ""  '  reserve this for future use
      Select Case strPeriod
        Case "ME"
          If DoLike(strPos, modAuto.strVerbBe) Then
            strLemma = "be"
          ElseIf DoLike(strPos, modAuto.strVerbHv) Then
            strLemma = "hauen"
          ElseIf DoLike(strPos, modAuto.strVerbDo) Then
            strLemma = "don"
          Else
            If DoLike(strPos, "MD*") Then
              If DoLike(strVern, "cu*|ca*|co*|k*") Then
                strLemma = "kunnen"
                Return True
              ElseIf DoLike(strVern, "au*|ac*|ag*|ah*|aw*|ow*") Then
                strLemma = "owen"
                Return True
              ElseIf DoLike(strVern, "d*") Then
                strLemma = "dar"
                Return True
              ElseIf DoLike(strVern, "l*") Then
                strLemma = "let"
                Return True
              ElseIf DoLike(strVern, "mo*t*") Then
                strLemma = "mot"
                Return True
              ElseIf DoLike(strVern, "m*") Then
                strLemma = "maei"
                Return True
              ElseIf DoLike(strVern, "o*t|ou*|og*") Then
                strLemma = "oht"
                Return True
              ElseIf DoLike(strVern, "s*|x*") Then
                strLemma = "schal"
                Return True
              ElseIf DoLike(strVern, "w*") Then
                strLemma = "wille"
                Return True
              End If
            End If
            ' A plain MD form that matched none of the patterns above ends up here and returns
            ' False.
            If DoLike(strPos, "NEG+MD*") Then
              If DoLike(strVern, "n*l*") Then
                strLemma = "nelle"
              ElseIf DoLike(strVern, "n*b*") Then
                strLemma = "nabben"
              Else
                Return False
              End If
            Else
              Return False
            End If
          End If
        ' Several spellings of the period labels are accepted. Any other period falls to Case Else
        ' and returns False.
        Case "eModE", "LmodE", "lModE", "ModE", "lmode", "emode"
          If DoLike(strPos, modAuto.strVerbBe) Then
            strLemma = "be"
          ElseIf DoLike(strPos, modAuto.strVerbHv) Then
            strLemma = "have"
          ElseIf DoLike(strPos, modAuto.strVerbDo) Then
            strLemma = "do"
          ElseIf DoLike(strPos, "MD*") Then
            If DoLike(strVern, "cu*|ca*|co*|k*") Then
              strLemma = "can"
            ElseIf DoLike(strVern, "l*") Then
              strLemma = "let"
            ElseIf DoLike(strVern, "mu*s*|m*st*") Then
              strLemma = "must"
            ElseIf DoLike(strVern, "sh*|s*a*l*|s*h*[ou]ld*") Then
              strLemma = "shall"
            ElseIf DoLike(strVern, "wi*|[yi]l|[iy]ll|'ll|vi*l|w[iy]*l*|'d|'ld|w[ou]*ld*|old*|owld*|ould*|oud*|twil*|twoul*|wo|wol|woll|wou*") Then
              strLemma = "will"
            ElseIf DoLike(strVern, "a*t*|ou*t*|ow*t*") Then
              strLemma = "ought"
            ElseIf DoLike(strVern, "mi*t*|m*[iy]*|mot*|mought*") Then
              strLemma = "may"
            ElseIf DoLike(strVern, "n*d*") Then
              strLemma = "need"
            ElseIf DoLike(strVern, "d*r*") Then
              strLemma = "dare"
            Else
              Return False
            End If
          Else
            Return False
          End If
        Case Else
          Return False
      End Select
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/MorphDictCreateVernPos error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The dictionary score is a similarity, so higher is better: the row with the largest value is
  ''' kept. Returns True with an empty lemma and score 0 when nothing matches, so callers must check
  ''' strLemma and not only the return value.
  ''' </summary>
  Function GetMorphDictMatch(ByVal strVern As String, ByVal strPos As String,
      ByVal strType As String, ByRef strLemma As String, ByRef intScore As Integer,
      ByRef strDerivation As String, ByRef strFeats As String) As Boolean
    Dim i As Integer, j As Integer
    Dim intWork As Integer, intMax As Integer, intBest As Integer

    Dim maRows2() As DataRow
    Dim colRew As New StringColl
    Dim strLemmaMax As String, strVernMax As String, strRewMax As String
    Dim strFeatsMax As String = ""
    Dim bActive As Boolean
    Try
      If tdlMorphDict Is Nothing Then Return False

      ' Tagged variants are reduced to the bare tag so that the exact Pos filter below can find
      ' rows. VBP is tested first when a tag contains more than one of these.
      If strPos Like "*VBP*" Then
        strPos = "VBP"
      ElseIf strPos Like "*VBD*" Then
        strPos = "VBD"
      ElseIf strPos Like "*VBI*" Then
        strPos = "VBI"
      End If

      strDerivation = "(no information)"
      If InStr(strVern, "-", CompareMethod.Binary) > 0 Then
        strVern = strVern.Replace("-", "")
      End If
      Select Case strType
        Case "Form"
          ' Single quotes are doubled because of DataTable filter syntax.
          maRows2 = tdlMorphDict.Tables("Morph").Select("Pos = '" & strPos.Replace("'", "''") & "'", "")
          ' Starting at -1 lets a row whose score was clamped to 0 still win.
          intBest = -1
          strLemmaMax = ""
          strVernMax = ""
          strFeatsMax = ""
          For i = 0 To maRows2.Length - 1
            bActive = True
            If DoLike(strPos, strAnyVerb) Then  '  weed out AUX and MODAL verbs
              Dim strCheck As String = maRows2(i)("l").ToString
              ' A row counts only if its lemma is itself listed as a VB form.
              bActive = (tdlMorphDict.Tables("Morph").Select("Pos='VB' AND Vern='" & strCheck.Replace("'", "''") & "'").Length > 0)
            End If
            If bActive Then
              intWork = objSim.LevenDist(maRows2(i)("Vern").ToString, strVern, intMax)
              ' Each penalty costs 3 and the result is clamped at 0. Example: similarity 8 on an
              ' obsolete row whose lemma starts with a different letter gives 8 - 3 - 3 = 2.
              If InStr(maRows2(i)("f").ToString, "=obs", CompareMethod.Binary) > 0 Then intWork = intWork - 3
              If Left(maRows2(i)("l").ToString, 1) <> Left(strVern, 1) Then
                intWork = intWork - 3
              End If
              If intWork < 0 Then intWork = 0
              ' The comparison is strict, so on a tie the earlier row is kept.
              If intWork > intBest Then
                intBest = intWork
                strLemmaMax = maRows2(i)("l")
                strVernMax = maRows2(i)("Vern")
                strFeatsMax = maRows2(i)("f").ToString
              End If
            End If
          Next i
          If strLemmaMax = "" Then
            intScore = 0
            strLemma = ""
            strFeats = "(none)"
            strDerivation = "(none)"
            Return True
          End If
          intScore = intBest
          strLemma = strLemmaMax
          strDerivation = "MatchForm= " & strPos & "[" & strVernMax & "]"
          strFeats = strFeatsMax
        Case "Rewrite"
          If Not FormToLemma(strVern, strPos, colRew) Then
            Return False
          End If
          intBest = -1
          strLemmaMax = ""
          strVernMax = ""
          strRewMax = ""
          strFeatsMax = ""
          For i = 0 To colRew.Count - 1
            ' The filter does not depend on i, so every variant is compared against the same VB
            ' rows.
            maRows2 = tdlMorphDict.Tables("Morph").Select("Pos = 'VB'")
            For j = 0 To maRows2.Length - 1
              intWork = objSim.LevenDist(maRows2(j)("Vern").ToString, colRew(i), intMax)
              ' Example: similarity 9 for a variant of weight 6 gives 9 - (10 - 6) = 5. Weight 2
              ' would give 1.
              intWork = CInt(intWork - (10 - colRew.Exmp(i)))
              If InStr(maRows2(j)("f").ToString, "=obs", CompareMethod.Binary) > 0 Then intWork = intWork - 3
              If Left(maRows2(j)("l").ToString, 1) <> Left(strVern, 1) Then
                intWork = intWork - 3
              End If
              If intWork < 0 Then intWork = 0
              If intWork > intBest Then
                intBest = intWork
                strLemmaMax = maRows2(j)("l").ToString
                strVernMax = maRows2(j)("Vern")
                strRewMax = colRew(i)
                strFeatsMax = maRows2(j)("f").ToString
              ElseIf intWork = intBest AndAlso InStr(maRows2(j)("f").ToString, "=obs", CompareMethod.Binary) = 0 Then
                intBest = intWork
                strLemmaMax = maRows2(j)("l").ToString
                strVernMax = maRows2(j)("Vern")
                strRewMax = colRew(i)
                strFeatsMax = maRows2(j)("f").ToString
              End If
            Next j
          Next i
          If strLemmaMax = "" Then
            intScore = 0
            strLemma = ""
            strFeats = "(none)"
            strDerivation = "(none)"
            Return True
          End If
          intScore = intBest
          strLemma = strLemmaMax
          strDerivation = "MatchRewr=[" & strRewMax & "/" & strVernMax & "]"
          strFeats = strFeatsMax
        Case Else
          Return False
      End Select
      Return True
    Catch ex As Exception
      HandleErr("modLemmatize/GetMorphDictMatch error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The returned weights are: suffix rewrite 10; its spelling and prefix variants 6; spelling
  ''' variants of the bare form 4; prefix variants of the bare form 2. The unchanged form itself is
  ''' never added. A form with no matching suffix, spelling or prefix therefore yields an empty
  ''' list.
  ''' </summary>
  Function FormToLemma(ByVal strVern As String, ByVal strPos As String, ByRef colRew As StringColl) As Boolean
    ' use an MD or V* vernacular or modern form and generate rewrite rule variants
    Static strPOSPrev As String
    Static arDeriv() As DataRow
    Static arPrefix() As DataRow

    Dim strSfx As String, strPre As String, strRew As String, strPreRew As String
    Dim intLenSfx As Integer, intLenPre As Integer
    Dim i As Integer, j As Integer

    Try
      If strVern = "" OrElse strPos = "" Then Return False
      ' The statics start empty, so both caches are cleared on the first call. After that
      ' strPOSPrev is never empty, so the prefix list is read only once.
      If strPOSPrev = "" Then
        arDeriv = Nothing
        arPrefix = Nothing
      End If
      colRew.Clear()

      If arPrefix Is Nothing Then
        If tdlMorphDict.Tables("Prefix") Is Nothing Then
          arPrefix = Nothing
        Else
          arPrefix = tdlMorphDict.Tables("Prefix").Select("", "Size DESC")
        End If
      End If

      ' Derive rules are cached per POS and reread only when the POS differs from the previous
      ' call.
      If strPos <> strPOSPrev Then
        strPOSPrev = strPos
        ' ADJ/ADV tags match on their first 3 characters and WADJ/WADV tags on their first 4.
        ' Other tags need an exact match. Rules with Freq 2 or less are never used.
        If strPos Like "AD[JV]*" Then
          arDeriv = tdlMorphDict.Tables("Derive").Select("Pos LIKE '" & VB.Left(strPos, 3) & "*' AND Freq > 2", "Freq DESC")
        ElseIf strPos Like "WAD[JV]*" Then
          arDeriv = tdlMorphDict.Tables("Derive").Select("Pos LIKE '" & VB.Left(strPos, 4) & "*' AND Freq > 2", "Freq DESC")
        Else
          arDeriv = tdlMorphDict.Tables("Derive").Select("Pos='" & strPos.Replace("'", "''") & "' AND Freq > 2", "Freq DESC")
        End If
      End If

      For i = 0 To arDeriv.Length - 1
        strSfx = arDeriv(i)("Sfx")
        intLenSfx = strSfx.Length
        If VB.Right(strVern, intLenSfx) = strSfx Then
          ' The matched suffix is cut off and replaced by the rule's Rew text.
          strRew = VB.Left(strVern, strVern.Length - intLenSfx) & arDeriv(i)("Rew")
          colRew.AddUnique(strRew, REW_BEST)
          ' Only the first spelling pattern found applies, and it replaces every occurrence.
          If InStr(strRew, "dh") > 0 Then
            colRew.AddUnique(strRew.Replace("dh", "th"), 6)
          ElseIf InStr(strRew, "th") > 0 Then
            colRew.AddUnique(strRew.Replace("th", "dh"), 6)
          ElseIf InStr(strRew, "ui") > 0 Then
            colRew.AddUnique(strRew.Replace("ui", "wi"), 6)
            colRew.AddUnique(strRew.Replace("ui", "fi"), 6)
            colRew.AddUnique(strRew.Replace("ui", "vi"), 6)
          ElseIf InStr(strRew, "yng") > 0 Then
            colRew.AddUnique(strRew.Replace("yng", "ing"), 6)
          ElseIf InStr(strRew, "uing") > 0 Then
            colRew.AddUnique(strRew.Replace("uing", "ving"), 6)
          ElseIf InStr(strRew, "gg") > 0 Then
            colRew.AddUnique(strRew.Replace("gg", "cg"), 6)
          ElseIf InStr(strRew, "k") > 0 Then
            colRew.AddUnique(strRew.Replace("k", "c"), 6)
          End If
          '  prefix rewrite
          For j = 0 To arPrefix.Length - 1
            strPre = arPrefix(j)("Pre")
            intLenPre = strPre.Length
            If VB.Left(strRew, intLenPre) = strPre Then
              strPreRew = arPrefix(j)("Rew") & VB.Mid(strRew, intLenPre + 1)
              colRew.AddUnique(strPreRew, 6)
              If InStr(strPreRew, "dh") > 0 Then
                colRew.AddUnique(strPreRew.Replace("dh", "th"), 6)
              ElseIf InStr(strPreRew, "th") > 0 Then
                colRew.AddUnique(strPreRew.Replace("th", "dh"), 6)
              ElseIf InStr(strPreRew, "ui") > 0 Then
                colRew.AddUnique(strPreRew.Replace("ui", "wi"), 6)
                colRew.AddUnique(strPreRew.Replace("ui", "fi"), 6)
                colRew.AddUnique(strPreRew.Replace("ui", "vi"), 6)
              ElseIf InStr(strPreRew, "yng") > 0 Then
                colRew.AddUnique(strPreRew.Replace("yng", "ing"), 6)
              ElseIf InStr(strPreRew, "uing") > 0 Then
                colRew.AddUnique(strPreRew.Replace("uing", "ving"), 6)
              ElseIf InStr(strPreRew, "gg") > 0 Then
                colRew.AddUnique(strPreRew.Replace("gg", "cg"), 6)
              ElseIf InStr(strPreRew, "k") > 0 Then
                colRew.AddUnique(strPreRew.Replace("k", "c"), 6)
              End If
            End If
          Next j
        End If
      Next i
      ' The bare form gets the same spelling and prefix rewrites as above, at lower weights.
      strRew = strVern
      If InStr(strRew, "dh") > 0 Then
        colRew.AddUnique(strRew.Replace("dh", "th"), 4)
      ElseIf InStr(strRew, "th") > 0 Then
        colRew.AddUnique(strRew.Replace("th", "dh"), 4)
      ElseIf InStr(strRew, "ui") > 0 Then
        colRew.AddUnique(strRew.Replace("ui", "wi"), 4)
        colRew.AddUnique(strRew.Replace("ui", "fi"), 4)
        colRew.AddUnique(strRew.Replace("ui", "vi"), 4)
      ElseIf InStr(strRew, "yng") > 0 Then
        colRew.AddUnique(strRew.Replace("yng", "ing"), 4)
      ElseIf InStr(strRew, "uing") > 0 Then
        colRew.AddUnique(strRew.Replace("uing", "ving"), 4)
      ElseIf InStr(strRew, "gg") > 0 Then
        colRew.AddUnique(strRew.Replace("gg", "cg"), 4)
      ElseIf InStr(strRew, "k") > 0 Then
        colRew.AddUnique(strRew.Replace("k", "c"), 4)
      End If
      '  prefix rewrite
      For j = 0 To arPrefix.Length - 1
        strPre = arPrefix(j)("Pre")
        intLenPre = strPre.Length
        If VB.Left(strRew, intLenPre) = strPre Then
          strPreRew = arPrefix(j)("Rew") & VB.Mid(strRew, intLenPre + 1)
          colRew.AddUnique(strPreRew, 2)
          If InStr(strPreRew, "dh") > 0 Then
            colRew.AddUnique(strPreRew.Replace("dh", "th"), 2)
          ElseIf InStr(strPreRew, "th") > 0 Then
            colRew.AddUnique(strPreRew.Replace("th", "dh"), 2)
          ElseIf InStr(strPreRew, "ui") > 0 Then
            colRew.AddUnique(strPreRew.Replace("ui", "wi"), 2)
            colRew.AddUnique(strPreRew.Replace("ui", "fi"), 2)
            colRew.AddUnique(strPreRew.Replace("ui", "vi"), 2)
          ElseIf InStr(strPreRew, "yng") > 0 Then
            colRew.AddUnique(strPreRew.Replace("yng", "ing"), 2)
          ElseIf InStr(strPreRew, "uing") > 0 Then
            colRew.AddUnique(strPreRew.Replace("uing", "ving"), 2)
          ElseIf InStr(strPreRew, "gg") > 0 Then
            colRew.AddUnique(strPreRew.Replace("gg", "cg"), 2)
          ElseIf InStr(strPreRew, "k") > 0 Then
            colRew.AddUnique(strPreRew.Replace("k", "c"), 2)
          End If
        End If
      Next j
      Return True
    Catch ex As Exception
      HandleErr("modMorph/FormToLemma error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' The file is read once per session. A line with fewer than four tab-separated fields throws, so
  ''' the load fails and the flag stays False. The next call then tries again.
  ''' </summary>
  Private Function InitWebsterPos() As Boolean
    Try
      Dim arLine() As String
      If bWebsterPos Then Return True
      If Not File.Exists(loc_strWebsterPosFile) Then Return False
      arLine = File.ReadAllLines(loc_strWebsterPosFile)
      Dim ar() As String
      ReDim arWebster(arLine.Length - 1)
      For i As Integer = 0 To arLine.Length - 1
        ar = Split(arLine(i), vbTab)
        With arWebster(i)
          .cat = ar(0)
          .examp = ar(1)
          .pos = ar(2)
          .feats = ar(3)
        End With
      Next
      bWebsterPos = True
      Return True
    Catch ex As Exception
      HandleErr("modMorph/InitWebsterPos error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Returns -1 if the list is not loaded or the category is absent. The match is exact and
  ''' case-sensitive after trimming and collapsing runs of spaces, and the first hit wins.
  ''' </summary>
  Private Function GetWebsterPosEntry(ByVal strCat As String) As Integer
    Try
      If Not bWebsterPos Then Return -1
      strCat = Trim(strCat)
      While InStr(strCat, "  ") > 0
        strCat = strCat.Replace("  ", " ")
      End While
      For i As Integer = 0 To arWebster.Length - 1
        If arWebster(i).cat = strCat Then Return i
      Next
      Return -1
    Catch ex As Exception
      HandleErr("modMorph/GetWebsterPosEntry error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return -1
    End Try
  End Function

End Module

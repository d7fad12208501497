Imports System.Xml
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Module modMorph

  Function MorphRewrites(strVern As String, strPos As String, ByRef colRew As StringColl) As Boolean
    'DESCRIPTION   : For a given vernacular and POS get all possible rewrite variations from MorphDict
    '                Add the results to a StringColl object
    'PARAMETERS    : strVern - vernacular word
    '                strPos - the POS code
    '                colRew - StringColl object to which all rewrite variations are added
    '                NOTE: colRew is cleared first
    'RETURNS       : TRUE if successful, otherwise FALSE 
    'MODIFIED      : 7 dec 2007, 11 feb 2010, 9 jul 2010, 12 oct 2018
    Static strPrevPOS As String
    Static drSfx() As DataRow
    Static drPrf() As DataRow

    Dim strRew As String
    Dim strPrf As String, strSfx As String
    Dim iPrfLen As Integer, iSfxLen As Integer, iPrfPtr As Integer
    Dim strMorph As String
    Dim iPtr As Integer, iSfxCnt As Integer, iPrfCnt As Integer

    Try
      If strVern = "" OrElse strPos = "" Then Return False

      ' The Static variables keep the selected rows between calls. strPrevPOS stays empty only
      ' until the first call with a non-empty POS, so this reset only happens on that first call.
      If (strPrevPOS = "") Then drSfx = Nothing : drPrf = Nothing
      colRew.Clear()

      ' Prefix rows are selected once and reused for every later POS. Sorting by Size DESC puts
      ' longer prefixes first in colRew.
      If drPrf Is Nothing Then
        If tdlMorphDict.Tables("Prefix") Is Nothing Then drPrf = Nothing Else drPrf = tdlMorphDict.Tables("Prefix").Select("", "Size DESC")
      End If

      ' Suffix rows are selected again only when the POS differs from the previous call. The rows
      ' are sorted by Freq DESC, so frequent suffixes are tried first.
      If strPos <> strPrevPOS Then

        'Get all suffix records from MorphDict for the specific POS
        strPrevPOS = strPos
        ' Tags with more after ADJ/ADV select by their first three letters, e.g. "ADJR" gives "Pos
        ' LIKE 'ADJ*'". The WADJ/WADV branch keeps four letters the same way.
        If strPos Like "AD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 3) & "*'", "Freq DESC")
        ElseIf strPos Like "WAD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 4) & "*'", "Freq DESC")
        Else
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos='" & strPos & "'", "Freq DESC")
        End If
      End If

      'Now apply all suffix rewrites to Vern, followed by all prefix rewrites
      For iSfxCnt = 0 To drSfx.Length - 1

        strSfx = CStr(drSfx(iSfxCnt)("Sfx"))
        iSfxLen = strSfx.Length
        ' A suffix longer than strVern never matches, because Right then returns all of strVern.
        ' An empty Sfx always matches and appends Rew to the whole word, e.g. "lufode" with Sfx
        ' "ode" and Rew "ian" gives "lufian".
        If Right(strVern, iSfxLen) = strSfx Then


          'A suffix rewrite was found, so add the rewritten version to the collection.
          strRew = Left(strVern, strVern.Length - iSfxLen) & drSfx(iSfxCnt)("Rew")
          ' Only the first spelling pair found is applied, tested in the order dh, th, ui, gg, k.
          ' So a form with both "th" and "k" gets no k->c variant. Replace changes every
          ' occurrence, so "thth" gives "dhdh" and never a mixed form.
          colRew.AddUnique(strRew, "")
          'Nov 2018 add a few inflection rewrites
          If InStr(strRew, "dh") > 0 Then
            ' dh <--> th
            colRew.AddUnique(strRew.Replace("dh", "th"), "")
          ElseIf InStr(strRew, "th") > 0 Then
            colRew.AddUnique(strRew.Replace("th", "dh"), "")
          ElseIf InStr(strRew, "ui") > 0 Then
            ' ui <-> wi
            colRew.AddUnique(strRew.Replace("ui", "wi"), "")
            ' "ui" gives two variants, one with "wi" and one with "fi".
            colRew.AddUnique(strRew.Replace("ui", "fi"), "")
          ElseIf InStr(strRew, "gg") > 0 Then
            colRew.AddUnique(strRew.Replace("gg", "cg"), "")
          ElseIf InStr(strRew, "k") > 0 Then
            colRew.AddUnique(strRew.Replace("k", "c"), "")
          End If

          'Apply all prefix rewrites on this new variant to add them as well
          For iPrfCnt = 0 To drPrf.Length - 1

            strPrf = CStr(drPrf(iPrfCnt)("Pre"))
            iPrfLen = strPrf.Length
            If Left(strRew, iPrfLen) = strPrf Then
              ' Prefix rules run on the suffix-rewritten form only, not on its spelling variants.
              ' Every matching prefix row adds a form, not just the longest, e.g. strRew
              ' "gelufian" with Pre "ge" and Rew "" gives "lufian".
              strMorph = drPrf(iPrfCnt)("Rew") & Mid(strRew, iPrfLen + 1)
              colRew.AddUnique(strMorph, "")
              ' more inflection rewrites
              If InStr(strMorph, "dh") > 0 Then
                ' dh <--> th
                colRew.AddUnique(strMorph.Replace("dh", "th"), "")
              ElseIf InStr(strMorph, "th") > 0 Then
                colRew.AddUnique(strMorph.Replace("th", "dh"), "")
              ElseIf InStr(strMorph, "ui") > 0 Then
                ' ui <-> wi
                colRew.AddUnique(strMorph.Replace("ui", "wi"), "")
                colRew.AddUnique(strMorph.Replace("ui", "fi"), "")
              ElseIf InStr(strMorph, "gg") > 0 Then
                colRew.AddUnique(strMorph.Replace("gg", "cg"), "")
              ElseIf InStr(strMorph, "k") > 0 Then
                colRew.AddUnique(strMorph.Replace("k", "c"), "")
              End If
            End If
          Next
        End If
      Next


      'Nov 2018 add a few inflection rewrites
      strRew = strVern
      ' From here on, variants are built from the unchanged vernacular. strVern itself is not
      ' added here.
      If InStr(strRew, "dh") > 0 Then
        ' dh <--> th
        colRew.AddUnique(strRew.Replace("dh", "th"), "")
      ElseIf InStr(strRew, "th") > 0 Then
        colRew.AddUnique(strRew.Replace("th", "dh"), "")
      ElseIf InStr(strRew, "ui") > 0 Then
        ' ui <-> wi
        colRew.AddUnique(strRew.Replace("ui", "wi"), "")
        colRew.AddUnique(strRew.Replace("ui", "fi"), "")
      ElseIf InStr(strRew, "gg") > 0 Then
        colRew.AddUnique(strRew.Replace("gg", "cg"), "")
      ElseIf InStr(strRew, "k") > 0 Then
        colRew.AddUnique(strRew.Replace("k", "c"), "")
      End If

      'For the initial vernacular also always apply all prefix rewrites to add them as well
      For iPrfCnt = 0 To drPrf.Length - 1
        ' same prefix loop again (copied from above)
        strPrf = CStr(drPrf(iPrfCnt)("Pre"))
        iPrfLen = strPrf.Length
        ' Prefix rules apply to strVern itself, not to the spelling variants just added.
        If Left(strRew, iPrfLen) = strPrf Then
          strMorph = drPrf(iPrfCnt)("Rew") & Mid(strRew, iPrfLen + 1)
          colRew.AddUnique(strMorph, "")
          ' more inflection rewrites
          If InStr(strMorph, "dh") > 0 Then
            ' dh <--> th
            colRew.AddUnique(strMorph.Replace("dh", "th"), "")
          ElseIf InStr(strMorph, "th") > 0 Then
            colRew.AddUnique(strMorph.Replace("th", "dh"), "")
          ElseIf InStr(strMorph, "ui") > 0 Then
            ' ui <-> wi
            colRew.AddUnique(strMorph.Replace("ui", "wi"), "")
            colRew.AddUnique(strMorph.Replace("ui", "fi"), "")
          ElseIf InStr(strMorph, "gg") > 0 Then
            colRew.AddUnique(strMorph.Replace("gg", "cg"), "")
          ElseIf InStr(strMorph, "k") > 0 Then
            colRew.AddUnique(strMorph.Replace("k", "c"), "")
          End If
        End If
      Next

      ' True also when no rule matched, in which case colRew stays empty after the Clear.
      MorphRewrites = True

    Catch ex As Exception
      ' colRew may hold part of the results, since it was cleared and then partly filled.
      HandleErr("modMorph/MorphRewrites error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      MorphRewrites = False
    End Try
  End Function


  Private Function SfxRewMatch(strVern As String, strWord As String, strPos As String) As Boolean
    'DESCRIPTION   : Matches strVern to strWord given the fact that the POS = strPos
    '                Prerequisite: strVern and strWord have the same POS!
    'PARAMETERS    : strVern - vernacular
    '                strWord - OE word
    '                strPos - the Tag that has to be applied
    'RETURNS       : TRUE if successful, otherwise FALSE
    'MODIFIED      : 7 Dec 2007, 9 Feb 2010
    Static strPrevPOS As String
    Static drSfx() As DataRow

    Dim strRew As String
    Dim strPrf As String, strSfx As String
    Dim iPrfLen As Integer, iSfxLen As Integer, iPrfPtr As Integer
    Dim iPtr As Integer, iSfxCnt As Integer, iPrfCnt As Integer

    Try
      If strPrevPOS = "" Then drSfx = Nothing

      ' This suffix cache is separate from the one in MorphRewrites. Alternating POS values make
      ' every call select again.
      If strPos <> strPrevPOS Then

        'Get all suffix records from MorphDict for the specific POS
        strPrevPOS = strPos
        If strPos Like "AD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 3) & "*'", "Freq DESC")
        ElseIf strPos Like "WAD[JV]*" Then
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos LIKE '" & Left(strPos, 4) & "*'", "Freq DESC")
        Else
          drSfx = tdlMorphDict.Tables("Suffix").Select("Pos='" & strPos & "'", "Freq DESC")
        End If
      End If

      'Apply all suffix rewrites to Vern and compare to strWord
      For iSfxCnt = 0 To drSfx.Length - 1

        strSfx = CStr(drSfx(iSfxCnt)("Sfx"))
        iSfxLen = strSfx.Length
        ' The first rewrite that equals strWord or passes OEtaggedWordsLike ends the search, and
        ' rows are in Freq DESC order.
        If Right(strVern, iSfxLen) = strSfx Then

          'A suffix rewrite was found, so build the rewritten version
          strRew = Left(strVern, strVern.Length - iSfxLen) & drSfx(iSfxCnt)("Rew")

          'Now check whether the rewrite matches the OE word
          If strRew = strWord Then Return True

          'See if OEtaggedWordsLike matches
          If OEtaggedWordsLike(strRew, strWord) = True Then Return True
        End If

      Next

      ' strVern is never compared to strWord unchanged. Only a matching suffix row can produce a
      ' hit.
      Return False

    Catch ex As Exception
      HandleErr("modMorph/SfxRewMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Private Function DeriveRewMatch(strVern As String, strWord As String, strPos As String, Optional bUseNear As Boolean = False) As Boolean
    'DESCRIPTION   : Matches strVern to strWord given the fact that the POS = strPos
    '                Prerequisite: strVern and strWord have the same POS!
    'PARAMETERS    : strVern - vernacular
    '                strWord - OE word
    '                strPos - the POS that is given by the dictionary (potentially distorted)
    'RETURNS       : TRUE if successful, otherwise FALSE
    'MODIFIED      : 7 Dec 2007, 9 Feb 2010, 21 March 2011 - v119 incorporate Near deriv
    Static strPrevPOS As String, bPrevUseNear As Boolean
    Static drDeriv() As DataRow

    Dim strRew As String
    Dim strPrf As String, strSfx As String
    Dim iPrfLen As Integer, iSfxLen As Integer, iPrfPtr As Integer
    Dim iPtr As Integer, iDerivCnt As Integer, iPrfCnt As Integer

    Try
      If strPrevPOS = "" Then drDeriv = Nothing

      'Only apply derivation suffixes when the derived POS is allowed
      If tdlMorphDict.Tables("Cat").Select("Type='Derived' AND Pos='" & strPos & "'").Length = 0 Then Return False

      ' The cache key is both the POS and bUseNear, because the two modes select different Type
      ' rows for the same POS.
      If strPos <> strPrevPOS OrElse bUseNear <> bPrevUseNear Then

        'Get all suffix records from MorphDict for the specific POS
        strPrevPOS = strPos
        bPrevUseNear = bUseNear
        If bUseNear Then
          ' gather Near (derivational) suffixes
          drDeriv = tdlMorphDict.Tables("Derive").Select("Type='Deriv' AND Pos='" & strPos & "'", "Freq DESC")
        Else
          ' gather main suffixes
          drDeriv = tdlMorphDict.Tables("Derive").Select("Type='Main' AND Pos='" & strPos & "'", "Freq DESC")
        End If
      End If

      'Apply all appropriate rewrites to Vern at the end and compare to strWord
      For iDerivCnt = 0 To drDeriv.Length - 1
        strSfx = CStr(drDeriv(iDerivCnt)("Sfx"))
        iSfxLen = strSfx.Length
        If Right(strVern, iSfxLen) = strSfx Then

          'A derivation rewrite was found.
          strRew = Left(strVern, strVern.Length - iSfxLen) & drDeriv(iDerivCnt)("Rew")
          If bUseNear Then
            ' when considering Near deriv suffixes, the rewrite should leave the prefix unchanged
            If Left(strRew, 5) = Left(strWord, 5) Then
              Stop
            End If
          End If
          'Now check whether the rewrite matches the OE word. Add Ambi fix 14 July 2014
          If strRew = strWord Then Return True

          'See if OEtaggedWordsLike matches
          If OEtaggedWordsLike(strRew, strWord) = True Then Return True
        End If
      Next

      'Otherwise return FALSE
      Return False

    Catch ex As Exception
      HandleErr("modMorph/DeriveRewMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Function MorphSweep() As Boolean
    'DESCRIPTION   : Check whether there are any vern/pos combi left in the Remain table that
    '                have a unique morphological match in VernPos
    'PARAMETERS    : -
    'RETURNS       : TRUE if successful, otherwise FALSE
    Dim intMorphCnt As Integer
    Dim drRemain() As DataRow
    Dim iPtr As Integer, iPtr2 As Integer, iPerc As Integer
    Dim strVern As String, strPos As String
    Dim strLemma As String, strFeat As String
    Dim strCode As String = "1"
    Dim xnLemma As XmlNode

    Try

      If tdlMorphDict Is Nothing Then Return False

      'Get all vernaculars in Remain
      drRemain = tdlMorphDict.Tables("Remain").Select("", "Pos ASC, Vern ASC, Freq DESC")

      'Check each vernacular whether it can be matched uniquely
      For iPtr = 0 To drRemain.Length - 1

        'Check interrupts
        If bInterrupt Then Return False

        'Show percentage
        iPerc = (100 * (iPtr + 1)) \ drRemain.Length
        ' Integer percentage, e.g. 250 rows: the first row shows 0% and the last 100%. An empty
        ' Remain table skips the loop, so no division by zero happens.
        Status("Morph sweep " & iPerc & "%", iPerc)

        strVern = CStr(drRemain(iPtr)("Vern"))
        strPos = CStr(drRemain(iPtr)("Pos"))

        'Skip remaining entries
        iPtr2 = iPtr
        Do While iPtr2 < drRemain.Length - 1 AndAlso drRemain(iPtr2 + 1)("Vern") = strVern AndAlso drRemain(iPtr2 + 1)("Pos") = strPos
          iPtr2 += 1
        Loop

        'Check to see whether this vernacular can be matched to a unique morph
        strLemma = ""
        strFeat = ""
        xnLemma = Nothing
        If MorphLemmaGet(xnLemma, strVern, strPos, strLemma, strFeat) = True Then
          Dim strPhraseType As String = IIf(strFeat = "", "LemmaOnly", "LemmaFeat")

          'Add this to VernPos
          If VernPosAdd(strPos, strVern, "", strLemma, strCode, strFeat, "") = False Then
            ' One failed add stops the whole sweep with False. Rows already added to VernPos stay
            ' there.
            Logging("MorphSweep: problem in VernPosAdd", True)
            Return False
          End If

          'Keep track of the number of morphological matches
          intMorphCnt += 1

        End If

      Next

      ' Reached only when the sweep completes. An interrupt returns False without logging the
      ' count.
      Logging("MorphSweep found [" & intMorphCnt & "] matches", True)
      Return True

    Catch ex As Exception
      HandleErr("modMorph/MorphSweep error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function


  Function LemmaMatch(strVern As String, strPos As String) As Boolean
    'Try to find a unique matching Lemma
    Dim drLemma() As DataRow, iPtr As Integer

    Try
      If tdlMorphDict Is Nothing OrElse tdlMorphDict.Tables("Lemma") Is Nothing Then Return False

      'Get the lemmata for this vernacular
      drLemma = tdlMorphDict.Tables("Lemma").Select("Vern='" & strVern.Replace("'", "''") & "'")

      'Be aware of strPos that is a Pref POS
      If strPos.Length > 3 AndAlso strPos Like "AD[JV]*" Then
        ' "ADJR" becomes "ADJ", and a bare "ADJ" is left as it is.
        strPos = Left(strPos, 3)
      ElseIf strPos.Length > 4 AndAlso strPos Like "WAD[JV]*" Then
        strPos = Left(strPos, 4)
      End If

      For iPtr = 0 To drLemma.Length - 1
        With drLemma(iPtr)
          ' A match needs the label of strPos to start with the row's Pos. Any one matching row is
          ' enough.
          If (LabelLemmaOE(strPos) Like .Item("Pos") & "*") Then Return True
        End With
      Next

      Return False
    Catch ex As Exception
      HandleErr("modMorph/LemmaMatch error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function

  Function MorphLemmaCheck(strLemma As String, strVern As String, strPos As String, ByRef strHead As String, ByRef strBack As String, _
                            Optional bUseVern As Boolean = False) As Boolean
    'DESCRIPTION   : Check whether a lemma exists in Morph
    'Parameters    : strLemma - normalized/un-normalized lemma
    '                strVern - vernacular
    '                strPos - if Derived, then it is normalized to the head
    '                strHead - head POS that matches the strLemma
    '                strBack - result, set to "ambi", "unique", "none"
    '                bUseVern - You can specify here whether or not strVern has to match too
    'Returns       : True on success, false on failure
    'Globals       : -
    'Remarks       : This code is partially copied from module LemmaGlossLookup
    'Dependencies  : -
    'Rev Date      : 18 jan 08, 29 sep 2010, 3 aug 2014
    Dim rgLemma() As DataRow, strLookFor As String

    Try
      ' Exit Function returns False and leaves strHead and strBack unchanged.
      If tdlMorphDict Is Nothing OrElse tdlMorphDict.Tables("Morph") Is Nothing OrElse tdlMorphDict.Tables("Cat") Is Nothing Then Exit Function

      'Derived POS must be normalized for the Head POS. 
      'Adapt the strPos to HeadPOS here
      rgLemma = tdlMorphDict.Tables("Cat").Select("Type = 'Derived' AND Pos = '" & strPos & "'")
      ' A derived POS is replaced by the Head of the first matching Cat row, and strHead receives
      ' that head POS.
      If rgLemma.Length > 0 Then strPos = rgLemma(0).Item("Head").ToString

      'Whether to add Vern in the select coz it is not known at this stage
      strHead = strPos
      strLookFor = "l='" & strLemma.Replace("'", "''") & "' AND Pos='" & strPos & "'"
      ' Vern is added to the filter only when asked for and when it differs from the lemma itself.
      If bUseVern AndAlso strVern <> "" AndAlso strVern <> strLemma Then strLookFor = strLookFor & " AND Vern='" & strVern.Replace("'", "''") & "'"

      'Try to find the lemma in morph
      rgLemma = tdlMorphDict.Tables("Morph").Select(strLookFor)
      If rgLemma.Length = 0 Then
        'Possibly lemma = "some-thing" where "thing" is a noun that occurs elsewhere but "some-" is an adverb that does not occur with "thing".
        'Therefore split up compound lemma and repeat select
        If InStr(strLemma, "-") > 0 Then
          'If the POS is some RP+ thing then try out the thing tag only, e.g. pronoun + verb --> just try verb
          If InStr(strPos, "RP+") = 1 Then
            ' For RP+ tags, the text after the last hyphen is tried with the POS minus its first
            ' three characters, e.g. "some-thing"/"RP+VB" becomes "thing"/"VB". Otherwise the text
            ' after the first hyphen is tried with the same POS, so "a-b-c" becomes "b-c".
            strLookFor = "l='" & Mid(strLemma, InStrRev(strLemma, "-") + 1).Replace("'", "''") & "' AND Pos='" & Mid(strPos, 4) & "'"
            If bUseVern AndAlso strVern <> "" AndAlso strVern <> strLemma Then strLookFor = strLookFor & " AND Vern='" & strVern.Replace("'", "''") & "'"
          Else
            'Otherwise cut off the first part and try out the remainder with the same tag
            strLookFor = "l='" & Mid(strLemma, InStr(strLemma, "-") + 1).Replace("'", "''") & "' AND Pos='" & strPos & "'"
            If bUseVern AndAlso strVern <> "" AndAlso strVern <> strLemma Then strLookFor = strLookFor & " AND Vern='" & strVern.Replace("'", "''") & "'"
          End If

          rgLemma = tdlMorphDict.Tables("Morph").Select(strLookFor)
          ' Only the second lookup decides strBack here. A lemma without a hyphen and without rows
          ' gives "none".
          Select Case rgLemma.Length
            Case 0 : strBack = "none" 'The word can have a meaning of its own
            Case 1 : strBack = "unique"
            Case Else : strBack = "ambi"
          End Select
        Else
          strBack = "none"
        End If
      Else
        'Check whether the lemma is unique or ambiguous
        If rgLemma.Length = 1 Then
          strBack = "unique"
        Else
          strBack = "ambi"
        End If
      End If

      ' True means the lookup ran, and the result itself is in strBack.
      Return True

    Catch ex As Exception
      HandleErr("modMorph/MorphLemmaCheck error: " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
      Return False
    End Try
  End Function


End Module

Imports System.Windows.Forms
Imports System.Xml
Imports Lithium.modString
Imports Lithium.StringColl
Partial Module modMorph

  Private arDictRow() As DataRow
  Private bDictDone As Boolean
  ' Verb, BE
  Private colVerbsBE As StringColl
  ' Verb, AUXILIARY
  Private colVerbsAX As StringColl
  ' Verb, Lexical
  Private colVerbsVB As StringColl

  Private arPreVerb() As String


  Public Function MorphLemmaGet(ByRef ndxThis As XmlNode, _
    ByVal strVern As String, _
    ByVal strPos As String, _
    ByRef strLemma As String, _
    ByRef strFeat As String _
  ) As Boolean

    Dim colFeat As New StringColl
    '------------------------------------------------------------------------------------------
    ' PURPOSE   Get the lemma and the morphological features of a word.
    '
    ' INPUT     ndxThis, node of current clause
    '           strVern, vernacular word form
    '           strPos, POS tag
    '           strLemma, lemma
    '           strFeat, morphological features
    '
    ' OUTPUT    True if a lemma was found, or strVern was ''
    '           False if error or no lemma was found
    '------------------------------------------------------------------------------------------

    Try

      ' An empty word is not an error: it returns True with an empty lemma and leaves strFeat as
      ' it was.
      If strVern = "" Then
        strLemma = ""
        Return True
      End If

      If strPos = "" Then
        Return False
      End If

      strLemma = ""

      ' The verb lists must exist before MorphLemmaAsk fills its choice lists from them.
      If MorphBuildLists() = False Then
        Return False
      End If

      ' Patterns are tried in order and the first match wins. "m*[ghc]*" must stay before "m*",
      ' which would otherwise catch every form starting with m. No match leaves strLemma empty, so
      ' the user is asked below.
      If Left(strPos, 2) = "MD" Then
        ' Modals
        If strVern Like "c*" Then
          strLemma = "cunnan"
        ElseIf strVern Like "d*" Then
          strLemma = "durran"
        ElseIf strVern Like "m*[ghc]*" Then
          strLemma = "magan"
        ElseIf strVern Like "m*" Then
          strLemma = "motan"
        ElseIf strVern Like "sc*" Then
          strLemma = "sculan"
        ElseIf strVern Like "th*rf*" Then
          strLemma = "thurfan"
        ElseIf strVern Like "w*l*" Then
          strLemma = "willan"
        End If
      ElseIf strPos = "NR^N" Then
        ' Proper name nominative, use proper name as lemma
        strLemma = strVern
        strFeat = "case=nm"
      Else
        If MorphLemmaFeat(strVern, strPos, strLemma, strFeat, 95) = False Then
          Return False
        End If
      End If


      ' Fallbacks by tag, reached only when the first dictionary lookup gave no lemma.
      If strLemma = "" Then
        If strPos Like "ADJ*" Then
          If MorphLemmaFeat(strVern, "ADJ^*", strLemma, strFeat, 95) = False Then
            Return False
          End If
          If strLemma <> "" Then

            ' The match came from a looser tag, so its case feature does not apply to this word.
            MorphRemoveFeat(strFeat, "case")
          End If

          If strLemma = "" Then
            ' Two-letter endings are tested before "*e|*a", because "*ne" etc. also match "*e".
            ' For example, a 5-letter form ending in "ne" is looked up by its first 3 letters.
            If DoLike(strVern, "*ne|*an|*re|*or|*ra") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 2), "ADJ*", strLemma, strFeat, 95) = False Then
                Return False
              End If
              If strLemma <> "" Then

                MorphRemoveFeat(strFeat, "case")
              End If
            ElseIf DoLike(strVern, "*e|*a") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 1), "ADJ*", strLemma, strFeat, 95) = False Then
                Return False
              End If
              If strLemma <> "" Then

                MorphRemoveFeat(strFeat, "case")
              End If
            End If
          End If
        ElseIf strPos = "FP" Then
          If strVern Like "b*" Then
            strLemma = "butan"
          Else
            strLemma = "furthum"
          End If
        ElseIf strPos = "C" Then

          ' Only the exact two-letter forms and "[dt]hae" get "the"; longer forms fall through to
          ' the patterns below.
          If DoLike(strVern, "[dt][eiuy]|[dt]hae") = True Then
            strLemma = "the"
          ElseIf DoLike(strVern, "[dt]*[ae]*[dt]*h") = True Then
            strLemma = "thaet"
          ElseIf DoLike(strVern, "[dt]*[ae]*[dt]*e") = True Then
            strLemma = "thaette"
          End If

        ElseIf strPos Like "ADV^*" Then
          If MorphLemmaFeat(strVern, "ADV*", strLemma, strFeat, 95) = False Then
            Return False
          End If
          If strLemma = "" Then
            ' "*[oeu]st" must come before "*s[dt]", which it also matches. For example, a 7-letter
            ' form ending in "ost" is looked up by its first 4 letters.
            If DoLike(strVern, "*[oeu]st") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 3), "ADV*", strLemma, strFeat, 95) = False Then
                Return False
              End If
            ElseIf DoLike(strVern, "*[oeu]s[dt]h") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 4), "ADV*", strLemma, strFeat, 95) = False Then
                Return False
              End If
            ElseIf DoLike(strVern, "*s[dt]") Then
              If MorphLemmaFeat(Left(strVern, strVern.Length - 2), "ADV*", strLemma, strFeat, 95) = False Then
                Return False
              End If
            End If
          End If
        ElseIf strPos = "N" Then
          ' A bare tag is looked up among the inflected "^" entries, and an inflected tag is
          ' looked up under the bare tag.
          If MorphLemmaFeat(strVern, "N^*", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf strPos Like "N^*" Then
          If MorphLemmaFeat(strVern, "N", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf strPos = "NR" Then
          If MorphLemmaFeat(strVern, "NR^*", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf strPos Like "NR^*" Then
          If MorphLemmaFeat(strVern, "NR", strLemma, strFeat, 95) = False Then
            Return False
          End If
        ElseIf ndxThis IsNot Nothing AndAlso strPos Like "B*" Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "BE", strLemma) = False Then
            Return False
          End If
        ElseIf ndxThis IsNot Nothing AndAlso strPos Like "AX*" Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "AX", strLemma) = False Then
            Return False
          End If
        ElseIf ndxThis IsNot Nothing AndAlso strPos Like "V*" Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "VB", strLemma) = False Then
            Return False
          End If
        ElseIf strPos Like "HV*" OrElse strPos Like "HA*" Then
          strLemma = "habban"
        ElseIf strPos Like "RP+*" Then
          ' Particle verb
          Dim strPST, strFEA, strLEM As String, X, Y As Integer
          ' Drops the 3-character "RP+" prefix, so "RP+VB" is looked up as "VB".
          strPST = Mid(strPos, 4)
          If MorphLemmaFeat(strVern, strPST, strLemma, strFeat, 95) = False Then
            Return False
          End If
          If strLemma = "" Then
            ' Each pre-verb X that begins the word is removed. The rest is looked up alone, then
            ' with every other pre-verb Y in front. X is put back on the lemma that is found.
            For X = 0 To arPreVerb.Length - 1
              If Left(strVern, arPreVerb(X).Length) = arPreVerb(X) Then
                strFEA = Mid(strVern, arPreVerb(X).Length + 1)
                strLEM = ""
                If MorphLemmaFeat(strFEA, strPST, strLEM, strFeat, 95) = False Then
                  Return False
                End If
                If strLEM = "" Then
                  For Y = 0 To arPreVerb.Length - 1
                    If Y <> X Then
                      ' Don't try the same pre-verb
                      Dim strVRN As String = arPreVerb(Y) & strFEA
                      strLEM = ""
                      If MorphLemmaFeat(strVRN, strPST, strLEM, strFeat, 95) = False Then
                        Return False
                      End If
                      If strLEM = "" Then
                        ' Retries with the full particle tag when the bare verb tag gives nothing.
                        If MorphLemmaFeat(strVRN, strPos, strLEM, strFeat, 95) = False Then
                          Return False
                        End If
                      End If
                      If strLEM <> "" Then
                        ' Assumes the lemma found starts with pre-verb Y, and cuts off exactly Y's
                        ' length.
                        strLEM = Mid(strLEM, arPreVerb(Y).Length + 1)
                        ' Found one
                        Exit For
                      End If
                    End If
                  Next
                End If
                If strLEM <> "" Then
                  strLemma = arPreVerb(X) & strLEM
                  ' Found one
                  Exit For
                End If
              End If
            Next
          End If

        End If
      End If

      ' Last resort, again only with a clause node: the user supplies the lemma or ends the run.
      If strLemma = "" Then
        If ndxThis IsNot Nothing Then
          If MorphLemmaAsk(ndxThis, strVern, strPos, "", strLemma) = False Then
            Return False
          End If
        End If
      End If

      ' Features are built afresh from strPos alone, and below they replace whatever strFeat held.
      Select Case strPos
        Case "BE", "HV"
          colFeat.AddUnique("mood=ib", "")
        Case "BE^D", "HV^D"
          colFeat.AddUnique("mood=ii", "")
          ' Participles
        Case "BAG", "VAG", "BAG^N", "VAG^N", "HAG", "HAG^N"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
        Case "BAG^A", "VAG^A", "HAG^A"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=ac", "")
        Case "BAG^D", "VAG^D", "HAG^D"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=dt", "")
        Case "BEN", "VBN", "BEN^N", "VBN^N", "HAN", "HAN^N"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
        Case "BEN^A", "VBN^A", "HAN^A"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=ac", "")
        Case "BEN^D", "VBN^D", "HAN^D"
          colFeat.AddUnique("mood=pt", "")
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("case=dt", "")
        Case "BED", "MDD", "VBD", "HVD", "AXD"
          colFeat.AddUnique("tense=pa", "")
        Case "BEI", "MDI", "VBI", "HVI", "AXI"
          colFeat.AddUnique("mood=im", "")
        Case "BEP", "MDP", "VBP", "HVP", "AXP"
          colFeat.AddUnique("tense=pr", "")
        Case "BEDI", "MDDI", "VBDI", "HVDI", "AXDI"
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("mood=in", "")
        Case "BEDS", "MDDS", "VBDS", "HVDS", "AXDS"
          colFeat.AddUnique("tense=pa", "")
          colFeat.AddUnique("mood=su", "")
        Case "BEPI", "MDPI", "VBPI", "HVPI", "AXPI"
          colFeat.AddUnique("tense=pr", "")
          colFeat.AddUnique("mood=in", "")
        Case "BEPS", "MDPS", "VBPS", "HVPS", "AXPS"
          colFeat.AddUnique("tense=pr", "")
          colFeat.AddUnique("mood=su", "")
        Case Else
          ' Only one case is added. The explicit participle tags above take precedence over these
          ' suffix checks.
          If strPos Like "*^G" Then
            colFeat.AddUnique("case=gn", "")
          ElseIf strPos Like "*^D" Then
            colFeat.AddUnique("case=dt", "")
          ElseIf strPos Like "*^A" Then
            colFeat.AddUnique("case=ac", "")
          End If
      End Select

      strFeat = colFeat.Semi
      ' A bare ";" from the collection counts as no features.
      If strFeat = ";" Then strFeat = ""

      ' Apart from an empty word, success means a lemma was actually found.
      Return strLemma <> ""
    Catch ex As Exception
      HandleErr("modMorph/MorphLemmaGet error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function


  Public Function MorphLemmaAsk(ByRef ndxThis As XmlNode, _
    ByVal strVern As String, _
    ByVal strPos As String, _
    ByVal strType As String, _
    ByRef strLemma As String _
  ) As Boolean

    ''-----------------------------------------------------------------------------
    '' PURPOSE   Ask the user for the lemma of a word.
    ''
    '' INPUT     ndxThis, node of current clause
    ''           strVern, vernacular word form
    ''           strPos, POS tag
    ''           strType, kind of verb: BE, AX, VB or ''
    ''           strLemma, lemma
    ''
    '' OUTPUT    True, ok.
    ''           False, error or no lemma given.
    ''-----------------------------------------------------------------------------

    Try
      If strVern = "" OrElse strPos = "" Then
        Return False
      End If

      strLemma = ""
      With frmLemmaAsk

        .Word = strVern
        .Pos = strPos
        ' Clause context
        .Context = ClauseToHtml(ndxThis)

        ' An empty strType assigns no list here.
        Select Case strType
          Case "BE"
            ' Lemmas of BE verbs
            .MorphLemma = Split(colVerbsBE.Text, vbNewLine)
          Case "AX"
            ' Lemmas of auxiliary verbs
            .MorphLemma = Split(colVerbsAX.Text, vbNewLine)
          Case "VB"
            ' Lemmas of lexical verbs
            .MorphLemma = Split(colVerbsVB.Text, vbNewLine)
        End Select

        Select Case .ShowDialog()
          ' Cancel and Yes both set bInterrupt to stop further processing. Ignore skips only this
          ' word. Any other result accepts the entered lemma.
          Case DialogResult.Cancel
            ' User cancelled.
            bInterrupt = True
            Return False
          Case DialogResult.Yes
            ' Save and exit.
            If pdxCurrentFile IsNot Nothing AndAlso strCurrentFile <> "" Then
              pdxCurrentFile.Save(strCurrentFile)
              Status("Changes have been saved to: " & strCurrentFile, -1)
            End If
            bInterrupt = True
            Return False
          Case DialogResult.Ignore
            ' Skip the current word, don't save.
            Return False
          Case Else
            ' Save value.
            strLemma = .Lemma
        End Select
      End With

      Return True
    Catch ex As Exception
      HandleErr("modMorph/MorphLemmaAsk error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function


  Public Function MorphBuildLists() As Boolean

    '------------------------------------------------------------------------------------------
    ' PURPOSE   Build lists of BE, VB, etc. verbs.
    '
    ' INPUT     None.
    '
    ' OUTPUT    True, success.
    '           False, error.
    '------------------------------------------------------------------------------------------

    Try
      ' The lists are built only once. If the dictionary holds no AX, BE or V rows at all, the
      ' lists stay empty and are rebuilt on every call.
      If colVerbsAX.Count > 0 OrElse colVerbsBE.Count > 0 OrElse colVerbsVB.Count > 0 Then
        Return True
      End If

      ' Auxiliary verbs
      Dim arRow = tdlMorphDict.Tables("Morph").Select("Pos LIKE 'AX*'")
      For Y = 0 To arRow.Length - 1
        ' For example, row 3 of 8 gives (3*100)\8 = 37, and the last row always gives 100. An
        ' empty selection skips the loop, so there is no division by zero.
        Dim bytPct As Integer = ((Y + 1) * 100) \ arRow.Length
        Status("MorphBuild AX " & bytPct & "%", bytPct)
        ' AddUnique keeps one entry per lemma, however many forms share it.
        colVerbsAX.AddUnique(CStr(arRow(Y).Item("l")), "")
      Next

      ' BE verbs
      arRow = tdlMorphDict.Tables("Morph").Select("Pos LIKE 'BE*'")
      For Y = 0 To arRow.Length - 1
        Dim bytPct As Integer = ((Y + 1) * 100) \ arRow.Length
        Status("MorphBuild BE " & bytPct & "%", bytPct)
        colVerbsBE.AddUnique(CStr(arRow(Y).Item("l")), "")
      Next

      ' Verbs
      arRow = tdlMorphDict.Tables("Morph").Select("Pos LIKE 'V*'")
      For Y = 0 To arRow.Length - 1
        Dim bytPct As Integer = ((Y + 1) * 100) \ arRow.Length
        Status("MorphBuild VB " & bytPct & "%", bytPct)
        colVerbsVB.AddUnique(CStr(arRow(Y).Item("l")), "")
      Next

      Return True

    Catch ex As Exception
      HandleErr("modMorph/MorphBuildLists error: " & ex.Message & vbNewLine & ex.StackTrace & vbNewLine)
      Return False
    End Try
  End Function

End Module

Imports System.Windows.Forms
Imports Cesax

' The text jobs: open a .psdx text, move through it, save it, and work with its translation layers
Public Class TextTests
  ' A fresh start, with a copy of the test text (two sections, four forests) in a folder of its own
  Private Function NewText(Optional ByVal strFrom As String = "", Optional ByVal strTo As String = "") As String
    Dim strDir As String = Path.Combine(Path.GetTempPath(), "cesax-text-" & Guid.NewGuid.ToString("N"))
    Dim strFile As String = Path.Combine(strDir, "twosect.psdx")
    Dim strText As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "text", "twosect.psdx"))

    TestEnv.NewDocDir()
    Assert.True(modUtil.InitSettings())
    Directory.CreateDirectory(strDir)
    File.WriteAllText(strFile, If(strFrom = "", strText, strText.Replace(strFrom, strTo)))
    Return strFile
  End Function

  Private Function Frm() As frmMain
    Return Cesax.My.MyProject.Forms.frmMain
  End Function

  <Fact>
  Public Sub OpenShowsFirstSectionAndJoinsRecent()
    Dim strFile As String = NewText()
    Dim strOther As String = Path.Combine(Path.GetDirectoryName(strFile), "other.xml")

    ' The test text is a <TEI xmlns=...> file
    Assert.True(modMain.LoadOneFile(strFile))
    Assert.Equal(strFile, modMain.strCurrentFile)
    Assert.Equal(2, Frm.lboSection.Items.Count)
    Assert.Equal("Section 1/2", Frm.tslSection.Text)
    Assert.Equal("+ta com he ." & vbLf & "he s+aede", Frm.tbEdtMain.Text)
    Assert.Equal(strFile, modUtil.GetTableSetting(modXML.tdlSettings, "Recent1", ""))
    Assert.Equal(strFile, Frm.mnuFileRecent1.Tag)
    Assert.Equal("eng", modMain.strCurrentTransLang)

    ' Another XML file is not opened and leaves the recent list alone
    File.WriteAllText(strOther, "<?xml version='1.0'?>" & vbLf & "<Other/>")
    Assert.False(modMain.LoadOneFile(strOther))
    Assert.Equal("Unknown file type", Frm.tslStatus.Text)
    Assert.Equal(strFile, modUtil.GetTableSetting(modXML.tdlSettings, "Recent1", ""))
  End Sub

  <Fact>
  Public Sub TextWithoutSectionsGetsThemFromHeadings()
    Dim strFile As String = NewText(" Section=""", " Old=""")

    Assert.True(modMain.LoadOneFile(strFile))
    ' Forest 3 has a <heading> entry: sections start at forests 1 and 3, and the text is changed
    Assert.Equal(2, modMain.pdxSection.Count)
    Assert.Equal("3", modMain.pdxSection(1).Attributes("forestId").Value)
    Assert.True(modMain.bEdtDirty)
  End Sub

  <Fact>
  Public Sub SectionCaretAndTree()
    Assert.True(modMain.LoadOneFile(NewText()))

    Frm.lboSection.SelectedIndex = 1
    Assert.Equal("Section 2/2", Frm.tslSection.Text)
    Assert.Equal("ond +ta eode he ut" & vbLf & "Amen", Frm.tbEdtMain.Text)
    ' The caret's line gives its forest; at the end of the first line the caret is still on it
    Frm.tbEdtMain.SelectionStart = Frm.tbEdtMain.Text.IndexOf("Amen")
    Assert.Equal(1, modEditor.GetEdtLine())
    Assert.Equal("4", modEditor.GetForest(modEditor.GetEdtLine()).Attributes("forestId").Value)
    Frm.tbEdtMain.SelectionStart = Frm.tbEdtMain.Text.IndexOf("Amen") - 1
    Assert.Equal(0, modEditor.GetEdtLine())

    ' The tree tab shows forest 3 (as choosing the tab does); the keys move through it
    Assert.True(modEditor.ShowForestTree(Frm.litTree, modEditor.GetForest(modEditor.GetEdtLine())))
    Assert.Equal("CODE", Frm.litTree.SelectedNode.Text)
    For Each kThis As Keys In {Keys.Right, Keys.Down, Keys.Right}
      Frm.litTreeKey(New KeyEventArgs(kThis))
    Next
    Assert.Equal("ADV", Frm.litTree.SelectedNode.Text)
    Assert.Equal("17", CType(Frm.litTree.SelectedNode.Tag, XmlNode).Attributes("Id").Value)
    Frm.litTreeKey(New KeyEventArgs(Keys.Up))
    Assert.Equal("IP-MAT", Frm.litTree.SelectedNode.Text)
    Frm.litTreeKey(New KeyEventArgs(Keys.Escape))
    Assert.Equal("CODE", Frm.litTree.SelectedNode.Text)
  End Sub

  <Fact>
  Public Sub SaveWritesTheTextBack()
    Dim strFile As String = NewText()
    Dim pdxSaved As XmlDocument = Nothing

    Assert.True(modMain.LoadOneFile(strFile))
    modMain.SetPde(1, "He said so.")
    Frm.SetDirty(True)
    Assert.EndsWith(" *", Frm.Text)

    Assert.True(modEditor.SavePsdx())
    Assert.False(modMain.bEdtDirty)
    Assert.True(modEditor.ReadPsdxDoc(strFile, pdxSaved))
    Assert.Equal("He said so.", pdxSaved.SelectSingleNode("//forest[@forestId='2']/div[@lang='eng']/seg").InnerText)
    Assert.Contains("<TEI xmlns=""http://www.tei-c.org/ns/1.0"">", File.ReadAllText(strFile))
  End Sub

  <Fact>
  Public Sub TranslationLayers()
    Dim strFile As String = NewText()
    Dim strTrans As String = Path.Combine(Path.GetDirectoryName(strFile), "trans.psdx")
    Dim bChanged As Boolean = False

    ' Missing eng layers are added, and the org text is derived again from the trees
    Assert.True(modMain.LoadOneFile(strFile))
    For Each ndxDiv As XmlNode In modMain.pdxCurrentFile.SelectNodes("//div[@lang='eng']")
      ndxDiv.ParentNode.RemoveChild(ndxDiv)
    Next
    Assert.True(modMain.TransLangCheck(bChanged))
    Assert.True(bChanged)
    Assert.Equal(4, modMain.pdxCurrentFile.SelectNodes("//forest/div[@lang='eng']/seg").Count)
    Assert.Equal("he s+aede hit", modMain.ForestText(modMain.pdxList(1)))
    Assert.Equal("11 13", modMain.IdToNode(11).Attributes("from").Value & " " & modMain.IdToNode(11).Attributes("to").Value)
    Assert.Null(modMain.IdToNode(13).Attributes("from"))
    Assert.False(modMain.eTreeSentence(modMain.pdxList(0), modMain.pdxList(0), True, False, True))

    ' Edit the caret's line (line 2 of section 1) with the section only: section 2 stays out
    Assert.True(modMain.LoadOneFile(strFile))
    Frm.mnuTransSection.Checked = True
    Frm.tbEdtMain.SelectionStart = Frm.tbEdtMain.Text.IndexOf("s+aede")
    Frm.GotoTransLine(modEditor.GetEdtLine() + modMain.intSectFirst)
    Frm.mnuTransSection.Checked = False
    Assert.Equal("He said it.", Frm.tbTransEdit.Text)
    Assert.Contains("tst_1:1: +ta com he .", Frm.tbTransOrg.Text)
    Assert.DoesNotContain("tst_2:1", Frm.tbTransOrg.Text)
    Assert.True(modMain.AddLastTrans("He said that."))
    Assert.Equal("He said that.", modMain.GetPde(1))

    ' Save without trees, change that file, and read it back as the eng layer
    Assert.True(modMain.DoTransSave(strTrans))
    Assert.DoesNotContain("<eTree", File.ReadAllText(strTrans))
    File.WriteAllText(strTrans, File.ReadAllText(strTrans).Replace("Truly.", "So be it."))
    Assert.True(modMain.ReadTranslation(strTrans))
    Assert.Equal("So be it.", modMain.GetSeg(modMain.pdxList(3), "eng"))
    Assert.Equal("He said that.", modMain.GetSeg(modMain.pdxList(1), "eng"))

    ' One layer as HTML beside the text
    modMain.ViewFileContent("eng")
    Dim strHtml As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(strFile), "twosect-eng.html"))
    Assert.Contains("--- Section 2 ---", strHtml)
    Assert.Contains("So be it.", strHtml)
  End Sub

  <Fact>
  Public Sub TrimAndFirstEmptyTranslation()
    Assert.Equal("abc", modMain.MyTrim(" abc" & vbLf))
    ' No text: -1, and no error report
    modMain.pdxList = Nothing
    Frm.tbGenLog.Clear()
    Assert.Equal(-1, modMain.GetFirstTrans())
    Assert.DoesNotContain("GetFirstTrans", Frm.tbGenLog.Text)
  End Sub
End Class

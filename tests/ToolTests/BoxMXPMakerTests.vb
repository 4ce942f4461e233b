Imports System.Text

Public Class BoxMXPMakerTests
    ' A copy of the shipped document in a new folder, rewritten by the given pairs.
    Private Shared Function Document(ParamArray edits As String()) As String
        Dim dir = Gui.TempDir()
        Dim text = File.ReadAllText(Path.Combine(Gui.Bin, "..", "stubs", "sample.smd"))
        For i = 0 To edits.Length - 1 Step 2
            text = text.Replace(edits(i), edits(i + 1))
        Next
        File.WriteAllText(Path.Combine(dir, "sample.smd"), text)
        Return Path.Combine(dir, "sample.smd")
    End Function

    Private Shared Function Run(doc As String, ParamArray options As String()) As Integer
        Dim dir = Path.GetDirectoryName(doc)
        Using g = New Gui("BoxMXPMaker.exe", {doc, "/l:" & Path.Combine(dir, "log.txt"), "/w:" & dir}.Concat(options).ToArray())
            Return g.ExitCode()
        End Using
    End Function

    ' The sheet's full-width double quote, written ~ here: Visual Basic reads ” as a string quote.
    Private Shared Function W(text As String) As String
        Return text.Replace("~", ChrW(&H201D))
    End Function

    Private Shared Function Sheet(doc As String) As String
        Return File.ReadAllText(Path.ChangeExtension(doc, ".mss"), Encoding.Unicode)
    End Function

    ' 003 runs make_lbox_para on the document, writes the style sheet and hands it to MXP.exe.
    <Fact>
    Public Sub WritesTheStyleSheetAndHandsItOn()
        Dim doc = Document()
        Assert.Equal(100, Run(doc))
        Assert.True(File.Exists(Path.ChangeExtension(doc, ".bxp")))
        Dim mss = Sheet(doc)
        Assert.Contains("morisawa_style_sheet", mss)
        Assert.Contains(W("＜~LBox~＞コマ名=A1￥ｎ"), mss)
        Assert.Contains(W("＜~LBox~＞コマ名=B1￥ｎ"), mss)
        Assert.DoesNotContain("参考", mss)
        Assert.Contains("section=""本文""", mss)
        Dim handed = Path.Combine(Gui.Bin, "MXP.log")
        For i = 1 To 50
            If File.Exists(handed) AndAlso File.ReadAllText(handed).Contains(Path.ChangeExtension(doc, ".mss")) Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Contains(Path.ChangeExtension(doc, ".mss"), File.ReadAllText(handed))
    End Sub

    ' /d: picks the attribute list: page sizes from level 5, frame sizes only at level 8.
    <Fact>
    Public Sub LevelPicksTheAttributeList()
        Dim doc = Document()
        Assert.Equal(100, Run(doc))
        Assert.DoesNotContain("版面サイズ横=180", Sheet(doc))
        Assert.Equal(100, Run(doc, "/d:5"))
        Assert.Contains("版面サイズ横=180", Sheet(doc))
        Assert.DoesNotContain("コマ幅=90", Sheet(doc))
        Assert.Equal(100, Run(doc, "/d:8"))
        Assert.Contains("コマ幅=90", Sheet(doc))
    End Sub

    ' /s: section, /k: and /b: border lines, /t: paragraph tag, /o: output name, /r: exit code file.
    <Fact>
    Public Sub OptionsShapeTheSheet()
        Dim doc = Document()
        Dim dir = Path.GetDirectoryName(doc)
        Assert.Equal(100, Run(doc, "/s:付録", "/k:枠", "/b:線", "/t:<&wquot:P&wquot:>", "/o:" & Path.Combine(dir, "out.mss"), "/r:" & Path.Combine(dir, "rc.txt")))
        Assert.False(File.Exists(Path.ChangeExtension(doc, ".mss")))
        Dim mss = File.ReadAllText(Path.Combine(dir, "out.mss"), Encoding.Unicode)
        Assert.Contains("<section name=""付録""/></template_doc>", mss)
        Assert.Contains(W("＜~LBox~＞代用段落名=＜~P~＞￥ｎ＜~P~＞揃え=格子"), mss)
        Assert.Contains(W("＜~P~＞枠￥ｎ＜~P~＞コマ名=A1￥ｎ＜~P~＞　線￥ｎ＜~P~＞BOX名=1￥ｎ"), mss)
        Assert.Contains("out_完成.smd", mss)
        Assert.Equal("100", File.ReadAllText(Path.Combine(dir, "rc.txt"), Encoding.Unicode).Trim())
    End Sub

    ' Field spans and search tags in a box's text become field tags, meta characters are escaped,
    ' and an image path named by its FigName's 列名 becomes that field.
    <Fact>
    Public Sub TextRulesRewriteFieldsAndEscape()
        Dim doc = Document("タイトル<", "a&lt;C xF=""F1""&gt;abc&lt;C /xF&gt;b &lt;C xT=""def"" xF=""F2""&gt;def ＜x＞&amp;<",
                           "<FigName>Shape3<", "<FigName>写真(列名=画像列)<")
        Assert.Equal(100, Run(doc))
        Dim mss = Sheet(doc)
        Assert.Contains(W("BOX名=見出し￥ｎa＜C xF=~F1~/＞b ＜C xF=~F2~/＞ ￥＜x￥＞＆￥ｎ＜~LBox~＞"), mss)
        Assert.Contains(W("画像ファイル=~C:\images\＜C xF=~画像列~/＞.jpg~￥ｎ"), mss)
    End Sub

    ' Installed in a folder whose name has a space, with the document and work folder in one
    ' too, the helper still starts and gets whole paths.
    <Fact>
    Public Sub RunsFromAFolderWithASpace()
        Dim tool = Gui.InstalledIn("tool set")
        Dim dir = Path.Combine(Path.GetDirectoryName(Document()), "my work")
        Directory.CreateDirectory(dir)
        Dim doc = Path.Combine(dir, "sample.smd")
        File.Copy(Path.Combine(Gui.Bin, "..", "stubs", "sample.smd"), doc)
        Using g = New Gui(Path.Combine(tool, "BoxMXPMaker.exe"), doc, "/l:" & Path.Combine(dir, "log.txt"), "/w:" & dir)
            Assert.Equal(100, g.ExitCode())
        End Using
        Assert.Contains("コマ名=A1", Sheet(doc))
    End Sub

    ' Frame and section names and paths with & or " keep the sheet well-formed XML.
    <Fact>
    Public Sub NamesAndPathsAreEscapedInTheSheet()
        Dim dir = Path.Combine(Path.GetDirectoryName(Document()), "R&D")
        Directory.CreateDirectory(dir)
        Dim doc = Path.Combine(dir, "sample.smd")
        File.WriteAllText(doc, File.ReadAllText(Path.Combine(Gui.Bin, "..", "stubs", "sample.smd")).Replace("コマ名=A1", "コマ名=Q&amp;&quot;A&quot;"))
        Assert.Equal(100, Run(doc, "/s:本文&付録"))
        Dim parsed = Xml.Linq.XDocument.Parse(Sheet(doc))
        Assert.Contains(parsed.Descendants("if"), Function(e) CStr(e.Attribute("name")) = "Q&""A""")
        Dim template = parsed.Descendants("template_doc").Single()
        Assert.Equal(doc, CStr(template.Attribute("fname")))
        Assert.Equal("本文&付録", CStr(template.Attribute("section")))
    End Sub

    ' Without arguments, or with an input other than .smd, the usage message shows and the code is 101.
    <Fact>
    Public Sub UsageEndsWith101()
        For Each args In New String()() {New String() {}, New String() {"notes.txt"}}
            Using g = New Gui("BoxMXPMaker.exe", args)
                g.Key(g.Window("起動エラー"), "Return")
                Assert.Equal(101, g.ExitCode())
            End Using
        Next
    End Sub

    ' A document make_lbox_para cannot open, or an input it does not take, ends with 101 and no sheet.
    <Fact>
    Public Sub FailedParametersEndWith101()
        Dim dir = Gui.TempDir()
        Dim bad = Path.Combine(dir, "bad.smd")
        File.WriteAllText(bad, "no document")
        Using g = New Gui("BoxMXPMaker.exe", bad, "/l:" & Path.Combine(dir, "log.txt"), "/w:" & dir)
            g.Key(g.Window("コントロールVBS"), "Return")
            Assert.Equal(101, g.ExitCode())
        End Using
        Assert.False(File.Exists(Path.Combine(dir, "bad.mss")))
        Using g = New Gui("BoxMXPMaker.exe", "/i:" & Path.Combine(dir, "old.mcd"), "/l:" & Path.Combine(dir, "log2.txt"), "/w:" & dir)
            Assert.Equal(101, g.ExitCode())
        End Using
        Assert.Contains("を開かずに、処理中断", File.ReadAllText(Path.Combine(dir, "log2.txt"), Encoding.Unicode))
    End Sub
End Class

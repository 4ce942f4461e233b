Imports System.Text

Public Class BoxLayoutTests
    ' A work folder holding the shipped document as template and the tagged text (UTF-16).
    Private Shared Function Folder(template As String, ParamArray tagged As String()) As String
        Dim dir = Gui.TempDir()
        File.WriteAllText(Path.Combine(dir, "sample.smd"), template)
        File.WriteAllLines(Path.Combine(dir, "in.txt"), tagged.Select(Function(l) l.Replace("{dir}", dir)), Encoding.Unicode)
        Return dir
    End Function

    Private Shared Function Sample() As String
        Return File.ReadAllText(Path.Combine(Gui.Bin, "..", "stubs", "sample.smd"))
    End Function

    ' Runs make_lbox_para on the template, so /p: can name its .bxp.
    Private Shared Function Parameters(dir As String) As String
        Using g = New Gui("make_lbox_para.exe", "/i:" & Path.Combine(dir, "sample.smd"), "/l:" & Path.Combine(dir, "mlp.log"), "/w:" & dir & "/")
            Assert.Equal(100, g.ExitCode())
        End Using
        Return "/p:" & Path.Combine(dir, "sample.bxp")
    End Function

    Private Shared Function Run(dir As String, ParamArray options As String()) As Integer
        Dim args = {"/i:" & Path.Combine(dir, "in.txt"), "/t:" & Path.Combine(dir, "sample.smd"), "/s:本文",
                    "/o:" & Path.Combine(dir, "out.smd"), "/w:" & dir & "/", "/l:" & Path.Combine(dir, "log.txt")}
        Using g = New Gui("BoxLayoutForB2.exe", args.Concat(options).ToArray())
            Return g.ExitCode()
        End Using
    End Function

    Private Shared Function Script(dir As String) As String
        Return File.ReadAllText(Path.Combine(dir, "WrkMyScript.txt"), Gui.Sjis)
    End Function

    ' The script line that follows the comment line of the box 見出し.
    Private Shared Function HeadingLine(dir As String) As String
        Return Script(dir).Split({vbCrLf}, StringSplitOptions.None).SkipWhile(Function(l) Not l.Contains("Box名:見出し")).ElementAt(1)
    End Function

    ' The cells and boxes of the tagged text become areas and page lines of the script, their text
    ' goes to box files, the body text is imported, and the saved output keeps what the script ran.
    <Fact>
    Public Sub LaysBoxesOutRunsTheScriptAndSaves()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し", "タイトル一", "<""LBox"">本文開始", "本文の一行")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim text = Script(dir)
        Assert.Contains("#-- エリア番号:2, Box S/N:3, Box名:見出し, コマ名:A1", text)
        Assert.Contains("P" & vbTab & "1" & vbTab & """標準""" & vbTab & """本文""", text)
        Assert.Contains("A" & vbTab & "2" & vbTab, text)
        Assert.Contains("タイトル一", File.ReadAllText(Path.Combine(dir, "WrkBox00000001.txt"), Encoding.Unicode))
        Dim output = File.ReadAllText(Path.Combine(dir, "out.smd"))
        Assert.Contains("<Script>#Created by BoxLayoutForB2", output)
        Assert.Contains("本文" & vbTab & "本文の一行", output)
        Assert.Contains("<FigName>Shape1</FigName>", output)
    End Sub

    ' Without /p:, the tagged text's first line names the document, and make_lbox_para makes its .bxp.
    <Fact>
    Public Sub TaggedTextNamesTheParameterFile()
        Dim dir = Folder(Sample(), "<""LBox"">コマ定義ファイル={dir}/sample.smd", "<""LBox"">コマ名=B1", "<""LBox"">BOX名=本文", "本文")
        Assert.Equal(100, Run(dir))
        Assert.True(File.Exists(Path.Combine(dir, "sample.bxp")))
        Assert.Contains("Box名:本文, コマ名:B1", Script(dir))
    End Sub

    ' Installed in a folder whose name has a space, with the work folder named so too, the
    ' parameter file is still made.
    <Fact>
    Public Sub RunsFromAFolderWithASpace()
        Dim tool = Gui.InstalledIn("tool set")
        Dim dir = Folder(Sample(), "<""LBox"">コマ定義ファイル={dir}/sample.smd", "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し", "見出し")
        Dim work = Path.Combine(dir, "my work")
        Directory.CreateDirectory(work)
        Using g = New Gui(Path.Combine(tool, "BoxLayoutForB2.exe"), "/i:" & Path.Combine(dir, "in.txt"), "/t:" & Path.Combine(dir, "sample.smd"), "/s:本文",
                          "/o:" & Path.Combine(dir, "out.smd"), "/w:" & work, "/l:" & Path.Combine(work, "log.txt"))
            Assert.Equal(100, g.ExitCode())
        End Using
        Assert.True(File.Exists(Path.Combine(dir, "sample.bxp")))
    End Sub

    ' /ov removes the section's body text and the frames inside its text area; other sections keep theirs.
    <Fact>
    Public Sub OverwriteClearsTheSection()
        Dim template = Sample().Replace("</Document>", "<BodyText>本文" & vbTab & "古い本文</BodyText></Document>")
        Dim dir = Folder(template, "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し", "新しい見出し")
        Assert.Equal(100, Run(dir, Parameters(dir), "/ov"))
        Dim output = File.ReadAllText(Path.Combine(dir, "out.smd"))
        Assert.DoesNotContain("古い本文", output)
        Assert.DoesNotContain("<FigName>Shape1</FigName>", output)
        Assert.Contains("<FigName>Shape7</FigName>", output)
    End Sub

    ' Without arguments the usage message shows; without /o: the run ends the same way, unseen.
    <Fact>
    Public Sub UsageEndsWith101()
        Using g = New Gui("BoxLayoutForB2.exe")
            g.Key(g.Window("起動エラー"), "Return")
            Assert.Equal(101, g.ExitCode())
        End Using
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1")
        Using g = New Gui("BoxLayoutForB2.exe", "/i:" & Path.Combine(dir, "in.txt"), "/t:" & Path.Combine(dir, "sample.smd"), "/l:" & Path.Combine(dir, "log.txt"), "/w:" & dir)
            Assert.Equal(101, g.ExitCode())
        End Using
    End Sub

    ' Values are evaluated as arithmetic in the unit of the parameter file; out-of-range or invalid
    ' values are clamped to the nearest bound (文字幅 and 文字高 at least 0.25 mm).
    <Fact>
    Public Sub TagValuesAreEvaluatedAndClamped()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し 幅=(100-20)/2 文字幅=0.1 文字高=abc", "見出し")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim line = HeadingLine(dir)
        Dim fields = line.Split(ChrW(9))
        Assert.Equal({"T", "1", "400000", "150000"}, fields.Take(4))
        Assert.Equal({"2500", "2500"}, fields.Skip(22).Take(2))
    End Sub

    ' Spaces inside each of several quoted values stay in that value.
    <Fact>
    Public Sub QuotedValuesKeepTheirSpaces()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し 書体名=""A B"" 組版モード名=""C D""", "見出し")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim line = HeadingLine(dir)
        Assert.Contains(vbTab & """A B""" & vbTab, line)
        Assert.EndsWith(vbTab & """C D""", line)
    End Sub

    ' A rotated box is placed by the box bounding it: 400 x 150 at 45 degrees takes 388.9 each way.
    <Fact>
    Public Sub RotatedBoxTakesItsBoundingBox()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し 幅=40 高さ=15 回転角度=45", "見出し")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim line = HeadingLine(dir)
        Assert.Equal({"388909", "388909"}, line.Split(ChrW(9)).Skip(2).Take(2))
    End Sub

    ' Pages after the section are kept, each run of pages with its count.
    <Fact>
    Public Sub PagesAfterTheSectionKeepTheirCount()
        Dim dir = Folder(Sample().Replace("</Document>", "<Page Section=""付録"" Master=""標準""/><Page Section=""奥付"" Master=""標準""/></Document>"),
                         "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し", "見出し")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim text = Script(dir)
        Assert.Contains("P" & vbTab & "2" & vbTab & """標準""" & vbTab & """付録""" & vbCrLf, text)
        Assert.Contains("P" & vbTab & "1" & vbTab & """標準""" & vbTab & """奥付""" & vbCrLf, text)
    End Sub

    ' An output that cannot be saved stops the run with 101.
    <Fact>
    Public Sub FailedSaveEndsWith101()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し", "見出し")
        Assert.Equal(101, Run(dir, Parameters(dir), "/o:" & Path.Combine(dir, "missing", "out.smd")))
        Assert.Contains("MC-Smart文書の別名保存エラー", File.ReadAllText(Path.Combine(dir, "log.txt"), Encoding.Unicode))
    End Sub

    ' The free-space search stacks cells down the page; a cell that no longer fits goes to a new
    ' page of the section.
    <Fact>
    Public Sub CellsFillThePageThenOverflow()
        Dim lines As New List(Of String)
        For i = 1 To 5
            lines.AddRange({"<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し", "見出し" & i})
        Next
        Dim dir = Folder(Sample(), lines.ToArray())
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim pages = Script(dir).Split({"# === Page Nombre "}, StringSplitOptions.None)
        Assert.Contains("A" & vbTab & "2" & vbTab & "1100005" & vbTab & "250000" & vbTab, pages(1))
        Assert.Contains("A" & vbTab & "5" & vbTab & "1100005" & vbTab & "1150000" & vbTab, pages(1))
        Assert.Contains("A" & vbTab & "8" & vbTab & "1100005" & vbTab & "250000" & vbTab, pages(2))
        Assert.Equal(3, File.ReadAllText(Path.Combine(dir, "out.smd")).Split({"<Page Section=""本文"""}, StringSplitOptions.None).Length - 1)
    End Sub

    ' Free placement (揃え other than 格子) searches each row from the left again: the cell fits
    ' beside the item of the second row that ends where the search of the first row stopped.
    <Fact>
    Public Sub FreePlacementSearchesEachRow()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1 積木方向=0 コマ位置=0,0 コマ幅=100 コマ高=30", "<""LBox"">BOX名=見出し", "a",
                         "<""LBox"">コマ名=A1 コマ位置=50,0 コマ幅=100 コマ高=30", "<""LBox"">BOX名=見出し", "b",
                         "<""LBox"">コマ名=A1 コマ位置=0,30 コマ幅=100 コマ高=30", "<""LBox"">BOX名=見出し", "c",
                         "<""LBox"">コマ名=B1 揃え=段組 コマ幅=40 コマ高=30", "<""LBox"">BOX名=本文", "d")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim pages = Script(dir).Split({"# === Page Nombre "}, StringSplitOptions.None)
        Assert.Contains("A" & vbTab & "11" & vbTab & "1199995" & vbTab & "600000" & vbTab, pages(1))
    End Sub

    ' チェーン先Box名 links two text boxes: the chain's boxes are numbered in chain order, the first
    ' area points to the next, and only the first takes the chained text file.
    <Fact>
    Public Sub ChainLinksBoxesInOrder()
        Dim dir = Folder(Sample(), "<""LBox"">コマ名=A1", "<""LBox"">BOX名=見出し チェーン先Box名=本文", "前半",
                         "<""LBox"">コマ名=B1", "<""LBox"">BOX名=本文", "後半")
        Assert.Equal(100, Run(dir, Parameters(dir)))
        Dim text = Script(dir)
        Assert.Contains("#-- エリア番号:3, Box S/N:4, Box名:本文, コマ名:B1", text)
        Assert.Contains(vbTab & "-1" & vbTab & "-1" & vbTab & "0" & vbTab & "3" & vbTab & "f" & vbTab & """" & dir & "/\WrkChain00000001.txt""", text)
        Assert.Contains(vbTab & "0" & vbTab & "2" & vbTab & "-1" & vbTab & "-1" & vbTab & "f" & vbTab & vbCrLf, text)
    End Sub
End Class

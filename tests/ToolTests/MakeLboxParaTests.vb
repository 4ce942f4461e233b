Imports System.Diagnostics
Imports System.Text

''' <summary>
''' Each instance gets its own temporary folder holding a fresh copy of the sample document, so
''' tests that edit the document or append to outputs start from the same input.
''' </summary>
Public Class MakeLboxParaTests
    Private ReadOnly dir As String = Gui.TempDir()
    Private ReadOnly doc As String

    Public Sub New()
        doc = Path.Combine(dir, "sample.smd")
        ' The sample document is taken from the stubs folder beside bin.
        File.Copy(Path.Combine(Gui.Bin, "..", "stubs", "sample.smd"), doc)
    End Sub

    ''' <summary>
    ''' The log file and the work folder (given with a trailing slash) are added after the caller's
    ''' arguments. With no arguments the program gets none at all. The exit code is read within 60
    ''' s, and Dispose kills the process if it has not ended.
    ''' </summary>
    Private Function Run(ParamArray args As String()) As Integer
        Dim all = args.Concat({"/l:" & Path.Combine(dir, "log.txt"), "/w:" & dir & "/"}).ToArray()
        Using g = New Gui("make_lbox_para.exe", If(args.Length = 0, args, all))
            Return g.ExitCode()
        End Using
    End Function

    Private Function Bxp(name As String) As String
        ' The parameter file is read as UTF-16, and CRLF is turned into LF so the assertions can
        ' use vbLf alone.
        Return File.ReadAllText(Path.Combine(dir, name), Encoding.Unicode).Replace(vbCrLf, vbLf)
    End Function

    ' Cells come from the frames with コマ名=; a box is put in the cell it overlaps; sizes are
    ' internal units (1 mm = 10000) in the document's unit, mm.
    <Fact>
    Public Sub WritesTheParameterFile()
        ' In these tests, 100 is the exit code of a successful run.
        Assert.Equal(100, Run("/i:" & doc))
        Dim text = Bxp("sample.bxp")
        Assert.Contains("[Source]" & vbLf & "BXP_Ver=2.200812251720" & vbLf & "ファイル=sample.smd" & vbLf, text)
        Assert.Contains("セクション名=本文" & vbLf, text)
        Assert.Contains("単位=mm" & vbLf, text)
        Assert.Contains("全頁開始位置横=15" & vbLf & "全頁開始位置縦=20" & vbLf, text)
        Assert.Contains("版面サイズ横=180" & vbLf & "版面サイズ縦=257" & vbLf, text)
        Assert.Contains("格子サイズ横=40" & vbLf & "格子サイズ縦=30" & vbLf, text)
        Assert.Contains("[KomaDef_1_1]" & vbLf & "コマ名=A1" & vbLf & "コマ幅=90" & vbLf & "コマ高=80" & vbLf, text)
        Assert.Contains("[BoxDef_1_1_2]" & vbLf & "BOX名=見出し" & vbLf, text)
        Assert.Contains("[BoxDef_1_1_3]" & vbLf & "BOX名=photo1" & vbLf & "FigID=3" & vbLf & "FigName=" & vbLf & "タイプ=画像" & vbLf &
                        "画像ファイル=""C:\images\photo1.jpg""" & vbLf & "相対位置横=5" & vbLf & "相対位置縦=25" & vbLf & "BOX幅=50" & vbLf & "BOX高=50" & vbLf & "形状種=矩形" & vbLf, text)
        Assert.Contains("[KomaDef_1_2]" & vbLf & "コマ名=B1" & vbLf, text)
        Assert.Contains("コマ名=$参考$格子基本サイズ" & vbLf, text)
        ' C1 belongs to the 付録 section, as the section test shows, so the default run, which
        ' writes 本文, leaves it out.
        Assert.DoesNotContain("C1", text)
        Assert.True(File.Exists(Path.Combine(dir, "WrkBoxPara.txt")))
    End Sub

    ' An unchanged document is skipped and the .bxp kept; /ne makes it again.
    <Fact>
    Public Sub SkipsAnUnchangedDocumentUnlessNe()
        Dim bxpFile = Path.Combine(dir, "sample.bxp")
        Assert.Equal(100, Run("/i:" & doc))
        ' The marker is written as UTF-16 so that Bxp reads it back; if it is still there after
        ' the next run, the file was not rewritten.
        File.AppendAllText(bxpFile, "MARK", Encoding.Unicode)
        Assert.Equal(100, Run("/i:" & doc))
        Assert.EndsWith("MARK", Bxp("sample.bxp"))
        Assert.Equal(100, Run("/i:" & doc, "/ne"))
        Assert.DoesNotContain("MARK", Bxp("sample.bxp"))
        ' A changed document is made again too.
        File.AppendAllText(bxpFile, "MARK", Encoding.Unicode)
        ' Adding a space changes the document, and that is enough for a plain run to rebuild the
        ' .bxp.
        File.AppendAllText(doc, " ")
        Assert.Equal(100, Run("/i:" & doc))
        Assert.DoesNotContain("MARK", Bxp("sample.bxp"))
    End Sub

    <Fact>
    Public Sub SectionOptionTakesOnlyThatSection()
        Assert.Equal(100, Run("/i:" & doc, "/s:付録", "/o:" & Path.Combine(dir, "s.bxp")))
        Dim text = Bxp("s.bxp")
        Assert.Contains("セクション名=付録" & vbLf, text)
        Assert.Contains("コマ名=C1" & vbLf, text)
        Assert.DoesNotContain("コマ名=A1", text)
    End Sub

    ' The setup file names the template and sets the start and the grid spacing.
    <Fact>
    Public Sub SetupFileGivesTemplateAndGrid()
        Dim ini = Path.Combine(dir, "setup.ini")
        ' StartPosX 100000 and StartPosY 50000 are 10 mm and 5 mm. SpaceW and SpaceH of 10000 are
        ' 1 mm each, and the expected grid of 41 by 31 is the sample's 40 by 30 plus that 1 mm.
        ' MaxLineID 3 gives three grid cells across.
        File.WriteAllText(ini, "Template=" & doc & vbCrLf & "DirectType=0" & vbCrLf & "StartPosX=100000" & vbCrLf & "StartPosY=50000" & vbCrLf &
                          "SpaceW=10000" & vbCrLf & "SpaceH=10000" & vbCrLf & "MaxLineID=3" & vbCrLf & "BaseNo=1" & vbCrLf, Gui.Sjis)
        Assert.Equal(100, Run("/c:" & ini, "/o:" & Path.Combine(dir, "c.bxp")))
        Dim text = Bxp("c.bxp")
        Assert.Contains("全頁開始位置横=10" & vbLf & "全頁開始位置縦=5" & vbLf, text)
        Assert.Contains("格子サイズ横=41" & vbLf & "格子サイズ縦=31" & vbLf & "格子数横=3" & vbLf, text)
    End Sub

    ' A rotated box is measured by the box bounding it: turned half round it stays where it was,
    ' and 80 x 15 at 135 degrees takes 67.2 each way.
    <Fact>
    Public Sub RotatedBoxIsMeasuredByItsBoundingBox()
        ' The rotation is added to the 見出し box, which has FigID 2.
        File.WriteAllText(doc, File.ReadAllText(doc).Replace("<FigID>2</FigID>", "<FigID>2</FigID><FigRotate>180</FigRotate>"))
        Assert.Equal(100, Run("/i:" & doc))
        Assert.Contains("[BoxDef_1_1_2]" & vbLf & "BOX名=見出し" & vbLf & "FigID=2" & vbLf & "FigName=" & vbLf & "タイプ=テキスト" & vbLf &
                        "相対位置横=5" & vbLf & "相対位置縦=5" & vbLf & "BOX幅=80" & vbLf & "BOX高=15" & vbLf, Bxp("sample.bxp"))
        File.WriteAllText(doc, File.ReadAllText(doc).Replace("<FigRotate>180<", "<FigRotate>135<"))
        Assert.Equal(100, Run("/i:" & doc, "/ne"))
        ' At 135 degrees the bounding width is 80·|cos 135°| + 15·|sin 135°| = 95 × 0.70711 ≈
        ' 67.175. The height is the same because the two factors are equal.
        Assert.Contains("BOX幅=67.175", Bxp("sample.bxp"))
        Assert.Contains("BOX高=67.175", Bxp("sample.bxp"))
    End Sub

    ' A work file or parameter file that cannot be written ends with 101.
    <Fact>
    Public Sub UnwritableFilesEndWith101()
        ' The arguments are built by hand because Run would pass the real folder as /w; here the
        ' work folder does not exist.
        Using g = New Gui("make_lbox_para.exe", "/i:" & doc, "/l:" & Path.Combine(dir, "log.txt"), "/w:" & Path.Combine(dir, "missing") & "/")
            Assert.Equal(101, g.ExitCode())
        End Using
        ' A failed run leaves no parameter file behind.
        Assert.False(File.Exists(Path.Combine(dir, "sample.bxp")))
        Assert.Equal(101, Run("/i:" & doc, "/o:" & Path.Combine(dir, "missing", "out.bxp")))
    End Sub

    <Fact>
    Public Sub NoArgumentsOrNoDocumentEndWith101()
        ' Run with no arguments starts the program with an empty command line.
        Assert.Equal(101, Run())
        Dim bad = Path.Combine(dir, "bad.smd")
        ' A file that is not a document ends with 101 and produces no .bxp.
        File.WriteAllText(bad, "no document")
        Assert.Equal(101, Run("/i:" & bad))
        Assert.False(File.Exists(Path.Combine(dir, "bad.bxp")))
    End Sub
End Class

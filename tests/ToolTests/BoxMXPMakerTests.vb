Imports System.Text

Public Class BoxMXPMakerTests
    ' 003 runs make_lbox_para on the document, writes the style sheet and hands it to MXP.exe.
    <Fact>
    Public Sub WritesTheStyleSheetAndHandsItOn()
        Dim dir = Gui.TempDir()
        Dim doc = Path.Combine(dir, "sample.smd")
        File.Copy(Path.Combine(Gui.Bin, "..", "stubs", "sample.smd"), doc)
        Using g = New Gui("BoxMXPMaker.exe", doc, "/l:" & Path.Combine(dir, "log.txt"), "/w:" & dir)
            Assert.Equal(100, g.ExitCode())
        End Using
        Assert.True(File.Exists(Path.Combine(dir, "sample.bxp")))
        Dim mss = File.ReadAllText(Path.Combine(dir, "sample.mss"), Encoding.Unicode)
        Assert.Contains("morisawa_style_sheet", mss)
        Assert.Contains("A1", mss)
        Assert.Contains("B1", mss)
        Dim handed = Path.Combine(Gui.Bin, "MXP.log")
        For i = 1 To 50
            If File.Exists(handed) AndAlso File.ReadAllText(handed).Contains(Path.Combine(dir, "sample.mss")) Then Exit For
            Threading.Thread.Sleep(200)
        Next
        Assert.Contains(Path.Combine(dir, "sample.mss"), File.ReadAllText(handed))
    End Sub
End Class

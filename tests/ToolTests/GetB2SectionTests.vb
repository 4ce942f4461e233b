''' <summary>
''' Drives the section-picker tool through its window with keys and clicks, then checks its exit
''' code and the settings file it saves. Each test instance gets its own temporary folder, and the
''' settings, helper script and list paths all live in it. Start writes the helper script before
''' launching, so a test must pass its helper body to Start. Saved reads the settings back in the
''' Shift-JIS encoding they were written in.
''' </summary>
Public Class GetB2SectionTests
    Const Exe = "GetB2SectionForB2ExStructText.exe"
    ''' <summary>
    ''' Every click below gives its point in a window this many pixels wide, and passes this width
    ''' along with it.
    ''' </summary>
    Const DesignWidth = 508
    Private ReadOnly dir As String = Gui.TempDir()

    Private ReadOnly Property Settings As String
        Get
            Return Path.Combine(dir, "set.dat")
        End Get
    End Property

    ' The settings file's lines, joined by LF whatever the line end.
    Private Function Saved() As String
        ' ReadAllLines drops CR and LF alike, and the appended LF gives the last line an ending
        ' too, so expected strings can be written with LF only.
        Return String.Join(vbLf, File.ReadAllLines(Settings, Gui.Sjis)) & vbLf
    End Function

    ''' <summary>
    ''' The default helper only exits, so it writes no list.
    ''' </summary>
    Private Function Start(Optional helperBody As String = "exit 0" & vbLf) As Gui
        Dim helper = Path.Combine(dir, "helper.sh")
        File.WriteAllText(helper, helperBody)
        Return New Gui(Exe, Settings, Path.Combine(dir, "doc.smd"), helper, Path.Combine(dir, "list.txt"))
    End Function

    <Fact>
    Public Sub OpensWithTheSavedSettingsAndEnterSavesThem()
        File.WriteAllText(Settings, "[SectionInfo]" & vbCrLf & "Section=第2部" & vbCrLf & "[CodeInfo]" & vbCrLf & "Code=Unicode" & vbCrLf &
                          "[TextInfo]" & vbCrLf & "Body=on" & vbCrLf & "Box=off" & vbCrLf & "Table=on" & vbCrLf & "Flowtable=off" & vbCrLf & "Sengumi=on" & vbCrLf, Gui.Sjis)
        Using g = Start()
            g.Key(g.Window("GetSection - [set.dat]"), "Return")
            Assert.Equal(0, g.ExitCode())
        End Using
        ' The saved file adds an IsComb=on line that the input did not have.
        Assert.Equal("[SectionInfo]" & vbLf & "Section=第2部" & vbLf & "[CodeInfo]" & vbLf & "Code=Unicode" & vbLf & "[TextInfo]" & vbLf &
                     "Body=on" & vbLf & "Box=off" & vbLf & "Table=on" & vbLf & "Flowtable=off" & vbLf & "Sengumi=on" & vbLf & "IsComb=on" & vbLf, Saved())
    End Sub

    <Fact>
    Public Sub WithoutSettingsTheDefaultsAreSaved()
        Using g = Start()
            g.Key(g.Window("GetSection"), "Return")
            Assert.Equal(0, g.ExitCode())
        End Using
        Assert.Equal("[SectionInfo]" & vbLf & "Section=全て" & vbLf & "[CodeInfo]" & vbLf & "Code=ANSI" & vbLf & "[TextInfo]" & vbLf &
                     "Body=off" & vbLf & "Box=off" & vbLf & "Table=off" & vbLf & "Flowtable=off" & vbLf & "Sengumi=off" & vbLf & "IsComb=on" & vbLf, Saved())
    End Sub

    <Fact>
    Public Sub EscapeAndCancelEndWithOneAndWriteNothing()
        Using g = Start()
            g.Key(g.Window("GetSection"), "Escape")
            Assert.Equal(1, g.ExitCode())
        End Using
        Using g = Start()
            ' The button at (458, 439) on the 508-wide window is キャンセル.
            g.Click(g.Window("GetSection"), 458, 439, DesignWidth) ' キャンセル
            Assert.Equal(1, g.ExitCode())
        End Using
        ' Neither Escape nor キャンセル creates the settings file.
        Assert.False(File.Exists(Settings))
    End Sub

    <Fact>
    Public Sub FewerArgumentsShowTheErrorAndEndWithOne()
        ' The tool is given one argument instead of four.
        Using g = New Gui(Exe, Settings)
            g.Key(g.Window("GetB2SectionForB2ExStructText"), "Return")
            Assert.Equal(1, g.ExitCode())
        End Using
    End Sub

    ' 取込 runs the helper through Wscript; the list's lines follow 全て, so a second Down picks the
    ' first. Returns the settings saved after picking it.
    Private Function ImportAndPickTheFirst(helperBody As String) As String
        Using g = Start(helperBody)
            Dim w = g.Window("GetSection")
            g.Click(w, 436, 90, DesignWidth) ' 取込
            g.Click(w, 202, 91, DesignWidth) ' セクション
            g.Key(w, "Down")
            g.Key(w, "Down")
            g.Key(w, "Return")
            Assert.Equal(0, g.ExitCode())
        End Using
        Return Saved()
    End Function

    <Fact>
    Public Sub ImportFillsTheSectionList()
        ' The helper writes two CRLF-ended names, converted to cp932, into the file it gets as its
        ' second argument.
        Assert.Contains("Section=序章" & vbLf, ImportAndPickTheFirst("printf '序章\r\n本編\r\n' | iconv -f utf-8 -t cp932 > ""$2""" & vbLf))
    End Sub

    <Fact>
    Public Sub ImportOfAnEmptyListLeavesAllSections()
        ' The helper truncates the list to empty, so 全て stays the saved section.
        Assert.Contains("Section=全て" & vbLf, ImportAndPickTheFirst(": > ""$2""" & vbLf))
    End Sub
End Class

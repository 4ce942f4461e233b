' Starts a program of bin/ under Mono as a user would, finds its window and drives it with xdotool.
Imports System.Diagnostics
Imports System.Text
Imports System.Threading

Public NotInheritable Class Gui
    Implements IDisposable

    Public Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly Sjis As Encoding = Encoding.GetEncoding(932)
    Private ReadOnly process As Process

    Public Sub New(exe As String, ParamArray args As String())
        Dim psi As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(Bin, exe)}.Concat(args).Select(Function(a) "'" & a & "'"))) With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        process = Process.Start(psi)
    End Sub

    Public Shared Function Tool(args As String) As String
        Dim p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim output = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output.Trim()
    End Function

    ' The first visible window whose name holds the text, waiting up to 20 s.
    Public Function Window(name As String) As String
        For i = 1 To 100
            Dim id = Tool("search --onlyvisible --name .").Split(ChrW(10)).FirstOrDefault(Function(w) w <> "" AndAlso Tool("getwindowname " & w).Contains(name))
            If id IsNot Nothing Then
                Thread.Sleep(1500)
                Return id
            End If
            Thread.Sleep(200)
        Next
        Throw New TimeoutException("no window " & name)
    End Function

    Public Sub Key(window As String, keyName As String)
        Tool("key --window " & window & " " & keyName)
        Thread.Sleep(300)
    End Sub

    ' Clicks at a point given in the form's design units, scaled to the window as shown.
    Public Sub Click(window As String, x As Integer, y As Integer, designWidth As Integer)
        Dim geometry = Tool("getwindowgeometry " & window)
        Dim width = Integer.Parse(geometry.Split({"Geometry: "}, StringSplitOptions.None)(1).Split("x"c)(0))
        Dim scale = width / designWidth
        Tool("mousemove --window " & window & " " & CInt(Int(x * scale)) & " " & CInt(Int(y * scale)) & " click 1")
        Thread.Sleep(700)
    End Sub

    Public Function ExitCode() As Integer
        If Not process.WaitForExit(60000) Then Throw New TimeoutException("the program did not end")
        Return process.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not process.HasExited Then process.Kill()
    End Sub

    ' A copy of bin/ in a new folder of the given name, as if the tools were installed there.
    Public Shared Function InstalledIn(name As String) As String
        Dim dir = Path.Combine(TempDir(), name)
        Directory.CreateDirectory(dir)
        For Each f In Directory.GetFiles(Bin)
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        Return dir
    End Function

    Public Shared Function TempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "tooltest-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Class

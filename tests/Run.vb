Imports System.Diagnostics

' The programs share one display and its keyboard: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts a program through start.sh, as the README does, in folders of its own, and answers its
''' windows with xdotool as a user would.
''' </summary>
Public Class Run
    Public Shared ReadOnly Root As String = FindRoot()

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "apitest-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AppData As String = Path.Combine(Folder, "appdata")
    Public ReadOnly Temp As String = Path.Combine(Folder, "temp")
    Public ReadOnly Home As String = Path.Combine(Folder, "home")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(AppData, "drarotix"))
        Directory.CreateDirectory(Temp)
        Directory.CreateDirectory(Home)
    End Sub

    ''' <summary>
    ''' The path as a Windows program takes it, with backslashes.
    ''' </summary>
    Public Shared Function Win(unixPath As String) As String
        Return unixPath.Replace("/", "\")
    End Function

    Public Function Write(name As String, ParamArray lines As String()) As String
        Dim file As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>
    ''' Starts the program on these arguments, each passed whole.
    ''' </summary>
    Public Function Launch(program As String, ParamArray args As String()) As Process
        Dim commandLine As String = String.Join(" ", args.Select(Function(a) "'" & a & "'"))
        Dim psi As New ProcessStartInfo("bash", $"'{Path.Combine(Root, "start.sh")}' {program} {commandLine}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("appdata") = AppData
        psi.EnvironmentVariables("TEMP") = Temp
        psi.EnvironmentVariables("HOME") = Home
        Dim p = Process.Start(psi)
        p.StandardOutput.ReadToEndAsync()
        p.StandardError.ReadToEndAsync()
        Return p
    End Function

    ''' <summary>
    ''' Waits for the program to end by itself, within a minute, and returns its exit code.
    ''' </summary>
    Public Shared Function Ends(p As Process) As Integer
        If Not p.WaitForExit(60000) Then
            p.Kill()
            Assert.Fail("the program did not end by itself")
        End If
        Return p.ExitCode
    End Function

    Public Function Start(program As String, ParamArray args As String()) As Integer
        Return Ends(Launch(program, args))
    End Function

    ''' <summary>
    ''' Waits for a window whose title matches the pattern, types the keys into it, and gives it
    ''' ten seconds to close, so that the next box of the same title is not taken for it.
    ''' </summary>
    Public Shared Sub Keys(title As String, ParamArray keys As String())
        Dim window As String = WaitWindow(title)
        Xdotool($"key --delay 100 {String.Join(" ", keys)}")
        For i = 1 To 50
            If Not Visible(title).Contains(window) Then Exit For
            Threading.Thread.Sleep(200)
        Next
    End Sub

    ''' <summary>
    ''' Waits for a window whose title matches the pattern and clicks it at x, y of the window.
    ''' </summary>
    Public Shared Sub Click(title As String, x As Integer, y As Integer)
        Xdotool($"mousemove --window {WaitWindow(title)} {x} {y} click 1")
    End Sub

    Public Shared Sub Type(title As String, text As String)
        WaitWindow(title)
        Xdotool($"type --delay 20 '{text}'")
    End Sub

    ''' <summary>
    ''' Waits up to a minute for the window; the pointer goes over it: with no window manager, the
    ''' keyboard follows it. A search that meets a window closing meanwhile fails, and is asked again.
    ''' </summary>
    Private Shared Function WaitWindow(title As String) As String
        Dim deadline = Now.AddMinutes(1)
        Dim found As String() = {}
        While found.Length = 0 AndAlso Now < deadline
            Threading.Thread.Sleep(300)
            found = Visible(title)
        End While
        Assert.True(found.Length > 0, "no window " & title)
        Dim window As String = found.Last()
        Threading.Thread.Sleep(700)
        Xdotool($"mousemove --window {window} 20 20")
        Return window
    End Function

    ''' <summary>
    ''' The visible windows whose title matches the pattern; none when the search fails.
    ''' </summary>
    Private Shared Function Visible(title As String) As String()
        Dim found As String = Xdotool($"search --onlyvisible --name '{title}'", False)
        Return If(found, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' What xdotool printed; when it fails, a failed test, or Nothing where that may happen.
    ''' </summary>
    Private Shared Function Xdotool(arguments As String, Optional required As Boolean = True) As String
        Dim psi As New ProcessStartInfo("timeout", "30 xdotool " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            p.StandardError.ReadToEndAsync()
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode = 0 Then Return output
            Assert.False(required, "xdotool " & arguments)
            Return Nothing
        End Using
    End Function

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not IO.File.Exists(Path.Combine(dir, "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Return dir
    End Function
End Class

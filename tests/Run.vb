Imports System.Diagnostics

''' <summary>
''' Starts a program through start.sh, as the README does, in folders of its own.
''' </summary>
Public Class Run
    Public Shared ReadOnly Root As String = FindRoot()

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "apitest-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly AppData As String = Path.Combine(Folder, "appdata")
    Public ReadOnly Temp As String = Path.Combine(Folder, "temp")
    Public ReadOnly Home As String = Path.Combine(Folder, "home")

    Public Sub New()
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
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>
    ''' Runs the program on these arguments, each passed whole, and returns its exit code; fails
    ''' when it does not end by itself within a minute.
    ''' </summary>
    Public Function Start(program As String, ParamArray args As String()) As Integer
        Const seconds As Integer = 60
        Dim commandLine As String = String.Join(" ", args.Select(Function(a) "'" & a & "'"))
        Dim psi As New ProcessStartInfo("bash", $"'{Path.Combine(Root, "start.sh")}' {program} {commandLine}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.EnvironmentVariables("appdata") = AppData
        psi.EnvironmentVariables("TEMP") = Temp
        psi.EnvironmentVariables("HOME") = Home
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEndAsync()
            Dim errors = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(seconds * 1000) Then
                p.Kill()
                Assert.Fail($"{program} {commandLine} did not end within {seconds}s")
            End If
            Return p.ExitCode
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

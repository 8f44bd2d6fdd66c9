Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports Xunit

'Runs the built program as its user does; the user data lives under HKEY_CURRENT_USER (Mono's registry).
Public Class ProgramTests
    Implements IDisposable

    ''' <summary>
    ''' The constructor and Dispose both delete this key, and xUnit makes a new instance for each
    ''' test, so every test starts and ends with no user data. False keeps a missing key from
    ''' throwing.
    ''' </summary>
    Private Const SubKey As String = "Software\Galtario\gsqlcmd\2.0"
    Private ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree(SubKey, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree(SubKey, False)
    End Sub

    Private Function Run(arguments As String, Optional proxyPort As Integer = 0) As Tuple(Of Integer, String)
        ' The temp folder is the working directory; ImportsRegFile writes its .reg file there and
        ' passes only the file name.
        Dim info As New ProcessStartInfo(Path.Combine(Folder, "RegisterProductCmd.exe"), arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetTempPath()}
        ' Folder goes first on PATH, so a program started by name is found in the build output
        ' before anywhere else.
        info.EnvironmentVariables("PATH") = Folder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH")
        ' RunWithServer passes the stub server's port here.
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & proxyPort
        Using program As Process = Process.Start(info)
            ' Output is read to its end before waiting, so a full pipe cannot stall the child.
            Dim output As String = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
            Return Tuple.Create(program.ExitCode, output)
        End Using
    End Function

    'Runs the program against the registration server's stand-in; returns the program's result and what the server printed.
    Private Function RunWithServer(arguments As String) As Tuple(Of Integer, String, String)
        ' Binding to port 0 lets the system pick a free port, which is released again so the
        ' server can take it.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim info As New ProcessStartInfo(Path.Combine(Folder, "RegServer.exe"), port.ToString()) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using server As Process = Process.Start(info)
            ' The server prints its first line once it is listening, so reading that line keeps
            ' the program from posting before the server is up.
            server.StandardOutput.ReadLine()
            Dim result = Run(arguments, port)
            ' The server never stops by itself; after it is killed, the rest of its output holds
            ' every request it printed.
            server.Kill()
            Return Tuple.Create(result.Item1, result.Item2, server.StandardOutput.ReadToEnd())
        End Using
    End Function

    ''' <summary>
    ''' Writes six strings of the form "Test &lt;name&gt;" and a DWORD Role of 7, and leaves State,
    ''' Licensee and Subscribe unset; Flush writes the key out before another process reads it.
    ''' </summary>
    Private Shared Sub SetUserData()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SubKey)
            For Each name In {"ProductCode", "FirstName", "LastName", "Email", "Company", "Country"}
                key.SetValue(name, "Test " & name)
            Next
            key.SetValue("Role", 7, RegistryValueKind.DWord)
            key.Flush()
        End Using
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("help")>
    Public Sub ShowsUsageWithVersion(arguments As String)
        Dim result = Run(arguments)
        Assert.Equal(1, result.Item1)
        Assert.Contains("RegisterProductCmd 1.0", result.Item2)
        Assert.Contains("/regfile=<file>", result.Item2)
    End Sub

    <Theory>
    <InlineData("gsqlcmd /foo", "Unknown option: /foo")>
    <InlineData("gsqlcmd extra", "Parameter 3 is not allowed: extra")>
    <InlineData("bogus", "Unknown mode: bogus")>
    Public Sub RefusesWrongArguments(arguments As String, message As String)
        Dim result = Run(arguments)
        Assert.Equal(2, result.Item1)
        Assert.Contains(message, result.Item2)
    End Sub

    <Fact>
    Public Sub AsksForUserData()
        Dim result = Run("gsqlcmd")
        Assert.Equal(5, result.Item1)
        Assert.Contains("Add user's data to Windows Registry", result.Item2)
    End Sub

    <Fact>
    Public Sub PostsRegistrationDataAndReportsRefusal()
        SetUserData()
        Dim result = RunWithServer("gsqlcmd")
        ' Only the low eight bits of the exit code reach this process, so 403 arrives as 403 - 256
        ' = 147.
        Assert.Equal(403 Mod 256, result.Item1)
        Assert.Equal("403", result.Item2.Trim())
        Assert.Contains("POST http://registration.example", result.Item3)
        ' The pattern is four groups of five digits, then a group of three.
        Assert.Matches("code=\d{5}-\d{5}-\d{5}-\d{5}-\d{3}", result.Item3)
        Assert.Contains("firstname=Test FirstName", result.Item3)
        Assert.Contains("role=7", result.Item3)
        Assert.Null(Registry.GetValue(Registry.CurrentUser.Name & "\" & SubKey, "RegistrationCode", Nothing))
    End Sub

    <Fact>
    Public Sub NoAnswerReachesMainHandler()
        SetUserData()
        ' No stub server listens behind proxy port 1, so no HTTP answer comes back, and the
        ' program is expected to exit with 3 and still print something.
        Dim result = Run("gsqlcmd", 1)
        Assert.Equal(3, result.Item1)
        Assert.NotEqual("", result.Item2.Trim())
    End Sub

    <Fact>
    Public Sub ImportsRegFile()
        Dim regFile As String = Path.Combine(Path.GetTempPath(), "gsqlcmd-user.reg")
        ' The file is written as UTF-16 with a byte order mark, the encoding the export writes.
        ' The company name holds escaped quotes, and Subscribe is hex a.
        File.WriteAllText(regFile, "Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf & "[HKEY_CURRENT_USER\" & SubKey & "]" & vbCrLf &
            """ProductCode""=""TEST-CODE""" & vbCrLf & """FirstName""=""Jane""" & vbCrLf & """LastName""=""Doe""" & vbCrLf &
            """Email""=""jane@example.com""" & vbCrLf & """Company""=""Doe \""Q\"" Ltd""" & vbCrLf & """Country""=""US""" & vbCrLf &
            """Subscribe""=dword:0000000a" & vbCrLf, Text.Encoding.Unicode)
        Dim result = RunWithServer("gsqlcmd /regfile=gsqlcmd-user.reg")
        File.Delete(regFile)
        Assert.Equal("403", result.Item2.Trim())
        ' The unescaped quotes here and the decimal 10 from hex a show that both value kinds were
        ' read.
        Assert.Contains("company=Doe ""Q"" Ltd", result.Item3)
        Assert.Contains("subscribe=10", result.Item3)
        Assert.Equal("jane@example.com", Registry.GetValue(Registry.CurrentUser.Name & "\" & SubKey, "Email", Nothing))
    End Sub
End Class

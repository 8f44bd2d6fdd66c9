Imports RegisterProductCmd.Galtario.Helpers
Imports System.Net
Imports System.Text

Class RegisterProductCmd
    ''' <summary>
    ''' Percent-encodes a form value. Empty input becomes Nothing, which AppendFormat writes as
    ''' nothing, for example "state=&amp;".
    ''' </summary>
    Private Shared Function CodeForMail(value As String) As String
        If String.IsNullOrEmpty(value) Then Return Nothing
        Return Uri.EscapeDataString(value)
    End Function

    ''' <summary>
    ''' Joins key=value pairs with '&amp;' in a fixed order. Role and subscribe are written in their
    ''' default string form without escaping.
    ''' </summary>
    Private Shared Function PackRegData(version As String, registrationCode As String) As String
        Dim sb As StringBuilder = New StringBuilder()
        sb.AppendFormat("version={0}&", CodeForMail(version))
        sb.AppendFormat("code={0}&", CodeForMail(registrationCode))
        sb.AppendFormat("firstname={0}&", CodeForMail(DbRegRegistry.FirstName))
        sb.AppendFormat("lastname={0}&", CodeForMail(DbRegRegistry.LastName))
        sb.AppendFormat("email={0}&", CodeForMail(DbRegRegistry.Email))
        sb.AppendFormat("role={0}&", DbRegRegistry.Role)
        sb.AppendFormat("company={0}&", CodeForMail(DbRegRegistry.Company))
        sb.AppendFormat("country={0}&", CodeForMail(DbRegRegistry.Country))
        sb.AppendFormat("state={0}&", CodeForMail(DbRegRegistry.State))
        sb.AppendFormat("language={0}&", CodeForMail(Globalization.CultureInfo.CurrentCulture.Name))
        sb.AppendFormat("subscribe={0}", DbRegRegistry.Subscribe)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Runs only on 64-bit Windows. It exports the machine registration key to "&lt;family&gt;.reg"
    ''' beside the assembly with the default reg tool. It then imports that file with the tool of
    ''' the other bitness (32-bit when this process is 64-bit, otherwise 64-bit), so the data also
    ''' reaches the other registry view.
    ''' </summary>
    Private Shared Sub CopyAllUsersReg(productFamilyName As String, ByRef message As String)
        If Not Environment.Is64BitOperatingSystem Then
            Return
        End If

        Dim assemblyDir As String = InstallerHelper.GetAssemblyDirectory()
        Dim filename As String = IO.Path.Combine(assemblyDir, productFamilyName & ".reg")
        ' /y lets the export overwrite a file left by an earlier run.
        Dim args As String = "export """ & DbRegRegistry.MachineKeyName & """ " & """" & filename & """ /y"
        Dim regExe As String = InstallerHelper.GetReg()
        ' A failed export skips the import, and message keeps whatever ExecuteProcess reported.
        If (Not InstallerHelper.ExecuteProcess(regExe, args, assemblyDir, message)) Then
            Return
        End If

        If Environment.Is64BitProcess Then
            regExe = InstallerHelper.GetReg32()
        Else
            regExe = InstallerHelper.GetReg64()
        End If
        args = "import """ & filename & """"
        Call InstallerHelper.ExecuteProcess(regExe, args, assemblyDir, message)
    End Sub

    ''' <summary>
    ''' Imports a user-supplied .reg file before the required values are checked, so that file can
    ''' provide them. A missing file is skipped silently and a failed import is ignored.
    ''' </summary>
    Private Shared Sub AddRegFileData(fileName As String)
        If Not IO.File.Exists(fileName) Then
            Return
        End If
        Dim assemblyDir As String = InstallerHelper.GetAssemblyDirectory()
        Dim args As String = "import """ & IO.Path.GetFullPath(fileName) & """"
        Dim regExe As String = InstallerHelper.GetReg()
        Dim message As String = Nothing
        If (Not InstallerHelper.ExecuteProcess(regExe, args, assemblyDir, message)) Then
            Return
        End If
    End Sub

    ''' <summary>
    ''' Order of steps: pick the product by mode, optionally import a .reg file, require six
    ''' registry values, require admin rights for all-users mode, build the registration code, post
    ''' it with the user data, then store both codes. Exit codes are 4 for an unknown mode, 5 for
    ''' missing data, 6 for missing rights, or the HTTP status number when it isn't OK.
    ''' </summary>
    Friend Shared Sub ExecuteCommand(parameters As CommandLineParameters)
        Dim productFamilyName As String = ""

        Dim code As String
        Dim url As Uri
        Dim postData As String
        Dim act As String
        Dim status As HttpStatusCode
        Dim productVersion As String = ""
        ' ProductAndVersion is assigned here, before any other DbRegRegistry member is read in
        ' this method.
        Select Case parameters.Mode
            Case CommandLineParameters.Modes.SaveToDB
                DbRegRegistry.ProductAndVersion = "SaveToDB\3.0"
                productFamilyName = "SaveToDB"
                productVersion = DbRegRegistry.GetAssemblyVersion("savetodb.dll")
            Case CommandLineParameters.Modes.RealTimeToDB
                DbRegRegistry.ProductAndVersion = "RealTimeToDB\2.0"
                productFamilyName = "RealTimeToDB"
                productVersion = DbRegRegistry.GetAssemblyVersion("realtimetodb.exe")
            Case CommandLineParameters.Modes.RealTimeToExcel
                DbRegRegistry.ProductAndVersion = "RealTimeToExcel\2.0"
                productFamilyName = "RealTimeToExcel"
                productVersion = DbRegRegistry.GetAssemblyVersion("realtimetoexcel.dll")
            Case CommandLineParameters.Modes.gwebcmd
                DbRegRegistry.ProductAndVersion = "gwebcmd\2.0"
                productFamilyName = "gwebcmd"
                productVersion = DbRegRegistry.GetAssemblyVersion("gwebcmd.exe")
            Case CommandLineParameters.Modes.gsqlcmd
                DbRegRegistry.ProductAndVersion = "gsqlcmd\2.0"
                productFamilyName = "gsqlcmd"
                productVersion = DbRegRegistry.GetAssemblyVersion("gsqlcmd.exe")
            Case Else
                Console.WriteLine(My.Resources.UnknownMode, parameters.Mode.ToString())
                Environment.ExitCode = 4
                Return
        End Select

        If Not String.IsNullOrEmpty(parameters.RegFileName) Then
            AddRegFileData(parameters.RegFileName)
        End If

        ' Licensee isn't in this list, so it may be empty. RCode then uses a check byte of 0 for
        ' it.
        For Each s In {DbRegRegistry.ProductCode, DbRegRegistry.FirstName, DbRegRegistry.LastName, DbRegRegistry.Email, DbRegRegistry.Company, DbRegRegistry.Country}
            If String.IsNullOrEmpty(s) Then
                Environment.ExitCode = 5
                Console.WriteLine("Add user's data to Windows Registry")
                Return
            End If
        Next
        If parameters.AllUsers AndAlso Not AdminHelper.IsRunAsAdmin Then
            Environment.ExitCode = 6
            Console.WriteLine("Run the app with administrator rights to register the product for all users")
            Return
        End If

        ' The code includes this machine's processor, system and network checks, so it belongs to
        ' this machine.
        code = RCode.Code(DbRegRegistry.ProductCode, DbRegRegistry.Licensee)
        'posting the registration code
        act = Nothing
        url = New Uri("http://registration.example/reg/reg.php")
        postData = PackRegData(productVersion, code)
        status = NetHelper.Download(url, postData, act)
        ' Any status other than OK, such as 404, becomes the exit code and is printed, and nothing
        ' is saved.
        If status <> HttpStatusCode.OK Then
            Environment.ExitCode = CInt(status)
            Console.WriteLine(CInt(status))
            Return
        End If
        ' Codes are stored only after a successful post.
        DbRegRegistry.RegistrationCode = code
        DbRegRegistry.ActivationCode = act
        ' All-users handling runs after the codes are saved. Messages from the reg tools are
        ' printed but never change the exit code.
        If parameters.AllUsers Then
            DbRegRegistry.SetAllUsers()
            Dim message As String = Nothing
            CopyAllUsersReg(productFamilyName, message)
            If Not String.IsNullOrEmpty(message) Then
                Console.WriteLine(message)
            End If
        End If
    End Sub

    Private Shared Sub ShowShortHelp()
        Dim version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Console.WriteLine(My.Resources.Help, String.Format(Globalization.CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor))
    End Sub

    ''' <summary>
    ''' Reports every count error, extra parameter and unknown option with exit code 2 before
    ''' returning. It then shows help with exit code 1 when only one argument is present, which is
    ''' the program path GetCommandLineArgs puts first, or when Help mode is chosen.
    ''' </summary>
    Private Shared Function CanContinue(parameters As CommandLineParameters) As Boolean

        If (parameters.Count < parameters.MinParamCount()) Then
            Console.WriteLine(My.Resources.NotEnoughParameters)
            Environment.ExitCode = 2
        ElseIf parameters.MaxParamCount() > 0 Then
            ' Each surplus parameter is reported with its 1-based position.
            For i As Integer = parameters.MaxParamCount() + 1 To parameters.Count
                Console.WriteLine(My.Resources.ParameterIsNotAllowed, i, parameters(i - 1))
                Environment.ExitCode = 2
            Next
        End If
        For Each s In parameters.UnknownOptions
            Console.WriteLine(My.Resources.UnknownOption, s)
            Environment.ExitCode = 2
        Next
        ' Relies on ExitCode still being 0 at start, so any error set above stops here.
        If Environment.ExitCode <> 0 Then
            Return False
        End If

        If parameters.Count = 1 Then
            ShowShortHelp()
            Environment.ExitCode = 1
            Return False
        End If

        If parameters.Mode = CommandLineParameters.Modes.Help Then
            ShowShortHelp()
            Environment.ExitCode = 1
            Return False
        End If

        If parameters.Mode = CommandLineParameters.Modes.Unknown Then
            ' parameters(1) is the mode word, because index 0 holds the program path.
            Console.WriteLine(My.Resources.UnknownMode, parameters(1))
            Environment.ExitCode = 2
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Any exception becomes exit code 3 and prints its message. Under a debugger the console waits
    ''' for Enter so the output stays visible.
    ''' </summary>
    Shared Sub Main()
        Try
            Dim parameters As CommandLineParameters
            Try
                Dim args As String() = Environment.GetCommandLineArgs()
                parameters = New CommandLineParameters(args)
                If Not CanContinue(parameters) Then
                    Return
                End If
                ExecuteCommand(parameters)
            Catch e As Exception
                Environment.ExitCode = 3
                Console.WriteLine(e.Message)
            End Try
        Finally
            If Debugger.IsAttached Then
                Console.ReadLine()
            End If
        End Try
    End Sub
End Class

Imports System.Net
Imports System.Security.Principal
Imports Microsoft.Win32

Namespace Galtario.Helpers
    ''' <summary>
    ''' Reads and writes the user's registration values through full paths under
    ''' HKEY_CURRENT_USER\Software\Galtario\&lt;ProductAndVersion&gt;. ProductAndVersion has to be
    ''' assigned before any other member is used, because every path is built from it: for example,
    ''' "gsqlcmd\2.0" gives Software\Galtario\gsqlcmd\2.0.
    ''' </summary>
    Friend NotInheritable Class DbRegRegistry
        Private Sub New()
        End Sub

        Friend Shared Property ProductAndVersion As String

        Private Shared ReadOnly Property SubKeyName() As String
            Get
                Return "Software\Galtario\" & ProductAndVersion
            End Get
        End Property

        Private Shared ReadOnly Property KeyName() As String
            Get
                Return Registry.CurrentUser.Name & "\" & SubKeyName
            End Get
        End Property

        Friend Shared ReadOnly Property MachineKeyName() As String
            Get
                Return Registry.LocalMachine.Name & "\" & SubKeyName
            End Get
        End Property

        Friend Shared ReadOnly Property ProductCode() As String
            Get
                ' Nothing comes back both when the key is absent and when the value is absent;
                ' CStr would turn a DWORD value into its decimal text.
                Return CStr(Registry.GetValue(KeyName, "ProductCode", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property FirstName() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "FirstName", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property LastName() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "LastName", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property Email() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "Email", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property Company() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "Company", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property Country() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "Country", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property State() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "State", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property Licensee() As String
            Get
                Return CStr(Registry.GetValue(KeyName, "Licensee", Nothing))
            End Get
        End Property

        Friend Shared ReadOnly Property Role() As Integer
            Get
                ' Gives 0 whether the key or the value is missing; a string value that is not a
                ' number makes CInt throw InvalidCastException.
                Return CInt(Registry.GetValue(KeyName, "Role", 0))
            End Get
        End Property

        Friend Shared ReadOnly Property Subscribe() As Integer
            Get
                Return CInt(Registry.GetValue(KeyName, "Subscribe", 0))
            End Get
        End Property

        Friend Shared WriteOnly Property RegistrationCode() As String
            Set(value As String)
                ' SetValue creates the key when it is absent and stores the string as a REG_SZ
                ' value.
                Registry.SetValue(KeyName, "RegistrationCode", value)
            End Set
        End Property

        Friend Shared WriteOnly Property ActivationCode() As String
            Set(value As String)
                Registry.SetValue(KeyName, "ActivationCode", value)
            End Set
        End Property

        Friend Shared Sub SetAllUsers()
            ' The user key must exist, because OpenSubKey returns Nothing for a missing key;
            ' CreateSubKey opens the machine key, or creates it, with write access.
            Using userKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SubKeyName), machineKey As RegistryKey = Registry.LocalMachine.CreateSubKey(SubKeyName)
                ' Each value is copied with its own kind, but subkeys are not copied; machine
                ' values whose names are not in the user key stay as they are.
                For Each name As String In userKey.GetValueNames()
                    machineKey.SetValue(name, userKey.GetValue(name), userKey.GetValueKind(name))
                Next
            End Using
        End Sub

        Friend Shared Function GetAssemblyVersion(fileName As String) As String
            ' The file is looked for beside the running assembly, not in the working directory; a
            ' missing file gives an empty string.
            Dim path As String = IO.Path.Combine(InstallerHelper.GetAssemblyDirectory(), fileName)
            If Not IO.File.Exists(path) Then Return ""
            Return Reflection.AssemblyName.GetAssemblyName(path).Version.ToString()
        End Function
    End Class

    Friend NotInheritable Class InstallerHelper
        Private Sub New()
        End Sub

        Friend Shared Function GetAssemblyDirectory() As String
            Return IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        End Function

        Friend Shared Function GetReg() As String
            Return IO.Path.Combine(Environment.SystemDirectory, "reg.exe")
        End Function

        ''' <summary>
        ''' On 64-bit Windows, SysWOW64 holds the 32-bit reg.exe.
        ''' </summary>
        Friend Shared Function GetReg32() As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "SysWOW64", "reg.exe")
        End Function

        ''' <summary>
        ''' Sysnative is an alias that only a 32-bit process on 64-bit Windows sees; it reaches the
        ''' 64-bit System32 past file system redirection.
        ''' </summary>
        Friend Shared Function GetReg64() As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Sysnative", "reg.exe")
        End Function

        ''' <summary>
        ''' Returns True only for exit code 0 and leaves message untouched in that case. Otherwise
        ''' message holds the child's error output, or the Win32Exception text when the file cannot
        ''' be started.
        ''' </summary>
        Friend Shared Function ExecuteProcess(fileName As String, arguments As String, workingDirectory As String, ByRef message As String) As Boolean
            Dim info As New ProcessStartInfo(fileName, arguments) With {
                .WorkingDirectory = workingDirectory, .UseShellExecute = False, .RedirectStandardError = True, .CreateNoWindow = True}
            Try
                Using process As Process = Diagnostics.Process.Start(info)
                    ' Reading the error stream to its end before waiting stops the child from
                    ' blocking on a full pipe while this process waits for it to exit.
                    Dim errors As String = process.StandardError.ReadToEnd()
                    process.WaitForExit()
                    If process.ExitCode = 0 Then Return True
                    message = errors
                End Using
            Catch e As ComponentModel.Win32Exception
                message = e.Message
            End Try
            Return False
        End Function
    End Class

    Friend NotInheritable Class AdminHelper
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property IsRunAsAdmin() As Boolean
            Get
                ' Under UAC, an unelevated process of an administrator holds the Administrators
                ' group only for deny checks, so this is False until the process is elevated.
                Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
            End Get
        End Property
    End Class

    Friend NotInheritable Class NetHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Posts data unchanged as a UTF-8 form body. It returns the status code and sets response
        ''' to the body, for error statuses as well, because a WebException that carries an HTTP
        ''' response is turned back into that response. A failure with no response at all, such as a
        ''' refused connection, is not caught and reaches the caller.
        ''' </summary>
        Friend Shared Function Download(url As Uri, data As String, ByRef response As String) As HttpStatusCode
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(data)
            ' Opening the request stream lies outside the Try, so any exception raised here goes
            ' straight to the caller.
            Using stream As IO.Stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
            Dim answer As HttpWebResponse
            Try
                answer = CType(request.GetResponse(), HttpWebResponse)
            Catch e As WebException When TypeOf e.Response Is HttpWebResponse
                answer = CType(e.Response, HttpWebResponse)
            End Try
            Using answer
                Using reader As New IO.StreamReader(answer.GetResponseStream())
                    response = reader.ReadToEnd()
                End Using
                Return answer.StatusCode
            End Using
        End Function
    End Class
End Namespace

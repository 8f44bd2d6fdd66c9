' Stand-in for Windows' reg.exe: "import <file>" and "export <key> <file> /y" on Mono's registry.
Imports Microsoft.Win32

Module Reg
    Function Main(args As String()) As Integer
        Try
            If args.Length = 2 AndAlso args(0) = "import" Then
                Import(args(1))
            ElseIf args.Length = 4 AndAlso args(0) = "export" AndAlso args(3) = "/y" Then
                Export(args(1), args(2))
            Else
                Throw New ArgumentException("Usage: reg import <file> | reg export <key> <file> /y")
            End If
            Return 0
        Catch e As Exception
            Console.Error.WriteLine(e.Message)
            Return 1
        End Try
    End Function

    Private Sub Import(fileName As String)
        Dim lines As String() = IO.File.ReadAllLines(fileName)
        If lines.Length = 0 OrElse lines(0) <> "Windows Registry Editor Version 5.00" Then
            Throw New FormatException(fileName & " is not a registry file")
        End If
        Dim key As String = Nothing
        For Each line As String In lines.Skip(1).Select(Function(l) l.Trim())
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                key = line.Substring(1, line.Length - 2)
            ElseIf line.StartsWith("""") AndAlso key IsNot Nothing Then
                Dim at As Integer = line.IndexOf("""=")
                Dim name As String = line.Substring(1, at - 1)
                Dim value As String = line.Substring(at + 2)
                If value.StartsWith("dword:") Then
                    Registry.SetValue(key, name, Convert.ToInt32(value.Substring(6), 16), RegistryValueKind.DWord)
                ElseIf value.Length > 1 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then
                    Registry.SetValue(key, name, value.Substring(1, value.Length - 2).Replace("\""", """").Replace("\\", "\"))
                Else
                    ' Only dword and quoted string values are read; other value forms such as hex:
                    ' make this stub fail, while reg.exe imports them.
                    Throw New FormatException("Unsupported value: " & line)
                End If
            ElseIf line <> "" Then
                Throw New FormatException("Unsupported line: " & line)
            End If
        Next
    End Sub

    Private Sub Export(keyName As String, fileName As String)
        Dim root As String = keyName.Split("\"c)(0)
        Dim hive As RegistryKey = If(root = Registry.LocalMachine.Name, Registry.LocalMachine, If(root = Registry.CurrentUser.Name, Registry.CurrentUser, Nothing))
        If hive Is Nothing Then Throw New ArgumentException("Unsupported root key: " & root)
        Using key As RegistryKey = hive.OpenSubKey(keyName.Substring(root.Length + 1))
            If key Is Nothing Then Throw New ArgumentException("The key does not exist: " & keyName)
            Dim output As New Text.StringBuilder("Windows Registry Editor Version 5.00" & vbCrLf & vbCrLf & "[" & keyName & "]" & vbCrLf)
            ' Only the key's own values are written, whereas reg.exe also exports the key's
            ' subkeys.
            For Each name As String In key.GetValueNames()
                Dim value As Object = key.GetValue(name)
                If key.GetValueKind(name) = RegistryValueKind.DWord Then
                    output.AppendFormat("""{0}""=dword:{1:x8}", name, value)
                Else
                    output.AppendFormat("""{0}""=""{1}""", name, CStr(value).Replace("\", "\\").Replace("""", "\"""))
                End If
                output.Append(vbCrLf)
            Next
            IO.File.WriteAllText(fileName, output.ToString(), Text.Encoding.Unicode)
        End Using
    End Sub
End Module

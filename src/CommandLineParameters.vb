''' <summary>
''' Splits the program's arguments into positional parameters and options, then takes the mode from
''' the second positional. The first argument is always kept as a positional. Any later argument
''' that starts with "/" or "-" is an option: allusers sets a flag, regfile= yields a file name, and
''' anything else is kept so it can be reported as unknown. The mode is the Modes name that equals
''' the second positional, ignoring case, and stays Unknown when there is no second positional or no
''' name matches.
''' </summary>
Friend Class CommandLineParameters
    Friend Enum Modes
        Unknown
        Help
        SaveToDB
        RealTimeToDB
        RealTimeToExcel
        gwebcmd
        gsqlcmd
    End Enum

    Private ReadOnly _Parameters As New List(Of String)
    Private ReadOnly _UnknownOptions As New List(Of String)
    Private _Mode As Modes = Modes.Unknown
    Private _AllUsers As Boolean
    Private _RegFileName As String

    Friend Sub New(args As String())
        ' args must hold at least one element; the first is kept as positional even though it
        ' starts with a slash, as "/bin/prog.exe" does.
        _Parameters.Add(args(0))
        For i As Integer = 1 To args.Length - 1
            Dim arg As String = args(i)
            If Not (arg.StartsWith("/") OrElse arg.StartsWith("-")) Then
                _Parameters.Add(arg)
            ElseIf String.Equals(arg.Substring(1), "allusers", StringComparison.OrdinalIgnoreCase) Then
                _AllUsers = True
            ElseIf arg.Substring(1).StartsWith("regfile=", StringComparison.OrdinalIgnoreCase) Then
                ' Skips the sign and the eight characters of regfile=, so "/regfile=/tmp/user.reg"
                ' gives "/tmp/user.reg"; a repeated option keeps the last value.
                _RegFileName = arg.Substring(9)
            Else
                _UnknownOptions.Add(arg)
            End If
        Next
        If _Parameters.Count < 2 Then Return
        ' Matching names before parsing keeps numeric text such as "2" Unknown, which Enum.Parse
        ' alone would accept as an enum value.
        Dim name As String = Array.Find([Enum].GetNames(GetType(Modes)), Function(n) String.Equals(n, _Parameters(1), StringComparison.OrdinalIgnoreCase))
        If name IsNot Nothing Then
            _Mode = CType([Enum].Parse(GetType(Modes), name), Modes)
        End If
    End Sub

    Friend ReadOnly Property Count() As Integer
        Get
            Return _Parameters.Count
        End Get
    End Property

    Default Friend ReadOnly Property Item(index As Integer) As String
        Get
            Return _Parameters(index)
        End Get
    End Property

    Friend ReadOnly Property Mode() As Modes
        Get
            Return _Mode
        End Get
    End Property

    Friend ReadOnly Property AllUsers() As Boolean
        Get
            Return _AllUsers
        End Get
    End Property

    Friend ReadOnly Property RegFileName() As String
        Get
            Return _RegFileName
        End Get
    End Property

    Friend ReadOnly Property UnknownOptions() As List(Of String)
        Get
            Return _UnknownOptions
        End Get
    End Property

    'the program's path and the mode; no limit for an unknown mode, which is reported as such
    Friend Function MinParamCount() As Integer
        Return If(_Mode = Modes.Unknown, 1, 2)
    End Function

    Friend Function MaxParamCount() As Integer
        Return If(_Mode = Modes.Unknown, 0, 2)
    End Function
End Class

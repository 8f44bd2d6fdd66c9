Imports RegisterProductCmd
Imports Xunit

Public Class CommandLineParametersTests
    <Fact>
    Public Sub ModeIsMatchedByNameIgnoringCase()
        Assert.Equal(CommandLineParameters.Modes.SaveToDB, New CommandLineParameters({"/bin/prog.exe", "SAVETODB"}).Mode)
        ' The mode is matched by name, so the numeric "2" stays Unknown instead of becoming the
        ' value 2, which is SaveToDB.
        Assert.Equal(CommandLineParameters.Modes.Unknown, New CommandLineParameters({"/bin/prog.exe", "2"}).Mode)
        Assert.Equal(CommandLineParameters.Modes.Unknown, New CommandLineParameters({"/bin/prog.exe"}).Mode)
    End Sub

    <Fact>
    Public Sub OptionsAreSeparatedFromPositionalParameters()
        Dim parameters As New CommandLineParameters({"/bin/prog.exe", "-AllUsers", "gsqlcmd", "/regfile=/tmp/user.reg", "/other"})
        ' The three options are removed, leaving the path and gsqlcmd; the path counts as
        ' positional despite its leading slash because it is the first argument.
        Assert.Equal(2, parameters.Count)
        Assert.Equal("/bin/prog.exe", parameters(0))
        Assert.Equal(CommandLineParameters.Modes.gsqlcmd, parameters.Mode)
        Assert.True(parameters.AllUsers)
        Assert.Equal("/tmp/user.reg", parameters.RegFileName)
        Assert.Equal({"/other"}, parameters.UnknownOptions)
    End Sub
End Class

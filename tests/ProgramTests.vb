' Runs the built program as a user would: under mono, from a folder of its own, with its own
' registry, data folders and environment, and reads what it prints and its exit code.
Public Class ProgramTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets a fresh random temporary folder, because xUnit creates one instance
    ''' per test. Dispose deletes that folder, so runs never share a registry, a data folder or an
    ''' install.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _app As String = Path.Combine(_dir, "app")
    Private ReadOnly _config As String = Path.Combine(_dir, "config")

    ''' <summary>
    ''' Returns the program's standard output lines followed by "exit N". A Nothing release writes
    ''' no Release value, so the program sees no framework at all.
    ''' </summary>
    Private Function Run(release As Integer?, sessionName As String, withWfapi As Boolean, ParamArray args As String()) As String()
        Dim registry = Path.Combine(_dir, "registry")
        If release.HasValue Then
            Dim key = Path.Combine(registry, "LocalMachine/software/microsoft/net framework setup/ndp/v4/full")
            Directory.CreateDirectory(key)
            ' The Release value is written as an int in the file layout that mono reads from
            ' MONO_REGISTRY_PATH.
            File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=""Release"" type=""int"">" & release & "</value></values>")
        End If
        Directory.CreateDirectory(_app)
        ' The overwrite flag is True because a single test can call Run several times. The copy
        ' puts the exe in _app, which is where Install(_app) places the product next to it.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WelriVia.exe"), Path.Combine(_app, "WelriVia.exe"), True)
        ' Arguments are joined with spaces and no quoting, so an argument that contains a space
        ' arrives as two arguments.
        Dim info As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(_app, "WelriVia.exe") & """ " & String.Join(" ", args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Dim env = info.EnvironmentVariables
        env("MONO_REGISTRY_PATH") = registry
        env("XDG_CONFIG_HOME") = _config
        env("XDG_DATA_HOME") = Path.Combine(_dir, "data")
        ' SessionName is cleared first so that the test runner's own value cannot leak into the
        ' case under test.
        env.Remove("SessionName")
        If sessionName IsNot Nothing Then env("SessionName") = sessionName
        env.Remove("LD_LIBRARY_PATH")
        ' The path goes four levels up from the test output to the stubs folder. When withWfapi is
        ' False, the tests expect both Citrix reports to be False.
        If withWfapi Then env("LD_LIBRARY_PATH") = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs"))
        Using p = Diagnostics.Process.Start(info)
            ' All output is read before WaitForExit so that a full pipe cannot block the child.
            ' Trimming the final Lf stops an empty last element from appearing: "a\nb\n" becomes
            ' {"a","b"}.
            Dim output = p.StandardOutput.ReadToEnd().TrimEnd(ControlChars.Lf).Split(ControlChars.Lf)
            p.WaitForExit()
            Return output.Concat({"exit " & p.ExitCode}).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    Private Sub Install(folder As String)
        Directory.CreateDirectory(folder)
        ' The tests treat an empty file with this name as an installed product.
        File.WriteAllText(Path.Combine(folder, "MXNARRATE.EXE"), "")
    End Sub

    <Theory>
    <InlineData(461308, "4.7.1 or later")>
    <InlineData(394802, "4.6.2")>
    Public Sub SupportedFrameworkIsReportedAndTheOtherReportsFollow(release As Integer, version As String)
        Assert.Equal({".NET Framework Version: " & version, "Citrix session: False", "Citrix install can be updated: False", "Installed Plugin: ", "exit 0"},
                     Run(release, Nothing, False, "Product"))
    End Sub

    <Theory>
    <InlineData(378675, ".NET Framework Version: 4.5.1")>
    <InlineData(Nothing, ".NET Framework Version 4.5 or later is not detected")>
    Public Sub OldOrMissingFrameworkEndsTheRun(release As Integer?, message As String)
        ' A failed version check prints only its message; none of the later reports appear.
        Assert.Equal({message, "exit 1"}, Run(release, Nothing, False))
    End Sub

    ''' <summary>
    ''' Update is True only when the stub is present and the session is Console or RDP. An ICA
    ''' session, or no session name, gives True for the session and False for the update.
    ''' </summary>
    <Theory>
    <InlineData("Console", True, "True", "True")>
    <InlineData("RDP-Tcp#0", True, "True", "True")>
    <InlineData("ICA-tcp#3", True, "True", "False")>
    <InlineData(Nothing, True, "True", "False")>
    <InlineData("Console", False, "False", "False")>
    Public Sub CitrixSessionAndUpdate(sessionName As String, withWfapi As Boolean, citrix As String, canUpdate As String)
        Dim output = Run(528040, sessionName, withWfapi, "Product")
        ' Skip(1) drops the version line, so the next two lines are the Citrix reports.
        Assert.Equal({"Citrix session: " & citrix, "Citrix install can be updated: " & canUpdate}, output.Skip(1).Take(2))
    End Sub

    <Fact>
    Public Sub InstalledProductIsFoundInItsDataFolder()
        Assert.Equal("Installed Plugin: ", Run(528040, Nothing, False, "Product")(3))
        Install(Path.Combine(_config, "Product"))
        Assert.Equal("Installed Plugin: " & Path.Combine(_config, "Product"), Run(528040, Nothing, False, "Product")(3))
        ' Under an RDP session, the install in the config folder is not reported.
        Assert.Equal("Installed Plugin: ", Run(528040, "RDP-Tcp#0", False, "Product")(3))
        Install(_app)
        ' The install beside the exe is reported instead of the one in the config folder.
        Assert.Equal("Installed Plugin: " & _app, Run(528040, Nothing, False, "Product")(3))
    End Sub
End Class

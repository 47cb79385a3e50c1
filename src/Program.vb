''' <summary>
''' Prints the result of CheckDotNetVersion, or prints the message of its
''' PlatformNotSupportedException and returns exit code 1. Otherwise it prints the Citrix session
''' and update status, then the plugin's name and its DoSomething result, passing the first argument
''' when one is given, and returns 0.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Try
            Console.WriteLine(CheckDotNetVersion())
        Catch ex As PlatformNotSupportedException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Console.WriteLine("Citrix session: " & IsCitrix())
        Console.WriteLine("Citrix install can be updated: " & CanUpdateCitrixInstall())
        Dim plugin As New InstalledPlugin()
        Console.WriteLine(plugin.Name & ": " & If(args.Length > 0, plugin.DoSomething(args(0)), plugin.DoSomething()))
        Return 0
    End Function
End Module

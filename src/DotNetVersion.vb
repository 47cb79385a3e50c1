' Reports the installed .NET Framework 4.x version by reading the Release value from the 32-bit
' view of the local machine registry. CheckDotNetVersion calls Get45PlusFromRegistry, which maps
' the number to a label through CheckFor45PlusVersion. When the check fails it throws
' PlatformNotSupportedException with the explanatory message, so callers only receive a label on
' success.
Imports Microsoft.Win32

Friend Module DotNetVersion

    ''' <summary>
    ''' Looks for the continuous increasing version number of the .Net framework by reading the release key in the Windows registry.
    ''' </summary>
    ''' <returns>A string containing the .Net version number</returns>
    Public Function CheckDotNetVersion() As String
        Dim tDotNetVersion As String = String.Empty
        ' On failure tDotNetVersion holds the explanatory text, which becomes the exception
        ' message.
        If Not (Get45PlusFromRegistry(tDotNetVersion)) Then
            Throw New PlatformNotSupportedException(tDotNetVersion)
        End If
        Return tDotNetVersion
    End Function

    Private Function Get45PlusFromRegistry(ByRef v_strNet As String) As Boolean
        Dim tDotNetVersion As String = String.Empty
        Dim retCode As Boolean = False

        Using ndpKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                ' DirectCast expects Release to be stored as a DWORD. The label is written
                ' whatever the result, but only the Boolean decides success.
                retCode = CheckFor45PlusVersion(DirectCast(ndpKey.GetValue("Release"), Integer), tDotNetVersion)
                v_strNet = ".NET Framework Version: " + tDotNetVersion
                Return retCode
            End If
            v_strNet = ".NET Framework Version 4.5 or later is not detected"
            Return False
        End Using
    End Function

    ' "Checking the version using >= enables forward compatibility.
    Private Function CheckFor45PlusVersion(ByVal releaseKey As Integer, ByRef releaseStringVer As String) As Boolean
        ' Thresholds are tested from highest to lowest, so the first match wins. For example,
        ' 394300 fails 461308, 460798 and 394802, then passes 394254, giving "4.6.1".
        If releaseKey >= 461308 Then
            releaseStringVer = "4.7.1 or later"
            Return True
        ElseIf releaseKey >= 460798 Then
            releaseStringVer = "4.7"
            Return True
        ElseIf releaseKey >= 394802 Then
            releaseStringVer = "4.6.2"
            Return True
        ElseIf releaseKey >= 394254 Then
            releaseStringVer = "4.6.1"
            Return True
        ElseIf releaseKey >= 393295 Then
            releaseStringVer = "4.6"
            Return True
        ElseIf releaseKey >= 379893 Then
            releaseStringVer = "4.5.2"
            Return True
        ElseIf releaseKey >= 378675 Then
            releaseStringVer = "4.5.1"
            Return False
        ElseIf releaseKey >= 378389 Then
            releaseStringVer = "4.5"
            Return False
        End If
        releaseStringVer = "No 4.5 or later version detected"
        Return False
    End Function

End Module

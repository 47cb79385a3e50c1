' Finds the folder that holds MXNARRATE.EXE. DoSomething fills _folders with candidate locations
' chosen by session type, then IsInstalled checks them in order and returns the first match or an
' empty string.
Option Infer On
Imports System.IO
Public Class InstalledPlugin
    Implements IPlugin

    Private _folders As String() = New String(3) {}
    Private _isCitrix As Boolean = IsCitrix()
    ''' <summary>
    ''' True when SessionName contains "RDP"; an absent variable yields an empty string, so this is
    ''' False.
    ''' </summary>
    Private _isRDP As Boolean = InStr(Environ("SessionName"), "RDP") > 0

    Public Function DoSomething(Optional arg As String = "-1") As Object
        Dim location As String = Application.StartupPath
        location = location.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)

        ' Remote sessions check only the startup folder and the 32-bit Program Files subfolder;
        ' ReDim shrinks the array to two entries.
        If _isCitrix OrElse _isRDP Then
            ReDim Preserve _folders(1)
            _folders(0) = location
            _folders(1) = PathCombine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), arg)
        Else
            ReDim Preserve _folders(3)
            _folders(0) = location
            _folders(1) = PathCombine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), arg)
            _folders(2) = PathCombine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), arg)
            _folders(3) = PathCombine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), arg)
        End If
        Return (IsInstalled())
    End Function

    Public ReadOnly Property Name As String Implements IPlugin.Name
        Get
            Return "Installed Plugin"
        End Get
    End Property

    Private Function IsInstalled() As String
        For Each folder As String In _folders
            ' Array order decides the result, so the startup folder wins when several folders
            ' contain the file.
            If File.Exists(PathCombine(folder, "MXNARRATE.EXE")) Then Return folder
        Next
        Return String.Empty
    End Function

    Private Function PathCombine(path1 As String, path2 As String) As String
        Return Path.Combine(path1, path2)
    End Function

End Class

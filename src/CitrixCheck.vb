Module CitrixCheck
    Public Enum WF_INFO_CLASS As Integer
        WFVersion = &H0    ' version (DWORD)
        WFInitialProgram = &H1 ' Initial Program
        WFWorkingDirectory = &H2 ' Working Directory
        WFOEMId = &H3  ' OEMId
        WFSessionId = &H4  ' session id (DWORD)
        WFUserName = &H5
        WFWinStationName = &H6 ' Win Station Name
        WFDomainName = &H7 ' Domain name
        WFConnectState = &H8   ' Connection state (enum WF_CONNECTSTATE_CLASS) (DWORD)
        ' WinFrame Clients Only
        WFClientBuildNumber = &H9 ' Client Build Number (DWORD)
        WFClientName = &HA ' Client Name (null terminated string)
        WFClientDirectory = &HB ' Client Dir (null terminated string)
        WFClientProductId = &HC ' Client Product Id (DWORD)
        WFClientHardwareId = &HD   ' Client Hardware Device Id (DWORD) NOT USED
        WFClientAddress = &HE  ' Client Address (WF_CLIENT_ADDRESS)
        WFClientDisplay = &HF  ' Client display (WF_CLIENT_DISPLAY)
        WFClientCache = &H10   ' Client's Cache Size (WF_CLIENT_CACHE) - 16 bit WinFrame clients only
        WFClientDrives = &H11  ' Client Drive mapping (WF_CLIENT_DRIVES)
        WFICABufferLength = &H12   ' ICABUFFERLENGTH Registry value.
        ' NT failover purposes
        WFLicenseEnabler = &H13    ' Temporary NT TS enabler
        RESERVED2 = &H14
        WFApplicationName = &H15   ' for seamless apps, this is the name of the 'override' shell.
        ' when specified, the Win32station's STATUSMASK registry value is set to 0
        WFVersionEx = &H16 ' Version associated with above WFVersion enum.
        'WinStation Information
        WFClientInfo = &H17    ' WF_CLIENT_INFORMATION
        WFUserInfo = &H18  ' WF_USER_INFORMATION
        WFAppInfo = &H19   ' WF_APP_INFORMATION, flags to control sounds, menus, etc.
        WFClientLatency = &H1A ' WF_CLIENT_LATENCY, information about screen updates and latency.
        WFSessionTime = &H1B   ' WF_SESSION_TIME, LogonTime, DisconnectTime, ConnectTime.
        WFLicensingModel = &H1C
    End Enum

    Public Const WF_CURRENT_SESSION As Integer = -1
    Public Const WF_CURRENT_SERVER As Integer = 0
    Public Const WF_CURRENT_SERVER_HANDLE As Integer = 0
    Public Const WF_CURRENT_SERVER_NAME As Integer = 0
    Public Const CTXMXDEVICE_VIRTUAL_CHANNEL_NAME As String = "MXVDDEV"
    Private Declare Function WFQuerySessionInformationA Lib "wfapi.dll" (hServer As Integer,
                                                                         SessionId As Integer,
                                                                         WFInfoClass As WF_INFO_CLASS,
                                                                         ByRef ppBuffer As IntPtr,
                                                                         ByRef pBytesReturned As Integer) As Boolean
    Private Declare Sub WFFreeMemory Lib "wfapi.dll" (pMemory As IntPtr)

    ''' <summary>
    ''' Returns True only when WFAPI answers a query for the current session. Any exception, such as
    ''' wfapi.dll failing to load, gives False. Only the call's success is used here, not the
    ''' returned value, whose buffer is freed.
    ''' </summary>
    Public Function IsCitrix() As Boolean
        Try
            Dim buffer As IntPtr
            Dim bytesReturned As Integer

            If WFQuerySessionInformationA(WF_CURRENT_SERVER, WF_CURRENT_SESSION, WF_INFO_CLASS.WFSessionId, buffer, bytesReturned) Then
                WFFreeMemory(buffer)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function CanUpdateCitrixInstall() As Boolean
        Dim buffer As IntPtr
        Dim bytesReturned As Integer
        bytesReturned = 0

        ' Environ returns an empty string when SessionName is not set. No test below matches that,
        ' so such a session ends up refused.
        Dim SessionName As String = Environ("SessionName")

        Try
            ' The session name is only consulted once WFAPI has answered. Without that, the result
            ' is False.
            If WFQuerySessionInformationA(WF_CURRENT_SERVER, WF_CURRENT_SESSION, WF_INFO_CLASS.WFSessionId, buffer, bytesReturned) Then
                WFFreeMemory(buffer)
                ' ICA is tested first, so a name containing both ICA and RDP is refused. Contains
                ' is case-sensitive.
                If SessionName.Contains("ICA") Then Return False
                If SessionName.Contains("Console") Or SessionName.Contains("RDP") Then
                    Return True
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure here refuses the update rather than allowing it.
            Return False
        End Try

        ' Reached when a Citrix session's name contains none of ICA, Console or RDP.
        Return False
    End Function
End Module

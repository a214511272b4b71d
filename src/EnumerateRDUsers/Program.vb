' Wraps the Windows Terminal Services API in wtsapi32.dll to open a server handle, walk its
' sessions and log one off. ListUsers is the main path. It opens the server and reads each native
' session record into WTS_SESSION_INFO. For each session it queries the user, domain and ID, stops
' at the first case-insensitive match, logs that session off and waits for it to finish. It closes
' the handle in a Finally block. LogoffSession is a direct logoff by session ID that opens and
' closes its own handle.
Imports System
Imports System.Runtime.InteropServices
Namespace EnumerateRDUsers
Class Program
    Private Declare Function WTSOpenServer Lib "wtsapi32.dll" Alias "WTSOpenServerA" (ByVal pServerName As String) As IntPtr
    Private Declare Sub WTSCloseServer Lib "wtsapi32.dll" (ByVal hServer As IntPtr)
    ''' <summary>
    ''' Fills ppSessionInfo with a native array of pCount records that must be released with
    ''' WTSFreeMemory, and returns nonzero on success.
    ''' </summary>
    Private Declare Function WTSEnumerateSessions Lib "wtsapi32.dll" Alias "WTSEnumerateSessionsA" (ByVal hServer As IntPtr, ByVal Reserved As Integer, ByVal Version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Integer
    Private Declare Sub WTSFreeMemory Lib "wtsapi32.dll" (ByVal pMemory As IntPtr)
    Private Declare Function WTSQuerySessionInformation Lib "wtsapi32.dll" Alias "WTSQuerySessionInformationA" (ByVal hServer As IntPtr, ByVal sessionId As Integer, ByVal wtsInfoClass As WTS_INFO_CLASS, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As UInteger) As Boolean
    ''' <summary>
    ''' SetLastError lets LogoffSession report Marshal.GetLastWin32Error. A nonzero result means
    ''' success.
    ''' </summary>
    <DllImport("wtsapi32.dll", SetLastError:=True)> _
    Private Shared Function WTSLogoffSession(ByVal hServer As IntPtr, ByVal SessionId As Integer, ByVal bWait As Boolean) As Integer
    End Function

    Private Shared Sub Main(ByVal args As String())
    End Sub

    Public Shared Function OpenServer(ByVal Name As String) As IntPtr
        Return WTSOpenServer(Name)
    End Function

    Public Shared Sub CloseServer(ByVal ServerHandle As IntPtr)
        WTSCloseServer(ServerHandle)
    End Sub

    ''' <summary>
    ''' Returns True when the logoff succeeds and otherwise falls through to the default False.
    ''' Exceptions are rethrown with the last Win32 error appended. The handle is closed in Finally,
    ''' and close errors are swallowed.
    ''' </summary>
    Public Shared Function LogoffSession(ByVal ServerName As String, ByVal SessionID As Integer) As Boolean
        Dim serverHandle As IntPtr
        Try
            serverHandle = OpenServer(ServerName)
            If WTSLogoffSession(serverHandle, SessionID, True) Then
                Return True
            End If
        Catch ex As Exception
            Throw New System.Exception(ex.Message & ControlChars.CrLf & Marshal.GetLastWin32Error())
        Finally
            Try
                WTSCloseServer(serverHandle)
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Logs off the first session whose domain and user match case-insensitively and returns its ID
    ''' as a string. Returns Nothing if nothing matches, enumeration fails or the logoff fails.
    ''' </summary>
    Public Shared Function ListUsers(ByVal ServerName As String, ByVal str_dom As String, ByVal str_user As String)
        Dim result As Object = Nothing
        Dim ServerHandle As IntPtr = IntPtr.Zero
        ServerHandle = OpenServer(ServerName)
        Try
            Dim SessionInfoPtr As IntPtr = IntPtr.Zero
            Dim UserPtr As IntPtr = IntPtr.Zero
            Dim DomainPtr As IntPtr = IntPtr.Zero
            Dim SessionIDPtr As IntPtr = IntPtr.Zero
            Dim sessionCount As Integer = 0
            ' On success SessionInfoPtr points at sessionCount records. If enumeration fails, the
            ' loop and the frees are skipped, Nothing is returned and the handle is still closed.
            Dim retval As Integer = WTSEnumerateSessions(ServerHandle, 0, 1, SessionInfoPtr, sessionCount)
            ' Stride for stepping through the native array, so record i starts i × dataSize bytes
            ' after SessionInfoPtr.
            Dim dataSize As Integer = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
            Dim currentSession As IntPtr = SessionInfoPtr
            Dim bytesReturned As UInteger
            Dim sessionDomain As String = Nothing
            Dim SessionUser As String = Nothing
            Dim SessionID As String = Nothing

            If retval <> 0 Then
                For i As Integer = 0 To sessionCount - 1
                    Dim si As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(currentSession, GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)
                    currentSession += dataSize

                    ' Each query allocates a fresh buffer into its ByRef pointer. All three
                    ' buffers are freed right after being read.
                    WTSQuerySessionInformation(ServerHandle, si.SessionID, WTS_INFO_CLASS.WTSUserName, UserPtr, bytesReturned)
                    WTSQuerySessionInformation(ServerHandle, si.SessionID, WTS_INFO_CLASS.WTSDomainName, DomainPtr, bytesReturned)
                    WTSQuerySessionInformation(ServerHandle, si.SessionID, WTS_INFO_CLASS.WTSSessionId, SessionIDPtr, bytesReturned)
                    sessionDomain = Marshal.PtrToStringAnsi(DomainPtr)
                    SessionUser = Marshal.PtrToStringAnsi(UserPtr)
                    SessionID = Marshal.ReadInt32(SessionIDPtr)
                    WTSFreeMemory(UserPtr)
                    WTSFreeMemory(DomainPtr)
                    WTSFreeMemory(SessionIDPtr)
                    ' LCase makes the match case-insensitive. The first match ends the loop, so
                    ' later sessions of the same user are never examined.
                    If LCase(str_dom) = LCase(sessionDomain) And LCase(str_user) = LCase(SessionUser) Then
                        Console.WriteLine("Domain and User: " & sessionDomain & "\" & SessionUser)
                        Console.WriteLine("SessionId: " & SessionID)

                        result = SessionID
                        Exit For
                    End If

                Next
                ' A zero return from WTSLogoffSession clears result, so callers get Nothing both
                ' for no match and for a failed logoff.
                If result IsNot Nothing AndAlso WTSLogoffSession(ServerHandle, SessionID, True) = 0 Then result = Nothing
                WTSFreeMemory(SessionInfoPtr)

            End If
        Finally
            ' Runs even if a query throws, releasing the handle opened above.
            CloseServer(ServerHandle)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sequential layout lets PtrToStructure read each native record in declaration order, with the
    ''' station name marshalled as an ANSI string pointer.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure WTS_SESSION_INFO
        Public SessionID As Integer
        <MarshalAs(UnmanagedType.LPStr)> _
        Public pWinStationName As String
        Public State As WTS_CONNECTSTATE_CLASS
    End Structure

    ''' <summary>
    ''' Values come from member order starting at zero, so reordering or inserting members changes
    ''' which information the query asks for.
    ''' </summary>
    Public Enum WTS_INFO_CLASS
        WTSInitialProgram
        WTSApplicationName
        WTSWorkingDirectory
        WTSOEMId
        WTSSessionId
        WTSUserName
        WTSWinStationName
        WTSDomainName
        WTSConnectState
        WTSClientBuildNumber
        WTSClientName
        WTSClientDirectory
        WTSClientProductId
        WTSClientHardwareId
        WTSClientAddress
        WTSClientDisplay
        WTSClientProtocolType
    End Enum

    Public Enum WTS_CONNECTSTATE_CLASS
        WTSActive
        WTSConnected
        WTSConnectQuery
        WTSShadow
        WTSDisconnected
        WTSIdle
        WTSListen
        WTSReset
        WTSDown
        WTSInit
    End Enum
End Class
End Namespace

' Hosts an RDP client control that connects to the local machine as the configured domain user,
' keeps the session open for a set time and then logs it off. Loading the form starts the
' connection. A completed login runs RDPLogoff, which waits on the UI thread and then calls
' SessLogOut to find and log off the session through ListUsers. Disconnect, close, idle,
' logon-error and fatal-error events all go to CloseDown, which re-enables and closes the form.
' Credentials and the timeout are read from Module1 when the form is created.
Imports System
Imports System.Threading
Imports System.Text
Imports System.security
Imports System.Security.Cryptography


Public Class RDPConn

    Private Declare Sub DisableProcessWindowsGhosting Lib "user32.dll" ()
    ''' <summary>
    ''' Read once at creation, and RDPLogoff raises values under 10000 ms to 10000.
    ''' </summary>
    Dim timeout As Integer = Module1.RDPTimeoutInMS
    Dim sec As MSTSCLib.MsRdpClient6NotSafeForScripting
    Dim ByteConverter As New System.Text.UnicodeEncoding()
    Dim str_domain = Module1.str_domain
    Dim str_user = Module1.locuser
    Dim status As Integer = 0


    Private Sub RDPConn_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stays disabled while the session is live, and CloseDown re-enables it just before
        ' closing.
        Me.Enabled = False
        Module1.Logit("RDPConn: Starting RDP Connection for  " & str_domain & "\" & str_user)
        RDPConnect()

    End Sub

    Private Sub RDPConn_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
    End Sub


    Sub RDPConnect()
        With AxMsRdpClient6NotSafeForScripting1
            .Server = Environment.MachineName
            .Domain = str_domain
            .UserName = str_user
            .AdvancedSettings2.ClearTextPassword = Module1.str_password
            AddHandler .OnLoginComplete, AddressOf LoginCompleted
            ' Lambdas turn the control's event argument objects into the integer parameters the
            ' handlers take.
            AddHandler .OnDisconnected, Sub(sender, e) Disconnected(e.discReason)
            AddHandler .OnConfirmClose, AddressOf CloseRequested
            AddHandler .OnIdleTimeoutNotification, AddressOf ConnectionEnded
            AddHandler .OnLogonError, Sub(sender, e) LogonFailed(e.lError)
            AddHandler .OnFatalError, Sub(sender, e) FatalError(e.errorCode)
            .Connect()
        End With
    End Sub


    Function RDPLogoff()

        If timeout < 10000 Then timeout = 10000 : Logit("RDPConn: TimeoutinMS increased to minimum value - 10000")
        Logit("RDPConn: " & str_domain & "\" & str_user & " successfully logged on")
        'Disable window ghosting
        DisableProcessWindowsGhosting()

        ' Blocks the UI thread for the whole timeout, and disabling ghosting above stops Windows
        ' from replacing the unresponsive window meanwhile.
        System.Threading.Thread.Sleep(timeout)
        Logit("RDPConn: Attempting to Log off " & str_domain & "\" & str_user)
        SessLogOut()
    End Function


    Function SessLogOut()

        status = EnumerateRDUsers.Program.ListUsers(Environment.MachineName, str_domain, str_user)
        ' ListUsers returns Nothing when no session matches or its logoff fails, which becomes 0
        ' here. Otherwise it returns the logged-off session ID.
        If Not status = 0 Then Logit("RDPConn: " & "Successfully logged off " & str_domain & "\" & str_user & " Return Code: " & status) Else Logit("RDPConn: " & "Log off failed for " & str_domain & "\" & str_user & " Error Code: " & status)


    End Function


    Function CloseDown()
        System.Threading.Thread.Sleep(1500)
        Me.Enabled = True
        Me.Close()
        Return 0
    End Function

    Private Sub LoginCompleted()
        RDPLogoff()
    End Sub

    Private Sub Disconnected(ByVal reason As Integer)
        CloseDown()
    End Sub

    Private Sub CloseRequested()
        CloseDown()
    End Sub

    Private Sub ConnectionEnded()
        CloseDown()
    End Sub

    Private Sub LogonFailed(ByVal errorCode As Integer)
        CloseDown()
    End Sub

    Private Sub FatalError(ByVal errorCode As Integer)
        CloseDown()
    End Sub


End Class

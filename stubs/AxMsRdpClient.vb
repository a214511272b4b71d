' Stand-in for the RDP client ActiveX control (the AxMSTSCLib and MSTSCLib interop assemblies),
' for the Remote Desktop client and this machine's RDP server. A session is a line
' "<id> <domain> <user>" of the table whose path is in WTS_SESSIONS, shared with stubs/wtsapi32.c.
Imports System.ComponentModel
Imports System.IO

Namespace MSTSCLib

    Public Interface MsRdpClient6NotSafeForScripting
    End Interface

    ' An interface in the real interop assembly.
    Public Class IMsRdpClientAdvancedSettings
        Public Property ClearTextPassword As String
    End Class

End Namespace

Namespace AxMSTSCLib

    Public Class IMsTscAxEvents_OnDisconnectedEvent
        Public discReason As Integer
    End Class

    Public Class IMsTscAxEvents_OnLogonErrorEvent
        Public lError As Integer
    End Class

    Public Class IMsTscAxEvents_OnFatalErrorEvent
        Public errorCode As Integer
    End Class

    Public Class AxMsRdpClient6NotSafeForScripting
        Inherits Control
        Implements ISupportInitialize

        Public Event OnLoginComplete As EventHandler
        Public Event OnDisconnected(ByVal sender As Object, ByVal e As IMsTscAxEvents_OnDisconnectedEvent)
        Public Event OnConfirmClose As EventHandler
        Public Event OnIdleTimeoutNotification As EventHandler
        Public Event OnLogonError(ByVal sender As Object, ByVal e As IMsTscAxEvents_OnLogonErrorEvent)
        Public Event OnFatalError(ByVal sender As Object, ByVal e As IMsTscAxEvents_OnFatalErrorEvent)

        Public Property OcxState As AxHost.State
        Public Property Server As String
        Public Property Domain As String
        Public Property UserName As String
        Public ReadOnly Property AdvancedSettings2 As New MSTSCLib.IMsRdpClientAdvancedSettings

        Private WithEvents poll As New Timer With {.Interval = 200}
        Private ReadOnly table As String = Environment.GetEnvironmentVariable("WTS_SESSIONS")
        Private session As String
        Private loggedOn As Boolean

        ' The server refuses a blank password; otherwise the new session takes the highest id + 1.
        ' The outcome is raised from the message loop, after Connect has returned.
        Public Sub Connect()
            If Not String.IsNullOrEmpty(AdvancedSettings2.ClearTextPassword) Then
                Dim id = File.ReadAllLines(table).Select(Function(line) CInt(line.Split(" "c)(0))).DefaultIfEmpty(0).Max() + 1
                session = id & " " & Domain & " " & UserName
                File.AppendAllLines(table, {session})
            End If
            poll.Start()
        End Sub

        Private Sub Poll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles poll.Tick
            If session Is Nothing Then
                poll.Stop()
                RaiseEvent OnLogonError(Me, New IMsTscAxEvents_OnLogonErrorEvent With {.lError = 1})
            ElseIf Not loggedOn Then
                loggedOn = True
                RaiseEvent OnLoginComplete(Me, EventArgs.Empty)
            ElseIf Not File.ReadAllLines(table).Contains(session) Then
                poll.Stop()
                RaiseEvent OnDisconnected(Me, New IMsTscAxEvents_OnDisconnectedEvent With {.discReason = 2})
            End If
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace

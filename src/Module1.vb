''' <summary>
''' Copies the domain, user, password and optional timeout from the command line into module-wide
''' fields, then runs an RDPConn form's message loop until the form closes. Logit appends
''' timestamped lines to AppVCacher.log beside the executable.
''' </summary>
Module Module1

    Friend str_domain As String
    Friend locuser As String
    Friend str_password As String
    Friend RDPTimeoutInMS As Integer

    Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.WriteLine("Usage: AppVCacher.exe <domain> <user> <password> [TimeoutInMS]")
            Return
        End If
        str_domain = args(0)
        locuser = args(1)
        str_password = args(2)
        ' Without a fourth argument the timeout keeps its earlier value, which is zero on a first
        ' run; CInt throws on non-numeric text.
        If args.Length > 3 Then RDPTimeoutInMS = CInt(args(3))
        Application.Run(New RDPConn)
    End Sub

    Sub Logit(ByVal message As String)
        IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppVCacher.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine)
    End Sub

End Module

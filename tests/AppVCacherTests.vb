Imports System.IO
Imports Xunit

' One class, so the tests run one at a time: the session table's path is process-wide.
Public Class AppVCacherTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own temporary session
    ''' table, and Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly table As String = Path.GetTempFileName()
    ''' <summary>
    ''' This is the same path that Logit writes to, because the tests share the application's base
    ''' directory.
    ''' </summary>
    Private ReadOnly logFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppVCacher.log")

    Public Sub New()
        ' Rows follow the "<id> <domain> <user>" form; the mixed case lets the ListUsers test
        ' check case-insensitive matching.
        File.WriteAllLines(table, {"1 WORKGROUP admin", "2 corp ALICE", "3 CORP bob"})
        ' The variable is process-wide, so connects and session queries in every test read this
        ' table.
        Environment.SetEnvironmentVariable("WTS_SESSIONS", table)
        File.Delete(logFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(table)
    End Sub

    ' Main returns once the window has closed by itself.
    Private Shared Sub RunUntilTheWindowCloses(ByVal ParamArray args As String())
        ' Main runs on a background thread so that a window that never closes cannot keep the test
        ' process alive.
        Dim run As New Threading.Thread(Sub() Module1.Main(args)) With {.IsBackground = True}
        run.Start()
        Assert.True(run.Join(30000), "the window is still open")
    End Sub

    <Fact>
    Public Sub MainWithTooFewArgumentsPrintsUsageAndOpensNothing()
        Dim console_out = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(output)
        Try
            ' Only two arguments are given, one fewer than Main needs.
            Module1.Main({"CORP", "alice"})
        Finally
            Console.SetOut(console_out)
        End Try
        Assert.StartsWith("Usage: AppVCacher.exe <domain> <user> <password>", output.ToString())
        ' The usage path returns before anything is logged, so the log deleted by the constructor
        ' stays absent.
        Assert.False(File.Exists(logFile))
    End Sub

    <Fact>
    Public Sub EmptyPasswordClosesTheWindowAfterTheLogonError()
        ' With an empty password, Connect adds no session, so a logon error follows and the window
        ' closes.
        RunUntilTheWindowCloses("CORP", "carol", "")
        Dim log = File.ReadAllText(logFile)
        Assert.Contains("Starting RDP Connection for  CORP\carol", log)
        Assert.DoesNotContain("logged on", log)
        Assert.Equal(3, File.ReadAllLines(table).Length)
    End Sub

    <Fact>
    Public Sub WholeRunLogsOnWaitsLogsOffItsOwnSessionAndCloses()
        ' With a single row, the new session gets id 2, the highest id plus one.
        File.WriteAllLines(table, {"1 WORKGROUP admin"})
        Dim watch = Stopwatch.StartNew()
        RunUntilTheWindowCloses("CORP", "alice", "secret", "3000")
        Assert.True(watch.ElapsedMilliseconds >= 10000)
        Dim log = File.ReadAllText(logFile)
        For Each line In {"Starting RDP Connection for  CORP\alice", "TimeoutinMS increased to minimum value - 10000",
                          "CORP\alice successfully logged on", "Successfully logged off CORP\alice Return Code: 2"}
            Assert.Contains(line, log)
        Next
        Assert.Equal({"1 WORKGROUP admin"}, File.ReadAllLines(table))
    End Sub

    <Fact>
    Public Sub ListUsersLogsOffOnlyTheSessionWhoseDomainAndUserMatchInAnyCase()
        ' The "corp ALICE" row matches CORP and alice when case is ignored, so its id 2 is
        ' returned and the row is removed.
        Assert.Equal("2", CStr(EnumerateRDUsers.Program.ListUsers(Environment.MachineName, "CORP", "alice")))
        Assert.Equal({"1 WORKGROUP admin", "3 CORP bob"}, File.ReadAllLines(table))
        ' admin appears only under WORKGROUP, so nothing matches, Nothing is returned and the
        ' table is left as it was.
        Assert.Null(EnumerateRDUsers.Program.ListUsers(Environment.MachineName, "CORP", "admin"))
        Assert.Equal({"1 WORKGROUP admin", "3 CORP bob"}, File.ReadAllLines(table))
    End Sub

    <Fact>
    Public Sub LogoffSessionIsTrueOnlyForASessionInTheTable()
        ' The first call removes row 3 and returns True; the second finds no such id and returns
        ' False.
        Assert.True(EnumerateRDUsers.Program.LogoffSession(Environment.MachineName, 3))
        Assert.False(EnumerateRDUsers.Program.LogoffSession(Environment.MachineName, 3))
        Assert.Equal({"1 WORKGROUP admin", "2 corp ALICE"}, File.ReadAllLines(table))
    End Sub

End Class

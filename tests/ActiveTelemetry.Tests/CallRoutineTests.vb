Imports Xunit

''' <summary>
''' Runs the program without cloud data, so Node points it at a listener that never answers; only
''' the database side of the cycle can be observed.
''' </summary>
Public Class CallRoutineTests
    ''' <summary>
    ''' Each test appends its own VALUES tuples; the expected texts take them as IDKey 1, 2 and 3 in
    ''' the order written.
    ''' </summary>
    Private Const Rows As String = "INSERT INTO API (Batch, Client, ClientCode, APIKey, SecretKey, LastAPICall, TelemetryReady, Done) VALUES "

    <Fact>
    Public Sub ADoneRowKeepsTheNodeIdle()
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 's', '2026-01-01 00:00:00', 1, 1), (1, 'Beta', '200', 'k', 's', '2026-01-01 00:00:00', 1, 0);")
            Program.Start("B=1;0")
            Threading.Thread.Sleep(10000)
            ' Both rows are expected unchanged: TelemetryReady stays 1 and CycleStarted stays
            ' NULL, which ifnull shows as an empty field, although only the first row is Done.
            Assert.Equal("1:1: 2:1:", Program.Scalar("SELECT group_concat(IDKey || ':' || TelemetryReady || ':' || ifnull(CycleStarted, ''), ' ') FROM API"))
        End Using
    End Sub

    <Fact>
    Public Sub ABatchWhoseRowsAreAllTakenIsResetAndItsFirstRowTaken()
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 's', '2026-01-01 00:00:00', 0, 0), (1, 'Beta', '200', 'k', 's', '2026-01-01 00:00:00', 0, 0), (2, 'Gamma', '300', 'k', 's', '2026-01-01 00:00:00', 0, 0);")
            Program.Start("B=1;0")
            ' Both batch-1 rows start with TelemetryReady 0; row 1 is expected taken again (0 with
            ' a cycle started), row 2 set back to 1, and row 3 of batch 2 left alone.
            Program.WaitFor("1:0:1 2:1:0 3:0:0", "SELECT group_concat(IDKey || ':' || TelemetryReady || ':' || (CycleStarted IS NOT NULL), ' ') FROM API")
        End Using
    End Sub

    <Fact>
    Public Sub ABatchWithNoRowsLeavesTheNodeIdle()
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 's', '2026-01-01 00:00:00', 1, 0);")
            ' Batch 2 has no rows; after ten seconds to settle, the next five may use under 200
            ' ticks (two seconds of processor time), which a loop that kept resetting the empty
            ' batch would exceed.
            Dim Running As Process = Program.Start("B=2;0")
            Threading.Thread.Sleep(10000)
            Dim Used As Long = ProcessorTicks(Running)
            Threading.Thread.Sleep(5000)
            Assert.True(ProcessorTicks(Running) - Used < 200, "The node resets its empty batch again and again")
        End Using
    End Sub

    ' The processor time that a running program has used, in Linux's clock ticks (a hundredth of a second).
    Private Shared Function ProcessorTicks(Running As Process) As Long
        ' Indexes 13 and 14 are stat's utime and stime; splitting on spaces keeps that count only
        ' while the process name in the second field has no space.
        Dim Stat() As String = IO.File.ReadAllText("/proc/" & Running.Id & "/stat").Split(" "c)
        Return CLng(Stat(13)) + CLng(Stat(14))
    End Function
End Class

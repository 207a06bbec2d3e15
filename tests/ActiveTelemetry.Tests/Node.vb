Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

' One program at a time: each test waits on its program within bounds, on a machine of two cores.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Runs the built program as it starts, in a temporary working folder with a fresh ActiveCloud.db,
' its APIServer setting pointed at a loopback port.
Public Class Node
    Implements IDisposable

    ''' <summary>
    ''' A unique temporary folder per Node keeps each test's files and database apart; Dispose
    ''' deletes it with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "node-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Processes As New List(Of Process)
    ''' <summary>
    ''' Set only when no cloud data is given.
    ''' </summary>
    Private Silent As TcpListener

    Public Sub New(SetupSQL As String, Optional CloudData As String = Nothing)
        Directory.CreateDirectory(Folder)
        Dim Built As String = AppDomain.CurrentDomain.BaseDirectory
        For Each Name As String In Directory.GetFiles(Built).Where(Function(F) F.EndsWith(".exe") OrElse F.EndsWith(".dll") OrElse F.EndsWith(".config"))
            File.Copy(Name, Path.Combine(Folder, Path.GetFileName(Name)))
        Next
        ' The schema script and the test's rows run as one batch, so the setup SQL can rely on the
        ' tables existing.
        Execute(File.ReadAllText(Path.Combine(Built, "ActiveCloud.sql")) & SetupSQL)
        Dim Port As Integer
        ' Without cloud data, every API call of the program hangs on a listener that accepts and
        ' never answers.
        If CloudData Is Nothing Then
            Silent = New TcpListener(IPAddress.Loopback, 0) 'Takes the connection and never answers: the call waits
            Silent.Start()
            Port = CType(Silent.LocalEndpoint, IPEndPoint).Port
        Else
            Port = FreePort()
            File.WriteAllText(Path.Combine(Folder, "cloud.json"), CloudData)
            Run("DeviceCloud.exe " & Port & " cloud.json")
            ' Polls every 100 ms for up to 30 s until a TCP connect succeeds; if none does, the
            ' constructor goes on regardless.
            Dim Bound As Date = Now.AddSeconds(30)
            Do Until Listening(Port) OrElse Now > Bound
                Threading.Thread.Sleep(100)
            Loop
        End If
        Dim Config As String = Path.Combine(Folder, "ActiveTelemetry.exe.config")
        File.WriteAllText(Config, File.ReadAllText(Config).Replace("https://api.app2.active-view.eu", "http://127.0.0.1:" & Port))
    End Sub

    Public Function Start(Argument As String) As Process
        ' The argument is quoted so B=<batch>;<dotags>;<routine> reaches the program whole; the
        ' process is returned so a test can watch it, as CallRoutineTests does for processor time.
        Run("ActiveTelemetry.exe """ & Argument & """")
        Return Processes.Last()
    End Function

    Private Sub Run(Arguments As String)
        ' Every process runs under mono with the temporary folder as its working directory.
        Processes.Add(Process.Start(New ProcessStartInfo("mono", Arguments) With {.WorkingDirectory = Folder, .UseShellExecute = False}))
    End Sub

    Private Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    Private Shared Function Listening(Port As Integer) As Boolean
        Try
            Using Client As New TcpClient("127.0.0.1", Port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Public Sub Execute(SQL As String)
        ' A fresh connection per call sees what the running program has written so far.
        Using Connection As New SqliteConnection("Data Source=" & Path.Combine(Folder, "ActiveCloud.db"))
            Connection.Open()
            Using Command As New SqliteCommand(SQL, Connection)
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' The first value of the first row, as text ("" for none or NULL).
    Public Function Scalar(SQL As String) As String
        Using Connection As New SqliteConnection("Data Source=" & Path.Combine(Folder, "ActiveCloud.db"))
            Connection.Open()
            Using Command As New SqliteCommand(SQL, Connection)
                ' The invariant culture keeps numbers such as 28.05 written with a dot on any
                ' machine.
                Return Convert.ToString(Command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
        End Using
    End Function

    ' Waits, within a bound, until the query gives the expected text, and asserts it.
    Public Sub WaitFor(Expected As String, SQL As String, Optional Seconds As Integer = 60)
        Dim Bound As Date = Now.AddSeconds(Seconds)
        Dim Actual As String = Scalar(SQL)
        ' Polls every quarter second; on timeout the last value read is asserted, so the failure
        ' shows it.
        Do Until Actual = Expected OrElse Now > Bound
            Threading.Thread.Sleep(250)
            Actual = Scalar(SQL)
        Loop
        Xunit.Assert.Equal(Expected, Actual)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Running As Process In Processes
            ' Kills those still running and waits for each to exit, so none is still running in
            ' the folder when it is deleted.
            If Not Running.HasExited Then Running.Kill()
            Running.WaitForExit()
        Next
        ' Stops the silent listener if one was started.
        If Silent IsNot Nothing Then Silent.Stop()
        Directory.Delete(Folder, True)
    End Sub
End Class

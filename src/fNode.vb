Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Runs a telemetry worker form that walks the rows of the API table belonging to one batch, one
''' row at a time. For each row it calls a remote REST service with that row's client code and key
''' pair, then writes sites, assets, routes, tags, patrols, scans, alerts, movements and device
''' properties into the database through ExecuteCommand and the lookup helpers. The batch number, a
''' tag flag and the routine name come from a command-line argument read on load, and the routine
''' decides which fetcher CallRoutine starts for each row. CallRoutine claims a row by clearing its
''' TelemetryReady flag before dispatch, and on their normal paths the async fetchers then call
''' CallRoutine again, or for ALARMS arm the tCycle timer, so rows are processed as a chain rather
''' than in parallel. When no ready row remains, the whole batch is re-armed and the chain starts
''' over from the lowest IDKey, with progress and errors shown newest first in lstFeedback.
''' </summary>
Public Class fNode
    ''' <summary>
    ''' Timer used only on the ALARMS path. APICallV1Async arms it with a 500 ms interval after each
    ''' row, and its tick disables it and runs CallRoutine for the next row.
    ''' </summary>
    Private WithEvents tCycle As New Timer
    Private WithEvents tReset As New Timer
    ''' <summary>
    ''' Batch number from the B= argument. It selects which API rows this instance cycles through
    ''' and which rows a batch reset re-arms, and it stays 0 when no argument supplies it.
    ''' </summary>
    Private Batch As Integer = 0
    ''' <summary>
    ''' Second field of the B= argument. A value of 0 selects the alarm or telemetry source names in
    ''' APICallV1Async and EventData, and any other value selects the tag-read names; APICallV1Async
    ''' writes Scans rows only when it is exactly 1.
    ''' </summary>
    Private DoTags As Integer = 0
    ''' <summary>
    ''' Stays True until the first batch reset, and while True CallRoutine passes a 12-hour backlog
    ''' instead of 1 hour. It is cleared only after the recursive CallRoutine in the reset branch
    ''' returns, so the first row taken after the first reset still gets the 12-hour backlog.
    ''' </summary>
    Private Startup As Boolean = True
    Private PatrolRoutine As Boolean = True
    ''' <summary>
    ''' Third field of the B= argument, matched in upper case by CallRoutine's Select Case. Any
    ''' value not listed there, including this EVENTS default, runs EventData.
    ''' </summary>
    Private Routine As String = "EVENTS"
    ''' <summary>
    ''' drag, mousex and mousey let the form be moved by dragging lstFeedback. mousex and mousey
    ''' hold the cursor's offset from the form's top-left corner, captured on mouse down.
    ''' </summary>
    Private drag As Boolean
    Private mousex As Integer
    Private mousey As Integer

    ''' <summary>
    ''' Reads the batch settings, titles the form, minimises it and starts the first pass.
    ''' Everything after this point is driven by the fetchers and the timer.
    ''' </summary>
    Private Sub fNode_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim FromCommand As Boolean = False
            ' GetCommandLineArgs includes the executable path as element 0, and that element is
            ' scanned like the others. Any element containing B= is taken, and a later match
            ' overwrites an earlier one.
            Dim Arguments() As String = Environment.GetCommandLineArgs()
            If FromCommand = False Then
                For Each Argument As String In Arguments
                    ' Example: B=3;1;PATROLS gives Batch 3, DoTags 1 and Routine PATROLS, while
                    ' B=3;0 keeps Routine at EVENTS. Contains matches B= anywhere in the argument,
                    ' and Replace removes every occurrence of it.
                    If Argument.Contains("B=") Then
                        Argument = Argument.Replace("B=", "")
                        Dim BatchData() As String = Argument.Split(";")
                        ' The text fields are converted implicitly to Integer. A non-numeric
                        ' field, or an argument with no semicolon (BatchData(1) out of range),
                        ' throws into the empty Catch below. That keeps the fields already set and
                        ' stops the scan of later arguments.
                        Batch = BatchData(0)
                        DoTags = BatchData(1)
                        If BatchData.Length > 2 Then Routine = BatchData(2)
                    End If
                Next
            End If

        Catch ex As Exception

        End Try

        Try
            ' Caption and title label carry the batch and routine, so batch 3 running PATROLS ends
            ' with "3 (PATROLS)".
            Me.Text = "ActiveTrack|Telemetry engine " & Batch & " (" & Routine & ")"
            Me.lTitle.Text = "ActiveTrack|Telemetry engine " & Batch & " (" & Routine & ")"
            Me.WindowState = FormWindowState.Minimized
            ' CallRoutine returns as soon as the started fetcher reaches its Await, so Load
            ' completes while the HTTP request is still pending. Only exceptions from
            ' CallRoutine's synchronous part reach this Catch.
            CallRoutine()

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
    End Sub

    Private Sub tCycle_Tick(sender As Object, e As EventArgs) Handles tCycle.Tick
        ' The timer is used as a one-shot: disabling it first means the tick fires once per row.
        ' APICallV1Async re-enables it when its row is finished.
        tCycle.Enabled = False
        Try
            CallRoutine()

        Catch ex As Exception
            ' An exception here is shown in the list, and the timer stays disabled. The chain then
            ' continues only if something else calls CallRoutine.
            Feedback(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Claims the next ready row of this batch and starts the fetcher for Routine, or re-arms the
    ''' batch when none is left. It is called from Load, from tCycle, from the end of each async
    ''' fetcher, and from itself after a reset.
    ''' </summary>
    Private Sub CallRoutine()

        ' If the server connection cannot be made, the pass ends here and no timer is armed, so
        ' the chain stops.
        If ConnectServer() = False Then Exit Sub

        ' Work proceeds only when this lookup returns 0. With the argument order the other
        ' RetrieveValue calls here follow (match column, returned column, match value), this asks
        ' for the IDKey of an API row whose Done equals 1. Setting Done to 1 on any API row
        ' therefore stops every batch at its next pass.
        Dim DoneDev As Double = RetrieveValue("API", "Done", "IDKey", 1)
        If DoneDev = 0 Then
            ' TOP 1 with ORDER BY IDKey takes the lowest ready IDKey, so each round serves the
            ' batch's rows in ascending IDKey order.
            Dim SQL As String = "Select TOP 1 * FROM API WHERE Batch = " & Batch & " AND  TelemetryReady = 1 ORDER BY IDKey"
            ' EOF being True right after the query means no row of this batch is still ready,
            ' which leads to the reset branch.
            Dim APIRS As ADODB.Recordset = RecordsetCreator(SQL)
            If APIRS.EOF = False Then
                ' A NULL in any of these columns cannot be converted to the typed local and throws
                ' before the row is claimed. The row then stays ready, and the exception
                ' propagates to whoever called CallRoutine.
                Dim IDKey As Double = APIRS.Fields("IDKey").Value
                Dim ClientName As String = APIRS.Fields("Client").Value
                Dim ClientCode As String = APIRS.Fields("ClientCode").Value

                Dim LastAPICall As Date = APIRS.Fields("LastAPICall").Value
                Dim APIKey As String = APIRS.Fields("APIKey").Value
                Dim SecretKey As String = APIRS.Fields("SecretKey").Value

                ' The row is marked not ready before its fetcher starts. The next CallRoutine,
                ' triggered when that fetcher finishes, then moves on to the following IDKey
                ' instead of repeating this one.
                ExecuteCommand("Update API SET TelemetryReady = 0 WHERE IDKey = " & IDKey)
                ' Backlog is a negative number of hours: -1 normally and -12 while Startup is
                ' True. Only APICallV1Async uses it to move its window start; PatrolData only
                ' prints its absolute value, and EventData uses My.Settings.Backlog instead.
                Dim Backlog As Integer = -1
                If Startup = True Then Backlog = -12
                Dim APICall As Date = Now
                Dim EventTask As Task
                ' The fetchers are started but not awaited. Each runs synchronously up to its
                ' first Await and then returns a Task, letting CallRoutine close the recordset and
                ' return. The fetcher's continuation later resumes on the UI thread and triggers
                ' the next row itself.
                Select Case Routine
                    Case "ALARMS" : EventTask = APICallV1Async(ClientCode, LastAPICall, APIKey, SecretKey, IDKey, Backlog)
                    Case "PATROLS" : EventTask = PatrolData(ClientCode, LastAPICall, APIKey, SecretKey, IDKey, Backlog)
                    Case "SITES" : EventTask = SiteCalls(ClientCode, APIKey, SecretKey, IDKey)
                    Case "DEVICES" : EventTask = DeviceCalls(ClientCode, APIKey, SecretKey, IDKey)
                    Case "ROUTES" : EventTask = RouteCalls(ClientCode, APIKey, SecretKey, IDKey)
                    Case "TAGS" : EventTask = TagCalls(ClientCode, APIKey, SecretKey, IDKey)
                    ' TAKEON runs both take-on passes synchronously, sites before devices, so that
                    ' devices whose site is registered in the first pass find an IDSite in the
                    ' second. No fetcher is started, and this branch does not call CallRoutine
                    ' again.
                    Case "TAKEON"
                        FixTakeonSites()
                        FixTakeonDevices()
                    ' Any other Routine value falls through to EventData, which also receives the
                    ' client name for its log line.
                    Case Else : EventTask = EventData(ClientCode, ClientName, LastAPICall, APIKey, SecretKey, IDKey, Backlog)
                End Select
            Else
                ' With no ready row left, every row of the batch is re-armed at once and
                ' TelemetryDone is reset. A new round then starts immediately from the lowest
                ' IDKey.
                ExecuteCommand("Update API SET  TelemetryReady = 1, TelemetryDone = 0 WHERE Batch = " & Batch)
                Feedback("************************************************")
                Feedback("BATCH RESET")
                Feedback("************************************************")
                ' The inner pass claims the first re-armed row, starts its fetcher and returns
                ' here. This outer pass's APIRS is closed only after that.
                If RetrieveValue("API", "Batch", "IDKey", Batch) > 0 Then CallRoutine() 'A batch with no rows stays idle
                Startup = False
            End If
            APIRS.Close()
        End If
    End Sub

    ''' <summary>
    ''' Does the same claim-and-dispatch as CallRoutine but always starts APICallV1Async and makes
    ''' no connection check first. On an empty batch it only re-arms the rows and clears Startup,
    ''' without logging or starting a new round. Every error ends in the empty Catch.
    ''' </summary>
    Private Sub EventCalls()
        Try
            Dim DoneDev As Double = RetrieveValue("API", "Done", "IDKey", 1)
            If DoneDev = 0 Then

                Dim APIRS As ADODB.Recordset = RecordsetCreator("Select TOP 1 * FROM API WHERE Batch = " & Batch & " AND  TelemetryReady = 1 ORDER BY IDKey")
                If APIRS.EOF = False Then
                    Dim IDKey As Double = APIRS.Fields("IDKey").Value
                    Dim ClientName As String = APIRS.Fields("Client").Value
                    Dim ClientCode As String = APIRS.Fields("ClientCode").Value
                    Dim LastAPICall As Date = APIRS.Fields("LastAPICall").Value
                    Dim APIKey As String = APIRS.Fields("APIKey").Value
                    Dim SecretKey As String = APIRS.Fields("SecretKey").Value

                    ' The row is claimed before its fetch, as in CallRoutine. APICallV1Async then
                    ' re-arms tCycle, so later rows continue through CallRoutine rather than
                    ' through this method.
                    ExecuteCommand("Update API SET  TelemetryReady = 0 WHERE IDKey = " & IDKey)
                    Dim Backlog As Integer = -1
                    If Startup = True Then Backlog = -12
                    Dim APICall As Date = Now
                    Dim EventTask As Task = APICallV1Async(ClientCode, LastAPICall, APIKey, SecretKey, IDKey, Backlog)
                Else
                    ' The rows are re-armed here, but no new pass is started from this method.
                    ExecuteCommand("Update API SET  TelemetryReady = 1, TelemetryDone = 0 WHERE Batch = " & Batch)
                    Startup = False
                End If
                APIRS.Close()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Registers in Sites, and in Clients when needed, every distinct TakeonSites row whose SiteID
    ''' is not yet known. Each row runs in its own Try, so a bad row is logged and the loop moves
    ''' on; the outer Try covers the query itself.
    ''' </summary>
    Private Sub FixTakeonSites()
        Try
            Dim RS As ADODB.Recordset = RecordsetCreator("SELECT DISTINCT ClientCode, Client, ClientID, Site, SiteID FROM TakeonSites")
            If RS.EOF = False Then
                Do While RS.EOF = False
                    Try
                        ' A NULL column cannot be converted to String, so such a row throws here
                        ' and is only logged.
                        Dim ClientCode As String = RS.Fields("ClientCode").Value
                        Dim ClientID As String = RS.Fields("ClientID").Value
                        Dim Client As String = RS.Fields("Client").Value
                        Dim SiteID As String = RS.Fields("SiteID").Value
                        Dim Site As String = RS.Fields("Site").Value
                        Dim Address As String = ""
                        Dim IDSite As Double = 0
                        ' Rows with an empty SiteID are passed over, and an existing site is left
                        ' untouched, so running the pass twice creates nothing new.
                        If SiteID <> "" Then
                            IDSite = RetrieveValue("Sites", "[Site id]", "IDSite", SiteID)
                            If IDSite = 0 Then      'New site
                                If ClientID <> "" Then
                                    Dim IDClient As Double = RetrieveValue("Clients", "ID", "IDClient", ClientID)
                                    If IDClient = 0 Then            'New client
                                        ' The tenant is found from the row's ClientCode. With no
                                        ' tenant the client is not created, IDClient stays 0, and
                                        ' the site is not created either.
                                        Dim IDTenant As Double = RetrieveValue("Tenants", "ID", "IDTenant", ClientCode)
                                        If IDTenant > 0 Then
                                            ' CleanString is applied to the display name and
                                            ' SqlText to the identifier that the lookup right
                                            ' after matches on. The new row is read back at once
                                            ' to get its IDClient.
                                            ExecuteCommand("Insert Into Clients (IDTenant, Client, ID) Values (" & IDTenant & ", '" & CleanString(Client, False, False, False) & "', '" & SqlText(ClientID) & "')")
                                            IDClient = RetrieveValue("Clients", "ID", "IDClient", ClientID)
                                            Feedback("Registered new client " & Client)
                                        End If
                                    End If
                                    If IDClient > 0 Then            'New site
                                        ' Address is empty on this path; SiteCalls is where an
                                        ' address is built from API data.
                                        ExecuteCommand("Insert Into Sites (IDClient, Site, [Site id], Address) Values (" & IDClient & ", '" & CleanString(Site, False, False, False) & "', '" & SqlText(SiteID) & "', '" & CleanString(Address, False, False, False) & "')")
                                        IDSite = RetrieveValue("Sites", "[Site id]", "IDSite", SiteID)
                                        Feedback("Registered new site " & Site)
                                    End If
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        Feedback(ex.Message)

                    End Try
                    ' MoveNext sits outside the inner Try, so a failing row still advances the
                    ' loop instead of being retried forever.
                    RS.MoveNext()
                Loop
            End If
            RS.Close()

        Catch ex As Exception
            Feedback(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Creates Assets rows from the TakeonDevices staging table for devices whose site already
    ''' exists in Sites and whose AssetID is not yet registered. Devices with an unknown site are
    ''' passed over without a log line, unlike DeviceCalls, which logs them.
    ''' </summary>
    Private Sub FixTakeonDevices()
        Try
            Dim RS As ADODB.Recordset = RecordsetCreator("SELECT SiteID, Asset, AssetID, Serial FROM TakeonDevices")
            If RS.EOF = False Then
                Do While RS.EOF = False
                    Try
                        Dim SiteID As String = RS.Fields("SiteID").Value
                        Dim Asset As String = RS.Fields("Asset").Value
                        Dim AssetID As String = RS.Fields("AssetID").Value
                        Dim Serial As String = RS.Fields("Serial").Value

                        Dim IDSite As Double = 0
                        IDSite = RetrieveValue("Sites", "[Site id]", "IDSite", SiteID)
                        If IDSite > 0 Then
                            If AssetID <> "" Then
                                Dim IDAsset As Double = RetrieveValue("Assets", "[Device id]", "IDAsset", AssetID)
                                If IDAsset = 0 Then
                                    ' The ID column is built as "at-" followed by the serial, so
                                    ' serial 1234 gives at-1234. SiteCalls, DeviceCalls and
                                    ' APICallV1Async build it the same way.
                                    ExecuteCommand("Insert Into Assets (IDSite, Asset, [Device id], ID, Serial) Values (" & IDSite & ", '" & CleanString(Asset, False, False, False) & "', '" & SqlText(AssetID) & "', 'at-" & SqlText(Serial) & "', '" & SqlText(Serial) & "')")
                                    Feedback("Registered new asset " & Asset)
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        Feedback(ex.Message)

                    End Try
                    RS.MoveNext()
                Loop
            End If
            RS.Close()

        Catch ex As Exception
            Feedback(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Walks each distinct IDSite and IDTag pair of SiteTags, issuing one ExecuteCommand per pair.
    ''' Any error goes to Feedback and ends the walk.
    ''' </summary>
    Private Sub AssertTags()
        Try
            Dim RS As ADODB.Recordset = RecordsetCreator("Select DISTINCT IDSite, IDTag FROM SiteTags")
            If RS.EOF = False Then
                Do While RS.EOF = False
                    Dim IDSite As Double = RS.Fields("IDSite").Value
                    Dim IDTag As Double = RS.Fields("IDTag").Value
                    ExecuteCommand("Insert Into ")
                    RS.MoveNext()
                Loop
            End If
            RS.Close()

        Catch ex As Exception
            Feedback(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Result of ManageEventType: the EventTypes key of an event name and the alert type it maps
    ''' to. An IDAlertType of 0 means APICallV1Async stores no alert for that event.
    ''' </summary>
    Public Structure IncidentType
        Public IDEventType As Double
        Public IDAlertType As Double
    End Structure

    ''' <summary>
    ''' Looks up an event type by name, creating it on first sight, and returns its ids. If the type
    ''' is flagged Alert but has no alert type yet, one is resolved from its BaseType and written
    ''' back, so RetrieveValueWithInput runs only until a nonzero IDAlertType has been stored.
    ''' </summary>
    Private Function ManageEventType(EventType As String) As IncidentType
        Dim ThisType As New IncidentType
        Try
            Dim RS As ADODB.Recordset = RecordsetCreator("Select * FROM EventTypes WHERE EventType = '" & CleanString(EventType, False, False, False) & "'")
            If RS.EOF = True Then
                ' A new type gets BaseType equal to its name with underscores turned into spaces,
                ' so LOW_BATT gives LOW BATT. It is then re-read, so the fields below come from
                ' the stored row.
                ExecuteCommand("Insert Into EventTypes (EventType, BaseType) Values ('" & SqlText(EventType) & "', '" & SqlText(EventType.Replace("_", " ")) & "')")
                RS.Close()
                RS = RecordsetCreator("Select * FROM EventTypes WHERE EventType = '" & CleanString(EventType, False, False, False) & "'")
            End If
            ' Assigning a NULL column to a Double throws, which lands in the Catch below.
            ThisType.IDEventType = RS.Fields("IDEventType").Value
            ThisType.IDAlertType = RS.Fields("IDAlertType").Value
            If RS.Fields("Alert").Value = True And RS.Fields("IDAlertType").Value = 0 Then
                Dim IDAlertType As Double = RetrieveValueWithInput("AlertType", "AlertType", "IDAlertType", RS.Fields("BaseType").Value)
                ExecuteCommand("Update EventTypes SET IDAlertType = " & IDAlertType & " WHERE IDEventType = " & ThisType.IDEventType)
                ThisType.IDAlertType = IDAlertType
            End If
            RS.Close()

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        ' A failure anywhere above returns ThisType with whatever was already filled and 0 for the
        ' rest. APICallV1Async then saves no alert for that packet.
        Return ThisType
    End Function

    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal by doubling each quote, so it's becomes it''s.
    ''' Nothing becomes an empty string, so a missing JSON value is stored as ''.
    ''' </summary>
    Private Function SqlText(Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Accepts only text that parses as a finite invariant-culture number and returns the original
    ''' text trimmed, not a reformatted value. " 12.5 " gives "12.5", while "1,5", an empty string,
    ''' Nothing, NaN or Infinity throw FormatException. NumberStyles.Float allows a sign, a decimal
    ''' point and an exponent but no thousands separator. Where the throw lands depends on the
    ''' caller's Try.
    ''' </summary>
    Private Function SqlNumber(Value As String) As String
        Dim Parsed As Double
        If Value IsNot Nothing AndAlso Double.TryParse(Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Parsed) AndAlso Not Double.IsNaN(Parsed) AndAlso Not Double.IsInfinity(Parsed) Then
            Return Value.Trim()
        End If
        Throw New FormatException("Invalid numeric value: " & Value)
    End Function

    Private Sub lstFeedback_MouseDown(sender As Object, e As MouseEventArgs) Handles lstFeedback.MouseDown
        drag = True
        ' Stores the cursor's offset from the form's corner so the move handler can keep that
        ' offset while dragging.
        mousex = Windows.Forms.Cursor.Position.X - Me.Left
        mousey = Windows.Forms.Cursor.Position.Y - Me.Top
    End Sub

    Private Sub lstFeedback_MouseMove(sender As Object, e As MouseEventArgs) Handles lstFeedback.MouseMove
        If drag = True Then
            ' Screen cursor position minus the stored offset. Grabbing 40 px right of the left
            ' edge keeps the left edge 40 px left of the cursor.
            Me.Top = Windows.Forms.Cursor.Position.Y - mousey
            Me.Left = Windows.Forms.Cursor.Position.X - mousex
        End If
    End Sub
    Private Sub lstFeedback_MouseUp(sender As Object, e As MouseEventArgs) Handles lstFeedback.MouseUp
        drag = False
    End Sub

    ''' <summary>
    ''' Prepends a line made of the time (HH:mm:ss), a tab and the message to lstFeedback, so the
    ''' newest entry is on top, and echoes it to the debug output. It touches a control, so it must
    ''' run on the form's thread; the fetchers reach it after Await, where the WinForms
    ''' synchronization context resumes them on that thread. Any failure, such as a Nothing message,
    ''' is swallowed and nothing is logged.
    ''' </summary>
    Public Sub Feedback(Message As String)
        Try
            If Message.ToUpper.Contains("INSTANCE") = True Then
                Message = Message
            End If
            lstFeedback.Items.Insert(0, Format(Now, "HH:mm:ss") & vbTab & Message)
            Debug.Print(Format(Now, "HH:mm:ss") & vbTab & Message)

        Catch ex As Exception

        End Try
    End Sub

    Private Sub tReset_Tick(sender As Object, e As EventArgs) Handles tReset.Tick
        Try

        Catch ex As Exception

        End Try
    End Sub

#Region "Track"
    ''' <summary>
    ''' Fetches the client's site registry and, for each site, makes sure the owning client, the
    ''' site with a built address and its attached device exist locally. Responses are screened in a
    ''' fixed order before parsing, and each site runs in its own Try. CallRoutine is called after
    ''' the Try, so the chain continues even when the request or parsing throws.
    ''' </summary>
    Private Async Function SiteCalls(ClientCode As String, APIKey As String, SecretKey As String, IDKey As Double) As Task
        Try
            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            ' MaxTimeout is in milliseconds, giving 30 seconds per request.
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/registry/site/list?clientId=" & ClientCode)
            Dim LastAPICall As New Date
            Dim APICall As New Date
            LastAPICall = DateAdd(DateInterval.Hour, -24, Now)
            APICall = Now
            LastAPICall = DateAdd(DateInterval.Hour, -2, LastAPICall)
            APICall = DateAdd(DateInterval.Hour, -2, APICall)
            Dim BacklogStart = Format(LastAPICall, "yyyy-MM-ddTHH:mm:ssZ")
            Dim BacklogEnd = Format(APICall, "yyyy-MM-ddTHH:mm:ssZ")
            ' Authentication uses two headers carrying this API row's key pair; every fetcher in
            ' this region sends them the same way.
            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            Dim ApiReceived As String = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            ' Screening treats a Nothing body or an exact "[]" as no data. Comparing Nothing with
            ' "[]" in Visual Basic is a string comparison against "" and does not throw, and the
            ' AllOkay test keeps the ToUpper calls below from running on Nothing.
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If

            If AllOkay = True Then
                ' These are substring checks on the whole body. Any occurrence of FORBIDDEN or
                ' ERROR, in any letter case and even inside a site name, rejects the entire
                ' response.
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If

            If AllOkay = True Then
                ' JArray.Parse needs the body to be a JSON array. An object body throws, and the
                ' outer Catch logs it, so neither closing update below runs.
                Dim Data As JArray = JArray.Parse(ApiReceived)
                Dim DataCount As Integer = Data.Count
                Dim PacketCount As Integer = 0
                For Each Packet As JObject In Data
                    Try
                        Dim StoreClientCode = ""
                        Dim StoreClient = ""
                        Dim SiteCode = ""
                        Dim SiteName = ""
                        Dim AssetID As String = ""
                        Dim AssetName As String = ""
                        Dim Serial As String = ""
                        Dim PhoneNo As String = ""

                        ' Indexing an absent key yields Nothing, and .ToString then throws; the
                        ' per-site Catch logs it and moves to the next site. A JSON null yields a
                        ' value whose ToString is an empty string.
                        StoreClientCode = Packet("companyId").ToString
                        StoreClient = Packet("companyName").ToString
                        SiteCode = Packet("id").ToString
                        SiteName = Packet("name").ToString
                        Dim Site As String = ""
                        Dim SiteData As JObject
                        Dim Address As JObject
                        Dim DeviceData As JObject
                        ' Assigning the token to a JObject variable throws when the value is not
                        ' an object, such as a JSON null. The empty Catch leaves the variable
                        ' Nothing, which the checks below treat as not supplied.
                        Try
                            SiteData = Packet("site")
                        Catch ex As Exception

                        End Try
                        Try
                            Address = Packet("address")
                        Catch ex As Exception

                        End Try
                        Try
                            DeviceData = Packet("deviceData")
                        Catch ex As Exception

                        End Try
                        If Address Is Nothing Then

                        Else
                            Dim buildingNumber As String = Address("buildingNumber").ToString
                            Dim buildingName As String = Address("buildingName").ToString
                            Dim street As String = Address("street").ToString
                            Dim city As String = Address("city").ToString

                            ' Non-empty parts are joined with ", " in the order name, number,
                            ' street, city. Name N, street S and city C give "N, S, C,", because
                            ' Trim removes only the final space and the trailing comma stays.
                            If buildingName <> "" Then Site &= buildingName & ", "
                            If buildingNumber <> "" Then Site &= buildingNumber & ", "
                            If street <> "" Then Site &= street & ", "
                            If city <> "" Then Site &= city & ", "
                            Site = Trim(Site)

                        End If

                        If DeviceData Is Nothing Then

                        Else
                            ' These are converted from JToken to String, and a missing key gives
                            ' Nothing. Nothing compares equal to an empty string below, so a site
                            ' without device data creates no asset.
                            AssetID = DeviceData("id")
                            AssetName = DeviceData("name")
                            Serial = DeviceData("sn")
                            PhoneNo = DeviceData("phoneNumber")
                        End If

                        Dim IDSite As Double = 0
                        ' Mirrors FixTakeonSites: look the site up by its API id, else find or
                        ' create the client under the tenant of this API row's ClientCode. The
                        ' site is then inserted and its IDSite read back.
                        If SiteCode <> "" Then
                            IDSite = RetrieveValue("Sites", "[Site id]", "IDSite", SiteCode)
                            If IDSite = 0 Then      'New site
                                Dim IDClient As Double = RetrieveValue("Clients", "ID", "IDClient", StoreClientCode)
                                If IDClient = 0 Then            'New client
                                    Dim IDTenant As Double = RetrieveValue("Tenants", "ID", "IDTenant", ClientCode)
                                    If IDTenant > 0 Then
                                        ExecuteCommand("Insert Into Clients (IDTenant, Client, ID) Values (" & IDTenant & ", '" & CleanString(StoreClient, False, False, False) & "', '" & SqlText(StoreClientCode) & "')")
                                        IDClient = RetrieveValue("Clients", "ID", "IDClient", StoreClientCode)
                                        Feedback("Registered new client " & StoreClient)
                                    End If
                                End If
                                If IDClient > 0 Then            'New site
                                    ExecuteCommand("Insert Into Sites (IDClient, Site, [Site id], Address) Values (" & IDClient & ", '" & CleanString(SiteName, False, False, False) & "', '" & SqlText(SiteCode) & "', '" & CleanString(Site, False, False, False) & "')")
                                    IDSite = RetrieveValue("Sites", "[Site id]", "IDSite", SiteCode)
                                    Feedback("Registered new site " & SiteName)
                                End If
                            End If
                        End If

                        ' The asset is attached to the resolved site only if its [Device id] is
                        ' not yet known. An existing asset is not moved or renamed here.
                        If IDSite > 0 Then
                            If AssetID <> "" Then
                                Dim IDAsset As Double = RetrieveValue("Assets", "[Device id]", "IDAsset", AssetID)
                                If IDAsset = 0 Then
                                    ExecuteCommand("Insert Into Assets (IDSite, Asset, [Device id], ID, Serial) Values (" & IDSite & ", '" & CleanString(AssetName, False, False, False) & "', '" & SqlText(AssetID) & "', 'at-" & SqlText(Serial) & "', '" & SqlText(Serial) & "')")
                                    Feedback("Registered new asset " & AssetName)
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        Feedback(ex.Message)

                    End Try
                Next
                ' The cycle is closed on both branches, with CycleEnded and APIReturned taking the
                ' database's current time.
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            Else
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        ' Sits outside the Try, so the next row is claimed even after a failure here.
        CallRoutine()
    End Function

    ''' <summary>
    ''' Fetches the client's device registry and adds each unknown device to Assets under its
    ''' already known site, storing serial and IMEI. Sites are never created here; a device whose
    ''' site is unknown is only logged. There is no per-device Try, so one entry that throws ends
    ''' the remaining devices through the outer Catch.
    ''' </summary>
    Private Async Function DeviceCalls(ClientCode As String, APIKey As String, SecretKey As String, IDKey As Double) As Task
        Dim ApiReceived As String = ""
        Try
            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/registry/device/list?clientId=" & ClientCode)
            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            ApiReceived = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If AllOkay = True Then
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If
            If AllOkay = True Then
                Dim Data As JArray = JArray.Parse(ApiReceived)
                Dim DataCount As Integer = Data.Count
                Dim PacketCount As Integer = 0
                For Each ThisRequest As JObject In Data
                    ' A missing siteId, id, name, serialNumber or imei key makes .ToString throw
                    ' here.
                    Dim ThisSite As String = ThisRequest("siteId").ToString
                    Dim AssetID As String = ThisRequest("id").ToString
                    Dim AssetName As String = ThisRequest("name").ToString
                    Dim Serial As String = ThisRequest("serialNumber").ToString
                    Dim IMEI As String = ThisRequest("imei").ToString

                    If ThisSite <> "" Then
                        If AssetID <> "" Then
                            ' The asset lookup comes first, so an already registered device costs
                            ' no site lookup, and existing assets are left as they are.
                            Dim IDAsset As Double = RetrieveValue("Assets", "[Device id]", "IDAsset", AssetID)
                            If IDAsset = 0 Then
                                Dim IDSite As Double = RetrieveValue("Sites", "[Site id]", "IDSite", ThisSite)
                                If IDSite > 0 Then
                                    ExecuteCommand("Insert Into Assets (IDSite, Asset, [Device id], ID, Serial, IMEI) Values (" & IDSite & ", '" & CleanString(AssetName, False, False, False) & "', '" & SqlText(AssetID) & "', 'at-" & SqlText(Serial) & "', '" & SqlText(Serial) & "', '" & SqlText(IMEI) & "')")
                                    Feedback("Added asset " & AssetName)
                                Else
                                    Feedback("Unknown site " & ThisSite)
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        ' Runs whether or not the fetch succeeded, continuing the chain.
        CallRoutine()
    End Function

    ''' <summary>
    ''' Fetches the client's routes and, for each route whose site is known, ensures a Routes row
    ''' and expands its timetable into RouteScheduling rows keyed by route, day name and start time.
    ''' Routes with an unknown site are passed over without a log line. Schedule errors are caught
    ''' per route, but an entry missing siteId, id or name ends the whole list through the outer
    ''' Catch.
    ''' </summary>
    Private Async Function RouteCalls(ClientCode As String, APIKey As String, SecretKey As String, IDKey As Double) As Task
        Try
            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/registry/route/list?clientId=" & ClientCode)
            Dim ApiReceived As String
            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            ApiReceived = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If AllOkay = True Then
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If
            If AllOkay = True Then
                Dim Data As JArray = JArray.Parse(ApiReceived)
                Dim DataCount As Integer = Data.Count
                Dim PacketCount As Integer = 0
                For Each Record As JObject In Data
                    Dim ThisSite As String = Record("siteId").ToString
                    Dim RouteID As String = Record("id").ToString
                    Dim Routename As String = Record("name").ToString

                    Dim IDSite As Double = RetrieveValue("Sites", "[Site id]", "IDSite", ThisSite)
                    If IDSite > 0 Then
                        ' RouteID is the API's id. The Routes row is looked up by it before and
                        ' after the insert, so IDRoute is the local key the schedule rows use.
                        Dim IDRoute As Double = RetrieveValue("Routes", "RouteID", "IDRoute", RouteID)
                        If IDRoute = 0 Then
                            ExecuteCommand("Insert Into Routes (IDSite, Route, RouteID) values (" & IDSite & ", '" & CleanString(Routename, False, False, False) & "', '" & CleanString(RouteID, False, False, False) & "')")
                            IDRoute = RetrieveValue("Routes", "RouteID", "IDRoute", RouteID)
                            Feedback("Added route " & Routename)
                        End If
                        Dim Testpoints As JToken
                        Try
                            Testpoints = Record("controlPoints")
                            If Testpoints.Type <> JTokenType.Null Then
                                Testpoints = Testpoints
                            End If
                        Catch ex As Exception

                        End Try

                        If IDRoute > 0 Then
                            Try
                                ' This line throws when timeTable is missing, and the Catch below
                                ' logs it before the next route. A schedule value that is not an
                                ' array also throws on assignment.
                                Dim RouteSchedule As JArray = Record("timeTable")("schedule")
                                'Type can be REPEAT (every day of the week, starting with MONDAY) or a single day
                                For Each Dailytime As JObject In RouteSchedule
                                    ' Each element of timeTablePoints adds one start time, with
                                    ' its duration, to the day or days named by the entry's type.
                                    Dim RouteType As String = Dailytime("type").ToString
                                    If RouteType.ToUpper = "REPEAT" Then RouteType = RouteType
                                    For Each RouteStart As JObject In CType(Dailytime("timeTablePoints"), JArray)
                                        Dim StartAt As String = RouteStart("startAt").ToString
                                        Dim Duration As String = RouteStart("duration")
                                        ' A single-day entry is stored with the API's day text as
                                        ' DayName. REPEAT fans out to all seven names below, so
                                        ' one REPEAT point starting at 22:00 yields seven rows,
                                        ' MONDAY to SUNDAY.
                                        If RouteType <> "REPEAT" Then
                                            ' The existence check on route, day and start means
                                            ' re-running the routine adds only new slots. The
                                            ' duration of an existing slot is not updated.
                                            Dim IDSchedule As Double = RetrieveData("Select IDSchedule FROM RouteScheduling WHERE IDRoute = " & IDRoute & " AND DayName = '" & SqlText(RouteType) & "' AND Start = '" & SqlText(StartAt) & "'", "IDSchedule", False, False)
                                            If IDSchedule = 0 Then
                                                ' Duration passes through SqlNumber, so a missing or
                                                ' non-numeric duration throws and abandons the rest
                                                ' of this route's schedule. Rows already inserted
                                                ' stay in place.
                                                ExecuteCommand("Insert Into RouteScheduling (IDRoute, DayName, Start, Duration) Values (" & IDRoute & ", '" & SqlText(RouteType) & "', '" & SqlText(StartAt) & "', " & SqlNumber(Duration) & ")")
                                                Feedback("Added scheduled " & Routename & " >>> " & RouteType & " " & StartAt)
                                            End If
                                        Else
                                            Dim DayName() As String = {"MONDAY", "TUESDAY", "WEDNESDAY", "THURSDAY", "FRIDAY", "SATURDAY", "SUNDAY"}
                                            For Each ThisDay As String In DayName
                                                Dim IDSchedule As Double = RetrieveData("Select IDSchedule FROM RouteScheduling WHERE IDRoute = " & IDRoute & " AND DayName = '" & ThisDay & "' AND Start = '" & SqlText(StartAt) & "'", "IDSchedule", False, False)
                                                If IDSchedule = 0 Then
                                                    ExecuteCommand("Insert Into RouteScheduling (IDRoute, DayName, Start, Duration) Values (" & IDRoute & ", '" & ThisDay & "', '" & SqlText(StartAt) & "', " & SqlNumber(Duration) & ")")
                                                    Feedback("Added scheduled " & Routename & " >>> " & ThisDay & " " & StartAt)
                                                End If
                                            Next
                                        End If

                                    Next
                                Next
                            Catch ex As Exception
                                Feedback(ex.Message)
                            End Try
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        CallRoutine()
    End Function

    ''' <summary>
    ''' Pulls the patrol report for a fixed window around the previous day and updates Required and
    ''' Scanned on patrols that already exist locally for sites with a ReportRecipients row. It also
    ''' records each tag's outcome in SiteTags and PatrolTags; patrol rows are matched here, never
    ''' inserted. Afterwards it recomputes missed counts and status texts across the whole Patrols
    ''' table, whether or not the fetch returned data.
    ''' </summary>
    Private Async Function PatrolData(ClientCode As String, LastAPICall As Date, APIKey As String, SecretKey As String, IDKey As Double, Backlog As Integer) As Task
        Dim ApiReceived As String = ""
        Try
            Dim APICall As New Date
            Dim OriginalCall As New Date
            APICall = Now
            OriginalCall = Now
            ' Window for a call at 14:30 on day D: APICall becomes D-1 05:00, and OriginalCall
            ' becomes D 07:00 (one day later, then fixed at 07:00). After the two-hour shift the
            ' request asks for D-1 03:00 to D 05:00, a 26-hour span that does not depend on
            ' LastAPICall or Backlog. Each Format call produces text with a fixed clock time,
            ' which assignment converts back to Date.
            APICall = DateAdd(DateInterval.Day, -1, OriginalCall)
            APICall = Format(APICall, "yyyy-MM-dd 05:00:00")
            OriginalCall = DateAdd(DateInterval.Day, +1, APICall)
            OriginalCall = Format(OriginalCall, "yyyy-MM-dd 07:00:00")
            APICall = DateAdd(DateInterval.Hour, -2, APICall)
            OriginalCall = DateAdd(DateInterval.Hour, -2, OriginalCall)
            ' T and Z are written as literal characters. Every fetcher subtracts two hours from a
            ' bound before labelling it Z, and adds two hours to each incoming timestamp after
            ' stripping its Z.
            Dim BacklogStart = Format(APICall, "yyyy-MM-ddTHH:mm:ssZ")
            Dim BacklogEnd = Format(OriginalCall, "yyyy-MM-ddTHH:mm:ssZ")
            Dim StartedTime As Date = Now
            Dim APIEvent As String = ""
            If DoTags = 0 Then
                APIEvent = "PATROL_FAILED,ALARM,PANIC,CALLME,SAB,TAG_NOT_READ"
            Else
                APIEvent = "READ,TAG_COMPLETED"
            End If
            ' CycleStarted marks the start of this row's work. DoEvents then lets the form repaint
            ' and handle pending messages, including timer ticks, before the request.
            ExecuteCommand("Update API SET CycleStarted = GETDATE() WHERE IDKey = " & IDKey)
            Application.DoEvents()

            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/report/patrol?eventRangeStart=" & BacklogStart & "&eventRangeEnd=" & BacklogEnd & "&clientId=" & ClientCode)

            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            ApiReceived = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If AllOkay = True Then
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If
            ' LastAPICall and LastResponse are written even when the response was rejected, and
            ' for every API row sharing this ClientCode, not just this IDKey.
            ExecuteCommand("Update API SET LastAPICall = '" & Format(OriginalCall, "yyyy-MM-dd HH:mm:ss") & "', LastResponse = '" & SqlText(ResponseToSave) & "' WHERE ClientCode = '" & ClientCode & "'")
            Dim EventCount As Integer = 0
            Dim PatrolCount As Integer = 0
            If AllOkay = True Then
                ' APIReturned and LastAPIData are set only for accepted responses, and LastAPIData
                ' takes the window end, OriginalCall.
                ExecuteCommand("Update API SET APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                ExecuteCommand("Update API SET LastAPIData = '" & Format(OriginalCall, "yyyy-MM-dd HH:mm:ss") & "' WHERE ClientCode = '" & ClientCode & "'")
                Application.DoEvents()

                Try
                    Feedback("-----> " & ClientCode & " " & Format(OriginalCall, "dd/MM/yyyy HH:mm:ss") & " = " & Math.Abs(Backlog) & " hrs")
                    Dim Data As JArray = JArray.Parse(ApiReceived)
                    Dim DataCount As Integer = Data.Count
                    For Each Record As JObject In Data
                        EventCount += 1
                        Dim IDPatrol As Double = 0
                        Dim TestRecord As String = Record.ToString
                        Dim ThisSiteName As String = ""
                        Dim ThisSiteID As String = ""
                        Dim RouteID As String = ""
                        Dim SiteName As String = ""
                        Dim PatrolID As String = ""
                        Dim TotalTags = 0
                        Dim ScannedTags = 0
                        Dim IDRoute As Double = 0
                        ' Each record is one patrol run and is handled in its own Try, so a bad
                        ' record is logged and the rest continue.
                        Try
                            ' For start and end, T is replaced by a space and Z dropped before
                            ' conversion to Date, then two hours are added, so 08:00:00Z is stored
                            ' as 10:00. A missing start makes Replace throw, and the record is
                            ' logged and skipped.
                            Dim PatrolStart As String = Record("start")
                            Dim PatrolEnd As String = Record("end")
                            PatrolStart = PatrolStart.Replace("T", " ")
                            PatrolStart = PatrolStart.Replace("Z", "")
                            Dim ThisPatrolStart As Date = PatrolStart
                            ThisPatrolStart = DateAdd(DateInterval.Hour, 2, ThisPatrolStart)
                            PatrolEnd = PatrolEnd.Replace("T", " ")
                            PatrolEnd = PatrolEnd.Replace("Z", "")
                            Dim ThisPatrolEnd As Date = PatrolEnd
                            ThisPatrolEnd = DateAdd(DateInterval.Hour, 2, ThisPatrolEnd)
                            PatrolID = Record("patrolId")
                            ' Site, route, tags and counts are each read in their own Try, so a
                            ' record missing one of them keeps the empty or zero default instead
                            ' of being dropped.
                            Try
                                ThisSiteID = Record("site")("id")
                                If ThisSiteID = "36718" Or ThisSiteID = "" Then
                                    Record = Record
                                End If
                            Catch ex As Exception
                                '!!! SOME RECORDS SAY unknown but no site object
                            End Try

                            Try
                                RouteID = Record("route")("id")
                            Catch ex As Exception
                                '!!! Some records don't have route
                            End Try
                            Try
                                SiteName = Record("route")("name")
                            Catch ex As Exception
                                '!!! Some records don't have route
                            End Try
                            Dim Tags As JArray
                            Try
                                Tags = Record("tags")
                            Catch ex As Exception

                            End Try
                            Try
                                TotalTags = Record("totalTags")
                            Catch ex As Exception

                            End Try
                            Try
                                ScannedTags = Record("scannedTags")
                            Catch ex As Exception

                            End Try
                            ' A record whose route id is not in Routes is logged as missing
                            ' routes; RouteCalls is what fills that table.
                            IDRoute = RetrieveValue("Routes", "RouteID", "IDRoute", RouteID)
                            If IDRoute > 0 Then
                                ' The site comes from the local route, not from the record's site
                                ' object, so patrols attach to the route's registered site.
                                Dim IDSite As Double = RetrieveValue("Routes", "IDRoute", "IDSite", IDRoute)
                                Dim IDReportRecipient As Double = RetrieveValue("ReportRecipients", "IDSite", "IDSite", IDSite)
                                If IDReportRecipient > 0 Then       'Only manage those sites we are reporting
                                    ' Patrols are matched on route and shifted start time to the
                                    ' second, so a start that differs by one second is reported as
                                    ' a missing patrol.
                                    IDPatrol = RetrieveData("Select IDPatrol FROM Patrols WHERE IDRoute = " & IDRoute & " AND PatrolStart = '" & Format(ThisPatrolStart, "yyyy-MM-dd HH:mm:ss") & "'", "IDPatrol", False, False)
                                    If IDPatrol > 0 Then
                                        PatrolCount += 1
                                        ' Required and Scanned are overwritten with the API counts
                                        ' on every run, so the latest report wins.
                                        ExecuteCommand("Update Patrols SET Required = " & TotalTags & ", Scanned = " & ScannedTags & " WHERE IDPatrol = " & IDPatrol)
                                        If Tags Is Nothing Then

                                        Else
                                            ' Each tag defaults to the patrol start time and "Not
                                            ' scanned". A present arrived time replaces the time,
                                            ' a present status replaces the text, and a missing or
                                            ' empty status is set back to "Not scanned".
                                            For Each Tag As JObject In Tags
                                                Dim TagName As String = ""
                                                Dim TagDate As Date = ThisPatrolStart
                                                Dim Status As String = "Not scanned"
                                                Try
                                                    TagName = Tag("name")
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    Status = Tag("status")
                                                Catch ex As Exception

                                                End Try
                                                Try
                                                    Dim TagScanned As String = Tag("arrived")
                                                    TagScanned = TagScanned.Replace("T", " ")
                                                    TagScanned = TagScanned.Replace("Z", "")
                                                    TagDate = DateAdd(DateInterval.Hour, 2, CDate(TagScanned))
                                                Catch ex As Exception

                                                End Try
                                                If Status = "" Then Status = "Not scanned"
                                                ' Tags are keyed by site and name. A tag with no
                                                ' name is not created, so its IDTag stays 0 for the
                                                ' PatrolTags check below.
                                                Dim IDTag As Double = RetrieveData("Select * FROM SiteTags WHERE IDSite = " & IDSite & " AND TagName = '" & CleanString(TagName, False, False, False) & "'", "IDTag", False, False)
                                                If IDTag = 0 Then
                                                    If TagName <> "" Then
                                                        ExecuteCommand("Insert Into SiteTags (IDSite, TagName) Values (" & IDSite & ", '" & CleanString(TagName, False, False, False) & "')")
                                                        IDTag = RetrieveData("Select * FROM SiteTags WHERE IDSite = " & IDSite & " AND TagName = '" & CleanString(TagName, False, False, False) & "'", "IDTag", False, False)
                                                        Feedback("Added tag " & TagName)
                                                    End If
                                                End If
                                                ' One PatrolTags row is kept per patrol and tag.
                                                ' Once inserted it is not updated by later runs,
                                                ' apart from the READ rename further down.
                                                Dim IDPatrolTag As Double = RetrieveData("Select IDTags FROM PatrolTags WHERE IDPatrol = " & IDPatrol & " AND IDTag = " & IDTag, "IDTags", False, False)
                                                If IDPatrolTag = 0 Then
                                                    ' ReadStart and ReadEnd both get the single arrival
                                                    ' time.
                                                    ExecuteCommand("Insert Into PatrolTags (IDPatrol, IDTag, ReadStart, ReadEnd, Status) Values (" & IDPatrol & ", " & IDTag & ", '" & Format(TagDate, "yyyy-MM-dd HH:mm:ss") & "','" & Format(TagDate, "yyyy-MM-dd HH:mm:ss") & "', '" & CleanString(Status, False, False, False) & "')")
                                                    Feedback("Scanned tag " & TagName)
                                                End If
                                            Next
                                        End If

                                    Else
                                        Record = Record
                                        Feedback("Missing patrol " & ClientCode)
                                    End If
                                End If
                            Else
                                Record = Record
                                Feedback("Missing routes " & ClientCode)
                            End If
                            Application.DoEvents()


                        Catch ex As Exception
                            Feedback(ex.Message)

                        End Try
                    Next
                Catch ex As Exception
                    Feedback(ex.Message)
                End Try

                ' EventCount counts every record in the response; PatrolCount counts only those
                ' matched to an existing local patrol.
                Feedback(EventCount & " events processed, " & PatrolCount & " patrols managed")
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE() WHERE IDKey = " & IDKey)
                Application.DoEvents()

            Else
                ApiReceived = ApiReceived
            End If
            ' This block runs after every fetch that raised no exception, data or not, and over
            ' all rows of Patrols and PatrolTags rather than just this client's. Assets are
            ' matched to patrols by site only, for patrols whose IDAsset is still 0.
            ExecuteCommand("UPDATE Patrols SET IDAsset = Assets.IDAsset FROM Patrols INNER JOIN Assets ON Patrols.IDSite = Assets.IDSite WHERE (Patrols.IDAsset = 0) AND (Patrols.IDSite > 0)")
            ' Tag statuses stored as READ are renamed Scanned before the counts are used.
            ExecuteCommand("UPDATE PatrolTags SET Status = 'Scanned' WHERE Status = 'READ'")
            Feedback("Update missed tags")
            ' Missed is recomputed from the current counts before the status rules, which depend
            ' on it.
            ExecuteCommand("Update Patrols Set Missed = Required - Scanned")
            Feedback("Update patrol statuses")
            ' The status statements run in this order, and later ones overwrite earlier ones.
            ' Scanned 0 of Required 10 stays Failed; 10 of 10 has Missed 0, skips Incomplete and
            ' ends Complete; a partial run is first set Incomplete and may then be raised by the
            ' percentage rule. Patrols with Required 0 match none of these.
            ExecuteCommand("Update Patrols Set Status = 'Failed patrol' WHERE Scanned = 0 AND Required > 0")
            ExecuteCommand("Update Patrols Set Status = 'Incomplete patrol' WHERE Scanned > 0 AND Missed > 0 AND Required > 0")
            ExecuteCommand("Update Patrols Set Status = 'Acceptable patrol' WHERE Scanned > 0 AND (Scanned/Required)*100 > 80 AND Required > 0")
            ExecuteCommand("Update Patrols Set Status = 'Complete patrol' WHERE Scanned = Required AND Required > 0")
        Catch ex As Exception
            Feedback(ex.Message)
            ' On failure, the first 640 characters of the message are saved as LastResponse for
            ' every API row with this ClientCode, and the cycle is closed.
            ExecuteCommand("Update API SET LastResponse = '" & CleanString(Microsoft.VisualBasic.Left(ex.Message, 640), False, False, False) & "' WHERE ClientCode = '" & ClientCode & "'")
            ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE() WHERE IDKey = " & IDKey)

        End Try
        ' Called after the Try, so the chain continues after a failure.
        CallRoutine()
    End Function

    ''' <summary>
    ''' Fetches the client's tag registry and adds to SiteTags each tag not yet known for its site,
    ''' storing the display name, the tag identifier as ID, and the API's own id. Tags are matched
    ''' by identifier within a site, so the same identifier can exist once per site. A tag whose
    ''' site does not resolve to an IDSite above 0 is not stored.
    ''' </summary>
    Private Async Function TagCalls(ClientCode As String, APIKey As String, SecretKey As String, IDKey As Double) As Task
        Try
            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/registry/tag/list?clientId=" & ClientCode)
            Dim ApiReceived As String
            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            ApiReceived = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If AllOkay = True Then
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If
            If AllOkay = True Then
                Dim Data As JArray = JArray.Parse(ApiReceived)
                Dim DataCount As Integer = Data.Count
                Dim PacketCount As Integer = 0
                For Each Record As JObject In Data
                    Dim ThisSite As String = ""
                    ' name, tagIdentifier and id are required: a missing one throws, and the outer
                    ' Catch ends the remaining list. Only site is optional.
                    Dim TagName As String = Record("name").ToString
                    Dim TagNumber As String = Record("tagIdentifier").ToString
                    Dim APITagID As String = Record("id").ToString
                    Try
                        ThisSite = Record("site")("id").ToString
                    Catch ex As Exception

                    End Try
                    Dim IDSite As Double = RetrieveValue("Sites", "[Site id]", "IDSite", ThisSite)
                    If IDSite > 0 Then
                        ' The identifier lookup is scoped to the site and existing tags are left
                        ' unchanged, so a renamed tag keeps its old name.
                        Dim IDTag As Double = RetrieveData("Select IDTag FROM SiteTags WHERE ID = '" & SqlText(TagNumber) & "' AND IDSite = " & IDSite, "IDTag", False, False)
                        If IDTag = 0 Then
                            ExecuteCommand("Insert Into SiteTags (IDSite, TagName, ID, [Tag system id]) values (" & IDSite & ", '" & CleanString(TagName, False, False, False) & "', '" & CleanString(TagNumber, False, False, False) & "', '" & SqlText(APITagID) & "')")
                            Feedback("Added tag " & TagName)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Feedback(ex.Message)
        End Try
        CallRoutine()
    End Function

    ''' <summary>
    ''' Handles the ALARMS routine. It fetches alarm or tag-read events for a window ending now,
    ''' resolves each event to a local site and asset (creating them where it can), and stores GPS
    ''' positions, heartbeats, tag scans or alerts. Events it cannot place are recorded once per
    ''' site in Payloads. Instead of calling CallRoutine it re-arms tCycle, so the next row is
    ''' claimed from a timer tick.
    ''' </summary>
    Private Async Function APICallV1Async(ClientCode As String, LastAPICall As Date, APIKey As String, SecretKey As String, IDKey As Double, Backlog As Integer) As Task
        ' This procedure will contain all the standard event calls
        Dim ApiReceived As String = ""
        Try
            Dim APICall As New Date
            Dim OriginalCall As New Date
            ' The window runs from LastAPICall moved back by Backlog hours to now, with both
            ' bounds shifted back two hours before sending. With LastAPICall 10:00, Backlog -1 and
            ' now 10:05, the request covers 07:00Z to 08:05Z. The shifted end, 08:05, is written
            ' back as LastAPICall, so the next start is 08:05 - 1 - 2 = 05:05 and the windows
            ' overlap. Scans and alerts are checked for existence before each insert.
            OriginalCall = LastAPICall
            APICall = Now
            OriginalCall = DateAdd(DateInterval.Hour, Backlog, OriginalCall)
            OriginalCall = DateAdd(DateInterval.Hour, -2, OriginalCall)
            APICall = DateAdd(DateInterval.Hour, -2, APICall)
            Dim BacklogStart = Format(OriginalCall, "yyyy-MM-ddTHH:mm:ssZ")
            Dim BacklogEnd = Format(APICall, "yyyy-MM-ddTHH:mm:ssZ")
            Dim StartedTime As Date = Now
            Dim APIEvent As String = ""
            ' DoTags picks the sourceNames filter: 0 asks for patrol-failure, alarm, panic and
            ' similar events, and any other value asks for tag reads and completions. The list is
            ' sent as one comma-separated query value.
            If DoTags = 0 Then
                APIEvent = "PATROL_FAILED,ALARM,PANIC,CALLME,SAB,TAG_NOT_READ"
            Else
                APIEvent = "READ,TAG_COMPLETED"
            End If
            ExecuteCommand("Update API SET CycleStarted = GETDATE() WHERE IDKey = " & IDKey)
            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/report/eventAlarm?eventRangeStart=" & BacklogStart & "&eventRangeEnd=" & BacklogEnd & "&clientId=" & ClientCode & "&sourceNames=" & APIEvent)

            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            ApiReceived = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If AllOkay = True Then
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If
            ' Written for every API row with this ClientCode even when the response was rejected,
            ' so a failed call still moves the next window forward.
            ExecuteCommand("Update API SET LastAPICall = '" & Format(APICall, "yyyy-MM-dd HH:mm:ss") & "', LastResponse = '" & SqlText(ResponseToSave) & "' WHERE ClientCode = '" & ClientCode & "'")
            If AllOkay = True Then
                ExecuteCommand("Update API SET APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                ExecuteCommand("Update API SET LastAPIData = '" & Format(APICall, "yyyy-MM-dd HH:mm:ss") & "' WHERE ClientCode = '" & ClientCode & "'")
                Try
                    Feedback("-----> " & ClientCode & " " & Format(OriginalCall, "dd/MM/yyyy HH:mm:ss") & " to " & Format(APICall, "dd/MM/yyyy HH:mm:ss"))
                    Dim Data As JArray = JArray.Parse(ApiReceived)
                    Dim DataCount As Integer = Data.Count
                    Dim PacketCount As Integer = 0
                    ' Each packet runs in its own Try. The Payloads step after that Try runs even
                    ' when it failed, using whatever fields were read before the failure.
                    For Each Packet As JObject In Data
                        PacketCount += 1
                        ' PacketRaw keeps the full JSON text of the event for the Payloads record.
                        Dim PacketRaw As String = Packet.ToString
                        Dim PayLoad As String = ""
                        Dim SystemAssetID As Double = 0
                        Dim ExtractedClientID As Double = 0
                        Dim TagRFID As String = ""
                        Dim TagName As String = ""
                        Dim APIDeviceName As String = ""
                        Dim APIDeviceID As String = ""
                        Dim APIDeviceSerial As String = ""
                        Dim APISiteID As String = ""
                        Dim MyGPSRaw As String = ""
                        Dim APICompanyID As String = ""
                        Dim APICompanyName As String = ""
                        Dim APIClientCode As String = ""
                        Dim ClientName As String = ""
                        Dim APISiteName As String = ""

                        Dim RecordCreationDate As Date
                        Dim RecordReceivedDate As Date
                        Dim EventType As String
                        Try
                            ' creationTime is required. When receivedByAlarmEventServiceTime is
                            ' absent, the creation text, already stripped of T and Z, is used
                            ' instead, and both get the two-hour shift.
                            Dim CreationDate As String = Packet("creationTime")
                            Dim CreationReceived As String = Packet("receivedByAlarmEventServiceTime")

                            CreationDate = CreationDate.Replace("T", " ")
                            CreationDate = CreationDate.Replace("Z", "")
                            RecordCreationDate = CreationDate
                            RecordCreationDate = DateAdd(DateInterval.Hour, 2, RecordCreationDate)

                            CreationReceived = If(CreationReceived, CreationDate).Replace("T", " ")
                            CreationReceived = CreationReceived.Replace("Z", "")
                            RecordReceivedDate = CreationReceived
                            RecordReceivedDate = DateAdd(DateInterval.Hour, 2, RecordReceivedDate)
                            EventType = ""
                            Try
                                ' The device's own event type wins, and eventType is used only
                                ' when deviceEventType is missing or empty. The result is
                                ' upper-cased, so a packet with neither throws there and is
                                ' logged.
                                EventType = Packet("deviceEventType")
                            Catch ex As Exception

                            End Try
                            Try
                                If EventType = "" Then EventType = Packet("eventType")
                            Catch ex As Exception

                            End Try
                            EventType = EventType.ToUpper
                            If EventType Is Nothing Then
                                Try
                                    EventType = Packet("eventType")
                                Catch ex As Exception

                                End Try
                            End If

                            Try
                                APIClientCode = Packet("clientId")
                            Catch ex As Exception

                            End Try
                            Try
                                ' ClientName comes from ImportClientCodes and is used only in the
                                ' Payloads row.
                                If APIClientCode <> "" Then ClientName = RetrieveValue("ImportClientCodes", "client_id", "client_name", APIClientCode)
                            Catch ex As Exception

                            End Try
                            Try
                                APICompanyID = Packet("site")("companyId")
                            Catch ex As Exception

                            End Try
                            Try
                                APICompanyName = Packet("site")("companyName")
                            Catch ex As Exception

                            End Try
                            Try
                                APIDeviceName = Packet("deviceData")("name")
                            Catch ex As Exception

                            End Try
                            Try
                                APIDeviceID = Packet("deviceData")("id")
                            Catch ex As Exception

                            End Try
                            Try
                                APIDeviceSerial = Packet("deviceData")("sn")
                            Catch ex As Exception

                            End Try
                            Try
                                MyGPSRaw = Packet("deviceData")("gps")
                            Catch ex As Exception

                            End Try
                            Try
                                APISiteID = Packet("site")("id")
                            Catch ex As Exception

                            End Try
                            Try
                                APISiteName = Packet("site")("name")
                            Catch ex As Exception

                            End Try
                            Dim IDTag As Double = 0
                            ' tagData supplies the RFID and name. When it gives no rfid,
                            ' deviceData's evtData is used as the RFID instead.
                            If Packet("tagData") Is Nothing Then

                            Else

                                Try
                                    TagRFID = Packet("tagData")("rfid")
                                Catch ex As Exception

                                End Try
                                Try
                                    TagName = Packet("tagData")("name")
                                Catch ex As Exception

                                End Try
                            End If

                            Try
                                If Packet("deviceData") Is Nothing Then

                                Else
                                    If TagRFID = "" Then TagRFID = Packet("deviceData")("evtData")
                                End If
                            Catch ex As Exception
                                '!!! Issue retreiving deviceData
                            End Try

                            ' The tag is looked up by RFID alone, across all sites.
                            If TagRFID <> "" Then IDTag = RetrieveValue("SiteTags", "ID", "IDTag", TagRFID)

                            Dim LocalSiteID As Double = 0
                            Dim AssetID As Double = 0

                            ' Site resolution, first match wins: the API site id in Sites, then
                            ' the site name, then the site of the matched asset. The last resort
                            ' is a new Sites row under the local client whose ID equals the site's
                            ' companyId; a site created this way has no address.
                            If APISiteID <> "" Then LocalSiteID = RetrieveValue("Sites", "[Site id]", "IDSite", APISiteID)
                            Try
                                APISiteName = Packet("site")("name")
                            Catch ex As Exception

                            End Try
                            Try
                                ' Asset resolution, first match wins: [Device id], then serial,
                                ' then an asset registered at the resolved site. This runs before
                                ' the name and asset fallbacks for the site, so only a site found
                                ' by its API id can feed the third step.
                                If APIDeviceID <> "" Then AssetID = RetrieveValue("Assets", "[Device id]", "IDAsset", APIDeviceID)
                                If AssetID = 0 Then
                                    If APIDeviceSerial <> "" Then AssetID = RetrieveValue("Assets", "Serial", "IDAsset", APIDeviceSerial)

                                End If
                                If AssetID = 0 Then
                                    If LocalSiteID > 0 Then AssetID = RetrieveValue("Assets", "IDSite", "IDAsset", LocalSiteID)

                                End If

                            Catch ex As Exception

                            End Try
                            If LocalSiteID = 0 Then
                                If APISiteName <> "" Then
                                    LocalSiteID = RetrieveValue("Sites", "Site", "IDSite", APISiteName)
                                    If LocalSiteID > 0 Then LocalSiteID = LocalSiteID

                                End If
                            End If

                            If LocalSiteID = 0 Then
                                If APISiteName <> "" Then
                                    LocalSiteID = RetrieveValue("Sites", "Site", "IDSite", APISiteName)
                                    If LocalSiteID > 0 Then LocalSiteID = LocalSiteID

                                End If
                            End If

                            If LocalSiteID = 0 Then
                                ' Taking the site from the asset lets an event without a site
                                ' object still be placed when its device is known.
                                If AssetID > 0 Then LocalSiteID = RetrieveValue("Assets", "IDAsset", "IDSite", AssetID)

                            End If

                            If LocalSiteID = 0 Then
                                If APICompanyID <> "" Then
                                    ExtractedClientID = RetrieveValue("Clients", "ID", "IDClient", APICompanyID)
                                    If ExtractedClientID > 0 Then
                                        ' Both name and id pass through CleanString, and the new
                                        ' row is read back by the API site id.
                                        ExecuteCommand("Insert Into Sites (IDClient, Site, [Site id]) Values (" & ExtractedClientID & ", '" & CleanString(APISiteName, False, False, False) & "', '" & CleanString(APISiteID, False, False, False) & "')")
                                        LocalSiteID = RetrieveValue("Sites", "[Site id]", "IDSite", APISiteID)

                                    End If
                                End If
                            End If

                            ' A new asset is created only for events other than PATROL_FAILED that
                            ' have a resolved site and a device id, serial and name all present.
                            ' It is then read back by serial.
                            If AssetID = 0 Then
                                If EventType.ToUpper <> "PATROL_FAILED" Then
                                    If LocalSiteID > 0 Then
                                        If APIDeviceID <> "" And APIDeviceSerial <> "" And APIDeviceName <> "" Then
                                            ExecuteCommand("Insert Into Assets (IDSite, Asset, [Device id], ID, Serial) Values (" & LocalSiteID & ", '" & CleanString(APIDeviceName, False, False, False) & "', '" & SqlText(APIDeviceID) & "', 'at-" & SqlText(APIDeviceSerial) & "', '" & SqlText(APIDeviceSerial) & "')")
                                            AssetID = RetrieveValue("Assets", "Serial", "IDAsset", APIDeviceSerial)
                                        End If
                                    End If

                                End If
                            End If

                            ' PayLoad is set for the asset and then for the site, so when both are
                            ' unknown it ends as "Unknown site" and only the site entry is written
                            ' to Payloads below.
                            If AssetID = 0 Then
                                Feedback("UNKNOWN ASSET " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                PayLoad = "Unknown asset"
                            End If
                            If LocalSiteID = 0 Then
                                Feedback("UNKNOWN SITE " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                PayLoad = "Unknown site"
                            End If
                            If AssetID > 0 Then
                                ' A known asset is moved to whichever site this event resolved to,
                                ' when one was resolved.
                                If LocalSiteID > 0 Then ExecuteCommand("Update Assets SET IDSite = " & LocalSiteID & " WHERE IDAsset = " & AssetID)
                                If MyGPSRaw <> "" Then
                                    If MyGPSRaw <> "None" Then
                                        Dim X As String = ""
                                        Dim Y As String = ""
                                        Dim D As String = ""
                                        Try
                                            ' The gps text is split at commas. The first part's
                                            ' second space-separated token must be an eight-digit
                                            ' year-month-day stamp, its third a time whose
                                            ' fraction after a dot is dropped, and its last token
                                            ' becomes Y. The first space-separated token after the
                                            ' first comma becomes X, so a space right after that
                                            ' comma leaves X empty.
                                            Dim GPSArray() As String = MyGPSRaw.Split(",")
                                            Dim XArray() As String = GPSArray(0).Split(" ")
                                            Dim YArray() As String = GPSArray(1).Split(" ")
                                            Y = XArray(XArray.Length - 1)
                                            X = YArray(0)
                                            Dim DateArray As String = XArray(1)
                                            Dim DateY As String = Microsoft.VisualBasic.Left(DateArray, 4)
                                            DateArray = Microsoft.VisualBasic.Right(DateArray, 4)
                                            Dim DateM As String = Microsoft.VisualBasic.Left(DateArray, 2)
                                            Dim DateD As String = Microsoft.VisualBasic.Right(DateArray, 2)
                                            D = DateY & "-" & DateM & "-" & DateD & " " & XArray(2).Split(".")(0)
                                            D = DateAdd(DateInterval.Hour, 2, CDate(D))
                                        Catch ex As Exception

                                        End Try
                                        ' Only an X containing a dot is saved. X, from after the
                                        ' comma, is stored as Longitude and Y, from before it, as
                                        ' Latitude; both must pass SqlNumber, or the packet is
                                        ' logged and dropped at that point. The asset position and
                                        ' the Movement row both receive the shifted GPS time D.
                                        If X.Contains(".") = True Then
                                            ExecuteCommand("Update Assets SET Longitude = " & SqlNumber(X) & ", Latitude = " & SqlNumber(Y) & ", PositionDate = '" & SqlText(D) & "' WHERE IDAsset = " & AssetID)
                                            ExecuteCommand("Insert Into Movement (IDAsset, Longitude, Latitude, GPSDate) Values (" & AssetID & ", " & SqlNumber(X) & ", " & SqlNumber(Y) & ", '" & SqlText(D) & "')")
                                        End If

                                    End If
                                End If

                                ' TEST events stamp the asset's Heartbeat with the shifted
                                ' creation time.
                                If EventType = "TEST" Then
                                    ExecuteCommand("Update Assets SET Heartbeat = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' WHERE IDAsset = " & AssetID)
                                End If

                                ' Tag reads: an unknown RFID is registered at the resolved site,
                                ' using the RFID as its name if none was given, whatever DoTags
                                ' holds. A Scans row is written only when DoTags is 1, and only
                                ' once per tag, asset and second.
                                If EventType = "READ" Or EventType = "TAG_COMPLETED" Then
                                    If IDTag = 0 Then
                                        If TagName = "" Then TagName = TagRFID
                                        ExecuteCommand("Insert Into SiteTags (IDSite, ID, TagName) Values (" & LocalSiteID & ", '" & SqlText(TagRFID) & "', '" & CleanString(TagName, False, False, False) & "')")
                                        IDTag = RetrieveValue("SiteTags", "ID", "IDTag", TagRFID)
                                    End If
                                    If IDTag > 0 Then
                                        If DoTags = 1 Then
                                            Feedback("************** " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                            Dim IDScan As Double = RetrieveData("Select IDScan FROM Scans WHERE IDTag = " & IDTag & " And IDAsset = " & AssetID & " And Scanned = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND IsAPI = 1", "IDScan", False, False)
                                            If IDScan = 0 Then
                                                ExecuteCommand("Insert Into Scans (IDAsset, IDSite, IDTag, TagNumber, Scanned, IsAPI) Values (" & AssetID & "," & LocalSiteID & "," & IDTag & ",'" & SqlText(TagRFID) & "', '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 1)")
                                                PayLoad = "Scan saved"
                                            End If
                                        End If
                                    Else
                                        Feedback("UNKNOWN TAG " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                    End If
                                Else

                                    ' Every other event type goes through ManageEventType, which
                                    ' may create the EventTypes row. Only types mapped to an alert
                                    ' type store an Alert.
                                    Dim EventRecord As IncidentType = ManageEventType(EventType)
                                    If EventRecord.IDAlertType > 0 Then
                                        Feedback(APIClientCode & vbTab & "************** " & APISiteID & " = " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                        ' Any API alert of the same type, on any asset of the
                                        ' resolved site, started in the same minute counts as
                                        ' already stored. Two panics from different devices at one
                                        ' site at 10:15:05 and 10:15:40 give one alert.
                                        Dim IDAlert As Double = RetrieveData("Select IDAlert FROM Alerts WHERE IsAPI = 1 AND IDAsset IN (Select IDAsset FROM Assets WHERE IDSite = " & LocalSiteID & ") AND IDAlertType = " & EventRecord.IDAlertType & " AND FORMAT(Started, 'yyyy-MM-dd HH:mm') = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm") & "'", "IDAlert", False, False)
                                        If IDAlert = 0 Then
                                            ' Started and Received carry the shifted event times;
                                            ' APICalled is the moment this fetch began.
                                            ExecuteCommand("Insert Into Alerts (IDAsset, IDAlertType, Started, Received, APICalled, IsAPI) Values (" & AssetID & ", " & EventRecord.IDAlertType & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(RecordReceivedDate, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(StartedTime, "yyyy-MM-dd HH:mm:ss") & "', 1)")
                                            Feedback("XXXXXXXXXXXXX " & APISiteID & " = " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                            PayLoad = "Alert saved"
                                        End If
                                    Else
                                        EventType = EventType
                                    End If
                                End If
                            Else
                                If AssetID = 0 Then
                                    Feedback("UNKNOWN ASSET " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                    PayLoad = "Unknown asset"
                                End If
                                If LocalSiteID = 0 Then
                                    Feedback("UNKNOWN SITE " & APISiteName & " >> " & EventType & " " & Format(RecordCreationDate, "dd/MM/yyyy HH:mm:ss"))
                                    PayLoad = "Unknown site"
                                End If
                            End If

                        Catch ex As Exception
                            Feedback(ex.Message)
                        End Try
                        ' Unplaced events are written to Payloads, with the raw packet, at most
                        ' once per API site id and result. Events without a site id are not
                        ' recorded there.
                        If PayLoad.ToUpper.Contains("UNKNOWN") = True Then
                            If PayLoad.ToUpper.Contains("SITE") = True Then
                                If APISiteID <> "" Then
                                    Dim IDPayload As Double = RetrieveData("Select * FROM Payloads WHERE SiteID = '" & SqlText(APISiteID) & "' AND Result = 'Unknown site'", "IDPayload", False, False)
                                    If IDPayload = 0 Then ExecuteCommand("Insert Into Payloads (TenantID, Tenant, ClientID, Client, SiteID, Site, AssetID, Serial, Asset, Raw, Result) Values ('" & ClientCode & "', '" & CleanString(ClientName, False, False, False) & "', '" & CleanString(APICompanyID, False, False, False) & "','" & CleanString(APICompanyName, False, False, False) & "', '" & CleanString(APISiteID, False, False, False) & "','" & CleanString(APISiteName, False, False, False) & "','" & CleanString(APIDeviceID, False, False, False) & "','" & CleanString(APIDeviceSerial, False, False, False) & "','" & CleanString(APIDeviceName, False, False, False) & "','" & CleanString(PacketRaw, False, False, False) & "','" & CleanString(PayLoad, False, False, False) & "')")
                                End If
                            End If
                            If PayLoad.ToUpper.Contains("ASSET") = True Then
                                If APISiteID <> "" Then
                                    Dim IDPayload As Double = RetrieveData("Select * FROM Payloads WHERE SiteID = '" & SqlText(APISiteID) & "' AND Result = 'Unknown asset'", "IDPayload", False, False)
                                    If IDPayload = 0 Then ExecuteCommand("Insert Into Payloads (TenantID, Tenant, ClientID, Client, SiteID, Site, AssetID, Serial, Asset, Raw, Result) Values ('" & ClientCode & "', '" & CleanString(ClientName, False, False, False) & "', '" & CleanString(APICompanyID, False, False, False) & "','" & CleanString(APICompanyName, False, False, False) & "', '" & CleanString(APISiteID, False, False, False) & "','" & CleanString(APISiteName, False, False, False) & "','" & CleanString(APIDeviceID, False, False, False) & "','" & CleanString(APIDeviceSerial, False, False, False) & "','" & CleanString(APIDeviceName, False, False, False) & "','" & CleanString(PacketRaw, False, False, False) & "','" & CleanString(PayLoad, False, False, False) & "')")
                                End If
                            End If
                        End If
                    Next
                    ' Packets records how many events this response held, including those whose
                    ' processing failed.
                    ExecuteCommand("Update API SET Packets = " & PacketCount & " WHERE IDKey = " & IDKey)
                Catch ex As Exception
                    Feedback(ex.Message)
                End Try
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE() WHERE IDKey = " & IDKey)
                ' Both outcomes re-arm the timer, so a rejected or empty response still moves on
                ' to the next row after half a second.
                tCycle.Interval = 500
                tCycle.Enabled = True
            Else
                tCycle.Interval = 500
                tCycle.Enabled = True
            End If

        Catch ex As Exception
            Feedback(ex.Message)
            ' On an exception, the first 640 characters of the message go to LastResponse for
            ' every row of this client, and the cycle is closed.
            ExecuteCommand("Update API SET LastResponse = '" & CleanString(Microsoft.VisualBasic.Left(ex.Message, 640), False, False, False) & "' WHERE ClientCode = '" & ClientCode & "'")
            ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE() WHERE IDKey = " & IDKey)

        End Try
    End Function

    ''' <summary>
    ''' Handles EVENTS and any unlisted routine. It fetches device telemetry, or tag events when
    ''' DoTags is set, for the last My.Settings.Backlog minutes. For each event whose device matches
    ''' a local asset by serial or device id, it records at most one AssetProperties row per event
    ''' type and time, and stores a Movement row when coordinates are present. Events for unknown
    ''' devices are passed over without a log line, and it ends by calling CallRoutine whatever the
    ''' outcome.
    ''' </summary>
    Private Async Function EventData(ClientCode As String, APIName As String, LastAPICall As Date, APIKey As String, SecretKey As String, IDKey As Double, Backlog As Integer) As Task
        ' This procedure will contain all the standard event calls
        Dim ApiReceived As String = ""
        Try
            Dim APICall As New Date
            APICall = LastAPICall
            Dim StartRecord As Date = Now
            ' The window does not depend on LastAPICall or Backlog. With My.Settings.Backlog at 15
            ' and now 10:00, the log shows 09:45 to 10:00 and the request asks for 07:45Z to
            ' 08:00Z. Both values are then shifted back, so StartRecord is 10:00 again when
            ' stored.
            APICall = DateAdd(DateInterval.Minute, 0 - My.Settings.Backlog, StartRecord)
            Dim StartedTime As Date = Now
            Feedback("Calling " & IDKey & vbTab & ClientCode & vbTab & APIName & " = " & Format(APICall, "yyyy-MM-dd HH:mm:ss") & " to " & Format(StartRecord, "yyyy-MM-dd HH:mm:ss"))
            APICall = DateAdd(DateInterval.Hour, -2, APICall)
            StartRecord = DateAdd(DateInterval.Hour, -2, StartRecord)
            Dim BacklogStart = Format(APICall, "yyyy-MM-ddTHH:mm:ssZ")
            Dim BacklogEnd = Format(StartRecord, "yyyy-MM-ddTHH:mm:ssZ")
            APICall = DateAdd(DateInterval.Hour, 2, APICall)
            StartRecord = DateAdd(DateInterval.Hour, 2, StartRecord)
            Dim APIEvent As String = ""
            If DoTags = 0 Then
                APIEvent = "TEST,ACC_CHARGING,CHARGING_END,DISC,CONN,GPRS_WATCHDOG,GSM_WATCHDOG,GPS,LOW_ACC_ON,LOW_ACC_OFF,VERY_LOW_BATT,VERY_LOW_BATT_END"
            Else
                APIEvent = "READ,TAG_COMPLETED,PATROL_REMINDER"
            End If
            ExecuteCommand("Update API SET CycleStarted = GETDATE() WHERE IDKey = " & IDKey)
            Application.DoEvents()
            Dim RestOptions As New RestClientOptions(My.Settings.APIServer)
            RestOptions.MaxTimeout = 30000
            Dim Client As New RestClient(RestOptions)
            Dim Request As New RestRequest("/api/v1/api-proxy-service/api/report/eventAlarm?eventRangeStart=" & BacklogStart & "&eventRangeEnd=" & BacklogEnd & "&clientId=" & ClientCode & "&sourceNames=" & APIEvent)

            Request.AddHeader("X-API-KEY", APIKey)
            Request.AddHeader("X-API-SECRET", SecretKey)
            Dim RESTResponse = Await Client.ExecuteAsync(Request)
            ApiReceived = RESTResponse.Content
            Dim AllOkay As Boolean = True
            Dim ResponseToSave As String = "DATA RETRIEVED"
            If ApiReceived Is Nothing Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If ApiReceived = "[]" Then
                AllOkay = False
                ResponseToSave = "NO DATA"
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
            End If
            If AllOkay = True Then
                If ApiReceived.ToUpper.Contains("FORBIDDEN") = True Then
                    AllOkay = False
                    ResponseToSave = "API KEY NOT VALID"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived = "[]" Then
                    AllOkay = False
                    ResponseToSave = "NO DATA"
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
                If ApiReceived.ToUpper.Contains("ERROR") = True Then
                    AllOkay = False
                    ResponseToSave = ApiReceived
                    Feedback("!!!!!!!!!!!!!! " & ApiReceived)
                    ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE(), APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                End If
            End If
            ExecuteCommand("Update API SET LastAPICall = '" & Format(StartRecord, "yyyy-MM-dd HH:mm:ss") & "', LastResponse = '" & SqlText(ResponseToSave) & "' WHERE ClientCode = '" & ClientCode & "'")
            Dim PacketCount As Integer = 0
            If AllOkay = True Then
                ExecuteCommand("Update API SET APIReturned = GETDATE() WHERE IDKey = " & IDKey)
                ' LastAPICall is stored for every row of this client, but LastAPIData only for
                ' this IDKey.
                ExecuteCommand("Update API SET LastAPIData = '" & Format(StartRecord, "yyyy-MM-dd HH:mm:ss") & "' WHERE IDKey = " & IDKey)
                Application.DoEvents()
                Try
                    Feedback("-----> " & ClientCode & " " & Format(StartRecord, "dd/MM/yyyy HH:mm:ss") & " = " & Math.Abs(My.Settings.Backlog) & " min")
                    Dim Data As JArray = JArray.Parse(ApiReceived)
                    Dim DataCount As Integer = Data.Count
                    For Each Packet As JObject In Data
                        PacketCount += 1
                        Dim PacketRaw As String = Packet.ToString
                        Dim IDType As String = ""
                        Dim SiteTagID As Double = 0
                        Dim AssetID As Double = 0
                        Dim AssetClient As String = ""
                        Dim IDClient As String = ""
                        Dim APIDeviceName As String = ""
                        Dim APIDeviceID As String = ""
                        Dim APIDeviceSerial As String = ""
                        Dim APIPhoneNo As String = ""
                        Dim APISiteID As String = ""
                        Dim APISiteDeviceParentID As String = ""
                        Dim APICompanyID As String = ""
                        Dim APICompanyName As String = ""
                        Dim APIClientCode As String = ""
                        Dim ClientName As String = ""
                        Dim APISiteName As String = ""
                        Dim APIEventID As String = ""
                        Dim APILongitude As String = "0"
                        Dim APILatitude As String = "0"
                        Dim ReadStart As String = ""
                        Dim APIBattery As String = ""
                        Dim APISignal As String = ""
                        Dim RecordCreationDate As Date
                        Dim RecordReceivedDate As Date
                        Dim EventType As String
                        Try
                            ' Times are prepared as in APICallV1Async: T and Z are removed and two
                            ' hours added, and creationTime is required.
                            Dim CreationDate As String = Packet("creationTime")
                            Dim CreationReceived As String = Packet("receivedByAlarmEventServiceTime")
                            CreationDate = CreationDate.Replace("T", " ")
                            CreationDate = CreationDate.Replace("Z", "")
                            RecordCreationDate = CreationDate
                            RecordCreationDate = DateAdd(DateInterval.Hour, 2, RecordCreationDate)
                            CreationReceived = If(CreationReceived, CreationDate).Replace("T", " ")
                            CreationReceived = CreationReceived.Replace("Z", "")
                            RecordReceivedDate = CreationReceived
                            RecordReceivedDate = DateAdd(DateInterval.Hour, 2, RecordReceivedDate)
                            EventType = ""
                            Try
                                EventType = Packet("deviceEventType")
                            Catch ex As Exception

                            End Try
                            Try
                                If EventType = "" Then EventType = Packet("eventType")
                            Catch ex As Exception

                            End Try

                            ' eventId becomes the Legacy key that keeps the same GPS event from
                            ' being stored twice in Movement.
                            APIEventID = Packet("eventId")
                            EventType = EventType.ToUpper
                            If EventType Is Nothing Then
                                Try
                                    EventType = Packet("eventType")
                                Catch ex As Exception

                                End Try
                            End If

                            Try
                                APIClientCode = Packet("clientId")
                            Catch ex As Exception

                            End Try
                            Try
                                If APIClientCode <> "" Then ClientName = RetrieveValue("ImportClientCodes", "client_id", "client_name", APIClientCode)
                            Catch ex As Exception

                            End Try
                            Try
                                APICompanyID = Packet("site")("companyId")
                            Catch ex As Exception

                            End Try
                            Try
                                APICompanyName = Packet("site")("companyName")
                            Catch ex As Exception

                            End Try
                            Try
                                APIDeviceName = Packet("deviceData")("name")
                            Catch ex As Exception

                            End Try
                            Try
                                APIBattery = Packet("deviceData")("BattVol")
                            Catch ex As Exception

                            End Try
                            Try
                                APISignal = Packet("deviceData")("CSQ")
                            Catch ex As Exception

                            End Try
                            Try
                                APIDeviceID = Packet("deviceData")("id")
                            Catch ex As Exception

                            End Try
                            Try
                                APIDeviceSerial = Packet("deviceData")("sn")
                            Catch ex As Exception

                            End Try
                            Try
                                ' mapLon and mapLat become Nothing when their keys are missing.
                                ' Only the longitude is reset to "0" further down, and a longitude
                                ' of exactly "0" means no position is stored.
                                APILongitude = Packet("mapLon")
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                            End Try
                            Try
                                APILatitude = Packet("mapLat")
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                            End Try
                            Try
                                APISiteID = Packet("site")("id")
                            Catch ex As Exception

                            End Try
                            Try
                                APISiteName = Packet("site")("name")
                            Catch ex As Exception

                            End Try
                            Try
                                ' Numbers with a bracketed prefix keep only the text after the
                                ' first ")" and gain a leading 0 if they lack one, so "(+NN)123"
                                ' becomes "0123". The Cell update matches by serial or numeric
                                ' device id; a non-numeric device id makes SqlNumber throw, and
                                ' the empty Catch skips the update.
                                APIPhoneNo = Packet("deviceData")("phoneNumber")
                                If APIPhoneNo <> "" Then
                                    If APIPhoneNo.Contains(")") = True Then
                                        Dim PhoneArray() As String = APIPhoneNo.Split(")")
                                        APIPhoneNo = PhoneArray(1)
                                        If Microsoft.VisualBasic.Left(APIPhoneNo, 1) <> "0" Then
                                            APIPhoneNo = "0" & APIPhoneNo
                                        End If
                                    End If
                                    ExecuteCommand("Update Assets SET Cell = '" & CleanString(APIPhoneNo, False, False, False) & "' WHERE Serial = '" & CleanString(APIDeviceSerial, False, False, False) & "' OR [Device id] = " & SqlNumber(APIDeviceID))
                                End If
                            Catch ex As Exception

                            End Try

                            Dim SiteID As Double = 0
                            ' Empty ids are replaced by the text "0" before the asset lookup.
                            If APISiteID = "" Then APISiteID = 0
                            If APIDeviceID = "" Then APIDeviceID = 0

                            ' Only with a debugger attached is each event echoed with the window
                            ' end time.
                            If Debugger.IsAttached = True Then Feedback("-----> " & Format(StartRecord, "dd/MM/yyyy HH:mm:ss") & " = " & EventType.ToUpper)
                            If ReadStart = "" Then ReadStart = Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss")
                            Dim BatteryVoltage As String = "0.0"
                            Dim Signal As Integer = 0
                            Dim SignalDescription As String = ""
                            Dim SignalQuality As String = ""
                            Dim FailUID As Integer = 0
                            Dim FailSystemAssetID As Integer = 0
                            Dim FailAssetID As Integer = 0
                            Dim FailClientID As Integer = 0
                            Dim FailSiteID As Integer = 0
                            Dim FailClientSiteID As Integer = 0
                            Try
                                ' The battery text loses its mV unit, so "4012mV" gives "4012". A
                                ' missing or empty value leaves "0.0".
                                BatteryVoltage = APIBattery.Replace("mV", "")
                            Catch ex As Exception

                            End Try
                            If BatteryVoltage = "" Then BatteryVoltage = "0.0"
                            Try
                                ' CSQ is read as two comma-separated codes. The first is looked up
                                ' in SignalStrength with IsData = 1 for the dBm figure and its
                                ' Status, and the second with IsData = 0 for another Status.
                                ' Without a comma, the signal stays 0 and both texts stay empty.
                                If APISignal.Contains(",") = True Then
                                    Dim SignalStrengthArray() As String = APISignal.Split(",")
                                    Dim SignalStrength1 As String = SignalStrengthArray(0)
                                    Dim SignalStrength2 As String = SignalStrengthArray(1)
                                    SignalQuality = SignalStrengthArray(1)
                                    Signal = RetrieveData("Select dBm FROM SignalStrength WHERE Value = " & SqlNumber(SignalStrength1) & " AND IsData = 1", "dBm", False, False)
                                    SignalDescription = RetrieveData("Select Status FROM SignalStrength WHERE Value = " & SqlNumber(SignalStrength1) & " AND IsData = 1", "Status", False, False)
                                    SignalQuality = RetrieveData("Select Status FROM SignalStrength WHERE Value = " & SqlNumber(SignalStrength2) & " AND IsData = 0", "Status", False, False)
                                End If
                            Catch ex As Exception

                            End Try
                            ' The asset is matched by serial or device id. Events for unknown
                            ' devices store nothing and are not logged.
                            Dim IDAsset As Double = RetrieveData("Select IDAsset FROM Assets  WHERE Serial = '" & CleanString(APIDeviceSerial, False, False, False) & "' OR [Device id] = '" & SqlText(APIDeviceID) & "'", "IDAsset", False, False)
                            If IDAsset > 0 Then
                                ' Each listed type writes one AssetProperties row keyed by asset,
                                ' shifted creation time and type, and sets one flag. The flags are
                                ' Charging 1 or 0, Server 0 for DISC and 1 for CONN, GPRS or GSM 1
                                ' for the watchdogs, and Battery 0 for VERY_LOW_BATT and 1 for its
                                ' end. TEST instead stores battery voltage, dBm and the two signal
                                ' texts. Other types add no property row but still reach the
                                ' position step.
                                Select Case EventType.ToUpper
                                    Case Is = "TEST"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ' BatteryVoltage passes through SqlNumber, so a
                                            ' non-numeric voltage throws and the TEST row is not
                                            ' stored.
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, BatteryVoltage, Signal, SignalQuality, VoiceQuality, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', " & SqlNumber(BatteryVoltage) & ", " & Signal & ", '" & SqlText(SignalDescription) & "', '" & SqlText(SignalQuality) & "', '" & EventType & "')")
                                        End If
                                    Case Is = "ACC_CHARGING"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, Charging, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 1, '" & EventType & "')")
                                        End If
                                    Case Is = "CHARGING_END"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, Charging, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 0, '" & EventType & "')")
                                        End If
                                    Case Is = "DISC"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, Server, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 0, '" & EventType & "')")
                                        End If
                                    Case Is = "CONN"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, Server, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 1, '" & EventType & "')")
                                        End If
                                    Case Is = "GPRS_WATCHDOG"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, GPRS, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 1, '" & EventType & "')")
                                        End If
                                    Case Is = "GSM_WATCHDOG"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, GSM, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 1, '" & EventType & "')")
                                        End If
                                    Case Is = "VERY_LOW_BATT"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, Battery, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 0, '" & EventType & "')")
                                        End If
                                    Case Is = "VERY_LOW_BATT_END"
                                        Dim IDProperty As Double = RetrieveData("Select IDProperty FROM AssetProperties WHERE IDAsset = " & IDAsset & " AND Registered = '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "' AND EventType = '" & EventType & "'", "IDProperty", False, False)
                                        If IDProperty = 0 Then
                                            ExecuteCommand("Insert Into AssetProperties (IDAsset, Registered, Battery, EventType) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', 1, '" & EventType & "')")
                                        End If
                                    Case Else
                                        EventType = EventType
                                End Select
                                If APILongitude Is Nothing Then APILongitude = "0"
                                If APILongitude <> "0" Then
                                    ' Movement rows are deduplicated by eventId in Legacy, and
                                    ' Moved and GPSDate both get the shifted creation time.
                                    Dim IDMovement As Double = RetrieveValue("Movement", "Legacy", "IDMovement", APIEventID)
                                    If IDMovement = 0 Then
                                        ExecuteCommand("Insert Into Movement (IDAsset, Moved, GPSDate, Longitude, Latitude, Legacy) Values (" & IDAsset & ", '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', '" & Format(RecordCreationDate, "yyyy-MM-dd HH:mm:ss") & "', " & SqlNumber(APILongitude) & ", " & SqlNumber(APILatitude) & ", '" & SqlText(APIEventID) & "')")
                                        ' The asset's stored position is then refreshed for this
                                        ' asset from AssetMovement, using only rows with a
                                        ' positive longitude.
                                        ExecuteCommand("UPDATE Assets SET Longitude = AssetMovement.Longitude, Latitude = AssetMovement.Latitude, PositionDate = AssetMovement.GPSDate FROM Assets INNER JOIN AssetMovement ON Assets.IDAsset = AssetMovement.IDAsset WHERE (AssetMovement.Longitude > 0) AND Assets.IDAsset = " & IDAsset)
                                    End If
                                End If

                                Feedback(IDAsset & " >>>> " & EventType)
                            End If
                            ' DoEvents after each packet keeps the form responsive during long
                            ' responses. It also lets queued messages, such as timer ticks, run in
                            ' the middle of the loop.
                            Application.DoEvents()

                        Catch ex As Exception
                            Feedback(ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    Feedback(ex.Message)
                End Try
                Feedback(PacketCount & " events processed")

                ' The cycle is closed here only when the response was accepted; the rejection
                ' branches above have already closed it.
                ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE() WHERE IDKey = " & IDKey)
                Application.DoEvents()
            End If

        Catch ex As Exception
            Feedback(ex.Message)
            ExecuteCommand("Update API SET LastResponse = '" & CleanString(Microsoft.VisualBasic.Left(ex.Message, 640), False, False, False) & "' WHERE ClientCode = '" & ClientCode & "'")
            ExecuteCommand("Update API SET TelemetryDone = 0, CycleEnded = GETDATE() WHERE IDKey = " & IDKey)

        End Try
        ' Sits outside the Try, so the chain moves to the next row after any outcome.
        CallRoutine()
    End Function
#End Region
End Class

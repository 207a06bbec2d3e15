Imports Xunit

' The EVENTS job (B=<batch>;0) against the device-cloud stand-in.
Public Class EventsTests
    ''' <summary>
    ''' Every row starts with TelemetryReady 1 and Done left out; the cloud data belongs to
    ''' ClientCode 100 alone.
    ''' </summary>
    Private Const Rows As String = "INSERT INTO API (Batch, Client, ClientCode, APIKey, SecretKey, LastAPICall, TelemetryReady) VALUES "
    ''' <summary>
    ''' An instance field, so each test has its own, since xUnit builds a new instance per test; ten
    ''' minutes back puts the events inside the window the program asks for.
    ''' </summary>
    Private ReadOnly Created As Date = Now.AddMinutes(-10)

    ' The cloud's time of an event created that many minutes before Created (the program adds two hours to it).
    Private Function CloudTime(Optional Minutes As Integer = 0) As String
        ' With Created at 14:30, Minutes 0 gives 12:30Z and Minutes 1 gives 12:29Z; after the
        ' program's two hours they are stored as 14:30 and 14:29, which the assertions format from
        ' Created.
        Return Created.AddHours(-2).AddMinutes(-Minutes).ToString("yyyy-MM-ddTHH:mm:ss") & "Z"
    End Function

    Private Function Client(Events As String) As String
        ' One cloud client, id 100 with key k and secret s, matching the API row whose ClientCode
        ' is 100; Events is spliced in as the items of its events array.
        Return "[{""clientId"": ""100"", ""apiKey"": ""k"", ""apiSecret"": ""s"", ""events"": [" & Events & "]}]"
    End Function

    <Fact>
    Public Sub EventsOfKnownAssetsAreStoredOnceWithTheirPositions()
        ' Five events of devices 501/SN1 and 502/SN2 at one-minute steps; e3 carries its type in
        ' eventType instead of deviceEventType, and e5's PANIC appears in none of the expected
        ' texts below.
        Dim Events As String = Client(
            "{""eventId"": ""e1"", ""deviceEventType"": ""TEST"", ""creationTime"": """ & CloudTime() & """, ""mapLon"": 28.05, ""mapLat"": -26.1, " &
            """deviceData"": {""id"": ""501"", ""sn"": ""SN1"", ""name"": ""Guard's phone"", ""BattVol"": ""4100mV"", ""CSQ"": ""20,3"", ""phoneNumber"": ""(+27)821234567""}}, " &
            "{""eventId"": ""e2"", ""deviceEventType"": ""VERY_LOW_BATT"", ""creationTime"": """ & CloudTime(1) & """, ""deviceData"": {""id"": ""501"", ""sn"": ""SN1""}}, " &
            "{""eventId"": ""e3"", ""eventType"": ""CONN"", ""creationTime"": """ & CloudTime(2) & """, ""mapLon"": 28.2, ""mapLat"": -26.3, ""deviceData"": {""id"": ""502"", ""sn"": ""SN2""}}, " &
            "{""eventId"": ""e4"", ""deviceEventType"": ""DISC"", ""creationTime"": """ & CloudTime(3) & """, ""deviceData"": {""id"": ""502"", ""sn"": ""SN2""}}, " &
            "{""eventId"": ""e5"", ""deviceEventType"": ""PANIC"", ""creationTime"": """ & CloudTime(4) & """, ""mapLon"": 29.9, ""mapLat"": -26.9, ""deviceData"": {""id"": ""502"", ""sn"": ""SN2""}}")
        ' The second API row has no cloud data and only marks the cycle moving on; Assets map
        ' 501/SN1 to asset 1 and 502/SN2 to asset 2, and SignalStrength maps 20 to -73 dBm Good
        ' and 3 to Fair.
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 's', '2026-01-01 00:00:00', 1), (1, 'Beta', '200', 'k', 's', '2026-01-01 00:00:00', 1);" &
                                  "INSERT INTO Assets (IDSite, Asset, [Device id], Serial) VALUES (1, 'Guard''s phone', '501', 'SN1'), (1, 'Gate', '502', 'SN2');" &
                                  "INSERT INTO SignalStrength (Value, dBm, Status, IsData) VALUES (20, -73, 'Good', 1), (3, 0, 'Fair', 0);", Events)
            Program.Start("B=1;0")
            ' Row 1 is expected to hold DATA RETRIEVED with both LastAPICall and LastAPIData set,
            ' the pair read as 1.
            Program.WaitFor("DATA RETRIEVED 1", "SELECT LastResponse || ' ' || (LastAPICall IS NOT NULL AND LastAPIData IS NOT NULL) FROM API WHERE IDKey = 1")
            ' Waits for row 2's cycle to start before the stored rows are read.
            Program.WaitFor("1", "SELECT CycleStarted IS NOT NULL FROM API WHERE IDKey = 2")
            Threading.Thread.Sleep(3000) 'The loop asks for the same window again meanwhile
            ' Each event is expected once despite the repeated asks, registered at Created minus
            ' its minutes; e1's TEST gives 4100.0 from 4100mV, CSQ 20,3 gives -73 Good and Fair,
            ' VERY_LOW_BATT gives Battery 0, CONN Server 1 and DISC Server 0.
            Assert.Equal(String.Format("1 {0} TEST 4100.0 -73 Good Fair|1 {1} VERY_LOW_BATT 0|2 {2} CONN 1|2 {3} DISC 0", Created.ToString("yyyy-MM-dd HH:mm:ss"),
                Created.AddMinutes(-1).ToString("yyyy-MM-dd HH:mm:ss"), Created.AddMinutes(-2).ToString("yyyy-MM-dd HH:mm:ss"), Created.AddMinutes(-3).ToString("yyyy-MM-dd HH:mm:ss")),
                Program.Scalar("SELECT group_concat(IDAsset || ' ' || Registered || ' ' || EventType || ' ' || CASE EventType WHEN 'TEST' THEN BatteryVoltage || ' ' || Signal || ' ' || SignalQuality || ' ' || VoiceQuality " &
                               "WHEN 'VERY_LOW_BATT' THEN Battery ELSE Server END, '|') FROM (SELECT * FROM AssetProperties ORDER BY IDProperty)"))
            ' Only e1 and e3 are expected in Movement, with their eventId in Legacy and their
            ' mapLon and mapLat as longitude and latitude.
            Assert.Equal("1 e1 28.05 -26.1|2 e3 28.2 -26.3", Program.Scalar("SELECT group_concat(IDAsset || ' ' || Legacy || ' ' || Longitude || ' ' || Latitude, '|') FROM (SELECT * FROM Movement ORDER BY IDMovement)"))
            ' Asset 1's Cell is its phone number with the bracketed country code replaced by a
            ' leading 0; asset 2 has none, so NULL shows as '-'; positions and dates come from e1
            ' and e3.
            Assert.Equal(String.Format("0821234567 28.05 -26.1 {0}|- 28.2 -26.3 {1}", Created.ToString("yyyy-MM-dd HH:mm:ss"), Created.AddMinutes(-2).ToString("yyyy-MM-dd HH:mm:ss")),
                Program.Scalar("SELECT group_concat(ifnull(Cell, '-') || ' ' || Longitude || ' ' || Latitude || ' ' || PositionDate, '|') FROM (SELECT * FROM Assets ORDER BY IDAsset)"))
        End Using
    End Sub

    <Fact>
    Public Sub AWrongKeyIsRecordedAsNotValid()
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 'wrong', '2026-01-01 00:00:00', 1);", Client(""))
            Program.Start("B=1;0")
            Program.WaitFor("API KEY NOT VALID", "SELECT LastResponse FROM API")
        End Using
    End Sub

    <Fact>
    Public Sub AnAnswerThatTellsOfAnErrorIsRecordedWhole()
        ' The device data carries a status containing Error:, and the whole answer, starting with
        ' the JSON array's [{, is expected in LastResponse.
        Dim Events As String = Client("{""eventId"": ""e1"", ""deviceEventType"": ""TEST"", ""creationTime"": """ & CloudTime() & """, ""deviceData"": {""id"": ""501"", ""sn"": ""SN1"", ""status"": ""Error: can't read the sensor""}}")
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 's', '2026-01-01 00:00:00', 1);", Events)
            Program.Start("B=1;0")
            Program.WaitFor("1", "SELECT LastResponse LIKE '[{%Error: can''t read the sensor%' FROM API")
        End Using
    End Sub

    <Fact>
    Public Sub NothingInTheWindowIsRecordedAsNoData()
        ' CloudTime(120) puts the event two hours before Created, outside the window asked for, so
        ' the answer is an empty array.
        Dim Events As String = Client("{""eventId"": ""e1"", ""deviceEventType"": ""TEST"", ""creationTime"": """ & CloudTime(120) & """, ""deviceData"": {""id"": ""501"", ""sn"": ""SN1""}}")
        Using Program As New Node(Rows & "(1, 'Acme', '100', 'k', 's', '2026-01-01 00:00:00', 1);INSERT INTO Assets (IDSite, Asset, [Device id], Serial) VALUES (1, 'Guard''s phone', '501', 'SN1');", Events)
            Program.Start("B=1;0")
            Program.WaitFor("NO DATA", "SELECT LastResponse FROM API")
            ' Nothing is stored either, though the event's device 501/SN1 is a known asset.
            Assert.Equal("0", Program.Scalar("SELECT count(*) FROM AssetProperties"))
        End Using
    End Sub
End Class

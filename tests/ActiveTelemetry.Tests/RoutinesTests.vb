Imports Xunit

' The routines named by the third field of B=<batch>;<dotags>;<routine>, against the device-cloud stand-in.
Public Class RoutinesTests
    ''' <summary>
    ''' Shared, so LastAPICall is the time the class is first used; the row is client 100 with key k
    ''' and secret s, ready at batch 1.
    ''' </summary>
    Private Shared ReadOnly Row As String = "INSERT INTO API (Batch, Client, ClientCode, APIKey, SecretKey, LastAPICall, TelemetryReady) VALUES (1, 'Acme', '100', 'k', 's', '" & Now.ToString("yyyy-MM-dd HH:mm:ss") & "', 1);"
    ''' <summary>
    ''' Site S1 under client 1; the expected texts take it as IDSite 1.
    ''' </summary>
    Private Const Site As String = "INSERT INTO Sites (IDClient, Site, [Site id]) VALUES (1, 'Head office', 'S1');"

    ' Client 100's records of one list; ` stands for " in the JSON.
    Private Shared Function Cloud(List As String, Records As String) As String
        ' Cloud("tags", "{`id`: `t1`}") gives [{"clientId": "100", "apiKey": "k", "apiSecret":
        ' "s", "tags": [{"id": "t1"}]}].
        Return ("[{`clientId`: `100`, `apiKey`: `k`, `apiSecret`: `s`, `" & List & "`: [" & Records & "]}]").Replace("`", """")
    End Function

    Private Shared Function Events(Records As String) As String
        ' Each @ becomes the time 130 minutes ago with Z; with the two hours the program adds to
        ' cloud times, such events land ten minutes before now.
        Return Cloud("events", Records.Replace("@", Now.AddMinutes(-130).ToString("yyyy-MM-ddTHH:mm:ss") & "Z"))
    End Function

    <Fact>
    Public Sub AlarmsStoreEventTypesAlertsPositionsAndUnknownSites()
        Dim Alerted As Date = Now.AddHours(-20) 'In the first call's window alone, which reaches back from LastAPICall, a day ago
        ' LastAPICall moves back a day; site 9 named Main under client 1, client C1 as a known
        ' company, assets 501/SN1 and 502/SN2, and PANIC seeded as an alerting event type.
        Using Program As New Node(Row & "UPDATE API SET LastAPICall = datetime(LastAPICall, '-1 day'); INSERT INTO Sites (IDClient, Site, [Site id]) VALUES (1, 'Main', '9'); INSERT INTO Clients (Client, ID) VALUES ('Acme', 'C1');" &
                                  "INSERT INTO Assets (IDSite, Asset, [Device id], Serial) VALUES (1, 'Guard''s phone', '501', 'SN1'), (1, 'Gate', '502', 'SN2');" &
                                  "INSERT INTO EventTypes (EventType, BaseType, Alert) VALUES ('PANIC', 'PANIC', 1);", Events(
            "{`eventType`: `PANIC`, `creationTime`: `" & Alerted.ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `receivedByAlarmEventServiceTime`: `" & Alerted.AddSeconds(30).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `site`: {`id`: `9`, `name`: `Main`}, `deviceData`: {`id`: `501`, `sn`: `SN1`, `name`: `Guard's phone`, `gps`: `FIX 20261216 10:15:00.000 -26.1,28.05`}}, " &
            "{`eventType`: `ALARM`, `creationTime`: `@`, `site`: {`id`: `9`, `name`: `Main`}, `deviceData`: {`id`: `502`, `sn`: `SN2`, `name`: `Gate`}}, " &
            "{`eventType`: `ALARM`, `creationTime`: `@`, `site`: {`id`: `999`, `name`: `Nowhere`, `companyId`: `C9`}, `deviceData`: {`id`: `777`, `sn`: `SN7`, `name`: `Lost`}}, " &
            "{`eventType`: `ALARM`, `creationTime`: `@`, `site`: {`id`: `S5`, `name`: `Annex`, `companyId`: `C1`}, `deviceData`: {`id`: `505`, `sn`: `SN5`, `name`: `Annex unit`}}"))
            ' Batch 1, tags off, routine ALARMS.
            Program.Start("B=1;0;ALARMS")
            ' Waits for one API alert on asset 1, of alert type PANIC.
            Program.WaitFor("1 PANIC", "SELECT count(*) || ' ' || group_concat(AlertType) FROM Alerts INNER JOIN AlertType ON Alerts.IDAlertType = AlertType.IDAlertType WHERE IDAsset = 1 AND IsAPI = 1")
            Threading.Thread.Sleep(2000) 'The loop asks for the same window again meanwhile
            ' ALARM, unseen before, is expected added as a non-alerting type with IDAlertType 0,
            ' next to the seeded PANIC with type 1.
            Assert.Equal("PANIC 1 1|ALARM 0 0", Program.Scalar("SELECT group_concat(EventType || ' ' || Alert || ' ' || IDAlertType, '|') FROM EventTypes"))
            ' Site 999 of the unknown company C9 is not registered but logged in Payloads as
            ' Unknown site.
            Assert.Equal("999 Unknown site", Program.Scalar("SELECT group_concat(SiteID || ' ' || Result, '|') FROM Payloads"))
            ' Site S5 belongs to the known company C1, so it is expected added under client 1 as
            ' IDSite 2, with its device 505 as an asset there whose ID is at- plus the serial.
            Assert.Equal("1 Annex S5|2 Annex unit 505 at-SN5", Program.Scalar("SELECT IDClient || ' ' || Site || ' ' || [Site id] || '|' || (SELECT IDSite || ' ' || Asset || ' ' || [Device id] || ' ' || ID FROM Assets WHERE Serial = 'SN5') FROM Sites WHERE [Site id] = 'S5'"))
            ' Only the PANIC event, whose type alerts, makes an alert, and the repeated asks add
            ' no second one.
            Assert.Equal("1", Program.Scalar("SELECT count(*) FROM Alerts"))
            ' Started and Received are 30 s apart, as creationTime and
            ' receivedByAlarmEventServiceTime are.
            Assert.Equal("30", Program.Scalar("SELECT strftime('%s', Received) - strftime('%s', Started) FROM Alerts"))
            ' The gps text ends in latitude then longitude, -26.1,28.05, so asset 1 gets Longitude
            ' 28.05 and Latitude -26.1 with a position date.
            Assert.Equal("28.05 -26.1 1", Program.Scalar("SELECT Longitude || ' ' || Latitude || ' ' || (PositionDate IS NOT NULL) FROM Assets WHERE IDAsset = 1"))
            Assert.Equal("1", Program.Scalar("SELECT count(*) > 0 FROM Movement WHERE IDAsset = 1 AND Longitude = 28.05 AND Latitude = -26.1"))
        End Using
    End Sub

    <Fact>
    Public Sub AlarmsWithTagsStoreTagReadsAsScans()
        ' Three tag reads 130, 140 and 150 minutes ago by device 501 at site S1; the second has no
        ' tag name, the third is TAG_COMPLETED.
        Using Program As New Node(Row & Site & "INSERT INTO Assets (IDSite, Asset, [Device id], Serial) VALUES (1, 'Guard''s phone', '501', 'SN1');", Cloud("events",
            "{`eventType`: `READ`, `creationTime`: `" & Now.AddMinutes(-130).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `site`: {`id`: `S1`}, `tagData`: {`rfid`: `04A1`, `name`: `Gate tag`}, `deviceData`: {`id`: `501`, `sn`: `SN1`}}, " &
            "{`eventType`: `READ`, `creationTime`: `" & Now.AddMinutes(-140).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `site`: {`id`: `S1`}, `tagData`: {`rfid`: `04A2`}, `deviceData`: {`id`: `501`, `sn`: `SN1`}}, " &
            "{`eventType`: `TAG_COMPLETED`, `creationTime`: `" & Now.AddMinutes(-150).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `site`: {`id`: `S1`}, `tagData`: {`rfid`: `04A3`, `name`: `Back door`}, `deviceData`: {`id`: `501`, `sn`: `SN1`}}"))
            ' The second field 1 turns tag handling on.
            Program.Start("B=1;1;ALARMS")
            ' Each read adds a site tag under site 1 with the rfid as ID; 04A2 has no name, so its
            ' rfid is expected as its TagName too.
            Program.WaitFor("1 04A1 Gate tag|1 04A2 04A2|1 04A3 Back door", "SELECT group_concat(IDSite || ' ' || ID || ' ' || TagName, '|') FROM SiteTags")
            ' Every read is expected as a Scan by asset 1 of tags 1 to 3 in order, TAG_COMPLETED
            ' included.
            Program.WaitFor("1 1 04A1|1 2 04A2|1 3 04A3", "SELECT group_concat(IDAsset || ' ' || IDTag || ' ' || TagNumber, '|') FROM Scans WHERE IsAPI = 1")
        End Using
    End Sub

    <Fact>
    Public Sub PatrolsUpdateTheirTagsAndStatuses()
        ' Start is 00:30 today; with the program's two hours, cloud patrol p1 at Start and p2 at
        ' Start plus 1 h line up with the seeded patrols at Start plus 2 h and 3 h.
        Dim Start As Date = Today.AddMinutes(30)
        ' One asset, route Night with RouteID r1 at site 1, a report recipient, and Gate tag as
        ' the site's only tag, IDTag 1.
        Using Program As New Node(Row & Site & "INSERT INTO Assets (IDSite, Asset) VALUES (1, 'Guard''s phone');" &
                                  "INSERT INTO Routes (IDSite, Route, RouteID) VALUES (1, 'Night', 'r1'); INSERT INTO ReportRecipients (IDSite) VALUES (1);" &
                                  "INSERT INTO SiteTags (IDSite, TagName) VALUES (1, 'Gate tag');" &
                                  "INSERT INTO Patrols (IDRoute, IDSite, PatrolStart) VALUES (1, 1, '" & Start.AddHours(2).ToString("yyyy-MM-dd HH:mm:ss") & "'), (1, 1, '" & Start.AddHours(3).ToString("yyyy-MM-dd HH:mm:ss") & "');",
                                  Cloud("patrols",
            "{`patrolId`: `p1`, `start`: `" & Start.ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `end`: `" & Start.AddMinutes(20).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `route`: {`id`: `r1`, `name`: `Night`}, `totalTags`: 2, `scannedTags`: 2, " &
            "`tags`: [{`name`: `Gate tag`, `status`: `READ`, `arrived`: `" & Start.AddMinutes(5).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`}, {`name`: `Back door`, `status`: `READ`}]}, " &
            "{`patrolId`: `p2`, `start`: `" & Start.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `end`: `" & Start.AddHours(1).ToString("yyyy-MM-ddTHH:mm:ss") & "Z`, `route`: {`id`: `r1`, `name`: `Night`}, `totalTags`: 2, `scannedTags`: 0, " &
            "`tags`: [{`name`: `Gate tag`, `status`: ``}, {`name`: `Back door`}]}"))
            Program.Start("B=1;0;PATROLS")
            ' Patrol 1: 2 required, 2 scanned, 0 missed, Complete patrol; patrol 2: none scanned,
            ' 2 missed, Failed patrol; both rows get asset 1.
            Program.WaitFor("1 2 2 0 Complete patrol|1 2 0 2 Failed patrol", "SELECT group_concat(IDAsset || ' ' || Required || ' ' || Scanned || ' ' || Missed || ' ' || Status, '|') FROM Patrols")
            ' Back door, unknown to the site, is added after Gate tag and so takes IDTag 2.
            Assert.Equal("Gate tag|Back door", Program.Scalar("SELECT group_concat(TagName, '|') FROM SiteTags WHERE IDSite = 1"))
            ' Patrol 1's Gate tag is read at its arrived time plus two hours, Start plus 2 h 05;
            ' Back door has no arrived time and takes the patrol's start; patrol 2's tags are Not
            ' scanned at its start.
            Assert.Equal(String.Format("1 1 {0} Scanned|1 2 {1} Scanned|2 1 {2} Not scanned|2 2 {2} Not scanned", Start.AddHours(2).AddMinutes(5).ToString("yyyy-MM-dd HH:mm:ss"),
                Start.AddHours(2).ToString("yyyy-MM-dd HH:mm:ss"), Start.AddHours(3).ToString("yyyy-MM-dd HH:mm:ss")),
                Program.Scalar("SELECT group_concat(IDPatrol || ' ' || IDTag || ' ' || ReadStart || ' ' || Status, '|') FROM (SELECT * FROM PatrolTags ORDER BY IDPatrol, IDTag)"))
        End Using
    End Sub

    <Fact>
    Public Sub SitesRegisterClientsSitesAndTheirDevices()
        ' Tenant 100 matches clientId 100; company C1 has two sites, only S1 with a device, and S2
        ' has empty building fields and a non-ASCII name.
        Using Program As New Node(Row & "INSERT INTO Tenants (ID) VALUES ('100');", Cloud("sites",
            "{`companyId`: `C1`, `companyName`: `Client's one`, `id`: `S1`, `name`: `Head office`, `address`: {`buildingNumber`: `1`, `buildingName`: `Tower`, `street`: `Main Rd`, `city`: `Durban`}, `deviceData`: {`id`: `601`, `name`: `Unit`, `sn`: `SN61`}}, " &
            "{`companyId`: `C1`, `companyName`: `Client's one`, `id`: `S2`, `name`: `Dépôt`, `address`: {`buildingNumber`: ``, `buildingName`: ``, `street`: `Dock Rd`, `city`: `Durban`}}"))
            Program.Start("B=1;0;SITES")
            ' Only S1's device becomes an asset, at site 1, with ID at- plus serial.
            Program.WaitFor("1 601 at-SN61 SN61", "SELECT group_concat(IDSite || ' ' || [Device id] || ' ' || ID || ' ' || Serial, '|') FROM Assets")
            ' Company C1 becomes one client under tenant 1, once though it appears in two sites.
            Assert.Equal("1 1 Client's one C1", Program.Scalar("SELECT group_concat(IDClient || ' ' || IDTenant || ' ' || Client || ' ' || ID, '|') FROM Clients"))
            ' Address joins buildingName, buildingNumber, street and city, each followed by a
            ' comma: A, 1, B and C give 'A, 1, B, C,'; empty building fields are dropped, and the
            ' accented name comes back intact.
            Assert.Equal("1 Head office S1 Tower, 1, Main Rd, Durban,|1 Dépôt S2 Dock Rd, Durban,", Program.Scalar("SELECT group_concat(IDClient || ' ' || Site || ' ' || [Site id] || ' ' || Address, '|') FROM Sites"))
        End Using
    End Sub

    <Fact>
    Public Sub DevicesAddAssetsAtKnownSites()
        Using Program As New Node(Row & Site, Cloud("devices",
            "{`siteId`: `S1`, `id`: `701`, `name`: `Pump`, `serialNumber`: `SN71`, `imei`: `3571`}, {`siteId`: `S1`, `id`: `702`, `name`: `Gate's unit`, `serialNumber`: `SN72`, `imei`: `3572`}, " &
            "{`siteId`: `S9`, `id`: `703`, `name`: `Lost`, `serialNumber`: `SN73`, `imei`: `3573`}"))
            Program.Start("B=1;0;DEVICES")
            ' Devices of site S1 become assets at site 1 with ID at- plus serial and their IMEI;
            ' 703 at the unknown site S9 is skipped, and the apostrophe in its name survives.
            Program.WaitFor("1 Pump 701 at-SN71 SN71 3571|1 Gate's unit 702 at-SN72 SN72 3572", "SELECT group_concat(IDSite || ' ' || Asset || ' ' || [Device id] || ' ' || ID || ' ' || Serial || ' ' || IMEI, '|') FROM Assets")
        End Using
    End Sub

    <Fact>
    Public Sub RoutesAddRoutesAndTheirSchedules()
        Using Program As New Node(Row & Site, Cloud("routes",
            "{`siteId`: `S1`, `id`: `r1`, `name`: `Night`, `timeTable`: {`schedule`: [{`type`: `REPEAT`, `timeTablePoints`: [{`startAt`: `20:00`, `duration`: 60}]}]}}, " &
            "{`siteId`: `S1`, `id`: `r2`, `name`: `Day`, `timeTable`: {`schedule`: [{`type`: `MONDAY`, `timeTablePoints`: [{`startAt`: `08:00`, `duration`: 30}]}]}}"))
            Program.Start("B=1;0;ROUTES")
            ' Eight schedule rows: REPEAT expands to all seven days for r1, and MONDAY gives one
            ' row for r2.
            Program.WaitFor("8", "SELECT count(*) FROM RouteScheduling")
            Assert.Equal("1 Night r1|1 Day r2", Program.Scalar("SELECT group_concat(IDSite || ' ' || Route || ' ' || RouteID, '|') FROM Routes"))
            ' Grouped per route, start and duration, days listed in the order they were stored.
            Assert.Equal("1 MONDAY TUESDAY WEDNESDAY THURSDAY FRIDAY SATURDAY SUNDAY 20:00 60|2 MONDAY 08:00 30", Program.Scalar(
                "SELECT group_concat(Schedule, '|') FROM (SELECT IDRoute || ' ' || group_concat(DayName, ' ') || ' ' || Start || ' ' || Duration AS Schedule FROM (SELECT * FROM RouteScheduling ORDER BY IDSchedule) GROUP BY IDRoute, Start, Duration)"))
        End Using
    End Sub

    <Fact>
    Public Sub TagsAddSiteTagsForEveryClient()
        ' A second API row, client 200 with its own key pair, in batch 1; the cloud holds tags for
        ' both clients, all at site S1.
        Using Program As New Node(Row & Site & "INSERT INTO API (Batch, Client, ClientCode, APIKey, SecretKey, LastAPICall, TelemetryReady) VALUES (1, 'Beta', '200', 'k2', 's2', '2026-01-01 00:00:00', 1);",
                                  ("[{`clientId`: `100`, `apiKey`: `k`, `apiSecret`: `s`, `tags`: [{`name`: `Gate`, `tagIdentifier`: `04A1`, `id`: `t1`, `site`: {`id`: `S1`}}, {`name`: `Back door`, `tagIdentifier`: `04A2`, `id`: `t2`, `site`: {`id`: `S1`}}]}, " &
                                   "{`clientId`: `200`, `apiKey`: `k2`, `apiSecret`: `s2`, `tags`: [{`name`: `Fence`, `tagIdentifier`: `04A3`, `id`: `t3`, `site`: {`id`: `S1`}}]}]").Replace("`", """"))
            Program.Start("B=1;0;TAGS")
            ' Tags of both clients are expected under site 1, with tagIdentifier as ID and the
            ' cloud's id as the tag system id.
            Program.WaitFor("1 Gate 04A1 t1|1 Back door 04A2 t2|1 Fence 04A3 t3", "SELECT group_concat(IDSite || ' ' || TagName || ' ' || ID || ' ' || [Tag system id], '|') FROM SiteTags")
        End Using
    End Sub

    <Fact>
    Public Sub TakeonRegistersClientsSitesAndDevices()
        ' No cloud data, so the program's cloud calls hang and the expected rows come from
        ' TakeonSites and TakeonDevices alone.
        Using Program As New Node(Row & "INSERT INTO Tenants (ID) VALUES ('100');" &
                                  "INSERT INTO TakeonSites VALUES ('100', 'Client''s one', 'C1', 'Head office', 'S1'), ('100', 'Client''s one', 'C1', 'Depot', 'S2');" &
                                  "INSERT INTO TakeonDevices VALUES ('S1', 'Pump', '801', 'SN81'), ('S2', 'Gate', '802', 'SN82'), ('S9', 'Lost', '803', 'SN83');")
            Program.Start("B=1;0;TAKEON")
            ' Devices of S1 and S2 become assets of sites 1 and 2 with ID at- plus serial; 803 at
            ' S9, not a take-on site, is skipped.
            Program.WaitFor("1 Pump 801 at-SN81|2 Gate 802 at-SN82", "SELECT group_concat(IDSite || ' ' || Asset || ' ' || [Device id] || ' ' || ID, '|') FROM Assets")
            ' Company C1, named twice in the take-on sites, becomes one client under tenant 1.
            Assert.Equal("1 Client's one C1", Program.Scalar("SELECT group_concat(IDTenant || ' ' || Client || ' ' || ID, '|') FROM Clients"))
            ' Both take-on sites are expected under that client as sites 1 and 2.
            Assert.Equal("1 Head office S1|1 Depot S2", Program.Scalar("SELECT group_concat(IDClient || ' ' || Site || ' ' || [Site id], '|') FROM Sites"))
        End Using
    End Sub
End Class

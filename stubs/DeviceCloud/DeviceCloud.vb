' Stand-in for the device cloud's REST API, which can't be had here: an HttpListener on 127.0.0.1 that serves, from a JSON
' data file, the six GET paths that fNode.vb calls. Usage: DeviceCloud.exe <port> <data file>. The data file is an array
' of clients: {"clientId", "apiKey", "apiSecret", "events", "patrols", "sites", "devices", "routes", "tags"}.
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module DeviceCloud
    Private ReadOnly Lists As New Dictionary(Of String, String) From {
        {"report/eventAlarm", "events"}, {"report/patrol", "patrols"}, {"registry/site/list", "sites"},
        {"registry/device/list", "devices"}, {"registry/route/list", "routes"}, {"registry/tag/list", "tags"}}

    Sub Main(Args() As String)
        Dim Clients As JArray
        Using Reader As New JsonTextReader(New IO.StreamReader(Args(1))) With {.DateParseHandling = DateParseHandling.None}
            Clients = JArray.Load(Reader)
        End Using
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Args(0) & "/")
        Listener.Start()
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Request As HttpListenerRequest = Context.Request
            Dim Status As Integer = 200
            Dim Body As String
            Dim Path As String = Request.Url.AbsolutePath.Replace("/api/v1/api-proxy-service/api/", "")
            Dim Client As JToken = Clients.FirstOrDefault(Function(Item) CStr(Item("clientId")) = Request.QueryString("clientId"))
            If Not Lists.ContainsKey(Path) Then
                Status = 404
                Body = "Not found"
            ElseIf Client Is Nothing OrElse CStr(Client("apiKey")) <> Request.Headers("X-API-KEY") OrElse CStr(Client("apiSecret")) <> Request.Headers("X-API-SECRET") Then
                Status = 403
                Body = "Forbidden"
            Else
                Body = New JArray(If(Client(Lists(Path)), New JArray()).Where(Function(Record) Matches(Path, Record, Request))).ToString(Formatting.None)
            End If
            Dim Answer As Byte() = Text.Encoding.UTF8.GetBytes(Body)
            Context.Response.StatusCode = Status
            Context.Response.ContentType = If(Status = 200, "application/json", "text/plain")
            Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
            Context.Response.Close()
        Loop
    End Sub

    ' Events: of the asked source names, created within the range. Patrols: started within the range. Registry lists: all.
    Private Function Matches(Path As String, Record As JToken, Request As HttpListenerRequest) As Boolean
        Dim Time As String
        Select Case Path
            Case "report/eventAlarm"
                Dim Name As String = CStr(Record("deviceEventType"))
                If String.IsNullOrEmpty(Name) Then Name = CStr(Record("eventType"))
                If Not Request.QueryString("sourceNames").Split(","c).Contains(Name) Then Return False
                Time = CStr(Record("creationTime"))
            Case "report/patrol"
                Time = CStr(Record("start"))
            Case Else
                Return True
        End Select
        Dim Moment As DateTimeOffset = Instant(Time)
        Return Moment >= Instant(Request.QueryString("eventRangeStart")) AndAlso Moment <= Instant(Request.QueryString("eventRangeEnd"))
    End Function

    Private Function Instant(Text As String) As DateTimeOffset
        Return DateTimeOffset.Parse(Text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal)
    End Function
End Module

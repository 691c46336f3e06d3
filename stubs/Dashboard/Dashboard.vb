' Stand-in for the show-control dashboard: an HTTP server on loopback that takes the add-in's
' events (multipart POST /api/v1/event) and heartbeats (GET /api/v1/heartbeat). Shows, their
' access keys and commands for each machine come from a JSON state file, read again on every
' request:
'   {"shows": {"SHOW1": "key1"},
'    "machines": {"<machine id>": {"alias": "local2", "shareSlides": true, "deactivate": false, "deauthorise": false}}}
' A wrong show code or key is refused with 403. Each accepted event is printed with its fields and
' an attached slide image is kept as <image folder>/<machine id>/<slide id>.png. The heartbeat is
' answered with the alias and shareSlides the machine last sent, each overridden by the state
' file; a machine it has neither heard from nor been told about gets 404.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Class Dashboard
    Private ReadOnly listener As New HttpListener
    Private ReadOnly stateFile As String
    Public ReadOnly ImageFolder As String
    ''' <summary>Every accepted event's fields, with the machine id under "machineId".</summary>
    Public ReadOnly Events As New List(Of Dictionary(Of String, String))
    Private ReadOnly lastSent As New Dictionary(Of String, Dictionary(Of String, String))
    ''' <summary>When the last request of any kind arrived.</summary>
    Public LastRequest As DateTime = DateTime.Now

    Public Sub New(ByVal stateFile As String, ByVal address As String)
        Me.stateFile = Path.GetFullPath(stateFile)
        ImageFolder = Path.Combine(Path.GetDirectoryName(Me.stateFile), "slides")
        listener.Prefixes.Add(address.TrimEnd("/"c) & "/")
    End Sub

    Public Sub Start()
        listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Async Function Serve() As Task
        Do
            Dim context As HttpListenerContext
            Try
                context = Await listener.GetContextAsync()
                LastRequest = DateTime.Now
            Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is HttpListenerException
                Return
            End Try
            Try
                Dim answer = Await Handle(context.Request)
                context.Response.StatusCode = answer.Item1
                Dim body = Text.Encoding.UTF8.GetBytes(answer.Item2)
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(body, 0, body.Length)
            Catch ex As Exception
                Console.Error.WriteLine("Request failed: " & ex.ToString())
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Function

    Private Async Function Handle(ByVal request As HttpListenerRequest) As Task(Of Tuple(Of Integer, String))
        Dim state = JObject.Parse(File.ReadAllText(stateFile))
        Select Case request.Url.AbsolutePath
            Case "/api/v1/event"
                If request.HttpMethod <> "POST" Then Exit Select
                If Not Admitted(state, request.Headers("x-show-id"), request.Headers("x-api-key")) Then Return Refusal()
                Dim fields = Await ReadForm(request)
                fields("machineId") = request.Headers("x-machine-id")
                SyncLock Events
                    Events.Add(fields)
                    lastSent(fields("machineId")) = fields
                End SyncLock
                Console.WriteLine("Event from " & fields("machineId") & ": " & String.Join(", ", fields.Select(Function(f) f.Key & "=" & f.Value)))
                Return Tuple.Create(200, "{""result"":""ok""}")
            Case "/api/v1/heartbeat"
                Dim query = request.QueryString
                If Not Admitted(state, query("showId"), query("apiKey")) Then Return Refusal()
                Dim id = query("id")
                Dim sent As Dictionary(Of String, String) = Nothing
                SyncLock Events
                    lastSent.TryGetValue(id, sent)
                End SyncLock
                Dim commands = TryCast(state("machines")?(id), JObject)
                If sent Is Nothing AndAlso commands Is Nothing Then Return Tuple.Create(404, "{""result"":""unknown machine""}")
                Dim reply As New JObject From {
                    {"machineAlias", If(commands?("alias"), sent?("alias"))},
                    {"result", "ok"},
                    {"deactivate", If(commands?("deactivate"), False)},
                    {"deauthorise", If(commands?("deauthorise"), False)},
                    {"shareSlides", If(commands?("shareSlides"), sent IsNot Nothing AndAlso CBool(sent("shareSlides")))}}
                Console.WriteLine("Heartbeat from " & id & " (count " & query("count") & ", sleep " & query("sleep") & ", deep sleep " & query("deepSleep") & ")")
                Return Tuple.Create(200, reply.ToString())
        End Select
        Return Tuple.Create(404, "{""result"":""not found""}")
    End Function

    Private Shared Function Admitted(ByVal state As JObject, ByVal show As String, ByVal key As String) As Boolean
        Dim known = state("shows")?(If(show, ""))
        Return known IsNot Nothing AndAlso CStr(known) = key
    End Function

    Private Shared Function Refusal() As Tuple(Of Integer, String)
        Return Tuple.Create(403, "{""result"":""wrong show code or access key""}")
    End Function

    ''' <summary>Reads the multipart form's text fields; a slide image is saved and its file named.</summary>
    Private Async Function ReadForm(ByVal request As HttpListenerRequest) As Task(Of Dictionary(Of String, String))
        Dim content As New StreamContent(request.InputStream)
        content.Headers.TryAddWithoutValidation("Content-Type", request.ContentType)
        Dim fields As New Dictionary(Of String, String)
        Dim image As Byte() = Nothing
        For Each part In (Await content.ReadAsMultipartAsync()).Contents
            Dim name = part.Headers.ContentDisposition.Name.Trim(""""c)
            If name = "slide" Then
                image = Await part.ReadAsByteArrayAsync()
            Else
                fields(name) = Await part.ReadAsStringAsync()
            End If
        Next
        If image IsNot Nothing Then
            Dim folder = Path.Combine(ImageFolder, request.Headers("x-machine-id"))
            Directory.CreateDirectory(folder)
            fields("slide") = Path.Combine(folder, fields("slideId") & ".png")
            File.WriteAllBytes(fields("slide"), image)
        End If
        Return fields
    End Function
End Class

Module DashboardProgram

    ''' <summary>Start: Dashboard.exe [state file] [address], by default dashboard-state.json and http://127.0.0.1:3000.</summary>
    Sub Main(ByVal args As String())
        Dim server As New Dashboard(If(args.Length > 0, args(0), "dashboard-state.json"), If(args.Length > 1, args(1), "http://127.0.0.1:3000"))
        server.Start()
        Console.WriteLine("Dashboard stand-in listening; press Enter to stop.")
        Console.ReadLine()
        server.Stop()
    End Sub

End Module

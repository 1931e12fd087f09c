' Stand-in for Zoom's web API (zoom.us/oauth/token and api.zoom.us/v2), which can't be reached
' here. It serves only what Cylaza.Sysatro.TeleConsultation calls:
'   POST /oauth/token?grant_type=account_credentials&account_id=A   Basic client id:secret -> bearer token
'   POST /v2/users/{userId}/meetings   (Bearer)  creates a meeting from the posted JSON and keeps it
'   GET  /v2/meetings/{meetingId}      (Bearer)  the kept meeting, or 404
' Run: dotnet ZoomStub.dll --port P --client-id ID --client-secret SECRET --account ACCOUNT
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Module ZoomStub

    Private ClientId, ClientSecret, Account As String
    Private BaseUrl As String
    ''' <summary>
    ''' Issued tokens and created meetings are kept only in memory for the life of the process, so a
    ''' restart drops every token and meeting, which Zoom itself would keep.
    ''' </summary>
    Private ReadOnly Tokens As New Dictionary(Of String, DateTime)
    Private ReadOnly Meetings As New Dictionary(Of String, JsonObject)
    Private ReadOnly Rnd As New Random()

    Sub Main(args As String())
        Dim port = Arg(args, "--port", "9180")
        ClientId = Arg(args, "--client-id", "")
        ClientSecret = Arg(args, "--client-secret", "")
        Account = Arg(args, "--account", "")
        BaseUrl = "http://127.0.0.1:" & port
        Dim listener As New HttpListener()
        listener.Prefixes.Add(BaseUrl & "/")
        listener.Start()
        Console.WriteLine("Zoom stand-in on " & BaseUrl)
        Do
            Dim ctx = listener.GetContext()
            Dim status As Integer, answer As JsonObject = Nothing
            Try
                Handle(ctx.Request, status, answer)
            Catch ex As Exception
                status = 400 : answer = Failure(300, ex.Message)
            End Try
            Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery} -> {status}")
            Try
                Dim bytes = Encoding.UTF8.GetBytes(answer.ToJsonString())
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = "application/json"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
                Console.WriteLine("  not answered: " & ex.Message)
            End Try
        Loop
    End Sub

    Private Sub Handle(request As HttpListenerRequest, ByRef status As Integer, ByRef answer As JsonObject)
        Dim path = request.Url.AbsolutePath
        Dim auth = If(request.Headers("Authorization"), "")
        Dim m As Match = Nothing
        If request.HttpMethod = "POST" AndAlso path = "/oauth/token" Then
            Dim pair = ""
            If auth.StartsWith("Basic ") Then pair = Encoding.ASCII.GetString(Convert.FromBase64String(auth.Substring(6)))
            If pair <> ClientId & ":" & ClientSecret Then
                status = 401 : answer = New JsonObject From {{"reason", "Invalid client_id or client_secret"}, {"error", "invalid_client"}}
            ElseIf request.QueryString("grant_type") <> "account_credentials" Then
                status = 400 : answer = New JsonObject From {{"reason", "Unsupported grant type"}, {"error", "unsupported_grant_type"}}
            ElseIf request.QueryString("account_id") <> Account Then
                status = 400 : answer = New JsonObject From {{"reason", "Invalid account_id"}, {"error", "invalid_request"}}
            Else
                Dim token = Guid.NewGuid().ToString("N")
                Tokens(token) = DateTime.UtcNow.AddHours(1)
                status = 200 : answer = New JsonObject From {{"access_token", token}, {"token_type", "bearer"}, {"expires_in", 3600}, {"scope", "meeting:write meeting:read"}}
            End If
        ElseIf Not (auth.StartsWith("Bearer ") AndAlso Tokens.ContainsKey(auth.Substring(7)) AndAlso Tokens(auth.Substring(7)) > DateTime.UtcNow) Then
            status = 401 : answer = Failure(124, "Invalid access token.")
        ElseIf request.HttpMethod = "POST" AndAlso Match(path, "^/v2/users/([^/]+)/meetings$", m) Then
            Dim posted As JsonObject
            Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                posted = JsonNode.Parse(reader.ReadToEnd()).AsObject()
            End Using
            Dim id As String
            Do
                id = Rnd.NextInt64(1000000000L, 99999999999L).ToString()
            Loop While Meetings.ContainsKey(id)
            Dim password = Text(posted, "password")
            ' Zoom checks the user in the path, but here any value is accepted and copied into
            ' host_id as given, such as "me". The timezone is always "UTC", whatever was posted.
            Dim meeting As New JsonObject From {
                {"uuid", Convert.ToBase64String(Guid.NewGuid().ToByteArray())},
                {"id", Long.Parse(id)},
                {"host_id", m.Groups(1).Value},
                {"topic", Text(posted, "topic")},
                {"type", If(posted("type")?.GetValue(Of Integer)(), 2)},
                {"status", "waiting"},
                {"start_time", Text(posted, "start_time")},
                {"duration", If(posted("duration")?.GetValue(Of Integer)(), 0)},
                {"timezone", "UTC"},
                {"agenda", Text(posted, "agenda")},
                {"created_at", DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")},
                {"start_url", $"{BaseUrl}/s/{id}?zak={Guid.NewGuid():N}"},
                {"join_url", $"{BaseUrl}/j/{id}?pwd={Uri.EscapeDataString(password)}"},
                {"password", password}}
            Meetings(id) = meeting
            status = 201 : answer = meeting
        ElseIf request.HttpMethod = "GET" AndAlso Match(path, "^/v2/meetings/([^/]+)$", m) Then
            If Meetings.ContainsKey(m.Groups(1).Value) Then
                status = 200 : answer = Meetings(m.Groups(1).Value).DeepClone().AsObject()
            Else
                status = 404 : answer = Failure(3001, $"Meeting does not exist: {m.Groups(1).Value}.")
            End If
        Else
            status = 404 : answer = Failure(404, "Not found: " & request.HttpMethod & " " & path)
        End If
    End Sub

    Private Function Match(path As String, pattern As String, ByRef m As Match) As Boolean
        m = Regex.Match(path, pattern)
        Return m.Success
    End Function

    Private Function Text(node As JsonObject, name As String) As String
        Return If(node(name)?.GetValue(Of String)(), "")
    End Function

    Private Function Failure(code As Integer, message As String) As JsonObject
        Return New JsonObject From {{"code", code}, {"message", message}}
    End Function

    Private Function Arg(args As String(), name As String, fallback As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), fallback)
    End Function

End Module

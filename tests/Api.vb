Imports Npgsql

''' <summary>
''' Calls the hosted program over HTTP as its clients do, and makes the rows a test needs.
''' CYLAZA_URL and CYLAZA_DB come from scripts/test.sh.
''' </summary>
Public Module Api

    Private ReadOnly Client As New HttpClient With {.BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("CYLAZA_URL"), "http://127.0.0.1:8080"))}
    Private ReadOnly ConnString As String = If(Environment.GetEnvironmentVariable("CYLAZA_DB"), "Host=127.0.0.1;Port=55432;Database=cylaza;Username=postgres")

    ''' <summary>A value unique to the call, so that tests do not share rows.</summary>
    Public Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10).ToUpper()
    End Function

    Public Function Send(method As String, path As String, Optional body As Object = Nothing, Optional headers As Object = Nothing) As HttpResponseMessage
        Dim request As New HttpRequestMessage(New HttpMethod(method), path)
        If body IsNot Nothing Then
            request.Content = New StringContent(If(TypeOf body Is String, body, Newtonsoft.Json.JsonConvert.SerializeObject(body)), Text.Encoding.UTF8,
                                                If(TypeOf body Is String AndAlso body.StartsWith("<"), "text/xml", "application/json"))
        End If
        If TypeOf headers Is IDictionary(Of String, String) Then
            For Each h In CType(headers, IDictionary(Of String, String))
                request.Headers.TryAddWithoutValidation(h.Key, h.Value)
            Next
        ElseIf headers IsNot Nothing Then
            For Each p In headers.GetType().GetProperties()
                request.Headers.TryAddWithoutValidation(p.Name.Replace("_", "-"), CStr(p.GetValue(headers)))
            Next
        End If
        Return Client.SendAsync(request).Result
    End Function

    ''' <summary>Sends the request and reads the JSON answer.</summary>
    Public Function Json(method As String, path As String, Optional body As Object = Nothing, Optional headers As Object = Nothing) As JToken
        Dim response = Send(method, path, body, headers)
        Dim text = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, $"{response.StatusCode}: {text}")
        Return JToken.Parse(text)
    End Function

    ''' <summary>The error code of a REST answer (errorinfo.code).</summary>
    Public Function Code(answer As JToken) As Integer
        Return answer("errorinfo")("code").Value(Of Integer)
    End Function

    ''' <summary>Calls a web method of the .asmx at path by SOAP, its parameters as name, value,
    ''' name, value ...: the answer's text.</summary>
    Public Function SoapText(path As String, method As String, ParamArray parameters As String()) As String
        Dim body As New Text.StringBuilder
        For i = 0 To parameters.Length - 1 Step 2
            body.Append($"<{parameters(i)}>{Security.SecurityElement.Escape(parameters(i + 1))}</{parameters(i)}>")
        Next
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                       $"<{method} xmlns=""http://tempuri.org/"">{body}</{method}></soap:Body></soap:Envelope>"
        Dim response = Send("POST", path, envelope, New With {.SOAPAction = $"""http://tempuri.org/{method}"""})
        Dim text = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, text)
        Return text
    End Function

    ''' <summary>Sets the hospitals' setting (the HOSPITALSETTINGS row of the name).</summary>
    Public Sub Setting(name As String, value As String)
        Sql("INSERT INTO HOSPITALSETTINGS VALUES (@p0, @p1) ON CONFLICT (HS_NAME) DO UPDATE SET HS_VALUE = @p1", name, value)
    End Sub

    ''' <summary>The mails the SMTP stand-in took for the address (each as received, its envelope
    ''' first), from its folder CYLAZA_MAIL_DIR, which scripts/test.sh passes.</summary>
    Public Function MailsTo(address As String) As String()
        Dim folder = If(Environment.GetEnvironmentVariable("CYLAZA_MAIL_DIR"), "/tmp/cylaza-run/mail")
        Return IO.Directory.GetFiles(folder, "*.eml").Order().Select(Function(f) IO.File.ReadAllText(f)).
            Where(Function(m) m.Split(vbCrLf)(1).Contains("<" & address & ">")).ToArray()
    End Function

    Public Sub Sql(command As String, ParamArray values As Object())
        Scalar(command, values)
    End Sub

    Public Function Scalar(command As String, ParamArray values As Object()) As Object
        Using cn As New NpgsqlConnection(ConnString)
            cn.Open()
            Using cmd As New NpgsqlCommand(command, cn)
                For i = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, values(i))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

End Module

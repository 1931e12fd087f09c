' Creates and looks up online consultation meetings on Zoom or Jitsi, and reports the outcome on a
' TeleConsultMeeting object instead of through exceptions. GenerateInvitation and GetMeetingInfo
' read TeleConsultInfo.TeleConsultApp and dispatch to a provider method. That method fills links,
' id and Success on the same meeting instance it was given, then returns it. For Zoom, each call
' first fetches a new access token with account credentials, sends JSON to the API base in
' TeleConsultAppUrl, and maps the reply through ZoomMeetingResponse. For Jitsi, no request is
' made: the join and start links are built locally, each carrying its own signed token. The public
' entry points and meeting methods log caught exceptions through GenFunction and return Success =
' False with the message in ResponseMessage; the token helper returns an empty string instead.
Imports Cylaza.Sysatro.RestAPI
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net

Namespace Global.Cylaza.Sysatro.TeleConsultation
''' <summary>
''' Has no fields; each method creates its own GenFunction helper, so an instance carries nothing
''' from one call to the next.
''' </summary>
Public Class TeleConsultation
    ''' <summary>
    ''' A Nothing app name falls to Case Else. The Throw there is caught by this same Try, so for an
    ''' unsupported app the caller gets Success = False and ResponseMessage "UnSupported meeting App
    ''' :" followed by the name, not an exception. Provider methods catch their own errors, so this
    ''' handler mostly sees the unsupported case or a Nothing teleConsultInfo.
    ''' </summary>
    Public Function GenerateInvitation(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting
        Dim objGen As New GenFunction
        Try
            Select Case teleConsultInfo.TeleConsultApp
                Case "ZOOM" : Return CreateMeeting_zoomv2(teleConsultInfo, teleConsultMeeting)
                Case "JITSI" : Return CreateMeeting_Jitsi(teleConsultInfo, teleConsultMeeting)
                Case Else
                    Throw New Exception("UnSupported meeting App :" & teleConsultInfo.TeleConsultApp)
            End Select
        Catch ex As Exception
            ' RawUrl comes from HttpContext.Current, so the log line assumes a live ASP.NET
            ' request; outside one the handler itself throws a NullReferenceException that escapes
            ' to the caller.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The caller's own object is marked failed and handed back, so any fields a provider
            ' method already set keep their values.
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function

    ''' <summary>
    ''' Zoom lookups need MeetingId set, normally from an earlier creation, and the same object is
    ''' updated in place with the stored values.
    ''' </summary>
    Public Function GetMeetingInfo(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting
        Dim objGen As New GenFunction
        Try
            Select Case teleConsultInfo.TeleConsultApp
                Case "ZOOM" : Return GetMeeting_zoomv2(teleConsultInfo, teleConsultMeeting)
                ' Jitsi has no stored meeting to fetch, so the creation routine is reused and
                ' simply rebuilds both links from the meeting's own fields.
                Case "JITSI" : Return CreateMeeting_Jitsi(teleConsultInfo, teleConsultMeeting)
                Case Else
                    Throw New Exception("UnSupported meeting App :" & teleConsultInfo.TeleConsultApp)
            End Select
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function

    ''' <summary>
    ''' Gets a bearer token by the account-credentials grant: OwnerKey and OwnerSecret act as client
    ''' id and secret in a Basic header, and the account id goes in the query string. A new token is
    ''' requested on every call and nothing is cached. Returns "" both when SendRequest reports
    ''' failure, which is not logged here, and when an exception is caught; callers turn "" into a
    ''' thrown "Failed to get access token".
    ''' </summary>
    Private Function GetAccessToken_Zoomv2(teleConsultInfo As TeleConsultInfo) As String
        Dim objGen As New GenFunction
        Dim client_id As String = teleConsultInfo.OwnerKey
        Dim client_secret As String = teleConsultInfo.OwnerSecret
        Dim account_id As String = teleConsultInfo.OwnerId
        Try
            Dim dictHeaders As New Dictionary(Of String, String)
            ' OwnerId may pack "account|user": "A1|U9" gives A1 here and U9 as the user in
            ' CreateMeeting_zoomv2. IndexOf > 0 needs the pipe after the first character, so a
            ' plain id or "|U9" is used whole. A Nothing OwnerId throws here and ends in the catch
            ' with "".
            If teleConsultInfo.OwnerId.IndexOf("|") > 0 Then
                account_id = teleConsultInfo.OwnerId.Split("|")(0)
            Else
                account_id = teleConsultInfo.OwnerId
            End If

            Dim authBasic As String
            authBasic = client_id & ":" & client_secret
            ' The Basic credential is base64 of "key:secret" in ASCII; any non-ASCII character in
            ' the key or secret is encoded as '?' before base64.
            authBasic = Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(authBasic))
            dictHeaders.Add("authorization", "Basic " & authBasic)
            dictHeaders.Add("Content-Type", "application/x-www-form-urlencoded")
            ' appSettings ZoomTokenUrl, when set, replaces the token address (e.g. with a stand-in).
            Dim strUrl As String = objGen.GetConfiguration("ZoomTokenUrl")
            ' The built-in address already ends in "?", so a configured ZoomTokenUrl must also end
            ' in "?" or "&" for the parameters appended next to form a valid query.
            If strUrl = "" Then strUrl = "https://zoom.us/oauth/token?"
            strUrl = strUrl & "grant_type=account_credentials&account_id=" & account_id
            Dim strResponse As String
            ' SecurityProtocol is a process-wide ServicePointManager setting; assigning Tls12
            ' alone replaces any other enabled protocols for every later connection in the
            ' application, not just this request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' SendRequest's Boolean picks the branch; on True the reply text in strResponse is
            ' read as JSON and only its access_token is kept.
            If objGen.SendRequest(strUrl, "", "POST", strResponse, dictHeaders) Then
                Dim dt As ZoomTokenResponse
                dt = JsonConvert.DeserializeObject(Of ZoomTokenResponse)(strResponse)
                Return dt.access_token
            Else
                Return ""
            End If

        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Schedules a Zoom meeting in three steps: token, a JSON body built as text with apostrophes,
    ''' and a POST to /users/{user}/meetings. On success the reply's join URL, id and start URL are
    ''' copied onto teleConsultMeeting and Success is set. On failure the reply body, if any came
    ''' back, is logged after the exception so the API's error text is kept.
    ''' </summary>
    Private Function CreateMeeting_zoomv2(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As TeleConsultMeeting
        Dim objGen As New GenFunction
        Dim strData As String = ""
        Dim strResponse As String
        Try
            Dim accessToken As String = GetAccessToken_Zoomv2(teleConsultInfo)
            ' Throwing sends a token failure into the catch below, so the caller sees
            ' ResponseMessage "Failed to get access token".
            If accessToken = "" Then Throw New Exception("Failed to get access token")

            ' Converts the local StartTime to UTC by subtracting the offset in effect at
            ' StartTime itself. Example: at UTC+05:30 the offset is 330, so 10:00 local is sent as
            ' 04:30.
            Dim timezoneOffsetInMins As Integer = TimeZoneInfo.Local.GetUtcOffset(teleConsultMeeting.StartTime).TotalMinutes
            strData = " { "
            strData = strData & "  'topic': " & JsonQuote(teleConsultMeeting.MeetingSubject) & ", "
            strData = strData & "  'type': 2, " 'Schedule a meeting
            ' The offset was stored in an Integer, so a fractional minute offset is rounded before
            ' subtracting. The pattern ends in Z so the converted value reads as UTC.
            strData = strData & "  'start_time': '" & objGen.GetDateString(teleConsultMeeting.StartTime.AddMinutes(-1 * timezoneOffsetInMins) _
                , "yyyy-MM-dd'T'HH:mm:ssZ") & "', "
            ' Duration is text: Convert.ToInt32 turns "30" into 30, Nothing becomes 0, and a
            ' non-numeric value throws FormatException into the catch.
            strData = strData & "  'duration': " & Convert.ToInt32(teleConsultMeeting.Duration) & ", "
            strData = strData & "  'password': " & JsonQuote(teleConsultMeeting.Password) & ", "
            strData = strData & "  'agenda': " & JsonQuote(teleConsultMeeting.MeetingSubject) & ", "
            strData = strData & "  'settings': { "
            strData = strData & "    'host_video': true, "
            strData = strData & "    'participant_video': true, "
            strData = strData & "    'cn_meeting': false, "
            strData = strData & "    'in_meeting': true, "
            strData = strData & "    'join_before_host':true, "
            strData = strData & "    'mute_upon_entry': false, "
            strData = strData & "    'watermark': false, "
            strData = strData & "    'use_pmi': false, "
            strData = strData & "    'approval_type': 0, "
            strData = strData & "    'registration_type': 1, "
            strData = strData & "    'audio': 'both', "
            strData = strData & "    'auto_recording': 'none', "
            strData = strData & "    'enforce_login': false, "
            strData = strData & "    'enforce_login_domains': false, "
            strData = strData & "    'alternative_hosts': '', "
            strData = strData & "    'global_dial_in_countries': [ "
            strData = strData & "    ], "
            strData = strData & "    'registrants_email_notification': false " & " } "
            strData = strData & "} "
            ' Every apostrophe becomes a double quote here, whether it sits in a key, a string
            ' value or the empty alternative_hosts, which yields standard JSON. Values from
            ' JsonQuote carry no raw apostrophe, so their contents are untouched.
            strData = strData.Replace("'", """")
            Dim dictHeaders As New Dictionary(Of String, String)
            dictHeaders.Add("authorization", "Bearer " & accessToken)
            dictHeaders.Add("Content-Type", "application/json")
            Dim userId As String
            ' Takes the second half of "account|user" as the user in the path; without a pipe the
            ' whole OwnerId serves as both account and user. "A1|" leaves an empty user segment.
            If teleConsultInfo.OwnerId.IndexOf("|") > 0 Then
                userId = teleConsultInfo.OwnerId.Split("|")(1)
            Else
                userId = teleConsultInfo.OwnerId
            End If
            ' TeleConsultAppUrl is the API base and must not end in a slash, since "/users/" is
            ' appended directly.
            Dim strUrl As String = teleConsultInfo.TeleConsultAppUrl & "/users/" & userId & "/meetings"
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            If objGen.SendRequest(strUrl, strData, "POST", strResponse, dictHeaders) Then
                Dim dt As ZoomMeetingResponse = JsonConvert.DeserializeObject(Of ZoomMeetingResponse)(strResponse)
                teleConsultMeeting.MeetingJoinUrl = dt.join_url
                teleConsultMeeting.MeetingId = dt.id
                teleConsultMeeting.MeetingStartUrl = dt.start_url
            Else
                ' A False from SendRequest becomes an exception so it reaches the same catch,
                ' where any reply text is logged too.
                Throw New Exception("Failed to get response from zoom")
            End If
            teleConsultMeeting.Success = True

            Return teleConsultMeeting
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' strResponse is still Nothing when the failure happened before the request returned,
            ' and IsNullOrEmpty then skips the second log line.
            If Not String.IsNullOrEmpty(strResponse) Then objGen.AddToLogFile(strResponse, ex, "", "")
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function
    ''' <summary>
    ''' Reads a meeting back by MeetingId with a GET and overwrites id, links, subject, duration,
    ''' password and start time with the stored values. The subject comes from agenda, which
    ''' creation fills with the same text as topic.
    ''' </summary>
    Private Function GetMeeting_zoomv2(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As TeleConsultMeeting
        Dim objGen As New GenFunction
        Dim strResponse As String
        Try
            Dim accessToken As String = GetAccessToken_Zoomv2(teleConsultInfo)
            If accessToken = "" Then Throw New Exception("Failed to get access token")

            Dim dictHeaders As New Dictionary(Of String, String)
            dictHeaders.Add("authorization", "Bearer " & accessToken)
            dictHeaders.Add("Content-Type", "application/json")

            ' Hyphens are removed, so an id written as 123-456-7890 is sent as 1234567890. A
            ' Nothing MeetingId throws here and ends in the catch.
            Dim strUrl As String = teleConsultInfo.TeleConsultAppUrl & "/meetings/" & teleConsultMeeting.MeetingId.Replace("-", "")
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            If objGen.SendRequest(strUrl, "", "GET", strResponse, dictHeaders) Then
                Dim dt As ZoomMeetingResponse = JsonConvert.DeserializeObject(Of ZoomMeetingResponse)(strResponse)
                teleConsultMeeting.MeetingJoinUrl = dt.join_url
                teleConsultMeeting.MeetingId = dt.id
                teleConsultMeeting.MeetingStartUrl = dt.start_url
                teleConsultMeeting.MeetingSubject = dt.agenda
                ' Duration receives the reply's duration text as is, with no numeric conversion.
                teleConsultMeeting.Duration = dt.duration
                teleConsultMeeting.Password = dt.password
                objGen.ConvertToDate(dt.start_time, teleConsultMeeting.StartTime, "yyyy/MM/dd'T'HH:mm:ss.fffzzz")
            Else
                Throw New Exception("Failed to get response from zoom")
            End If
            teleConsultMeeting.Success = True

            Return teleConsultMeeting
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            If Not String.IsNullOrEmpty(strResponse) Then objGen.AddToLogFile(strResponse, ex, "", "")
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function
    ''' <summary>
    ''' Uses the same request body and reply handling as CreateMeeting_zoomv2 but authenticates with
    ''' a self-signed token instead of the token exchange. OwnerId is used whole as the user
    ''' segment, with no pipe split.
    ''' </summary>
    Private Function CreateMeeting_zoom(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As TeleConsultMeeting
        Dim objGen As New GenFunction
        Dim strData As String = ""
        Dim strResponse As String
        Try
            Dim timezoneOffsetInMins As Integer = TimeZoneInfo.Local.GetUtcOffset(teleConsultMeeting.StartTime).TotalMinutes
            strData = " { "
            strData = strData & "  'topic': " & JsonQuote(teleConsultMeeting.MeetingSubject) & ", "
            strData = strData & "  'type': 2, " 'Schedule a meeting
            strData = strData & "  'start_time': '" & objGen.GetDateString(teleConsultMeeting.StartTime.AddMinutes(-1 * timezoneOffsetInMins) _
                , "yyyy-MM-dd'T'HH:mm:ssZ") & "', "
            strData = strData & "  'duration': " & Convert.ToInt32(teleConsultMeeting.Duration) & ", "
            strData = strData & "  'password': " & JsonQuote(teleConsultMeeting.Password) & ", "
            strData = strData & "  'agenda': " & JsonQuote(teleConsultMeeting.MeetingSubject) & ", "
            strData = strData & "  'settings': { "
            strData = strData & "    'host_video': true, "
            strData = strData & "    'participant_video': true, "
            strData = strData & "    'cn_meeting': false, "
            strData = strData & "    'in_meeting': true, "
            strData = strData & "    'join_before_host':true, "
            strData = strData & "    'mute_upon_entry': false, "
            strData = strData & "    'watermark': false, "
            strData = strData & "    'use_pmi': false, "
            strData = strData & "    'approval_type': 0, "
            strData = strData & "    'registration_type': 1, "
            strData = strData & "    'audio': 'both', "
            strData = strData & "    'auto_recording': 'none', "
            strData = strData & "    'enforce_login': false, "
            strData = strData & "    'enforce_login_domains': false, "
            strData = strData & "    'alternative_hosts': '', "
            strData = strData & "    'global_dial_in_countries': [ "
            strData = strData & "    ], "
            strData = strData & "    'registrants_email_notification': false " & " } "
            strData = strData & "} "
            strData = strData.Replace("'", """")

            ' Token claims: issuer is OwnerKey and expiry is ten minutes ahead as epoch seconds;
            ' CreateJWT signs them with OwnerSecret.
            Dim payload As String = "{"
            payload = payload & "'iss': '" & teleConsultInfo.OwnerKey & "',"
            payload = payload & "'exp':" & GetEpoch(DateTime.Now.AddMinutes(10)) & ""
            payload = payload & "}"
            Dim token As String = objGen.CreateJWT(payload, teleConsultInfo.OwnerSecret)
            Dim dictHeaders As New Dictionary(Of String, String)
            dictHeaders.Add("authorization", "Bearer " & token)
            dictHeaders.Add("Content-Type", "application/json")
            Dim strUrl As String = teleConsultInfo.TeleConsultAppUrl & "/users/" & teleConsultInfo.OwnerId & "/meetings"
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            If objGen.SendRequest(strUrl, strData, "POST", strResponse, dictHeaders) Then
                Dim dt As ZoomMeetingResponse = JsonConvert.DeserializeObject(Of ZoomMeetingResponse)(strResponse)
                teleConsultMeeting.MeetingJoinUrl = dt.join_url
                teleConsultMeeting.MeetingId = dt.id
                teleConsultMeeting.MeetingStartUrl = dt.start_url
            Else
                Throw New Exception("Failed to get response from zoom")
            End If
            teleConsultMeeting.Success = True

            Return teleConsultMeeting
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            If Not String.IsNullOrEmpty(strResponse) Then objGen.AddToLogFile(strResponse, ex, "", "")
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function
    ''' <summary>
    ''' Read counterpart of CreateMeeting_zoom: the same ten-minute self-signed token, then the same
    ''' GET, hyphen stripping and field mapping as GetMeeting_zoomv2.
    ''' </summary>
    Private Function GetMeeting_zoom(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As TeleConsultMeeting
        Dim objGen As New GenFunction
        Dim strResponse As String
        Try
            Dim payload As String = "{"
            payload = payload & "'iss': '" & teleConsultInfo.OwnerKey & "',"
            payload = payload & "'exp':" & GetEpoch(DateTime.Now.AddMinutes(10)) & ""
            payload = payload & "}"
            Dim token As String = objGen.CreateJWT(payload, teleConsultInfo.OwnerSecret)
            Dim dictHeaders As New Dictionary(Of String, String)
            dictHeaders.Add("authorization", "Bearer " & token)
            dictHeaders.Add("Content-Type", "application/json")

            Dim strUrl As String = teleConsultInfo.TeleConsultAppUrl & "/meetings/" & teleConsultMeeting.MeetingId.Replace("-", "")
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            If objGen.SendRequest(strUrl, "", "GET", strResponse, dictHeaders) Then
                Dim dt As ZoomMeetingResponse = JsonConvert.DeserializeObject(Of ZoomMeetingResponse)(strResponse)
                teleConsultMeeting.MeetingJoinUrl = dt.join_url
                teleConsultMeeting.MeetingId = dt.id
                teleConsultMeeting.MeetingStartUrl = dt.start_url
                teleConsultMeeting.MeetingSubject = dt.agenda
                teleConsultMeeting.Duration = dt.duration
                teleConsultMeeting.Password = dt.password
                objGen.ConvertToDate(dt.start_time, teleConsultMeeting.StartTime, "yyyy/MM/dd'T'HH:mm:ss.fffzzz")
            Else
                Throw New Exception("Failed to get response from zoom")
            End If
            teleConsultMeeting.Success = True

            Return teleConsultMeeting
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            If Not String.IsNullOrEmpty(strResponse) Then objGen.AddToLogFile(strResponse, ex, "", "")
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function
    ''' <summary>
    ''' Builds both links locally with no network call, so Success is True whenever the needed
    ''' fields are present. The two signed payloads differ only in type: G goes into MeetingJoinUrl
    ''' and M into MeetingStartUrl, which lets the receiving page tell the two links apart.
    ''' </summary>
    Private Function CreateMeeting_Jitsi(teleConsultInfo As Cylaza.Sysatro.TeleConsultation.TeleConsultInfo, teleConsultMeeting As Cylaza.Sysatro.TeleConsultation.TeleConsultMeeting) As TeleConsultMeeting
        Dim objGen As New GenFunction
        Try
            Dim payload As String = ""
            ' Apostrophes are stripped from the doctor and patient names before quoting; a Nothing
            ' DoctorName or PatientName throws here and the caller gets Success = False. The
            ' meeting id passes through GetBase64Url and appears both in the token as mid and in
            ' the link as id.
            payload = "{'mid':'" & objGen.GetBase64Url(teleConsultMeeting.MeetingId) & "','doc':" & JsonQuote(teleConsultMeeting.DoctorName.Replace("'", "")) & _
                ",'type':'G','ptn':" & JsonQuote(teleConsultMeeting.PatientID) & ",'ptName':" & JsonQuote(teleConsultMeeting.PatientName.Replace("'", "")) & "}"
            ' The link appends "&id=" and "&jwt=" straight to TeleConsultAppUrl, so the configured
            ' URL must already contain a query string.
            teleConsultMeeting.MeetingJoinUrl = teleConsultInfo.TeleConsultAppUrl & "&id=" & objGen.GetBase64Url(teleConsultMeeting.MeetingId) & "&jwt=" & objGen.CreateJWT(payload, "JITSI_JWT_SECRET_PLACEHOLDER")
            payload = "{'mid':'" & objGen.GetBase64Url(teleConsultMeeting.MeetingId) & "','doc':" & JsonQuote(teleConsultMeeting.DoctorName.Replace("'", "")) & _
                ",'type':'M','ptn':" & JsonQuote(teleConsultMeeting.PatientID) & ",'ptName':" & JsonQuote(teleConsultMeeting.PatientName.Replace("'", "")) & "}"
            teleConsultMeeting.MeetingStartUrl = teleConsultInfo.TeleConsultAppUrl & "&id=" & objGen.GetBase64Url(teleConsultMeeting.MeetingId) & "&jwt=" & objGen.CreateJWT(payload, "JITSI_JWT_SECRET_PLACEHOLDER")
            teleConsultMeeting.Success = True
            Return teleConsultMeeting
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            teleConsultMeeting.Success = False
            teleConsultMeeting.ResponseMessage = ex.Message
            Return teleConsultMeeting
        End Try
    End Function
    Private Function JsonQuote(ByVal value As String) As String
        Return JsonConvert.ToString(value, "'"c, StringEscapeHandling.EscapeHtml)
    End Function
    ''' <summary>
    ''' Whole seconds from the Unix epoch built below to dDate, by plain subtraction. DateTime
    ''' subtraction ignores Kind, so a local dDate gives a count on the local clock. CLng rounds
    ''' half to even: 600.5 seconds gives 600 and 601.5 gives 602.
    ''' </summary>
    Private Function GetEpoch(ByVal dDate As DateTime) As Long
        Dim dt32Epoch As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        Dim dtTimeSpan As TimeSpan = dDate - dt32Epoch
        Return CLng(dtTimeSpan.TotalSeconds)
    End Function

End Class
''' <summary>
''' Provider settings for one call. TeleConsultApp selects the branch ("ZOOM" or "JITSI").
''' TeleConsultAppUrl is the API base for Zoom and the link prefix for Jitsi. OwnerId is an account
''' id or an "account|user" pair. OwnerKey and OwnerSecret are the client id and secret for the
''' token request, or issuer and signing key for the self-signed token.
''' </summary>
Public Class TeleConsultInfo
    Private _TeleConsultApp As String
    Private _TeleConsultAppUrl As String
    Private _OwnerId As String
    Private _OwnerKey As String
    Private _OwnerSecret As String

    Public Property TeleConsultApp As String
        Get
            Return _TeleConsultApp
        End Get
        Set(value As String)
            _TeleConsultApp = value
        End Set
    End Property

    Public Property TeleConsultAppUrl As String
        Get
            Return _TeleConsultAppUrl
        End Get
        Set(value As String)
            _TeleConsultAppUrl = value
        End Set
    End Property

    Public Property OwnerId As String
        Get
            Return _OwnerId
        End Get
        Set(value As String)
            _OwnerId = value
        End Set
    End Property

    Public Property OwnerKey As String
        Get
            Return _OwnerKey
        End Get
        Set(value As String)
            _OwnerKey = value
        End Set
    End Property

    Public Property OwnerSecret As String
        Get
            Return _OwnerSecret
        End Get
        Set(value As String)
            _OwnerSecret = value
        End Set
    End Property
End Class

''' <summary>
''' Both input and result of every call. The caller fills subject, start time, duration and password
''' for Zoom creation, and MeetingId and names for Jitsi links or lookups. The methods write links,
''' id, Success and ResponseMessage back onto the same object. ResponseMessage is only written on
''' failure, so a reused object keeps an older message after a later success.
''' </summary>
Public Class TeleConsultMeeting
    Private _MeetingId As String
    Private _MeetingSubject As String
    ''' <summary>
    ''' Treated as server-local time; Zoom creation converts it to UTC using the local offset in
    ''' effect at this instant.
    ''' </summary>
    Private _StartTime As DateTime
    ''' <summary>
    ''' Held as text; creation converts it with Convert.ToInt32, and lookups store the reply's
    ''' duration text back unchanged.
    ''' </summary>
    Private _Duration As String
    Private _Password As String
    Private _MeetingJoinUrl As String
    Private _MeetingStartUrl As String
    Private _PatientName As String
    Private _PatientID As String
    Private _DoctorName As String
    ''' <summary>
    ''' Starts False, so only an explicit assignment in a provider method marks a call as
    ''' successful.
    ''' </summary>
    Private _Success As Boolean
    Private _ResponseMessage As String


    Public Property MeetingId As String
        Get
            Return _MeetingId
        End Get
        Set(value As String)
            _MeetingId = value
        End Set
    End Property

    Public Property MeetingSubject As String
        Get
            Return _MeetingSubject
        End Get
        Set(value As String)
            _MeetingSubject = value
        End Set
    End Property

    Public Property StartTime As DateTime
        Get
            Return _StartTime
        End Get
        Set(value As DateTime)
            _StartTime = value
        End Set
    End Property

    Public Property Duration As String
        Get
            Return _Duration
        End Get
        Set(value As String)
            _Duration = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    Public Property MeetingJoinUrl As String
        Get
            Return _MeetingJoinUrl
        End Get
        Set(value As String)
            _MeetingJoinUrl = value
        End Set
    End Property

    Public Property MeetingStartUrl As String
        Get
            Return _MeetingStartUrl
        End Get
        Set(value As String)
            _MeetingStartUrl = value
        End Set
    End Property

    Public Property PatientName As String
        Get
            Return _PatientName
        End Get
        Set(value As String)
            _PatientName = value
        End Set
    End Property

    Public Property PatientID As String
        Get
            Return _PatientID
        End Get
        Set(value As String)
            _PatientID = value
        End Set
    End Property

    Public Property DoctorName As String
        Get
            Return _DoctorName
        End Get
        Set(value As String)
            _DoctorName = value
        End Set
    End Property

    Public Property Success As Boolean
        Get
            Return _Success
        End Get
        Set(value As Boolean)
            _Success = value
        End Set
    End Property

    Public Property ResponseMessage As String
        Get
            Return _ResponseMessage
        End Get
        Set(value As String)
            _ResponseMessage = value
        End Set
    End Property
End Class

''' <summary>
''' Target for Json.NET deserialization of Zoom meeting replies. Property names match the JSON field
''' names. Every property is a String, so numeric values in the reply are kept as their text, for
''' example id is stored as a string of digits.
''' </summary>
Public Class ZoomMeetingResponse
    Private _uuid As String
    Private _id As String
    Private _host_id As String
    Private _topic As String
    Private _type As String
    Private _status As String
    Private _start_time As String
    Private _duration As String
    Private _timezone As String
    Private _agenda As String
    Private _created_at As String
    Private _start_url As String
    Private _join_url As String
    Private _password As String
    Private _h323_password As String
    Private _pstn_password As String
    Private _encrypted_password As String

    Public Property uuid As String
        Get
            Return _uuid
        End Get
        Set(value As String)
            _uuid = value
        End Set
    End Property

    Public Property id As String
        Get
            Return _id
        End Get
        Set(value As String)
            _id = value
        End Set
    End Property

    Public Property host_id As String
        Get
            Return _host_id
        End Get
        Set(value As String)
            _host_id = value
        End Set
    End Property

    Public Property topic As String
        Get
            Return _topic
        End Get
        Set(value As String)
            _topic = value
        End Set
    End Property

    Public Property type As String
        Get
            Return _type
        End Get
        Set(value As String)
            _type = value
        End Set
    End Property

    Public Property status As String
        Get
            Return _status
        End Get
        Set(value As String)
            _status = value
        End Set
    End Property

    Public Property start_time As String
        Get
            Return _start_time
        End Get
        Set(value As String)
            _start_time = value
        End Set
    End Property

    Public Property duration As String
        Get
            Return _duration
        End Get
        Set(value As String)
            _duration = value
        End Set
    End Property

    Public Property timezone As String
        Get
            Return _timezone
        End Get
        Set(value As String)
            _timezone = value
        End Set
    End Property

    Public Property agenda As String
        Get
            Return _agenda
        End Get
        Set(value As String)
            _agenda = value
        End Set
    End Property

    Public Property created_at As String
        Get
            Return _created_at
        End Get
        Set(value As String)
            _created_at = value
        End Set
    End Property

    Public Property start_url As String
        Get
            Return _start_url
        End Get
        Set(value As String)
            _start_url = value
        End Set
    End Property

    Public Property join_url As String
        Get
            Return _join_url
        End Get
        Set(value As String)
            _join_url = value
        End Set
    End Property

    Public Property password As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property

    Public Property h323_password As String
        Get
            Return _h323_password
        End Get
        Set(value As String)
            _h323_password = value
        End Set
    End Property

    Public Property pstn_password As String
        Get
            Return _pstn_password
        End Get
        Set(value As String)
            _pstn_password = value
        End Set
    End Property

    Public Property encrypted_password As String
        Get
            Return _encrypted_password
        End Get
        Set(value As String)
            _encrypted_password = value
        End Set
    End Property

End Class

End Namespace

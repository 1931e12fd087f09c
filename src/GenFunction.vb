Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Global

''' <summary>
''' Shared helpers used across the services: logging, date text, settings, hashing and encryption,
''' outgoing mail, HTTP and FTP calls.
''' </summary>
Public Class GenFunction

    Private Shared ReadOnly LogLock As New Object

    ''' <summary>
    ''' Appends a timestamped line to ErrorLog\ErrorLog_yyyyMMdd.txt under the web application (or
    ''' under the base directory when there is no web application). userCode and formName are
    ''' written only when given. Never throws, so it is safe inside Catch blocks.
    ''' </summary>
    Public Sub AddToLogFile(ByVal message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal userCode As String = "", Optional ByVal formName As String = "")
        Try
            Dim sRoot As String = HttpRuntime.AppDomainAppPath
            If String.IsNullOrEmpty(sRoot) Then sRoot = AppDomain.CurrentDomain.BaseDirectory
            Dim sFolder As String = Path.Combine(sRoot, "ErrorLog")
            If Not Directory.Exists(sFolder) Then Directory.CreateDirectory(sFolder)

            Dim sLine As String = Date.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & " : " & message
            If Not String.IsNullOrEmpty(userCode) Then sLine = sLine & " , User : " & userCode
            If Not String.IsNullOrEmpty(formName) Then sLine = sLine & " , Form : " & formName
            If Not IsNothing(ex) Then sLine = sLine & Environment.NewLine & ex.ToString()

            SyncLock LogLock
                File.AppendAllText(Path.Combine(sFolder, "ErrorLog_" & Date.Now.ToString("yyyyMMdd") & ".txt"), sLine & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The first address in X-Forwarded-For when present, otherwise UserHostAddress. "" outside a
    ''' request.
    ''' </summary>
    Public Function GetClientIPAddress() As String
        If IsNothing(HttpContext.Current) Then Return ""
        Dim request As HttpRequest = HttpContext.Current.Request
        Dim sIP As String = request.ServerVariables("HTTP_X_FORWARDED_FOR")
        If Not String.IsNullOrEmpty(sIP) Then Return sIP.Split(","c)(0).Trim()
        Return If(request.UserHostAddress, "")
    End Function

    ''' <summary>
    ''' Parses text exactly in the given format with invariant culture. Returns False, and leaves
    ''' the minimum date in result, when the text does not match.
    ''' </summary>
    Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
        Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    Public Function ConvertToTime(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
        Return ConvertToDate(text, result, format)
    End Function

    ''' <summary>
    ''' Formats with invariant culture, so "/" and month names do not follow the server culture.
    ''' </summary>
    Public Function GetDateString(ByVal dDate As Date, ByVal format As String) As String
        Return dDate.ToString(format, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The appSettings value for key, or "" when the key is missing.
    ''' </summary>
    Public Function GetConfiguration(ByVal key As String) As String
        Dim sValue As String = System.Configuration.ConfigurationManager.AppSettings(key)
        If IsNothing(sValue) Then Return ""
        Return sValue
    End Function

    ''' <summary>
    ''' Whether sAuthenticationId is the setting ServiceAuthenticationId; no id is when it is missing.
    ''' </summary>
    Public Function IsServiceAuthenticationId(ByVal sAuthenticationId As String) As Boolean
        Dim sExpectedId As String = GetConfiguration("ServiceAuthenticationId")
        Return sExpectedId <> "" AndAlso String.Equals(sAuthenticationId, sExpectedId, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The project's own hex scheme of ClassDbFunctions, which the K7 reference and stored
    ''' passwords use.
    ''' </summary>
    Public Function GetEncriptData(ByVal text As String, ByVal key As String) As String
        Return New Cylaza.Sysatro.RestAPI.ClassDbFunctions().GetEncriptData(text, key)
    End Function

    Public Function GetDecriptData(ByVal text As String, ByVal key As String) As String
        Return New Cylaza.Sysatro.RestAPI.ClassDbFunctions().GetDecriptData(text, key)
    End Function

    Public Function GenerateRandomKey() As String
        Return Guid.NewGuid().ToString("N").ToUpper()
    End Function

    ''' <summary>
    ''' Base64 HMAC-SHA256 of data with key. urlEncode is for values put into a query string.
    ''' </summary>
    Public Function GetHMACSHA256(ByVal data As String, ByVal key As String, ByVal urlEncode As Boolean) As String
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(key))
            Dim sHash As String = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(data)))
            If urlEncode Then Return HttpUtility.UrlEncode(sHash)
            Return sHash
        End Using
    End Function

    ''' <summary>
    ''' Base64Url (no padding, "-" and "_") of the UTF-8 text.
    ''' </summary>
    Public Function GetBase64Url(ByVal text As String) As String
        Return ToBase64Url(Encoding.UTF8.GetBytes(text))
    End Function

    ''' <summary>
    ''' HS256 JWT. The payload may use single quotes; it is re-serialized as compact JSON first.
    ''' </summary>
    Public Function CreateJWT(ByVal payload As String, ByVal secret As String) As String
        Dim sHeader As String = GetBase64Url("{""alg"":""HS256"",""typ"":""JWT""}")
        Dim sPayload As String = GetBase64Url(JObject.Parse(payload).ToString(Formatting.None))
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(secret))
            Return sHeader & "." & sPayload & "." & ToBase64Url(hmac.ComputeHash(Encoding.UTF8.GetBytes(sHeader & "." & sPayload)))
        End Using
    End Function

    ''' <summary>
    ''' Sends an HTML mail from appSettings SmtpFrom through the SMTP server at SmtpHost and SmtpPort.
    ''' ccAddress and attachmentPath are skipped when empty. Returns False and logs on failure.
    ''' </summary>
    Public Function SendMail(ByVal toAddress As String, ByVal subject As String, ByVal body As String, ByVal ccAddress As String, ByVal attachmentPath As String) As Boolean
        Try
            Using mail As New MailMessage()
                mail.From = New MailAddress(GetConfiguration("SmtpFrom"))
                mail.To.Add(toAddress)
                If Not String.IsNullOrEmpty(ccAddress) Then mail.CC.Add(ccAddress)
                mail.Subject = subject
                mail.Body = body
                mail.IsBodyHtml = True
                If Not String.IsNullOrEmpty(attachmentPath) Then mail.Attachments.Add(New Attachment(attachmentPath))

                Using smtp As New SmtpClient(GetConfiguration("SmtpHost"), CInt(GetConfiguration("SmtpPort")))
                    smtp.Send(mail)
                End Using
            End Using
            Return True
        Catch ex As Exception
            AddToLogFile("Method : SendMail , To : " & toAddress & " , Exception: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Calls url with method. data is sent as UTF-8 for any method but GET. True on a 2xx reply,
    ''' with the body in response. On failure logs and returns False, with any error body in
    ''' response.
    ''' </summary>
    Public Function SendRequest(ByVal url As String, ByVal data As String, ByVal method As String, ByRef response As String, Optional ByVal headers As Dictionary(Of String, String) = Nothing) As Boolean
        response = ""
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
            If Not IsNothing(headers) Then
                For Each header As KeyValuePair(Of String, String) In headers
                    If String.Equals(header.Key, "Content-Type", StringComparison.OrdinalIgnoreCase) Then
                        request.ContentType = header.Value
                    ElseIf String.Equals(header.Key, "Accept", StringComparison.OrdinalIgnoreCase) Then
                        request.Accept = header.Value
                    Else
                        request.Headers(header.Key) = header.Value
                    End If
                Next
            End If
            If method.ToUpper() <> "GET" Then
                Dim bData As Byte() = Encoding.UTF8.GetBytes(If(data, ""))
                request.ContentLength = bData.Length
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(bData, 0, bData.Length)
                End Using
            End If
            Using reply As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Using reader As New StreamReader(reply.GetResponseStream())
                    response = reader.ReadToEnd()
                End Using
                Return CInt(reply.StatusCode) >= 200 AndAlso CInt(reply.StatusCode) < 300
            End Using
        Catch ex As WebException
            If Not IsNothing(ex.Response) Then
                Using reader As New StreamReader(ex.Response.GetResponseStream())
                    response = reader.ReadToEnd()
                End Using
            End If
            AddToLogFile("Method : SendRequest , Url : " & url & " , Exception: " & ex.Message & " , Response : " & response, ex)
            Return False
        Catch ex As Exception
            AddToLogFile("Method : SendRequest , Url : " & url & " , Exception: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates each level of folder under ftpPath. A level that already exists (reply 550) counts
    ''' as created, so calling it again for the same folder still returns True.
    ''' </summary>
    Public Function FtpCreateFolder(ByVal ftpPath As String, ByVal userName As String, ByVal password As String, ByVal folder As String) As Boolean
        Try
            Dim sUrl As String = ftpPath.TrimEnd("/"c)
            For Each sPart As String In folder.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
                sUrl = sUrl & "/" & sPart
                Try
                    Dim request As FtpWebRequest = CType(WebRequest.Create(FtpUrl(sUrl)), FtpWebRequest)
                    request.Method = WebRequestMethods.Ftp.MakeDirectory
                    request.Credentials = New NetworkCredential(userName, password)
                    request.GetResponse().Close()
                Catch ex As WebException
                    Dim reply As FtpWebResponse = TryCast(ex.Response, FtpWebResponse)
                    If IsNothing(reply) OrElse reply.StatusCode <> FtpStatusCode.ActionNotTakenFileUnavailable Then Throw
                End Try
            Next
            Return True
        Catch ex As Exception
            AddToLogFile("Method : FtpCreateFolder , Folder : " & folder & " , Exception: " & ex.Message, ex)
            Return False
        End Try
    End Function

    Public Function FtpUploadFile(ByVal sourceFile As String, ByVal targetPath As String, ByVal userName As String, ByVal password As String) As Boolean
        Try
            Return FtpUploadFile(File.ReadAllBytes(sourceFile), targetPath, userName, password)
        Catch ex As Exception
            AddToLogFile("Method : FtpUploadFile , File : " & sourceFile & " , Exception: " & ex.Message, ex)
            Return False
        End Try
    End Function

    Public Function FtpUploadFile(ByVal data As Byte(), ByVal targetPath As String, ByVal userName As String, ByVal password As String) As Boolean
        Try
            Dim request As FtpWebRequest = CType(WebRequest.Create(FtpUrl(targetPath)), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.Credentials = New NetworkCredential(userName, password)
            request.UseBinary = True
            request.ContentLength = data.Length
            Using stream As Stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
            request.GetResponse().Close()
            Return True
        Catch ex As Exception
            AddToLogFile("Method : FtpUploadFile , Target : " & targetPath & " , Exception: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Throws when the session holds no logged-in portal user.
    ''' </summary>
    Public Sub CheckPotalSession()
        If IsNothing(HttpContext.Current) OrElse IsNothing(HttpContext.Current.Session) OrElse IsNothing(HttpContext.Current.Session("PortalUserCode")) Then
            Throw New Exception("Session expired. Please login again.")
        End If
    End Sub

    Private Function ToBase64Url(ByVal bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' Joining base path, folder and file name can leave "//" inside the path; these are folded to
    ''' one "/" after the scheme.
    ''' </summary>
    Private Function FtpUrl(ByVal url As String) As String
        Dim nStart As Integer = url.IndexOf("://")
        nStart = If(nStart < 0, 0, nStart + 3)
        Dim sPath As String = url.Substring(nStart)
        While sPath.Contains("//")
            sPath = sPath.Replace("//", "/")
        End While
        Return url.Substring(0, nStart) & sPath
    End Function

End Class

End Namespace

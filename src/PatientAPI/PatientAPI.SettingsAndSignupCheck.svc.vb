' Three WCF service operations of the partial PatientAPI class: saving a user's notification
' preferences, checking sign-up data for conflicts before registration, and issuing a web auth
' token. Each operation reads its credentials from the HTTP headers of the current
' OperationContext and checks the app-token through PortalUserBLL.VerifyAppToken before doing any
' work. The two settings operations also verify the userToken and check that it belongs to the
' UserId header before they touch user data. Every response carries success, an errorinfo code and
' message (101 authentication, 102 missing field, 103 invalid request, 113–115 sign-up conflicts,
' 500 exceptions) and apiVersion. A transaction log entry with the request headers serialised to
' JSON, token headers masked, is written through MobileapptransactioLog. Exceptions are written to
' the file log through _genFun and returned as 500 responses.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Text
Imports System.Web
Imports System.Web.Script.Serialization

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Authentication has four layers: a non-empty app-token, VerifyAppToken on it as
        ''' "AppToken", VerifyAppToken on the userToken header as "UserToken", then VerifyUserId
        ''' returning at least one row for the UserId/userToken pair. A failure at any layer gives
        ''' 101. Only after all four pass are the two Boolean request fields turned into "Y"/"N"
        ''' flags and written through updateusersettingDetails.
        ''' </summary>
        Public Function SaveUserSettings(saveusersettingrequest As saveUsersettingRequest) As saveUserSettings Implements IPatientAPI.SaveUserSettings
            Dim validateAppTokenData As Boolean = Nothing
            Dim validateUserTokenData As Boolean

            ' The same response object is filled and returned by every branch, including the
            ' catch. Failure branches write straight into errorinfo without creating it first.
            Dim _Response As New saveUserSettings
            Try
                ' The header property is kept for the logging step at the end. Each Headers(...)
                ' lookup returns Nothing when that header is absent, and only app-token is
                ' normalised to "" below.
                Dim httpMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim paramAppToken = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                Dim paramuserid = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("UserId")
                Dim paramusertoken = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
                Dim paramclienttype = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("clientType")
                Dim paramclientOSVersionCode = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("clientOSVersionCode")

                If IsNothing(paramAppToken) Then
                    paramAppToken = ""
                End If
                ' An empty or whitespace-only app-token returns 101 at once. This return comes
                ' before the transaction log step, so such requests leave no transaction entry.
                If paramAppToken.Trim.Length <= 0 Then
                    _Response.errorinfo.code = 101
                    _Response.errorinfo.message = "Authentication Failed"
                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                    _Response.success = False
                    Return _Response
                End If
                If paramAppToken.Trim.Length > 0 Then
                    validateAppTokenData = New PortalUserBLL().VerifyAppToken(paramAppToken, "AppToken")
                    If validateAppTokenData = True Then
                        ' The user token is checked with the same verifier as the app token, told
                        ' apart only by the "UserToken" type label.
                        validateUserTokenData = New PortalUserBLL().VerifyAppToken(paramusertoken, "UserToken")
                        If validateUserTokenData Then
                            ' VerifyUserId ties the UserId header to the userToken. An empty table
                            ' means the token does not belong to that user, and the request is
                            ' refused with 101.
                            Dim dtUserId As System.Data.DataTable = New PortalUserBLL().VerifyUserId(paramuserid, paramusertoken)
                            If dtUserId.Rows.Count > 0 Then
                                Dim notificationFlag As String
                                Dim memberNotificationFlag As String
                                Dim dtupdateFlag As DataTable
                                ' Each Boolean is mapped to "Y" or "N". A value that matches
                                ' neither comparison falls to Else and returns 103 before anything
                                ' is written, which also skips the transaction log.
                                If saveusersettingrequest.userNotification = True Then
                                    notificationFlag = "Y"
                                ElseIf saveusersettingrequest.userNotification = False Then
                                    notificationFlag = "N"
                                Else
                                    _Response.errorinfo.code = 103
                                    _Response.errorinfo.message = "Invalid Request"
                                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                    _Response.success = False
                                    _Response.message = Nothing
                                    Return _Response
                                End If

                                ' Same mapping as for userNotification. Both flags must map before
                                ' the single update call, so a bad second flag leaves the first
                                ' one unsaved as well.
                                If saveusersettingrequest.memberNotification = True Then
                                    memberNotificationFlag = "Y"
                                ElseIf saveusersettingrequest.memberNotification = False Then
                                    memberNotificationFlag = "N"
                                Else
                                    _Response.errorinfo.code = 103
                                    _Response.errorinfo.message = "Invalid Request"
                                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                    _Response.success = False
                                    _Response.message = Nothing
                                    Return _Response
                                End If

                                ' The table returned by the update is not inspected, so success is
                                ' reported whenever the call returns without throwing. On this
                                ' path errorinfo is set to Nothing.
                                dtupdateFlag = New PortalUserBLL().updateusersettingDetails(paramuserid, notificationFlag, memberNotificationFlag)
                                _Response.success = True
                                _Response.errorinfo = Nothing
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.message = "Settings saved successfully!"
                            Else
                                _Response.errorinfo.code = 101
                                _Response.errorinfo.message = "Authentication Failed"
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.success = False
                                _Response.message = Nothing
                            End If
                        Else
                            _Response.errorinfo.code = 101
                            _Response.errorinfo.message = "Authentication Failed"
                            _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                            _Response.success = False
                            _Response.message = Nothing
                        End If
                    Else
                        _Response.errorinfo.code = 101
                        _Response.errorinfo.message = "Authentication Failed"
                        _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                        _Response.success = False
                        _Response.message = Nothing
                    End If
                Else
                    _Response.errorinfo.code = 101
                    _Response.errorinfo.message = "Authentication Failed"
                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                    _Response.success = False
                    _Response.message = Nothing
                End If
                ' Reached by every branch that did not return early, failures with 101 included.
                ' The entry records the API name, the route and all request headers.
                Dim Mobiletransactiolog = New MobappTransactionLog
                Mobiletransactiolog.APINAME = "SaveUserSettings"
                Mobiletransactiolog.DESCRIPTION = "/v1/user/save_user_settings"
                ' Builds a header-name to value map. app-token and userToken are matched ignoring
                ' case and replaced with "***", while other headers such as UserId, clientType and
                ' clientOSVersionCode are stored as sent. Headers.Get joins repeated values with
                ' commas.
                Dim items = httpMessageProperty.Headers.AllKeys.ToDictionary(Function(header As String) header, Function(header As String) If(String.Equals(header, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(header, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpMessageProperty.Headers.[Get](header)))
                Dim jsonString = Newtonsoft.Json.JsonConvert.SerializeObject(items)
                Mobiletransactiolog.headerData = jsonString
                MobileapptransactioLog(Mobiletransactiolog)
                Return _Response

            Catch ex As Exception
                ' Records the method name, exception message, raw request URL and exception source
                ' in the file log, then rebuilds the response as a 500.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & _
                               " , exception name: " & ex.Message & _
                               " exception path : " & HttpContext.Current.Request.RawUrl & _
                               " exception source : " & ex.Source, Nothing, "", "")
                ' The success path sets errorinfo to Nothing before the logging step, so an
                ' exception thrown while logging would otherwise fail here. A fresh
                ' saveUserSettings supplies a new errorinfo object to write into.
                If _Response.errorinfo Is Nothing Then _Response.errorinfo = New saveUserSettings().errorinfo
                _Response.errorinfo.code = 500
                _Response.errorinfo.message = "Internal Server Error"
                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                _Response.success = False
                _Response.message = Nothing
                Return _Response
            End Try
        End Function

        ''' <summary>
        ''' Needs only the app token, because no user token exists before sign-up. It requires a
        ''' mobile number, and an email when the PatientApp settings demand one, and normalises an
        ''' optional patient number. It then asks Checksignup whether the data clashes with existing
        ''' records. When no known conflict code comes back it returns success True with data
        ''' Nothing.
        ''' </summary>
        Public Function checksignupdata(signUpRequest As SignupRequest) As signupdto Implements IPatientAPI.checksignupdata
            Dim _Response As New signupdto
            Dim responseSignup As New signupinfo
            Dim RecdtMobconcatenatedUserData As DataTable = New DataTable
            Dim validateAppTokenData As Boolean = Nothing
            Dim validateUserTokenData As Boolean = Nothing
            ' paramcount counts the required-field checks passed. The conflict lookup at the
            ' paramcount check runs only once it reaches 2.
            Dim paramcount As Int32 = 0
            Try
                Dim httpMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim paramAppToken = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                If IsNothing(paramAppToken) Then
                    paramAppToken = ""
                End If
                ' This early 101 return happens before any logging, and this path does not set
                ' apiVersion.
                If paramAppToken.Trim.Length <= 0 Then
                    _Response.errorinfo.code = 101
                    _Response.errorinfo.message = "Authentication Failed"
                    _Response.success = False
                    _Response.data = Nothing
                    Return _Response
                End If
                If paramAppToken.Trim.Length >= 0 Then
                    validateAppTokenData = New PortalUserBLL().VerifyAppToken(paramAppToken, "AppToken")
                    If validateAppTokenData = True Then
                        ' A missing mobNo and a zero-length mobNo both return 102 with the same
                        ' message. Unlike email, the mobile number is not trimmed, so a value of
                        ' only spaces passes this check.
                        If signUpRequest.mobNo Is Nothing Then
                            _Response.errorinfo.code = 102
                            _Response.errorinfo.message = "Please enter mobile number"
                            _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                            _Response.success = False
                            _Response.data = Nothing
                            Return _Response
                        End If
                        If signUpRequest.mobNo.Length = 0 Then
                            _Response.errorinfo.code = 102
                            _Response.errorinfo.message = "Please enter mobile number"
                            _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                            _Response.success = False
                            _Response.data = Nothing
                            Return _Response
                        End If
                        paramcount = paramcount + 1
                        ' Reads the first row of the "PatientApp" mobile-app settings. "Y" in
                        ' MSC_SIGNUPEMAILMANDATORY makes email required; any other value makes it
                        ' optional. If the table has no rows, Rows(0) throws and the request ends
                        ' as a 500.
                        Dim settingsdt As DataTable = New PortalUserBLL().GetMobAppSettings("PatientApp")
                        If settingsdt.Rows(0).Item("MSC_SIGNUPEMAILMANDATORY").ToString() = "Y" Then
                            If signUpRequest.email Is Nothing Then
                                _Response.errorinfo.code = 102
                                _Response.errorinfo.message = "please enter email"
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.success = False
                                _Response.data = Nothing
                                Return _Response
                            End If
                            ' Email is trimmed before the length test, so an email of only spaces
                            ' counts as missing and returns 102.
                            If signUpRequest.email.Trim.Length = 0 Then
                                _Response.errorinfo.code = 102
                                _Response.errorinfo.message = "please enter email"
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.success = False
                                _Response.data = Nothing
                                Return _Response
                            End If
                            paramcount = paramcount + 1
                        Else
                            ' When email is optional the counter is still increased, so an absent
                            ' email does not block the conflict check.
                            paramcount = paramcount + 1
                        End If
                        ' Every path that reaches this line has increased paramcount twice: once
                        ' for the mobile number, and once for email, whether it was validated or
                        ' not required. The count is therefore 2 here.
                        If paramcount >= 2 Then
                            ' A patient number is converted only when it is present, non-blank and
                            ' not exactly 10 characters after trimming. For example, "4521"
                            ' (length 4) goes to PatientNoConvert, "0000004521" (length 10) passes
                            ' unchanged, and "" or spaces reach Checksignup as given. The
                            ' untrimmed value is what gets passed to the converter.
                            If signUpRequest.MRDNo IsNot Nothing AndAlso Not signUpRequest.MRDNo.Trim.Length = 10 AndAlso signUpRequest.MRDNo.Trim.Length > 0 Then
                                Dim PatientWebNo As String = (New PortalUserBLL()).PatientNoConvert(signUpRequest.MRDNo)
                                ' Concatenating with "" turns a Nothing result from the converter
                                ' into "". The next check then treats no result and an empty
                                ' result alike, returning 115 "Invalid patient number".
                                signUpRequest.MRDNo = "" + PatientWebNo + ""
                                If signUpRequest.MRDNo = "" Then
                                    _Response.success = False
                                    _Response.errorinfo.code = 115
                                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                    _Response.errorinfo.message = "Invalid patient number"
                                    _Response.data = Nothing
                                    Return _Response
                                End If
                            End If
                            ' Checksignup receives the mobile number, the email (which may be
                            ' Nothing when optional) and the possibly converted patient number,
                            ' and returns a string code that is mapped below.
                            Dim responseCheckSignup As String = (New PortalUserBLL()).Checksignup(signUpRequest.mobNo, signUpRequest.email, signUpRequest.MRDNo)
                            ' The log entry is written before the Checksignup result is examined,
                            ' so conflict responses are logged too. Validation failures earlier in
                            ' this method return before this point and are not logged.
                            Dim Mobtranlog As MobappTransactionLog = New MobappTransactionLog()
                            Mobtranlog.APINAME = "checksignupdata"
                            Mobtranlog.DESCRIPTION = "/v1/user/check_signup_data"
                            ' Same header masking as in SaveUserSettings: only app-token and
                            ' userToken are hidden.
                            Dim items = httpMessageProperty.Headers.AllKeys.ToDictionary(Function(header As String) header, Function(header As String) If(String.Equals(header, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(header, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpMessageProperty.Headers.[Get](header)))
                            Dim jsonString = Newtonsoft.Json.JsonConvert.SerializeObject(items)
                            Mobtranlog.headerData = jsonString
                            MobileapptransactioLog(Mobtranlog)
                            ' The codes map as "Mob" → 113, "email" → 114 and "NoMobAndMrd" → 115.
                            ' Any other returned string, empty included, is treated as no conflict
                            ' and falls through to success.
                            If responseCheckSignup = "Mob" Then
                                _Response.success = False
                                _Response.errorinfo.code = 113
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.errorinfo.message = "Mobile number already exist.Please try login."
                                _Response.data = Nothing
                                Return _Response
                            ElseIf responseCheckSignup = "email" Then
                                _Response.success = False
                                _Response.errorinfo.code = 114
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.errorinfo.message = "Email already exist"
                                _Response.data = Nothing
                                Return _Response
                            ElseIf responseCheckSignup = "NoMobAndMrd" Then
                                _Response.success = False
                                _Response.errorinfo.code = 115
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.errorinfo.message = "Patient number missmatch with Mobile Number"
                                _Response.data = Nothing
                                Return _Response
                            End If
                            _Response.errorinfo = Nothing
                            _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                            _Response.success = True
                            _Response.data = Nothing
                            Return _Response
                        End If
                    Else
                        _Response.errorinfo.code = 101
                        _Response.errorinfo.message = "Authentication Failed"
                        _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                        _Response.success = False
                        _Response.data = Nothing
                    End If
                End If
                ' Reached from the branch where VerifyAppToken rejected the token, carrying the
                ' 101 response built there.
                Return _Response
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & _
                                     " , exception name: " & ex.Message & _
                                     " exception path : " & HttpContext.Current.Request.RawUrl & _
                                     " exception source : " & ex.Source, Nothing, "", "")
                ' Recreates errorinfo from a new signupdto if a branch had already cleared it, so
                ' the 500 details can be written.
                If _Response.errorinfo Is Nothing Then _Response.errorinfo = New signupdto().errorinfo
                _Response.errorinfo.code = 500
                _Response.errorinfo.message = "internal server error"
                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                _Response.success = False
                _Response.data = Nothing
                Return _Response
            End Try
        End Function
        '************************************** APP SERVICES ***************************************
        Public Function getWebSettings(webSettingsRequest As webSettingsRequest) As webSettings Implements IPatientAPI.getWebSettings
            ' Uses the same four-layer authentication as SaveUserSettings, then also requires the
            ' user to have a stored settings row. On success, data.authToken holds a Base64 string
            ' built from the UTF-8 JSON of a JSON_result with two fields. authId is the encrypted
            ' user token, and authToken is a hash over the request credentials.
            Dim _Response As New webSettings
            Dim _responseData As New webSettingsData
            Dim validateAppTokenData As Boolean = Nothing
            Dim validateUserTokenData As Boolean = Nothing
            Dim paramuserid As String
            Try
                Dim httpMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim paramAppToken = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                paramuserid = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("UserId")
                ' memberId is not part of authentication and is used only as the last piece of the
                ' hash input.
                Dim paramMemberId = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("memberId")
                Dim paramUserToken = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
                Dim paramclienttype = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("clientType")
                Dim paramclientOSVersionCode = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("clientOSVersionCode")
                If IsNothing(paramAppToken) Then
                    paramAppToken = ""
                End If
                ' An empty app-token returns 101 before the transaction log, as in
                ' SaveUserSettings.
                If paramAppToken.Trim.Length <= 0 Then
                    _Response.errorinfo.code = 101
                    _Response.errorinfo.message = "Authentication Failed"
                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                    _Response.success = False
                    Return _Response
                End If
                If paramAppToken.Trim.Length > 0 Then
                    validateAppTokenData = New PortalUserBLL().VerifyAppToken(paramAppToken, "AppToken")
                    If validateAppTokenData Then
                        validateUserTokenData = New PortalUserBLL().VerifyAppToken(paramUserToken, "UserToken")
                        If validateUserTokenData Then

                            ' The user token must belong to UserId; an empty table gives 101 and
                            ' no token is issued.
                            Dim dtUserId As System.Data.DataTable = New PortalUserBLL().VerifyUserId(paramuserid, paramUserToken)
                            If dtUserId.Rows.Count > 0 Then

                                Dim dtUsersetting As DataTable
                                dtUsersetting = New PortalUserBLL().getusersettingDetails(paramuserid)
                                ' The settings table is used only as an existence check, and its
                                ' columns are not read here. Zero rows gives 103 Invalid Request
                                ' instead of a token.
                                If dtUsersetting.Rows.Count > 0 Then
                                    _Response.success = True
                                    _Response.errorinfo = Nothing
                                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                    _Response.message = Nothing

                                    Dim authIdDataString As String
                                    Dim authIdData As JSON_result
                                    ' The hash input is a fixed prefix followed by the app token,
                                    ' user token, user id and member id with no separators. &
                                    ' turns a missing header into "", so with user token "u1",
                                    ' user id "7" and no memberId the tail after the app token is
                                    ' "u17".
                                    Dim postDataString = "HASH_SALT_PLACEHOLDER" & paramAppToken & paramUserToken & paramuserid & paramMemberId
                                    authIdData = New JSON_result
                                    ' authId is the user token passed through
                                    ' _genFun.GetEncriptData with a fixed key string. authToken is
                                    ' GetHash of the concatenation built above.
                                    authIdData.authId = _genFun.GetEncriptData(paramUserToken, "ENCRYPTION_KEY_PLACEHOLDER")
                                    authIdData.authToken = GetHash(postDataString)
                                    ' The object is serialised to JSON, encoded as UTF-8 bytes,
                                    ' then Base64-encoded, so the client receives one string.
                                    ' Decoding the Base64 and parsing the JSON gives back authId
                                    ' and authToken.
                                    authIdDataString = System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(authIdData)))

                                    _responseData.authToken = authIdDataString
                                    _Response.data = _responseData
                                Else
                                    _Response.errorinfo.code = 103
                                    _Response.errorinfo.message = "Invalid Request"
                                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                    _Response.success = False
                                    _Response.message = Nothing
                                End If
                            Else
                                _Response.errorinfo.code = 101
                                _Response.errorinfo.message = "Authentication Failed"
                                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                                _Response.success = False
                                _Response.message = Nothing
                            End If
                        Else
                            _Response.errorinfo.code = 101
                            _Response.errorinfo.message = "Authentication Failed"
                            _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                            _Response.success = False
                            _Response.message = Nothing
                        End If
                    Else
                        _Response.errorinfo.code = 101
                        _Response.errorinfo.message = "Authentication Failed"
                        _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                        _Response.success = False
                        _Response.message = Nothing
                    End If
                Else
                    _Response.errorinfo.code = 101
                    _Response.errorinfo.message = "Authentication Failed"
                    _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                    _Response.success = False
                    _Response.message = Nothing
                End If
                ' Logged for every path past the empty-token check, including 101 and 103 failures
                ' and successful token issue. The masked headers keep the app and user tokens out
                ' of the log.
                Dim Mobiletransactiolog = New MobappTransactionLog
                Mobiletransactiolog.APINAME = "getWebSettings"
                Mobiletransactiolog.DESCRIPTION = "v1/user/get_web_settings"
                Dim items = httpMessageProperty.Headers.AllKeys.ToDictionary(Function(header As String) header, Function(header As String) If(String.Equals(header, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(header, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpMessageProperty.Headers.[Get](header)))
                Dim jsonString = Newtonsoft.Json.JsonConvert.SerializeObject(items)
                Mobiletransactiolog.headerData = jsonString
                MobileapptransactioLog(Mobiletransactiolog)
                Return _Response
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & _
                                     " , exception name: " & ex.Message & _
                                     " exception path : " & HttpContext.Current.Request.RawUrl & _
                                     " exception source : " & ex.Source, Nothing, "", "")
                ' The success path sets errorinfo to Nothing, so an exception while logging after
                ' it would leave nothing to write into. A fresh webSettings supplies a new
                ' errorinfo.
                If _Response.errorinfo Is Nothing Then _Response.errorinfo = New webSettings().errorinfo
                _Response.errorinfo.code = 500
                _Response.errorinfo.message = "Internal Server Error"
                _Response.apiVersion = AssemblyInfo.GetVersionNumber()
                _Response.success = False
                _Response.message = Nothing
                Return _Response
            End Try
        End Function

    End Class
End Namespace

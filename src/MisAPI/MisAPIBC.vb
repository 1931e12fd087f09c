Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace MisAPI

    ''' <summary>
    ''' Runs as a WCF service in ASP.NET compatibility mode, which makes
    ''' System.Web.HttpContext.Current available; every catch block relies on it to read
    ''' Request.RawUrl for the log entry. Each public operation reads its credentials from HTTP
    ''' headers rather than from the request body, checks them through VerifyAppToken, and then
    ''' returns a response object whose errorinfo carries a code and message from SetError.
    ''' </summary>
    <System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
    Public Class MisAPI
        Implements IMisAPI

        ''' <summary>
        ''' Sits at the start of the session flow. The caller proves it holds the application token
        ''' in the app-token header, then sends a user name and password. On success a new random
        ''' user token is issued and stored against the user code. Later calls to GetHospitalList,
        ''' LiveDashboard, Logout and ChangePassword must send that token as the userToken header,
        ''' and the user code as the userId header.
        ''' </summary>
        Public Function Login(loginRequest As LoginRequest) As LoginInfo Implements IMisAPI.Login
            Dim _response As LoginInfo = New LoginInfo()
            Dim _userInfo As UserInfo = New UserInfo
            Dim _mobBAL As CAS.Domain.MobAppSettingsBLL = New CAS.Domain.MobAppSettingsBLL
            Dim _userProfile As New CAS.Domain.UserProfileBLL()
            Dim _userDetail As New CAS.Core.UserProfileDto
            Dim _GenFunction As New GenFunction
            Dim _FormName = "MISApp"
            Dim _isVer As Boolean = False

            Try
                Dim _AppToken As String
                ' A missing header comes back as Nothing from the header collection. Any exception
                ' raised while reaching the HTTP request property is handled by the outer catch
                ' and reported as error 500.
                _AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")

                ' Turns a missing header into an empty string so the Trim calls below cannot
                ' throw.
                If IsNothing(_AppToken) Then _AppToken = ""
                ' The version is set before any early return, so error responses carry it as well.
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.data = Nothing
                ' A blank or whitespace-only token is rejected with 101 before the token store is
                ' queried.
                If _AppToken.Trim.Length <= 0 Then
                    _response.errorinfo = SetError(101, "Authentication Failed")
                    Return _response
                End If

                If _AppToken.Trim.Length >= 0 Then
                    ' The kind "AppToken" with an empty user id checks the application-level
                    ' token, not a per-user session token.
                    _isVer = _mobBAL.VerifyAppToken(_FormName, _AppToken, "AppToken", "")
                    If _isVer = True Then
                        Try
                            ' Any exception from ValidateUser is reported to the caller as 107,
                            ' whatever its cause.
                            _userDetail = _userProfile.ValidateUser(loginRequest.userName, loginRequest.password)
                        Catch ex As Exception
                            _response.errorinfo = SetError(107, "Invalid username or password")
                            Return _response
                        End Try

                        ' The fields are not paired by name: name receives UserName and userName
                        ' receives UserRealName.
                        _userInfo.name = _userDetail.UserName
                        _userInfo.userName = _userDetail.UserRealName
                        ' UserCode is the value the client must later send in the userId header.
                        ' InsertAppToken below binds the new token to it.
                        _userInfo.userId = _userDetail.UserCode
                        _userInfo.mobNo = _userDetail.UserMobileNo
                        _userInfo.email = _userDetail.UserEmail

                        ' Each successful login produces a fresh key, so two logins by the same
                        ' user get two different tokens.
                        _userInfo.userToken = _GenFunction.GenerateRandomKey()

                        _response.success = True
                        _response.errorinfo = Nothing
                        _response.data = _userInfo

                        ' The token is stored after the response is filled in. If InsertAppToken
                        ' throws, the outer catch overwrites success, errorinfo and data, so the
                        ' client never receives a token that was not stored.
                        _mobBAL.InsertAppToken(_FormName, _userInfo.userToken, _userInfo.userId)

                        Return _response
                    Else
                        _response.errorinfo = SetError(101, "Authentication Failed")
                        Return _response
                    End If
                End If
            Catch ex As Exception
                ' Resets every field, so partial results from the try block never reach the client
                ' alongside the 500 error.
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing

                ' The log line joins the declaring type, the method name, the exception message
                ' and the request URL. The exception itself is passed along as well.
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached after the catch block runs; the branches inside the try return directly.
            Return _response
        End Function

        ''' <summary>
        ''' Returns the hospitals available to the user named in the userId header. Access requires
        ''' the userToken issued by Login, and it is verified together with that user id under the
        ''' kind "UserToken".
        ''' </summary>
        Public Function GetHospitalList() As HospitalList Implements IMisAPI.GetHospitalList
            Dim _response As HospitalList = New HospitalList
            Dim _mobBAL As CAS.Domain.MobAppSettingsBLL = New CAS.Domain.MobAppSettingsBLL
            Dim _GenFunction As New GenFunction()
            Dim _FormName = "MISApp"
            Dim _isVer As Boolean = False
            Dim _dtMhData As New DataTable
            Try
                Dim _AppToken As String
                Dim _UserId As String
                _AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                _UserId = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

                If IsNothing(_AppToken) Then _AppToken = ""
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                ' Data starts as an empty wrapper, so authentication failures return an empty
                ' object rather than null. The Add call in the loop needs the wrapper's
                ' hospitalList to be non-null.
                _response.data = New HospitalListWrap
                ' Both headers are required; a missing or blank userId fails with 101 just like a
                ' missing token.
                If _AppToken.Trim.Length <= 0 OrElse IsNothing(_UserId) OrElse _UserId.Trim.Length <= 0 Then
                    _response.errorinfo = SetError(101, "Authentication Failed")
                    Return _response
                End If

                If _AppToken.Trim.Length >= 0 Then
                    _isVer = _mobBAL.VerifyAppToken(_FormName, _AppToken, "UserToken", _UserId)
                    If _isVer = True Then
                        ' An empty hospital code is passed here, together with the value 100 as
                        ' the third argument.
                        _dtMhData = _mobBAL.GetHospitalList(_UserId, "", 100)
                        ' A Nothing table from the data layer is reported as 500. An empty table
                        ' falls through and returns success with an empty list.
                        If IsNothing(_dtMhData) Then
                            _response.errorinfo = SetError(500, "internal server error")
                            Return _response
                        End If
                        For Each hmDataRow As DataRow In _dtMhData.Select
                            ' Concatenating with "" turns DBNull column values into empty strings.
                            ' For example, a null MHC_DESC gives hospitalName "".
                            _response.data.hospitalList.Add(New Hospital With {.hospitalCode = hmDataRow("MH_CODE") & "", .hospitalName = hmDataRow("MHC_DESC") & ""})
                        Next
                        _response.success = True
                        _response.errorinfo = Nothing
                        Return _response
                    Else
                        _response.errorinfo = SetError(101, "Authentication Failed")
                        Return _response
                    End If
                End If
            Catch ex As Exception
                ' Here data is set to Nothing, replacing the empty wrapper created above.
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing

                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' The flow runs in order: check the headers and token, settle the filter date, resolve
        ''' exactly one hospital, fetch its dashboard rows for that date, and reshape them through
        ''' GetLiveDashboardReport. Each step can end the call early with its own error code.
        ''' </summary>
        Public Function LiveDashboard(liveDbRequest As LiveDbRequest) As LiveDbResponse Implements IMisAPI.LiveDashboard
            Dim _response As LiveDbResponse = New LiveDbResponse
            Dim _mobBAL As CAS.Domain.MobAppSettingsBLL = New CAS.Domain.MobAppSettingsBLL
            Dim _misBAL As New CAS.Domain.MisDashboardBLL
            Dim _GenFunction As New GenFunction()
            Dim _FormName = "MISApp"
            Dim _isVer As Boolean = False
            Dim _dtMhData As New DataTable
            Dim _fltrDate As DateTime

            Try
                Dim _AppToken As String
                _AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                Dim _userId As String = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

                If IsNothing(_AppToken) Then _AppToken = ""
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.data = New LiveDbWrap
                If _AppToken.Trim.Length <= 0 OrElse IsNothing(_userId) OrElse _userId.Trim.Length <= 0 Then
                    _response.errorinfo = SetError(101, "Authentication Failed")
                    Return _response
                End If

                If _AppToken.Trim.Length >= 0 Then
                    _isVer = _mobBAL.VerifyAppToken(_FormName, _AppToken, "UserToken", _userId)
                    If _isVer = True Then

                        ' With no date supplied, today's date is used. It is written back into the
                        ' request as yyyy-MM-dd so the same string is echoed in
                        ' dashboard.filterDate below.
                        If String.IsNullOrEmpty(liveDbRequest.filterDate) Then
                            _fltrDate = Date.Today
                            liveDbRequest.filterDate = _GenFunction.GetDateString(_fltrDate, "yyyy-MM-dd")
                        Else
                            ' A supplied date goes through ConvertToDate with the pattern
                            ' yyyy/MM/dd; _fltrDate is the value later passed to GetLiveDashboard.
                            ' On failure the call returns 102.
                            If _GenFunction.ConvertToDate(liveDbRequest.filterDate, _fltrDate, "yyyy/MM/dd") = False Then
                                _response.errorinfo = SetError(102, "Invalid filter date")
                                Return _response
                            End If
                        End If

                        ' Without a hospital code, the lookup uses an empty code with 1 as the
                        ' third argument. With a code, it passes that code with 100. Either way,
                        ' only the first returned row is used below.
                        If String.IsNullOrEmpty(liveDbRequest.hospitalCode) Then
                            _dtMhData = _mobBAL.GetHospitalList(_userId, "", 1)
                        Else
                            _dtMhData = _mobBAL.GetHospitalList(_userId, liveDbRequest.hospitalCode, 100)
                        End If

                        If IsNothing(_dtMhData) Then
                            _response.errorinfo = SetError(500, "internal server error")
                            Return _response
                        End If

                        ' The first row decides the hospital for the whole dashboard. An empty
                        ' result returns 106 rather than an empty dashboard.
                        If _dtMhData.Rows.Count > 0 Then
                            _response.data.hospital = New Hospital With {.hospitalCode = _
                                                                        _dtMhData.Rows(0).Item("MH_CODE") & "", .hospitalName = _
                                                                        _dtMhData.Rows(0).Item("MHC_DESC") & ""}
                        Else
                            _response.errorinfo = SetError(106, "Hospital not available")
                            Return _response
                        End If

                        ' reportStatus is always "Live", and filterDate is the request value as
                        ' received or the default written above.
                        _response.data.dashboard = New LiveDashboard With {.filterDate = liveDbRequest.filterDate, .reportStatus = "Live"}
                        ' The query uses the hospital code resolved from the lookup, not the raw
                        ' request value. This means the default hospital also works when no code
                        ' was sent.
                        _dtMhData = _misBAL.GetLiveDashboard(_response.data.hospital.hospitalCode, _fltrDate)
                        _response.data.dashboard.report = GetLiveDashboardReport(_dtMhData)
                        ' A Nothing report means GetLiveDashboardReport caught an exception and
                        ' logged it. An empty table instead yields an empty list and a successful
                        ' response.
                        If IsNothing(_response.data.dashboard.report) Then
                            _response.errorinfo = SetError(500, "internal server error")
                            Return _response
                        End If

                        _response.success = True
                        _response.errorinfo = Nothing
                        Return _response
                    Else
                        _response.errorinfo = SetError(101, "Authentication Failed")
                        Return _response
                    End If
                End If
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing

                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Ends a session by removing the user token. The token is verified under the kind
        ''' "UserToken" with an empty user id, and the userId header is then passed to
        ''' RemoveUserToken together with the token.
        ''' </summary>
        Public Function Logout(logoutRequest As LogoutRequest) As GenericResponse Implements IMisAPI.Logout
            Dim _response As GenericResponse = New GenericResponse
            Dim _mobBAL As CAS.Domain.MobAppSettingsBLL = New CAS.Domain.MobAppSettingsBLL
            Dim _GenFunction As New GenFunction()
            Dim _FormName = "MISApp"
            Dim _isVer As Boolean = False

            Try
                Dim _AppToken As String
                Dim _userId As String
                _AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                _userId = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

                If IsNothing(_AppToken) Then _AppToken = ""
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                ' Only the token is required up front; the userId header goes to RemoveUserToken
                ' exactly as read, which may be Nothing.
                If _AppToken.Trim.Length <= 0 Then
                    _response.errorinfo = SetError(101, "Authentication Failed")
                    Return _response
                End If

                If _AppToken.Trim.Length >= 0 Then
                    _isVer = _mobBAL.VerifyAppToken(_FormName, _AppToken, "UserToken", "")
                    If _isVer = True Then
                        _mobBAL.RemoveUserToken(_FormName, _AppToken, _userId)
                        _response.message = "Logged Out Successfully!"
                        _response.errorinfo = Nothing
                        _response.success = True
                        Return _response
                    Else
                        _response.errorinfo = SetError(101, "Authentication Failed")
                        Return _response
                    End If
                End If
            Catch ex As Exception
                ' message is left untouched here, so it keeps the empty string from the
                ' GenericResponse constructor.
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False

                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Changes the password of the user named in the userId header, after the userToken passes
        ''' verification. Input problems and a rejected password both return 102, told apart only by
        ''' their message.
        ''' </summary>
        Public Function ChangePassword(changePwdRequest As ChangePwdRequest) As GenericResponse Implements IMisAPI.ChangePassword
            Dim _response As GenericResponse = New GenericResponse
            Dim _mobBAL As CAS.Domain.MobAppSettingsBLL = New CAS.Domain.MobAppSettingsBLL
            Dim _userBAL As New CAS.Domain.UserProfileBLL
            Dim _GenFunction As New GenFunction()
            Dim _FormName = "MISApp"
            Dim _isVer As Boolean = False

            Try
                Dim _AppToken As String
                Dim _userId As String
                _AppToken = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                _userId = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

                If IsNothing(_AppToken) Then _AppToken = ""
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                If _AppToken.Trim.Length <= 0 Then
                    _response.errorinfo = SetError(101, "Authentication Failed")
                    Return _response
                End If

                If _AppToken.Trim.Length >= 0 Then
                    _isVer = _mobBAL.VerifyAppToken(_FormName, _AppToken, "UserToken", "")
                    If _isVer = True Then

                        ' Only the new password is checked here. currentPassword goes to the
                        ' business layer as received, and that layer decides whether it matches.
                        If String.IsNullOrEmpty(changePwdRequest.newPassword) Then
                            _response.errorinfo = SetError(102, "New password should be provided")
                            Return _response
                        End If

                        ' A False result from the business layer becomes 102 "Invalid password
                        ' provided". An exception inside it becomes 500 through the outer catch.
                        If _userBAL.ChangePassword(_userId, changePwdRequest.currentPassword, changePwdRequest.newPassword, True) Then
                            _response.message = "Password changed successfully"
                            _response.errorinfo = Nothing
                            _response.success = True
                        Else
                            _response.errorinfo = SetError(102, "Invalid password provided")
                        End If
                        Return _response
                    Else
                        _response.errorinfo = SetError(101, "Authentication Failed")
                        Return _response
                    End If
                End If
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False

                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Turns dashboard rows into report entries keyed by each row's Type column, and some types
        ''' expand into several entries. Every row needs Type, Id, unitSymbol and Value; some types
        ''' also read title and Value1 to Value4. Any exception, such as a missing column, is logged
        ''' and gives Nothing, which LiveDashboard reports as 500.
        ''' </summary>
        Private Function GetLiveDashboardReport(_dt As DataTable) As List(Of LiveDbReport)
            Try
                Dim _ldRptList As New List(Of LiveDbReport)
                For Each _dr As DataRow In _dt.Select
                    ' Concatenating with "" lets a DBNull Type fall through to Case Else instead
                    ' of throwing in the comparison.
                    Select Case _dr.Item("Type") & ""
                        ' A visit row gives two entries: new visits keep the row's Id and Value,
                        ' and revisits come from Value1. The revisit id is always "2", whatever
                        ' the row's Id is.
                        Case "visit"
                            _ldRptList.Add(New LiveDbReport With {.id = _dr.Item("Id") & "", .title = "New Visit", .type = "new_visit", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value")})
                            _ldRptList.Add(New LiveDbReport With {.id = 2 & "", .title = "Re Visit", .type = "re_visit", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value1")})


                        ' A revenue row gives five entries whose ids count up from the row's Id
                        ' through Val. For example, Id "10" yields ids "10", "11", "12", "13" and
                        ' "14", with values taken from Value through Value4.
                        Case "Revenue"
                            _ldRptList.Add(New LiveDbReport With {.id = _dr.Item("Id") & "", .title = "OP Revenue", .type = "OPRevenue", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value")})
                            _ldRptList.Add(New LiveDbReport With {.id = (Val(_dr.Item("Id")) + 1) & "", .title = "IP Revenue", .type = "IPRevenue", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value1")})
                            _ldRptList.Add(New LiveDbReport With {.id = (Val(_dr.Item("Id")) + 2) & "", .title = "Cash Bills", .type = "CashBills", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value2")})
                            _ldRptList.Add(New LiveDbReport With {.id = (Val(_dr.Item("Id")) + 3) & "", .title = "Credit Bills", .type = "CreditBills", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value3")})
                            _ldRptList.Add(New LiveDbReport With {.id = (Val(_dr.Item("Id")) + 4) & "", .title = "Discounts", .type = "Discounts", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value4")})

                        ' The pharmacy row keeps its own title and type. It adds a cancelled-bills
                        ' entry with id Id+1, whose value is the sum of Value1 over all LabBills
                        ' and PharmacyBills rows. For example, Value1 of 5 on LabBills and 3 on
                        ' PharmacyBills gives 8.
                        Case "PharmacyBills"
                            _ldRptList.Add(New LiveDbReport With {.id = _dr.Item("Id") & "", .title = _dr("title"), .type = _dr("Type"), .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value")})
                            _ldRptList.Add(New LiveDbReport With {.id = (Val(_dr.Item("Id")) + 1) & "", .title = "Cancelled Bills", .type = "CancelledBills", .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dt.Compute("sum(Value1)", "Type in ('LabBills','PharmacyBills')")})
                        ' Any other type, including LabBills, yields a single entry taken directly
                        ' from the row's own title, type and Value.
                        Case Else
                            _ldRptList.Add(New LiveDbReport With {.id = _dr.Item("Id") & "", .title = _dr("title"), .type = _dr("Type"), .unitSymbol = _dr.Item("unitSymbol") & "",
                                                                  .value = _dr("Value")})
                    End Select
                Next
                Return _ldRptList
            Catch ex As Exception
                ' Creates a new GenFunction only for logging, since none is kept at class level.
                Dim _GenFunction As New GenFunction()
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Builds a fresh ErrorInfo for each error. The codes used are 101 for authentication, 102
        ''' for bad input, 106 for no hospital, 107 for bad credentials and 500 for unexpected
        ''' failures.
        ''' </summary>
        Private Function SetError(ByVal code As Integer, ByVal message As String) As ErrorInfo
            Dim _error As ErrorInfo = New ErrorInfo With {.code = code, .message = message}
            Return _error
        End Function

        Private Function ValidateObject(_object As Object) As Boolean

            Try

            Catch ex As Exception

            End Try
        End Function
    End Class

    ''' <summary>
    ''' Body for Login; both values are passed unchanged to ValidateUser.
    ''' </summary>
    Public Class LoginRequest
        Public Property userName As String
        Public Property password As String
    End Class

    Public Class LogoutRequest
        Public Property deviceId As String
    End Class

    ''' <summary>
    ''' The constructor starts success as False and message as empty. This means every early error
    ''' return in Logout and ChangePassword reports failure without setting success itself.
    ''' errorinfo starts as an empty ErrorInfo and is later replaced by SetError, or set to Nothing
    ''' on success.
    ''' </summary>
    Public Class GenericResponse
        Public Sub New()
            success = False
            apiVersion = ""
            message = ""
            errorinfo = New ErrorInfo()
        End Sub
        Public Property success As Boolean
        Public Property apiVersion As String
        Public Property message As String
        Public Property errorinfo As ErrorInfo
    End Class

    ''' <summary>
    ''' Body for ChangePassword. newPassword must be non-empty or the call returns 102, while
    ''' currentPassword is checked only by the business layer.
    ''' </summary>
    Public Class ChangePwdRequest
        Public Property currentPassword As String
        Public Property newPassword As String
    End Class

    Public Class ChangePwdResponse
        Public Property deviceId As String
    End Class

End Namespace

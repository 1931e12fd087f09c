' Implements the EMR REST service operations for login, hospital listing, logout and password
' change, each working from the WCF HTTP request headers. Login checks the app-token header
' against sAppID, validates the user's credentials, picks a default hospital, then issues and
' stores a random user token. Every later call must send that token with the user code in the
' userToken and userId headers and passes them to ValidateUserToken before any work is done. Each
' method fills the same response envelope (apiVersion, success, errorinfo, data) through SetError
' and, on any exception, replaces it with an internal server error and writes a log entry through
' GenFunction.
Imports System.ServiceModel.Activation
Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.RestAPI.EmrAPI
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Web

Namespace EmrAPI
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
Partial Public Class EmrAPI
    Implements IEmrAPI

    ''' <summary>
    ''' Application identifier passed as the first argument to the token calls in Login
    ''' (VerifyAppToken, InsertAppToken) and Logout (RemoveUserToken), so tokens are stored and
    ''' removed under this one app name.
    ''' </summary>
    Private sAppID As String = "EMRApp"

    ''' <summary>
    ''' Success is set True only on the full path; every early return leaves data as Nothing and
    ''' carries an errorinfo explaining the rejection.
    ''' </summary>
    Public Function Login(loginRequest As LoginRequest) As LoginInfo Implements IEmrAPI.Login
        '/V1/home/login_test
        'VALIDATE THE APP TOKEN
        'GENERATE THE user token for this login 
        'SAVE the UserToken

        Dim apiResp As LoginInfo = New LoginInfo()
        Dim UserBllObj As Domain.MobAppSettingsBLL
        Dim UserInfo As New UserInfo
        UserBllObj = New Domain.MobAppSettingsBLL
        Dim UserProileBLL As New Domain.UserProfileBLL
        Dim UserPRofileDto As New Cylaza.Sysatro.CAS.Core.UserProfileDto
        Dim EmrGenFunction As New GenFunction
        Dim bIsAppTokenValid As Boolean
        bIsAppTokenValid = False
        Try
            ' The HttpRequestMessageProperty stored under "httpRequest" gives access to the raw
            ' HTTP headers that the data contract in loginRequest does not carry.
            Dim incomingrequest As System.ServiceModel.Channels.HttpRequestMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim sAppToken As String
            sAppToken = incomingrequest.Headers("app-token")
            ' A missing header comes back as Nothing; turning it into "" lets the Trim and Length
            ' checks below run without a null reference.
            If IsNothing(sAppToken) Then
                sAppToken = ""
            End If

            apiResp.apiVersion = AssemblyInfo.GetVersionNumber
            apiResp.data = Nothing

            ' A blank or whitespace-only token such as "   " trims to length 0 and is rejected
            ' before any database call.
            If (sAppToken.Trim.Length <= 0) Then
                apiResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return apiResp
            End If
            If (sAppToken.Trim.Length >= 0) Then
                ' Only when the app token is accepted for sAppID do the credentials get checked;
                ' otherwise the Else branch returns the same "Authentication Failed" as an empty
                ' token.
                bIsAppTokenValid = UserBllObj.VerifyAppToken(sAppID, sAppToken, "AppToken", "")
                If bIsAppTokenValid Then
                    Try
                        ' Any exception from ValidateUser is reported as bad credentials, so a
                        ' failed lookup and a wrong password look the same to the client.
                        UserPRofileDto = UserProileBLL.ValidateUser(loginRequest.userName, loginRequest.password)
                    Catch ex As Exception
                        apiResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid username or password")
                        Return apiResp
                    End Try
                    UserInfo.name = UserPRofileDto.UserName
                    UserInfo.userName = UserPRofileDto.UserRealName
                    UserInfo.userId = UserPRofileDto.UserCode
                    UserInfo.mobNo = UserPRofileDto.UserMobileNo
                    UserInfo.email = UserPRofileDto.UserEmail
                    ' The user counts as a doctor ("D") only when the profile has a non-empty
                    ' DoctorCode; Nothing or "" gives "N".
                    UserInfo.userType = IIf(Not String.IsNullOrEmpty(UserPRofileDto.DoctorCode), "D", "N")
                    UserInfo.defaultDoctorCode = UserPRofileDto.DoctorCode

                    'Default first hospital
                    Dim dt As DataTable = UserBllObj.GetHospitalList(UserPRofileDto.UserCode, UserPRofileDto.DefaultHospital, 100)
                    ' A valid login with no hospital rows still fails, and no user token is
                    ' generated or stored in that case.
                    If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                        UserInfo.hospital = New Hospital() With {
                            .hospitalCode = dt.Rows(0).Item("MH_CODE"),
                            .hospitalName = dt.Rows(0).Item("MHC_DESC")
                        }
                    Else
                        apiResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "No hospital enabled for this user")
                        Return apiResp
                    End If

                    ' The token is created only after the credential and hospital checks pass, so
                    ' no token record is written for a rejected login.
                    UserInfo.userToken = EmrGenFunction.GenerateRandomKey
                    apiResp.success = True
                    apiResp.errorinfo = Nothing
                    apiResp.data = UserInfo

                    ' The response already holds the token when it is stored; if InsertAppToken
                    ' throws, the outer Catch clears data, so the client never receives a token
                    ' that was not saved.
                    UserBllObj.InsertAppToken(sAppID, UserInfo.userToken, UserInfo.userId)
                    Return apiResp

                Else
                    apiResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return apiResp

                End If
            End If
        Catch ex As Exception
            ' Every envelope field is reset here so partial user data set before the failure is
            ' not returned.
            apiResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            apiResp.apiVersion = AssemblyInfo.GetVersionNumber
            apiResp.success = False
            apiResp.data = Nothing
            ' HttpContext.Current is usable inside this WCF service because the class requires
            ' ASP.NET compatibility mode; the entry records the class, method, exception text and
            ' requested raw URL.
            EmrGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " _
                                        & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                        & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        End Try
        Return apiResp
    End Function

    ''' <summary>
    ''' Unlike Login, this needs no app-token; the userToken and userId headers are the only
    ''' credentials, and the hospital list comes from EMRAppBLL rather than MobAppSettingsBLL.
    ''' </summary>
    Public Function GetHospitalList() As HospitalList Implements IEmrAPI.GetHospitalList
        'http://localhost/MediPat_WebAPI/EMRAPI/v1/home/hospital_list
        Dim resp As HospitalList = New HospitalList
        Dim objMobAppSetBLL As New Domain.MobAppSettingsBLL
        Dim EmrGenFunction As New GenFunction
        Dim UserToken As String
        Dim UserID As String
        Dim bIsAppTokenValid As Boolean = False
        Dim hospitallistdt As New DataTable
        Try
            Dim incomingrequest As System.ServiceModel.Channels.HttpRequestMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
            UserToken = incomingrequest.Headers("userToken")
            UserID = incomingrequest.Headers("userId")
            If IsNothing(UserToken) Then
                UserToken = ""
            End If
            If IsNothing(UserID) Then
                UserID = ""
            End If
            resp.apiVersion = AssemblyInfo.GetVersionNumber
            ' data is created before the token check, so an authentication failure returns an
            ' empty wrapper rather than Nothing.
            resp.data = New HospitalListWrap
            If ValidateUserToken(UserToken, UserID) Then
                Dim BllObj As New Domain.EMRAppBLL()
                hospitallistdt = BllObj.GetHospitalList(UserID, "", 100)
                ' A Nothing table is treated as a server error, while an empty table falls through
                ' and returns success with an empty list.
                If IsNothing(hospitallistdt) Then
                    resp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return resp
                End If
                For Each dr As DataRow In hospitallistdt.Rows
                    ' Concatenating with "" turns a DBNull column into an empty string, so a null
                    ' code or description does not throw here.
                    resp.data.hospitalList.Add(New Hospital With {.hospitalCode = dr("MH_CODE") & "", .hospitalName = dr("MHC_DESC") & ""})
                Next
                resp.success = True
                resp.errorinfo = Nothing

                Dim MobileapptransactionLogs As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                MobileapptransactionLogs.APINAME = "GetHospitalList"
                MobileapptransactionLogs.DO_CODE = ""
                MobileapptransactionLogs.US_CODE = UserID
                MobileapptransactionLogs.MH_CODE = ""
                MobileapptransactionLogs.DESCRIPTION = "/v1/home/hospital_list"
                ' All request headers except userToken (matched case-insensitively) are serialized
                ' to a JSON object for the transaction log, keeping the session token out of the
                ' stored record.
                Dim HeaderDat = Newtonsoft.Json.JsonConvert.SerializeObject(incomingrequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) incomingrequest.Headers(k)))
                MobileapptransactionLogs.headerData = HeaderDat
                ' The log is written after the response is filled; if logging throws, the Catch
                ' below turns the otherwise successful result into an error.
                MobileapptransactioLog(MobileapptransactionLogs)

                Return resp
            Else
                resp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return resp
            End If
        Catch ex As Exception
            ' An earlier errorinfo is kept, but the success path sets errorinfo to Nothing, so a
            ' logging failure still reports an internal server error.
            If IsNothing(resp.errorinfo) Then
                resp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            resp.apiVersion = AssemblyInfo.GetVersionNumber
            resp.success = False
            resp.data = Nothing
            EmrGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " _
                                    & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message _
                                    & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                    & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Logout validates the userToken and userId headers, then deletes the stored token record for
    ''' sAppID, this token and this user.
    ''' </summary>
    Public Function Logout(logoutRequest As LogoutRequest) As GenericResponse Implements IEmrAPI.Logout
        Dim resp As GenericResponse = New GenericResponse
        Dim objMobAppSetBLL As New Domain.MobAppSettingsBLL
        Dim EmrGenFunction As New GenFunction
        Dim bIsAppTokenValid As Boolean = False
        Try

            Dim incomingrequest As System.ServiceModel.Channels.HttpRequestMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim UserToken As String
            Dim UserID As String
            UserToken = incomingrequest.Headers("userToken")
            UserID = incomingrequest.Headers("userId")
            If IsNothing(UserToken) Then
                UserToken = ""
            End If
            If IsNothing(UserID) Then
                UserID = ""
            End If
            resp.apiVersion = AssemblyInfo.GetVersionNumber
            ' An empty or whitespace token is rejected before ValidateUserToken is called.
            If (UserToken.Trim.Length <= 0) Then
                resp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return resp
            End If
            If (UserToken.Trim.Length >= 0) Then
                bIsAppTokenValid = ValidateUserToken(UserToken, UserID)
                If bIsAppTokenValid Then
                    ' After this removal Logout returns success; a failure inside RemoveUserToken
                    ' goes to the Catch and reports an internal server error instead.
                    objMobAppSetBLL.RemoveUserToken(sAppID, UserToken, UserID)
                    resp.message = "Logged Out Successfully!"
                    resp.errorinfo = Nothing
                    resp.success = True
                    Return resp
                Else
                    resp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return resp
                End If
            End If
        Catch ex As Exception
            resp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            resp.apiVersion = AssemblyInfo.GetVersionNumber
            resp.success = False
            EmrGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " _
                                        & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                        & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' ChangePassword follows the same header and token checks as Logout, then passes the current
    ''' and new passwords to UserProfileBLL.ChangePassword for the user code taken from the userId
    ''' header.
    ''' </summary>
    Public Function ChangePassword(changePwdRequest As ChangePwdRequest) As GenericResponse Implements IEmrAPI.ChangePassword
        Dim resp As GenericResponse = New GenericResponse
        Dim EMRBllObj As Domain.MobAppSettingsBLL
        Dim UserBLLObj As New Domain.UserProfileBLL
        Dim EmrGenFunction As New GenFunction
        Dim bIsAppTokenValid As Boolean = False
        Try

            Dim incomingrequest As System.ServiceModel.Channels.HttpRequestMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim UserToken As String
            Dim UserID As String
            UserToken = incomingrequest.Headers("userToken")
            UserID = incomingrequest.Headers("userId")

            If IsNothing(UserToken) Then
                UserToken = ""
            End If
            If IsNothing(UserID) Then
                UserID = ""
            End If

            resp.apiVersion = AssemblyInfo.GetVersionNumber

            If (UserToken.Trim.Length <= 0) Then
                resp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return resp
            End If

            If (UserToken.Trim.Length >= 0) Then
                EMRBllObj = New Domain.MobAppSettingsBLL
                bIsAppTokenValid = ValidateUserToken(UserToken, UserID)
                If bIsAppTokenValid Then
                    ' Only the new password is checked for emptiness here; the current password
                    ' goes through unchanged and UserProfileBLL.ChangePassword alone decides
                    ' whether it matches.
                    If String.IsNullOrEmpty(changePwdRequest.newPassword) Then
                        ' The raw code 102 is used for both input errors in this method instead of
                        ' an ErrorNumber member.
                        resp.errorinfo = SetError(102, "New password should be provided")
                        Return resp

                    End If

                    ' A False result sets only errorinfo, leaving success unset, and execution
                    ' still reaches the transaction log below, so both outcomes are logged.
                    If UserBLLObj.ChangePassword(UserID, changePwdRequest.currentPassword, changePwdRequest.newPassword) Then
                        resp.message = "Password changed successfully"
                        resp.errorinfo = Nothing
                        resp.success = True
                    Else
                        resp.errorinfo = SetError(102, "Invalid password provided")
                    End If

                    Dim MobileapptransactionLogs As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    MobileapptransactionLogs.APINAME = "ChangePassword"
                    MobileapptransactionLogs.DO_CODE = ""
                    MobileapptransactionLogs.MH_CODE = ""
                    MobileapptransactionLogs.DESCRIPTION = "/v1/auth/change_password"
                    ' As in GetHospitalList, the userToken header is excluded from the serialized
                    ' headers stored in the log.
                    Dim HeaderDat = Newtonsoft.Json.JsonConvert.SerializeObject(incomingrequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) incomingrequest.Headers(k)))
                    MobileapptransactionLogs.headerData = HeaderDat
                    MobileapptransactioLog(MobileapptransactionLogs)
                    Return resp
                Else
                    resp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return resp
                End If
            End If
        Catch ex As Exception
            resp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            resp.apiVersion = AssemblyInfo.GetVersionNumber
            resp.success = False
            EmrGenFunction.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " _
                                        & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message _
                                        & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                        & Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name)
        End Try
        Return resp
    End Function

    ''' <summary>
    ''' Takes a plain Integer so both ErrorNumber members and literal codes like 102 can be passed;
    ''' the message is returned to the client as given.
    ''' </summary>
    Private Function SetError(code As Integer, message As String) As ErrorInfo
        Dim errinfo As New ErrorInfo
        errinfo.code = code
        errinfo.message = message
        Return errinfo
    End Function

End Class
End Namespace

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Channels


Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Web.Services
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization

Imports System.Security.Cryptography
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security


Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Serves five mobile-app operations: patient lookup by mobile number together with date of
        ''' birth or record number, setting a user's default hospital, deleting a user, logging out,
        ''' and paging the department list, plus an MD5 hashing helper. Each operation reads its
        ''' credentials from the WCF HTTP request headers and, once they pass, calls one matching
        ''' PortalUserBLL business method. Most operations check them through PortalUserBLL in the
        ''' order app token, then user token, then user id against that token. Every response DTO
        ''' carries success and errorinfo codes: 101 for failed authentication, 102 for invalid
        ''' input or no match, 500 for any exception, and errorinfo set to Nothing on success. Every
        ''' operation except GetDepartmentList writes a MobappTransactionLog entry, at least on its
        ''' authenticated path, holding the API name, route and request headers without the two
        ''' token headers.
        ''' </summary>
        Public Function GetMRDNumberDetails(mrdRequest As MRDRequest) As MRDdto Implements IPatientAPI.GetMRDNumberDetails
            ' MDRDetails is the one response object; every path fills it and returns it, and the
            ' catch block reuses it, so fields set before an exception are overwritten with the
            ' 500 error.
            Dim MDRDetails = New MRDdto()
            Dim MDRinfo = New MRDinfO()
            Dim authResult As Boolean = Nothing
            Dim authResult2 As Boolean = Nothing
            ' --check --autorization 
            Dim CountAutho As Integer = 0
            Dim patDto As New PatientDto()
            Dim hospData As New HospitalSettingsDto()
            Dim settingsLogic As New SettingsBLL()
            Try
                ' The raw request property is kept so that the header dictionary for the
                ' transaction log can be built from the same headers at the end.
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim returnApptok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-Token")
                If (IsNothing(returnApptok)) Then
                    returnApptok = ""
                End If
                ' A missing header was turned into "" above, so a missing, empty or
                ' whitespace-only app-token all end here with code 101 before any lookup, and this
                ' path returns without writing a transaction log.
                If (returnApptok.Trim.Length <= 0) Then
                    MDRDetails.errorinfo.code = 101
                    MDRDetails.errorinfo.message = "Authentication Failed"
                    MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                    MDRDetails.success = False
                    MDRDetails.data = Nothing
                    Return MDRDetails
                End If
                If returnApptok.Trim.Length >= 0 Then

                    ' VerifyAppToken gets the token plus the kind "AppToken"; only True lets the
                    ' request reach input validation, and any other result drops to the 101 branch
                    ' further down, which is still logged.
                    authResult = New PortalUserBLL().VerifyAppToken(returnApptok, "AppToken")
                    If authResult = True Then
                        ' The mobile number is mandatory: Nothing or "" returns 102 at once. VB
                        ' string comparison treats Nothing as "", and Or evaluates both sides
                        ' without a null error, while a whitespace-only number passes this check.
                        If mrdRequest.mobNo Is Nothing Or mrdRequest.mobNo = "" Then
                            MDRDetails.errorinfo.code = 102
                            MDRDetails.errorinfo.message = "Please enter mobile number"
                            MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            MDRDetails.success = False
                            MDRDetails.data = Nothing
                            Return MDRDetails
                        End If

                        ' CountAutho counts how many of the three identifiers were sent. The
                        ' mobile number is counted by raw length, the other two by trimmed length.
                        ' Because the mobile number is already required, the threshold of 2 below
                        ' means date of birth or MRD number must come with it. For example, mobile
                        ' plus date of birth gives 2 and runs the search, while mobile alone gives
                        ' 1 and answers "No patient found".
                        If Not mrdRequest.mobNo Is Nothing Then
                            If mrdRequest.mobNo.Length <> 0 Then
                                CountAutho = CountAutho + 1
                            End If
                        End If
                        If mrdRequest.dateOfBirth Is Nothing Then
                        Else
                            If mrdRequest.dateOfBirth.Trim.Length > 0 Then
                                CountAutho = CountAutho + 1
                            End If
                        End If
                        If Not mrdRequest.MRDNo Is Nothing Then
                            If mrdRequest.MRDNo.Trim.Length > 0 Then
                                CountAutho = CountAutho + 1
                            End If
                        End If
                        ' An MRD number whose trimmed length is neither 0 nor 10 is passed through
                        ' PatientNoConvert before the search, and a 10-character value is used as
                        ' sent. For example, "12345" (5 characters) is converted. This runs after
                        ' counting, so the count is based on the value as received.
                        If mrdRequest.MRDNo IsNot Nothing AndAlso ((mrdRequest.MRDNo.Trim().Length <> 10) And mrdRequest.MRDNo.Trim().Length > 0) Then
                            mrdRequest.MRDNo = "" & New PortalUserBLL().PatientNoConvert(mrdRequest.MRDNo) & ""
                        End If

                        ' With fewer than two identifiers the database is not queried, and the
                        ' caller gets 102 "No patient found", the same answer as a search with no
                        ' match.
                        If (CountAutho >= 2) Then
                            'decare
                            Dim result1 As DataTable
                            Dim DateVal1 As Date
                            Dim dobdate As String
                            ' The date of birth is expected as yyyy/MM/dd and is rewritten as
                            ' day/month/year for the lookup; for example, "1990/05/24" becomes
                            ' "24/05/1990", since the "yyy" specifier still prints all four year
                            ' digits. A Nothing date compares equal to "" and takes the Else
                            ' branch.
                            If mrdRequest.dateOfBirth <> "" Then
                                _genFun.ConvertToDate(mrdRequest.dateOfBirth, DateVal1, "yyyy/MM/dd")
                                dobdate = DateVal1.ToString("dd/MM/yyy")
                            Else
                                dobdate = ""
                            End If
                            ' Absent mobile or MRD values are passed as "", so the business layer
                            ' always receives three strings.
                            result1 = New PortalUserBLL().GetMRDdetailsforAPI(dobdate, If(mrdRequest.mobNo Is Nothing, "", mrdRequest.mobNo), If(mrdRequest.MRDNo Is Nothing, "", mrdRequest.MRDNo))

                            ' A Nothing table and an empty table both give 102 "No Patient found".
                            ' Only the Nothing branch returns at once; the empty-table branch goes
                            ' on to the transaction log.
                            If (result1 Is Nothing) Then
                                MDRDetails.errorinfo.code = 102
                                MDRDetails.errorinfo.message = "No Patient found"
                                MDRDetails.success = False
                                MDRDetails.data = Nothing
                                MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                Return MDRDetails
                            ElseIf (result1.Rows.Count > 0) Then
                                MDRDetails.success = True
                                MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                MDRDetails.errorinfo.message = Nothing
                                'declare
                                Dim userIdResult As DataTable
                                Dim userIdCode As String
                                ' For each row the mobile number is read first because it drives
                                ' the GetUserId lookup. The first pun_slno value found becomes
                                ' userId, and no match gives "".
                                For LoopVariable = 0 To result1.Rows.Count - 1
                                    MDRinfo.mobNo = result1.Rows(LoopVariable).Item("ptc_mobile").ToString.Trim()
                                    userIdResult = New PortalUserBLL().GetUserId(MDRinfo.mobNo)
                                    If (userIdResult.Rows.Count > 0) Then
                                        userIdCode = userIdResult.Rows(0).Item("pun_slno").ToString.Trim()
                                        MDRinfo.userId = userIdCode
                                    Else
                                        MDRinfo.userId = ""
                                    End If
                                    MDRinfo.name = result1.Rows(LoopVariable).Item("ptc_ptname").ToString.Trim()
                                    MDRinfo.dateOfBirth = result1.Rows(LoopVariable).Item("ptd_dob").ToString.Trim()
                                    MDRinfo.MRDNo = result1.Rows(LoopVariable).Item("PT_NO").ToString.Trim()
                                    MDRinfo.gender = result1.Rows(LoopVariable).Item("ptc_sex").ToString.Trim()
                                    MDRinfo.saCode = result1.Rows(LoopVariable).Item("SA_CODE").ToString.Trim()
                                    MDRinfo.saDescription = result1.Rows(LoopVariable).Item("sac_desc").ToString.Trim()
                                    MDRinfo.saAlias = result1.Rows(LoopVariable).Item("sac_alias").ToString.Trim()
                                    ' The same MRDinfo instance is refilled for every row and
                                    ' assigned to data, so the response carries one record holding
                                    ' the fields of the last row read.
                                    MDRDetails.data = MDRinfo
                                Next
                                ' On success errorinfo is removed from the response; if a later
                                ' step throws, the catch block rebuilds it before writing code
                                ' 500.
                                MDRDetails.errorinfo = Nothing
                            Else
                                MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                MDRDetails.errorinfo.code = 102
                                MDRDetails.errorinfo.message = "No Patient found"
                                MDRDetails.success = False
                                MDRDetails.data = Nothing
                            End If
                        Else

                            MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            MDRDetails.errorinfo.code = 102
                            MDRDetails.errorinfo.message = "No patient found"
                            MDRDetails.success = False
                            MDRDetails.data = Nothing
                        End If

                    Else
                        ' Unlike the blank-token return above, a failed app-token verification
                        ' falls through to the transaction log below.
                        MDRDetails.errorinfo.code = 101
                        MDRDetails.errorinfo.message = "Authentication Failed"
                        MDRDetails.success = False
                        MDRDetails.data = Nothing
                    End If

                End If
                ' Reached on every non-exception outcome except the blank-token and missing-mobile
                ' returns. It records the API name and route alongside the request headers.
                Dim MobappLog As New MobappTransactionLog
                MobappLog.APINAME = "GetMRDNumberDetails"
                MobappLog.DESCRIPTION = "/v1/user/check_mrd"
                ' Header names are compared case-insensitively, so neither the app-token nor the
                ' userToken value is stored. The remaining headers are serialized to JSON as
                ' name/value pairs.
                Dim d = httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpRequest.Headers(v))
                Dim stringD = JsonConvert.SerializeObject(d)
                MobappLog.headerData = stringD
                MobileapptransactioLog(MobappLog)
                Return MDRDetails
            Catch ex As Exception

                ' The method name, exception message, raw request URL and exception source go to
                ' the log file, and the method then answers with a 500 DTO instead of letting the
                ' exception reach the service layer.
                _genFun.AddToLogFile("method name : " & _
                System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & _
                                     "exception name: " & ex.Message & _
                                     " exception path : " & HttpContext.Current.Request.RawUrl() & _
                                     " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo can be Nothing here when the exception came after a success path
                ' cleared it, so a fresh DTO's errorinfo is borrowed before code 500 is written.
                If MDRDetails.errorinfo Is Nothing Then MDRDetails.errorinfo = New MRDdto().errorinfo
                MDRDetails.errorinfo.code = 500
                MDRDetails.errorinfo.message = "Internal Server Error"
                MDRDetails.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                MDRDetails.success = False
                MDRDetails.data = Nothing
                Return MDRDetails
            End Try

            Return MDRDetails
        End Function

        ''' <summary>
        ''' Appends a fixed suffix to the token, hashes its UTF-8 bytes with MD5, and returns the 16
        ''' digest bytes as 32 uppercase hex characters. The same input token always yields the same
        ''' string.
        ''' </summary>
        Private Shared Function GetHash(ByVal sToken As String) As String
            Using hasher = MD5.Create()
                Dim bytes As Byte() = hasher.ComputeHash(Encoding.UTF8.GetBytes(sToken & "sysatro"))
                Dim sB As New StringBuilder()
                For i As Integer = 0 To bytes.Length - 1
                    ' "X2" writes each byte as exactly two uppercase hex digits, padding with a
                    ' leading zero, so 0x0A becomes "0A" and the output length is always twice the
                    ' byte count.
                    sB.Append(bytes(i).ToString("X2"))
                Next
                Return sB.ToString()
            End Using
        End Function

        ''' <summary>
        ''' Makes hospitalCode the default hospital of the user named by the userId header. The app
        ''' token, the user token and the userId-token pairing must all verify first. Each failed
        ''' check answers 101 "Authentication Failed" without logging. Only a fully authenticated
        ''' request reaches SetDefaultHospitalForAPI and the transaction log.
        ''' </summary>
        Public Function SetDefaultHospital(ByVal hospitalCode As String) As DefaultHospital Implements IPatientAPI.SetDefaultHospital
            Dim SetDefaultHospdto As New DefaultHospital
            Dim defaultHospitalData As New HospitalData
            Dim AuthApp As Boolean = Nothing
            Dim AuthApp2 As Boolean = Nothing
            Dim authResult As DataTable
            Try
                ' Kept so the logged header dictionary comes from this same request.
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                ' -- appToken -------------
                Dim returnApptok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                ' The user token and user id are read without a presence check. Header lookup in
                ' this collection ignores case, so "usertoken" or "USERID" also match.
                Dim returnUserTok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserToken")
                Dim returnUserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userId")

                If (IsNothing(returnApptok)) Then
                    returnApptok = ""
                End If
                ' A blank app-token returns 101 immediately, before any verification call and
                ' without a log entry.
                If (returnApptok.Trim.Length <= 0) Then
                    SetDefaultHospdto.errorinfo.code = 101
                    SetDefaultHospdto.errorinfo.message = "Authentication Failed"
                    SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                    SetDefaultHospdto.success = False
                    SetDefaultHospdto.data = Nothing
                    Return SetDefaultHospdto
                End If
                If returnApptok.Trim.Length >= 0 Then
                    ' The checks are nested so each verification runs only after the previous one
                    ' passed; a False at any level selects one of the three 101 branches below.
                    AuthApp = New PortalUserBLL().VerifyAppToken(returnApptok, "AppToken")
                    If AuthApp = True Then
                        AuthApp2 = New PortalUserBLL().VerifyAppToken(returnUserTok, "UserToken")
                        If AuthApp2 = True Then
                            ' VerifyUserId returns a table, and at least one row is taken to mean
                            ' that the userId belongs to the supplied user token.
                            authResult = New PortalUserBLL().VerifyUserId(returnUserId, returnUserTok)
                            If (authResult.Rows.Count > 0) Then

                                ' The business call returns a Boolean. True yields a success
                                ' message with no errorinfo, and False yields 102 "Invalid
                                ' request!".
                                Dim isSetDefault = New PortalUserBLL().SetDefaultHospitalForAPI(hospitalCode, returnUserId)

                                If (isSetDefault = True) Then

                                    SetDefaultHospdto.success = True
                                    SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                    SetDefaultHospdto.message = "Default hospital set successfully"
                                    SetDefaultHospdto.errorinfo = Nothing
                                    SetDefaultHospdto.data = Nothing

                                ElseIf (isSetDefault = False) Then
                                    SetDefaultHospdto.errorinfo.code = 102
                                    SetDefaultHospdto.errorinfo.message = "Invalid request!"
                                    SetDefaultHospdto.message = Nothing
                                    SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                    SetDefaultHospdto.success = False
                                    SetDefaultHospdto.data = Nothing
                                End If

                                ' Both outcomes of the update are logged, with MH_CODE holding the
                                ' requested hospital code, before the DTO is returned.
                                Dim MobappLog As New MobappTransactionLog
                                MobappLog.APINAME = "SetDefaultHospital"
                                MobappLog.DESCRIPTION = "/v1/booking/set_default_hospital"
                                MobappLog.MH_CODE = hospitalCode
                                Dim d = httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpRequest.Headers(v))
                                Dim stringD = JsonConvert.SerializeObject(d)
                                MobappLog.headerData = stringD
                                MobileapptransactioLog(MobappLog)

                                Return SetDefaultHospdto
                            Else
                                SetDefaultHospdto.errorinfo.code = 101
                                SetDefaultHospdto.errorinfo.message = "Authentication Failed"
                                SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                SetDefaultHospdto.success = False
                                SetDefaultHospdto.data = Nothing
                            End If
                        Else
                            SetDefaultHospdto.errorinfo.code = 101
                            SetDefaultHospdto.errorinfo.message = "Authentication Failed"
                            SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            SetDefaultHospdto.success = False
                            SetDefaultHospdto.data = Nothing
                        End If
                    Else
                        SetDefaultHospdto.errorinfo.code = 101
                        SetDefaultHospdto.errorinfo.message = "Authentication Failed"
                        SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                        SetDefaultHospdto.success = False
                        SetDefaultHospdto.data = Nothing
                    End If
                End If
                ' The three authentication-failure branches converge here and return without a log
                ' entry.
                Return SetDefaultHospdto

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & _
                     System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & _
                                  "exception name: " & ex.Message & _
                                  " exception path : " & HttpContext.Current.Request.RawUrl() & _
                                  " exception source : " & ex.Source, Nothing, "", "")

                ' errorinfo was cleared on the success path, so it is re-created from a fresh DTO
                ' if the exception happened afterwards.
                If SetDefaultHospdto.errorinfo Is Nothing Then SetDefaultHospdto.errorinfo = New DefaultHospital().errorinfo
                SetDefaultHospdto.errorinfo.code = 500
                SetDefaultHospdto.errorinfo.message = "Internal Server Error"
                SetDefaultHospdto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                SetDefaultHospdto.success = False
                SetDefaultHospdto.data = Nothing
                Return SetDefaultHospdto
            End Try
            Return SetDefaultHospdto
        End Function


        ''' <summary>
        ''' Deletes the user named by the userId header. Unlike the other operations, the app-token
        ''' header is compared with a fixed literal instead of going through VerifyAppToken. The
        ''' user token and the userId-token pairing are then verified as elsewhere. The DTO has no
        ''' data member set on any path; failures and exceptions fall through to the single return
        ''' at the end.
        ''' </summary>
        Public Function SetDeleteUser() As DeleteUser Implements IPatientAPI.SetDeleteUser
            Dim SetDeleteUserDto As New DeleteUser
            Dim hospitalInfo As New HospitalData
            Dim AuthApp As Boolean = Nothing
            Try
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                ' -- appToken -------------
                Dim returnApptok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim returnUserTok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserToken")
                Dim returnUserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userId")

                If (IsNothing(returnApptok)) Then
                    returnApptok = ""
                End If
                ' A blank app-token returns 101 before any comparison or lookup.
                If (returnApptok.Trim.Length <= 0) Then
                    SetDeleteUserDto.errorinfo.code = 101
                    SetDeleteUserDto.errorinfo.message = "Authentication Failed"
                    SetDeleteUserDto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                    SetDeleteUserDto.success = False
                    Return SetDeleteUserDto
                End If
                If returnApptok.Trim.Length >= 0 Then
                    ' AndAlso short-circuits, so the user token is verified only when the app
                    ' token matches, and VerifyUserId runs only after that. Any failed link
                    ' answers 101 with no log entry.
                    If returnApptok = "YOUR-DELETE-USER-APP-TOKEN" AndAlso New PortalUserBLL().VerifyAppToken(returnUserTok, "UserToken") AndAlso New PortalUserBLL().VerifyUserId(returnUserId, returnUserTok).Rows.Count > 0 Then
                        ' DeleteUserForAPI returns a Boolean: True gives "User Deleted
                        ' Successfully" with errorinfo cleared, and False gives 102 "Invalid
                        ' request!".
                        Dim isSetDefault = New PortalUserBLL().DeleteUserForAPI(returnUserId)
                        If (isSetDefault = True) Then
                            SetDeleteUserDto.success = True
                            SetDeleteUserDto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            SetDeleteUserDto.message = "User Deleted Successfully"
                            SetDeleteUserDto.errorinfo = Nothing
                        ElseIf (isSetDefault = False) Then
                            SetDeleteUserDto.errorinfo.code = 102
                            SetDeleteUserDto.errorinfo.message = "Invalid request!"
                            SetDeleteUserDto.message = Nothing
                            SetDeleteUserDto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            SetDeleteUserDto.success = False
                        End If
                        ' The deletion attempt is logged on both outcomes, with the same
                        ' token-free header dictionary as the other operations.
                        Dim MobappLog As New MobappTransactionLog
                        MobappLog.APINAME = "SetDeleteUser"
                        MobappLog.DESCRIPTION = "/v1/deleteUserId"
                        Dim d = httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpRequest.Headers(v))
                        Dim stringD = JsonConvert.SerializeObject(d)
                        MobappLog.headerData = stringD
                        MobileapptransactioLog(MobappLog)
                        Return SetDeleteUserDto
                    Else
                        SetDeleteUserDto.errorinfo.code = 101
                        SetDeleteUserDto.errorinfo.message = "Authentication Failed"
                        SetDeleteUserDto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                        SetDeleteUserDto.success = False

                    End If

                End If

            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & _
                     System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & _
                                  "exception name: " & ex.Message & _
                                  " exception path : " & HttpContext.Current.Request.RawUrl() & _
                                  " exception source : " & ex.Source, Nothing, "", "")

                ' Re-creates errorinfo if a successful deletion had already set it to Nothing
                ' before the exception.
                If SetDeleteUserDto.errorinfo Is Nothing Then SetDeleteUserDto.errorinfo = New DeleteUser().errorinfo
                SetDeleteUserDto.errorinfo.code = 500
                SetDeleteUserDto.errorinfo.message = "Internal Server Error"
                SetDeleteUserDto.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                SetDeleteUserDto.success = False

            End Try
            ' The authentication-failure branch and the catch block both return through here.
            Return SetDeleteUserDto
        End Function

        ''' <summary>
        ''' Ends the session identified by the UserId and userToken headers after the usual
        ''' three-step credential check. When a device id is supplied, it also removes that device's
        ''' push registration. A LogOut result of False answers 101 "Not a Valid session" even
        ''' though the credentials verified. Only the authenticated path writes a transaction log.
        ''' </summary>
        Public Function Logout(logoutreq As logoutRequest) As logoutdto Implements IPatientAPI.Logout
            Dim SetLogout As New logoutdto
            Dim AuthApp As Boolean = Nothing
            Dim AuthApp2 As Boolean = Nothing
            Dim authResult As DataTable

            Try
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                ' -- appToken -------------
                Dim returnApptok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim returnUserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserId")
                Dim returnUsertoken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                ' clientType is used only to select push-registration rows and may be Nothing when
                ' the header is absent.
                Dim returnClientType As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("clientType")


                If (IsNothing(returnApptok)) Then
                    returnApptok = ""
                End If
                ' A blank app-token returns 101 before any verification call and without logging.
                If (returnApptok.Trim.Length <= 0) Then
                    SetLogout.errorinfo.code = 101
                    SetLogout.errorinfo.message = "Authentication failed"
                    SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                    SetLogout.data = Nothing
                    SetLogout.success = False
                    Return SetLogout

                End If
                If returnApptok.Trim.Length >= 0 Then

                    AuthApp = New PortalUserBLL().VerifyAppToken(returnApptok, "AppToken")
                    If AuthApp = True Then
                        AuthApp2 = New PortalUserBLL().VerifyAppToken(returnUsertoken, "UserToken")

                        If AuthApp2 = True Then
                            ' At least one row from VerifyUserId means the userId and user token
                            ' belong together; an empty table gives 101.
                            authResult = New PortalUserBLL().VerifyUserId(returnUserId, returnUsertoken)
                            If (authResult.Rows.Count > 0) Then
                                ' Passes the same user id and token that were just verified; the
                                ' Boolean result chooses between success and "Not a Valid
                                ' session".
                                Dim isLogout = New PortalUserBLL().LogOut(returnUserId, returnUsertoken)

                                If (isLogout = True) Then
                                    ' VB compares Nothing as equal to "", so a missing deviceId
                                    ' skips the push cleanup and the logout still succeeds. The
                                    ' request body itself must be present, because reading
                                    ' deviceId from Nothing throws and produces the 500 response.
                                    If logoutreq.deviceId <> "" Then
                                        Dim dt As DataTable
                                        dt = New PortalUserBLL().GetpushDetails(returnUserId, logoutreq.deviceId, returnClientType)

                                        ' GetPushDelete runs only when GetpushDetails found at
                                        ' least one row for this user, device and client type.
                                        If dt.Rows.Count > 0 Then
                                            Dim dtDelete As DataTable
                                            dtDelete = New PortalUserBLL().GetPushDelete(returnUserId, logoutreq.deviceId, returnClientType)
                                        End If

                                    End If

                                    SetLogout.success = True
                                    SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                    SetLogout.message = "Logged Out Successfully!"
                                    SetLogout.errorinfo = Nothing
                                    SetLogout.data = Nothing
                                ElseIf (isLogout = False) Then
                                    SetLogout.errorinfo.code = 101
                                    SetLogout.errorinfo.message = "Not a Valid session"
                                    SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                    SetLogout.success = False
                                    SetLogout.data = Nothing
                                End If

                                ' Reached after either LogOut outcome, so failed session ends are
                                ' logged as well as successful ones.
                                Dim MobappLog As New MobappTransactionLog
                                MobappLog.APINAME = "Logout"
                                MobappLog.DESCRIPTION = "/v1/user/logout"
                                Dim d = httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpRequest.Headers(v))
                                Dim stringD = JsonConvert.SerializeObject(d)
                                MobappLog.headerData = stringD
                                MobileapptransactioLog(MobappLog)

                                Return SetLogout
                            Else
                                SetLogout.errorinfo.code = 101
                                SetLogout.errorinfo.message = "Authentication Failed"
                                SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                SetLogout.success = False
                                SetLogout.data = Nothing
                            End If

                        Else
                            SetLogout.errorinfo.code = 101
                            SetLogout.errorinfo.message = "Authentication Failed"
                            SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            SetLogout.success = False
                            SetLogout.data = Nothing
                        End If
                    Else
                        SetLogout.errorinfo.code = 101
                        SetLogout.errorinfo.message = "Authentication Failed"
                        SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                        SetLogout.success = False
                        SetLogout.data = Nothing
                    End If

                End If


            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & _
                        System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & _
                                     "exception name: " & ex.Message & _
                                     " exception path : " & HttpContext.Current.Request.RawUrl() & _
                                     " exception source : " & ex.Source, Nothing, "", "")

                ' Restores errorinfo if the success path had already cleared it before the
                ' exception.
                If SetLogout.errorinfo Is Nothing Then SetLogout.errorinfo = New logoutdto().errorinfo
                SetLogout.errorinfo.code = 500
                SetLogout.errorinfo.message = "internal server error"
                SetLogout.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                SetLogout.success = False
                SetLogout.data = Nothing
            End Try
            Return SetLogout
        End Function

        ''' <summary>
        ''' Returns one ten-row page of departments for the requested hospital and doctor, sorted by
        ''' the business layer. It requires the usual three-step credential check, and the request
        ''' must carry both a sort value and a page number. A Nothing result from the business layer
        ''' is still a success with an empty list. Any exception, including a non-numeric page
        ''' number, becomes a 500 response.
        ''' </summary>
        Public Function GetDepartmentList(DepartmentListRequest As DepartmentListRequest) As Department Implements IPatientAPI.GetDepartmentList
            Dim departmentMaster = New Department()
            Dim deptData = New DepartmentData()
            Dim authResult1 As DataTable
            Dim AuthApp As Boolean = Nothing
            Dim AuthApp2 As Boolean = Nothing
            '' ADDED ON (24/05/2019)
            Dim CountAutho As Integer = 0
            Try

                ' -- appToken -------------
                Dim returnApptok As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim returnUserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserId")
                Dim returnUsertoken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")

                If (IsNothing(returnApptok)) Then
                    returnApptok = ""
                End If
                ' A blank app-token returns 101 immediately, before any verification.
                If (returnApptok.Trim.Length <= 0) Then
                    departmentMaster.errorinfo.code = 101
                    departmentMaster.errorinfo.message = "Authentication Failed"
                    departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                    departmentMaster.success = False
                    departmentMaster.data = Nothing
                    Return departmentMaster
                End If
                If returnApptok.Trim.Length >= 0 Then

                    AuthApp = New PortalUserBLL().VerifyAppToken(returnApptok, "AppToken")
                    If AuthApp = True Then
                        AuthApp2 = New PortalUserBLL().VerifyAppToken(returnUsertoken, "UserToken")
                        If AuthApp2 = True Then
                            authResult1 = New PortalUserBLL().VerifyUserId(returnUserId, returnUsertoken)
                            ' From here the request fields are checked; the credential checks
                            ' above only gate access.
                            If (authResult1.Rows.Count > 0) Then

                                ' sort and pageNo each add one to CountAutho only when non-empty.
                                ' With just these two checks, the threshold of 2 means both are
                                ' required, and either one missing gives 102 "Invalid Request".
                                If DepartmentListRequest.sort Is Nothing Then
                                ElseIf DepartmentListRequest.sort.Length = 0 Then
                                Else
                                    CountAutho = CountAutho + 1
                                End If

                                If DepartmentListRequest.pageNo Is Nothing Then
                                ElseIf DepartmentListRequest.pageNo.Length = 0 Then
                                Else
                                    CountAutho = CountAutho + 1
                                End If

                                If CountAutho >= 2 Then

                                    Dim doctorDt As DataTable
                                    ' Sorting is delegated to GetDepartmentListForAPI through the
                                    ' sort value, and the page slicing is done below on the
                                    ' returned rows.
                                    doctorDt = New PortalUserBLL().GetDepartmentListForAPI(DepartmentListRequest.hospitalCode, DepartmentListRequest.doctorCode, DepartmentListRequest.sort, "N")
                                    ' A Nothing table is treated as "no departments" and answered
                                    ' as success with the empty list of the fresh DepartmentData.
                                    If doctorDt IsNot Nothing Then
                                        departmentMaster.success = True
                                        departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                        departmentMaster.message = ""

                                        Dim totrows As Integer
                                        Dim endRows As Integer
                                        Dim rowEvents As Integer
                                        Dim DoctorInfo As DepartmentList
                                        ' pageNo is a string converted implicitly to Integer; a
                                        ' non-numeric value throws here and ends in the 500
                                        ' response. Page size is fixed at ten.
                                        totrows = DepartmentListRequest.pageNo
                                        totrows = totrows * 10
                                        ' endRows is the smaller of the page's last index and the
                                        ' table's last index. With 25 rows, page 2 gives totrows
                                        ' 20, endRows 19 and rows 10 to 19. Page 3 gives totrows
                                        ' 30, but 29 exceeds 24, so endRows is 24 and rows 20 to
                                        ' 24 are returned.
                                        If totrows - 1 <= doctorDt.Rows.Count - 1 Then
                                            endRows = totrows - 1
                                        Else
                                            endRows = doctorDt.Rows.Count - 1
                                        End If

                                        ' A page past the end, such as page 4 of 25 rows, starts
                                        ' at 30 with end 24, so the loop does not run and the list
                                        ' is empty. Page 0 or below starts at a negative index,
                                        ' which throws and gives 500.
                                        For rowEvents = totrows - 10 To endRows
                                            DoctorInfo = New DepartmentList()
                                            ' Appending "" turns each cell into a String before
                                            ' Trim; the four columns map to code, name, short code
                                            ' and icon URL.
                                            DoctorInfo.departmentCode = (doctorDt.Rows(rowEvents)("dp_code") & "").Trim
                                            DoctorInfo.departmentName = (doctorDt.Rows(rowEvents)("dpc_desc") & "").Trim
                                            DoctorInfo.departmentShortCode = (doctorDt.Rows(rowEvents)("DPC_ALIAS") & "").Trim
                                            DoctorInfo.iconUrl = (doctorDt.Rows(rowEvents)("DPC_IMAGEPATH") & "").Trim
                                            deptData.departmentList.Add(DoctorInfo)
                                        Next
                                        ' The requested page number is echoed back as sent,
                                        ' alongside the rows cut for it.
                                        departmentMaster.data.departmentList = deptData.departmentList
                                        departmentMaster.data.pageNo = DepartmentListRequest.pageNo
                                        departmentMaster.errorinfo = Nothing

                                    Else
                                        departmentMaster.errorinfo = Nothing
                                        departmentMaster.message = ""
                                        departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                        departmentMaster.success = True
                                        departmentMaster.data.departmentList = deptData.departmentList
                                        departmentMaster.data.pageNo = DepartmentListRequest.pageNo

                                    End If
                                Else
                                    departmentMaster.errorinfo.code = 102
                                    departmentMaster.errorinfo.message = "Invalid Request"
                                    departmentMaster.message = ""
                                    departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                    departmentMaster.success = False
                                    departmentMaster.data = Nothing

                                End If
                                ' Every outcome past the user-id check returns here; the
                                ' authentication failures below return at the end of the Try
                                ' block.
                                Return departmentMaster
                            Else
                                departmentMaster.errorinfo.code = 101
                                departmentMaster.errorinfo.message = "Authentication Failed"
                                departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                                departmentMaster.success = False
                                departmentMaster.data = Nothing
                            End If
                        Else
                            departmentMaster.errorinfo.code = 101
                            departmentMaster.errorinfo.message = "Authentication Failed"
                            departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                            departmentMaster.success = False
                            departmentMaster.data = Nothing
                        End If
                    Else
                        departmentMaster.errorinfo.code = 101
                        departmentMaster.errorinfo.message = "Authentication Failed"
                        departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                        departmentMaster.success = False
                        departmentMaster.data = Nothing
                    End If
                End If
                Return departmentMaster
            Catch ex As Exception

                _genFun.AddToLogFile("method name : " & _
                            System.Reflection.MethodInfo.GetCurrentMethod.Name & " , " & _
                                    "exception name: " & ex.Message & _
                                    " exception path : " & HttpContext.Current.Request.RawUrl() & _
                                    " exception source : " & ex.Source, Nothing, "", "")

                ' errorinfo was cleared on the success paths, so it is re-created from a fresh
                ' Department before code 500 is written.
                If departmentMaster.errorinfo Is Nothing Then departmentMaster.errorinfo = New Department().errorinfo
                departmentMaster.errorinfo.code = 500
                departmentMaster.errorinfo.message = "Internal Server Error"
                departmentMaster.apiVersion = Cylaza.Sysatro.RestAPI.AssemblyInfo.GetVersionNumber()
                departmentMaster.success = False
                departmentMaster.data = Nothing
                Return departmentMaster
            End Try

        End Function
    End Class
End Namespace

' Serves a doctor profile lookup on a WCF web endpoint, gated by three header checks run in order:
' an app token, a user token, and a user id that must pair with that user token, each verified
' through PortalUserBLL. Only when all three pass does it fetch the profile rows for the requested
' hospital and doctor codes, map them into a DoctorProfileInfo, and write a transaction log entry
' that records the request headers with both token values masked. Every outcome returns the same
' DoctorProfile shape, with success, an error code and message, and the assembly version.
' Exceptions are logged and turned into code 500 instead of reaching the caller.
Imports System
Imports System.Linq
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Data
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Domain
Imports System.ServiceModel.Channels
Imports System.Web.Hosting
Imports System.IO
Imports System.ComponentModel.DataAnnotations
Imports System.Net.Mail
Imports System.Web
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Razorpay.Icads
Imports paytm
Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

    ''' <summary>
    ''' Returns a DoctorProfile in every case. The error codes are 101 for any authentication
    ''' failure, 102 when no profile rows exist, and 500 for an exception.
    ''' </summary>
    Public Function GetDoctorProfile(doctorProfileRequest As DoctorProfileRequest) As DoctorProfile Implements IPatientAPI.GetDoctorProfile
        Dim doctorProfile = New DoctorProfile()
        Dim doctorProfileInfo = New DoctorProfileInfo()
        Try


            ' values keeps the whole header collection for the log entry built later. The three
            ' header reads below fetch the same message property again, and a header that is
            ' absent comes back as Nothing.
            Dim values As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
            Dim apptoken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
            Dim userid = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("UserId")

            Dim usertoken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
            ' Only the app token gets a default here, so the user token and user id reach the
            ' verification calls unchanged even when they are Nothing.
            If IsNothing(apptoken) Then
                apptoken = ""
            End If
            ' A missing or whitespace-only app token is rejected before any database call is made.
            If apptoken.Trim.Length <= 0 Then

                ' Writing through errorinfo depends on a new DoctorProfile already holding an
                ' errorinfo object.
                doctorProfile.errorinfo.code = 101
                doctorProfile.errorinfo.message = "Authentication Failed"
                doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
                doctorProfile.success = False
                doctorProfile.data = Nothing
                Return doctorProfile
            End If
            Dim checkAppToken As Boolean = False
            Dim checkValidUserId As Boolean = False
            Dim checkUserToken As Boolean = False
            ' The blank case has already returned, so this branch is always entered.
            If apptoken.Trim.Length >= 0 Then
                ' The same verification method checks both kinds of token, and its second argument
                ' says which kind is meant.
                checkAppToken = New PortalUserBLL().VerifyAppToken(apptoken, "AppToken")

                If checkAppToken = True Then
                    checkUserToken = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                    If (checkUserToken = True) Then
                        ' The user id is checked against the user token. A result with at least
                        ' one row counts as authenticated.
                        Dim checkUser As DataTable = New PortalUserBLL().VerifyUserId(userid, usertoken)
                        If checkUser.Rows.Count > 0 Then
                            Dim servername As String = "PatientApp"
                            ' The base image path fetched for "PatientApp" is the prefix for the
                            ' doctor photo URLs built in the loop.
                            Dim imagepath As String = New PortalUserBLL().GetImagePath(servername)
                            Dim dpinfo As DataTable = New PortalUserBLL().GetDoctorProfileForAPI(doctorProfileRequest.hospitalCode, doctorProfileRequest.doctorCode)
                            If (dpinfo.Rows.Count > 0) Then
                                doctorProfile.success = True
                                doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
                                doctorProfile.message = ""
                                ' Each pass replaces data, so if two rows come back the response
                                ' holds only the second row's profile.
                                For i = 0 To dpinfo.Rows.Count - 1
                                    doctorProfileInfo = New DoctorProfileInfo()
                                    ' Concatenating with "" turns a DBNull column into an empty
                                    ' string before Trim, so a null field gives "" rather than an
                                    ' exception.
                                    doctorProfileInfo.departmentCode = (dpinfo.Rows(i).Item("dp_code") & "").Trim()
                                    doctorProfileInfo.departmentName = (dpinfo.Rows(i).Item("dpc_desc") & "").Trim()
                                    doctorProfileInfo.doctorCode = (dpinfo.Rows(i).Item("do_code") & "").Trim()
                                    doctorProfileInfo.doctorName = (dpinfo.Rows(i).Item("doc_name") & "").Trim()
                                    doctorProfileInfo.doctorShortName = (dpinfo.Rows(i).Item("doc_alias") & "").Trim()
                                    doctorProfileInfo.hospitalCode = (dpinfo.Rows(i).Item("hospitalCode") & "").Trim()
                                    doctorProfileInfo.hospitalName = (dpinfo.Rows(i).Item("hospitalName") & "").Trim()
                                    doctorProfileInfo.hospitalAddress = (dpinfo.Rows(i).Item("hospitalAddress") & "").Trim()
                                    doctorProfileInfo.hospitalIconUrl = (dpinfo.Rows(i).Item("MHC_IMAGEPATH") & "").Trim()
                                    doctorProfileInfo.primaryDescription = (dpinfo.Rows(i).Item("doc_qual") & "").Trim()
                                    ' Rating and review count are passed on as trimmed text, not
                                    ' parsed into numbers.
                                    doctorProfileInfo.rating = (dpinfo.Rows(i).Item("don_avgreview") & "").Trim()
                                    doctorProfileInfo.reviewCount = (dpinfo.Rows(i).Item("don_reviewtotcount") & "").Trim()
                                    ' Photo URLs are built only when a stored image name exists.
                                    ' The thumbnail and full URL get the same value: the
                                    ' getdoctorpath prefix followed by the stored file name.
                                    If Not IsDBNull(dpinfo.Rows(i).Item("doc_imagepath")) Then
                                        doctorProfileInfo.dpThumbUrl = getdoctorpath(imagepath, doctorProfileInfo.doctorCode) + (dpinfo.Rows(i).Item("doc_imagepath") & "").Trim()
                                        doctorProfileInfo.dpUrl = getdoctorpath(imagepath, doctorProfileInfo.doctorCode) + (dpinfo.Rows(i).Item("doc_imagepath") & "").Trim()
                                    Else
                                        doctorProfileInfo.dpThumbUrl = ""
                                        doctorProfileInfo.dpUrl = ""
                                    End If

                                    doctorProfileInfo.experienceDescription = (dpinfo.Rows(i).Item("DOC_LANGUAGES") & "").Trim()
                                    doctorProfileInfo.specializationDescription = (dpinfo.Rows(i).Item("spc_desc") & "").Trim()
                                    doctorProfileInfo.descriptionHtml = (dpinfo.Rows(i).Item("doc_profile") & "").Trim()
                                    doctorProfile.data = doctorProfileInfo
                                Next
                                ' On success errorinfo is cleared, so the response carries no
                                ' error block.
                                doctorProfile.errorinfo = Nothing
                            ElseIf (dpinfo.Rows.Count = 0) Then
                                doctorProfile.errorinfo.code = 102
                                doctorProfile.errorinfo.message = "No Details Found"
                                doctorProfile.message = ""
                                doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
                                doctorProfile.success = False
                                doctorProfile.data = Nothing
                            End If
                            ' The log entry is written only after authentication has passed. It
                            ' covers both the found and not-found outcomes.
                            Dim ldoUserInfo As New MobappTransactionLog
                            ldoUserInfo.APINAME = "GetDoctorProfile"
                            ldoUserInfo.DESCRIPTION = "/v1/doctor/profile"
                            ldoUserInfo.MH_CODE = doctorProfileRequest.hospitalCode
                            ldoUserInfo.DO_CODE = doctorProfileRequest.doctorCode
                            ' The headers are serialized as a JSON object of name to value. The
                            ' app-token and userToken values, matched case-insensitively, are
                            ' replaced with "***" so neither token is written to the log.
                            Dim headerData As String = JsonConvert.SerializeObject(values.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", values.Headers(k))))
                            ldoUserInfo.headerData = headerData
                            MobileapptransactioLog(ldoUserInfo)
                            Return doctorProfile
                        Else
                            ' The user id does not match the user token. This returns 101 and
                            ' writes no log entry.
                            doctorProfile.errorinfo.code = 101
                            doctorProfile.errorinfo.message = "Authentication Failed"
                            doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
                            doctorProfile.success = False
                            doctorProfile.data = Nothing

                        End If
                    Else
                        ' The user token was rejected.
                        doctorProfile.errorinfo.code = 101
                        doctorProfile.errorinfo.message = "Authentication Failed"
                        doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
                        doctorProfile.success = False
                        doctorProfile.data = Nothing
                    End If
                Else
                    ' The app token was rejected.
                    doctorProfile.errorinfo.code = 101
                    doctorProfile.errorinfo.message = "Authentication Failed"
                    doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
                    doctorProfile.success = False
                    doctorProfile.data = Nothing
                End If
            End If

            ' Reached only by the three authentication-failure branches, since both the success
            ' and no-details paths return earlier.
            Return doctorProfile
        Catch ex As Exception
            ' The log line combines the method name, the exception message, the raw request URL
            ' and the exception source.
            _genFun.AddToLogFile("method name : " + MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + _
                                 " exception path : " + HttpContext.Current.Request.RawUrl + _
                                 " exception source : " + ex.Source, Nothing, "", "")
            ' errorinfo is Nothing if the exception was raised after the success path cleared it,
            ' so a fresh one is taken from a new DoctorProfile.
            If doctorProfile.errorinfo Is Nothing Then doctorProfile.errorinfo = New DoctorProfile().errorinfo
            doctorProfile.errorinfo.code = 500
            doctorProfile.errorinfo.message = "Internal Server Error"
            doctorProfile.apiVersion = AssemblyInfo.GetVersionNumber()
            doctorProfile.success = False
            ' data is cleared so that no partly filled profile is returned alongside the error.
            doctorProfile.data = Nothing
            Return doctorProfile
        End Try
    End Function
End Class
End Namespace

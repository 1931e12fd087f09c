Imports System
Imports System.Linq
Imports System.Web
Imports System.Xml.Serialization
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Web.Configuration
Imports Newtonsoft.Json
Imports System.Data
Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Returns the stored OTP for the user named in the userid header, but only when the
        ''' app-token header equals one fixed literal and the hosting ASP.NET request has debugging
        ''' enabled. The error codes are 101 when the token is missing or not accepted, 102 when the
        ''' data layer yields no row, and 500 when any exception is thrown. On success errorinfo is
        ''' replaced by Nothing rather than left empty.
        ''' </summary>
        Public Function GetOtpTest() As OtpGet Implements IPatientAPI.GetOtpTest
            Dim oOtpGet As New OtpGet()
            Dim blnStatus As Boolean
            blnStatus = False
            Dim oAuthenticate As New HospitalData
            Dim dtUserAuth As New DataTable()
            Try
                ' Each header is read from the "httpRequest" message property. A header that is
                ' absent comes back as Nothing rather than an empty string.
                Dim AppToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim userName As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userid")
                Dim member As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("memberId")

                ' An absent app-token becomes "" so that the Trim calls below cannot throw. An
                ' absent memberId falls back to member "1". userName gets no default, so it
                ' reaches getuserotp as Nothing when the userid header is missing.
                If IsNothing(AppToken) Then : AppToken = "" : End If
                If IsNothing(member) Then : member = "1" : End If

                ' A token of only whitespace counts as absent: "   " trims to length 0 and the
                ' method returns code 101 at once.
                If AppToken.Trim.Length <= 0 Then
                    oOtpGet.errorinfo.code = 101
                    oOtpGet.errorinfo.message = "authentication failed"
                    oOtpGet.apiVersion = AssemblyInfo.GetVersionNumber()
                    oOtpGet.success = False
                    Return oOtpGet
                Else
                    If AppToken.Trim.Length >= 0 Then
                        ' All three conditions must hold. AndAlso stops before IsDebuggingEnabled
                        ' when HttpContext.Current is Nothing, so that case falls to the 101
                        ' branch instead of throwing. A correct token on a request with debugging
                        ' disabled is also answered with 101.
                        If AppToken = "APP_TOKEN_PLACEHOLDER" AndAlso HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.IsDebuggingEnabled Then
                            ' The result is keyed by user and member. Only the first returned row
                            ' is read below.
                            dtUserAuth = (New PortalUserBLL()).getuserotp(userName, member)
                            If Not IsNothing(dtUserAuth) Then
                                If dtUserAuth.Rows.Count > 0 Then
                                    oOtpGet.success = True
                                    oOtpGet.apiVersion = AssemblyInfo.GetVersionNumber()
                                    oOtpGet.message = ""
                                    ' CStr converts the ppc_otp column. A DBNull there throws, and
                                    ' the Catch block turns that into a 500 response.
                                    oOtpGet.Otp = CStr(dtUserAuth.Rows(0)("ppc_otp"))
                                    oOtpGet.errorinfo = Nothing
                                Else
                                    ' An empty table and a Nothing table give the same 102 "No
                                    ' user found" answer.
                                    oOtpGet.errorinfo.code = 102
                                    oOtpGet.errorinfo.message = "No user found"
                                    oOtpGet.message = Nothing
                                    oOtpGet.apiVersion = AssemblyInfo.GetVersionNumber()
                                    oOtpGet.success = False
                                End If
                            Else
                                oOtpGet.errorinfo.code = 102
                                oOtpGet.errorinfo.message = "No user found"
                                oOtpGet.message = Nothing
                                oOtpGet.apiVersion = AssemblyInfo.GetVersionNumber()
                                oOtpGet.success = False
                            End If
                            ' Both the found and not-found outcomes return here. The
                            ' rejected-token branch below instead falls through to the final
                            ' Return.
                            Return oOtpGet
                        Else
                            oOtpGet.errorinfo.code = 101
                            oOtpGet.errorinfo.message = "authentication failed"
                            oOtpGet.apiVersion = AssemblyInfo.GetVersionNumber()
                            oOtpGet.success = False
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The log line records the method name, the exception message, the request's raw
                ' URL and the exception source.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo may already have been set to Nothing on the success path. A fresh
                ' instance is borrowed from a new OtpGet so that the assignments below do not
                ' dereference Nothing.
                If oOtpGet.errorinfo Is Nothing Then oOtpGet.errorinfo = New OtpGet().errorinfo
                oOtpGet.errorinfo.code = 500
                oOtpGet.errorinfo.message = "internal server error"
                oOtpGet.apiVersion = AssemblyInfo.GetVersionNumber()
                oOtpGet.success = False
            End Try
            Return oOtpGet
        End Function

        ''' <summary>
        ''' Turns the text values of eight app settings into storage codes and saves them through
        ''' EditAppSettings only when every one of the eight is recognised. Any request whose
        ''' app-token matches the fixed literal is written to the transaction log, whatever the
        ''' outcome. Unlike GetOtpTest, there is no debugging-enabled condition here.
        ''' </summary>
        Public Function EditAppSetting(editAppResponse As EditAppResponse) As EditAppSet Implements IPatientAPI.EditAppSetting
            Dim oEditAppSet As New EditAppSet()
            Dim blnStatus As Boolean
            blnStatus = False
            Dim oAuthenticate As New HospitalData
            Dim dtEditAppSet As New DataTable()
            Dim Count As Integer = 0
            Dim otpMand As String = ""
            Dim markArrival As String = ""
            Dim CancelExit As String = ""
            Dim onlinePaymentIndicator As String = ""
            Dim MOTPMand As String = ""
            Dim SUPMRD As String = ""
            Try
                ' The request property is kept so its headers can be serialised into the
                ' transaction log after the update.
                Dim httpreq As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

                Dim AppToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                If IsNothing(AppToken) Then : AppToken = "" : End If
                ' A missing or whitespace-only app-token ends the call with 101 before any setting
                ' is read, and no transaction log is written.
                If AppToken.Trim.Length <= 0 Then
                    oEditAppSet.errorinfo.code = 101
                    oEditAppSet.errorinfo.message = "authentication failed"
                    oEditAppSet.apiVersion = AssemblyInfo.GetVersionNumber()
                    oEditAppSet.success = False
                    Return oEditAppSet
                Else
                    If AppToken.Trim.Length >= 0 Then
                        If AppToken = "APP_TOKEN_PLACEHOLDER" Then
                            ' loginType is not translated; "passAuth" and "phoneAuth" are stored
                            ' as given and only counted. Any other value leaves Count unchanged.
                            If editAppResponse.loginType = "passAuth" Then
                                editAppResponse.loginType = "passAuth"
                                Count += 1
                            ElseIf editAppResponse.loginType = "phoneAuth" Then
                                editAppResponse.loginType = "phoneAuth"
                                Count += 1
                            End If
                            ' The booking type is written back into the request object as a code,
                            ' "timeBased" to "T" and "tokenBased" to "Y". EditAppSettings
                            ' therefore receives the code, not the original word.
                            If editAppResponse.appointmentBookingType = "timeBased" Then
                                editAppResponse.appointmentBookingType = "T"
                                Count += 1
                            ElseIf editAppResponse.appointmentBookingType = "tokenBased" Then
                                editAppResponse.appointmentBookingType = "Y"
                                Count += 1
                            End If

                            ' These flags are compared as exact, case-sensitive strings. "True"
                            ' maps to "Y" and "False" to "N". A value such as "true" or "1"
                            ' matches neither, so the local stays "" and Count is not increased.
                            If editAppResponse.OTPMandatory = "True" Then
                                otpMand = "Y"
                                Count += 1
                            ElseIf editAppResponse.OTPMandatory = "False" Then
                                otpMand = "N"
                                Count += 1
                            End If
                            If editAppResponse.markArrivalAvailable = "True" Then
                                markArrival = "Y"
                                Count += 1
                            ElseIf editAppResponse.markArrivalAvailable = "False" Then
                                markArrival = "N"
                                Count += 1
                            End If
                            If editAppResponse.appointmentCancelAvailable = "True" Then
                                CancelExit = "Y"
                                Count += 1
                            ElseIf editAppResponse.appointmentCancelAvailable = "False" Then
                                CancelExit = "N"
                                Count += 1
                            End If

                            If editAppResponse.onlinePaymentRequired = "True" Then
                                onlinePaymentIndicator = "Y"
                                Count += 1
                            ElseIf editAppResponse.onlinePaymentRequired = "False" Then
                                onlinePaymentIndicator = "N"
                                Count += 1
                            End If

                            If editAppResponse.memberOTPMandatory = "True" Then
                                MOTPMand = "Y"
                                Count += 1
                            ElseIf editAppResponse.memberOTPMandatory = "False" Then
                                MOTPMand = "N"
                                Count += 1
                            End If

                            If editAppResponse.signupMRDMandatory = "True" Then
                                SUPMRD = "Y"
                                Count += 1
                            ElseIf editAppResponse.signupMRDMandatory = "False" Then
                                SUPMRD = "N"
                                Count += 1
                            End If
                            ' Each of the eight settings is one If/ElseIf pair, so it can add at
                            ' most 1, and Count reaches 8 only when all eight are valid. For
                            ' example, seven valid flags with loginType "otp" give Count 7, which
                            ' returns "Invalid request" and saves nothing. appointmentDateLimit is
                            ' passed through unchecked and is not counted.
                            If Count >= 8 Then
                                ' The argument order matters: member OTP comes before
                                ' appointmentDateLimit, and the signup MRD flag comes last.
                                blnStatus = (New PortalUserBLL()).EditAppSettings(editAppResponse.loginType, editAppResponse.appointmentBookingType, otpMand, markArrival, CancelExit, onlinePaymentIndicator, MOTPMand, editAppResponse.appointmentDateLimit, SUPMRD)
                                If blnStatus = True Then
                                    oEditAppSet.success = True
                                    oEditAppSet.apiVersion = AssemblyInfo.GetVersionNumber()
                                    oEditAppSet.message = ""
                                    oEditAppSet.errorinfo = Nothing
                                Else
                                    ' A False result from the data layer is reported as 102 "Not
                                    ' updated" rather than as an exception.
                                    oEditAppSet.errorinfo.code = 102
                                    oEditAppSet.errorinfo.message = "Not updated"
                                    oEditAppSet.message = Nothing
                                    oEditAppSet.apiVersion = AssemblyInfo.GetVersionNumber()
                                    oEditAppSet.success = False
                                End If
                            Else
                                ' An unrecognised setting reuses code 101, the same code as an
                                ' authentication failure, and only the message tells the two
                                ' apart.
                                oEditAppSet.errorinfo.code = 101
                                oEditAppSet.errorinfo.message = "Invalid request"
                                oEditAppSet.apiVersion = AssemblyInfo.GetVersionNumber()
                                oEditAppSet.success = False
                            End If

                            'REST API TRANSACTION LOG
                            Dim oMobAppTransactioLog As New MobappTransactionLog
                            ' This entry is written both after a save attempt and after the
                            ' Invalid request result.
                            oMobAppTransactioLog.APINAME = "EditAppSetting"
                            oMobAppTransactioLog.DESCRIPTION = "/v1/booking/editAppSettings"

                            ' Header keys are filtered case-insensitively so that app-token and
                            ' userToken never reach the log. The remaining headers become a
                            ' name-to-value dictionary that is serialised as JSON. Keys from a
                            ' header collection are distinct, so ToDictionary does not meet
                            ' duplicates.
                            Dim dictHeaders = httpreq.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k As String) k, Function(k) httpreq.Headers(k))
                            Dim sh = JsonConvert.SerializeObject(dictHeaders)
                            oMobAppTransactioLog.headerData = sh
                            MobileapptransactioLog(oMobAppTransactioLog)
                            Return oEditAppSet
                        Else
                            ' A non-empty token that does not match the literal gets 101 and falls
                            ' through to the final Return with nothing logged.
                            oEditAppSet.errorinfo.code = 101
                            oEditAppSet.errorinfo.message = "authentication failed"
                            oEditAppSet.apiVersion = AssemblyInfo.GetVersionNumber()
                            oEditAppSet.success = False
                        End If

                    End If
                End If
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' This is the same guard as in GetOtpTest: errorinfo is Nothing after a successful
                ' save, so an exception raised afterwards still gets an object to fill.
                If oEditAppSet.errorinfo Is Nothing Then oEditAppSet.errorinfo = New EditAppSet().errorinfo
                oEditAppSet.errorinfo.code = 500
                oEditAppSet.errorinfo.message = "internal server error"
                oEditAppSet.apiVersion = AssemblyInfo.GetVersionNumber()
                oEditAppSet.success = False
            End Try
            Return oEditAppSet
        End Function

    End Class
End Namespace

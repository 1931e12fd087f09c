Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports MCPG.CCA.Util
Imports System.Linq
Imports Razorpay.Api
Imports Razorpay

Imports System.Security.Cryptography
Imports System.Security

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Domain



Namespace PatientAPI

Partial Public Class PatientAPI
    Implements IPatientAPI


#Region "Get OTP"


    ''' <summary>
    ''' Sends a one-time code for one of three login types after checking the app-token header. It
    ''' generates an OTP, stores it for the matched user and hashes it into a signature. It then
    ''' sends the code by SMS, or also by email for passReset. Every reply carries apiVersion.
    ''' Success sets errorinfo to Nothing, and failure sets data to Nothing with a numeric code: 101
    ''' for authentication, 102 for an unknown user, 105 for a refused send and 500 for errors. A
    ''' loginType other than the three handled values returns the freshly created result untouched.
    ''' </summary>
    Function Getotp(ByVal getOtpType As GetOtpType) As OtpSend Implements IPatientAPI.Getotp
        Dim result As New OtpSend()
        Dim success As Boolean = Nothing
        Dim success_1 As Boolean = Nothing
        Dim dt_agent As New DataTable
        Dim dt_puser As New DataTable
        Dim msg As String = ""
        Dim url As String = ""
        Dim body As String = ""
        Dim pusun As String
        Try
            ' This property is kept only for the header log written at the end of the phoneAuth
            ' branch.
            Dim requestProperty As HttpRequestMessageProperty = CType(OperationContext.Current. _
                            IncomingMessageProperties(HttpRequestMessageProperty.Name),  _
                     HttpRequestMessageProperty)
            ' "httpRequest" is the value of HttpRequestMessageProperty.Name, so this reads the
            ' same property as requestProperty. A missing header comes back as Nothing, which the
            ' next check turns into "".
            Dim authToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            If IsNothing(authToken) Then
                authToken = ""
            End If
            ' A token of only spaces trims to length 0 and takes the same 101 reply as a missing
            ' one.
            If authToken.Trim().Length > 0 Then

                success = CType(New PortalUserBLL(), PortalUserBLL).VerifyAppToken(authToken, "AppToken")
                If success = True Then
                    ' Only phoneAuth writes a transaction log entry. The passAuth and passReset
                    ' branches return without logging.
                    If getOtpType.loginType = "phoneAuth" Then



                        ' Both mobNo and email are passed to the lookup even for phone login. The
                        ' first returned row supplies the user serial used for the OTP and
                        ' signature.
                        Dim usr1 As DataTable = New PortalUserBLL().GetUser(getOtpType.mobNo, getOtpType.email)

                        If Not IsNothing(usr1) AndAlso usr1.Rows.Count > 0 Then
                            ' The steps run in a fixed order: generate, store with SetOtpValue,
                            ' then read back. The SMS and the signature both use the stored
                            ' ppc_otp and ppd_otpgentime from the returned row, not the generated
                            ' value. An empty result table at any step throws on Rows(0) and ends
                            ' in the 500 reply.
                            dt_agent = New PortalUserBLL().GeneratingOtp()
                            Dim otp As String = dt_agent.Rows(0)("otp")
                            pusun = (usr1.Rows(0)("pun_slno") & "").Trim
                            dt_puser = New PortalUserBLL().SetOtpValue(otp, pusun, "")
                            Dim gen_Otp As String = dt_puser.Rows(0)("ppc_otp")
                            Dim today As String = dt_puser.Rows(0)("ppd_otpgentime")
                            ' The hash input is the fixed prefix, the user serial, the generation
                            ' time text and the stored OTP, joined with no separators. For serial
                            ' "42" and OTP "1234", it is the prefix, "42", the time text and
                            ' "1234" run together. A change to any part gives a different
                            ' signature.
                            Dim merge As String = "D4T4M4T3" & pusun & today & gen_Otp
                            Dim final_Sig As String = GetHash(merge)
                            Dim dt_OtpSendGetUrl As DataTable = New PortalUserBLL().GetOtpSendUrl()
                            ' A DBNull or blank format column turns into "" here, so the built-in
                            ' format is used instead.
                            Dim txtFormat = dt_OtpSendGetUrl.Rows(0)("MSC_OTPTEXTFORMAT").ToString.Trim
                            If txtFormat = "" Then
                                txtFormat = "Your code is %s"
                            End If
                            ' Every "%s" is replaced. With the default format and OTP "1234", the
                            ' SMS text is "Your code is 1234". A configured format with no "%s"
                            ' sends a message without the code.
                            Dim msg1 As String = txtFormat.Replace("%s", gen_Otp)
                            msg = msg1
                            ' The mobile number and message are URL-encoded before being appended,
                            ' so spaces in the text travel as "+". The AuthId value is fixed text
                            ' in the query string.
                            url = dt_OtpSendGetUrl.Rows(0)("msc_msgurl").ToString.Trim & "?AuthId=YOUR_SMS_AUTH_ID&Mobileno=" & HttpUtility.UrlEncode(getOtpType.mobNo) & "&Message=" & HttpUtility.UrlEncode(msg)
                            ' A False return gives code 500. Otherwise the reply text left in body
                            ' decides between success and code 105.
                            If _genFun.SendRequest(url, "", "GET", body, Nothing) Then
                                ' Only this exact gateway text counts as sent. Any other body,
                                ' even a small variation, is reported as a usage-limit refusal.
                                If body = "OTP Sent Successfully" Then
                                    result.success = True
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.message = "Verification code sent to your mobile number!"
                                    result.data.txtFormat = txtFormat
                                    ' The 300-second timeout is only reported to the client here.
                                    ' Nothing in this method enforces it.
                                    result.data.timeOutSec = 300
                                    result.data.otpSignature = final_Sig
                                    ' Each pass overwrites userId, so the last row's serial is
                                    ' returned, while the OTP and signature were tied to row 0.
                                    ' The two agree only when the lookup returns a single row.
                                    For i As Integer = 0 To usr1.Rows.Count - 1
                                        result.data.userId = (usr1.Rows(i)("pun_slno") & "").Trim
                                    Next
                                    ' errorinfo is cleared only after a confirmed send. This is
                                    ' why the Catch block rebuilds it before writing code 500.
                                    result.errorinfo = Nothing
                                Else
                                    result.success = False
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.message = ""
                                    result.data = Nothing
                                    result.errorinfo.code = 105
                                    result.errorinfo.message = "Usage limit exceeded. Try again later."
                                End If
                            Else
                                result.success = False
                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                result.message = ""
                                result.data = Nothing
                                result.errorinfo.code = 500
                                result.errorinfo.message = "Internal Server Error"
                            End If
                        Else
                            ' url is still "" on this path because it is set only after a user is
                            ' found, so the message below comes back empty.
                            result.errorinfo.code = 102
                            result.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                            result.message = url
                            result.apiVersion = AssemblyInfo.GetVersionNumber
                            result.success = False
                            result.data = Nothing
                        End If
                        Dim mobapptransaction As New MobappTransactionLog
                        mobapptransaction.APINAME = "Getotp"
                        mobapptransaction.DESCRIPTION = "/v1/auth/get_otp"
                        ' Headers named app-token or userToken, in any letter case, are left out
                        ' of the log entirely. Every other header is logged with the value as
                        ' sent.
                        Dim headerJSON As String = JsonConvert.SerializeObject(requestProperty.Headers.AllKeys.Where(Function(key) Not String.Equals(key, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(key) key, Function(key) requestProperty.Headers(key)))
                        mobapptransaction.headerData = headerJSON
                        MobileapptransactioLog(mobapptransaction)


                    ElseIf getOtpType.loginType = "passAuth" Then

                        ' Here the user must match both the mobile number and the supplied userId.
                        ' The remaining steps mirror phoneAuth, but the reply for no match is
                        ' "Invalid Request" rather than the sign-up prompt.
                        Dim Totp As DataTable = New PortalUserBLL().GetUserWithMobAndUserId(getOtpType.mobNo, getOtpType.userId)

                        If Not IsNothing(Totp) AndAlso Totp.Rows.Count > 0 Then
                            dt_agent = New PortalUserBLL().GeneratingOtp()
                            Dim otp As String = dt_agent.Rows(0)("otp")
                            pusun = (Totp.Rows(0)("pun_slno") & "").Trim
                            dt_puser = New PortalUserBLL().SetOtpValue(otp, pusun, "")
                            Dim gen_Otp As String = dt_puser.Rows(0)("ppc_otp")
                            Dim today As String = dt_puser.Rows(0)("ppd_otpgentime")
                            Dim merge As String = "D4T4M4T3" & pusun & today & gen_Otp
                            Dim final_Sig As String = GetHash(merge)
                            Dim dt_OtpSendGetUrl As DataTable = New PortalUserBLL().GetOtpSendUrl()
                            Dim txtFormat = dt_OtpSendGetUrl.Rows(0)("MSC_OTPTEXTFORMAT").ToString.Trim
                            If txtFormat = "" Then
                                txtFormat = "Your code is %s"
                            End If
                            Dim msg1 As String = txtFormat.Replace("%s", gen_Otp)
                            msg = msg1
                            url = dt_OtpSendGetUrl.Rows(0)("msc_msgurl").ToString.Trim & "?AuthId=YOUR_SMS_AUTH_ID&Mobileno=" & HttpUtility.UrlEncode(getOtpType.mobNo) & "&Message=" & HttpUtility.UrlEncode(msg)
                            If _genFun.SendRequest(url, "", "GET", body, Nothing) Then
                                If body = "OTP Sent Successfully" Then
                                    result.success = True
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.message = "Verification code sent to your mobile number!"
                                    result.data.txtFormat = txtFormat
                                    result.data.timeOutSec = 300
                                    result.data.otpSignature = final_Sig
                                    For i As Integer = 0 To Totp.Rows.Count - 1
                                        result.data.userId = (Totp.Rows(i)("pun_slno") & "").Trim
                                    Next
                                    result.errorinfo = Nothing
                                Else
                                    result.success = False
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.message = ""
                                    result.data = Nothing
                                    result.errorinfo.code = 105
                                    result.errorinfo.message = "Usage limit exceeded. Try again later."
                                End If
                            Else
                                result.success = False
                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                result.message = ""
                                result.data = Nothing
                                result.errorinfo.code = 500
                                result.errorinfo.message = "Internal Server Error"
                            End If


                        Else
                            result.errorinfo.code = 102
                            result.errorinfo.message = "Invalid Request"
                            result.message = url
                            result.apiVersion = AssemblyInfo.GetVersionNumber
                            result.success = False
                            result.data = Nothing
                        End If

                    ElseIf getOtpType.loginType = "passReset" Then

                        ' Only a missing mobNo skips the SMS path. An empty string still runs the
                        ' lookup and may reach the gateway.
                        If getOtpType.mobNo IsNot Nothing Then
                            Dim usr2 As DataTable = New PortalUserBLL().GetUser(getOtpType.mobNo, getOtpType.email)

                            If Not IsNothing(usr2) AndAlso usr2.Rows.Count > 0 Then
                                dt_agent = New PortalUserBLL().GeneratingOtp()
                                Dim otp As String = dt_agent.Rows(0)("otp")
                                pusun = (usr2.Rows(0)("pun_slno") & "").Trim
                                dt_puser = New PortalUserBLL().SetOtpValue(otp, pusun, "")
                                Dim gen_Otp As String = dt_puser.Rows(0)("ppc_otp")
                                Dim today As String = dt_puser.Rows(0)("ppd_otpgentime")
                                Dim merge As String = "D4T4M4T3" & pusun & today & gen_Otp
                                Dim final_Sig As String = GetHash(merge)
                                Dim dt_OtpSendGetUrl As DataTable = New PortalUserBLL().GetOtpSendUrl()
                                Dim txtFormat = dt_OtpSendGetUrl.Rows(0)("MSC_OTPTEXTFORMAT").ToString.Trim
                                If txtFormat = "" Then
                                    txtFormat = "Your code is %s"
                                End If
                                Dim msg1 As String = txtFormat.Replace("%s", gen_Otp)
                                msg = msg1
                                url = dt_OtpSendGetUrl.Rows(0)("msc_msgurl").ToString.Trim & "?AuthId=YOUR_SMS_AUTH_ID&Mobileno=" & HttpUtility.UrlEncode(getOtpType.mobNo) & "&Message=" & HttpUtility.UrlEncode(msg)
                                If _genFun.SendRequest(url, "", "GET", body, Nothing) Then
                                    If body = "OTP Sent Successfully" Then
                                        result.success = True
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = "Verification code sent to your mobile number!"
                                        result.data.txtFormat = txtFormat
                                        result.data.timeOutSec = 300
                                        result.data.otpSignature = final_Sig
                                        For i As Integer = 0 To usr2.Rows.Count - 1
                                            result.data.userId = (usr2.Rows(i)("pun_slno") & "").Trim
                                        Next
                                        result.errorinfo = Nothing
                                    Else
                                        result.success = False
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = ""
                                        result.data = Nothing
                                        result.errorinfo.code = 105
                                        result.errorinfo.message = "Usage limit exceeded. Try again later."
                                    End If
                                Else
                                    result.success = False
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.message = ""
                                    result.data = Nothing
                                    result.errorinfo.code = 500
                                    result.errorinfo.message = "Internal Server Error"
                                End If
                            Else
                                result.errorinfo.code = 102
                                result.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                result.message = url
                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                result.success = False
                                result.data = Nothing
                            End If
                        End If


                        ' When email is also present, a new result replaces whatever the SMS block
                        ' produced. The reply then describes only the email attempt, even if a
                        ' code was already texted and stored above. The email block also generates
                        ' and stores a fresh OTP.
                        If getOtpType.email IsNot Nothing Then
                            result = New OtpSend()
                            ' Two lookups must both return rows. The first, by mobile number and
                            ' email, supplies the serial and the stored address. The second, by
                            ' email alone, decides between sending and the "verify using mobile
                            ' number" reply.
                            Dim usr4 As DataTable = New PortalUserBLL().GetUser(getOtpType.mobNo, getOtpType.email)

                            If Not IsNothing(usr4) AndAlso usr4.Rows.Count > 0 Then
                                Dim usr2 As DataTable = New PortalUserBLL().GetUserEmail(getOtpType.email)
                                If Not IsNothing(usr2) AndAlso usr2.Rows.Count > 0 Then
                                    dt_agent = New PortalUserBLL().GeneratingOtp()
                                    Dim otp As String = dt_agent.Rows(0)("otp")
                                    pusun = (usr4.Rows(0)("pun_slno") & "").Trim
                                    ' The mail goes to the email stored on the user row, not to
                                    ' the address in the request.
                                    Dim useremail As String = (usr4.Rows(0)("puc_email") & "").Trim
                                    dt_puser = New PortalUserBLL().SetOtpValue(otp, pusun, "")
                                    Dim gen_Otp As String = dt_puser.Rows(0)("ppc_otp")
                                    Dim today As String = dt_puser.Rows(0)("ppd_otpgentime")
                                    Dim merge As String = "D4T4M4T3" & pusun & today & gen_Otp
                                    Dim final_Sig As String = GetHash(merge)
                                    '--------------------------------------otp through email------------------------------
                                    Dim dt_OtpSendGetUrl As DataTable = New PortalUserBLL().GetOtpSendUrl()
                                    Dim txtFormat = dt_OtpSendGetUrl.Rows(0)("MSC_OTPTEXTFORMAT").ToString.Trim
                                    If txtFormat = "" Then
                                        txtFormat = "Your code is %s"
                                    End If
                                    Dim msg1 As String = txtFormat.Replace("%s", gen_Otp)
                                    msg = msg1
                                    ' A False return from SendMail is reported with the same code
                                    ' 105 and usage-limit text as a refused SMS.
                                    success_1 = _genFun.SendMail(useremail, "Verification code", msg, "", "")
                                    If success_1 = True Then
                                        result.success = True
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = "Verification code sent to your email!"
                                        ' Unlike the SMS paths, userId is taken straight from the
                                        ' first row's serial, so it always matches the signature.
                                        result.data.userId = pusun
                                        result.data.txtFormat = txtFormat
                                        result.data.timeOutSec = 300
                                        result.data.otpSignature = final_Sig
                                        result.errorinfo = Nothing
                                    Else
                                        result.success = False
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = ""
                                        result.data = Nothing
                                        result.errorinfo.code = 105
                                        result.errorinfo.message = "Usage limit exceeded. Try again later."
                                    End If
                                    '-------------------------------------------------------------------------------------------------

                                Else
                                    result.errorinfo.code = 102
                                    result.errorinfo.message = "Please verify your account using mobile number "
                                    result.message = ""
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.success = False
                                    result.data = Nothing
                                End If
                            Else
                                result.errorinfo.code = 102
                                result.errorinfo.message = "Email id does not exist. Please sign up before you can sign in"
                                result.message = ""
                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                result.success = False
                                result.data = Nothing
                            End If
                        End If

                    End If
                Else
                    ' This is reached when the token is present but VerifyAppToken rejects it. The
                    ' reply is identical to the blank-token case below, so a client cannot tell
                    ' which check failed.
                    result.errorinfo.code = 101
                    result.errorinfo.message = "Authentication Failed"
                    result.apiVersion = AssemblyInfo.GetVersionNumber
                    result.success = False
                    result.data = Nothing
                End If


            Else
                result.errorinfo.code = 101
                result.errorinfo.message = "Authentication Failed"
                result.apiVersion = AssemblyInfo.GetVersionNumber
                result.success = False
                result.data = Nothing
            End If
            ' Authentication failures and the passAuth and passReset outcomes return here without
            ' writing any transaction log entry.
            Return result
        Catch ex As Exception
            ' The log line records the method name, message, request URL and exception source, but
            ' not the stack trace.
            _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            ' errorinfo may be Nothing if the exception came after a confirmed send, for example
            ' while writing the phoneAuth header log. A fresh OtpSend supplies a new errorinfo
            ' object so the code can be set. In that case the client gets 500 even though the code
            ' was delivered.
            If result.errorinfo Is Nothing Then result.errorinfo = New OtpSend().errorinfo
            result.errorinfo.code = 500
            result.errorinfo.message = "Internal Server Error"
            result.apiVersion = AssemblyInfo.GetVersionNumber
            result.success = False
            ' Clearing data here drops any signature or userId already filled in, so a 500 reply
            ' never carries OTP details.
            result.data = Nothing
            Return result
        End Try


    End Function
#End Region

End Class
End Namespace

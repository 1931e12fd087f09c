Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Services
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI
    ''' <summary>
    ''' Handles the request for a member OTP. It checks the app-token, userToken and UserId headers
    ''' in turn, then uses which request fields are filled to pick one of three actions.
    ''' update_mobile and update_email need exactly three of mobNo, actionType, memberId and email
    ''' to be filled, while add_member needs nine separate field tests to pass. Each accepted path
    ''' has the data layer generate and store an OTP, hashes a salted string of request fields plus
    ''' the stored OTP into a signature, and sends the code by SMS over an HTTP GET or by email.
    ''' Results come back in GetOtpMemberResponse as a success flag, an error code and message, and
    ''' the API version, and exceptions are logged and turned into code 500.
    ''' </summary>
    Public Function GetotpMember(getOtpType As GetOtpType) As GetOtpMemberResponse Implements IPatientAPI.GetotpMember
        Dim dResponse As New GetOtpMemberResponse
        Dim isExist As Boolean = Nothing
        Dim isAlreadyExist As Boolean = Nothing
        Dim CnT As New DataTable
        Dim Ct As New DataTable
        Dim resptt As String = ""
        Dim i As Integer = 0
        Try
            ' The same httpRequest message property is read here and again for each header below.
            ' If it is absent, reading Headers throws, and the catch block answers with 500.
            Dim request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), Channels.HttpRequestMessageProperty)
            ' A header lookup returns Nothing when the header is absent. Only appToken is changed
            ' to an empty string, so userId and userToken can reach the data-layer calls as
            ' Nothing.
            Dim appToken = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers.Item("app-token")
            Dim userId = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers.Item("UserId")
            Dim userToken = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers.Item("userToken")
            If IsNothing(appToken) Then
                appToken = ""
            End If
            ' A missing or whitespace-only app token fails fast with code 101 before any database
            ' call. Unlike the later 101 replies, this one leaves data as it was constructed.
            If (appToken.Trim.Length() <= 0) Then
                dResponse.errorinfo.code = 101
                dResponse.errorinfo.message = "Authentication Failed"
                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                dResponse.success = False
                Return dResponse
            End If
            ' Always true here, because blank tokens have already returned. The three checks below
            ' run in order, and each failure returns its own 101 reply.
            If (appToken.Trim.Length() > 0) Then
                ' The app token and the user token are checked with the same method and differ
                ' only in the second argument. The user-id check then needs at least one row that
                ' matches userId together with userToken.
                isExist = (New PortalUserBLL).VerifyAppToken(appToken, "AppToken")
                If (isExist) Then
                    Dim istokenExist As Boolean = (New PortalUserBLL).VerifyAppToken(userToken, "UserToken")
                    If (istokenExist) Then
                        Dim dtCheckUserIdExist As DataTable = (New PortalUserBLL).VerifyUserId(userId, userToken)
                        If (dtCheckUserIdExist.Rows.Count > 0) Then
                            ' First field count. Each of mobNo, actionType, memberId and email
                            ' adds one when it is non-blank after trimming; Nothing or whitespace
                            ' adds nothing.
                            If getOtpType.mobNo Is Nothing Then
                            ElseIf getOtpType.mobNo.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.actionType Is Nothing Then
                            ElseIf getOtpType.actionType.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.memberId Is Nothing Then
                            ElseIf getOtpType.memberId.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.email Is Nothing Then
                            ElseIf getOtpType.email.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            ' Exactly three filled fields are needed, not at least three, so a
                            ' request with all four filled skips this block. Example:
                            ' update_mobile with mobNo, actionType and memberId counts 3; adding
                            ' email makes it 4.
                            If (i = 3) Then
                                Dim Mtl As New MobappTransactionLog
                                Mtl.APINAME = "GetotpMember"
                                Mtl.DESCRIPTION = "/v1/user/get_otp_member"
                                ' Logs a JSON object of every request header. The values of
                                ' app-token and userToken, matched ignoring case, are replaced by
                                ' ***, and UserId and all other headers are logged as sent.
                                Dim headerdata As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(k.Equals("app-token", StringComparison.OrdinalIgnoreCase) OrElse k.Equals("userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers.Item(k))))
                                Mtl.headerData = headerdata
                                ' Logging happens as soon as the count passes and before
                                ' actionType is examined, so three-field requests with any
                                ' actionType are logged.
                                MobileapptransactioLog(Mtl)
                                ' A three-field request whose actionType is neither update_mobile
                                ' nor update_email matches no branch here. It sets no error and
                                ' continues to the second count below.
                                If getOtpType.actionType = "update_mobile" Then
                                    ' True lets the OTP go out; False is reported as code 103,
                                    ' mobile number already exists. All four request fields and
                                    ' the header UserId are passed to the check.
                                    Dim checkMobOrEmailAlreadyExist As Boolean = (New PortalUserBLL).[GetOtpMember](getOtpType.mobNo, getOtpType.email, getOtpType.memberId, userId)
                                    If (checkMobOrEmailAlreadyExist) Then
                                        ' GeneratingOtp supplies a candidate code in column otp.
                                        ' SetOtpValue stores it against the user and member and
                                        ' returns a row, and the returned ppc_otp and
                                        ' ppd_otpgentime, not the candidate, are what get sent and
                                        ' signed. Row 0 is read without a count check, so an empty
                                        ' table ends in the catch block.
                                        CnT = (New PortalUserBLL).GeneratingOtp()
                                        Dim otp As String = CnT.Rows(0).Item("otp")
                                        Ct = (New PortalUserBLL).SetOtpValue(otp, userId, getOtpType.memberId)
                                        Dim OtpValue As String = Ct.Rows(0).Item("ppc_otp")
                                        Dim otpgentime As String = Ct.Rows(0).Item("ppd_otpgentime")
                                        ' The signature input is a fixed prefix followed by
                                        ' userId, generation time, OTP, memberId, actionType and
                                        ' mobNo, joined with no separators. The GetHash result is
                                        ' returned as otpSignature, so reordering or adding a
                                        ' field changes the signatures issued.
                                        Dim txtFor As String = "OTP_SIGNATURE_SALT" + userId + otpgentime + OtpValue + getOtpType.memberId + getOtpType.actionType + getOtpType.mobNo
                                        Dim txtFro As String = GetHash(txtFor)
                                        Dim gtlnk As DataTable = (New PortalUserBLL).GetOtpSendUrl()
                                        ' Only row 0 of the settings table is used. A blank
                                        ' MSC_OTPTEXTFORMAT falls back to a default that holds one
                                        ' %s placeholder.
                                        Dim txtFormat As String = gtlnk.Rows(0).Item("MSC_OTPTEXTFORMAT").ToString().Trim
                                        If txtFormat = "" Then
                                            txtFormat = "Your code is %s"
                                        End If
                                        ' Every %s in the format is replaced by the OTP, and a
                                        ' format without %s sends no code. Example: format Code %s
                                        ' with OTP 4821 gives Code 4821.
                                        Dim Responseformat As String = txtFormat.Replace("%s", OtpValue)

                                        ' The gateway address comes from msc_msgurl. The mobile
                                        ' number and the message are URL-encoded so that spaces
                                        ' and symbols in the text survive the query string.
                                        Dim url As String = gtlnk.Rows(0).Item("msc_msgurl").ToString().Trim + "?AuthId=YOUR_SMS_AUTH_ID&Mobileno=" + HttpUtility.UrlEncode(getOtpType.mobNo) + "&Message=" + HttpUtility.UrlEncode(Responseformat)

                                        ' SendRequest returns whether the request went through and
                                        ' fills resptt with the gateway reply. A False result is
                                        ' reported as 500.
                                        If _genFun.SendRequest(url, "", "GET", resptt, Nothing) Then
                                            ' Success needs the reply to match this text exactly,
                                            ' case and spacing included. Any other reply, even
                                            ' from a reachable gateway, is reported as code 105.
                                            If (resptt = "OTP Sent Successfully") Then
                                                dResponse.success = True
                                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                dResponse.message = ""
                                                dResponse.data.txtFormat = txtFormat
                                                ' The 300-second lifetime is only reported to the
                                                ' client; nothing in this method enforces it.
                                                dResponse.data.timeOutSec = 300
                                                dResponse.data.otpSignature = txtFro
                                                ' errorinfo is cleared on success, which is why the
                                                ' catch block recreates it before writing to it.
                                                dResponse.errorinfo = Nothing
                                            Else
                                                dResponse.success = False
                                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                dResponse.message = ""
                                                dResponse.data = Nothing
                                                dResponse.errorinfo.code = 105
                                                dResponse.errorinfo.message = "Usage limit exceeded. Try again later."
                                            End If
                                        Else
                                            dResponse.success = False
                                            dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            dResponse.message = ""
                                            dResponse.data = Nothing
                                            dResponse.errorinfo.code = 500
                                            dResponse.errorinfo.message = "Internal Server Error"
                                        End If
                                    Else
                                        ' Code 103 is shared by the mobile and email conflicts;
                                        ' only the message tells them apart.
                                        dResponse.errorinfo.code = 103
                                        dResponse.errorinfo.message = "Mobile Number already exists!"
                                        dResponse.message = ""
                                        dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        dResponse.success = False
                                        dResponse.data = Nothing
                                    End If
                                    ' Every outcome of update_mobile returns here, so the second
                                    ' field count never runs for it.
                                    Return dResponse
                                ElseIf getOtpType.actionType = "update_email" Then
                                    ' Same availability check as update_mobile. Here a False
                                    ' result is reported as the email belonging to another member.
                                    Dim checkMobOrEmailAlreadyExist As Boolean = (New PortalUserBLL).[GetOtpMember](getOtpType.mobNo, getOtpType.email, getOtpType.memberId, userId)
                                    If (checkMobOrEmailAlreadyExist) Then
                                        CnT = (New PortalUserBLL).GeneratingOtp()
                                        Dim otp As String = CnT.Rows(0).Item("otp")
                                        Ct = (New PortalUserBLL).SetOtpValue(otp, userId, getOtpType.memberId)
                                        Dim OtpValue As String = Ct.Rows(0).Item("ppc_otp")
                                        Dim otpgentime As String = Ct.Rows(0).Item("ppd_otpgentime")
                                        ' Same layout as the update_mobile signature, but ending
                                        ' in email instead of mobNo, so the two actions sign the
                                        ' same OTP differently.
                                        Dim txtFor As String = "OTP_SIGNATURE_SALT" + userId + otpgentime + OtpValue + getOtpType.memberId + getOtpType.actionType + getOtpType.email
                                        Dim txtFro As String = GetHash(txtFor)
                                        Dim gtlnk As DataTable = (New PortalUserBLL).GetOtpSendUrl()
                                        Dim txtFormat As String = gtlnk.Rows(0).Item("MSC_OTPTEXTFORMAT").ToString().Trim
                                        If txtFormat = "" Then
                                            txtFormat = "Your code is %s"
                                        End If
                                        ' The email body is this same formatted text, sent with
                                        ' the subject Verification Code.
                                        Dim Responseformat As String = txtFormat.Replace("%s", OtpValue)
                                        'sending OTP Through email
                                        Dim status As Boolean = _genFun.SendMail(getOtpType.email, "Verification Code", Responseformat, "", "")
                                        ' Only SendMail's Boolean decides the outcome; there is no
                                        ' reply text to compare, as there is for SMS. A False
                                        ' result reuses the 105 code that the SMS path gives for
                                        ' an unexpected gateway reply.
                                        If status Then
                                            dResponse.success = True
                                            dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            ' Unlike the SMS paths, email success sets a non-empty
                                            ' message.
                                            dResponse.message = "Verification code sent to your email!"
                                            dResponse.data.txtFormat = txtFormat
                                            dResponse.data.timeOutSec = 300
                                            dResponse.data.otpSignature = txtFro
                                            dResponse.errorinfo = Nothing
                                        Else
                                            dResponse.success = False
                                            dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            dResponse.message = ""
                                            dResponse.data = Nothing
                                            dResponse.errorinfo.code = 105
                                            dResponse.errorinfo.message = "Usage limit exceeded. Try again later."
                                            Return dResponse
                                        End If
                                    Else
                                        dResponse.errorinfo.code = 103
                                        dResponse.errorinfo.message = "Email already exists with another Member!"
                                        dResponse.message = ""
                                        dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        dResponse.success = False
                                        dResponse.data = Nothing
                                        Return dResponse
                                    End If
                                    Return dResponse
                                End If
                            Else
                                ' No return here. Control goes on to the add_member count with
                                ' code 102 already set, and later branches may overwrite it or
                                ' leave it in place.
                                dResponse.errorinfo.code = 102
                                dResponse.errorinfo.message = "Invalid Request"
                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                dResponse.success = False
                                dResponse.data = Nothing
                            End If
                            ' The counter restarts for the second check, where all nine tests must
                            ' pass.
                            i = 0
                            If getOtpType.actionType Is Nothing Then
                            ElseIf getOtpType.actionType.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.email Is Nothing Then
                            ElseIf getOtpType.email.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            ' dateOfBirth counts whenever it is not Nothing; it is neither trimmed
                            ' nor checked for length.
                            If getOtpType.dateOfBirth Is Nothing Then
                            Else
                                i += 1
                            End If
                            If getOtpType.mobNo Is Nothing Then
                            ElseIf getOtpType.mobNo.Trim.Length() = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.saCode Is Nothing Then
                            ElseIf getOtpType.saCode.Trim.Length = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.name Is Nothing Then
                            ElseIf getOtpType.name.Trim.Length = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            ' pinCode is the only test that Nothing passes. A value passes when it
                            ' trims to six characters or fewer, including empty. Example: 560001
                            ' passes, but 5600011 fails and caps i at 8.
                            If getOtpType.pinCode Is Nothing Then
                                i += 1
                            Else
                                If getOtpType.pinCode.Trim.Length > 6 Then
                                Else
                                    i += 1
                                End If
                            End If
                            If getOtpType.address1 Is Nothing Then
                            ElseIf getOtpType.address1.Trim.Length = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            If getOtpType.gender Is Nothing Then
                            ElseIf getOtpType.gender.Trim.Length = 0 Then
                                i = i
                            Else
                                i += 1
                            End If
                            ' Example: actionType, email, dateOfBirth, mobNo, saCode, name,
                            ' address1 and gender all filled, plus a missing or short pinCode,
                            ' give 9. memberId and MRDNumber are not counted.
                            If (i = 9) Then
                                ' If the count is nine but the actionType is different, no branch
                                ' runs and the reply is returned at the end as it stands.
                                If getOtpType.actionType = "add_member" Then
                                    ' An MRD number that is non-blank and not ten characters long
                                    ' after trimming is passed through PatientNoConvert and
                                    ' replaced by the result as a string. Blank and ten-character
                                    ' values are kept as sent.
                                    If getOtpType.MRDNumber IsNot Nothing AndAlso (getOtpType.MRDNumber.Trim.Length() <> 10 And getOtpType.MRDNumber.Trim.Length() > 0) Then
                                        Dim NewPatNo = (New PortalUserBLL).PatientNoConvert(getOtpType.MRDNumber)
                                        getOtpType.MRDNumber = NewPatNo + ""
                                    End If
                                    ' The result is handled by its runtime type and value. A
                                    ' Boolean skips all handling, an empty string is an invalid
                                    ' request, 1 to 4 name a conflict or mismatch, 0 sends the
                                    ' OTP, and any other string sets nothing.
                                    Dim checkMobOrEmailAlreadyExist = (New PortalUserBLL).CheckMemeberExists(userId, getOtpType.mobNo, getOtpType.email, getOtpType.dateOfBirth, getOtpType.MRDNumber)
                                    ' A Boolean result sets no field and falls through to the
                                    ' final return.
                                    If TypeOf (checkMobOrEmailAlreadyExist) Is Boolean Then
                                    Else
                                        If checkMobOrEmailAlreadyExist.ToString().Length > 0 Then
                                            ' Each conflict or mismatch code returns 102 with its
                                            ' own message, before any OTP is generated or stored.
                                            If checkMobOrEmailAlreadyExist = "1" Then
                                                dResponse.errorinfo.message = "Email Id Exists."
                                                dResponse.errorinfo.code = 102
                                                dResponse.message = Nothing
                                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                dResponse.success = False
                                                dResponse.data = Nothing
                                                Return dResponse
                                            ElseIf checkMobOrEmailAlreadyExist = "2" Then
                                                dResponse.errorinfo.message = "Mobile Number Exists."
                                                dResponse.errorinfo.code = 102
                                                dResponse.message = Nothing
                                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                dResponse.success = False
                                                dResponse.data = Nothing
                                                Return dResponse
                                            ElseIf checkMobOrEmailAlreadyExist = "3" Then
                                                dResponse.errorinfo.message = "Patient number mismatches with DateOfBirth."
                                                dResponse.errorinfo.code = 102
                                                dResponse.message = Nothing
                                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                dResponse.success = False
                                                dResponse.data = Nothing
                                                Return dResponse
                                            ElseIf checkMobOrEmailAlreadyExist = "4" Then
                                                dResponse.errorinfo.message = "Patient number mismatches with Mobile Number."
                                                dResponse.errorinfo.code = 102
                                                dResponse.message = Nothing
                                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                dResponse.success = False
                                                dResponse.data = Nothing
                                                Return dResponse
                                            ElseIf checkMobOrEmailAlreadyExist = "0" Then
                                                CnT = (New PortalUserBLL).GeneratingOtp()
                                                Dim otp As String = CnT.Rows(0).Item("otp")
                                                ' The literal "1" stands where the update actions
                                                ' pass memberId, both when storing the OTP here and
                                                ' in the signature below.
                                                Ct = (New PortalUserBLL).SetOtpValue(otp, userId, "1")
                                                Dim OtpValue As String = Ct.Rows(0).Item("ppc_otp")
                                                Dim otpgentime As String = Ct.Rows(0).Item("ppd_otpgentime")
                                                Dim txtFor As String
                                                ' Joined without separators after the prefix:
                                                ' userId, time, OTP, 1, actionType, mobNo, email and
                                                ' dateOfBirth. MRDNumber is appended only when
                                                ' non-blank, so Nothing and blank produce the same
                                                ' string.
                                                If getOtpType.MRDNumber Is Nothing Then
                                                    txtFor = "OTP_SIGNATURE_SALT" + userId + otpgentime + OtpValue + "1" + getOtpType.actionType + getOtpType.mobNo + getOtpType.email + getOtpType.dateOfBirth
                                                Else
                                                    If getOtpType.MRDNumber.Trim.Length = 0 Then
                                                        txtFor = "OTP_SIGNATURE_SALT" + userId + otpgentime + OtpValue + "1" + getOtpType.actionType + getOtpType.mobNo + getOtpType.email + getOtpType.dateOfBirth
                                                    Else
                                                        txtFor = "OTP_SIGNATURE_SALT" + userId + otpgentime + OtpValue + "1" + getOtpType.actionType + getOtpType.mobNo + getOtpType.email + getOtpType.dateOfBirth + "" + getOtpType.MRDNumber
                                                    End If
                                                End If
                                                Dim txtFro As String = GetHash(txtFor)
                                                Dim gtlnk As DataTable = (New PortalUserBLL).GetOtpSendUrl()
                                                Dim txtFormat As String = gtlnk.Rows(0).Item("MSC_OTPTEXTFORMAT").ToString().Trim
                                                If txtFormat = "" Then
                                                    txtFormat = "Your code is %s"
                                                End If
                                                Dim Responseformat As String = txtFormat.Replace("%s", OtpValue)

                                                ' In this branch the OTP always goes by SMS to
                                                ' mobNo, even though this action also requires an
                                                ' email.
                                                Dim url As String = gtlnk.Rows(0).Item("msc_msgurl").ToString().Trim + "?AuthId=YOUR_SMS_AUTH_ID&Mobileno=" + HttpUtility.UrlEncode(getOtpType.mobNo) + "&Message=" + HttpUtility.UrlEncode(Responseformat)

                                                ' Same gateway handling as update_mobile, but a 105
                                                ' reply returns at once, while success and the 500
                                                ' case fall through to the final return.
                                                If _genFun.SendRequest(url, "", "GET", resptt, Nothing) Then
                                                    If (resptt = "OTP Sent Successfully") Then
                                                        dResponse.success = True
                                                        dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        dResponse.message = ""
                                                        dResponse.data.txtFormat = txtFormat
                                                        dResponse.data.timeOutSec = 300
                                                        dResponse.data.otpSignature = txtFro
                                                        dResponse.errorinfo = Nothing
                                                    Else
                                                        dResponse.success = False
                                                        dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        dResponse.message = ""
                                                        dResponse.data = Nothing
                                                        dResponse.errorinfo.code = 105
                                                        dResponse.errorinfo.message = "Usage limit exceeded. Try again later."
                                                        Return dResponse
                                                    End If
                                                Else
                                                    dResponse.success = False
                                                    dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    dResponse.message = ""
                                                    dResponse.data = Nothing
                                                    dResponse.errorinfo.code = 500
                                                    dResponse.errorinfo.message = "Internal Server Error"
                                                End If
                                            End If
                                        Else
                                            ' An empty result string is treated as an invalid
                                            ' request.
                                            dResponse.success = False
                                            dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            dResponse.message = ""
                                            dResponse.data = Nothing
                                            dResponse.errorinfo.code = 102
                                            dResponse.errorinfo.message = "Invalid Request"
                                            Return dResponse
                                        End If
                                    End If
                                End If
                            Else
                                ' Failing the nine-test count returns 102 here. These are the same
                                ' values that may already have been set after the first count.
                                dResponse.errorinfo.code = 102
                                dResponse.errorinfo.message = "Invalid Request"
                                dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                dResponse.success = False
                                dResponse.data = Nothing
                                Return dResponse
                            End If
                        Else
                            ' Both tokens were accepted, but no row ties this UserId to the user
                            ' token.
                            dResponse.errorinfo.code = 101
                            dResponse.errorinfo.message = "Authentication Failed"
                            dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            dResponse.success = False
                            dResponse.data = Nothing
                            Return dResponse
                        End If
                    Else
                        ' The app token passed, but the user token was rejected.
                        dResponse.errorinfo.code = 101
                        dResponse.errorinfo.message = "Authentication Failed"
                        dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        dResponse.success = False
                        dResponse.data = Nothing
                        Return dResponse
                    End If
                Else
                    ' The app token is non-blank but was rejected by the check.
                    dResponse.errorinfo.code = 101
                    dResponse.errorinfo.message = "Authentication Failed"
                    dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    dResponse.success = False
                    dResponse.data = Nothing
                    Return dResponse
                End If
            End If

            ' Reached on add_member success, on its 500 SMS case, on a Boolean or unrecognised
            ' check result, and when nine tests pass with a different actionType. The reply
            ' carries whatever fields those paths set.
            Return dResponse
        Catch ex As Exception
            ' The log entry holds the method name, exception message, raw request URL and
            ' exception source, with no stack trace.
            _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            ' Success paths set errorinfo to Nothing, so a new response's errorinfo is taken
            ' before the 500 code is written.
            If dResponse.errorinfo Is Nothing Then dResponse.errorinfo = New GetOtpMemberResponse().errorinfo
            dResponse.errorinfo.code = 500
            dResponse.errorinfo.message = "Internal Server Error"
            dResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            dResponse.success = False
            dResponse.data = Nothing
            Return dResponse
        End Try
    End Function

End Class
End Namespace

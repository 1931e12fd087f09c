Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Net.Mime
Imports System.Web
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Domain.Helper
Imports com
Imports System.Security.Permissions
Imports System.Web.Configuration
Imports Cylaza.Sysatro.CAS.Utility
Imports System.Web.UI.WebControls

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

#Region "Verify notifamkeotp Member"
        ''' <summary>
        ''' Checks a one-time password and, if it is accepted, changes a member's mobile number or
        ''' email, or adds a new member to the calling user's account. A request first passes three
        ''' header checks: the app token, then the user token, then the UserId and userToken pair.
        ''' It is then logged with both tokens masked and passes through two field-count gates. The
        ''' first gate routes update_mobile and update_email; a request that passes it with any
        ''' other action goes on to the second gate, which handles add_member. Each action builds a
        ''' salted signature string, compares its GetHash value with otpSignature, matches the
        ''' stored OTP, rejects OTPs older than 300 seconds and then calls PortalUserBLL. Every
        ''' outcome is returned in a VerifyOtpMemberResponse, and any exception becomes code 500.
        ''' </summary>
        Public Function VerifyotpMember(getOtpType As GetOtpType) As VerifyOtpMemberResponse Implements IPatientAPI.VerifyotpMember
            ' Every branch fills in this response object in place. The catch block also writes to
            ' it, so it is declared outside the Try.
            Dim result As New VerifyOtpMemberResponse()
            Dim data As New OtpUserProfileInfo
            Dim recCount As Integer = 0

            ' msg holds the signature string that is hashed, msg2 holds its hash, and val1 holds
            ' the client's otpSignature, which must equal msg2.
            Dim msg As String
            Dim msg2 As String
            Dim val1 As String
            Dim val2 As String
            Dim val3 As String
            Dim IsRateLimitReached As Boolean = False
            Dim IsAppTokenVerified As Boolean = False
            Dim IsUpdateProfileSuccess As Boolean = False
            Dim IsUserTokenVerified As Boolean = False
            ' Holds the stored OTP row for the two update actions; the add_member path reads its
            ' own table instead.
            Dim GetStoredOtp As New DataTable

            Dim dtMemberAdded As New DataTable
            Dim UpdateMemeber As Boolean = False
            Dim dtExistingMember As New DataTable
            Dim dtGetOtpdetails As New DataTable
            Dim Otpupadte As Boolean = False

            Try
                ' WCF exposes the raw HTTP headers through the httpRequest message property; every
                ' later check reads app-token, UserId and userToken from it.
                Dim request As OperationContext = OperationContext.Current
                Dim requestMsgProperty As HttpRequestMessageProperty
                requestMsgProperty = DirectCast(request.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

                ' The app-token header is kept in systemIP; it is checked first and must not be
                ' blank.
                Dim systemIP As String = requestMsgProperty.Headers("app-token")
                Dim userId = requestMsgProperty.Headers("UserId")
                Dim userToken = requestMsgProperty.Headers("userToken")

                ' A missing header arrives as Nothing, so it is replaced with an empty string
                ' before Trim is called; the blank check below then rejects it with code 101.
                If IsNothing(systemIP) Then systemIP = ""
                If systemIP.Trim().Length <= 0 Then
                    result.errorinfo.code = 101
                    result.errorinfo.message = "Authentication Failed"
                    result.apiVersion = AssemblyInfo.GetVersionNumber
                    result.success = False
                    result.data = Nothing
                    Return result
                End If

                ' A blank token has already returned, so every request that reaches this line
                ' enters this block.
                If systemIP.Trim().Length > 0 Then
                    ' VerifyAppToken takes a kind argument: "AppToken" here and "UserToken" for
                    ' the user token below. A False from either ends the call with code 101.
                    IsAppTokenVerified = New PortalUserBLL().VerifyAppToken(systemIP, "AppToken")
                    If (IsAppTokenVerified = True) Then

                    Else
                        result.errorinfo.code = 101
                        result.errorinfo.message = "Authentication Failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber
                        result.success = False
                        result.data = Nothing
                        Return result
                    End If

                    ' The user token is checked only after the app token passes, so a bad app
                    ' token fails before the user token is looked at.
                    IsUserTokenVerified = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")


                    If (IsUserTokenVerified = True) Then

                    Else
                        result.errorinfo.code = 101
                        result.errorinfo.message = "Authentication Failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber
                        result.success = False
                        result.data = Nothing
                        Return result
                    End If

                    Dim chkUserId As DataTable
                    ' VerifyUserId ties the UserId header to the user token. Any returned row
                    ' counts as a match; an empty table leads to the code 101 branch near the end,
                    ' which has no return of its own.
                    chkUserId = New PortalUserBLL().VerifyUserId(userId, userToken)

                    If chkUserId.Rows.Count > 0 Then
                        Dim mobiletrnlog As New MobappTransactionLog()
                        mobiletrnlog.APINAME = "VerifyotpMember"
                        mobiletrnlog.DESCRIPTION = "v1/user/verify_member"
                        ' Every header is copied into a dictionary and serialized to JSON for the
                        ' transaction log. app-token and userToken, matched without regard to
                        ' case, are replaced by "***" so the token values are not written out.
                        Dim strheader As String = JsonConvert.SerializeObject(requestMsgProperty.Headers.AllKeys.ToDictionary(Function(le) le, Function(le) If(String.Equals(le, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(le, "userToken", StringComparison.OrdinalIgnoreCase), "***", requestMsgProperty.Headers(le))))
                        mobiletrnlog.headerData = strheader
                        ' The log entry is written before the body is checked, so requests
                        ' rejected by the gates below are recorded too.
                        MobileapptransactioLog(mobiletrnlog)

                        ' First gate: each of mobNo, email, actionType, otp, otpSignature and
                        ' memberId adds one to recCount when it is present and not blank after
                        ' trimming. For example, an update_mobile request with mobNo, actionType,
                        ' otp, otpSignature and memberId set and email empty counts 5.
                        If getOtpType.mobNo Is Nothing Then

                        Else
                            If getOtpType.mobNo.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If
                        If getOtpType.email Is Nothing Then

                        Else
                            If getOtpType.email.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If
                        ' actionType is one of the counted fields, so a request without it needs
                        ' all five other fields to reach 5. It would then match no action below
                        ' and fail the second gate.
                        If getOtpType.actionType Is Nothing Then

                        Else
                            If getOtpType.actionType.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        ' otp and otpSignature are counted like the others; an empty string is
                        ' treated the same as a missing value.
                        If getOtpType.otp Is Nothing Then

                        Else
                            If getOtpType.otp.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If
                        If getOtpType.otpSignature Is Nothing Then

                        Else
                            If getOtpType.otpSignature.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        If getOtpType.memberId Is Nothing Then

                        Else
                            If getOtpType.memberId.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        ' Exactly five of the six fields must be set. A request that fills all six
                        ' counts 6 and gets code 102. An add_member request with no memberId but
                        ' with the other five counts 5 and passes this gate.
                        If recCount = 5 Then

                            ' Only update_mobile and update_email are handled here. Any other
                            ' action leaves this block without returning and goes on to the second
                            ' gate.
                            If getOtpType.actionType = "update_mobile" Then
                                ' The stored OTP is looked up by user and member. A Nothing result
                                ' means there is nothing to compare against and ends in the code
                                ' 102 branch further down.
                                GetStoredOtp = New PortalUserBLL().GetOtpForMember(userId, getOtpType.memberId)
                                If Not IsNothing(GetStoredOtp) Then
                                    ' Only the first row is read. Concatenating the column with an
                                    ' empty string turns a database null into "" before Trim, so a
                                    ' missing OTP or time compares as an empty string.
                                    Dim db_otp As String = (GetStoredOtp.Rows(0).Item("ppc_otp") & "").Trim()
                                    Dim db_otpgentimeOt As String = (GetStoredOtp.Rows(0).Item("ppd_otpgentime") & "").Trim()
                                    ' The signature string is the salt literal, userId, the stored
                                    ' generation time, the submitted otp, memberId, actionType and
                                    ' mobNo, joined in that order with no separators. The client
                                    ' must build the same string for its otpSignature to match
                                    ' after hashing.
                                    msg = ("OTP_SIGNATURE_SALT" & userId & db_otpgentimeOt & getOtpType.otp + (getOtpType.memberId + (getOtpType.actionType + (getOtpType.mobNo + ""))))
                                    msg2 = GetHash(msg)
                                    val1 = getOtpType.otpSignature
                                    ' The signature is checked before the OTP value. Both
                                    ' mismatches return the same code 107, so the response does
                                    ' not say which check failed.
                                    If val1 = msg2 Then
                                        If db_otp = getOtpType.otp Then
                                            ' The stored generation time text is put into TargetDT
                                            ' so it can be subtracted from the current local time.
                                            TargetDT = db_otpgentimeOt

                                            Dim diff As System.TimeSpan = Date.Now.Subtract(TargetDT)

                                            ' OTPs expire after 300 seconds. Convert.ToInt32
                                            ' rounds the elapsed seconds to the nearest integer,
                                            ' with halves going to the even number. So 300.4 s
                                            ' becomes 300 and passes, while 300.6 s becomes 301
                                            ' and is rejected with code 104.
                                            If Convert.ToInt32(diff.TotalSeconds) > 300 Then
                                                result.success = False
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.message = ""
                                                result.errorinfo.code = "104"
                                                result.errorinfo.message = "OTP expired!"
                                                result.data = Nothing
                                                Return result
                                            End If

                                            ' GetOtpMember receives both contact values together
                                            ' with the member and user ids. True lets the update
                                            ' go ahead; False is reported with code 103 as the
                                            ' mobile number already existing.
                                            Dim GetMobile As Boolean = New PortalUserBLL().GetOtpMember(getOtpType.mobNo, getOtpType.email, getOtpType.memberId, userId)
                                            If GetMobile = True Then
                                                ' Both mobNo and email are passed to UpdateMemeber,
                                                ' though only the mobile number appears in the
                                                ' signature. A True return is the only success
                                                ' signal.
                                                UpdateMemeber = New PortalUserBLL().UpdateMemeber(userId, getOtpType.memberId, getOtpType.mobNo, getOtpType.email)

                                                If UpdateMemeber = True Then

                                                    ' On success, errorinfo is cleared and the member
                                                    ' and user ids are echoed back in data.
                                                    result.success = True
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                    result.message = "Mobile updated successfully!"
                                                    result.errorinfo = Nothing
                                                    result.data.memberId = getOtpType.memberId
                                                    result.data.userId = userId
                                                    Return result

                                                Else
                                                    ' A False from the update returns code 102, separate
                                                    ' from the 103 used when the number is already
                                                    ' taken.
                                                    result.success = False
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                    result.message = Nothing
                                                    result.errorinfo.code = "102"
                                                    result.errorinfo.message = "Mobile Not updated!"
                                                    result.data = Nothing
                                                    Return result
                                                End If

                                            Else
                                                ' Code 103 here reports the outcome of GetOtpMember,
                                                ' not of the update itself.
                                                result.errorinfo.code = 103
                                                result.errorinfo.message = "Mobile Number already exists!"
                                                result.message = ""
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.success = False
                                                result.data = Nothing
                                                Return result

                                            End If
                                        Else
                                            result.success = False
                                            result.apiVersion = AssemblyInfo.GetVersionNumber
                                            result.message = ""
                                            result.errorinfo.code = "107"
                                            result.errorinfo.message = "Invalid OTP!"
                                            result.data = Nothing
                                            Return result
                                        End If
                                    Else
                                        result.success = False
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = ""
                                        result.errorinfo.code = "107"
                                        result.errorinfo.message = "Invalid OTP!"
                                        result.data = Nothing
                                        Return result
                                    End If
                                Else
                                    ' Reached when GetOtpForMember returned Nothing for this user
                                    ' and member.
                                    result.errorinfo.code = 102
                                    result.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                    result.message = ""
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.success = False
                                    result.data = Nothing
                                    Return result

                                End If
                            ElseIf getOtpType.actionType = "update_email" Then
                                ' The email path repeats the mobile steps with the same stored-OTP
                                ' lookup. It differs only in the field that is hashed and in the
                                ' messages returned.
                                GetStoredOtp = New PortalUserBLL().GetOtpForMember(userId, getOtpType.memberId)
                                If Not IsNothing(GetStoredOtp) Then
                                    Dim db_otp As String = (GetStoredOtp.Rows(0).Item("ppc_otp") & "").Trim()
                                    Dim db_otpgentimeOt As String = (GetStoredOtp.Rows(0).Item("ppd_otpgentime") & "").Trim()
                                    ' Same layout as the mobile signature, with email in the last
                                    ' position instead of mobNo.
                                    msg = ("OTP_SIGNATURE_SALT" & userId & db_otpgentimeOt & getOtpType.otp + (getOtpType.memberId + (getOtpType.actionType + (getOtpType.email + ""))))
                                    msg2 = GetHash(msg)
                                    val1 = getOtpType.otpSignature
                                    If val1 = msg2 Then
                                        If db_otp = getOtpType.otp Then
                                            TargetDT = db_otpgentimeOt

                                            Dim diff As System.TimeSpan = Date.Now.Subtract(TargetDT)

                                            ' Here the raw TotalSeconds is compared without
                                            ' rounding, so any elapsed time over 300 seconds, such
                                            ' as 300.2, counts as expired.
                                            If diff.TotalSeconds > 300 Then
                                                result.success = False
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.message = ""
                                                result.errorinfo.code = "104"
                                                result.errorinfo.message = "OTP expired!"
                                                result.data = Nothing
                                                Return result
                                            End If

                                            ' Same GetOtpMember check as the mobile path; a False
                                            ' result is reported as the email belonging to another
                                            ' member.
                                            Dim GetEmail As Boolean = New PortalUserBLL().GetOtpMember(getOtpType.mobNo, getOtpType.email, getOtpType.memberId, userId)
                                            If GetEmail = True Then
                                                ' As on the mobile path, both contact values are
                                                ' written, and only a True return produces the
                                                ' success response.
                                                UpdateMemeber = New PortalUserBLL().UpdateMemeber(userId, getOtpType.memberId, getOtpType.mobNo, getOtpType.email)

                                                If UpdateMemeber = True Then
                                                    result.success = True
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                    result.message = "Email updated successfully!"
                                                    result.errorinfo = Nothing
                                                    result.data.memberId = getOtpType.memberId
                                                    result.data.userId = userId
                                                    Return result

                                                Else
                                                    result.success = False
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                    result.message = Nothing
                                                    result.errorinfo.code = "102"
                                                    result.errorinfo.message = "Email Not updated!"
                                                    result.data = Nothing
                                                    Return result
                                                End If
                                            Else
                                                result.errorinfo.code = 103
                                                result.errorinfo.message = "Email already exists with another Member!"
                                                result.message = ""
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.success = False
                                                result.data = Nothing
                                                Return result
                                            End If
                                        Else
                                            result.success = False
                                            result.apiVersion = AssemblyInfo.GetVersionNumber
                                            result.message = ""
                                            result.errorinfo.code = "107"
                                            result.errorinfo.message = "Invalid OTP!"
                                            result.data = Nothing
                                            Return result
                                        End If
                                    Else
                                        result.success = False
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = ""
                                        result.errorinfo.code = "107"
                                        result.errorinfo.message = "Invalid OTP!"
                                        result.data = Nothing
                                        Return result
                                    End If

                                Else

                                    ' No stored OTP was found for this user and member on the
                                    ' email path.
                                    result.errorinfo.code = 102
                                    result.errorinfo.message = "Email Id does not exist. Please sign up before you can sign in"
                                    result.message = ""
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.success = False
                                    result.data = Nothing
                                    Return result
                                End If

                            End If

                        Else
                            ' Any count other than five ends here, so neither the update actions
                            ' nor add_member run.
                            result.errorinfo.code = 102
                            result.errorinfo.message = "Invalid request"
                            result.message = ""
                            result.apiVersion = AssemblyInfo.GetVersionNumber
                            result.success = False
                            result.data = Nothing
                            Return result

                        End If

                        ' Second gate, reached only when the first gate counted five and the
                        ' action was not an update. The counter is reset, and nine fields are
                        ' counted for add_member.
                        recCount = 0
                        If getOtpType.actionType Is Nothing Then

                        Else
                            If getOtpType.actionType.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If
                        If getOtpType.email Is Nothing Then

                        Else
                            If getOtpType.email.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        ' dateOfBirth counts whenever it is not Nothing. Unlike the other fields,
                        ' it is not trimmed or checked for blank.
                        If getOtpType.dateOfBirth Is Nothing Then

                        Else
                            recCount += 1
                        End If

                        If getOtpType.mobNo Is Nothing Then

                        Else
                            If getOtpType.mobNo.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        If getOtpType.saCode Is Nothing Then

                        Else
                            If getOtpType.saCode.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If
                        If getOtpType.name Is Nothing Then

                        Else
                            If getOtpType.name.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        ' pinCode counts when it is absent or when its trimmed length is at most
                        ' 6. Only a longer pin code, such as "1234567", lowers the count to 8 and
                        ' fails the gate.
                        If getOtpType.pinCode Is Nothing Then
                            recCount += 1

                        Else
                            If getOtpType.pinCode.Trim().Length > 6 Then
                            Else
                                recCount += 1

                            End If
                        End If

                        If getOtpType.address1 Is Nothing Then

                        Else
                            If getOtpType.address1.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If

                        If getOtpType.gender Is Nothing Then

                        Else
                            If getOtpType.gender.Trim().Length = 0 Then

                            Else
                                recCount += 1

                            End If
                        End If


                        ' All nine checks must pass. If the count matches but the action is not
                        ' add_member, nothing below runs and the method reaches the final return
                        ' with the response in its initial state.
                        If recCount = 9 Then

                            ' address2 to address4 and MRDNumber are not counted; they are passed
                            ' through when present.
                            If getOtpType.actionType = "add_member" Then
                                ' A patient number that is not blank and is not ten characters
                                ' long is replaced by PatientNoConvert's result. The converted
                                ' value is what gets hashed and stored, so the client's signature
                                ' must use it. A ten-character value is used as given.
                                If getOtpType.MRDNumber IsNot Nothing AndAlso (getOtpType.MRDNumber.Trim().Length <> 10 And getOtpType.MRDNumber.Trim().Length > 0) Then
                                    Dim newMRD As String
                                    newMRD = New PortalUserBLL().PatientNoConvert(getOtpType.MRDNumber)
                                    getOtpType.MRDNumber = "" & newMRD & ""
                                End If
                                Dim GetStoredOtp_NEW As DataTable
                                ' The add_member OTP is looked up under the fixed member id "1",
                                ' and the same "1" appears in the signature string below.
                                GetStoredOtp_NEW = New PortalUserBLL().GetOtpForMember(userId, "1")


                                If Not IsNothing(GetStoredOtp_NEW) Then
                                    ' Same null-to-empty handling as the update paths before the
                                    ' values are compared.
                                    Dim db_otp As String = (GetStoredOtp_NEW.Rows(0).Item("ppc_otp") & "").Trim
                                    Dim db_otpgentimeOt As String = (GetStoredOtp_NEW.Rows(0).Item("ppd_otpgentime") & "").Trim
                                    ' A missing or blank patient number is left out of the
                                    ' signature; otherwise it is appended after dateOfBirth. This
                                    ' string uses the stored OTP rather than the submitted one,
                                    ' followed by actionType, mobNo, email and dateOfBirth.
                                    If getOtpType.MRDNumber Is Nothing Then
                                        msg = "" & ("OTP_SIGNATURE_SALT" & userId & db_otpgentimeOt & db_otp + ("1" + (getOtpType.actionType + (getOtpType.mobNo + (getOtpType.email + (getOtpType.dateOfBirth + "")))))) & ""
                                    ElseIf getOtpType.MRDNumber.Trim().Length = 0 Then
                                        msg = "" & ("OTP_SIGNATURE_SALT" & userId & db_otpgentimeOt & db_otp + ("1" + (getOtpType.actionType + (getOtpType.mobNo + (getOtpType.email + (getOtpType.dateOfBirth + "")))))) & ""
                                    Else
                                        msg = "" & ("OTP_SIGNATURE_SALT" & userId & db_otpgentimeOt & db_otp + ("1" + (getOtpType.actionType + (getOtpType.mobNo + (getOtpType.email + (getOtpType.dateOfBirth + (getOtpType.MRDNumber + ""))))))) & ""
                                    End If

                                    msg2 = GetHash(msg)
                                    val1 = getOtpType.otpSignature

                                    If val1 = msg2 Then

                                        ' Because the signature was built from the stored OTP,
                                        ' this is the only check of the submitted otp on this
                                        ' path.
                                        If db_otp = getOtpType.otp Then

                                            TargetDT = db_otpgentimeOt

                                            Dim diff As System.TimeSpan = Date.Now.Subtract(TargetDT)

                                            ' Same rounded 300-second limit as the mobile path.
                                            If Convert.ToInt32(diff.TotalSeconds) > 300 Then
                                                result.success = False
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.message = ""
                                                result.errorinfo.code = "104"
                                                result.errorinfo.message = "OTP expired!"
                                                result.data = Nothing
                                                Return result
                                            End If

                                            ' CheckMemeberExists returns either a Boolean or a
                                            ' code value. The type test below treats a Boolean as
                                            ' an invalid request before the code is read.
                                            Dim result1 = New PortalUserBLL().CheckMemeberExists(userId, getOtpType.mobNo, getOtpType.email, getOtpType.dateOfBirth, getOtpType.MRDNumber)

                                            If Not TypeOf result1 Is Boolean Then

                                                ' An empty code is also an invalid request. Codes
                                                ' "1" to "4" reject the add as an existing email, an
                                                ' existing mobile number, or a patient number that
                                                ' does not match the date of birth or the mobile
                                                ' number. "0" lets the add go ahead.
                                                If result1.ToString().Length > 0 Then
                                                    ' A non-empty code other than "0" to "4" matches no
                                                    ' branch. It reaches the final return with the
                                                    ' response as it was initially constructed.
                                                    If result1 = "1" Then
                                                        result.errorinfo.message = "Email Id Exists."
                                                        result.errorinfo.code = 102
                                                        result.message = Nothing
                                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                                        result.success = False
                                                        result.data = Nothing
                                                        Return result
                                                    ElseIf result1 = "2" Then
                                                        result.errorinfo.message = "Mobile Number Exists."
                                                        result.errorinfo.code = 102
                                                        result.message = Nothing
                                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                                        result.success = False
                                                        result.data = Nothing
                                                        Return result
                                                    ElseIf result1 = "3" Then
                                                        result.errorinfo.message = "Patient number mismatches with DateOfBirth."
                                                        result.errorinfo.code = 102
                                                        result.message = Nothing
                                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                                        result.success = False
                                                        result.data = Nothing
                                                        Return result
                                                    ElseIf result1 = "4" Then
                                                        result.errorinfo.message = "Patient number mismatches with Mobile number."
                                                        result.errorinfo.code = 102
                                                        result.message = Nothing
                                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                                        result.success = False
                                                        result.data = Nothing
                                                        Return result
                                                    ElseIf result1 = "0" Then
                                                        ' Both branches make the same
                                                        ' AddPatientToAccountForApi call with the same
                                                        ' arguments. In VB a Nothing patient number compares
                                                        ' equal to "", so it takes the second branch.
                                                        If getOtpType.MRDNumber <> "" Then
                                                            Dim resultprof = New PortalUserBLL().AddPatientToAccountForApi(userId, getOtpType.name, getOtpType.mobNo, getOtpType.MRDNumber, getOtpType.gender, getOtpType.email, getOtpType.dateOfBirth, getOtpType.address1, getOtpType.address2, getOtpType.address3, getOtpType.address4, getOtpType.pinCode, getOtpType.saCode)
                                                            ' The add returns either a Boolean, treated as
                                                            ' failure, or a value whose trimmed text becomes the
                                                            ' new member id. An empty value is also a failure.
                                                            If Not TypeOf resultprof Is Boolean Then


                                                                If resultprof.ToString().Length > 0 Then
                                                                    result.success = True
                                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                                    result.message = "Member added successfully!"
                                                                    result.errorinfo = Nothing
                                                                    ' The returned member id comes from the add call,
                                                                    ' not from the request, which carries no memberId on
                                                                    ' this path.
                                                                    result.data.memberId = resultprof.ToString().Trim()
                                                                    result.data.userId = userId
                                                                    Return result
                                                                Else
                                                                    ' Failure here keeps data and sets its ids to empty
                                                                    ' strings, unlike most other error branches, which
                                                                    ' set data to Nothing.
                                                                    result.success = False
                                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                                    result.message = "Member not added!"
                                                                    result.errorinfo.code = 102
                                                                    result.errorinfo.message = "Member not added!"
                                                                    result.data.memberId = ""
                                                                    result.data.userId = ""
                                                                    Return result
                                                                End If
                                                            Else
                                                                result.success = False
                                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                                result.message = "Member Not added successfully!"
                                                                result.errorinfo.code = 102
                                                                result.errorinfo.message = "Member Not added!"
                                                                result.data.memberId = ""
                                                                result.data.userId = ""
                                                                Return result

                                                            End If

                                                        Else
                                                            ' Reached with a Nothing or empty patient number,
                                                            ' which is passed to the add call unchanged.
                                                            Dim resultprof = New PortalUserBLL().AddPatientToAccountForApi(userId, getOtpType.name, getOtpType.mobNo, getOtpType.MRDNumber, getOtpType.gender, getOtpType.email, getOtpType.dateOfBirth, getOtpType.address1, getOtpType.address2, getOtpType.address3, getOtpType.address4, getOtpType.pinCode, getOtpType.saCode)
                                                            If Not TypeOf resultprof Is Boolean Then


                                                                If resultprof.ToString().Length > 0 Then
                                                                    result.success = True
                                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                                    result.message = "Member added successfully!"
                                                                    result.errorinfo = Nothing
                                                                    result.data.memberId = resultprof.ToString().Trim()
                                                                    result.data.userId = userId
                                                                    Return result
                                                                Else
                                                                    result.success = False
                                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                                    result.message = "Member Not added successfully!"
                                                                    result.errorinfo.code = 102
                                                                    result.errorinfo.message = "Member Not added!"
                                                                    result.data.memberId = ""
                                                                    result.data.userId = ""
                                                                    Return result
                                                                End If
                                                            Else
                                                                result.success = False
                                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                                result.message = "Member Not added successfully!"
                                                                result.errorinfo.code = 102
                                                                result.errorinfo.message = "Member Not added!"
                                                                result.data.memberId = ""
                                                                result.data.userId = ""
                                                                Return result

                                                            End If

                                                        End If


                                                    End If
                                                Else
                                                    ' CheckMemeberExists returned an empty code.
                                                    result.success = False
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                                    result.message = ""
                                                    result.data = Nothing
                                                    result.errorinfo.code = 102
                                                    result.errorinfo.message = "Invalid Request"
                                                    Return result
                                                End If

                                            Else
                                                ' CheckMemeberExists returned a Boolean instead of a
                                                ' code.
                                                result.success = False
                                                result.apiVersion = AssemblyInfo.GetVersionNumber
                                                result.message = ""
                                                result.data = Nothing
                                                result.errorinfo.code = 102
                                                result.errorinfo.message = "Invalid Request"
                                                Return result
                                            End If

                                        Else

                                            ' The signature matched, but the submitted OTP differs
                                            ' from the stored one.
                                            result.success = False
                                            result.apiVersion = AssemblyInfo.GetVersionNumber
                                            result.message = ""
                                            result.errorinfo.code = "107"
                                            result.errorinfo.message = "Invalid OTP!"
                                            result.data = Nothing
                                            Return result
                                        End If
                                    Else
                                        ' The otpSignature does not equal the hash of the rebuilt
                                        ' add_member string.
                                        result.success = False
                                        result.apiVersion = AssemblyInfo.GetVersionNumber
                                        result.message = ""
                                        result.errorinfo.code = "107"
                                        result.errorinfo.message = "Invalid OTP!"
                                        result.data = Nothing
                                        Return result
                                    End If
                                Else
                                    ' No stored OTP row exists under member id "1" for this user.
                                    result.errorinfo.code = 102
                                    result.errorinfo.message = "Invalid Request"
                                    result.message = ""
                                    result.apiVersion = AssemblyInfo.GetVersionNumber
                                    result.success = False
                                    result.data = Nothing
                                    Return result

                                End If
                            End If
                        Else
                            ' The second gate did not count nine fields.
                            result.errorinfo.code = 102
                            result.errorinfo.message = "Invalid request"
                            result.message = ""
                            result.apiVersion = AssemblyInfo.GetVersionNumber
                            result.success = False
                            result.data = Nothing
                            Return result

                        End If


                    Else
                        ' VerifyUserId returned no rows. This branch does not return, so the
                        ' response goes out through the final return below.
                        result.errorinfo.code = 101
                        result.errorinfo.message = "Authentication Failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber
                        result.success = False
                        result.data = Nothing

                    End If

                End If

                ' Reached after the user-id failure above, or when a gate passes but no action or
                ' existence code matches a branch.
                Return result

            Catch ex As Exception
                ' Logs the method name, exception message, raw request URL and exception source
                ' through _genFun before the error response is built.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' A success branch clears errorinfo before filling data, so an exception after
                ' that point leaves it Nothing. A fresh response supplies its default errorinfo so
                ' that code 500 can be set.
                If result.errorinfo Is Nothing Then result.errorinfo = New VerifyOtpMemberResponse().errorinfo
                result.errorinfo.code = 500
                result.errorinfo.message = "Internal Server Error"
                result.apiVersion = AssemblyInfo.GetVersionNumber
                result.success = False
                result.data = Nothing
                Return result
            End Try
        End Function

#End Region

    End Class

End Namespace

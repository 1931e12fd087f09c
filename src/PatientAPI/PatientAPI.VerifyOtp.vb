Imports System.Data
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Web.HttpContext
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports paytm
Imports System.ServiceModel.Channels
Imports com.awl.MerchantToolKit
Imports MCPG.CCA.Util
Imports Razorpay.Api
Imports System.Data.SqlClient
Imports System.Dynamic
Imports System.Web.Script.Services
Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI
    ''' <summary>
    ''' Serves the OTP verification request. It checks the app-token header and requires at least
    ''' five of the six request fields to be filled. It then logs the request headers and branches
    ''' on loginType into phoneAuth, passAuth or passReset. Each branch loads the stored OTP row,
    ''' recomputes and compares the signature, and compares the OTP. It then rejects an OTP older
    ''' than 300 seconds, checks the account status, issues a new user token and fills the profile.
    ''' Every path ends by returning otpResponse, and any exception becomes a 500 response.
    ''' </summary>
    Public Function VerifyOtp(verifyOtpRequest As VerifyOtpRequest) As VerifyOtpResponse Implements IPatientAPI.VerifyOtp
        ' A single response object is built up by whichever branch runs. The Catch block reuses
        ' the same object, so fields set before an exception are overwritten there.
        Dim otpResponse As New VerifyOtpResponse
        ' One profile instance is shared by every row of the loops below and is attached to
        ' data.userProfile. Later rows overwrite earlier values rather than adding new profiles.
        Dim OtpUserProfileInfo As New OtpUserProfileInfo
        ' Counts the request fields that are neither Nothing nor empty. The result gates the whole
        ' flow at the threshold of five.
        Dim count As Integer = 0
        ' authResult holds the VerifyAppToken outcome. updatePaymentResult holds the
        ' UpdatePasswordAgainstMobile outcome that gates the reset success response.
        ' updateAccountStatus receives the AccountActivate result but is never tested.
        Dim authResult, updatePaymentResult, updateAccountStatus As Boolean
        ' dtinvoiceAudit receives the table returned by InsertAppToken. Its first row's apc_token
        ' column becomes the token sent back to the client.
        Dim dtinvoiceAudit As New DataTable
        ' dtAccount receives the GeneratingToken table, whose first row's Tok column is the raw
        ' value that gets hashed into the stored token.
        Dim dtAccount As New DataTable
        ' dtUserOTP holds the user, OTP and profile columns returned by GetUserAndOtp. Every
        ' branch reads row 0 for verification and loops all rows for the profile.
        Dim dtUserOTP As New DataTable
        Dim deleteToken As Boolean
        ' dtCheckExistence is only ever tested against Nothing. Its rows and columns are never
        ' read.
        Dim dtCheckExistence As DataTable
        ' PuSlNo is the user serial from pun_slno. It feeds the signature hash, token insertion
        ' and token deletion, so all three use the same trimmed value.
        Dim UserName, shaSignature, accountStatus, accountStatususerName, PuSlNo As String
        ' Key passed to GetImagePath to obtain the prefix that is joined with ptphoto to form the
        ' picture URLs.
        Dim ApplicationName As String = "PatientApp"
        ' VerifySignature is the hash recomputed on the server and receivedSignature is the one
        ' the client sent. Proid is the raw generated token, and Device and OtpSecured both hold
        ' its hash.
        Dim VerifySignature, receivedSignature, OtpSecured, Device, Proid As String
        Try
            ' Reads the WCF HTTP request property. req is used only for header logging, while the
            ' next line fetches the same property under another name for the app-token lookup.
            Dim req As HttpRequestMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim incomingRequestProperty As HttpRequestMessageProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
            ' The header indexer yields Nothing when the app-token header is absent. This is why
            ' the next check exists.
            Dim appToken As String = incomingRequestProperty.Headers.Item("app-token")
            ' Turns a missing header into an empty string so that the Trim calls below do not
            ' throw on Nothing.
            If IsNothing(appToken) Then
                appToken = ""
            End If
            ' A token made only of whitespace trims to length 0 and gets the same 101 response as
            ' a missing one. For example, "   " is rejected here.
            If Not appToken.Trim.Length > 0 Then
                otpResponse.errorinfo.code = 101
                otpResponse.errorinfo.message = "Authentication Failed"
                otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                otpResponse.success = False
                otpResponse.data = Nothing
                Return otpResponse
            Else
                ' This test can only be true here, because the Else of the previous test already
                ' implies a non-empty trimmed token.
                If appToken.Trim.Length > 0 Then

                    ' A false result from the token check skips every branch and produces the 101
                    ' Authentication Failed response near the end.
                    authResult = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")

                    If authResult Then
                        ' Each of the six checks adds one when its field is not Nothing and has
                        ' nonzero length. Spaces count as content because nothing is trimmed.
                        If verifyOtpRequest.mobNo IsNot Nothing Then
                            If verifyOtpRequest.mobNo.Length <> 0 Then
                                count = count + 1
                            End If
                        End If

                        If verifyOtpRequest.email IsNot Nothing Then
                            If verifyOtpRequest.email.Length <> 0 Then
                                count = count + 1
                            End If
                        End If
                        If verifyOtpRequest.loginType IsNot Nothing Then
                            If verifyOtpRequest.loginType.Length <> 0 Then
                                count = count + 1
                            End If
                        End If

                        If verifyOtpRequest.otp IsNot Nothing Then
                            If verifyOtpRequest.otp.Length <> 0 Then
                                count = count + 1
                            End If
                        End If
                        If verifyOtpRequest.otpSignature IsNot Nothing Then
                            If verifyOtpRequest.otpSignature.Length <> 0 Then
                                count = count + 1
                            End If
                        End If
                        If verifyOtpRequest.userId IsNot Nothing Then
                            If verifyOtpRequest.userId.Length <> 0 Then
                                count = count + 1
                            End If
                        End If
                        ' Five filled fields are enough. For example, mobNo, loginType, otp,
                        ' otpSignature and userId with email empty gives 5 and proceeds. Four
                        ' filled fields gives 4 and ends in 102 Invalid request.
                        If (count >= 5) Then
                            ' The log entry is written before any branch is chosen, so every
                            ' request that passes the field count is recorded whatever its
                            ' outcome.
                            Dim mobLog As New MobappTransactionLog
                            mobLog.APINAME = "VerifyOtp"
                            mobLog.DESCRIPTION = "/v1/auth/verify_otp"
                            ' Serializes the headers to a JSON object after excluding app-token
                            ' and userToken, compared without regard to case. For example, headers
                            ' Content-Type, App-Token and Host produce a JSON object with only
                            ' Content-Type and Host.
                            Dim strHeaderJson As String = JsonConvert.SerializeObject(req.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) req.Headers(k)))
                            mobLog.headerData = strHeaderJson
                            ' The entry with API name, path and filtered headers is handed to
                            ' MobileapptransactioLog before any database lookup for the user.
                            MobileapptransactioLog(mobLog)
                            Dim servicePath As String
                            ' servicePath is fetched once per request and prefixed to the stored
                            ' photo name for both picture URLs in every success loop.
                            servicePath = New PortalUserBLL().GetImagePath(ApplicationName)

                            ' The phone login path runs signature check, OTP match, 300-second age
                            ' check, then the account status split into active or inactive.
                            If (verifyOtpRequest.loginType = "phoneAuth") Then
                                ' All three identifiers are passed whatever the login type, so
                                ' which row comes back is decided inside GetUserAndOtp.
                                dtUserOTP = New PortalUserBLL().GetUserAndOtp(verifyOtpRequest.mobNo, verifyOtpRequest.userId, verifyOtpRequest.email)
                                ' Both a Nothing table and a table with zero rows end in the same
                                ' 102 message asking the caller to sign up.
                                If Not IsNothing(dtUserOTP) Then
                                    If (dtUserOTP.Rows.Count > 0) Then
                                        ' UserName and Emailid are used only later, as arguments
                                        ' to CheckAnotherUserExistwithActiveAccount on the
                                        ' inactive-account path.
                                        UserName = dtUserOTP.Rows(0)("puc_name").ToString.Trim()
                                        Dim Emailid As String = dtUserOTP.Rows(0)("ptc_email").ToString.Trim()
                                        ' Concatenating with "" turns a DBNull column into an
                                        ' empty string before Trim. A null serial or OTP yields ""
                                        ' instead of an exception.
                                        PuSlNo = (dtUserOTP.Rows(0)("pun_slno") & "").Trim()
                                        Dim otp As String = (dtUserOTP.Rows(0)("ppc_otp") & "").Trim()
                                        ' The generation time stays a string so the exact same
                                        ' text feeds both the hash input and the CDate parse
                                        ' below.
                                        Dim otpGenTime As String = (dtUserOTP.Rows(0)("ppd_otpgentime") & "").Trim()

                                        ' The hash input is the fixed prefix followed by serial,
                                        ' generation time and stored OTP, in that order. Changing
                                        ' the order or the formatting of any part changes the
                                        ' hash, and the client's signature stops matching.
                                        shaSignature = "<OTP_SIGNATURE_SECRET>" + PuSlNo + otpGenTime + otp
                                        ' GetHash turns the concatenated text into the value
                                        ' compared against the otpSignature sent by the client.
                                        VerifySignature = GetHash(shaSignature)
                                        receivedSignature = verifyOtpRequest.otpSignature
                                        ' The signature is checked before the OTP value. A
                                        ' mismatch here gives the same 107 Invalid OTP response as
                                        ' a wrong OTP, so the caller cannot tell which check
                                        ' failed.
                                        If (receivedSignature = VerifySignature) Then

                                            ' The stored OTP is trimmed but the request value is
                                            ' not. For example, a request otp of "123456 " does
                                            ' not equal a stored "123456" and ends in 107.
                                            If (otp = verifyOtpRequest.otp) Then
                                                Dim DateStrCheck As String

                                                ' The expiry check runs only after both signature
                                                ' and OTP matched. A stale but correct OTP gets 104,
                                                ' while a wrong one gets 107.
                                                DateStrCheck = otpGenTime
                                                ' CDate parses with the current culture settings. A
                                                ' generation time that cannot be parsed raises an
                                                ' exception that ends in the 500 response.
                                                TargetDT = CDate(DateStrCheck)
                                                ' The age is measured against DateTime.Now, the
                                                ' local server clock, so the stored time is read as
                                                ' local time too.
                                                Dim timeinterval As TimeSpan = DateTime.Now.Subtract(TargetDT)
                                                ' The limit is strictly greater than 300 seconds.
                                                ' With a generation time of 10:00:00, a request at
                                                ' 10:05:00 gives 300 and passes, while one at
                                                ' 10:05:01 gives 301 and is rejected as expired.
                                                If (timeinterval.TotalSeconds > 300) Then
                                                    otpResponse.success = False
                                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    otpResponse.message = ""
                                                    otpResponse.errorinfo.code = "104"
                                                    otpResponse.errorinfo.message = "OTP expired!"
                                                    otpResponse.data = Nothing
                                                    ' This is an early return. No token is generated and
                                                    ' the account status is never read for an expired
                                                    ' OTP.
                                                    Return otpResponse
                                                End If

                                                ' In this branch accountStatususerName carries the
                                                ' pun_active flag, compared as the text "1" for
                                                ' active or "0" for inactive.
                                                accountStatususerName = (dtUserOTP.Rows(0)("pun_active") & "").Trim()
                                                If (accountStatususerName = "1") Then
                                                    ' GeneratingToken must return at least one row.
                                                    ' Reading Rows(0) of an empty table throws, which
                                                    ' leads to the 500 response.
                                                    dtAccount = New PortalUserBLL().GeneratingToken()
                                                    Proid = dtAccount.Rows(0)("Tok")
                                                    ' The raw Tok value is hashed before storage, and
                                                    ' the client receives the apc_token value that
                                                    ' InsertAppToken returns, not Proid itself.
                                                    Device = GetHash(Proid)
                                                    OtpSecured = Device
                                                    ' The hashed token is stored against the user
                                                    ' serial. The returned table's first row supplies
                                                    ' the token placed in the response.
                                                    dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                    otpResponse.success = True
                                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    otpResponse.message = "OTP verified successfully!"
                                                    ' The user token is set before the profile loop, so
                                                    ' it is present even if the loop runs over several
                                                    ' rows.
                                                    otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                    ' Each iteration overwrites the same profile object
                                                    ' and data.userId. With several rows the last row's
                                                    ' values are what the client receives, and with one
                                                    ' row that row is used.
                                                    For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                        OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                        OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                        OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                        OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                        OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                        OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                        OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                        OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                        OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                        OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                        OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                        OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                        OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                        OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                        OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                        ' The emptiness test uses the untrimmed text. When a
                                                        ' photo exists, both dpUrl and dpThumbUrl receive
                                                        ' the same servicePath plus trimmed file name.
                                                        If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                            OtpUserProfileInfo.dpUrl = ""
                                                            OtpUserProfileInfo.dpThumbUrl = ""
                                                        Else
                                                            OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                            OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                        End If

                                                        ' userId comes from pun_slno of the current row,
                                                        ' matching the serial used for the token when there
                                                        ' is a single row.
                                                        otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                        otpResponse.data.userProfile = OtpUserProfileInfo
                                                        ' errorinfo is cleared on success. The Catch block
                                                        ' relies on recreating it if an exception occurs
                                                        ' after this point.
                                                        otpResponse.errorinfo = Nothing
                                                    Next
                                                ElseIf (accountStatususerName = "0") Then
                                                    ' Any non-Nothing table from this check, even one
                                                    ' with zero rows, leads to 108 and an early return
                                                    ' without activating anything.
                                                    dtCheckExistence = (New PortalUserBLL()).CheckAnotherUserExistwithActiveAccount(Emailid, UserName)
                                                    If dtCheckExistence IsNot Nothing Then
                                                        otpResponse.success = False
                                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        otpResponse.message = ""
                                                        otpResponse.errorinfo.code = "108"
                                                        otpResponse.errorinfo.message = "Invalid account! Please sign up again."
                                                        otpResponse.data = Nothing
                                                        Return otpResponse
                                                    Else

                                                        ' The account is activated by the request's mobNo,
                                                        ' not by the serial. The boolean result is stored
                                                        ' but does not affect what follows.
                                                        updateAccountStatus = New PortalUserBLL().AccountActivate(verifyOtpRequest.mobNo)

                                                        ' After activation the token is issued exactly as on
                                                        ' the active-account path: generate, hash, insert
                                                        ' against PuSlNo.
                                                        dtAccount = New PortalUserBLL().GeneratingToken()
                                                        Proid = dtAccount.Rows(0)("Tok")
                                                        Device = GetHash(Proid)
                                                        OtpSecured = Device
                                                        ' The insert result's first row is read just below.
                                                        ' An empty result table ends in the 500 response.
                                                        dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                        otpResponse.success = True
                                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        otpResponse.message = "OTP verified successfully!"
                                                        otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                        ' The profile is filled the same way as for an
                                                        ' already active account, so both paths return the
                                                        ' same response shape.
                                                        For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                            OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                            OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                            OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                            OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                            OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                            OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                            OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                            OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                            OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                            OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                            OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                            OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                            OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                            OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                            OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                            If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                                OtpUserProfileInfo.dpUrl = ""
                                                                OtpUserProfileInfo.dpThumbUrl = ""
                                                            Else
                                                                OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                            End If

                                                            otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                            otpResponse.data.userProfile = OtpUserProfileInfo
                                                            otpResponse.errorinfo = Nothing
                                                        Next
                                                    End If

                                                End If

                                            Else
                                                ' A wrong OTP sets 107 without returning early.
                                                ' Control falls through to the single Return after
                                                ' all branches.
                                                otpResponse.success = False
                                                otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                otpResponse.message = ""
                                                otpResponse.errorinfo.code = "107"
                                                otpResponse.errorinfo.message = "Invalid OTP!"
                                                otpResponse.data = Nothing
                                            End If
                                        Else
                                            ' A signature that differs from the recomputed hash
                                            ' also yields 107, with the message worded as an
                                            ' invalid OTP.
                                            otpResponse.success = False
                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            otpResponse.message = ""
                                            otpResponse.errorinfo.code = "107"
                                            otpResponse.errorinfo.message = "Invalid OTP!"
                                            otpResponse.data = Nothing
                                        End If
                                    Else
                                        ' A table with zero rows means no user matched the
                                        ' identifiers, and the caller is told to sign up first.
                                        otpResponse.errorinfo.code = 102
                                        otpResponse.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                        otpResponse.message = ""
                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        otpResponse.success = False
                                        otpResponse.data = Nothing
                                    End If
                                Else
                                    ' A Nothing table is treated the same as no matching row.
                                    otpResponse.errorinfo.code = 102
                                    otpResponse.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                    otpResponse.message = ""
                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    otpResponse.success = False
                                    otpResponse.data = Nothing
                                End If
                            ElseIf (verifyOtpRequest.loginType = "passAuth") Then
                                ' The lookup again uses all three identifiers, so this branch
                                ' reads the same row that phoneAuth would for the same request.
                                dtUserOTP = New PortalUserBLL().GetUserAndOtp(verifyOtpRequest.mobNo, verifyOtpRequest.userId, verifyOtpRequest.email)
                                If Not IsNothing(dtUserOTP) Then
                                    If (dtUserOTP.Rows.Count > 0) Then
                                        UserName = dtUserOTP.Rows(0)("puc_name").ToString.Trim()
                                        Dim Emailid As String = dtUserOTP.Rows(0)("ptc_email").ToString.Trim()
                                        ' As in the other branches, the serial is normalised with
                                        ' & "" so a DBNull serial becomes "" before it enters the
                                        ' hash.
                                        PuSlNo = (dtUserOTP.Rows(0)("pun_slno") & "").Trim()
                                        Dim otp As String = (dtUserOTP.Rows(0)("ppc_otp") & "").Trim()
                                        Dim otpGenTime As String = (dtUserOTP.Rows(0)("ppd_otpgentime") & "").Trim()

                                        ' The hash formula is identical across login types, so for
                                        ' the same stored row the expected signature does not
                                        ' depend on loginType.
                                        shaSignature = "<OTP_SIGNATURE_SECRET>" + PuSlNo + otpGenTime + otp
                                        VerifySignature = GetHash(shaSignature)
                                        receivedSignature = verifyOtpRequest.otpSignature
                                        ' The signature compare precedes the OTP compare. Both
                                        ' failures map to the same 107 code.
                                        If (receivedSignature = VerifySignature) Then

                                            If (otp = verifyOtpRequest.otp) Then
                                                Dim DateStrCheck As String

                                                DateStrCheck = otpGenTime
                                                ' An unparseable generation time raises an exception
                                                ' here, giving 500 rather than a 104 or 107 code.
                                                TargetDT = CDate(DateStrCheck)
                                                Dim timeinterval As TimeSpan = DateTime.Now.Subtract(TargetDT)
                                                ' The same strict 300-second window applies: exactly
                                                ' 300 seconds old still passes.
                                                If (timeinterval.TotalSeconds > 300) Then
                                                    otpResponse.success = False
                                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    otpResponse.message = ""
                                                    otpResponse.errorinfo.code = "104"
                                                    otpResponse.errorinfo.message = "OTP expired!"
                                                    otpResponse.data = Nothing
                                                    Return otpResponse
                                                End If

                                                ' The active flag is read only after the OTP has
                                                ' been verified and found fresh.
                                                accountStatususerName = (dtUserOTP.Rows(0)("pun_active") & "").Trim()
                                                If (accountStatususerName = "1") Then
                                                    ' A new token is generated on every successful
                                                    ' verification. No existing token is removed on this
                                                    ' path before the insert.
                                                    dtAccount = New PortalUserBLL().GeneratingToken()
                                                    Proid = dtAccount.Rows(0)("Tok")
                                                    Device = GetHash(Proid)
                                                    OtpSecured = Device
                                                    ' The insert is keyed by the serial read from row 0.
                                                    ' The client token comes from this call's result.
                                                    dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                    otpResponse.success = True
                                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    otpResponse.message = "OTP verified successfully!"
                                                    otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                    ' As before, later rows overwrite the shared profile
                                                    ' and userId, so the response reflects the last row.
                                                    For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                        OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                        OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                        OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                        OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                        OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                        OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                        OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                        OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                        OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                        OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                        OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                        OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                        OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                        OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                        OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                        ' A missing photo gives empty strings for both URLs
                                                        ' rather than the bare servicePath.
                                                        If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                            OtpUserProfileInfo.dpUrl = ""
                                                            OtpUserProfileInfo.dpThumbUrl = ""
                                                        Else
                                                            OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                            OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                        End If

                                                        otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                        otpResponse.data.userProfile = OtpUserProfileInfo
                                                        otpResponse.errorinfo = Nothing
                                                    Next
                                                ElseIf (accountStatususerName = "0") Then
                                                    ' A non-Nothing result blocks activation and returns
                                                    ' 108 with a request to sign up again.
                                                    dtCheckExistence = (New PortalUserBLL()).CheckAnotherUserExistwithActiveAccount(Emailid, UserName)
                                                    If dtCheckExistence IsNot Nothing Then
                                                        otpResponse.success = False
                                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        otpResponse.message = ""
                                                        otpResponse.errorinfo.code = "108"
                                                        otpResponse.errorinfo.message = "Invalid account! Please sign up again."
                                                        otpResponse.data = Nothing
                                                        Return otpResponse
                                                    Else

                                                        ' Activation uses the request's mobNo even on the
                                                        ' password path, where the caller may have supplied
                                                        ' another identifier.
                                                        updateAccountStatus = New PortalUserBLL().AccountActivate(verifyOtpRequest.mobNo)

                                                        dtAccount = New PortalUserBLL().GeneratingToken()
                                                        Proid = dtAccount.Rows(0)("Tok")
                                                        Device = GetHash(Proid)
                                                        OtpSecured = Device
                                                        ' The token is inserted after activation, so the
                                                        ' account is already switched on when the token is
                                                        ' created.
                                                        dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                        otpResponse.success = True
                                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        otpResponse.message = "OTP verified successfully!"
                                                        otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                        For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                            OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                            OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                            OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                            OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                            OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                            OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                            OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                            OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                            OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                            OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                            OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                            OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                            OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                            OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                            OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                            If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                                OtpUserProfileInfo.dpUrl = ""
                                                                OtpUserProfileInfo.dpThumbUrl = ""
                                                            Else
                                                                OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                            End If

                                                            otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                            otpResponse.data.userProfile = OtpUserProfileInfo
                                                            otpResponse.errorinfo = Nothing
                                                        Next
                                                    End If

                                                End If

                                            Else
                                                ' A wrong OTP ends here with 107 and reaches the
                                                ' final Return.
                                                otpResponse.success = False
                                                otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                otpResponse.message = ""
                                                otpResponse.errorinfo.code = "107"
                                                otpResponse.errorinfo.message = "Invalid OTP!"
                                                otpResponse.data = Nothing
                                            End If
                                        Else
                                            ' Signature mismatch on the password path, reported as
                                            ' 107 Invalid OTP.
                                            otpResponse.success = False
                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            otpResponse.message = ""
                                            otpResponse.errorinfo.code = "107"
                                            otpResponse.errorinfo.message = "Invalid OTP!"
                                            otpResponse.data = Nothing
                                        End If
                                    Else
                                        ' No matching row on the password path gives the same
                                        ' sign-up message as phoneAuth.
                                        otpResponse.errorinfo.code = 102
                                        otpResponse.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                        otpResponse.message = ""
                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        otpResponse.success = False
                                        otpResponse.data = Nothing
                                    End If
                                Else
                                    ' A Nothing lookup result is handled like an empty one.
                                    otpResponse.errorinfo.code = 102
                                    otpResponse.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                    otpResponse.message = ""
                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    otpResponse.success = False
                                    otpResponse.data = Nothing
                                End If

                            ElseIf (verifyOtpRequest.loginType = "passReset") Then
                                ' The test is only against Nothing, so an empty mobNo still enters
                                ' this block and performs the lookup.
                                If verifyOtpRequest.mobNo IsNot Nothing Then
                                    dtUserOTP = New PortalUserBLL().GetUserAndOtp(verifyOtpRequest.mobNo, verifyOtpRequest.userId, verifyOtpRequest.email)
                                    If Not IsNothing(dtUserOTP) Then
                                        If (dtUserOTP.Rows.Count > 0) Then
                                            ' Here accountStatususerName holds the user name from
                                            ' puc_name. It is later passed as the user name to
                                            ' CheckAnotherUserExistwithActiveAccount, while the
                                            ' active flag goes into accountStatus.
                                            accountStatususerName = dtUserOTP.Rows(0)("puc_name").ToString.Trim()
                                            Dim Emailid As String = dtUserOTP.Rows(0)("ptc_email").ToString.Trim()
                                            PuSlNo = (dtUserOTP.Rows(0)("pun_slno") & "").Trim()
                                            Dim otp As String = (dtUserOTP.Rows(0)("ppc_otp") & "").Trim()
                                            Dim otpGenTime As String = (dtUserOTP.Rows(0)("ppd_otpgentime") & "").Trim()

                                            ' The reset path uses the same signature formula, so
                                            ' the client sends the same kind of signature as for
                                            ' login.
                                            shaSignature = "<OTP_SIGNATURE_SECRET>" + PuSlNo + otpGenTime + otp
                                            VerifySignature = GetHash(shaSignature)
                                            receivedSignature = verifyOtpRequest.otpSignature
                                            If (receivedSignature = VerifySignature) Then

                                                If (otp = verifyOtpRequest.otp) Then
                                                    ' The active flag is read before the expiry check
                                                    ' but is used only after the OTP has been found
                                                    ' fresh.
                                                    accountStatus = (dtUserOTP.Rows(0)("pun_active") & "").Trim()
                                                    Dim DateStrCheck As String

                                                    DateStrCheck = otpGenTime
                                                    TargetDT = CDate(DateStrCheck)
                                                    Dim timeinterval As TimeSpan = DateTime.Now.Subtract(TargetDT)
                                                    ' Same strict 300-second window. An expired OTP
                                                    ' returns before any token is deleted or password
                                                    ' changed.
                                                    If (timeinterval.TotalSeconds > 300) Then
                                                        otpResponse.success = False
                                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        otpResponse.message = ""
                                                        otpResponse.errorinfo.code = "104"
                                                        otpResponse.errorinfo.message = "OTP expired!"
                                                        otpResponse.data = Nothing
                                                        Return otpResponse
                                                    End If
                                                    ' For an active account the token is replaced and
                                                    ' the password updated without any activation step.
                                                    If (accountStatus = "1") Then
                                                        ' The new token is generated and hashed before the
                                                        ' old ones are touched.
                                                        dtAccount = New PortalUserBLL().GeneratingToken()
                                                        Proid = dtAccount.Rows(0)("Tok")
                                                        Device = GetHash(Proid)
                                                        OtpSecured = Device
                                                        ' DeleteUserToken runs before InsertAppToken, so
                                                        ' whatever it removes for this serial cannot include
                                                        ' the token inserted on the next line.
                                                        deleteToken = New PortalUserBLL().DeleteUserToken(PuSlNo)
                                                        dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                        ' newPassword is not among the six counted fields,
                                                        ' so it can reach this call as Nothing. The boolean
                                                        ' result decides whether a success response is
                                                        ' built.
                                                        updatePaymentResult = (New PortalUserBLL()).UpdatePasswordAgainstMobile(If(String.IsNullOrEmpty(verifyOtpRequest.mobNo), verifyOtpRequest.mobNo, dtUserOTP.Rows(0)("ptc_mobile").ToString.Trim()), verifyOtpRequest.newPassword, If(String.IsNullOrEmpty(verifyOtpRequest.email), verifyOtpRequest.email, Emailid))
                                                        ' The token has already been inserted before this
                                                        ' result is tested, so the insert stands whether or
                                                        ' not the password update succeeded.
                                                        If updatePaymentResult Then

                                                            otpResponse.success = True
                                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                            ' The success message names the password change
                                                            ' rather than OTP verification, but the token and
                                                            ' profile are returned as on the login paths.
                                                            otpResponse.message = "Password changed successfully!"
                                                            otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                            ' The profile loop matches the login paths, with the
                                                            ' last row winning when several are returned.
                                                            For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                                OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                                OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                                OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                                OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                                OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                                OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                                OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                                OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                                OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                                OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                                OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                                OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                                OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                                OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                                OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                                If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                                    OtpUserProfileInfo.dpUrl = ""
                                                                    OtpUserProfileInfo.dpThumbUrl = ""
                                                                Else
                                                                    OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                    OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                End If

                                                                otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                                otpResponse.data.userProfile = OtpUserProfileInfo
                                                                otpResponse.errorinfo = Nothing
                                                            Next
                                                        End If
                                                    ElseIf (accountStatus = 0) Then
                                                        ' The user name passed here is the puc_name value
                                                        ' held in accountStatususerName, paired with the
                                                        ' stored email.
                                                        dtCheckExistence = (New PortalUserBLL()).CheckAnotherUserExistwithActiveAccount(Emailid, accountStatususerName)
                                                        ' Any non-Nothing result stops the reset with 108
                                                        ' before activation, token or password are touched.
                                                        If dtCheckExistence IsNot Nothing Then
                                                            otpResponse.success = False
                                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                            otpResponse.message = ""
                                                            otpResponse.errorinfo.code = "108"
                                                            otpResponse.errorinfo.message = "Invalid account! Please sign up again."
                                                            otpResponse.data = Nothing
                                                            Return otpResponse
                                                        Else

                                                            ' Activation by request mobNo precedes token
                                                            ' issuance and the password update.
                                                            updateAccountStatus = New PortalUserBLL().AccountActivate(verifyOtpRequest.mobNo)

                                                            ' On this inactive-account path no DeleteUserToken
                                                            ' call is made before the insert.
                                                            dtAccount = New PortalUserBLL().GeneratingToken()
                                                            Proid = dtAccount.Rows(0)("Tok")
                                                            Device = GetHash(Proid)
                                                            OtpSecured = Device
                                                            dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                            ' The password update follows activation and token
                                                            ' insertion, and its result gates the success
                                                            ' response.
                                                            updatePaymentResult = (New PortalUserBLL()).UpdatePasswordAgainstMobile(If(String.IsNullOrEmpty(verifyOtpRequest.mobNo), verifyOtpRequest.mobNo, dtUserOTP.Rows(0)("ptc_mobile").ToString.Trim()), verifyOtpRequest.newPassword, If(String.IsNullOrEmpty(verifyOtpRequest.email), verifyOtpRequest.email, Emailid))
                                                            If updatePaymentResult Then

                                                                ' The success response mirrors the active-account
                                                                ' reset response.
                                                                otpResponse.success = True
                                                                otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                                otpResponse.message = "Password changed successfully!"
                                                                otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                                For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                                    OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                                    OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                                    OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                                    OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                                    OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                                    OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                                    OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                                    OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                                    OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                                    OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                                    OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                                    OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                                    OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                                    OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                                    OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                                    If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                                        OtpUserProfileInfo.dpUrl = ""
                                                                        OtpUserProfileInfo.dpThumbUrl = ""
                                                                    Else
                                                                        OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                        OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                    End If

                                                                    otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                                    otpResponse.data.userProfile = OtpUserProfileInfo
                                                                    otpResponse.errorinfo = Nothing
                                                                Next
                                                            End If
                                                        End If

                                                    End If

                                                Else
                                                    ' Wrong OTP on the mobile reset path gives 107 with
                                                    ' no early return.
                                                    otpResponse.success = False
                                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    otpResponse.message = ""
                                                    otpResponse.errorinfo.code = "107"
                                                    otpResponse.errorinfo.message = "Invalid OTP!"
                                                    otpResponse.data = Nothing
                                                End If
                                            Else
                                                ' Signature mismatch on the mobile reset path gives
                                                ' 107.
                                                otpResponse.success = False
                                                otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                otpResponse.message = ""
                                                otpResponse.errorinfo.code = "107"
                                                otpResponse.errorinfo.message = "Invalid OTP!"
                                                otpResponse.data = Nothing
                                            End If
                                        Else
                                            ' No matching row gives the mobile-number sign-up
                                            ' message.
                                            otpResponse.errorinfo.code = 102
                                            otpResponse.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                            otpResponse.message = ""
                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            otpResponse.success = False
                                            otpResponse.data = Nothing
                                        End If
                                    Else
                                        ' A Nothing table from the lookup gives the same message.
                                        otpResponse.errorinfo.code = 102
                                        otpResponse.errorinfo.message = "Mobile Number does not exist. Please sign up before you can sign in"
                                        otpResponse.message = ""
                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        otpResponse.success = False
                                        otpResponse.data = Nothing
                                    End If
                                End If



                                ' The email block is not tied to the mobile block's outcome. It
                                ' runs whenever email is not Nothing, including after the mobile
                                ' block has already set the response.
                                If verifyOtpRequest.email IsNot Nothing Then
                                    ' The lookup again takes all three identifiers, so a request
                                    ' with both mobNo and email performs the lookup twice.
                                    dtUserOTP = New PortalUserBLL().GetUserAndOtp(verifyOtpRequest.mobNo, verifyOtpRequest.userId, verifyOtpRequest.email)
                                    If Not IsNothing(dtUserOTP) Then
                                        If (dtUserOTP.Rows.Count > 0) Then

                                            ' Unlike the other branches, the active flag is
                                            ' checked before the signature. An inactive account
                                            ' gets 102 without any OTP verification.
                                            accountStatus = (dtUserOTP.Rows(0)("pun_active") & "").Trim()
                                            If accountStatus = "1" Then
                                                ' The serial is read only once the account is known
                                                ' to be active, and it feeds the hash, token
                                                ' deletion and token insertion.
                                                PuSlNo = (dtUserOTP.Rows(0)("pun_slno") & "").Trim()
                                                ' mobno is the stored mobile number, one of the
                                                ' values offered to UpdatePasswordAgainstMobile
                                                ' below.
                                                Dim mobno As String = (dtUserOTP.Rows(0)("ptc_mobile") & "").Trim()
                                                Dim otp As String = (dtUserOTP.Rows(0)("ppc_otp") & "").Trim()
                                                Dim otpGenTime As String = (dtUserOTP.Rows(0)("ppd_otpgentime") & "").Trim()

                                                ' Same signature formula as the other branches,
                                                ' built from the row found by the email lookup.
                                                shaSignature = "<OTP_SIGNATURE_SECRET>" + PuSlNo + otpGenTime + otp
                                                VerifySignature = GetHash(shaSignature)
                                                receivedSignature = verifyOtpRequest.otpSignature
                                                ' A signature mismatch gives 107, the same as in the
                                                ' mobile reset block.
                                                If (receivedSignature = VerifySignature) Then

                                                    If (otp = verifyOtpRequest.otp) Then
                                                        Dim DateStrCheck As String

                                                        DateStrCheck = otpGenTime
                                                        ' A generation time that CDate cannot read throws
                                                        ' and ends in the 500 response.
                                                        TargetDT = CDate(DateStrCheck)
                                                        Dim timeinterval As TimeSpan = DateTime.Now.Subtract(TargetDT)
                                                        ' Same strict 300-second limit. An expired OTP
                                                        ' returns before any token or password change.
                                                        If (timeinterval.TotalSeconds > 300) Then
                                                            otpResponse.success = False
                                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                            otpResponse.message = ""
                                                            otpResponse.errorinfo.code = "104"
                                                            otpResponse.errorinfo.message = "OTP expired!"
                                                            otpResponse.data = Nothing
                                                            Return otpResponse
                                                        End If
                                                        ' No activation step exists in this block, since
                                                        ' only active accounts reach it.
                                                        dtAccount = New PortalUserBLL().GeneratingToken()
                                                        Proid = dtAccount.Rows(0)("Tok")
                                                        Device = GetHash(Proid)
                                                        OtpSecured = Device
                                                        ' Deleting before inserting means the token created
                                                        ' on the next line is the one left for this serial
                                                        ' by this call.
                                                        deleteToken = New PortalUserBLL().DeleteUserToken(PuSlNo)
                                                        dtinvoiceAudit = New PortalUserBLL().InsertAppToken(OtpSecured, PuSlNo)
                                                        ' The password update runs after the new token is
                                                        ' stored. Only a true result leads to the success
                                                        ' fields being set.
                                                        updatePaymentResult = (New PortalUserBLL()).UpdatePasswordAgainstMobile(If(String.IsNullOrEmpty(verifyOtpRequest.mobNo), verifyOtpRequest.mobNo, mobno), verifyOtpRequest.newPassword, If(String.IsNullOrEmpty(verifyOtpRequest.email), verifyOtpRequest.email, dtUserOTP.Rows(0)("ptc_email").ToString.Trim()))
                                                        If updatePaymentResult Then

                                                            otpResponse.success = True
                                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                            otpResponse.message = "Password changed successfully!"
                                                            otpResponse.data.userToken = dtinvoiceAudit.Rows(0)("apc_token").ToString.Trim
                                                            ' As in the other branches, the shared profile and
                                                            ' userId take the values of the last row returned.
                                                            For i As Integer = 0 To dtUserOTP.Rows.Count - 1

                                                                OtpUserProfileInfo.name = dtUserOTP.Rows(i)("ptc_ptname").ToString.Trim()
                                                                OtpUserProfileInfo.userName = dtUserOTP.Rows(i)("puc_name").ToString.Trim()
                                                                OtpUserProfileInfo.saCode = dtUserOTP.Rows(i)("sa_code").ToString.Trim()
                                                                OtpUserProfileInfo.saDescription = dtUserOTP.Rows(i)("sac_desc").ToString.Trim()
                                                                OtpUserProfileInfo.saAlias = dtUserOTP.Rows(i)("sac_alias").ToString.Trim()
                                                                OtpUserProfileInfo.MRDNumber = dtUserOTP.Rows(i)("pt_no").ToString.Trim()
                                                                OtpUserProfileInfo.gender = dtUserOTP.Rows(i)("ptc_sex").ToString.Trim()
                                                                OtpUserProfileInfo.email = dtUserOTP.Rows(i)("ptc_email").ToString.Trim
                                                                OtpUserProfileInfo.mobNo = dtUserOTP.Rows(i)("ptc_mobile").ToString.Trim()
                                                                OtpUserProfileInfo.dateOfBirth = dtUserOTP.Rows(i)("ptd_dob").ToString.Trim()
                                                                OtpUserProfileInfo.address1 = dtUserOTP.Rows(i)("ptc_loadd1").ToString.Trim()
                                                                OtpUserProfileInfo.address2 = dtUserOTP.Rows(i)("ptc_loadd2").ToString.Trim()
                                                                OtpUserProfileInfo.address3 = dtUserOTP.Rows(i)("ptc_loadd3").ToString.Trim()
                                                                OtpUserProfileInfo.address4 = dtUserOTP.Rows(i)("ptc_loadd4").ToString.Trim()
                                                                OtpUserProfileInfo.pinCode = dtUserOTP.Rows(i)("ptc_lopin").ToString.Trim()
                                                                If dtUserOTP.Rows(i)("ptphoto").ToString = "" Then
                                                                    OtpUserProfileInfo.dpUrl = ""
                                                                    OtpUserProfileInfo.dpThumbUrl = ""
                                                                Else
                                                                    OtpUserProfileInfo.dpUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                    OtpUserProfileInfo.dpThumbUrl = servicePath & dtUserOTP.Rows(i)("ptphoto").ToString.Trim()
                                                                End If

                                                                otpResponse.data.userId = dtUserOTP.Rows(i)("pun_slno").ToString.Trim()
                                                                otpResponse.data.userProfile = OtpUserProfileInfo
                                                                otpResponse.errorinfo = Nothing
                                                            Next

                                                        End If
                                                    Else
                                                        ' Wrong OTP on the email reset path gives 107.
                                                        otpResponse.success = False
                                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                        otpResponse.message = ""
                                                        otpResponse.errorinfo.code = "107"
                                                        otpResponse.errorinfo.message = "Invalid OTP!"
                                                        otpResponse.data = Nothing
                                                    End If
                                                Else
                                                    ' Signature mismatch on the email reset path gives
                                                    ' 107.
                                                    otpResponse.success = False
                                                    otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    otpResponse.message = ""
                                                    otpResponse.errorinfo.code = "107"
                                                    otpResponse.errorinfo.message = "Invalid OTP!"
                                                    otpResponse.data = Nothing
                                                End If
                                            Else
                                                ' Reuses code 102 with a different message for an
                                                ' account that exists but is not active.
                                                otpResponse.errorinfo.code = 102
                                                otpResponse.errorinfo.message = "Please verify your account using mobile number "
                                                otpResponse.message = ""
                                                otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                otpResponse.success = False
                                                otpResponse.data = Nothing
                                            End If
                                        Else
                                            ' No matching row for the email gives 102 with an
                                            ' email-specific sign-up message.
                                            otpResponse.errorinfo.code = 102
                                            otpResponse.errorinfo.message = "Email Id does not exist. Please sign up before you can sign in"
                                            otpResponse.message = ""
                                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                            otpResponse.success = False
                                            otpResponse.data = Nothing
                                        End If
                                    Else
                                        ' A Nothing lookup result gets the same email sign-up
                                        ' message.
                                        otpResponse.errorinfo.code = 102
                                        otpResponse.errorinfo.message = "Email Id does not exist. Please sign up before you can sign in"
                                        otpResponse.message = ""
                                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        otpResponse.success = False
                                        otpResponse.data = Nothing
                                    End If
                                End If

                            End If

                        Else
                            ' Reached when fewer than five of the six fields are filled. No log
                            ' entry is written for these requests.
                            otpResponse.errorinfo.code = 102
                            otpResponse.errorinfo.message = "Invalid request"
                            otpResponse.message = ""
                            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            otpResponse.success = False
                            otpResponse.data = Nothing
                        End If
                    Else
                        ' Reached when VerifyAppToken returns false for a non-empty token. It
                        ' gives the same 101 code as a missing header.
                        otpResponse.errorinfo.code = 101
                        otpResponse.errorinfo.message = "Authentication Failed"
                        otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        otpResponse.success = False
                        otpResponse.data = Nothing
                    End If
                End If
            End If
            ' Single exit for every path that did not return early, whatever state the chosen
            ' branch left in the response.
            Return otpResponse
        Catch ex As Exception
            ' The log line combines the current method name, the exception message, the raw
            ' request URL and the exception source, taken from HttpContext.Current.
            _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message _
                                    & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            ' errorinfo can be Nothing here because the success loops clear it. A fresh response's
            ' errorinfo is borrowed so the code and message can be set.
            If otpResponse.errorinfo Is Nothing Then otpResponse.errorinfo = New VerifyOtpResponse().errorinfo
            ' Any exception is reported as 500, replacing any success flag, token or profile
            ' already placed in the response.
            otpResponse.errorinfo.code = 500
            otpResponse.errorinfo.message = "Internal Server Error"
            otpResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            otpResponse.success = False
            ' data is cleared so that a partly filled token or profile is not returned with the
            ' error.
            otpResponse.data = Nothing
            Return otpResponse

        End Try
    End Function
End Class

End Namespace

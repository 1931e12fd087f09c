' Handles the patient app's sign-in and sign-up calls over WCF. Each call first checks an
' "app-token" HTTP header through PortalUserBLL before it touches any account data. Login checks
' the supplied credentials. On a match it generates and stores a hashed token, reads the
' hospital's OTP setting and the patient record, and then returns either a bare OTP prompt or a
' full profile with a user token. UserSignUp validates the required fields in a fixed order,
' normalises the patient number and asks PortalUserBLL for a verdict string; it saves the account
' only when that verdict is "NotExisting". Both methods report failure the same way: success
' False, a numeric errorinfo code with a message, and null data. Any exception is logged and
' turned into code 500.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Web.Script.Serialization
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web
Imports System.IO.File
Imports System.Net.Mail
Imports System.Math
Imports System.Reflection

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        'Function for login
        Public Function Login(ByVal loginRequest As LoginRequest) As logindto Implements IPatientAPI.Login

            ' Login always answers with a logindto instead of throwing. The DataTables below are
            ' filled by successive PortalUserBLL calls and are mostly read only at Rows(0). An
            ' empty table makes that index throw, and the Catch turns that into a code 500
            ' response.
            Dim logindtom As New logindto
            Dim logininfom As New logininfo
            Dim dtusernamePwd As New DataTable
            Dim dtgeneratingToken As New DataTable
            Dim Dtpass As New DataTable
            Dim dtAppToken As New DataTable
            Dim dtCategory As New DataTable
            Dim dtOpt As New DataTable
            Dim dtHospital As New DataTable
            Dim isAppToken As Boolean = False
            Dim verifyUserNamePwd As Boolean = False
            ' This profile name is passed to GetImagePath to get the base path that is put in
            ' front of every photo file name in the profile loop.
            Dim profile As String = "PatientApp"
            Try

                'Checking the app token

                Dim strAppToken As String = CType(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                ' The header lookup yields Nothing when the client sends no app-token. Turning it
                ' into an empty string lets the length check below reject it with code 101 instead
                ' of failing on Trim.
                If IsNothing(strAppToken) Then
                    strAppToken = ""
                End If
                ' A whitespace-only token counts as missing because its length is measured after
                ' Trim. This early exit does not fill apiVersion, unlike the later failure
                ' responses.
                If strAppToken.Trim.Length <= 0 Then
                    logindtom.errorinfo.code = 101
                    logindtom.errorinfo.message = "Authentication Failed"
                    logindtom.success = False
                    logindtom.data = Nothing
                    Return logindtom
                End If


                Dim UserImagePath As String

                'verifying app token if right the execution will get into this block

                If strAppToken.Trim.Length >= 0 Then
                    ' Only a non-blank token gets here, because the block above has already
                    ' returned for blank ones. A False result from VerifyAppToken leads to the
                    ' same 101 "Authentication Failed" response at the end of this If.
                    isAppToken = New PortalUserBLL().VerifyAppToken(strAppToken, "AppToken")

                    'app token verification  execution will enter in if part  if verify app token function returns true
                    If isAppToken = True Then
                        ' userlogin returns a table whose CNT column in the first row encodes the
                        ' outcome: 0 means the user does not exist (code 102), 1 means a wrong
                        ' password (code 107), and 2 means valid credentials. Any other CNT value
                        ' matches none of the three branches, so the method returns the logindto
                        ' as it was first built.
                        dtusernamePwd = New PortalUserBLL().userlogin(loginRequest.userName, loginRequest.password)

                        If dtusernamePwd.Rows(0)("CNT") = 0 Then
                            logindtom.success = False
                            logindtom.errorinfo.code = 102
                            logindtom.apiVersion = AssemblyInfo.GetVersionNumber()
                            logindtom.errorinfo.message = "User does not exist.Please sign up before you can sign in"
                            logindtom.data = Nothing
                            Return logindtom

                        ElseIf dtusernamePwd.Rows(0)("CNT") = 1 Then
                            logindtom.errorinfo.code = 107
                            logindtom.errorinfo.message = "Invalid username or password"
                            logindtom.apiVersion = AssemblyInfo.GetVersionNumber()
                            logindtom.success = False
                            logindtom.data = Nothing
                            Return logindtom


                        ElseIf dtusernamePwd.Rows(0)("CNT") = 2 Then
                            ' The image base path is fetched first on success because the profile
                            ' loop further down puts it in front of each photo file name.
                            UserImagePath = New PortalUserBLL().GetImagePath(profile)
                            logindtom.success = True
                            logindtom.apiVersion = AssemblyInfo.GetVersionNumber()
                            ' errorinfo is cleared here. If any later step throws, the Catch
                            ' therefore finds it Nothing and rebuilds the whole logindto before
                            ' writing code 500.
                            logindtom.errorinfo = Nothing

                            'Generating OTP and links for verification
                            dtgeneratingToken = New PortalUserBLL().GeneratingToken()
                            Dim strToken As String = CType(dtgeneratingToken.Rows(0)("Tok"), String)
                            dtOpt = CType(New PortalUserBLL().GeneratingOtp(), DataTable)

                            Dim strOtp As String = CType(dtOpt.Rows(0)("otp"), String)

                            Dim HashString As String
                            HashString = GetHash(strToken)


                            Dim strAppTokenverify As String
                            strAppTokenverify = HashString
                            ' SelectToken looks up the row for the user name. strPassword receives
                            ' its PUN_SLNO value, which InsertAppToken pairs with the hashed
                            ' token.
                            Dtpass = New PortalUserBLL().SelectToken(loginRequest.userName)

                            Dim strPassword As String
                            strPassword = CType(Dtpass.Rows(0)("PUN_SLNO"), String)
                            dtAppToken = CType(New PortalUserBLL().InsertAppToken(strAppTokenverify, strPassword), DataTable)

                            'hospital detail Selection
                            dtHospital = New PortalUserBLL().Selecthospital()
                            Dim strHospcode As String = CType(dtHospital.Rows(0)("ho_code"), String)
                            dtCategory = New PortalUserBLL().GetOtpMandatory(strHospcode)
                            Dim strCategory As String = CType(dtCategory.Rows(0)("op"), String)
                            If strCategory = "N" Then
                                logindtom.data.OTPMandatory = False
                            ElseIf strCategory = "Y" Then
                                logindtom.data.OTPMandatory = True
                            End If

                            'Getting patient details
                            Dim strPatientNo As String
                            Dim InActiveStatus As String

                            ' puc_ptno is tested through ToString because a database null becomes
                            ' an empty string there, whereas CType on DBNull would throw. A
                            ' missing patient number is therefore passed on as "".
                            If dtusernamePwd.Rows(0)("puc_ptno").ToString.Length > 0 Then
                                strPatientNo = CType(dtusernamePwd.Rows(0)("puc_ptno"), String)
                            Else
                                strPatientNo = ""
                            End If
                            Dim dtpatientdetails As DataTable
                            ' The pun_active flag from this lookup and the hospital's OTP setting
                            ' together decide whether the client gets an OTP prompt or the full
                            ' profile below.
                            dtpatientdetails = New PortalUserBLL().patientdetails(loginRequest.userName, loginRequest.password, strPatientNo)

                            ' When OTP is mandatory, both active and inactive accounts get only
                            ' the mobile number and userId, with OTPMandatory True and no profile
                            ' or token. An account with pun_active 1 returns right here; any other
                            ' value falls through to the final Return with the same fields.
                            ' InActiveStatus is a String compared with the number 1 through
                            ' late-bound conversion.
                            If strCategory = "Y" Then

                                InActiveStatus = dtpatientdetails.Rows(0)("pun_active")
                                If InActiveStatus = 1 Then
                                    logindtom.data.mobNo = dtpatientdetails.Rows(0)("ptc_mobile").ToString.Trim()
                                    logindtom.data.userProfile = Nothing
                                    logindtom.data.OTPMandatory = True
                                    logindtom.data.userId = dtpatientdetails.Rows(0)("pun_slno").ToString.Trim()
                                    Return logindtom
                                Else
                                    logindtom.data.mobNo = dtpatientdetails.Rows(0)("ptc_mobile").ToString.Trim()
                                    logindtom.data.userProfile = Nothing
                                    logindtom.data.OTPMandatory = True
                                    logindtom.data.userId = dtpatientdetails.Rows(0)("pun_slno").ToString.Trim()
                                End If

                            ElseIf strCategory = "N" Then

                                InActiveStatus = dtpatientdetails.Rows(0)("pun_active")
                                If InActiveStatus = 0 Then
                                    logindtom.data.mobNo = dtpatientdetails.Rows(0)("ptc_mobile").ToString.Trim()
                                    logindtom.data.userProfile = Nothing
                                    logindtom.data.OTPMandatory = True
                                    logindtom.data.userId = dtpatientdetails.Rows(0)("pun_slno").ToString.Trim()
                                    Return logindtom
                                Else
                                    'token
                                    logindtom.data.userToken = dtAppToken.Rows(0)("apc_token").ToString.Trim()
                                    Dim i As Integer = 0
                                    ' Every row rewrites the same logininfom object and the same
                                    ' userId, so when several rows come back, the profile reflects
                                    ' the last one. For example, rows for patient numbers A and
                                    ' then B leave MRDNumber set to B.
                                    For i = 0 To dtpatientdetails.Rows.Count - 1
                                        logininfom.name = dtpatientdetails.Rows(i)("ptc_ptname").ToString.Trim()
                                        logininfom.userName = dtpatientdetails.Rows(i)("puc_name").ToString.Trim()
                                        logininfom.saCode = dtpatientdetails.Rows(i)("sa_code").ToString.Trim()
                                        logininfom.saDescription = dtpatientdetails.Rows(i)("sac_desc").ToString.Trim()
                                        logininfom.saAlias = dtpatientdetails.Rows(i)("sac_alias").ToString.Trim()
                                        logininfom.MRDNumber = dtpatientdetails.Rows(i)("pt_no").ToString.Trim()
                                        logininfom.gender = dtpatientdetails.Rows(i)("ptc_sex").ToString.Trim()
                                        logininfom.email = dtpatientdetails.Rows(i)("ptc_email").ToString.Trim()
                                        logininfom.mobNo = dtpatientdetails.Rows(i)("ptc_mobile").ToString.Trim()
                                        logindtom.data.mobNo = dtpatientdetails.Rows(i)("ptc_mobile").ToString.Trim()
                                        logininfom.dateOfBirth = dtpatientdetails.Rows(i)("ptd_dob").ToString.Trim()
                                        logininfom.address1 = dtpatientdetails.Rows(i)("ptc_loadd1").ToString.Trim()
                                        logininfom.address2 = dtpatientdetails.Rows(i)("ptc_loadd2").ToString.Trim()
                                        logininfom.address3 = dtpatientdetails.Rows(i)("ptc_loadd3").ToString.Trim()
                                        logininfom.address4 = dtpatientdetails.Rows(i)("ptc_loadd4").ToString.Trim()
                                        logininfom.pinCode = dtpatientdetails.Rows(i)("ptc_lopin").ToString.Trim()
                                        ' An empty or database-null photo value gives empty URLs
                                        ' for both fields. Otherwise both URLs are the base path
                                        ' followed by the trimmed file name: base "img/" and
                                        ' "p1.jpg" give "img/p1.jpg" for both the image and the
                                        ' thumbnail.
                                        If dtpatientdetails.Rows(i)("ptphoto").ToString = "" Then
                                            logininfom.dpUrl = ""
                                            logininfom.dpThumbUrl = ""
                                        Else
                                            logininfom.dpUrl = UserImagePath + dtpatientdetails.Rows(i)("ptphoto").ToString.Trim()
                                            logininfom.dpThumbUrl = UserImagePath + dtpatientdetails.Rows(i)("ptphoto").ToString().Trim()
                                        End If


                                        logindtom.data.userId = dtpatientdetails.Rows(i)("pun_slno").ToString.Trim()
                                        logindtom.data.userProfile = logininfom
                                        logindtom.errorinfo = Nothing

                                    Next


                                End If

                            End If

                        End If

                    Else
                        ' A token that fails verification gets the same 101 code as a missing one,
                        ' but this branch also fills apiVersion.
                        logindtom.errorinfo.code = 101
                        logindtom.errorinfo.message = "Authentication Failed"
                        logindtom.apiVersion = AssemblyInfo.GetVersionNumber()
                        logindtom.success = False
                        logindtom.data = Nothing
                    End If

                End If
            Catch ex As Exception
                ' The log entry combines the method name, the exception message, the request's raw
                ' URL taken from HttpContext.Current, and the exception source.
                _genFun.AddToLogFile("method name : " + MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                ' errorinfo is Nothing whenever the exception happened after the success branch
                ' cleared it. Replacing the whole logindto then supplies a fresh errorinfo to
                ' write into, and any partially filled fields are dropped along with it.
                If IsNothing(logindtom.errorinfo) Then
                    logindtom = New logindto
                End If
                logindtom.errorinfo.code = 500
                logindtom.errorinfo.message = "internal server error"
                logindtom.apiVersion = AssemblyInfo.GetVersionNumber()
                logindtom.success = False
                logindtom.data = Nothing


            End Try

            ' The success paths that do not return early come here, and so does the Catch. The
            ' same object therefore carries every outcome that reaches this point.
            Return logindtom
        End Function

        ''' <summary>
        ''' UserSignUp checks the app token and then validates the fields in a fixed order. It
        ''' returns at the first failure with code 102 and a message naming that field, so a client
        ''' learns of one problem per call. Count gains one for each check passed, nine in all
        ''' including the saCode lookup, and must be at least 9 before the account is verified and
        ''' saved.
        ''' </summary>
        Public Function UserSignUp(ByVal signUpRequest As SignupRequest) As signupdto Implements IPatientAPI.UserSignUp
            Dim signupdto As New signupdto
            Dim signupinfo As New signupinfo
            Dim dtsignUpVerification As New DataTable
            Dim reason As String
            Dim isAppToken As Boolean = False
            Dim verifySaCode As Boolean = False
            Dim Count As Integer = 0

            Try

                'Checking the app token
                Dim strAppToken As String = CType(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                ' A missing header is treated exactly as in Login: it becomes an empty string, and
                ' the blank check that follows rejects it with code 101 and no apiVersion.
                If IsNothing(strAppToken) Then
                    strAppToken = ""
                End If
                If strAppToken.Trim.Length <= 0 Then
                    signupdto.errorinfo.code = 101
                    signupdto.errorinfo.message = "Authentication Failed"
                    signupdto.success = False
                    signupdto.data = Nothing
                    Return signupdto
                End If

                ' Only a non-blank header reaches this point. As in Login, a False result from
                ' VerifyAppToken ends in the 101 response near the end of the method.
                If strAppToken.Trim.Length >= 0 Then

                    'verifying app token if right the execution will get into this block
                    isAppToken = New PortalUserBLL().VerifyAppToken(strAppToken, "AppToken")

                    'app token verification  execution will enter in if part  if verify app token function returns true
                    If isAppToken = True Then

                        'mobile no field is empty
                        If signUpRequest.mobNo Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "Please enter mobile number"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If
                        ' The mobile number is rejected only when it is Nothing or has length 0.
                        ' Its length is not trimmed, so a value made of spaces passes here, unlike
                        ' the user name, name, gender, address, password and saCode checks below.
                        If signUpRequest.mobNo.Length = 0 Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "Please enter mobile number"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto

                        End If
                        Count = Count + 1


                        'dob null validation
                        If signUpRequest.dateOfBirth Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter date of birth "
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If
                        Count = Count + 1

                        If signUpRequest.userName Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter user name"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto

                        Else
                            'userid validation
                            If signUpRequest.userName.Trim().Length = 0 Then
                                signupdto.errorinfo.code = 102
                                signupdto.errorinfo.message = "please enter user name"
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.success = False
                                signupdto.data = Nothing
                                Return signupdto
                            End If
                        End If
                        Count = Count + 1


                        'Email mandatoty validation
                        Dim appsettings As DataTable = New PortalUserBLL().GetMobAppSettings("PatientApp")
                        If appsettings.Rows(0)("MSC_SIGNUPEMAILMANDATORY").ToString = "Y" Then

                            If signUpRequest.email Is Nothing Then
                                signupdto.errorinfo.code = 102
                                signupdto.errorinfo.message = "please enter email"
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.success = False
                                signupdto.data = Nothing
                                Return signupdto
                            End If

                            If signUpRequest.email.Trim.Length = 0 Then
                                signupdto.errorinfo.code = 102
                                signupdto.errorinfo.message = "please enter email"
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.success = False
                                signupdto.data = Nothing
                                Return signupdto
                            End If
                            Count = Count + 1
                        Else
                            Count = Count + 1
                        End If

                        'name null vaidation
                        If signUpRequest.name Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter name"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        ElseIf signUpRequest.name.Trim().Length = 0 Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter name"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto

                        End If
                        Count = Count + 1


                        'gender null validation
                        If signUpRequest.gender Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter gender"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        ElseIf signUpRequest.gender.Trim().Length = 0 Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter gender"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If

                        Count = Count + 1

                        If signUpRequest.address1 Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter adress1"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        ElseIf signUpRequest.address1.Trim().Length = 0 Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter adress1"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If
                        Count = Count + 1
                        If signUpRequest.password Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter password"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If
                        If signUpRequest.password.Trim().Length = 0 Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter password"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If
                        Count = Count + 1

                        ' saCode must be neither Nothing nor blank after trimming, and
                        ' VerifySaCode must accept it. Only then is the ninth increment made; an
                        ' unknown code returns "Sacode does not exist" with code 102.
                        If signUpRequest.saCode Is Nothing Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter sacode"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        End If

                        If signUpRequest.saCode.Trim().Length = 0 Then
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "please enter sacode"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                            Return signupdto
                        Else
                            verifySaCode = New PortalUserBLL().VerifySaCode(signUpRequest.saCode)

                            If verifySaCode = True Then
                                Count = Count + 1
                            Else
                                verifySaCode = False
                                signupdto.errorinfo.code = 102
                                signupdto.errorinfo.message = "Sacode does not exist"
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.success = False
                                signupdto.data = Nothing
                                Return signupdto
                            End If
                        End If

                        ' pinCode is optional: Nothing skips the check entirely. A value longer
                        ' than six characters after trimming is rejected, so "1234567" fails and
                        ' "560001" passes. The characters are not checked for being digits.
                        If signUpRequest.pinCode Is Nothing Then
                            'Postbox Number validation
                        Else
                            'Pincode validation
                            If signUpRequest.pinCode.Trim.Length > 6 Then
                                signupdto.errorinfo.code = 102
                                signupdto.errorinfo.message = "Post box number should not be more than 6 digits"
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.success = False
                                signupdto.data = Nothing
                                Return signupdto
                            End If
                        End If

                        ' Every check above either returns or adds one to Count, so a request
                        ' whose fields were all accepted arrives here with Count equal to 9.
                        If Count >= 9 Then
                            ' A request without MRDNo is treated as an empty value. A trimmed
                            ' length of exactly 10, or an empty
                            ' value, is passed on unchanged. Any other length, e.g. "4521", is
                            ' rewritten by PatientNoConvert.
                            If IsNothing(signUpRequest.MRDNo) Then
                                signUpRequest.MRDNo = ""
                            End If
                            ' Both conditions joined by And are evaluated, which is harmless here
                            ' because MRDNo was made non-null just above. Appending "" turns a
                            ' Nothing result from PatientNoConvert into an empty string.
                            If signUpRequest.MRDNo.Trim.Length <> 10 And signUpRequest.MRDNo.Trim.Length > 0 Then
                                signUpRequest.MRDNo = New PortalUserBLL().PatientNoConvert(signUpRequest.MRDNo) + ""
                            End If
                            ' UserSignUpVerification returns a verdict string, and each known
                            ' value maps to its own code and message. "User", "NoMrd",
                            ' "NoMrdAndDob" and "MobAndMrd" all share code 103, so clients can
                            ' tell them apart only by the message. An unrecognised verdict matches
                            ' no branch and reaches the final Return with signupdto unchanged.
                            reason = New PortalUserBLL().UserSignUpVerification(signUpRequest.mobNo, signUpRequest.email,
                                                                  signUpRequest.name, signUpRequest.dateOfBirth,
                                                                  signUpRequest.gender, signUpRequest.userName,
                                                                  signUpRequest.password, signUpRequest.address1,
                                                                  signUpRequest.address2, signUpRequest.address3,
                                                                  signUpRequest.address4, signUpRequest.pinCode,
                                                                  signUpRequest.saCode, signUpRequest.MRDNo)


                            If reason = "User" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 103
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "User name already exist"
                                signupdto.data = Nothing
                                Return signupdto
                            ElseIf reason = "email" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 114
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "EmailId already exist"
                                signupdto.data = Nothing
                                Return signupdto

                            ElseIf reason = "NoMrd" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 103
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "Patient number not found"
                                signupdto.data = Nothing
                                Return signupdto
                            ElseIf reason = "NoMrdAndDob" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 103
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "Patient number mismatch with date of birth"
                                signupdto.data = Nothing
                                Return signupdto
                            ElseIf reason = "Mob" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 113
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "Mobile number already exist"
                                signupdto.data = Nothing
                                Return signupdto
                            ElseIf reason = "MobAndMrd" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 103
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "Mobile number  and patient number already exist"
                                signupdto.data = Nothing
                                Return signupdto
                            ElseIf reason = "NoMobAndMrd" Then
                                signupdto.success = False
                                signupdto.errorinfo.code = 116
                                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                signupdto.errorinfo.message = "Patient number missmatch with Mobile Number"
                                signupdto.data = Nothing
                                Return signupdto
                            ElseIf reason = "NotExisting" Then
                                ' UserSignUpSave receives the same fourteen values as the
                                ' verification, including the converted MRDNo. A Nothing result
                                ' gives code 102 "No user found", and an empty table gives code
                                ' 102 "Invalid request"; neither response fills apiVersion.
                                dtsignUpVerification = New PortalUserBLL().UserSignUpSave(signUpRequest.mobNo, signUpRequest.email,
                                                                       signUpRequest.name, signUpRequest.dateOfBirth,
                                                                       signUpRequest.gender, signUpRequest.userName,
                                                                       signUpRequest.password, signUpRequest.address1,
                                                                       signUpRequest.address2, signUpRequest.address3,
                                                                       signUpRequest.address4, signUpRequest.pinCode,
                                                                       signUpRequest.saCode, signUpRequest.MRDNo)
                                If IsNothing(dtsignUpVerification) Then
                                    signupdto.errorinfo.code = 102
                                    signupdto.errorinfo.message = "No user found"
                                    signupdto.success = False
                                    signupdto.data = Nothing
                                    Return signupdto
                                End If
                                ' Only the first row of the saved result is read. Its pun_slno,
                                ' puc_name, puc_displayname and puc_mobile columns become the
                                ' returned userId, userName, name and mobNo.
                                If dtsignUpVerification.Rows.Count > 0 Then
                                    signupdto.success = True
                                    signupdto.errorinfo = Nothing
                                    signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                                    signupinfo.userId = dtsignUpVerification.Rows(0)("pun_slno").ToString.Trim()
                                    signupinfo.userName = dtsignUpVerification.Rows(0)("puc_name").ToString.Trim()
                                    signupinfo.name = dtsignUpVerification.Rows(0)("puc_displayname").ToString.Trim()
                                    signupinfo.mobNo = dtsignUpVerification.Rows(0)("puc_mobile").ToString.Trim()
                                    signupdto.data = signupinfo
                                Else
                                    signupdto.errorinfo.code = 102
                                    signupdto.errorinfo.message = "Invalid request"
                                    signupdto.success = False
                                    signupdto.data = Nothing

                                End If
                                Return signupdto
                            End If

                        Else
                            'Invalid parameter
                            signupdto.errorinfo.code = 102
                            signupdto.errorinfo.message = "No user found"
                            signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                            signupdto.success = False
                            signupdto.data = Nothing
                        End If
                        'verified the token id is valid or not
                    Else

                        ' A token rejected by VerifyAppToken gets code 101 like a missing one, but
                        ' this response also carries apiVersion.
                        signupdto.errorinfo.code = 101
                        signupdto.errorinfo.message = "Authentication Failed"
                        signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                        signupdto.success = False
                        signupdto.data = Nothing
                        'signup api response ends here
                    End If
                End If
                ' This Return is reached when the token was rejected, when Count fell short of 9,
                ' or when the verdict matched none of the listed strings.
                Return signupdto
            Catch ex As Exception
                ' Unlike Login, this Catch keeps the existing signupdto. It borrows a fresh
                ' errorinfo from a new signupdto only when the current one is Nothing, which
                ' happens after the success path has cleared it.
                _genFun.AddToLogFile("method name : " + MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                If signupdto.errorinfo Is Nothing Then signupdto.errorinfo = New signupdto().errorinfo
                signupdto.errorinfo.code = 500
                signupdto.errorinfo.message = "internal server error"
                signupdto.apiVersion = AssemblyInfo.GetVersionNumber()
                signupdto.success = False
                signupdto.data = Nothing
                Return signupdto
            End Try
        End Function
    End Class
End Namespace

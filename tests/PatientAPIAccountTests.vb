''' <summary>
''' PatientAPI (PatientAPI/PatientAPI.svc): sign-up, OTP, login and logout, profile, settings and
''' family members.
''' </summary>
<Collection("PatientAPI")>
Public Class PatientAPIAccountTests

    <Fact>
    Public Sub UserSignUpMakesAnInactiveUserAndRefusesATakenName()
        ' Tests that create no user through NewUser call EnsureApp first.
        EnsureApp()
        Dim name = Unique("u").ToLower(), mobile = NewMobile()
        Dim answer = Call1("user/signup", SignUpBody(name, mobile, ""), Headers())
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' A new signup is stored with PUN_ACTIVE 0 and becomes 1 only after verify_otp. PUN_SLNO
        ' is cast to text so it compares with the userId string the API returns.
        Assert.Equal(0, CInt(Scalar("SELECT PUN_ACTIVE FROM PORTALUSER WHERE PUN_SLNO::text = @p0", answer("data")("userId").ToString())))
        ' A reused name gives 103, and so does a reused mobile sent with an unknown patient
        ' number; a wrong app token gives 101.
        Assert.Equal(103, Code(Call1("user/signup", SignUpBody(name, NewMobile(), ""), Headers())))
        Assert.Equal(103, Code(Call1("user/signup", SignUpBody(Unique("u"), mobile, "NOSUCH"), Headers())))
        Assert.Equal(101, Code(Call1("user/signup", SignUpBody(Unique("u"), NewMobile(), ""), Headers(appTok:="WRONG"))))
    End Sub

    <Fact>
    Public Sub ChecksignupdataTellsATakenMobileNumber()
        Dim token = "", mobile As String = Nothing
        NewUser(token, mobile:=mobile)
        ' check_signup_data answers 113 for a mobile number already held by a user.
        Assert.Equal(113, Code(Call1("user/check_signup_data", SignUpBody("x", mobile, ""), Headers())))
    End Sub

    <Fact>
    Public Sub ChecksignupdataRefusesATakenOrUnknownPatientNumber()
        Dim token = "", mobile As String = Nothing
        Dim pt = MakePatient("1", "John Doe")
        ' The patient is linked to the new user, so its number is taken (113); a number with no
        ' patient behind it gives 115.
        NewUser(token, pt, mobile)
        Assert.Equal(113, Code(Call1("user/check_signup_data", SignUpBody(Unique("x"), mobile, pt), Headers())))
        Assert.Equal(115, Code(Call1("user/check_signup_data", SignUpBody(Unique("x"), NewMobile(), "NOSUCH"), Headers())))
    End Sub

    <Fact>
    Public Sub ATokenOfAnotherAppIsRefused()
        EnsureApp()
        Dim other = Unique("EMR")
        ' The token exists in APPTOKEN but under EMRApp, and the PatientAPI still refuses it with
        ' 101, so the app id is checked and not only the token.
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('EMRApp', @p0)", other)
        Assert.Equal(101, Code(Call1("user/signup_info", Nothing, Headers(appTok:=other))))
        Assert.Equal(101, Code(Call1("user/check_user_name", New With {.userName = Unique("free")}, Headers(appTok:=other))))
    End Sub

    <Fact>
    Public Sub CheckUserNameAvailabilityTellsATakenName()
        Dim token = ""
        Dim userId = NewUser(token)
        ' The name is read back from PORTALUSER because NewUser picks it.
        Dim name = Scalar("SELECT PUC_NAME FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId).ToString()
        Assert.Equal(103, Code(Call1("user/check_user_name", New With {.userName = name}, Headers())))
        ' A free name is no error: data.available comes back true.
        Assert.True(Call1("user/check_user_name", New With {.userName = Unique("free")}, Headers())("data")("available").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub GetotpTextsTheOtpItKeepsOnTheUser()
        EnsureApp()
        Dim mobile = NewMobile()
        Dim userId = Call1("user/signup", SignUpBody(Unique("u"), mobile, ""), Headers())("data")("userId").ToString()
        ' SmsGateway listens on this listener, and sms.Result waits for and returns the fields of
        ' the SMS request the service makes; Stop in Finally frees the listener even when an
        ' assert fails.
        Dim listener As New Net.HttpListener
        Try
            Dim sms = SmsGateway(listener)
            Dim answer = Call1("auth/get_otp", New With {.loginType = "phoneAuth", .mobNo = mobile, .email = ""}, Headers(userId))
            Assert.True(answer("success").Value(Of Boolean), answer.ToString())
            ' The OTP is kept on the user's PORTALPATIENT row as six digits, and the text sent
            ' must read mobile, then "Your code is" and that OTP.
            Dim otp = Scalar("SELECT PPC_OTP FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0", userId).ToString()
            Assert.Matches("^[0-9]{6}$", otp)
            Assert.Equal(mobile & ": Your code is " & otp, sms.Result("Mobileno") & ": " & sms.Result("Message"))
        Finally
            listener.Stop()
        End Try
        ' A mobile number that isn't the user's is refused with 102.
        Assert.Equal(102, Code(Call1("auth/get_otp", New With {.loginType = "phoneAuth", .mobNo = NewMobile(), .email = ""}, Headers(userId))))
    End Sub

    <Fact>
    Public Sub VerifyOtpActivatesTheUserAndGivesATokenOnlyForTheRightOtp()
        EnsureApp()
        Dim mobile = NewMobile()
        Dim userId = Call1("user/signup", SignUpBody(Unique("u"), mobile, ""), Headers())("data")("userId").ToString()
        Call1("auth/get_otp", New With {.loginType = "phoneAuth", .mobNo = mobile, .email = ""}, Headers(userId))
        ' A seven-character OTP can't match the six digits kept, so this try must fail; the second
        ' call uses the OTP and signature VerifyBody builds for the kept one.
        Assert.False(Call1("auth/verify_otp", VerifyBody(userId, mobile, "000000x"), Headers(userId))("success").Value(Of Boolean))
        Dim answer = Call1("auth/verify_otp", VerifyBody(userId, mobile), Headers(userId))
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' A right OTP both logs the user in, with a USERTOKEN row for the returned token, and
        ' activates the account.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM USERTOKEN WHERE US_CODE = @p0 AND UT_TOKEN = @p1", userId, answer("data")("userToken").ToString()))
        Assert.Equal(1, CInt(Scalar("SELECT PUN_ACTIVE FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId)))
    End Sub

    <Fact>
    Public Sub LoginGivesATokenToAnActiveUserAndRefusesAWrongPassword()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim name = Scalar("SELECT PUC_NAME FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId).ToString()
        ' secret1 is the password the users made by NewUser and SignUpBody log in with in these
        ' tests.
        Dim answer = Call1("auth/login", New With {.userName = name, .password = "secret1"}, Headers())
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal(userId, answer("data")("userId").ToString())
        Assert.NotEqual("", answer("data")("userToken").ToString())
        ' A wrong password gives 107, while an unknown user name gives 102.
        Assert.Equal(107, Code(Call1("auth/login", New With {.userName = name, .password = "wrong"}, Headers())))
        Assert.Equal(102, Code(Call1("auth/login", New With {.userName = Unique("nobody"), .password = "x"}, Headers())))
        ' The password is kept encrypted: what is stored is not a password.
        Dim stored = SqlText("SELECT PUC_PASS FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId)
        Assert.Equal(107, Code(Call1("auth/login", New With {.userName = name, .password = stored}, Headers())))
    End Sub

    <Fact>
    Public Sub PassResetKeepsTheNewPasswordForLogin()
        Dim token = "", mobile As String = Nothing, d1 = "", d2 = ""
        MakeHospital(d1, d2)
        Dim userId = NewUser(token, mobile:=mobile)
        Dim name = SqlText("SELECT PUC_NAME FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId)
        Call1("auth/get_otp", New With {.loginType = "phoneAuth", .mobNo = mobile, .email = ""}, Headers(userId))
        Dim v = VerifyBody(userId, mobile)
        ' passReset goes through verify_otp with the OTP and signature from VerifyBody plus
        ' newPassword; the login with newpw2 below shows the password was replaced.
        Dim reset = Call1("auth/verify_otp", New With {.loginType = "passReset", .mobNo = mobile, .email = "", .otp = v.otp, .otpSignature = v.otpSignature, .userId = userId,
                                                      .newPassword = "newpw2"}, Headers(userId))
        Assert.True(reset("success").Value(Of Boolean), reset.ToString())
        Assert.True(Call1("auth/login", New With {.userName = name, .password = "newpw2"}, Headers())("success").Value(Of Boolean))
        Dim stored = SqlText("SELECT PUC_PASS FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId)
        ' The stored value is refused as a password here too, so the reset does not store the new
        ' password as typed.
        Assert.Equal(107, Code(Call1("auth/login", New With {.userName = name, .password = stored}, Headers())))
    End Sub

    <Fact>
    Public Sub PassResetOtpGoesByEmailWhenTheMobileStepFails()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim email = SqlText("SELECT PUC_EMAIL FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId)
        ' With the mobile empty, passReset finds the user by email, succeeds and returns the
        ' user's id.
        Dim answer = Call1("auth/get_otp", New With {.loginType = "passReset", .mobNo = "", .email = email}, Headers(userId))
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal(userId, answer("data")("userId").ToString())
    End Sub

    <Fact>
    Public Sub LoginAsksForTheOtpWhileTheUserIsInactive()
        EnsureApp()
        Dim name = Unique("u").ToLower()
        ' The signup is never verified, so this user stays inactive.
        Call1("user/signup", SignUpBody(name, NewMobile(), ""), Headers())
        Dim answer = Call1("auth/login", New With {.userName = name, .password = "secret1"}, Headers())
        ' A right password for an inactive user gives no error: OTPMandatory comes back true and
        ' the token empty.
        Assert.True(answer("data")("OTPMandatory").Value(Of Boolean), answer.ToString())
        Assert.Equal("", answer("data")("userToken").ToString())
    End Sub

    <Fact>
    Public Sub LogoutEndsTheToken()
        Dim token = ""
        Dim userId = NewUser(token)
        ' deviceId may be empty; the second logout with the same token is refused with 101, so
        ' logout ends the token.
        Assert.True(Call1("user/logout", New With {.deviceId = ""}, Headers(userId, token))("success").Value(Of Boolean))
        Assert.Equal(101, Code(Call1("user/logout", New With {.deviceId = ""}, Headers(userId, token))))
    End Sub

    <Fact>
    Public Sub GetUserProfileListsTheMembers()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        ' PatientUser returns the headers of a user whose own record carries patient number pt;
        ' one added member makes the member list two long.
        Dim h = PatientUser(hospital, d1, d2, pt)
        Call1("user/add_member", New With {.action = "add_member", .name = "Baby Doe", .MRDNumber = "", .gender = "M", .email = "baby@example.com", .mobNo = NewMobile(), .dateOfBirth = "2020/01/01",
                                            .address1 = "1 Main", .address2 = "", .address3 = "", .address4 = "", .pinCode = "", .saCode = "MR", .memberId = ""}, h)
        Dim answer = Call1("user/my_profile", Nothing, h)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal(pt, answer("data")("userProfile")("MRDNumber").ToString())
        Assert.Equal(2, answer("data")("memberList").Count())
        ' The userId stays right and only the token is wrong.
        Assert.Equal(101, Code(Call1("user/my_profile", Nothing, Headers(h("userId"), "WRONG"))))
    End Sub

    <Fact>
    Public Sub ValidateUserGivesTheStaffUser()
        EnsureApp()
        Dim code = Unique("US")
        ' Staff users are kept in USERS, not PORTALUSER, with each password character moved up ten
        ' code points as for the MIS user; ValidateUser is sent the plain password and the lowered
        ' code.
        Sql("INSERT INTO USERS (US_CODE, USC_NAME, USC_PASS, USC_REALNAME) VALUES (@p0, @p0, @p1, 'Front desk')", code, New String("secret".Select(Function(c) ChrW(AscW(c) + 10)).ToArray()))
        ' (an anonymous type would take the casing of another one with a "password")
        Dim answer = Call1("ValidateUser", New Dictionary(Of String, String) From {{"userName", code.ToLower()}, {"passWord", "secret"}}, Headers())
        ' A match comes back as a bare array of users, without the success envelope; a wrong
        ' password gives an empty array.
        Assert.Equal(code, answer(0)("UserCode").ToString())
        Assert.Empty(Call1("ValidateUser", New Dictionary(Of String, String) From {{"userName", code.ToLower()}, {"passWord", "wrong"}}, Headers()))
    End Sub

    <Fact>
    Public Sub GetAppSettingsGivesTheAppsSettingsAndEmergencyContacts()
        EnsureApp()
        ' The contact's phone numbers are stored as one comma-joined string.
        Sql("INSERT INTO EMERGENCYCONTACT (ECC_DESC, ECC_IMGPATH, ECC_PHONENO) VALUES (@p0, 'a.png', '108,102')", Unique("Ambulance"))
        ' Bookings take the default portal user from the first hospital's settings, which may be this one.
        Sql("INSERT INTO PORTALSETTINGS (MH_CODE, PSC_DEFPORTALUSCODE, PSN_APPGRACEDAY) VALUES (@p0, 'PORTAL', 0)", Unique("H"))
        Dim answer = Call1("auth/app_settings", Nothing, Headers())
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' Rows from other runs may be in the list as well, so the test asserts only that it isn't
        ' empty.
        Assert.NotEmpty(answer("data")("emergencyServiceList"))
    End Sub

    <Fact>
    Public Sub GetSalutationListGivesTheSalutations()
        EnsureApp()
        ' ON CONFLICT DO NOTHING lets this run again when the two codes already exist.
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS, SAC_SEX) VALUES ('MR', 'Mister', 'Mr.', 'M'), ('MS', 'Miss', 'Ms.', 'F') ON CONFLICT DO NOTHING")
        Dim answer = Call1("user/signup_info", Nothing, Headers())
        ' The salutation list comes with user/signup_info, and MS must be among its saCode values.
        Assert.Contains(answer("data")("saCodeList"), Function(s) s("saCode").ToString() = "MS")
    End Sub

    <Fact>
    Public Sub GetMRDNumberDetailsFindsThePatientByMobileAndBirthDate()
        EnsureApp()
        Dim mobile = NewMobile()
        ' The patient is found by its mobile together with the birth date MakePatient gives it by
        ' default; any other birth date gives 102.
        Dim pt = MakePatient(mobile, "John Doe")
        Dim answer = Call1("user/check_mrd", New With {.mobNo = mobile, .dateOfBirth = "1980/05/06", .MRDNo = pt}, Headers())
        Assert.Equal(pt, answer("data")("MRDNo").ToString())
        Assert.Equal(102, Code(Call1("user/check_mrd", New With {.mobNo = mobile, .dateOfBirth = "1990/01/01", .MRDNo = pt}, Headers())))
    End Sub

    <Fact>
    Public Sub SetDeleteUserDeletesTheUserForTheDeletingApp()
        Dim token = ""
        Dim userId = NewUser(token)
        ' The user's own app token is refused with 101; only the app token passed below may
        ' delete, and afterwards no PORTALUSER row has the id.
        Assert.Equal(101, Code(Call1("deleteUserId", Nothing, Headers(userId, token))))
        Assert.True(Call1("deleteUserId", Nothing, Headers(userId, token, appTok:="YOUR-DELETE-USER-APP-TOKEN"))("success").Value(Of Boolean))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId))
    End Sub

    <Fact>
    Public Sub GetOtpTestGivesTheKeptOtp()
        Dim token = ""
        Dim userId = NewUser(token)
        ' Member 1 is the holder's own PORTALPATIENT row; GetOtp returns the OTP kept there, and
        ' the default app token is refused with 101.
        Dim otp = Scalar("SELECT PPC_OTP FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 1", userId).ToString()
        Assert.Equal(otp, Call1("GetOtp", Nothing, Headers(userId, appTok:="APP_TOKEN_PLACEHOLDER"))("Otp").ToString())
        Assert.Equal(101, Code(Call1("GetOtp", Nothing, Headers(userId))))
    End Sub

    <Fact>
    Public Sub EditAppSettingSavesTheAppsSettings()
        EnsureApp()
        ' appointmentBookingType tokenBased is stored as MSC_BOOKINGTYPE 'Y', and
        ' appointmentDateLimit as the number 45.
        Dim body = New With {.loginType = "passAuth", .appointmentBookingType = "tokenBased", .OTPMandatory = False, .appointmentCancelAvailable = True, .markArrivalAvailable = True,
                             .onlinePaymentRequired = False, .memberOTPMandatory = False, .signupMRDMandatory = False, .appointmentDateLimit = "45"}
        Assert.True(Call1("booking/editAppSettings", body, Headers(appTok:="APP_TOKEN_PLACEHOLDER"))("success").Value(Of Boolean))
        Assert.Equal("Y", SqlText("SELECT MSC_BOOKINGTYPE FROM MOBAPPSETTINGS WHERE MSC_APPID = 'PatientApp'"))
        Assert.Equal(45, CInt(Scalar("SELECT MSN_DATELIMIT FROM MOBAPPSETTINGS WHERE MSC_APPID = 'PatientApp'")))
        ' Without that app token the same body is refused with 101.
        Assert.Equal(101, Code(Call1("booking/editAppSettings", body, Headers())))
        ' The PatientApp settings row is one for all tests, so the booking type and mark-arrival
        ' flag are put back afterwards.
        Sql("UPDATE MOBAPPSETTINGS SET MSC_BOOKINGTYPE = 'T', MSC_MARKARRIVAL = 'Y' WHERE MSC_APPID = 'PatientApp'")
    End Sub

    <Fact>
    Public Sub SaveUserSettingsKeepsTheNotificationFlags()
        Dim token = ""
        Dim userId = NewUser(token)
        ' The flags go as booleans and are stored as 'Y' or 'N'; memberNotification False becomes
        ' PUC_MEMBERNOTIFY 'N'.
        Assert.True(Call1("user/save_user_settings", New With {.userNotification = True, .memberNotification = False}, Headers(userId, token))("success").Value(Of Boolean))
        Assert.Equal("N", SqlText("SELECT PUC_MEMBERNOTIFY FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId))
    End Sub

    <Fact>
    Public Sub GetUserSettingGivesTheNotificationFlags()
        Dim token = ""
        Dim userId = NewUser(token)
        ' The reverse mapping: 'N' reads back as false, and the untouched member flag as true.
        Sql("UPDATE PORTALUSER SET PUC_USERNOTIFY = 'N' WHERE PUN_SLNO::text = @p0", userId)
        Dim answer = Call1("user/get_user_settings", Nothing, Headers(userId, token))
        Assert.False(answer("data")("userNotification").Value(Of Boolean))
        Assert.True(answer("data")("memberNotification").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub GetWebSettingsGivesAnAuthToken()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim answer = Call1("user/get_web_settings", New With {.reqType = "all"}, Headers(userId, token))
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.NotEqual("", answer("data")("authToken").ToString())
    End Sub

    <Fact>
    Public Sub PushNotificationRegistrationSavesThenUpdatesTheDevice()
        Dim token = ""
        Dim userId = NewUser(token)
        ' The first registration of a device says "saved"; the same deviceId again says "updated"
        ' and replaces the FCM id in PORTALPUSH.
        Assert.Equal("Device Id saved successfully", Call1("user/reg_fcm_id", New With {.deviceId = "dev1", .fcmId = "f1"}, Headers(userId, token))("message").ToString())
        Assert.Equal("Device Id updated successfully", Call1("user/reg_fcm_id", New With {.deviceId = "dev1", .fcmId = "f2"}, Headers(userId, token))("message").ToString())
        Assert.Equal("f2", SqlText("SELECT PPC_FCMID FROM PORTALPUSH WHERE PUN_SLNO::text = @p0", userId))
    End Sub

    <Fact>
    Public Sub UpdateUsersForApiChangesTheMember()
        Dim token = ""
        Dim userId = NewUser(token)
        ' memberId 1 with type basic changes the holder's own name and address, as PTC_NAME on
        ' member 1 shows.
        Dim answer = Call1("user/update_profile", New With {.memberId = "1", .type = "basic", .name = "John Q Doe", .gender = "M", .address1 = "9 Elm", .address2 = "", .address3 = "",
                                                            .address4 = "", .pinCode = "54321", .saCode = "MR"}, Headers(userId, token))
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal("John Q Doe", SqlText("SELECT PTC_NAME FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 1", userId))
    End Sub

    <Fact>
    Public Sub AddRemoveUserForApiAddsAPatientAndRemovesHim()
        Dim token = "", mobile As String = Nothing
        Dim userId = NewUser(token, mobile:=mobile)
        ' The patient has the user's mobile and the name and birth date sent in the member body.
        Dim pt = MakePatient(mobile, "Jane Doe", "1985-03-07")
        Dim member = New With {.action = "add_member", .name = "Jane Doe", .MRDNumber = pt, .gender = "F", .email = "jane@example.com", .mobNo = mobile, .dateOfBirth = "1985/03/07",
                               .address1 = "1 Main", .address2 = "", .address3 = "", .address4 = "", .pinCode = "", .saCode = "MS", .memberId = ""}
        Dim answer = Call1("user/add_member", member, Headers(userId, token))
        ' The holder is member 1, so the first added member gets 2; the same body a second time is
        ' refused on its email.
        Assert.Equal("2", answer("data")("memberId").ToString())
        Assert.Equal("Email Id Exists.", Call1("user/add_member", member, Headers(userId, token))("errorinfo")("message").ToString())
        ' remove_member keeps the row and sets its PPN_ACTIVE to 0.
        Assert.True(Call1("user/add_member", New With {.action = "remove_member", .memberId = "2"}, Headers(userId, token))("success").Value(Of Boolean))
        Assert.Equal(0, CInt(Scalar("SELECT PPN_ACTIVE FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 2", userId)))
    End Sub

    <Fact>
    Public Sub GetotpMemberTextsANewMobileAndMailsANewEmailTheMembersOtp()
        Dim token = ""
        Dim userId = NewUser(token)
        ' Member 2 is inserted directly with a mobile of its own; the OTP for its changes is kept
        ' on this row.
        Sql("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PTC_NAME, PTC_MOBILE) VALUES (@p0::int, 2, 'Jane', '9111111111')", userId)
        ' A lambda, so the OTP is read after each request, once the service has stored it.
        Dim otp = Function() Scalar("SELECT PPC_OTP FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 2", userId).ToString()
        Dim mobile = NewMobile(), listener As New Net.HttpListener
        Try
            Dim sms = SmsGateway(listener)
            ' The third Headers argument is the member id; update_mobile texts the OTP to the new
            ' number sent, not the member's stored one.
            Dim answer = Call1("user/get_otp_member", New With {.actionType = "update_mobile", .mobNo = mobile, .email = "", .memberId = "2"}, Headers(userId, token, "2"))
            Assert.True(answer("success").Value(Of Boolean), answer.ToString())
            Assert.Equal(mobile & ": Your code is " & otp(), sms.Result("Mobileno") & ": " & sms.Result("Message"))
        Finally
            listener.Stop()
        End Try
        ' update_email mails the OTP to the new address; MailsTo returns the one message sent
        ' there, whose subject and last line are checked.
        Dim email = Unique("jane").ToLower() & "@example.com"
        Dim mailed = Call1("user/get_otp_member", New With {.actionType = "update_email", .mobNo = "", .email = email, .memberId = "2"}, Headers(userId, token, "2"))
        Assert.Equal("Verification code sent to your email!", mailed("message").ToString())
        Dim mail = MailsTo(email).Single()
        Assert.Contains("Subject: Verification Code", mail)
        Assert.EndsWith("Your code is " & otp(), mail.TrimEnd())
    End Sub

    <Fact>
    Public Sub VerifyotpMemberChangesTheMembersMobileOnlyForTheRightOtp()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim mobile = NewMobile()
        ' The row is seeded with a known OTP and a generation time cut to whole seconds, so its
        ' text form below loses nothing.
        Sql("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PTC_NAME, PTC_MOBILE, PPC_OTP, PPD_OTPGENTIME) VALUES (@p0::int, 2, 'Jane', '9111111111', '123456', date_trunc('second', localtimestamp))", userId)
        Dim time = Scalar("SELECT to_char(PPD_OTPGENTIME, 'YYYY-MM-DD HH24:MI:SS') FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 2", userId).ToString()
        ' otpSignature is the MD5 of a fixed prefix, the user id, the generation time, the OTP,
        ' the member id, the action type and the new mobile, joined in that order; the service
        ' must build the same string, so any part changed or reordered fails verification.
        Dim body = Function(otp As String) New With {.actionType = "update_mobile", .mobNo = mobile, .email = "", .memberId = "2", .otp = otp,
                                                      .otpSignature = Md5("OTP_SIGNATURE_SALT" & userId & time & otp & "2update_mobile" & mobile)}
        ' The wrong OTP fails even with a signature computed for it, so the OTP is checked against
        ' the kept one and not only against the signature.
        Assert.False(Call1("user/verify_member", body("654321"), Headers(userId, token, "2"))("success").Value(Of Boolean))
        Assert.True(Call1("user/verify_member", body("123456"), Headers(userId, token, "2"))("success").Value(Of Boolean))
        Assert.Equal(mobile, SqlText("SELECT PTC_MOBILE FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 2", userId))
    End Sub

    <Fact>
    Public Sub UpdateUserdpForApiSendsTheImageToTheImageServer()
        Dim token = ""
        Dim userId = NewUser(token)
        ' Earlier FTP settings are deleted first so only this run's three rows exist; FtpImagePath
        ' points at FtpStub, which records uploads in Files by path.
        Sql("DELETE FROM HOSPITALSETTINGS WHERE HS_NAME IN ('FtpImagePath', 'FtpUserName', 'FtpPassword')")
        Sql("INSERT INTO HOSPITALSETTINGS (HS_NAME, HS_VALUE) VALUES ('FtpImagePath', @p0), ('FtpUserName', 'ftp'), ('FtpPassword', 'pw')", FtpStub.Instance.Url)
        ' The image goes as the raw request body with an octet-stream type, so this request is
        ' built by hand instead of through Call1.
        Dim request As New HttpRequestMessage(HttpMethod.Post, PatientUrl & "user/update_dp_file") With {.Content = New ByteArrayContent(Convert.FromBase64String(
            "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGP4z8AAAAMBAQDJ/pLvAAAAAElFTkSuQmCC"))}
        request.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")
        For Each h In Headers(userId, token)
            request.Headers.TryAddWithoutValidation(h.Key, h.Value)
        Next
        ' CYLAZA_URL, when set, gives the service's address; otherwise the local default is used.
        Dim answer = JToken.Parse(New HttpClient With {.BaseAddress = New Uri(If(Environment.GetEnvironmentVariable("CYLAZA_URL"), "http://127.0.0.1:8080"))}.SendAsync(request).Result.Content.ReadAsStringAsync().Result)
        Assert.Equal("Image updated successfully!", answer("message").ToString())
        Dim photo = SqlText("SELECT PPC_PHOTO FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 1", userId)
        ' The photo path lies under /MobileImages/ and begins with the user id and an underscore;
        ' the same path is the key of the upload in FtpStub.Files.
        Assert.StartsWith("/MobileImages/" & userId & "_", photo)
        ' Bytes 1 to 3 of the uploaded file, read as ASCII, must be PNG, so the image's own bytes
        ' reached the image server.
        Assert.Equal("PNG", Text.Encoding.ASCII.GetString(FtpStub.Instance.Files(photo), 1, 3))
    End Sub

    <Fact>
    Public Sub SetDefaultHospitalMakesTheHospitalTheUsers()
        Dim token = "", d1 = "", d2 = ""
        Dim hospital = MakeHospital(d1, d2)
        Dim userId = NewUser(token)
        ' set_default_hospital stores the code in the user's PORTALUSER.MH_CODE.
        Assert.True(Call1("booking/set_default_hospital", New With {.hospitalCode = hospital}, Headers(userId, token))("success").Value(Of Boolean))
        Assert.Equal(hospital, SqlText("SELECT MH_CODE FROM PORTALUSER WHERE PUN_SLNO::text = @p0", userId))
    End Sub

End Class

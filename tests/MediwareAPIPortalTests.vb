''' <summary>
''' MediwareAPI (MediwareAPI.asmx): MRD validation in its forms, portal users, their family
''' members, profile and passwords, and the policies they hold.
''' </summary>
Public Class MediwareAPIPortalTests

    ''' <summary>A portal user (user name and password "pw1") made through CreatePortalUserAPI: his PUN_SLNO.</summary>
    Private Shared Function MakePortalUser(s As MediwareSite, ByRef userName As String) As String
        ' The user name is unique and lower case, and it reaches the caller through ByRef. The
        ' e-mail address is built from it, and ChangePassword and ForgotPassword later look the
        ' account up by that address.
        userName = Unique("u").ToLower()
        Dim d = s.Call("CreatePortalUserAPI", MediwareSite.Args("HospitalCode", s.Hospital, "Email", userName & "@example.org", "Mobile", "9000000001", "Name", "Priya",
            "Gender", "F", "Dob", "01/02/1995", "Address1", "1 Lake Rd", "Address2", "", "Address3", "", "Address4", "", "Pincode", "123", "PortalUserName", userName,
            "PortalPassword", "pw1", "SalutationCode", "MR"), "AuthorizationID")
        ' The whole response serves as the failure message.
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        ' The serial is returned as text. Callers convert it with CInt for SQL and pass it
        ' unchanged to the service.
        Return d("PortalUserSerialNo").ToString()
    End Function

    <Fact>
    Public Sub PatientMRDValidationPadsTheNumberAndChecksItIsRegistered()
        Dim s As New MediwareSite
        ' A six-digit number, since Next excludes 999999 itself. The patient is stored under it
        ' with four leading zeros, ten characters in all.
        Dim short_ = New Random().Next(100000, 999999).ToString()
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME) VALUES (@p0, 'X')", "0000" & short_)
        ' Given only the six digits, the service answers with the padded number as stored.
        Dim known = s.Call("PatientMRDValidation", MediwareSite.Args("HospitalCode", s.Hospital, "MrdNumber", short_), "AuthorizationID")
        Assert.True(known("Success").Value(Of Boolean))
        Assert.Equal("0000" & short_, known("ReturnMessage").ToString())
        Assert.Equal("Patient not Registred with Given Hospital.", s.Call("PatientMRDValidation", MediwareSite.Args("HospitalCode", s.Hospital, "MrdNumber",
            "0000000000"), "AuthorizationID")("ReturnMessage").ToString())
        ' Input made only of whitespace counts as blank.
        Assert.Equal("MRD Number should not be Blank.", s.Call("PatientMRDValidation", MediwareSite.Args("HospitalCode", s.Hospital, "MrdNumber", " "),
            "AuthorizationID")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub MRDValidationWithDOBOrMobileNoMatchesEitherGiven()
        Dim s As New MediwareSite
        ' The lambda varies only the DOB and the mobile. The MRD number is always the site's
        ' patient.
        Dim check = Function(dob As String, mobile As String) s.Call("MRDValidationWithDOBOrMobileNo", MediwareSite.Args("HospitalCode", s.Hospital, "MrdNumber",
            s.Patient, "Dob", dob, "Mobile", mobile), "AuthorizationID")
        ' Either a DOB in day/month/year form or the registered mobile is enough on its own.
        Assert.True(check("04/05/1990", "")("Success").Value(Of Boolean))
        Assert.True(check("", s.Mobile)("Success").Value(Of Boolean))
        ' A wrong mobile with no DOB fails to match. A year-first DOB is rejected as invalid, and
        ' leaving both empty is refused.
        Assert.Equal("Patient details are not matching.", check("", "1111111111")("ReturnMessage").ToString())
        Assert.Equal("Invalid Date of Birth", check("1990-05-04", "")("ReturnMessage").ToString())
        Assert.Equal("Mobile Number or DOB is Mandatory.", check("", "")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub MRDValidationWithNameMatchesTheNameInAnyCase()
        Dim s As New MediwareSite
        Dim check = Function(name As String) s.Call("MRDValidationWithName", MediwareSite.Args("HospitalCode", s.Hospital, "MrdNumber", s.Patient, "PatientName", name),
            "AuthorizationID")
        ' Lower-case input matches the name that the patient tests read back as JOHN DOE. On
        ' success, the message is the MRD number.
        Assert.Equal(s.Patient, check("john doe")("ReturnMessage").ToString())
        Assert.Equal("Patient Name and MRD Number are not matching.", check("jane doe")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub FindMRDNumberFindsThePatientAndMailsHisNumber()
        Dim s As New MediwareSite
        ' The lookup takes the name, date of birth and mobile together.
        Dim find = Function(name As String, dob As String, mobile As String) s.Call("FindMRDNumber", MediwareSite.Args("Name", name, "DateOfBirth", dob, "MobileNumber", mobile))
        ' The patient is found and his MRD number is mailed to him.
        Dim found = find("John Doe", "04/05/1990", s.Mobile)
        Assert.Equal("MRD number sent as email to john@example.org", found("ReturnMessage").ToString())
        Assert.Equal("john@example.org", found("EmailAddress").ToString())
        ' Other tests also mail this address, so the check picks out the one mail that holds the
        ' patient number.
        Assert.Single(MailsTo("john@example.org"), Function(m) m.Contains(s.Patient))
        ' A DOB off by one day no longer matches. A blank DOB and a three-digit mobile each fail
        ' validation with their own message.
        Assert.Equal("Invalid Patient Information", find("John Doe", "05/05/1990", s.Mobile)("ReturnMessage").ToString())
        Assert.Equal("Date Of Birth is Mandatory.", find("John Doe", "", s.Mobile)("ReturnMessage").ToString())
        Assert.Equal("Invalid Mobile Number.", find("John Doe", "04/05/1990", "123")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub CreatePortalUserAPIMakesTheUserAndHimAsFirstMember()
        Dim s As New MediwareSite
        Dim userName = ""
        Dim pun = MakePortalUser(s, userName)
        ' The creator becomes member 1 of his own account, under the name he was given.
        Assert.Equal("Priya", CStr(Scalar("SELECT PTC_NAME FROM PORTALPATIENT WHERE PUN_SLNO = @p0 AND PPN_MEMBERSLNO = 1", CInt(pun))))
        Dim again = s.Call("CreatePortalUserAPI", MediwareSite.Args("HospitalCode", s.Hospital, "Email", "", "Mobile", "9000000001", "Name", "P", "Gender", "F", "Dob",
            "01/02/1995", "Address1", "", "Address2", "", "Address3", "", "Address4", "", "Pincode", "", "PortalUserName", userName.ToUpper(), "PortalPassword", "pw1",
            "SalutationCode", "MR"), "AuthorizationID")
        ' The same name in upper case is already taken, so uniqueness ignores case. The message
        ' echoes the name as it was sent.
        Assert.Equal("UserName [" & userName.ToUpper() & "] is already registered. Try with another username.", again("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub NewUsersNeedRegistrationAllowed()
        Dim s As New MediwareSite
        ' Turns registration off for this site's hospital only.
        Sql("UPDATE PORTALSETTINGS SET PSC_ALLOWREGISTRATION = 'N' WHERE MH_CODE = @p0", s.Hospital)
        Dim d = s.Call("CreatePortalUserAPI", MediwareSite.Args("HospitalCode", s.Hospital, "Email", "", "Mobile", "", "Name", "P", "Gender", "F", "Dob", "01/02/1995",
            "Address1", "", "Address2", "", "Address3", "", "Address4", "", "Pincode", "", "PortalUserName", Unique("u"), "PortalPassword", "pw1", "SalutationCode",
            "MR"), "AuthorizationID")
        Assert.Equal("New User Creation is Not Enabled in Settings.", d("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub MembersAreAddedWithAndWithoutMRDOnce()
        Dim s As New MediwareSite
        Dim userName = ""
        Dim pun = MakePortalUser(s, userName)
        ' The patient is linked by MRD number and mobile. Calling twice shows that the second
        ' attempt is refused.
        Dim withMrd = Function() s.Call("AddMemberWithMRDToAccount", MediwareSite.Args("PortalUserSerialNo", pun, "HospitalCode", s.Hospital, "MobileNumber", s.Mobile,
            "Dob", "", "MRDNumber", s.Patient))
        ' The creator is member 1, so the first added member gets 2.
        Assert.Equal("2", withMrd()("PortalUserMemberSlNo").ToString())
        Assert.Equal("Patient Already Added", withMrd()("ReturnMessage").ToString())
        Dim without = s.Call("AddMemberWithoutMRDToAccount", MediwareSite.Args("HospitalCode", s.Hospital, "Email", "kid@example.org", "Mobile", "9000000002", "Name",
            "Kid", "Gender", "M", "Dob", "01/02/2020", "Address1", "", "Address2", "", "Address3", "", "Address4", "", "Pincode", "", "PortalUserSerialNo", pun,
            "SalutationCode", "MR"), "AuthorizationID")
        ' A member added without an MRD takes the next number, 3.
        Assert.Equal("3", without("PortalUserMemberSlNo").ToString())
        Dim badDob = s.Call("AddMemberWithoutMRDToAccount", MediwareSite.Args("HospitalCode", s.Hospital, "Email", "", "Mobile", "", "Name", "Kid", "Gender", "M", "Dob",
            "2020-02-01", "Address1", "", "Address2", "", "Address3", "", "Address4", "", "Pincode", "", "PortalUserSerialNo", pun, "SalutationCode", "MR"), "AuthorizationID")
        ' As in the other validations, a year-first date is rejected.
        Assert.Equal("Invalid Date of Birth.", badDob("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetUserInfoLogsInAndListsTheMembersAndPolicies()
        Dim s As New MediwareSite
        Dim userName = ""
        Dim pun = MakePortalUser(s, userName)
        ' This time the member is matched by DOB instead of mobile.
        s.Call("AddMemberWithMRDToAccount", MediwareSite.Args("PortalUserSerialNo", pun, "HospitalCode", s.Hospital, "MobileNumber", "", "Dob", "04/05/1990", "MRDNumber",
            s.Patient))
        Dim ins = Unique("I")
        ' Positional inserts: an active insurance and its Gold policy, whose code is the insurance
        ' code plus "G".
        Sql("INSERT INTO PORTALINSURANCE VALUES (@p0, 'Star Health', 'Y'); INSERT INTO PORTALPOLICY VALUES (@p0 || 'G', @p0, 'Gold', '80%', '100%')", ins)
        Sql("INSERT INTO PORTALUSERINSURANCE (PUN_SLNO, PIC_CODE, PPC_CODE) VALUES (@p0, @p1, @p1 || 'G')", CInt(pun), ins)
        ' The login name is sent in upper case although it was stored in lower case, and it still
        ' signs in.
        Dim d = s.Call("GetUserInfo", MediwareSite.Args("UserLoginName", userName.ToUpper(), "Password", "pw1", "HosipitalCode", s.Hospital), "AuthorizationID")
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        Assert.Equal("Priya", d("DisplayName").ToString())
        ' Members come in order: the creator first, then the added patient.
        Assert.Equal({"Priya", "JOHN DOE"}, d("MemberInfoList").Select(Function(m) m("Name").ToString()).ToArray())
        Assert.Equal("Gold", d("InsuranceList").Single()("PolicyName").ToString())
        ' A wrong password gives Success false. An empty password is refused with its own message.
        Dim wrong = s.Call("GetUserInfo", MediwareSite.Args("UserLoginName", userName, "Password", "pw2", "HosipitalCode", s.Hospital), "AuthorizationID")
        Assert.False(wrong("Success").Value(Of Boolean))
        Assert.Equal("Enter Password.", s.Call("GetUserInfo", MediwareSite.Args("UserLoginName", userName, "Password", "", "HosipitalCode", s.Hospital),
            "AuthorizationID")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub AUserOfThePatientAppAndAPortalUserSignInOnBothSides()
        Dim s As New MediwareSite
        Dim token = "", userName = "", d1 = "", d2 = ""
        MakeHospital(d1, d2)
        Dim appUser = NewUser(token)
        ' NewUser's result is compared as text with PUN_SLNO to find the app user's login name.
        Dim appName = SqlText("SELECT PUC_NAME FROM PORTALUSER WHERE PUN_SLNO::text = @p0", appUser)
        ' The app user's name and the password "secret1" sign in through this service.
        Dim info = s.Call("GetUserInfo", MediwareSite.Args("UserLoginName", appName, "Password", "secret1", "HosipitalCode", s.Hospital), "AuthorizationID")
        Assert.True(info("Success").Value(Of Boolean), info.ToString())
        Dim pun = MakePortalUser(s, userName)
        ' The other way round, the user made here signs in through auth/login, and the returned
        ' userId equals his PUN_SLNO.
        Dim login = Call1("auth/login", New With {.userName = userName, .password = "pw1"}, Headers())
        Assert.True(login("success").Value(Of Boolean), login.ToString())
        Assert.Equal(pun, login("data")("userId").ToString())
    End Sub

    <Fact>
    Public Sub UpdateUserProfileWritesTheContactAndPatientNumber()
        Dim s As New MediwareSite
        Dim userName = ""
        Dim pun = MakePortalUser(s, userName)
        ' EmiratesId is stored in PUC_CIVILCARDNO and PatientNo in PT_NO, as the query below reads
        ' back.
        Dim d = s.Call("UpdateUserProfile", MediwareSite.Args("UserCode", pun, "HospitalCode", s.Hospital, "PatientNo", s.Patient, "MobileNo", "9000000009", "Email",
            "new@example.org", "DisplayName", "P R", "FamilyName", "Rao", "EmiratesId", "E1", "DoctorCode", s.TokenDoctor))
        Assert.Equal("User profile updated successfully", d("ReturnMessage").ToString())
        Assert.Equal(s.Patient & " 9000000009 Rao E1",
            CStr(Scalar("SELECT PT_NO || ' ' || PUC_MOBILE || ' ' || PUC_FAMILYNAME || ' ' || PUC_CIVILCARDNO FROM PORTALUSER WHERE PUN_SLNO = @p0", CInt(pun))))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheOldOneAndForgotPasswordAKnownEmail()
        Dim s As New MediwareSite
        Dim userName = ""
        Dim pun = MakePortalUser(s, userName)
        ' The account is found by the e-mail address that MakePortalUser built from the user name.
        Dim change = Function(old As String, pw As String, confirm As String) s.Call("ChangePassword", MediwareSite.Args("HospitalCode", s.Hospital, "Email",
            userName & "@example.org", "oldpassword", old, "NewPassword", pw, "confirmpassword", confirm), "AuthorizationID")
        ' Mismatched new and confirm passwords fail first. The matching pair then changes pw1 to
        ' pw2, after which pw1 no longer counts as the old password.
        Assert.Equal("Passwords are not Matching", change("pw1", "pw2", "pw3")("ReturnMessage").ToString())
        Assert.Equal("Password Updated Successfully", change("pw1", "pw2", "pw2")("ReturnMessage").ToString())
        Assert.Equal("Invalid Email ID or old password.", change("pw1", "pw3", "pw3")("ReturnMessage").ToString())
        ' The new password signs in.
        Assert.True(s.Call("GetUserInfo", MediwareSite.Args("UserLoginName", userName, "Password", "pw2", "HosipitalCode", s.Hospital),
            "AuthorizationID")("Success").Value(Of Boolean))
        ' Unknown and empty e-mail addresses are each refused with their own message.
        Assert.Equal("There is no user in this Email ID", s.Call("ForgotPassword", MediwareSite.Args("HospitalCode", s.Hospital, "Email", "nobody@example.org"),
            "AuthorizationID")("ReturnMessage").ToString())
        Assert.Equal("Please Enter Your Email ID.", s.Call("ForgotPassword", MediwareSite.Args("HospitalCode", s.Hospital, "Email", ""),
            "AuthorizationID")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub ForgotPasswordMailsTheUserHisNameAndPassword()
        Dim s As New MediwareSite
        Dim userName = ""
        MakePortalUser(s, userName)
        ' The mail names the first hospital of HOSPITAL, which must have a row.
        Sql("INSERT INTO HOSPITAL (HO_CODE, HOC_DESC) VALUES (@p0, 'City Hospital')", s.Hospital)
        ' Exactly one mail reaches the user's address, and it holds his name and his current
        ' password, pw1.
        Assert.Equal("Password send to your given email.", s.Call("ForgotPassword", MediwareSite.Args("HospitalCode", s.Hospital, "Email", userName & "@example.org"),
            "AuthorizationID")("ReturnMessage").ToString())
        Dim mail = MailsTo(userName & "@example.org").Single()
        Assert.Contains("Priya", mail)
        Assert.Contains("pw1", mail)
    End Sub

    <Fact>
    Public Sub InsurancesPoliciesAndAUsersPolicy()
        Dim s As New MediwareSite
        Dim ins = Unique("I")
        ' One active insurance ('Y') and one inactive ('N'). They share the unique prefix so they
        ' can be told apart from other tests' rows.
        Sql("INSERT INTO PORTALINSURANCE VALUES (@p0, 'Star Health', 'Y'), (@p0 || 'X', 'Gone', 'N')", ins)
        Sql("INSERT INTO PORTALPOLICY VALUES (@p0 || 'G', @p0, 'Gold', '80%', '100%'), (@p0 || 'S', @p0, 'Silver', '50%', '70%')", ins)
        ' GetInsurance takes no arguments and lists active insurances only.
        Dim list = s.Call("GetInsurance", Nothing, "AuthorizationID")("InsuranceList")
        Assert.Contains(list, Function(i) i("InsuranceCode").ToString() = ins)
        Assert.DoesNotContain(list, Function(i) i("InsuranceCode").ToString() = ins & "X")
        Dim policies = s.Call("GetPolicy", MediwareSite.Args("Insurance", ins), "AuthorizationID")("PolicyList")
        ' The insurance's policies come Gold before Silver, each with its OP and IP shares.
        Assert.Equal({"Gold:80%:100%", "Silver:50%:70%"},
            policies.Select(Function(p) p("PolicyName").ToString() & ":" & p("PolicyOP").ToString() & ":" & p("PolicyIP").ToString()).ToArray())
        ' PortalUser "0" and an empty Slno lead to the answer "Insurance added successfully".
        Dim save = Function(policy As String) s.Call("InsertorUpdateInsurance", MediwareSite.Args("HospitalCode", s.Hospital, "Policy", policy, "Insurance", ins,
            "PortalUser", "0", "Slno", ""))
        Assert.Equal("Insurance added successfully", save(ins & "G")("ReturnMessage").ToString())
        ' An unknown policy code is refused, with that code in the message.
        Assert.Equal("Invalid policy " & ins & "Z", save(ins & "Z")("ReturnMessage").ToString())
        ' The highest serial for this insurance is the row just added, since this unique code is
        ' used only here.
        Dim slno = Scalar("SELECT MAX(PIC_SLNO) FROM PORTALUSERINSURANCE WHERE PIC_CODE = @p0", ins).ToString()
        Assert.Equal("Insurance updated against user successfully", s.Call("UpdateInsuranceForUser", MediwareSite.Args("HospitalCode", s.Hospital, "InsuranceSlNo", slno,
            "PortalUser", "9007"))("ReturnMessage").ToString())
        ' The update has moved the row to portal user 9007.
        Assert.Equal("9007", CStr(Scalar("SELECT PUN_SLNO FROM PORTALUSERINSURANCE WHERE PIC_SLNO = @p0", CInt(slno))))
    End Sub

End Class

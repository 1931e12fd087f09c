''' <summary>
''' EmrAPI (EmrAPI/EmrAPI.svc), the clinicians' and nurses' app: each test makes a hospital of its
''' own with a doctor user and a nurse user logged in, two doctors, two in-patients, and calls the
''' operations with the headers the app sends.
''' </summary>
Partial Public Class EmrAPITests

    ''' <summary>
    ''' Every operation path is appended to this prefix.
    ''' </summary>
    Friend Const Url As String = "/EmrAPI/EmrAPI.svc/v1/"

    ''' <summary>The rows of one test and the headers of its users' calls.</summary>
    Friend Class World
        ''' <summary>
        ''' MakeWorld fills every field with a value from Unique, so tests running against the same
        ''' database do not collide.
        ''' </summary>
        Public H, DocUser, NurseUser, D1, D2, DP1, DP2, NS1, NS2, OU, P1, P2, IP1, IP2, AppToken, DocToken, NurseToken As String

        ''' <summary>
        ''' These are the headers of the doctor user's calls: the doctor's token and user code,
        ''' userType "D", and fixed client details.
        ''' </summary>
        Public Function Doctor() As Object
            Return New With {.userToken = DocToken, .userId = DocUser, .userType = "D", .clientType = "android", .deviceName = "test", .appVersionName = "1.0"}
        End Function

        ''' <summary>
        ''' The nurse user's headers are the same as the doctor's except for the nurse's token and
        ''' userType "N".
        ''' </summary>
        Public Function Nurse() As Object
            Return New With {.userToken = NurseToken, .userId = NurseUser, .userType = "N", .clientType = "android", .deviceName = "test", .appVersionName = "1.0"}
        End Function

        ''' <summary>
        ''' The token "WRONG" matches no USERTOKEN row, and userType is left out. The hospital list
        ''' expects 101 for these headers.
        ''' </summary>
        Public Function Wrong() As Object
            Return New With {.userToken = "WRONG", .userId = DocUser, .clientType = "android", .deviceName = "test", .appVersionName = "1.0"}
        End Function
    End Class

    ''' <summary>
    ''' The hospital is inserted first and its departments before the doctors. D1 and D2 are in
    ''' different departments and only D1 has a signing password, which the discharge, doctor-list
    ''' and reference tests depend on.
    ''' </summary>
    Friend Shared Function MakeWorld() As World
        Dim w As New World With {.H = Unique("H"), .DocUser = Unique("UD"), .NurseUser = Unique("UN"), .D1 = Unique("D"), .D2 = Unique("D"), .DP1 = Unique("DP"),
                                 .DP2 = Unique("DP"), .NS1 = Unique("NS"), .NS2 = Unique("NS"), .OU = Unique("OU"), .P1 = Unique("P"), .P2 = Unique("P"),
                                 .IP1 = Unique("IP"), .IP2 = Unique("IP"), .AppToken = Unique("A"), .DocToken = Unique("T"), .NurseToken = Unique("T")}
        ' The app token is stored under 'EMRApp', and the login test sends it as the app_token
        ' header.
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('EMRApp', @p0)", w.AppToken)
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_GST, MHC_TAXONNET) VALUES (@p0, 'City Hospital', 'Y', 'N')", w.H)
        Sql("INSERT INTO DEPARTMENT (DP_CODE, DPC_DESC, MH_CODE) VALUES (@p0, 'Medicine', @p2), (@p1, 'Surgery', @p2)", w.DP1, w.DP2, w.H)
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DP_CODE, DOC_QUAL, MH_CODE, DOC_SIGNPASSWORD) VALUES (@p0, 'Dr One', @p2, 'MD', @p4, 'sign1'), (@p1, 'Dr Two', @p3, 'MS', @p4, NULL)",
            w.D1, w.D2, w.DP1, w.DP2, w.H)
        ' The doctor user is tied to D1 through DO_CODE, and the nurse user to no doctor. The
        ' doctor list shows the doctor user only D1.
        Sql("INSERT INTO USERS (US_CODE, USC_NAME, USC_PASS, USC_REALNAME, DO_CODE, MH_CODE) VALUES (@p0, @p0, '}om|o~', 'Dr One', @p2, @p3), (@p1, @p1, '}om|o~', 'Nurse One', NULL, @p3)",
            w.DocUser, w.NurseUser, w.D1, w.H)
        Sql("INSERT INTO USERHOSPITAL (US_CODE, MH_CODE) VALUES (@p0, @p2), (@p1, @p2)", w.DocUser, w.NurseUser, w.H)
        ' Each user gets a token under the same app id, 'EMRApp', which Doctor() and Nurse() send
        ' as userToken.
        Sql("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN, US_CODE) VALUES ('EMRApp', @p0, @p1), ('EMRApp', @p2, @p3)", w.DocToken, w.DocUser, w.NurseToken, w.NurseUser)
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, OUC_TYPE, MH_CODE) VALUES (@p0, 'Ward outlet', 'NS', @p1)", w.OU, w.H)
        Sql("INSERT INTO NURSESTATION (NS_CODE, NSC_DESC, NSC_ALIAS, MH_CODE, OU_CODE) VALUES (@p0, 'Ward A', 'WA', @p2, @p3), (@p1, 'Ward B', 'WB', @p2, @p3)", w.NS1, w.NS2, w.H, w.OU)
        ' Each bed code is its station's code followed by "B". The admissions below refer to the
        ' beds by the same expression.
        Sql("INSERT INTO BED (BD_CODE, BDC_NO, NS_CODE) VALUES (@p0, '101', @p1), (@p2, '102', @p3)", w.NS1 & "B", w.NS1, w.NS2 & "B", w.NS2)
        ' The salutation codes are fixed rather than unique, so every test inserts the same rows.
        ' ON CONFLICT DO NOTHING keeps the later inserts from failing.
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS) VALUES ('0MRS', 'Mrs', 'Mrs'), ('0MR2', 'Mr', 'Mr') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTN_YEARAGE, PTC_SEX, SA_CODE, MH_CODE, PTC_MOBILE) VALUES (@p0, 'Asha Rao', 40, 'F', '0MRS', @p2, '900'), " &
            "(@p1, 'Ravi Nair', 52, 'M', '0MR2', @p2, '901')", w.P1, w.P2, w.H)
        ' IP1 (P1) was admitted two days ago to NS1, and IP2 (P2) one day ago to NS2, both under
        ' D1 and DP1. The in-patient list expects IP2 before IP1.
        Sql("INSERT INTO IPADMISSION (IP_NO, PT_NO, DO_CODE, MH_CODE, IPD_DATE, NS_CODE, BD_CODE, DP_CODE, RSC_DESC) VALUES " &
            "(@p0, @p1, @p4, @p5, now() - interval '2 day', @p6, @p7, @p8, 'Fever'), (@p2, @p3, @p4, @p5, now() - interval '1 day', @p9, @p10, @p8, 'Chest pain')",
            w.IP1, w.P1, w.IP2, w.P2, w.D1, w.H, w.NS1, w.NS1 & "B", w.DP1, w.NS2, w.NS2 & "B")
        Return w
    End Function

    ''' <summary>Calls an operation (a POST) and reads its JSON answer.</summary>
    Friend Shared Function Emr(path As String, body As Object, headers As Object) As JToken
        ' When the body is Nothing, the text "null" is passed to Json in its place.
        Return Json("POST", Url & path, If(body, CObj("null")), headers)
    End Function

    Friend Shared Sub Ok(answer As JToken)
        ' The whole answer is given as the failure message, so a failing test shows what came
        ' back.
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
    End Sub

    ''' <summary>A dictionary, not an anonymous type: the test assembly gives anonymous types of the same names one spelling.</summary>
    Friend Shared Function Paged(w As World, Optional search As String = "") As Object
        ' searchTerm defaults to "", so a paged request always carries it.
        Return New Dictionary(Of String, Object) From {{"hospitalCode", w.H}, {"listCount", 10}, {"pageIndex", 1}, {"searchTerm", search}}
    End Function

    ' ---- auth ----

    <Fact>
    Public Sub LoginGivesATokenThatTheOtherCallsTakeAndLogoutDropsIt()
        ' The login succeeds with the user name in lower case. The returned token then works as
        ' userToken until logout, after which the same call gets 101. A wrong app token gives 101,
        ' and a wrong password gives 107.
        Dim w = MakeWorld()
        Dim answer = Json("POST", Url & "auth/login", New With {.userName = w.DocUser.ToLower(), .password = "secret"}, New With {.app_token = w.AppToken})
        Ok(answer)
        Assert.Equal("D", answer("data")("userType").ToString())
        Assert.Equal(w.H, answer("data")("hospital")("hospitalCode").ToString())
        ' The client headers take arbitrary values here; only the token and user code come from
        ' the login.
        Dim headers = New With {.userToken = answer("data")("userToken").ToString(), .userId = w.DocUser, .clientType = "a", .deviceName = "b", .appVersionName = "c"}
        Ok(Emr("home/hospital_list", Nothing, headers))
        Ok(Emr("auth/logout", New With {.deviceId = "x"}, headers))
        Assert.Equal(101, Code(Emr("home/hospital_list", Nothing, headers)))
        Assert.Equal(101, Code(Json("POST", Url & "auth/login", New With {.userName = w.DocUser, .password = "secret"}, New With {.app_token = "WRONG"})))
        Assert.Equal(107, Code(Json("POST", Url & "auth/login", New With {.userName = w.DocUser, .password = "wrong"}, New With {.app_token = w.AppToken})))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheCurrentOne()
        Dim w = MakeWorld()
        ' A wrong current password gives 102. After the change, the login takes "new1".
        Assert.Equal(102, Code(Emr("auth/change_password", New With {.currentPassword = "wrong", .newPassword = "new1"}, w.Doctor())))
        Ok(Emr("auth/change_password", New With {.currentPassword = "secret", .newPassword = "new1"}, w.Doctor()))
        Ok(Json("POST", Url & "auth/login", New With {.userName = w.DocUser, .password = "new1"}, New With {.app_token = w.AppToken}))
    End Sub

    ' ---- home ----

    <Fact>
    Public Sub HospitalListHasTheUsersHospital()
        Dim w = MakeWorld()
        ' The hospital list needs no body; Emr sends "null" in its place.
        Dim answer = Emr("home/hospital_list", Nothing, w.Doctor())
        Ok(answer)
        Assert.Equal(w.H, answer("data")("hospitalList")(0)("hospitalCode").ToString())
        ' The Wrong() headers are expected to give 101.
        Assert.Equal(101, Code(Emr("home/hospital_list", Nothing, w.Wrong())))
    End Sub

    <Fact>
    Public Sub NursingStationListHasTheHospitalsStations()
        Dim w = MakeWorld()
        ' The stations come back in the order NS1, NS2. The search "ward b" in lower case matches
        ' only 'Ward B'.
        Dim answer = Emr("home/ns_list", Paged(w), w.Doctor())
        Ok(answer)
        Assert.Equal({w.NS1, w.NS2}, answer("data")("nsList").Select(Function(n) n("nsCode").ToString()).ToArray())
        Assert.Single(Emr("home/ns_list", Paged(w, "ward b"), w.Doctor())("data")("nsList"))
    End Sub

    <Fact>
    Public Sub DoctorListShowsADoctorUserOnlyHimself()
        ' The nurse sees both D1 and D2, while the doctor user sees only D1. An empty hospitalCode
        ' gives 107.
        Dim w = MakeWorld()
        ' Doctors of no hospital (other services' tests make them) are listed for every hospital: one long page, theirs left out.
        Dim answer = Emr("home/doctor_list", New Dictionary(Of String, Object) From {{"hospitalCode", w.H}, {"listCount", 1000}, {"pageIndex", 1}, {"searchTerm", ""}}, w.Nurse())
        Ok(answer)
        ' The filter drops only doctors with no MH_CODE. A doctor of another hospital left in the
        ' list would break the equality.
        Assert.Equal({w.D1, w.D2}, answer("data")("doctorList").Select(Function(n) n("doCode").ToString()).Where(Function(c) c = w.D1 OrElse c = w.D2 OrElse Scalar("SELECT MH_CODE FROM DOCTOR WHERE DO_CODE = @p0", c) & "" <> "").ToArray())
        Assert.Equal({w.D1}, Emr("home/doctor_list", Paged(w), w.Doctor())("data")("doctorList").Select(Function(n) n("doCode").ToString()).ToArray())
        Assert.Equal(107, Code(Emr("home/doctor_list", New With {.hospitalCode = "", .listCount = 10, .pageIndex = 1}, w.Nurse())))
    End Sub

    <Fact>
    Public Sub DepartmentListHasTheHospitalsDepartments()
        Dim w = MakeWorld()
        ' Departments of no hospital (other services' tests make them) are listed for every hospital: one long page, theirs left out.
        Dim answer = Emr("home/department_list", New Dictionary(Of String, Object) From {{"hospitalCode", w.H}, {"listCount", 1000}, {"pageIndex", 1}, {"searchTerm", ""}}, w.Doctor())
        Ok(answer)
        ' As with doctors, only departments without MH_CODE are filtered out, and the hospital's
        ' two departments are expected in the order DP1, DP2.
        Assert.Equal({w.DP1, w.DP2}, answer("data")("departmentList").Select(Function(n) n("dpCode").ToString()).Where(Function(c) Scalar("SELECT MH_CODE FROM DEPARTMENT WHERE DP_CODE = @p0", c) & "" <> "").ToArray())
    End Sub

    <Fact>
    Public Sub PatientTypeListHasTheTypes()
        Dim w = MakeWorld()
        Dim t1 = Unique("PT"), t2 = Unique("PT")
        ' Both descriptions begin with t1 & "type", so searching for that text finds two types.
        Sql("INSERT INTO PATIENTTYPE (PT_CODE, PTC_DESC) VALUES (@p0, @p2), (@p1, @p2 || ' VIP')", t1, t2, t1 & "type")
        Dim answer = Emr("home/patienttype_list", Paged(w, t1 & "type"), w.Doctor())
        Ok(answer)
        Assert.Equal(2, answer("data")("patientTypeList").Count())
    End Sub

    <Fact>
    Public Sub InPatientListCountsByStatusAndFilters()
        Dim w = MakeWorld()
        Dim answer = Emr("home/inpatient_list", Paged(w), w.Doctor())
        Ok(answer)
        ' IP2, admitted one day ago, comes before IP1, admitted two days ago. P1's name comes back
        ' as 'Mrs.Asha Rao', from the salutation alias 'Mrs', a dot and the name.
        Assert.Equal({w.IP2, w.IP1}, answer("data")("inpatientList").Select(Function(n) n("ipno").ToString()).ToArray())
        Assert.Equal("Mrs.Asha Rao", answer("data")("inpatientList")(1)("patientName").ToString())
        Assert.Equal("2", answer("data")("admittedPatients").ToString())
        ' Discharging IP1 directly in the table lets the filter by status be checked. Only IP1 is
        ' expected under "Discharged".
        Sql("UPDATE IPADMISSION SET IPC_STATUS = 'D', IPD_DISC = now() WHERE IP_NO = @p0", w.IP1)
        Dim discharged = Emr("home/inpatient_list", New With {.hospitalCode = w.H, .listCount = 10, .pageIndex = 1, .patientStatus = {"Discharged"}}, w.Doctor())
        Assert.Equal({w.IP1}, discharged("data")("inpatientList").Select(Function(n) n("ipno").ToString()).ToArray())
        Assert.Equal("Discharged", discharged("data")("inpatientList")(0)("status").ToString())
        ' Filtering by NS2 leaves a single in-patient, since only IP2 was admitted there.
        Assert.Single(Emr("home/inpatient_list", New With {.hospitalCode = w.H, .listCount = 10, .pageIndex = 1, .nsCodes = {w.NS2}}, w.Doctor())("data")("inpatientList"))
    End Sub

    <Fact>
    Public Sub InPatientAndAppMenuGiveTheMenusOfTheUsersForm()
        Dim w = MakeWorld()
        ' The menu rows of app 'EA' are cleared first, so only the three rows below exist.
        Sql("DELETE FROM APPMENU WHERE AM_APPID = 'EA'")
        ' Two menus have form 'DM' and one has 'NM'. The doctor gets VITALS then DIAGNOSIS, which
        ' matches MENUGROUPORDER 1 before 2, and the nurse gets only NURSENOTES.
        Sql("INSERT INTO APPMENU (AM_APPID, CMENU_UNIQUEID, MENUID, MENUNAME, MENUGROUP, MENUORDER, MENUGROUPORDER, AM_FORM) VALUES " &
            "('EA', 'VITALS', '1', 'Vitals', 'Nursing', 1, 1, 'DM'), ('EA', 'DIAGNOSIS', '2', 'Diagnosis', 'Clinical', 1, 2, 'DM'), ('EA', 'NURSENOTES', '3', 'Nurse notes', 'Nursing', 2, 1, 'NM')")
        Dim answer = Emr("home/inpatient", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1}, w.Doctor())
        Ok(answer)
        Assert.Equal({"VITALS", "DIAGNOSIS"}, answer("data")("appMenu").Select(Function(n) n("menuId").ToString()).ToArray())
        Dim menu = Emr("home/appmenu", Paged(w), w.Nurse())
        Ok(menu)
        Assert.Equal({"NURSENOTES"}, menu("data")("appMenu").Select(Function(n) n("menuId").ToString()).ToArray())
    End Sub

End Class

''' <summary>
''' MisAPI (MisAPI/MisAPI.svc): login with the MIS app's token, then the calls that take the user
''' token it gives.
''' </summary>
Public Class MisAPITests

    ''' <summary>
    ''' Base path of every MisAPI call; the helpers and tests append the operation, such as
    ''' auth/login or home/hospital_list.
    ''' </summary>
    Private Const Url As String = "/MisAPI/MisAPI.svc/v1/"

    ''' <summary>A user of one hospital, and the MIS app's token; USC_PASS as USERS keeps it.</summary>
    Private Shared Function MakeUser(ByRef appToken As String, ByRef hospitalCode As String) As String
        ' Each call seeds its own app token, user and hospital from Unique values, so tests share
        ' no rows and can run in any order against one database; the ByRef parameters hand the
        ' token and hospital code back to the caller.
        Dim userCode = Unique("U")
        appToken = Unique("APP")
        hospitalCode = Unique("H")
        ' The token is filed under the MISApp id; Login sends it as the app_token header, and a
        ' token not in this table is refused with 101.
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('MISApp', @p0)", appToken)
        ' USC_PASS gets each character of "secret" moved up ten code points ('s', 115, becomes
        ' 125), the form this test stores in USERS, and a login with the plain "secret" then
        ' succeeds. US_CODE and USC_NAME both take the user code, since @p0 appears twice.
        Sql("INSERT INTO USERS (US_CODE, USC_NAME, USC_PASS, USC_REALNAME, USC_EMAIL, USC_MOBILENO) VALUES (@p0, @p0, @p1, 'Mis User', 'mis@example.org', '9000000001')",
            userCode, New String("secret".Select(Function(c) ChrW(AscW(c) + 10)).ToArray()))
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC) VALUES (@p0, 'City Hospital')", hospitalCode)
        ' This link is what puts the hospital in home/hospital_list and lets home/dashboard_live
        ' accept its code for this user.
        Sql("INSERT INTO USERHOSPITAL (US_CODE, MH_CODE) VALUES (@p0, @p1)", userCode, hospitalCode)
        Return userCode
    End Function

    ''' <summary>
    ''' The user code is lowered before it is sent, so a passing login shows the service finds the
    ''' user without the case matching the stored code.
    ''' </summary>
    Private Shared Function Login(userCode As String, appToken As String, Optional password As String = "secret") As JToken
        Return Json("POST", Url & "auth/login", New With {.userName = userCode.ToLower(), .password = password}, New With {.app_token = appToken})
    End Function

    '''<summary>A new user, logged in: the headers of its calls.</summary>
    Private Shared Function LoggedIn(ByRef userCode As String, ByRef appToken As String, ByRef hospital As String) As Object
        ' Logs the fresh user in with the default password and returns an anonymous object whose
        ' userToken and userId become the request headers of the calls that need a signed-in user.
        userCode = MakeUser(appToken, hospital)
        Return New With {.userToken = Login(userCode, appToken)("data")("userToken").ToString(), .userId = userCode}
    End Function

    <Fact>
    Public Sub LoginGivesAUserTokenOnlyForAKnownAppAndPassword()
        Dim appToken = "", hospital = ""
        Dim userCode = MakeUser(appToken, hospital)
        Dim answer = Login(userCode, appToken)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal("Mis User", answer("data")("userName").ToString())
        ' The returned token must sit in USERTOKEN exactly once, under MISApp and this user.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM USERTOKEN WHERE UT_APPID = 'MISApp' AND US_CODE = @p0 AND UT_TOKEN = @p1", userCode, answer("data")("userToken").ToString()))

        ' A token absent from APPTOKEN gives 101; a known token with a wrong password gives 107.
        Assert.Equal(101, Code(Login(userCode, "WRONG")))
        Assert.Equal(107, Code(Login(userCode, appToken, "wrong")))
    End Sub

    <Fact>
    Public Sub HospitalListHasTheUsersHospitals()
        Dim userCode = "", appToken = "", hospital = ""
        Dim headers = LoggedIn(userCode, appToken, hospital)
        Dim answer = Json("POST", Url & "home/hospital_list", Nothing, headers)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' The fresh user is linked to one hospital only, so element 0 of hospitalList must be it.
        Assert.Equal(hospital, answer("data")("hospitalList")(0)("hospitalCode").ToString())
        ' The userId is right and only the userToken is wrong, so this 101 is about the token.
        Assert.Equal(101, Code(Json("POST", Url & "home/hospital_list", Nothing, New With {.userToken = "WRONG", .userId = userCode})))
    End Sub

    <Fact>
    Public Sub LiveDashboardCountsTheDaysVisitsAndBills()
        Dim userCode = "", appToken = "", hospital = ""
        Dim headers = LoggedIn(userCode, appToken, hospital)
        Dim visit = Unique("V")
        ' One visit in the user's hospital on the filter day, with three detail rows: two of type
        ' N and one R, which the report counts as 2 new visits and 1 revisit.
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE) VALUES (@p0, @p0, '2024-03-05 10:00', @p1)", visit, hospital)
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, VSC_VISITTYPE) VALUES (@p0, 'P1', 'N'), (@p0, 'P2', 'N'), (@p0, 'P3', 'R')", visit)
        ' Two bills on that day: an OP bill of 100 not cancelled and a PH bill of 40 with
        ' BLC_CANCEL 'Y', giving OPRevenue 100 and CancelledBills 1. The serial numbers join 1 and
        ' 2 onto the visit's unique value with SQL string concatenation, so they stay unique per
        ' run.
        Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, BLC_PAYMODE, BLN_AMOUNT, BLC_CANCEL) VALUES " &
            "(@p0 || '1', @p1, '2024-03-05', 'OP', 'C', 100, 'N'), (@p0 || '2', @p1, '2024-03-05', 'PH', 'C', 40, 'Y')", visit, hospital)

        ' filterDate goes slash-separated, year first; the dash-separated, day-first form below is
        ' refused with 102.
        Dim answer = Json("POST", Url & "home/dashboard_live", New With {.hospitalCode = hospital, .filterDate = "2024/03/05"}, headers)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' The report is a list of type/value pairs; keying it by type lets the asserts ignore its
        ' order.
        Dim report = answer("data")("dashboard")("report").ToDictionary(Function(r) r("type").ToString(), Function(r) r("value").ToString())
        Assert.Equal("2", report("new_visit"))
        Assert.Equal("1", report("re_visit"))
        Assert.Equal(100D, CDec(report("OPRevenue")))
        Assert.Equal("1", report("CancelledBills"))

        Dim badDate = Json("POST", Url & "home/dashboard_live", New With {.hospitalCode = hospital, .filterDate = "05-03-2024"}, headers)
        Assert.Equal(102, Code(badDate))
        ' A hospital code this user is not linked to gives 106.
        Dim otherHospital = Json("POST", Url & "home/dashboard_live", New With {.hospitalCode = "NONE"}, headers)
        Assert.Equal(106, Code(otherHospital))
    End Sub

    <Fact>
    Public Sub LogoutEndsTheUserToken()
        Dim userCode = "", appToken = "", hospital = ""
        Dim headers = LoggedIn(userCode, appToken, hospital)
        ' The first logout ends the token, so the same headers on the second call are refused with
        ' 101.
        Assert.True(Json("POST", Url & "auth/logout", New With {.deviceId = "d1"}, headers)("success").Value(Of Boolean))
        Assert.Equal(101, Code(Json("POST", Url & "auth/logout", New With {.deviceId = "d1"}, headers)))
    End Sub

    <Fact>
    Public Sub ChangePasswordNeedsTheCurrentOne()
        Dim userCode = "", appToken = "", hospital = ""
        Dim headers = LoggedIn(userCode, appToken, hospital)
        ' A wrong current password and an empty new one both give 102; only after the valid change
        ' does a login with the new password succeed, which shows the change is stored.
        Assert.Equal(102, Code(Json("POST", Url & "auth/change_password", New With {.currentPassword = "wrong", .newPassword = "next"}, headers)))
        Assert.Equal(102, Code(Json("POST", Url & "auth/change_password", New With {.currentPassword = "secret", .newPassword = ""}, headers)))
        Assert.True(Json("POST", Url & "auth/change_password", New With {.currentPassword = "secret", .newPassword = "next"}, headers)("success").Value(Of Boolean))
        Assert.True(Login(userCode, appToken, "next")("success").Value(Of Boolean))
    End Sub

End Class

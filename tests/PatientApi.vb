''' <summary>
''' The rows and calls the PatientAPI tests share: the patient app (its token and settings), a
''' hospital with two doctors, patients, and users signed up and verified through the API.
''' </summary>
Public Module PatientApi

    Public Const PatientUrl As String = "/PatientAPI/PatientAPI.svc/v1/"
    Public Const AppToken As String = "PATIENTAPP-TEST"

    ''' <summary>The patient app's token and its settings row (OTP text, booking limits), the
    ''' salutations a sign-up names and a hospital group (auth/login reads the first HOSPITAL row).</summary>
    Public Sub EnsureApp()
        Sql("INSERT INTO HOSPITAL (HO_CODE, HOC_DESC) VALUES ('HOAPP', 'Group') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS, SAC_SEX) VALUES ('MR', 'Mister', 'Mr.', 'M'), ('MS', 'Miss', 'Ms.', 'F') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) SELECT 'PatientApp', @p0 WHERE NOT EXISTS (SELECT 1 FROM APPTOKEN WHERE AT_TOKEN = @p0)", AppToken)
        Sql("INSERT INTO MOBAPPSETTINGS (MSC_APPID) VALUES ('PatientApp') ON CONFLICT (MSC_APPID) DO NOTHING")
        Sql("UPDATE MOBAPPSETTINGS SET MSC_OTPTEXTFORMAT = 'Your code is %s', MSC_MSGURL = 'http://127.0.0.1:9/sms', MSC_HOSTIPADDRESS = 'http://host', " &
            "MSC_MEMBEROTPREQ = 'N', MSC_MULTIPLEAPPOINMENTENABLED = 'Y', MSC_MARKARRIVAL = 'Y', MSC_PASSPROTECTED = 'N' WHERE MSC_APPID = 'PatientApp'")
    End Sub

    ''' <summary>Points the app's SMS gateway (MSC_MSGURL) at a listener on this machine that takes
    ''' one message, answers as the gateway does ("OTP Sent Successfully") and gives the message's
    ''' query (Mobileno, Message). The caller stops the listener.</summary>
    Public Function SmsGateway(listener As Net.HttpListener) As Task(Of Specialized.NameValueCollection)
        Dim port = 19000 + New Random().Next(1000)
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Sql("UPDATE MOBAPPSETTINGS SET MSC_MSGURL = @p0 WHERE MSC_APPID = 'PatientApp'", $"http://127.0.0.1:{port}/sms")
        Return listener.GetContextAsync().ContinueWith(Function(t)
                                                           Dim bytes = Text.Encoding.UTF8.GetBytes("OTP Sent Successfully")
                                                           t.Result.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                           t.Result.Response.Close()
                                                           Return t.Result.Request.QueryString
                                                       End Function)
    End Function

    ''' <summary>The request headers of the app for the user (memberId 1 unless given).</summary>
    Public Function Headers(Optional userId As String = "", Optional userToken As String = "", Optional memberId As String = "1", Optional appTok As String = AppToken) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{"app-token", appTok}, {"userId", userId}, {"userToken", userToken}, {"memberId", memberId},
            {"clientType", "android"}, {"clientOSVersionCode", "14"}, {"appVersionName", "1.0"}, {"deviceName", "phone"}}
    End Function

    Public Function Call1(path As String, body As Object, headers As Dictionary(Of String, String)) As JToken
        Return Json("POST", PatientUrl & path, If(body, "null"), headers)
    End Function

    ''' <summary>A hospital (with its group, portal settings and OP counter) whose two doctors
    ''' consult in one session every day, with a time schedule every weekday: its code, the doctors'.</summary>
    Public Function MakeHospital(ByRef doctor1 As String, ByRef doctor2 As String) As String
        EnsureApp()
        Dim h = Unique("H"), ho = Unique("HO"), session = Unique("S")
        doctor1 = Unique("D") : doctor2 = Unique("D")
        Sql("INSERT INTO HOSPITAL (HO_CODE, HOC_DESC) VALUES (@p0, 'Group')", ho)
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, HO_CODE, MHC_ALIAS, MHC_ADDRESS) VALUES (@p0, 'City Hospital', @p1, 'CH', '1 Main St')", h, ho)
        Sql("INSERT INTO PORTALSETTINGS (MH_CODE, PSC_DEFPORTALUSCODE, PSC_DEFSACODE, PSC_ALLOWREGISTRATION, PSC_OPCNTRCODE, PSC_DEFBKCCODE, PSC_DEFPORTALDOCODE, PSC_DEFPORTALOUCODE) " &
            "VALUES (@p0, 'PORTAL', 'MR', 'Y', @p1, 'B1', @p2, 'OU1')", h, h & "C", doctor1)
        Sql("INSERT INTO OPCOUNTER (CN_CODE, CNC_DESC, BL_CODE, MH_CODE) VALUES (@p0, 'Counter', 'BL1', @p1)", h & "C", h)
        Sql("INSERT INTO DEPARTMENT (DP_CODE, DPC_DESC, DPC_ALIAS) VALUES (@p0, 'General Medicine', 'GM')", h & "GM")
        Sql("INSERT INTO CONSULTSESSION (CS_CODE, CSC_DESC, CSN_STIME, CSN_ETIME) VALUES (@p0, 'Morning', '00:01', '23:59')", session)
        For Each d In {doctor1, doctor2}
            Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DP_CODE, DOC_ALIAS, DOC_QUAL, DON_CONSULTFEE, SA_CODE) VALUES (@p0, @p1, @p2, 'DR', 'MBBS', 0, 'MS')",
                d, If(d = doctor1, "Asha Rao", "Ravi Menon"), h & "GM")
            Sql("INSERT INTO DOCTORSESSION (DO_CODE, MH_CODE, CS_CODE, SSN_TOTAL, SSN_INETTOKEN, SSN_INETSTART, SSN_ADVSTEP, SSN_DURATION) VALUES (@p0, @p1, @p2, 20, 10, 1, 1, 10)", d, h, session)
            For wd As Integer = 0 To 6
                Sql("INSERT INTO DOCTORSCHEDULE VALUES (@p0, @p1, @p2, @p3, '00:15', '23:00', NULL, NULL, 15)", Unique("SC"), d, h, wd)
            Next
        Next
        Return h
    End Function

    ''' <summary>A hospital with two doctors and a user who is its patient: the headers of his calls.</summary>
    Public Function PatientUser(ByRef hospital As String, ByRef d1 As String, ByRef d2 As String, Optional ByRef pt As String = Nothing) As Dictionary(Of String, String)
        hospital = MakeHospital(d1, d2)
        pt = MakePatient("1", "John Doe")
        Dim token = ""
        Dim userId = NewUser(token, pt)
        Return Headers(userId, token)
    End Function

    ''' <summary>A patient of the hospital with the mobile number; his number.</summary>
    Public Function MakePatient(mobile As String, name As String, Optional dob As String = "1980-05-06") As String
        Dim pt = Unique("P")
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTD_DOB, PTC_MOBILE, PTC_SEX, SA_CODE) VALUES (@p0, @p1, @p2::timestamp, @p3, 'M', 'MR')", pt, name, dob, mobile)
        Return pt
    End Function

    Public Function NewMobile() As String
        Return "9" & (Guid.NewGuid().GetHashCode() And &H7FFFFFFF).ToString("D10").Substring(0, 9)
    End Function

    Public Function Md5(value As String) As String
        Using h = Security.Cryptography.MD5.Create()
            Return String.Concat(h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(value & "sysatro")).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    Public Function SignUpBody(userName As String, mobile As String, pt As String) As Object
        Return New With {.mobNo = mobile, .name = "User " & userName, .dateOfBirth = "06/05/1980", .MRDNo = pt, .email = userName & "@example.com", .gender = "M",
                         .userName = userName, .password = "secret1", .address1 = "1 Main", .address2 = "", .address3 = "", .address4 = "", .pinCode = "12345", .saCode = "MR"}
    End Function

    ''' <summary>The verification the server expects for the OTP it keeps on the user: the OTP
    ''' and the signature VerifyOtp computes.</summary>
    Public Function VerifyBody(userId As String, mobile As String, Optional otp As String = Nothing) As Object
        Dim kept = Scalar("SELECT PPC_OTP || '|' || to_char(PPD_OTPGENTIME, 'YYYY-MM-DD HH24:MI:SS') FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO = 1", userId).ToString().Split("|"c)
        Return New With {.loginType = "phoneAuth", .mobNo = mobile, .email = "", .otp = If(otp, kept(0)), .otpSignature = Md5("<OTP_SIGNATURE_SECRET>" & userId & kept(1) & kept(0)), .userId = userId}
    End Function

    ''' <summary>A user signed up (for the patient pt when given), his mobile number verified by
    ''' OTP: his id and token.</summary>
    Public Function NewUser(ByRef userToken As String, Optional pt As String = "", Optional ByRef mobile As String = Nothing) As String
        EnsureApp()
        Dim userName = Unique("u").ToLower()
        mobile = If(mobile, NewMobile())
        If pt <> "" Then Sql("UPDATE PATIENT SET PTC_MOBILE = @p1 WHERE PT_NO = @p0", pt, mobile)
        Dim userId = Call1("user/signup", SignUpBody(userName, mobile, pt), Headers())("data")("userId").ToString()
        Call1("auth/get_otp", New With {.loginType = "phoneAuth", .mobNo = mobile, .email = ""}, Headers(userId))
        userToken = Call1("auth/verify_otp", VerifyBody(userId, mobile), Headers(userId))("data")("userToken").ToString()
        Return userId
    End Function

    ''' <summary>The first value the SQL gives, as text.</summary>
    Public Function SqlText(command As String, ParamArray values As Object()) As String
        Return Scalar(command, values) & ""
    End Function

    Public Function Tomorrow() As String
        Return Date.Today.AddDays(1).ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module

''' <summary>
''' ChatbotAPI (ChatbotAPI/ChatbotAPI.svc): a patient found, hospitals, departments, doctors, their
''' sessions, slots and tokens, a booking blocked then confirmed, lab results, a doctor's leave.
''' The tests share the hospital settings (AppointmentMode, ChatBotDeptGroup) and the PatientApp
''' settings, so they stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class ChatbotAPITests

    ''' <summary>
    ''' Each call appends its route, such as "user/check_mrd", to this base path.
    ''' </summary>
    Private Const Url As String = "/ChatbotAPI/ChatbotAPI.svc/v1/"

    ''' <summary>The codes of the rows one test made.</summary>
    Private Class Site
        ''' <summary>
        ''' Every code comes from Unique, so parallel runs don't share rows. Patient is Unique("")
        ''' cut to ten characters, which is the whole ten-character value. Mobile is "9" followed by
        ''' ten characters.
        ''' </summary>
        Public User, Token, Hospital, Doctor, Department, Morning, Evening, Patient, Mobile As String
    End Class

    ''' <summary>
    ''' An interface user and his token (the userToken and app-token headers); a hospital with
    ''' portal settings (fees 100, 300, 50; booking from today on); a doctor of a department with a
    ''' morning (09:00-13:00, 10 internet tokens) and an evening session, no consultation on
    ''' Sundays, and a time schedule every day 09:00-11:00 in slots of 30 minutes with a break
    ''' 10:00-10:30; a patient with a mobile number.
    ''' </summary>
    Private Shared Function MakeSite() As Site
        Dim s As New Site With {.User = Unique("U"), .Token = Unique("T"), .Hospital = Unique("H"), .Doctor = Unique("DR"), .Department = Unique("D"),
                                .Morning = Unique("S"), .Evening = Unique("S"), .Patient = Unique("").Substring(0, 10), .Mobile = Unique("9")}
        ' Post sends Token as the app_token header and User as the userToken header. The tests at
        ' 460 to 475 show a missing or wrong value of either is refused with code 101.
        Sql("INSERT INTO LABAPIUSER VALUES (@p0, @p1)", s.User, s.Token)
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_ALIAS, MHC_ADDRESS) VALUES (@p0, 'City Hospital', 'CITY', 'MG Road')", s.Hospital)
        ' With consultation 300 and advance 50, the tests expect sumFee 300 + 50 = 350. The
        ' registration fee of 100 is left out because the patient's renewal date at 415 lies in
        ' 2099.
        Sql("INSERT INTO PORTALSETTINGS (MH_CODE, PSC_DEFPORTALUSCODE, PSC_OPCNTRCODE, PSC_PAYMENT, PSC_REGCODE, PSN_REGFEE, PSC_CONCODE, PSN_CONFEE, " &
            "PSC_ADVCODE, PSN_ADVFEE, PSN_APPGRACEDAY, PSC_ALLOWREGISTRATION) VALUES (@p0, 'U1', @p0, 'Y', 'REG', 100, 'CON', 300, 'ADV', 50, 0, 'N')", s.Hospital)
        Sql("INSERT INTO OPCOUNTER VALUES (@p0, 'OP', 'BL1', @p0)", s.Hospital)
        Sql("INSERT INTO DEPARTMENT VALUES (@p0, 'Cardiology', 'CARD', NULL, NULL)", s.Department)
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DP_CODE, DOC_QUAL) VALUES (@p0, 'Dr. Anil', @p1, 'MD')", s.Doctor, s.Department)
        Sql("INSERT INTO CONSULTSESSION VALUES (@p0, 'Morning', '09:00', '13:00'), (@p1, 'Evening', '16:00', '20:00')", s.Morning, s.Evening)
        ' The fifth values, 10 for the morning and 5 for the evening, are what token_list reports
        ' as available when nothing is booked. The last column, 'SUN', is the test's
        ' non-consulting day.
        Sql("INSERT INTO DOCTORSESSION VALUES (@p0, @p1, @p2, 30, 10, 1, 1, 10, 'SUN'), (@p0, @p1, @p3, 20, 5, 1, 1, 10, 'SUN')", s.Doctor, s.Hospital, s.Morning, s.Evening)
        ' generate_series makes one schedule per weekday, coded as the doctor code followed by 0
        ' to 6. The test at 628 rebuilds that code from DayOfWeek, where Sunday is 0.
        Sql("INSERT INTO DOCTORSCHEDULE SELECT @p0 || d, @p0, @p1, d, '09:00', '11:00', '10:00', '10:30', 30 FROM generate_series(0, 6) d", s.Doctor, s.Hospital)
        Sql("INSERT INTO SALUTATION VALUES ('MR', 'Mister', 'Mr.') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTD_DOB, PTC_MOBILE, PTC_SEX, SA_CODE, PTD_RENEWDATE, MH_CODE) VALUES (@p0, 'Ravi', '1985-03-07', @p1, 'M', 'MR', '2099-01-01', @p2)",
            s.Patient, s.Mobile, s.Hospital)
        ' Settings live in shared rows that tests change, so every MakeSite puts them back to
        ' Token mode, no department group, and email appointment and teleconsultation turned off.
        Setting("AppointmentMode", "Token")
        Setting("ChatBotDeptGroup", "")
        Sql("INSERT INTO MOBAPPSETTINGS (MSC_APPID) VALUES ('PatientApp') ON CONFLICT (MSC_APPID) DO UPDATE SET MSC_ENABLEEMAILAPPOINTMENT = 'N', MSC_TELECONSULTENABLED = 'N'")
        Return s
    End Function

    Private Shared Function Post(s As Site, path As String, body As Object) As JToken
        ' Send turns the underscore of the property app_token into the header name "app-token".
        Return Json("POST", Url & path, body, New With {.app_token = s.Token, .userToken = s.User})
    End Function

    ''' <summary>A day ahead (at least tomorrow) that is not a Sunday, as yyyy/MM/dd.</summary>
    Private Shared Function Weekday(Optional days As Integer = 1) As Date
        ' Returns a Date, which callers format with Ymd. If the day lands on a Sunday it moves to
        ' Monday, so the 'SUN' rule never hides the sessions.
        Dim d = Date.Today.AddDays(days)
        If d.DayOfWeek = DayOfWeek.Sunday Then d = d.AddDays(1)
        Return d
    End Function

    Private Shared Function Ymd(d As Date) As String
        ' In a format string "/" means the culture's date separator, so the invariant culture
        ' keeps the slashes literal.
        Return d.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The default slot "3" is the token the confirmation at 592 expects back.
    ''' </summary>
    Private Shared Function Booking(s As Site, day As Date, Optional slot As String = "3", Optional patientId As String = Nothing) As Object
        Return New With {.patientId = If(patientId, s.Patient), .doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day), .sessionCode = s.Morning,
                         .serialNo = "", .slotNo = slot, .timeSlot = "", .mobileno = "", .firstname = "", .lastname = "", .gender = "", .dob = "", .teleConsult = False}
    End Function

    Private Shared Function Confirmation(s As Site, bookingId As String, status As String) As Object
        ' The fees add up as 300 + 0 + 50 = 350, equal to collectedAmount and to the sumFee the
        ' hospital's settings give.
        Return New With {.hospitalCode = s.Hospital, .doctorCode = s.Doctor, .patientId = s.Patient, .bookingId = bookingId, .transactionId = "TX1",
                         .transactionStatus = status, .collectedAmount = 350, .consultFee = 300, .regFee = 0, .bookingFee = 50, .sumFee = 350, .bookingType = ""}
    End Function

    <Fact>
    Public Sub PatientFoundByNumberAndBirthDate()
        Dim s = MakeSite()
        Dim answer = Post(s, "user/check_mrd", New With {.MRDNo = s.Patient, .dateOfBirth = "1985/03/07", .mobNo = ""})
        Assert.True(answer("success").Value(Of Boolean))
        Assert.Equal("Ravi", answer("data")("name").ToString())
        Assert.Equal("Mr.", answer("data")("saAlias").ToString())
    End Sub

    <Fact>
    Public Sub PatientNeedsTwoMatchingFieldsAndAnAppToken()
        Dim s = MakeSite()
        ' A patient number alone, or a mobile number alone with an unknown patient number, gives
        ' code 102. The calls at 462 and 464 are refused with 101 because the app token is missing
        ' or wrong.
        Assert.Equal(102, Code(Post(s, "user/check_mrd", New With {.MRDNo = s.Patient, .dateOfBirth = "", .mobNo = ""})))
        Assert.Equal(102, Code(Post(s, "user/check_mrd", New With {.MRDNo = "UNKNOWN", .dateOfBirth = "", .mobNo = s.Mobile})))
        Dim noToken = Json("POST", Url & "user/check_mrd", New With {.MRDNo = s.Patient, .mobNo = s.Mobile})
        Assert.Equal(101, Code(noToken))
        Dim wrongToken = Json("POST", Url & "user/check_mrd", New With {.MRDNo = s.Patient, .mobNo = s.Mobile}, New With {.app_token = "WRONG", .userToken = s.User})
        Assert.Equal(101, Code(wrongToken))
    End Sub

    <Fact>
    Public Sub ACallWithoutTheUserTokenIsRefusedWhateverTheAppToken()
        Dim s = MakeSite(), key = Unique("K7")
        ' A valid APPTOKEN row still doesn't let a call through when userToken is empty or
        ' missing.
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('K7', @p0)", key)
        Dim emptyUser = New With {.app_token = key, .userToken = ""}
        Assert.Equal(101, Code(Json("POST", Url & "user/check_mrd", New With {.MRDNo = s.Patient, .dateOfBirth = "1985/03/07", .mobNo = ""}, emptyUser)))
        Assert.Equal(101, Code(Json("POST", Url & "doctor/time_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(Weekday()), .patientId = ""}, emptyUser)))
        Assert.Equal(101, Code(Json("POST", Url & "user/check_mrd", New With {.MRDNo = s.Patient, .dateOfBirth = "1985/03/07", .mobNo = ""}, New With {.app_token = key})))
    End Sub

    <Fact>
    Public Sub PatientsOfAMobileNumber()
        Dim s = MakeSite()
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_MOBILE) VALUES (@p0, 'Sita', @p1)", Unique("P"), s.Mobile)
        Dim answer = Post(s, "patient/get_patient_info_by_mobno", New With {.mobileNo = s.Mobile})
        ' Both patients share the mobile number, and the test expects them in the order Ravi,
        ' Sita. The birth date comes back as dd/MM/yyyy.
        Assert.Equal({"Ravi", "Sita"}, answer("data").Select(Function(p) p("patientName").ToString()).ToArray())
        Assert.Equal("07/03/1985", answer("data")(0)("dob").ToString())
    End Sub

    <Fact>
    Public Sub HospitalsOfADoctor()
        Dim s = MakeSite(), other = Unique("H")
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC) VALUES (@p0, 'Lake Hospital')", other)
        ' A session row at the other hospital is enough for the doctor to be listed there as well.
        Sql("INSERT INTO DOCTORSESSION (DO_CODE, MH_CODE, CS_CODE) VALUES (@p0, @p1, @p2)", s.Doctor, other, s.Morning)
        Dim answer = Post(s, "booking/hospital_list", New With {.doctorCode = s.Doctor, .departmentCode = "", .sort = ""})
        Assert.Equal({s.Hospital, other}, answer("data")("hospitalList").Select(Function(h) h("hospitalCode").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DepartmentsOfAHospitalInTheChatbotGroup()
        Dim s = MakeSite(), other = Unique("D"), hidden = Unique("D")
        ' The fifth column is the department group. The test expects only the 'CB' departments
        ' (Cardiology once it is moved into CB, and Orthopaedics), while Dental, in group 'X',
        ' stays out although its doctor has a session.
        Sql("INSERT INTO DEPARTMENT VALUES (@p0, 'Orthopaedics', 'ORTH', NULL, 'CB'), (@p1, 'Dental', 'DENT', NULL, 'X')", other, hidden)
        Sql("UPDATE DEPARTMENT SET DPC_GROUP = 'CB' WHERE DP_CODE = @p0", s.Department)
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DP_CODE) VALUES (@p0 || '2', 'Dr. Beena', @p1), (@p0 || '3', 'Dr. Chris', @p2)", s.Doctor, other, hidden)
        Sql("INSERT INTO DOCTORSESSION (DO_CODE, MH_CODE, CS_CODE) VALUES (@p0 || '2', @p1, @p2), (@p0 || '3', @p1, @p2)", s.Doctor, s.Hospital, s.Morning)
        Setting("ChatBotDeptGroup", "CB")
        Dim answer = Post(s, "booking/department_list", New With {.hospitalCode = s.Hospital, .doctorCode = "", .sort = ""})
        Assert.Equal({"Cardiology", "Orthopaedics"}, answer("data")("departmentList").Select(Function(d) d("departmentName").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DoctorsOfAHospitalByName()
        Dim s = MakeSite()
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DP_CODE) VALUES (@p0 || '2', 'Dr. Beena', @p1)", s.Doctor, s.Department)
        Sql("INSERT INTO DOCTORSESSION (DO_CODE, MH_CODE, CS_CODE) VALUES (@p0 || '2', @p1, @p2)", s.Doctor, s.Hospital, s.Morning)
        Dim all = Post(s, "booking/doctor_list", New With {.hospitalCode = s.Hospital, .departmentCode = s.Department, .doctorName = "", .sort = ""})
        Assert.Equal({"Dr. Anil", "Dr. Beena"}, all("data")("doctorList").Select(Function(d) d("doctorName").ToString()).ToArray())
        ' The lower-case "beena" with no department finds Dr. Beena, so the test expects names to
        ' match without regard to case.
        Dim named = Post(s, "booking/doctor_list", New With {.hospitalCode = s.Hospital, .departmentCode = "", .doctorName = "beena", .sort = ""})
        Assert.Equal(s.Doctor & "2", named("data")("doctorList").Single()("doctorCode").ToString())
    End Sub

    <Fact>
    Public Sub SessionsOfADoctor()
        Dim s = MakeSite()
        Dim answer = Post(s, "booking/doctorsession_list", New With {.hospitalCode = s.Hospital, .doctorCode = s.Doctor, .sort = ""})
        Assert.Equal({s.Morning, s.Evening}, answer("data")("sessionList").Select(Function(x) x("sessionCode").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub TimeSlotsSkipTheBreakAndBookedSlots()
        Dim s = MakeSite(), day = Weekday()
        Setting("AppointmentMode", "Doctor")
        ' Candidate slots are 09:00, 09:30, 10:00, 10:30 and 11:00. The break removes 10:00, and
        ' this booking removes 09:30, which leaves 09:00, 10:30 and 11:00.
        Sql("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_DOCTORCODE, APBK_LOCALHOSPITALCODE, APBK_APPFROM, APBK_APPTO, APBK_APPCANCEL) VALUES (@p0, @p1, @p2, @p3, @p3, 'N')",
            day, s.Doctor, s.Hospital, day.AddHours(9).AddMinutes(30))
        Dim answer = Post(s, "doctor/time_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day), .patientId = s.Patient})
        Assert.True(answer("data")("bookingAvailable").Value(Of Boolean))
        Assert.Equal({"09:00", "10:30", "11:00"}, answer("data")("timeSlotList").Select(Function(t) t("timeSlot").ToString()).ToArray())
        Assert.Equal("350", answer("data")("sumFee").ToString())
    End Sub

    <Fact>
    Public Sub TimeSlotsRefuseAPastDateAndAnEmptyHospital()
        Dim s = MakeSite()
        Setting("AppointmentMode", "Doctor")
        ' A date ten days back gives 107, and an empty hospital code gives 102.
        Dim past = Post(s, "doctor/time_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(Date.Today.AddDays(-10)), .patientId = ""})
        Assert.Equal(107, Code(past))
        Dim noHospital = Post(s, "doctor/time_list", New With {.doctorCode = s.Doctor, .hospitalCode = "", .appointmentDate = Ymd(Weekday()), .patientId = ""})
        Assert.Equal(102, Code(noHospital))
    End Sub

    <Fact>
    Public Sub TokensOfEachSessionWithTheFees()
        Dim s = MakeSite(), day = Weekday()
        Setting("AppointmentMode", "BySession")
        Dim answer = Post(s, "doctor/token_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day), .patientId = s.Patient})
        Dim tokens = answer("data")("tokenList")
        Assert.Equal("10", tokens(0)("availableTokenCount").ToString())
        Assert.Equal("5", tokens(1)("availableTokenCount").ToString())
        Assert.Equal(350, answer("data")("sumFee").Value(Of Integer))
    End Sub

    <Fact>
    Public Sub TokensOfANonConsultingDayGiveTheNextDates()
        ' Finds the first Sunday after today, the doctor's non-consulting day. The first date
        ' offered instead is the Monday after it, given as dd-MM-yyyy.
        Dim s = MakeSite(), sunday = Date.Today.AddDays(1)
        While sunday.DayOfWeek <> DayOfWeek.Sunday
            sunday = sunday.AddDays(1)
        End While
        Setting("AppointmentMode", "BySession")
        Dim answer = Post(s, "doctor/token_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(sunday), .patientId = ""})
        Assert.False(answer("data")("bookingAvailable").Value(Of Boolean))
        Assert.Equal(sunday.AddDays(1).ToString("dd-MM-yyyy"), answer("data")("availableDateList")(0).ToString())
    End Sub

    <Fact>
    Public Sub TokenNumbersOfASessionLeaveOutBookedOnes()
        Dim s = MakeSite(), day = Weekday()
        Setting("AppointmentMode", "Dynamic")
        ' Token 2 is taken in the morning session, so the list is expected to begin 1, 3, 4.
        Sql("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_DOCTORCODE, APBK_LOCALHOSPITALCODE, APBK_SESSIONCODE, APBK_APPTOKEN, APBK_APPCANCEL) VALUES (@p0, @p1, @p2, @p3, 2, 'N')",
            day, s.Doctor, s.Hospital, s.Morning)
        Dim answer = Post(s, "doctor/tokentime_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day), .patientId = "", .session = s.Morning})
        Dim numbers = answer("data")("tokenList").Select(Function(t) t("tokenNo").ToString()).ToArray()
        Assert.Equal({"1", "3", "4"}, numbers.Take(3).ToArray())
    End Sub

    <Fact>
    Public Sub BlockedAppointmentThenConfirmed()
        Dim s = MakeSite(), day = Weekday()
        Dim blocked = Post(s, "booking/appointment_initiate", Booking(s, day))
        Assert.True(blocked("success").Value(Of Boolean), blocked.ToString())
        Dim bookingId = blocked("data")("bookingId").ToString()
        ' Initiating holds the slot as a cancelled row, with APBK_APPCANCEL set to "Y". The
        ' confirmation at 593 turns it to "N" and links a receipt of 350.
        Assert.Equal("Y", CStr(Scalar("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO = @p0", CInt(bookingId))))

        Dim confirmed = Post(s, "booking/appointment_confirm", Confirmation(s, bookingId, "Y"))
        Assert.True(confirmed("success").Value(Of Boolean), confirmed.ToString())
        Assert.Equal("3", confirmed("data")("tokenNo").ToString())
        Assert.Equal("N", CStr(Scalar("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO = @p0", CInt(bookingId))))
        Assert.Equal(350D, CDec(Scalar("SELECT R.RPN_NETAMT FROM RECEIPTMAST R JOIN APPBOOKING A ON A.RP_SLNO = R.RP_SLNO WHERE A.APBK_SLNO = @p0", CInt(bookingId))))
    End Sub

    <Fact>
    Public Sub ConfirmationChargesNoRegistrationBeforeItIsDueAndKeepsTheMobilesUser()
        Dim s = MakeSite(), day = Weekday()
        ' RETURNING gives back the new user's serial number. The booking is expected to carry it
        ' because the user's mobile matches the patient's.
        Dim user = Scalar("INSERT INTO PORTALUSER (PUC_NAME, PUC_MOBILE, PUN_ACTIVE) VALUES ('Ravi', @p0, 1) RETURNING PUN_SLNO", s.Mobile).ToString()
        Dim bookingId = Post(s, "booking/appointment_initiate", Booking(s, day))("data")("bookingId").ToString()
        Dim confirmed = Post(s, "booking/appointment_confirm", Confirmation(s, bookingId, "Y"))
        Assert.Equal("0 350", confirmed("data")("regFee").ToString() & " " & confirmed("data")("sumFee").ToString())
        ' The receipt is expected to hold a gross of 350.00 and the detail codes AD and CN, in
        ' RPC_CNT order, with no registration line.
        Assert.Equal("350.00 AD,CN " & user, CStr(Scalar("SELECT R.RPN_GROAMT || ' ' || (SELECT string_agg(D.RPC_CODE, ',' ORDER BY D.RPC_CNT) FROM RECEIPTDETL D " &
            "WHERE D.RP_SLNO = R.RP_SLNO) || ' ' || A.PUN_SLNO FROM APPBOOKING A JOIN RECEIPTMAST R ON R.RP_SLNO = A.RP_SLNO WHERE A.APBK_SLNO = @p0", CInt(bookingId))))
    End Sub

    <Fact>
    Public Sub BookingRulesTakenTokenNoPatientFailedPayment()
        Dim s = MakeSite(), day = Weekday()
        Dim first = Post(s, "booking/appointment_initiate", Booking(s, day))("data")("bookingId").ToString()
        Post(s, "booking/appointment_confirm", Confirmation(s, first, "Y"))
        ' Slot 3 is now confirmed, so booking it again gives 103. The slots 4 and 5 used next are
        ' still free.
        Dim taken = Post(s, "booking/appointment_initiate", Booking(s, day))
        Assert.Equal(103, Code(taken))

        Dim noPatient = Post(s, "booking/appointment_initiate", Booking(s, day, "4", ""))
        Assert.Equal("appointment without valid patient number not enabled", noPatient("errorinfo")("message").ToString())

        Dim second = Post(s, "booking/appointment_initiate", Booking(s, day, "5"))("data")("bookingId").ToString()
        Dim failed = Post(s, "booking/appointment_confirm", Confirmation(s, second, "N"))
        ' A confirmation with status "N" gives 502 and leaves "Payment failed" as the cancel
        ' remark.
        Assert.Equal(502, Code(failed))
        Assert.Equal("Payment failed", CStr(Scalar("SELECT APBK_APPCANCELREMARK FROM APPBOOKING WHERE APBK_SLNO = @p0", CInt(second))))
    End Sub

    <Fact>
    Public Sub TimeSlotBookedThroughItsScheduleIsTakenOnceConfirmed()
        Dim s = MakeSite(), day = Weekday()
        ' This is the schedule code made at 413 for the weekday of day.
        Dim schedule = s.Doctor & CInt(day.DayOfWeek)
        Setting("AppointmentMode", "AppontmentByTime")
        Dim request = New With {.patientId = s.Patient, .doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day), .sessionCode = "",
                                .serialNo = schedule, .slotNo = "2", .timeSlot = "09:00", .mobileno = "", .firstname = "", .lastname = "", .gender = "", .dob = "", .teleConsult = False}
        Dim blocked = Post(s, "booking/appointment_initiate", request)
        Assert.True(blocked("success").Value(Of Boolean), blocked.ToString())
        ' The same schedule code and slot on the next date is refused with 103. The anonymous type
        ' reuses the request's property names.
        Dim otherDay = Post(s, "booking/appointment_initiate", New With {request.patientId, request.doctorCode, request.hospitalCode, .appointmentDate = Ymd(day.AddDays(1)),
                                                                        request.sessionCode, request.serialNo, request.slotNo, request.timeSlot, request.mobileno,
                                                                        request.firstname, request.lastname, request.gender, request.dob, request.teleConsult})
        Assert.Equal(103, Code(otherDay))

        ' The confirmation runs in Slots mode and the listing in Doctor mode. After the 09:00
        ' booking the test expects 09:30, 10:30 and 11:00.
        Setting("AppointmentMode", "Slots")
        Post(s, "booking/appointment_confirm", Confirmation(s, blocked("data")("bookingId").ToString(), "Y"))
        Setting("AppointmentMode", "Doctor")
        Dim slots = Post(s, "doctor/time_list", New With {.doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day), .patientId = ""})
        Assert.Equal({"09:30", "10:30", "11:00"}, slots("data")("timeSlotList").Select(Function(t) t("timeSlot").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub LabResultsLinkSentForAMatchingBill()
        Dim s = MakeSite(), bill = Unique("LB"), billNo = Unique("").Substring(0, 6)
        ' A local listener on a random port from 18000 to 18999 stands in for the chatbot send
        ' URL. It answers "Message Sent Successfully" and hands back the request's query string,
        ' and reading sent.Result waits until that request has arrived.
        Dim listener As New Net.HttpListener, port = 18000 + New Random().Next(1000)
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Dim sent = listener.GetContextAsync().ContinueWith(Function(t)
                                                               Dim bytes = Text.Encoding.UTF8.GetBytes("Message Sent Successfully")
                                                               t.Result.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                                               t.Result.Response.Close()
                                                               Return t.Result.Request.Url.Query
                                                           End Function)
        Try
            ' The send URL is written into the shared PatientApp row, which the next MakeSite
            ' doesn't reset.
            Sql("UPDATE MOBAPPSETTINGS SET MSC_CHATBOTSENDURL = @p0, MSC_HOSTIPADDRESS = 'http://portal' WHERE MSC_APPID = 'PatientApp'", $"http://127.0.0.1:{port}/send")
            Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO, BLC_BILLNO, BLC_PTNAME, BLC_MOBILENO) VALUES (@p0, @p1, now(), 'LB', @p2, @p3, 'Ravi', @p4)",
                bill, s.Hospital, s.Patient, billNo, s.Mobile)
            Sql("INSERT INTO BILLDETL (BMC_SLNO, BMC_CNT, PD_CODE) VALUES (@p0, '1', 'CBC'), (@p0, '2', 'LFT'), (@p0, '3', 'XRAY')", bill)
            ' Only CBC and LFT have results, so the answer is expected to name "CBC,LFT" and leave
            ' out XRAY, the bill line without a result.
            Sql("INSERT INTO LABRESULT (SMC_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, TSC_RESULT) VALUES ('S1', @p0, '1', 'CBC', 'HB', '14'), ('S1', @p0, '2', 'LFT', 'ALT', '30')", bill)
            Dim answer = Post(s, "patient/sendlabresults", New With {.PatientId = s.Patient, .BillNo = billNo, .MobileNo = s.Mobile})
            Assert.True(answer("success").Value(Of Boolean), answer.ToString())
            Assert.Equal("CBC,LFT", answer("PDCode").ToString())
            Assert.Contains("ptno=" & s.Patient, sent.Result)
            ' A bill number that doesn't match gives 101.
            Dim wrongBill = Post(s, "patient/sendlabresults", New With {.PatientId = s.Patient, .BillNo = "999999", .MobileNo = s.Mobile})
            Assert.Equal(101, Code(wrongBill))
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DoctorLeaveMarksOnlyItsSession()
        Dim s = MakeSite(), day = Weekday(2)
        ' The leave covers only the evening session, two or more days ahead and never a Sunday.
        ' The morning session is therefore expected to show as Available and the evening one as
        ' Not Available.
        Sql("INSERT INTO DOCTORLEAVE (DO_CODE, MH_CODE, CS_CODE, DLD_DATE) VALUES (@p0, @p1, @p2, @p3)", s.Doctor, s.Hospital, s.Evening, day)
        Dim answer = Post(s, "doctor/DoctorAvailability", New With {.HospitalCode = s.Hospital, .LeaveDate = Ymd(day), .listCount = 10, .pageIndex = 1})
        Dim sessions = answer("data")("doctorLeaveListdtl").Single()("consultationSessions")
        Assert.Equal({"Available", "Not Available"}, sessions.Select(Function(x) x("Status").ToString()).ToArray())
    End Sub

    ''' <summary>A reference as ClassDbFunctions.GetEncriptData(text, "K7API") makes it.</summary>
    Private Shared Function K7Reference(text As String) As String
        ' The key is Asc("H") XORed with each character of "K7API": 72 → 3 → 52 → 117 → 37 → 108.
        ' Each character is then XORed with 108 and with its position counting from 1, and written
        ' as two hex digits. For example "p" gives 112 Xor 108 Xor 1 = 29, which is written as
        ' "1D".
        Dim key = Asc("H"c)
        For Each c In "K7API"
            key = key Xor Asc(c)
        Next
        Return String.Concat(text.Select(Function(c, i) (Asc(c) Xor key Xor (i + 1)).ToString("X2")))
    End Function

    <Fact>
    Public Sub WhatsAppReferenceConfirmsThePatientsAppointment()
        Dim s = MakeSite(), day = Weekday()
        Sql("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_PTNO, APBK_DOCTORCODE, APBK_LOCALHOSPITALCODE, APBK_APPFROM, APBK_APPCANCEL) VALUES (@p0, @p1, @p2, @p3, @p4, 'N')",
            day, s.Patient, s.Doctor, s.Hospital, day.AddHours(9).AddMinutes(30))
        ' The reference gives the booking's patient, hospital, date and time of 09:30. A matching
        ' reference sets APBK_PTCONFIRM to "Y", while the 11:00 one matches no booking and gives
        ' "failed".
        Dim reference = K7Reference($"pa_code=""{s.Patient}"", hs_code=""{s.Hospital}"", date=""{day:yyyy-MM-dd}"", time=""09:30""")
        Assert.Equal("success", Json("POST", Url & "ConfirmAppoinment?id=" & reference)("status").ToString())
        Assert.Equal("Y", CStr(Scalar("SELECT APBK_PTCONFIRM FROM APPBOOKING WHERE APBK_PTNO = @p0", s.Patient)))
        Dim otherTime = K7Reference($"pa_code=""{s.Patient}"", hs_code=""{s.Hospital}"", date=""{day:yyyy-MM-dd}"", time=""11:00""")
        Assert.Equal("failed", Json("POST", Url & "ConfirmAppoinment?id=" & otherTime)("status").ToString())
    End Sub

    <Fact>
    Public Sub BookingWithANullPatientIdIsRefusedAsUnregistered()
        Dim s = MakeSite(), day = Weekday()
        ' DirectCast types the property as String, so the JSON carries null. It is refused with
        ' 102 and the same message as an empty patient number.
        Dim request = New With {.patientId = DirectCast(Nothing, String), .doctorCode = s.Doctor, .hospitalCode = s.Hospital, .appointmentDate = Ymd(day),
                                .sessionCode = s.Morning, .serialNo = "", .slotNo = "4", .timeSlot = "", .mobileno = "", .firstname = "", .lastname = "",
                                .gender = "", .dob = "", .teleConsult = False}
        Dim answer = Post(s, "booking/appointment_initiate", request)
        Assert.Equal(102, Code(answer))
        Assert.Equal("appointment without valid patient number not enabled", answer("errorinfo")("message").ToString())
    End Sub

    <Fact>
    Public Sub ConfirmationWithoutTheFeesReportsTheFeesCharged()
        Dim s = MakeSite(), day = Weekday()
        Dim bookingId = Post(s, "booking/appointment_initiate", Booking(s, day))("data")("bookingId").ToString()
        ' No fee fields are sent. The answer is still expected to report 300, 50 and 350, the fees
        ' the hospital's settings give.
        Dim confirmed = Post(s, "booking/appointment_confirm", New With {.hospitalCode = s.Hospital, .doctorCode = s.Doctor, .patientId = s.Patient, .bookingId = bookingId,
                                                                         .transactionId = "TX1", .transactionStatus = "Y", .collectedAmount = 350, .bookingType = ""})
        Assert.True(confirmed("success").Value(Of Boolean), confirmed.ToString())
        Assert.Equal("300 50 350", confirmed("data")("consultFee").ToString() & " " & confirmed("data")("bookingFee").ToString() & " " & confirmed("data")("sumFee").ToString())
    End Sub

    <Fact>
    Public Sub DoctorAvailabilityRefusesAWrongUserToken()
        Dim s = MakeSite()
        ' A wrong userToken is refused with success false and code 101, even when the app token is
        ' right.
        Dim answer = Json("POST", Url & "doctor/DoctorAvailability", New With {.HospitalCode = s.Hospital, .LeaveDate = Ymd(Weekday(2)), .listCount = 10, .pageIndex = 1},
                          New With {.app_token = s.Token, .userToken = "WRONG"})
        Assert.False(answer("success").Value(Of Boolean))
        Assert.Equal(101, Code(answer))
    End Sub
End Class

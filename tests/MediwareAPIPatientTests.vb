''' <summary>
''' MediwareAPI (MediwareAPI.asmx): a patient's appointments, visits, consultations and latest
''' details; doctors' details; lab and radiology results; packages; immunization schedule.
''' </summary>
Public Class MediwareAPIPatientTests

    ''' <summary>A visit of the patient to the doctor on the day (for the booking when given): its serial.</summary>
    Private Shared Function Visit(s As MediwareSite, doctor As String, day As Date, Optional booking As Integer = 0) As String
        ' One serial fills both VSC_SLNO and VS_NO. NULLIF turns the default booking 0 into NULL,
        ' so a visit made without a booking links to none. A visit given a booking serial is tied
        ' to that appointment, which GetVisitDetails relies on.
        Dim slno = Unique("V")
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE, APBK_SLNO) VALUES (@p0, @p0, @p1, @p2, NULLIF(@p3, 0))", slno, day, s.Hospital, booking)
        ' The detail row ties the visit to the site's patient and the chosen doctor, with visit
        ' type 'R'.
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE, VSC_VISITTYPE) VALUES (@p0, @p1, @p2, 'R')", slno, s.Patient, doctor)
        Return slno
    End Function

    ''' <summary>A booked appointment of the patient in the doctor's morning session: its serial.</summary>
    Private Shared Function Booking(s As MediwareSite, day As Date, token As Integer, Optional arrived As String = "N") As Integer
        ' RETURNING hands back the generated APBK_SLNO, which PatientMarkArrival takes as
        ' BookingSlno. Every booking is for the token doctor's morning session at the site's
        ' hospital, is not cancelled and has patient name 'JOHN DOE'. Arrived defaults to "N", and
        ' "Y" marks the booking arrived. The module code is the first two characters of the site's
        ' user.
        Return CInt(Scalar("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_PTNO, APBK_PTNAME, APBK_DOCTORCODE, APBK_SESSIONCODE, APBK_APPTOKEN, APBK_LOCALHOSPITALCODE, " &
                           "APBK_APPCANCEL, APBK_APPARRIVALMARK, APBK_APPFROMMODULE) VALUES (@p0, @p1, 'JOHN DOE', @p2, @p3, @p4, @p5, 'N', @p6, @p7) RETURNING APBK_SLNO",
                           day, s.Patient, s.TokenDoctor, s.Morning, token, s.Hospital, arrived, s.User.Substring(0, 2)))
    End Function

    ''' <summary>A lab bill of the patient by the token doctor with a panic haemoglobin result, and a radiology bill with a report.</summary>
    Private Shared Function Bills(s As MediwareSite) As String
        ' The unique number names the lab bill. The radiology bill uses the same number with "R"
        ' appended, which the radiology test expects back.
        Dim bill = Unique("B")
        ' ON CONFLICT DO NOTHING lets every test call this helper while each of the two procedure
        ' codes stays a single row.
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PDC_ALIAS, PG_CODE, PDC_STATUS, PDC_DEDCONS) VALUES ('HB', 'Haemoglobin', 'HB', 'HAEM', 'A', 'N'), ('XR', 'Chest X-ray', 'XR', 'RAD', 'A', 'N') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO, BLC_BILLNO, DO_CODE) VALUES (@p0, @p1, now(), 'LB', @p2, @p0, @p3), (@p0 || 'R', @p1, now(), 'RD', @p2, @p0 || 'R', @p3)",
            bill, s.Hospital, s.Patient, s.TokenDoctor)
        ' The haemoglobin result 5.1 lies below its 12 to 16 range and is flagged panic 'Y'.
        ' GetDoctorInfo reports it under GetPanicValueDetails.
        Sql("INSERT INTO LABRESULT (BMC_SLNO, PD_CODE, TSC_RESULT, TSD_DATE, LRC_NORMTYPE, TSN_RESULT, LRN_FROMNORM, LRN_TONORM, LRC_PANIC) VALUES (@p0, 'HB', '5.1', now(), 'N', 5.1, 12, 16, 'Y')", bill)
        ' The '1' here matches BmcCnt=1 in the radiology result path.
        Sql("INSERT INTO RADIOLOGYRESULT VALUES (@p0 || 'R', '1', 'XR', 'Normal')", bill)
        Return bill
    End Function

    <Fact>
    Public Sub GetAppointmentListGivesTheFutureOrPastAppointments()
        Dim s As New MediwareSite
        ' Two future bookings, tomorrow (token 4) and in two days (token 5), and one three days
        ' back (token 6).
        Booking(s, Date.Today.AddDays(1), 4)
        Booking(s, Date.Today.AddDays(2), 5)
        Booking(s, Date.Today.AddDays(-3), 6)
        ' FutureApp "Y" asks for coming appointments and "N" for past ones. The lambda returns the
        ' AppHistoryList array.
        Dim list = Function(future As String) s.Call("GetAppointmentList", MediwareSite.Args("PatientID", s.Patient, "Usercode", "", "HospitalCode", s.Hospital,
            "FutureApp", future), "AuthorizationID")("AppHistoryList")
        ' Later dates come first: token 5 (two days ahead) precedes token 4 (tomorrow).
        Assert.Equal({"5", "4"}, list("Y").Select(Function(a) a("AppToken").ToString()).ToArray())
        Assert.Equal({"6"}, list("N").Select(Function(a) a("AppToken").ToString()).ToArray())
        ' A booking that is not yet marked arrived reports the status "Booked".
        Assert.Equal("Booked", list("Y")(0)("Status").ToString())
    End Sub

    <Fact>
    Public Sub PatientMarkArrivalSavesAVisit()
        Dim s As New MediwareSite
        ' The DSOFT user is added with ON CONFLICT DO NOTHING, so the tests that insert it can run
        ' in any order.
        Sql("INSERT INTO USERS (US_CODE, USC_NAME) VALUES ('DSOFT', 'DSOFT') ON CONFLICT DO NOTHING")
        Dim slno = Booking(s, Date.Today, 1)
        Dim d = s.Call("PatientMarkArrival", MediwareSite.Args("HospitalCode", s.Hospital, "BookingSlno", slno.ToString(), "PatientId", s.Patient, "DoctorCode", s.TokenDoctor))
        Assert.Equal("Visit saved successfully", d("ReturnMessage").ToString())
        ' A site whose Token is "x" gets the authorisation error instead of a saved visit.
        Assert.Equal("Invalid Authorisation ID.", New MediwareSite With {.Token = "x"}.Call("PatientMarkArrival", MediwareSite.Args("HospitalCode", s.Hospital,
            "BookingSlno", slno.ToString(), "PatientId", s.Patient, "DoctorCode", s.TokenDoctor))("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub AVisitMarksItsBookingArrivedAndIsMatchedByIt()
        Dim s As New MediwareSite
        Sql("INSERT INTO USERS (US_CODE, USC_NAME) VALUES ('DSOFT', 'DSOFT') ON CONFLICT DO NOTHING")
        ' Only token 2 is marked arrived. Token 3, on the same day, stays booked.
        Dim two = Booking(s, Date.Today, 2)
        Booking(s, Date.Today, 3)
        Assert.True(s.Call("PatientMarkArrival", MediwareSite.Args("HospitalCode", s.Hospital, "BookingSlno", two.ToString(), "PatientId", s.Patient, "DoctorCode",
            s.TokenDoctor))("Success").Value(Of Boolean))
        Dim list = s.Call("GetAppointmentList", MediwareSite.Args("PatientID", s.Patient, "Usercode", "", "HospitalCode", s.Hospital, "FutureApp", "Y"), "AuthorizationID")
        ' Both bookings are for today. Token 3 is listed before token 2, and the arrival has
        ' turned token 2 "Arrived".
        Assert.Equal({"3 Booked", "2 Arrived"}, list("AppHistoryList").Select(Function(a) a("AppToken").ToString() & " " & a("Status").ToString()).ToArray())
        ' The arrival alone makes LastConsultedToken report 2, the highest arrived token.
        Assert.Equal("2", s.Call("LastConsultedToken", MediwareSite.Args("Doctor", s.TokenDoctor, "Session", s.Morning, "HospitalCode", s.Hospital), "AuthorizationID")("Lasttoken").ToString())
        Dim visits = s.Call("GetVisitDetails", MediwareSite.Args("FromDate", MediwareSite.Dmy(Date.Today), "Todate", MediwareSite.Dmy(Date.Today), "HospitalCode", s.Hospital),
            "AuthorizationID")
        ' The visit saved by the arrival is tied to booking 2, so GetVisitDetails lists it with
        ' that token.
        Assert.Equal("2", visits("CancelAppInfoList").Single()("TokenNo").ToString())
    End Sub

    <Fact>
    Public Sub GetConsultationDetailsListsTheVisitsWithTheirSummaryPath()
        Dim s As New MediwareSite
        ' Two visits to different doctors, one two days ago and one today.
        Dim first = Visit(s, s.TokenDoctor, Date.Today.AddDays(-2))
        Dim second = Visit(s, s.TimeDoctor, Date.Today)
        Dim d = s.Call("GetConsultationDetails", MediwareSite.Args("HospitalCode", s.Hospital, "PatientId", s.Patient, "PortalUserCode", ""), "AuthorizationID")
        ' The newest visit comes first.
        Assert.Equal({second, first}, d("ConsultationList").Select(Function(c) c("VisitNo").ToString()).ToArray())
        ' The path carries the patient number and the visit serial as query values. Only its start
        ' is checked.
        Assert.StartsWith("/EMR/TeatmentSummaryPrint.aspx?Pt_No=" & s.Patient & "&VisitNo=" & second, d("ConsultationList")(0)("Treatmentpath").ToString())
        ' A patient number with no visits answers "No Data found".
        Assert.Equal("No Data found", s.Call("GetConsultationDetails", MediwareSite.Args("HospitalCode", s.Hospital, "PatientId", "0000000000", "PortalUserCode", ""),
            "AuthorizationID")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub LastConsultedTokenIsTheHighestArrivedTokenToday()
        Dim s As New MediwareSite
        ' Tokens 2 and 3 have arrived and token 4 has not, so the last consulted token is 3, not
        ' 4.
        Booking(s, Date.Today, 2, "Y")
        Booking(s, Date.Today, 3, "Y")
        Booking(s, Date.Today, 4)
        Dim d = s.Call("LastConsultedToken", MediwareSite.Args("Doctor", s.TokenDoctor, "Session", s.Morning, "HospitalCode", s.Hospital), "AuthorizationID")
        Assert.Equal("3", d("Lasttoken").ToString())
        ' An empty session is refused with a message.
        Assert.Equal("Invalid Session.", s.Call("LastConsultedToken", MediwareSite.Args("Doctor", s.TokenDoctor, "Session", "", "HospitalCode", s.Hospital),
            "AuthorizationID")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetVisitDetailsListsTheModulesBookingsThatCameForAVisit()
        Dim s As New MediwareSite
        ' The booking for token 7 is made first and its serial is passed to the visit, which links
        ' the two.
        Visit(s, s.TokenDoctor, Date.Today, Booking(s, Date.Today, 7))
        Dim d = s.Call("GetVisitDetails", MediwareSite.Args("FromDate", MediwareSite.Dmy(Date.Today), "Todate", MediwareSite.Dmy(Date.Today), "HospitalCode", s.Hospital),
            "AuthorizationID")
        Dim row = d("CancelAppInfoList").Single()
        ' The row reports the booking's token, the session as "MOR" and the visit date in the same
        ' form that MediwareSite.Dmy produces.
        Assert.Equal("7 MOR " & MediwareSite.Dmy(Date.Today), row("TokenNo").ToString() & " " & row("Session").ToString() & " " & row("Visitdate").ToString())
    End Sub

    <Fact>
    Public Sub GetPatientLatestInfoGathersVisitAppointmentsAndResults()
        Dim s As New MediwareSite
        ' With AppointmentMode set to "Token", the future appointment's AppointmentTokenTime holds
        ' its token number, 8.
        Setting("AppointmentMode", "Token")
        Visit(s, s.TokenDoctor, Date.Today.AddDays(-1))
        Booking(s, Date.Today.AddDays(1), 8)
        Bills(s)
        Dim d = s.Call("GetPatientLatestInfo", MediwareSite.Args("PatientID", s.Patient, "HospitalCode", s.Hospital))
        Assert.Equal("JOHN DOE", d("PatientName").ToString())
        Assert.Equal(MediwareSite.Dmy(Date.Today.AddDays(-1)), d("LastVisitDate").ToString())
        Assert.Equal("8", d("FutureVisitList").Single()("AppointmentTokenTime").ToString())
        Assert.Equal("Haemoglobin", d("LastLabResultDetails").Single()("TestResultName").ToString())
        ' Both bills made by Bills appear, the lab result first and then the radiology study, each
        ' with status "Result Ready".
        Assert.Equal({"Haemoglobin:Result Ready", "Chest X-ray:Result Ready"},
            d("ResultStatusDetails").Select(Function(r) r("procedureDetl").ToString() & ":" & r("ResultStatus").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub DocInfoFindsDoctorsByName()
        Dim s As New MediwareSite
        ' The search text is lower case and still finds exactly one doctor, the token doctor.
        Dim d = s.Call("DocInfo", MediwareSite.Args("DoCode", "", "DocName", "asha " & s.TokenDoctor.ToLower(), "HospitalCode", s.Hospital), "AuthorizationID")
        Assert.Equal(s.TokenDoctor, d("DocInfoList").Single()("DoctorID").ToString())
        ' A user name made only of a space is rejected.
        Assert.Equal("Invalid User Name.", s.Call("DocInfo", MediwareSite.Args("DoCode", "", "DocName", "", "HospitalCode", s.Hospital, "UserName", " "),
            "AuthorizationID")("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetDoctorInfoCountsTheDayAndListsPanicValues()
        Dim s As New MediwareSite
        ' One booking, one visit, one surgery and one admission today, all for the token doctor,
        ' give a count of 1 for each.
        Booking(s, Date.Today, 1)
        Visit(s, s.TokenDoctor, Date.Today)
        Sql("INSERT INTO SURGERY (DO_CODE, PT_NO, SUD_DATE) VALUES (@p0, @p1, now())", s.TokenDoctor, s.Patient)
        Sql("INSERT INTO IPADMISSION (IP_NO, PT_NO, DO_CODE, MH_CODE, IPD_DATE) VALUES (@p0, @p1, @p2, @p3, now())", Unique("IP"), s.Patient, s.TokenDoctor, s.Hospital)
        ' Marking the patient VIP puts him in GetVIPPatientDetails twice: once for the admission
        ' (IP) and once for the visit (OP).
        Sql("UPDATE PATIENT SET PTC_VIP = 'Y' WHERE PT_NO = @p0", s.Patient)
        Bills(s)
        Dim d = s.Call("GetDoctorInfo", MediwareSite.Args("DoCode", s.TokenDoctor, "HosipitalCode", s.Hospital), "AuthorizationID")
        Assert.Equal("1 1 1 1", d("NoOfAppointments").ToString() & " " & d("NoOfConsultation").ToString() & " " & d("NoOfSurgery").ToString() & " " & d("NoOfAdmitPatients").ToString())
        Dim panic = d("GetPanicValueDetails").Single()
        ' Values come back with four decimals and the range as from-to: 5.1 becomes 5.1000, and 12
        ' and 16 become 12.0000-16.0000.
        Assert.Equal("Haemoglobin 5.1000 12.0000-16.0000", panic("ProcedureName").ToString() & " " & panic("ResultValue").ToString() & " " & panic("ResultRange").ToString())
        Assert.Equal({"IP", "OP"}, d("GetVIPPatientDetails").Select(Function(v) v("IpOp").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub GetLabResultURLGivesThePathOfTheBillsResults()
        Dim s As New MediwareSite
        Dim bill = Bills(s)
        ' The lambda varies the patient and the bill number. The bill date is today, the day that
        ' Bills stamps with now().
        Dim get_ = Function(patient As String, billNo As String) s.Call("GetLabResultURL", MediwareSite.Args("HospitalCode", s.Hospital, "PatientId", patient,
            "PatientName", "", "BillDate", MediwareSite.Dmy(Date.Today), "BillNo", billNo))
        Dim d = get_(s.Patient, bill)
        ' On failure, the whole response serves as the assertion message.
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        Assert.StartsWith("/Labresult/ResultPrintPreview.aspx?Page=APIResultPreview&Pdcode=", d("ResultPath").ToString())
        Assert.EndsWith("&PrintStat=N&Mode=P&HoCode=" & s.Hospital, d("ResultPath").ToString())
        ' An unknown bill answers "Failure". An unknown patient given with an empty name gets a
        ' request for the patient name.
        Assert.Equal("Failure", get_(s.Patient, "NOBILL")("ReturnMessage").ToString())
        Assert.Equal("Patient not registred in the given hospital.Please give Patientname", get_("0000000000", bill)("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetRadiologyResultDetailsListsTheReportedStudies()
        Dim s As New MediwareSite
        Dim bill = Bills(s)
        ' Only the bill with the "R" suffix has a radiology study, so exactly one row comes back.
        Dim d = s.Call("GetRadiologyResultDetails", MediwareSite.Args("HospitalCode", s.Hospital, "PatientId", s.Patient, "PortalUserCode", ""))
        Dim row = d("RadiologyBillList").Single()
        Assert.Equal(bill & "R", row("BillNo").ToString())
        ' The result path holds the bill number, the study count 1 and the hospital code.
        Assert.Equal("/Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreviewAPI&PrintStat=N&BmcSlno=" & bill & "R&BmcCnt=1&HoCode=" & s.Hospital,
            row("ResultPath").ToString())
    End Sub

    <Fact>
    Public Sub PackagesAreListedAndBookedUpToTheirDailyLimit()
        Dim s As New MediwareSite
        ' PK1 allows two bookings a day and PK2 allows one. PPN_NOBOOKINGPERDAY is what the
        ' service reports as Bookingno.
        Sql("INSERT INTO HEALTHPACKAGE (PK_CODE, MH_CODE, PKC_DESC, PKN_AMOUNT, PPC_PACKAGEPORTALNAME, PPC_PACKAGEPORTALDESCRIPTION, PPC_PACKAGEPORTALDETAILS, PPN_NOBOOKINGPERDAY) " &
            "VALUES ('PK1', @p0, 'Master', 1500, 'Master Health', 'd', 'dd', 2), ('PK2', @p0, 'Basic', 500, 'Basic Health', 'd', 'dd', 1)", s.Hospital)
        Dim list = s.Call("GetPackageDetails", MediwareSite.Args("HospitalCode", s.Hospital), "AuthorizationID")("PackageInfoList")
        Assert.Equal({"PK1:2", "PK2:1"}, list.Select(Function(p) p("Code").ToString() & ":" & p("Bookingno").ToString()).ToArray())
        ' Asks about PK2 for tomorrow. It is called again after the booking to see that the limit
        ' has been reached.
        Dim available = Function() s.Call("GetPackageAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "PackageCode", "PK2"))
        Assert.True(available()("Success").Value(Of Boolean))
        ' The booking is saved and its confirmation mailed to the booked patient.
        Dim booked = s.Call("CreatePackageBooking", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "PatientID", s.Patient,
            "PortalUserCode", "", "PortalUserMemberSlno", "", "PackageCode", "PK2", "IsNewUser", "N"))
        Assert.Equal("True Your package has been booked.", booked("Success").ToString() & " " & booked("ReturnMessage").ToString())
        Assert.Contains(MailsTo("john@example.org"), Function(m) m.Contains("Package Booking Confirmation"))
        ' There must be exactly one PACKAGEBOOKING row for this hospital, package and patient.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM PACKAGEBOOKING WHERE MH_CODE = @p0 AND PK_CODE = 'PK2' AND PT_NO = @p1", s.Hospital, s.Patient))
        ' PK2's limit of one is reached by that single booking, so tomorrow is now refused.
        Assert.Equal("Booking is over.Please try for another day.", available()("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetImmunizationScheduleGivesDueDatesFromBirth()
        Dim s As New MediwareSite
        Dim group = Unique("G")
        ' Due windows count days after birth: BCG 0 to 14, DPT 1 42 to 56, Typhoid 270 to 300.
        ' Type 'O' marks the optional vaccine.
        Sql("INSERT INTO IMMUNIZATION (IMC_AGE, IMC_VACCINATION, IMN_NODAYS, IMN_ENDNODAYS, IMC_GROUP, IMC_VACCTYPE, IMN_SORTORDER) VALUES " &
            "('Birth', 'BCG', 0, 14, @p0, 'M', 1), ('6 weeks', 'DPT 1', 42, 56, @p0, 'M', 2), ('9 months', 'Typhoid', 270, 300, @p0, 'O', 3)", group)
        ' Records the birth-dose vaccine (IMN_NODAYS 0) as given on 1990-05-05. The other two stay
        ' not given.
        Sql("INSERT INTO PATIENTIMMUNIZATION SELECT @p0, IMM_SLNO, '1990-05-05', 'given', 'ok' FROM IMMUNIZATION WHERE IMC_GROUP = @p1 AND IMN_NODAYS = 0", s.Patient, group)
        Dim schedule = Function(optional_ As Boolean) s.Call("GetImmunizationSchedule", MediwareSite.Args("HospitalCode", s.Hospital, "PatientId", s.Patient, "Category",
            group, "OptionalVaccine", optional_), "AuthorizationID")("ImmunizationList")
        Dim list = schedule(False)
        ' The due date is the birth date plus IMN_NODAYS. BCG's 0-day due date shows the birth
        ' date, 04/05/1990. Adding 42 days (27 to the end of May, then 15 into June) gives
        ' 15/06/1990 for DPT 1. Only BCG has a given date.
        Assert.Equal({"BCG:04/05/1990:05/05/1990", "DPT 1:15/06/1990:"},
            list.Select(Function(i) i("Vaccination").ToString() & ":" & i("DueDate").ToString() & ":" & i("GivenDate").ToString()).ToArray())
        ' With OptionalVaccine set to true, the optional Typhoid entry joins the list, giving all
        ' three.
        Assert.Equal(3, schedule(True).Count())
    End Sub

End Class

''' <summary>
''' PatientAPI: hospitals, departments, doctors and search; time slots, tokens, blocked
''' appointments, confirmation, history, cancellation, arrival and token tracking.
''' </summary>
<Collection("PatientAPI")>
Public Class PatientAPIBookingTests

    ''' <summary>Books (blocks, then confirms) a token of the doctor tomorrow for the member (1 unless given): the booking id.</summary>
    Private Shared Function Book(h As Dictionary(Of String, String), hospital As String, doctor As String, Optional member As String = "1") As String
        ' Token mode is set inside the helper because other tests in this class switch
        ' AppointmentMode to Session_View, Token_View or TokenNumber, and the booking calls below
        ' expect token booking.
        Setting("AppointmentMode", "Token")
        ' The initiate call needs one of the doctor's session codes, so it is read directly from
        ' DOCTORSESSION for the given doctor.
        Dim session = Scalar("SELECT CS_CODE FROM DOCTORSESSION WHERE DO_CODE = @p0", doctor).ToString()
        ' This is the first of the two booking steps: it blocks token 1 in the chosen session for
        ' tomorrow. serialNo stays empty because the booking type is tokenBased.
        Dim blocked = Call1("booking/appointment_initiate", New With {.hospitalCode = hospital, .doctorCode = doctor, .appointmentDate = Tomorrow(), .memberId = member,
                                                                       .bookingType = "tokenBased", .sessionCode = session, .serialNo = "", .token = "1"}, h)
        ' The whole response is the assertion message, so a failed block shows the server's reply
        ' rather than just a false value.
        Assert.True(blocked("success").Value(Of Boolean), blocked.ToString())
        ' The blocked booking's id links the two steps. The same id is the helper's result, and
        ' tests use it to find the APPBOOKING row through APBK_SLNO.
        Dim id = blocked("data")("bookingId").ToString()
        ' The confirmation must carry the same hospital, doctor, member and booking type as the
        ' block. It uses transactionStatus Y, no transaction id and a collected amount of 0, so no
        ' payment is involved.
        Dim confirmed = Call1("booking/appointment_confirm", New With {.hospitalCode = hospital, .doctorCode = doctor, .memberId = member, .bookingType = "tokenBased", .bookingId = id,
                                                                        .transactionId = "", .transactionStatus = "Y", .collectedAmount = 0}, h)
        Assert.True(confirmed("success").Value(Of Boolean), confirmed.ToString())
        Return id
    End Function

    <Fact>
    Public Sub GetHospitalListHasTheDoctorsHospitals()
        ' The three empty strings are filled in by PatientUser. Every later call reads the
        ' hospital and the two doctor codes from them.
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' With the list filtered by the first doctor, the first hospital returned must be the one
        ' PatientUser set up.
        Dim answer = Call1("booking/hospital_list", New With {.doctorCode = d1, .departmentCode = "", .pageNo = "1", .sort = "asc"}, h)
        Assert.Equal(hospital, answer("data")("hospitalList")(0)("hospitalCode").ToString())
        ' The same call without departmentCode, pageNo and sort must come back with code 102
        ' rather than a list.
        Assert.Equal(102, Code(Call1("booking/hospital_list", New With {.doctorCode = d1}, h)))
    End Sub

    <Fact>
    Public Sub GetDepartmentListListsTheDepartmentsOfEveryGroup()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' The operation passes "N" as GetDepartmentListForAPI's department group: no group.
        Sql("UPDATE DEPARTMENT SET DPC_GROUP = 'CHAT' WHERE DP_CODE = @p0", hospital & "GM")
        ' The GM department was just moved into the CHAT group and must still come first. This
        ' shows that the listing does not drop departments by group.
        Dim answer = Call1("booking/department_list", New With {.hospitalCode = hospital, .doctorCode = "", .pageNo = "1", .sort = "asc"}, h)
        Assert.Equal(hospital & "GM", answer("data")("departmentList")(0)("departmentCode").ToString())
    End Sub

    <Fact>
    Public Sub GetDoctorListHasTheHospitalsTwoDoctors()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim answer = Call1("booking/doctor_list", New With {.hospitalCode = hospital, .departmentCode = "", .pageNo = "1", .sort = "asc"}, h)
        ' The doctor list in ascending order must hold exactly the two doctors, in the order d1
        ' then d2.
        Assert.Equal({d1, d2}, answer("data")("doctorList").Select(Function(d) d("doctorCode").ToString()).ToArray())
        ' The salutation of the first doctor must come through unchanged in the list entry.
        Assert.Equal("Miss", answer("data")("doctorList")(0)("doctorSalutation").ToString())
    End Sub

    <Fact>
    Public Sub SearchFindsDoctorsByName()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' The query "asha" must match the first doctor and not the second. So the search filters
        ' by name rather than returning every doctor of the hospital.
        Dim answer = Call1("booking/search", New With {.sort = "asc", .context = "all", .query = "asha", .departmentCode = "", .doctorCode = "", .hospitalCode = hospital}, h)
        Assert.Contains(answer("data")("doctorList"), Function(d) d("doctorCode").ToString() = d1)
        Assert.DoesNotContain(answer("data")("doctorList"), Function(d) d("doctorCode").ToString() = d2)
    End Sub

    <Fact>
    Public Sub GetDoctorProfileGivesTheDoctorAtTheHospital()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' The profile is asked for by hospital and doctor together. The doctor's name and
        ' department name must both come from that pair.
        Dim answer = Call1("doctor/profile", New With {.hospitalCode = hospital, .doctorCode = d1}, h)
        Assert.Equal("Asha Rao", answer("data")("doctorName").ToString())
        Assert.Equal("General Medicine", answer("data")("departmentName").ToString())
    End Sub

    <Fact>
    Public Sub GetOffersForApiListsTheActiveOffers()
        Dim token = ""
        ' NewUser returns the user id and fills the token through its argument. This user has no
        ' patient set up, and offers need none.
        Dim userId = NewUser(token)
        ' Unique codes keep these offers apart from rows that other tests have already written.
        ' For the same reason the check uses Contains, not an exact list.
        Dim o1 = Unique("O"), o2 = Unique("O")
        ' Both offers are stored with status Y, so both must count as active.
        Sql("INSERT INTO OFFERS VALUES (@p0, 'Health check', 'Full body', 'i.png', 't.png', 'Y'), (@p1, 'Dental', 'Camp', 'i.png', 't.png', 'Y')", o1, o2)
        ' The offers call sends no body. Only the two header values are passed.
        Dim ids = Call1("booking/offers", Nothing, Headers(userId, token))("data")("offers").Select(Function(o) o("id").ToString()).ToList()
        Assert.Contains(o1, ids)
        Assert.Contains(o2, ids)
    End Sub

    <Fact>
    Public Sub GetDoctorLeaveListTellsWhoIsOnLeave()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim day = Date.Today.AddDays(3)
        ' A leave row is copied from every DOCTORSESSION row of the second doctor for the chosen
        ' day. The second doctor is therefore off in each of his sessions, while the first doctor
        ' has no leave.
        Sql("INSERT INTO DOCTORLEAVE (DO_CODE, MH_CODE, CS_CODE, DLD_DATE, DLC_REASON) SELECT DO_CODE, MH_CODE, CS_CODE, @p1, 'Conference' FROM DOCTORSESSION WHERE DO_CODE = @p0", d2, day)
        ' The leave date is written as dd/MM/yyyy with the invariant culture, so the text does not
        ' depend on the machine's regional settings.
        Dim answer = Call1("patient/doctorLeaveList", New With {.HospitalCode = hospital, .LeaveDate = day.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture), .listCount = 10, .pageIndex = 1}, h)
        Dim doctors = answer("data")("doctorLeaveListdtl")
        ' Only the first session of each doctor is checked. The first doctor must show Available
        ' and the second Not Available.
        Assert.Equal("Available", doctors.Children().First(Function(d) d("doc_Code").ToString() = d1)("consultationSessions")(0)("Status").ToString())
        Assert.Equal("Not Available", doctors.Children().First(Function(d) d("doc_Code").ToString() = d2)("consultationSessions")(0)("Status").ToString())
    End Sub

    <Fact>
    Public Sub GetDoctorTimeSlotsListsTheScheduleSlots()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' Time slots are requested in Session_View mode. The test expects booking to be open
        ' tomorrow and more than two slots in the schedule.
        Setting("AppointmentMode", "Session_View")
        Dim answer = Call1("doctor/time_slots", New With {.hospitalCode = hospital, .doctorCode = d1, .appointmentDate = Tomorrow(), .memberId = "1"}, h)
        Assert.True(answer("data")("bookingAvailable").Value(Of Boolean), answer.ToString())
        Assert.True(answer("data")("timeSlotList").Count() > 2)
    End Sub

    <Fact>
    Public Sub GetDoctorTokensGivesTheSessionsFreeTokens()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' In Token_View mode, the first session of tomorrow, with nothing booked yet, must report
        ' 10 free tokens.
        Setting("AppointmentMode", "Token_View")
        Dim answer = Call1("doctor/tokens", New With {.hospitalCode = hospital, .doctorCode = d1, .appointmentDate = Tomorrow(), .memberId = "1"}, h)
        Assert.Equal("10", answer("data")("tokenList")(0)("availableTokenCount").ToString())
    End Sub

    <Fact>
    Public Sub GetDoctorTokenTimeslotsGivesEachTokenItsTime()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' In TokenNumber mode each token gets its own time. Ten tokens are expected, ten minutes
        ' apart: token 1 at 12:01 AM and token 2 at 12:11 AM.
        Setting("AppointmentMode", "TokenNumber")
        Dim answer = Call1("doctor/token_time_list", New With {.hospitalCode = hospital, .doctorCode = d1, .appointmentDate = Tomorrow(), .memberId = "1"}, h)
        Dim tokens = answer("data")("tokenList")
        Assert.Equal(10, tokens.Count())
        Assert.Equal("12:01 AM", tokens(0)("timeSlot").ToString())
        Assert.Equal("12:11 AM", tokens(1)("timeSlot").ToString())
    End Sub

    <Fact>
    Public Sub CreateblockedappointmentHoldsTheTokenUntilConfirmed()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' This test calls initiate alone, without the confirm step that Book adds, to look at the
        ' booking while it is only blocked.
        Setting("AppointmentMode", "Token")
        Dim session = Scalar("SELECT CS_CODE FROM DOCTORSESSION WHERE DO_CODE = @p0", d1).ToString()
        Dim answer = Call1("booking/appointment_initiate", New With {.hospitalCode = hospital, .doctorCode = d1, .appointmentDate = Tomorrow(), .memberId = "1",
                                                                      .bookingType = "tokenBased", .sessionCode = session, .serialNo = "", .token = "1"}, h)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' A blocked booking is stored with APBK_APPCANCEL set to Y until it is confirmed. The id
        ' is compared as text, since the response gives it as a string.
        Assert.Equal("Y", SqlText("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO::text = @p0", answer("data")("bookingId").ToString()))
        ' A valid user id with the token WRONG must get code 101. The body holds only
        ' hospitalCode, yet the answer is still 101.
        Assert.Equal(101, Code(Call1("booking/appointment_initiate", New With {.hospitalCode = hospital}, Headers(h("userId"), "WRONG"))))
    End Sub

    <Fact>
    Public Sub ConfirmAppointmentMakesTheBlockedOneAnAppointment()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim id = Book(h, hospital, d1)
        ' After confirmation, the same row's APBK_APPCANCEL is N.
        Assert.Equal("N", SqlText("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id))
        Dim session = Scalar("SELECT CS_CODE FROM DOCTORSESSION WHERE DO_CODE = @p0", d2).ToString()
        ' The first user blocks token 1 of the second doctor. This booking is never confirmed by
        ' its owner.
        Dim blocked = Call1("booking/appointment_initiate", New With {.hospitalCode = hospital, .doctorCode = d2, .appointmentDate = Tomorrow(), .memberId = "1",
                                                                       .bookingType = "tokenBased", .sessionCode = session, .serialNo = "", .token = "1"}, h)("data")("bookingId").ToString()
        Dim otherToken = ""
        ' A second, newly created user with his own valid token tries to confirm that block. The
        ' call must fail.
        Dim byOther = Call1("booking/appointment_confirm", New With {.hospitalCode = hospital, .doctorCode = d2, .memberId = "1", .bookingType = "tokenBased", .bookingId = blocked,
                                                                      .transactionId = "", .transactionStatus = "Y", .collectedAmount = 0}, Headers(NewUser(otherToken), otherToken))
        Assert.False(byOther("success").Value(Of Boolean), byOther.ToString())
        ' The refused confirmation leaves the block untouched, still marked Y.
        Assert.Equal("Y", SqlText("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO::text = @p0", blocked))
    End Sub

    <Fact>
    Public Sub AppointmentHistoryListsTheUpcomingAppointments()
        ' pt starts as Nothing and is filled by the four-argument PatientUser with the patient's
        ' number. That number is then checked against patientId in the history.
        Dim hospital = "", d1 = "", d2 = "", pt As String = Nothing
        Dim h = PatientUser(hospital, d1, d2, pt)
        Dim id = Book(h, hospital, d1)
        ' Upcoming appointments with cancelled ones hidden must put tomorrow's confirmed booking
        ' first, with status "booked".
        Dim answer = Call1("booking/appointment_history", New With {.memberId = "1", .type = "upcoming", .startDate = "", .hospitalCode = "", .doctorCode = "", .showCancelled = "N"}, h)
        Dim item = answer("data")("appointmentTokenList")(0)
        Assert.Equal(id, item("bookingId").ToString())
        Assert.Equal(pt, item("patientId").ToString())
        Assert.Equal("booked", item("status").ToString())
    End Sub

    <Fact>
    Public Sub CancelAppointmentCancelsOnce()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim id = Book(h, hospital, d1)
        Dim otherToken = ""
        ' Another user cancelling this booking gets code 102, and the row stays uncancelled (N).
        Assert.Equal(102, Code(Call1("booking/cancel_appointment", New With {.bookingId = id, .hospitalCode = hospital}, Headers(NewUser(otherToken), otherToken))))
        Assert.Equal("N", SqlText("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id))
        ' The owner's first cancel succeeds and sets APBK_APPCANCEL to Y. A second cancel of the
        ' same booking then gets 103.
        Assert.True(Call1("booking/cancel_appointment", New With {.bookingId = id, .hospitalCode = hospital}, h)("success").Value(Of Boolean))
        Assert.Equal("Y", SqlText("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id))
        Assert.Equal(103, Code(Call1("booking/cancel_appointment", New With {.bookingId = id, .hospitalCode = hospital}, h)))
        ' An id with no booking, 999999, gets 102, the same code as a stranger's attempt.
        Assert.Equal(102, Code(Call1("booking/cancel_appointment", New With {.bookingId = "999999", .hospitalCode = hospital}, h)))
    End Sub

    <Fact>
    Public Sub AppointmentMarkArrivalSavesTheVisit()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim id = Book(h, hospital, d1)
        Dim otherToken = ""
        ' The other user is tied to a second patient made by MakePatient, so he is a patient, just
        ' not this booking's.
        Dim other = Headers(NewUser(otherToken, MakePatient("2", "Mary Roe")), otherToken)
        ' A mark-arrival call from the other user is refused with 102 and must create no VISITMAST
        ' row for the booking.
        Assert.Equal(102, Code(Call1("booking/mark_arrival", New With {.hospitalCode = hospital, .bookingId = id, .memberId = "1", .doctorCode = d1}, other)))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM VISITMAST WHERE APBK_SLNO::text = @p0", id))
        ' The owner's call marks APBK_APPARRIVALMARK as Y and creates exactly one VISITMAST row
        ' linked to the booking through APBK_SLNO.
        Dim answer = Call1("booking/mark_arrival", New With {.hospitalCode = hospital, .bookingId = id, .memberId = "1", .doctorCode = d1}, h)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal("Y", SqlText("SELECT APBK_APPARRIVALMARK FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id))
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM VISITMAST WHERE APBK_SLNO::text = @p0", id))
        ' The transaction log masks the tokens, and the host joining adds no copy of them.
        Dim logged = SqlText("SELECT HEADERDATA FROM MOBAPPTRANSACTIONLOG WHERE APINAME = 'AppointmentMarkArrival' AND MH_CODE = @p0", hospital)
        ' The app-token header must appear in the logged header data only as three asterisks. The
        ' match ignores case.
        Assert.Contains("""app-token"":""***""", logged, StringComparison.OrdinalIgnoreCase)
        ' The AppToken value itself must not appear anywhere in the logged headers.
        Assert.DoesNotContain(AppToken, logged)
    End Sub

    <Fact>
    Public Sub RecentDoctorListHasTheBookedDoctor()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' Booking the second doctor makes him, not the first, the doctor expected at the top of
        ' the recent list.
        Book(h, hospital, d2)
        Dim answer = Call1("booking/recent_doctor_list", Nothing, h)
        Assert.Equal(d2, answer("data")("recentDoctorList")(0)("doctorCode").ToString())
    End Sub

    <Fact>
    Public Sub GetNextCallingTokenAnswersForTheBooking()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim id = Book(h, hospital, d1)
        Dim answer = Call1("booking/token_track", New With {.hospitalCode = hospital, .bookingId = id}, h)
        Assert.True(answer("success").Value(Of Boolean))
        ' myToken must equal the token number stored on the booking row.
        Assert.Equal(SqlText("SELECT APBK_APPTOKEN FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id), answer("data")("myToken").ToString())
        ' The owner's user id with a wrong token makes the tracking call fail.
        Assert.False(Call1("booking/token_track", New With {.hospitalCode = hospital, .bookingId = id}, Headers(h("userId"), "WRONG"))("success").Value(Of Boolean))
        Dim otherToken = ""
        ' A valid token used with another user's id gets 101, so the token has to belong to the
        ' user id it is sent with.
        Assert.Equal(101, Code(Call1("booking/token_track", New With {.hospitalCode = hospital, .bookingId = id}, Headers(NewUser(otherToken), h("userToken")))))
    End Sub

    <Fact>
    Public Sub AppointmentHistoryFindsTheBookingsOfAUserWithoutAPatientNumber()
        ' MakeHospital returns the hospital and fills the two doctor codes. NewUser makes a user
        ' with no patient number, and these headers are all that user has.
        Dim d1 = "", d2 = "", token = ""
        Dim hospital = MakeHospital(d1, d2)
        Dim userId = NewUser(token)
        Dim h = Headers(userId, token)
        ' Book still works for member 1 of a user with no patient number. Both the history and the
        ' recent-doctor list must then find that booking.
        Dim id = Book(h, hospital, d1)
        Dim answer = Call1("booking/appointment_history", New With {.memberId = "1", .type = "upcoming", .startDate = "", .hospitalCode = "", .doctorCode = "", .showCancelled = "N"}, h)
        Assert.Equal(id, answer("data")("appointmentTokenList")(0)("bookingId").ToString())
        Assert.Equal(d1, Call1("booking/recent_doctor_list", Nothing, h)("data")("recentDoctorList")(0)("doctorCode").ToString())
    End Sub

    <Fact>
    Public Sub AMembersBookingKeepsHerAndTheUserAndIsFoundByThem()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        ' A second family member, number 2, is added under the user's PUN_SLNO. The user id string
        ' is cast to int in SQL, and NewMobile supplies a fresh mobile number.
        Sql("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PTC_NAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE) VALUES (@p0::int, 2, 'MEERA', 'MR', 'F', '2015-01-02', @p1)",
            h("userId"), NewMobile())
        ' h is the header dictionary, so every later call made with h carries memberId 2.
        h("memberId") = "2"
        Dim id = Book(h, hospital, d1, "2")
        ' The booking must keep both member 2 and the user's PUN_SLNO. They are joined with a
        ' space to compare them in one string.
        Assert.Equal("2 " & h("userId"), SqlText("SELECT APBK_MEMBERSLNO || ' ' || PUN_SLNO FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id))
        Dim history = Call1("booking/appointment_history", New With {.memberId = "2", .type = "upcoming", .startDate = "", .hospitalCode = "", .doctorCode = "", .showCancelled = "N"}, h)
        ' Single requires exactly one upcoming booking for member 2, which is the one just made.
        Assert.Equal(id, history("data")("appointmentTokenList").Single()("bookingId").ToString())
        Assert.Equal(d1, Call1("booking/recent_doctor_list", Nothing, h)("data")("recentDoctorList").Single()("doctorCode").ToString())
        ' Headers rebuilt from only the user id and token find no recent doctors, so member 2's
        ' booking shows up only when that member is named.
        Assert.Empty(Call1("booking/recent_doctor_list", Nothing, Headers(h("userId"), h("userToken")))("data")("recentDoctorList"))
    End Sub

    <Fact>
    Public Sub AppointmentMarkArrivalRefusesAUserIdThatIsNotTheTokens()
        Dim hospital = "", d1 = "", d2 = ""
        Dim h = PatientUser(hospital, d1, d2)
        Dim id = Book(h, hospital, d1)
        Dim otherToken = ""
        Dim other = NewUser(otherToken)
        ' The other user's id is sent with the owner's token. The call must fail with 101.
        Dim answer = Call1("booking/mark_arrival", New With {.hospitalCode = hospital, .bookingId = id, .memberId = "1", .doctorCode = d1}, Headers(other, h("userToken")))
        Assert.False(answer("success").Value(Of Boolean), answer.ToString())
        Assert.Equal(101, Code(answer))
        ' COALESCE makes an unset arrival mark read as N, so the check holds whether the column is
        ' null or N.
        Assert.Equal("N", SqlText("SELECT COALESCE(APBK_APPARRIVALMARK, 'N') FROM APPBOOKING WHERE APBK_SLNO::text = @p0", id))
    End Sub
End Class

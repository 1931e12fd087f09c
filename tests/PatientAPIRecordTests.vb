''' <summary>
''' PatientAPI: the patient's records (results, charts, images, immunizations, consultations,
''' prescriptions, discharge summaries), notifications, doctor reviews, feedback and packages.
''' </summary>
<Collection("PatientAPI")>
Public Class PatientAPIRecordTests

    ''' <summary>A hospital, a patient with two visits (to each doctor) five and two days ago, a
    ''' lab bill of each visit with a haemoglobin result and a radiology bill of the second, and a
    ''' user who is the patient: the headers of his calls.</summary>
    Private Shared Function Setup(ByRef hospital As String, ByRef d1 As String, ByRef d2 As String, ByRef pt As String, ByRef visits As String()) As Dictionary(Of String, String)
        ' The patient number comes back in pt and is used on every visit, bill and result row
        ' written below.
        Dim h = PatientUser(hospital, d1, d2, pt)
        ' Unique visit ids keep these rows apart from other tests in the shared database.
        ' visits(0) is the older visit and visits(1) the newer.
        visits = {Unique("V"), Unique("V")}
        ' The procedure codes are shared by every test, so ON CONFLICT DO NOTHING lets each Setup
        ' run after the first go ahead without errors.
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PDC_ALIAS, PG_CODE, PDC_STATUS, PDC_DEDCONS) VALUES ('HB', 'Haemoglobin', 'HB', 'HAEM', 'A', 'N'), ('CBC', 'Complete blood count', 'CBC', 'HAEM', 'A', 'N'), ('XR', 'Chest X-ray', 'XR', 'RAD', 'A', 'N') ON CONFLICT DO NOTHING")
        ' Pass 0 writes a visit five days ago to d1 with HB 13.5. Pass 1 writes a visit two days
        ' ago to d2 with HB 12.9.
        For i = 0 To 1
            Dim days = If(i = 0, 5, 2), doctor = If(i = 0, d1, d2), bill = Unique("B")
            ' The visit id serves as both VSC_SLNO and VS_NO. The date is now minus days times one
            ' day, so the two visits are three days apart.
            Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE, VSC_CANCEL) VALUES (@p0, @p0, now() - @p2 * interval '1 day', @p1, 'N')", visits(i), hospital, days)
            ' VISITDETL ties each visit to the patient and to that pass's doctor.
            Sql("INSERT INTO VISITDETL VALUES (@p0, @p1, @p2, 'N')", visits(i), pt, doctor)
            ' Each visit gets its own lab bill, of type LB, whose bill number equals its serial.
            ' The bill carries the visit id in VSC_SLNO.
            Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO, BLC_BILLNO, BLC_PTNAME, DO_CODE, VSC_SLNO) VALUES (@p0, @p1, now() - @p2 * interval '1 day', 'LB', @p3, @p0, 'John Doe', @p4, @p5)",
                bill, hospital, days, pt, doctor, visits(i))
            ' Each result is stored under CBC with sub-code HB. It has a numeric value, a normal
            ' range of 12 to 16 and the unit g/dL, which the chart tests read back.
            Sql("INSERT INTO LABRESULT (BMC_SLNO, PD_CODE, TSC_RESULT, TSD_DATE, BMC_CNT, TSC_PDCODESUB, TSN_RESULT, LRN_FROMNORM, LRN_TONORM, TSC_UNITS) " &
                "VALUES (@p0, 'CBC', 'r', now() - @p1 * interval '1 day', '001', 'HB', @p2, 12, 16, 'g/dL')", bill, days, If(i = 0, 13.5, 12.9))
        Next
        ' The radiology bill, of type RD, is keyed pt & "R" and belongs to the second visit and
        ' d2. This makes three bills in all: two lab and one radiology.
        Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO, BLC_BILLNO, BLC_PTNAME, DO_CODE, VSC_SLNO) VALUES (@p0, @p1, now() - interval '2 days', 'RD', @p2, @p0, 'John Doe', @p3, @p4)",
            pt & "R", hospital, pt, d2, visits(1))
        ' The X-ray result is text only, "Normal", with no numeric value or unit.
        Sql("INSERT INTO LABRESULT (BMC_SLNO, PD_CODE, TSC_RESULT, TSD_DATE, BMC_CNT) VALUES (@p0, 'XR', 'Normal', now(), '001')", pt & "R")
        ' The radiology bill gets two images, SC-1 and SC-2, which the image test expects back in
        ' that order.
        Sql("INSERT INTO RADIOLOGYIMAGE VALUES (@p0, 'XR', 'SC-1'), (@p0, 'XR', 'SC-2')", pt & "R")
        Return h
    End Function

    <Fact>
    Public Sub GetLabResultsListsTheBillsWithResults()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim answer = Call1("patient/lab_results", New With {.memberId = "1", .startDate = "", .hospitalCode = "", .doctorCode = "", .consultationId = "", .context = "all"}, h)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' Two lab bills and one radiology bill give three results, and at least one of them must
        ' be typed radiology.
        Assert.Equal(3, answer("data")("results").Count())
        Assert.Contains(answer("data")("results"), Function(r) r("type").ToString() = "radiology")
    End Sub

    <Fact>
    Public Sub LabResultChartListListsTheTestsWithNumbers()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim list = Call1("patient/lab_result_chart_list", New With {.memberId = "1", .startDate = "", .endDate = ""}, h)
        ' The first chart entry is HB, titled with its description from PROCEDUREMAST. This is the
        ' sub-code that carries numeric results.
        Assert.Equal("HB", list("data")("results")(0)("chartId").ToString())
        Assert.Equal("Haemoglobin", list("data")("results")(0)("title").ToString())
    End Sub

    <Fact>
    Public Sub LabResultChartViewGivesTheTestsSeries()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim view = Call1("patient/lab_result_chart_view", New With {.memberId = "1", .chartId = "HB", .startDate = "", .endDate = ""}, h)
        ' The HB series runs oldest first: 13.5 from five days ago, then 12.9 from two days ago.
        ' The unit is read from TSC_UNITS.
        Assert.Equal({13.5, 12.9}, view("data")("series")(0)("data").Select(Function(p) p("value").Value(Of Double)).ToArray())
        Assert.Equal("g/dL", view("data")("unit").ToString())
    End Sub

    <Fact>
    Public Sub RadiologyImagesListsTheBillsScans()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' The radiology bill is picked by its number, pt & "R", as written in Setup.
        Dim answer = Call1("patient/radiology_images", New With {.memberId = "1", .billNo = pt & "R"}, h)
        Assert.Equal({"SC-1", "SC-2"}, answer("data")("results").Select(Function(r) r("id").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub ImmunizationsGivesTheChartWithTheGivenVaccines()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' Unique vaccine names let the test find its own rows among immunization rows added by
        ' other tests.
        Dim bcg = Unique("BCG"), opv = Unique("OPV")
        ' The first vaccine's serial comes back through RETURNING, so a given date can be recorded
        ' against it.
        Dim v1 = CInt(Scalar("INSERT INTO IMMUNIZATION (IMC_AGE, IMC_VACCINATION, IMN_NODAYS, IMN_ENDNODAYS, IMC_VACCTYPE) VALUES ('At birth', @p0, 0, 14, 'M') RETURNING IMM_SLNO", bcg))
        Sql("INSERT INTO IMMUNIZATION (IMC_AGE, IMC_VACCINATION, IMN_NODAYS, IMN_ENDNODAYS, IMC_VACCTYPE) VALUES ('6 Weeks', @p0, 42, 56, 'M')", opv)
        ' Only the first vaccine is recorded as given, on 1980-05-07.
        Sql("INSERT INTO PATIENTIMMUNIZATION (PT_NO, IMM_SLNO, PID_GIVENDATE) VALUES (@p0, @p1, '1980-05-07')", pt, v1)
        Dim chart = Call1("patient/immunization", New With {.memberId = "1", .showOptional = "true"}, h)("data")("chart").Children().ToList()
        Dim given = chart.First(Function(c) c("title").ToString() = bcg)
        ' Dates come back in dd/MM/yyyy form: the given date as takenDate, and the due date as
        ' vaccineDate.
        Assert.Equal("07/05/1980", given("takenDate").ToString())
        Assert.Equal("20/05/1980", given("vaccineDate").ToString())
        ' A vaccine that was never given still appears in the chart, with an empty takenDate.
        Assert.Equal("", chart.First(Function(c) c("title").ToString() = opv)("takenDate").ToString())
    End Sub

    <Fact>
    Public Sub ConsultationHistoryListsTheVisitsLastFirst()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim answer = Call1("patient/consultation_history", New With {.memberId = "1", .startDate = "", .hospitalCode = "", .doctorCode = "", .listCount = 10, .pageIndex = 1}, h)
        ' Consultations are listed newest first, so the visit from two days ago comes before the
        ' one from five days ago.
        Assert.Equal({visits(1), visits(0)}, answer("data")("results").Select(Function(r) r("consultationId").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub ConsultationDetailsGivesTheVisitWithTheUsersReview()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' A review is saved for the first visit before the details are read, so myReview has
        ' something to return.
        Call1("doctor/edit_review", New With {.hospitalCode = hospital, .doctorCode = d1, .consultationId = visits(0), .rating = "4", .comment = "Good", .reviewId = "", .memberId = "1"}, h)
        Dim answer = Call1("patient/consultation_details", New With {.memberId = "1", .consultationId = visits(0)}, h)
        Assert.Equal(d1, answer("data")("doctorDetails")("doctorCode").ToString())
        Assert.Equal("Good", answer("data")("myReview")("comment").ToString())
        ' The prescription's PDF link must carry the visit id as OpnKey.
        Assert.Contains("OpnKey=" & visits(0), answer("data")("prescription")("pdfBuilderLink").ToString())
    End Sub

    <Fact>
    Public Sub PrescriptionsListsTheMembersPrescriptions()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' One prescription is added per visit, each dated like its visit: five days ago for d1 and
        ' two days ago for d2.
        Sql("INSERT INTO PRESCRIPTIONMAST (VSC_SLNO, PT_NO, DO_CODE, MH_CODE, PRD_DATE) VALUES (@p0, @p2, @p3, @p4, now() - interval '5 days'), (@p1, @p2, @p5, @p4, now() - interval '2 days')",
            visits(0), visits(1), pt, d1, hospital, d2)
        Dim answer = Call1("patient/prescriptions", New With {.memberId = "1", .startDate = "", .hospitalCode = "", .doctorCode = "", .listCount = 10, .pageIndex = 1}, h)
        ' Prescriptions are listed newest first, so visits(1) comes before visits(0).
        Assert.Equal({visits(1), visits(0)}, answer("data")("results").Select(Function(r) r("consultationId").ToString()).ToArray())
        ' A startDate that is not a date gets 102. A wrong token gets 101, even though the body
        ' lacks the other filters.
        Assert.Equal(102, Code(Call1("patient/prescriptions", New With {.memberId = "1", .startDate = "bad"}, h)))
        Assert.Equal(101, Code(Call1("patient/prescriptions", New With {.memberId = "1"}, Headers(h("userId"), "WRONG"))))
    End Sub

    <Fact>
    Public Sub GetDischargeSummaryListsTheAdmissions()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' There are two admissions. I1 was admitted 20 days ago and discharged 15 days ago. I2 was
        ' admitted 3 days ago and has no discharge date.
        Sql("INSERT INTO IPADMISSION (IP_NO, PT_NO, DO_CODE, MH_CODE, IPD_DATE, IPD_DISC) VALUES (@p0, @p1, @p2, @p3, now() - interval '20 days', now() - interval '15 days'), " &
            "(@p4, @p1, @p2, @p3, now() - interval '3 days', NULL)", pt & "I1", pt, d1, hospital, pt & "I2")
        Dim answer = Call1("patient/dischargesummary", New With {.HospitalCode = hospital, .MemberID = "1", .DO_CODE = "", .DischargeTo = "", .DischargeFrom = "", .ListCount = 10, .PageIndex = 1}, h)
        Dim list = answer("data")("dischargeRequestList")
        ' The more recent admission, I2, comes first.
        Assert.Equal({pt & "I2", pt & "I1"}, list.Select(Function(r) r("IP_NO").ToString()).ToArray())
        ' I2's missing discharge date comes back as an empty string.
        Assert.Equal("", list(0)("IPD_DISC").ToString())
        Assert.Equal(101, Code(Call1("patient/dischargesummary", New With {.HospitalCode = hospital, .MemberID = "1", .DO_CODE = ""}, Headers(h("userId"), "WRONG"))))
    End Sub

    <Fact>
    Public Sub GetNotificationsForApiListsTheMembersNotifications()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        ' Two notifications are added in one statement: an important lab result first, then an
        ' appointment reminder.
        Sql("INSERT INTO NOTIFICATION (PT_NO, NOC_TITLE, NOC_ENTITYTYPE, NOC_ENTITYID, NOC_IMPORTANT) VALUES (@p0, 'Result', 'lab_result', 'B1', 'Y'), (@p0, 'Reminder', 'appointment', '1', 'N')", pt)
        Dim answer = Call1("patient/notifications", New With {.nextPageId = "0", .context = "all"}, h)
        ' The notification inserted second, Reminder, comes first in the list.
        Assert.Equal({"Reminder", "Result"}, answer("data")("notifications").Select(Function(n) n("title").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub UpdateNotificationsForApiMarksOneRead()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        ' RETURNING gives the new notification's serial, which is passed as notificationId.
        Dim id = Scalar("INSERT INTO NOTIFICATION (PT_NO, NOC_TITLE) VALUES (@p0, 'Result') RETURNING NON_SLNO", pt).ToString()
        Assert.True(Call1("patient/notification_action", New With {.action = "read", .notificationId = id, .memberId = "1", .entityId = ""}, h)("success").Value(Of Boolean))
        Assert.Equal("Y", SqlText("SELECT NOC_READ FROM NOTIFICATION WHERE NON_SLNO::text = @p0", id))
        ' An unsupported action, "archive", gets 102.
        Assert.Equal(102, Code(Call1("patient/notification_action", New With {.action = "archive", .notificationId = id, .memberId = "1", .entityId = ""}, h)))
    End Sub

    <Fact>
    Public Sub NotificationCountForUnreadCountsTheUnreadOnes()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        ' Three notifications are added, two of them unread. Of the unread ones only the first is
        ' a lab_result, and the radiology one is already read.
        Sql("INSERT INTO NOTIFICATION (PT_NO, NOC_TITLE, NOC_ENTITYTYPE, NOC_READ) VALUES (@p0, 'a', 'lab_result', 'N'), (@p0, 'b', 'appointment', 'N'), (@p0, 'c', 'radiology', 'Y')", pt)
        Dim answer = Call1("user/home", Nothing, h)
        ' The home call counts the two unread notifications. The unread result count is 1, because
        ' only the unread lab_result counts and the radiology one is read.
        Assert.Equal("2", answer("data")("unreadNotificationCount").ToString())
        Assert.Equal("1", answer("data")("unreadInvstRsltCount").ToString())
        Assert.Equal(101, Code(Call1("user/home", Nothing, Headers(h("userId"), "WRONG"))))
    End Sub

    <Fact>
    Public Sub AddEditDoctorReviewAddsThenChangesTheReview()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' An empty reviewId adds a new review of d1 for the first visit.
        Assert.True(Call1("doctor/edit_review", New With {.hospitalCode = hospital, .doctorCode = d1, .consultationId = visits(0), .rating = "4", .comment = "Good", .reviewId = ""}, h)("success").Value(Of Boolean))
        ' The id of d1's review is looked up by doctor, so the next call edits that review instead
        ' of adding another.
        Dim id = Scalar("SELECT DRN_SLNO FROM DOCTORREVIEW WHERE DO_CODE = @p0", d1).ToString()
        Call1("doctor/edit_review", New With {.hospitalCode = hospital, .doctorCode = d1, .consultationId = visits(0), .rating = "2", .comment = "Late", .reviewId = id}, h)
        ' With the 4 replaced by 2 and only one review stored, the doctor's average is exactly 2.
        Assert.Equal(2D, CDec(Scalar("SELECT DON_AVGREVIEW FROM DOCTOR WHERE DO_CODE = @p0", d1)))
    End Sub

    <Fact>
    Public Sub GetDoctorReviewsListsTheDoctorsReviews()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        ' Two reviews are added in order, Good then Kind, both for the same visit and doctor.
        For Each comment In {"Good", "Kind"}
            Call1("doctor/edit_review", New With {.hospitalCode = hospital, .doctorCode = d1, .consultationId = visits(0), .rating = "4", .comment = comment, .reviewId = ""}, h)
        Next
        Dim answer = Call1("doctor/reviews", New With {.hospitalCode = hospital, .doctorCode = d1, .nextPageId = "0", .sort = "desc"}, h)
        ' With sort desc, the later review, Kind, comes first.
        Assert.Equal({"Kind", "Good"}, answer("data")("reviews").Select(Function(r) r("description").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub AddDoctorReviewReportReportsAnExistingReview()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Call1("doctor/edit_review", New With {.hospitalCode = hospital, .doctorCode = d1, .consultationId = visits(0), .rating = "4", .comment = "Good", .reviewId = ""}, h)
        Dim id = Scalar("SELECT DRN_SLNO FROM DOCTORREVIEW WHERE DO_CODE = @p0", d1).ToString()
        Assert.True(Call1("doctor/review_report", New With {.hospitalCode = hospital, .doctorCode = d1, .reviewId = id, .rating = "1", .customMessage = "Spam"}, h)("success").Value(Of Boolean))
        ' Exactly one report row must exist for the doctor after the report call.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM DOCTORREVIEWREPORT WHERE DO_CODE = @p0", d1))
    End Sub

    ''' <summary>A feedback form of the name with two questions in two groups: its number.</summary>
    Private Shared Function MakeForm(name As String) As Integer
        ' The new form number is the highest existing number plus 1, or 1 on an empty table.
        Dim form = CInt(Scalar("SELECT COALESCE(MAX(FB_SLNO), 0) + 1 FROM FEEDBACKFORM"))
        ' Each group gets a subgroup with the same code, so each question can name one code for
        ' both.
        Dim g1 = Unique("G"), g2 = Unique("G")
        Sql("INSERT INTO FEEDBACKFORM VALUES (@p0, @p1)", form, name)
        Sql("INSERT INTO FEEDBACKGROUP VALUES (@p0, 'Service'), (@p1, 'Doctor')", g1, g2)
        Sql("INSERT INTO FEEDBACKSUBGROUP VALUES (@p0, @p0, 'Front desk'), (@p1, @p1, 'Consultation')", g1, g2)
        ' Question ids are built from the form number: form 7 gives 701 and 702. The submit tests
        ' rebuild the first id the same way.
        Sql("INSERT INTO FEEDBACKQUESTION VALUES (@p0 * 100 + 1, @p0, @p1, @p1, 'Received well?'), (@p0 * 100 + 2, @p0, @p2, @p2, 'Explained?')", form, g1, g2)
        Return form
    End Function

    <Fact>
    Public Sub GetFeedbackGivesTheAppsForm()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim form = MakeForm(Unique("APP"))
        ' The PatientApp settings row is pointed at the new form, which is how get_feedback_form
        ' chooses it.
        Sql("UPDATE MOBAPPSETTINGS SET MSN_FBSLNO = @p0 WHERE MSC_APPID = 'PatientApp'", form)
        Dim answer = Call1("patient/get_feedback_form", New With {.memberId = "1"}, Headers(userId, token))
        Assert.Equal(2, answer("data")("results").Count())
    End Sub

    <Fact>
    Public Sub SubmitFeedbackSavesTheAnswersOfTheVisit()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim form = MakeForm(Unique("APP"))
        Sql("UPDATE MOBAPPSETTINGS SET MSN_FBSLNO = @p0 WHERE MSC_APPID = 'PatientApp'", form)
        ' The answer targets question form times 100 plus 1. groupId and subGroupId are sent as
        ' the literal "1", not as the group codes made in MakeForm.
        Dim answer = Call1("patient/submit_feedback", New With {.memberId = "1", .consultationId = visits(0), .feedback = {New With {.groupId = "1", .subGroupId = "1",
                           .questionId = (form * 100 + 1).ToString(), .rating = "4", .comment = "ok", .actionRequired = "false"}}}, h)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' One detail row joined to a feedback header for the first visit proves the answer was
        ' saved against that visit.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM PATIENTFEEDBACK F JOIN PATIENTFEEDBACKDETL D ON D.PF_SLNO = F.PF_SLNO WHERE F.VSC_SLNO = @p0", visits(0)))
        ' Submitting feedback also sets the visit's VSC_FBSUBMITFROMAPP flag to Y.
        Assert.Equal("Y", SqlText("SELECT VSC_FBSUBMITFROMAPP FROM VISITMAST WHERE VSC_SLNO = @p0", visits(0)))
    End Sub

    <Fact>
    Public Sub FeedBackPopupStatusGivesTheLastVisit()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim answer = Call1("patient/FeedBackPopupStatus", New With {.MemberID = "1", .Hospital_Code = hospital}, h)
        ' The popup status points at the most recent visit, visits(1), and must show its button.
        Assert.Equal(visits(1), answer("data")("ConsultationID").ToString())
        Assert.True(answer("data")("PbtnVisible").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub UpdateFeedBackPopupStatusMarksTheVisit()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Assert.True(Call1("patient/UpdateFeedBackPopupStatus", New With {.ConsultationID = visits(1)}, h)("success").Value(Of Boolean))
        ' Updating the popup status alone sets the same VSC_FBSUBMITFROMAPP flag that submitting
        ' feedback sets.
        Assert.Equal("Y", SqlText("SELECT VSC_FBSUBMITFROMAPP FROM VISITMAST WHERE VSC_SLNO = @p0", visits(1)))
    End Sub

    <Fact>
    Public Sub GetGeneralFeedbackGivesTheFormOfTheName()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim name = Unique("GENERAL")
        Dim form = MakeForm(name)
        ' The form is asked for by its name in lower case. The form just made must still come back
        ' first, by its number.
        Dim answer = Call1("patient/GetGeneralFeedback", New With {.feedBackName = name.ToLower(), .HoCode = "H1"}, Headers(userId, token))
        Assert.Equal(form.ToString(), answer("data")("results")(0)("fbslno").ToString())
    End Sub

    <Fact>
    Public Sub SubmitGeneralFeedbackSavesTheAnswers()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        Dim form = MakeForm(Unique("GENERAL"))
        ' The general feedback names its form directly through fbSlno and uses the hospital as
        ' HoCode. It answers the form's first question.
        Dim answer = Call1("patient/submitGeneralFeedback", New With {.memberId = "1", .fbSlno = form.ToString(), .HoCode = hospital, .feedback = {New With {.groupId = "1",
                           .subGroupId = "1", .questionId = (form * 100 + 1).ToString(), .rating = "5", .comment = "great", .actionRequired = "false"}}}, h)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' Exactly one detail row must exist for this patient and this form.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM PATIENTFEEDBACK F JOIN PATIENTFEEDBACKDETL D ON D.PF_SLNO = F.PF_SLNO WHERE F.PT_NO = @p0 AND F.FB_SLNO = @p1", pt, form))
    End Sub

    ''' <summary>The hospital's two packages (the second takes one booking a day).</summary>
    Private Shared Sub MakePackages(hospital As String)
        ' The last column is the daily limit: 2 for PK1 and 1 for PK2. Prices are 1500 and 4500.
        Sql("INSERT INTO HEALTHPACKAGE VALUES ('PK1', @p0, 'Basic', 1500, 'Basic check', 'Blood', 'CBC', 2), ('PK2', @p0, 'Master', 4500, 'Master check', 'Full', 'All', 1)", hospital)
    End Sub

    <Fact>
    Public Sub GetPackageListListsTheHospitalsPackages()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        MakePackages(hospital)
        ' With an empty BookingDate both packages of the hospital are listed.
        Dim answer = Call1("patient/packageList", New With {.HospitalCode = hospital, .BookingDate = ""}, h)
        Assert.Equal(2, answer("data")("packageListdtl").Count())
    End Sub

    <Fact>
    Public Sub CheckPackageAvailabilityCountsTheDaysBookings()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        MakePackages(hospital)
        ' The booking date, two days ahead, is written as dd/MM/yyyy with the invariant culture,
        ' so the text does not depend on regional settings.
        Dim day = Date.Today.AddDays(2).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        ' Wrapping the call in a lambda lets the same availability question be asked before and
        ' after the booking.
        Dim ask = Function() Call1("patient/checkPackageAvailabilty", New With {.HospitalCode = hospital, .BookingDate = day, .Pack_Code = "PK2"}, h)
        Assert.Equal("Available", ask()("data")("packStatus").ToString())
        ' PK2 takes one booking a day, so a single booking turns its status from Available to
        ' UnAvailable.
        Call1("patient/savePackage", New With {.HospitalCode = hospital, .BookingDate = day, .Pack_Code = "PK2", .memberID = "1"}, h)
        Assert.Equal("UnAvailable", ask()("data")("packStatus").ToString())
    End Sub

    <Fact>
    Public Sub SavePackageBooksThePackage()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        MakePackages(hospital)
        Dim day = Date.Today.AddDays(2).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Assert.True(Call1("patient/savePackage", New With {.HospitalCode = hospital, .BookingDate = day, .Pack_Code = "PK1", .memberID = "1"}, h)("success").Value(Of Boolean))
        ' The package booking is stored under the hospital with the user's patient number.
        Assert.Equal(pt, SqlText("SELECT PT_NO FROM PACKAGEBOOKING WHERE MH_CODE = @p0", hospital))
        ' The confirmation from the template src/PatientAPI/html/PackageBookingDetails.html.
        Dim mail = MailsTo(SqlText("SELECT PUC_EMAIL FROM PORTALUSER WHERE PUN_SLNO::text = @p0", h("userId"))).Single()
        Assert.Contains("Subject: Package Booking Confirmation", mail)
        Assert.Contains("<p>Date: " & day & "</p>", mail)
        ' The mail capitalises the package description to "Basic Check" and shows the 1500 price
        ' with two decimals.
        Assert.Contains("<td>Basic Check</td><td>Rs. 1500.00/- </td>", mail)
        Assert.Contains("<p>CBC</p>", mail)
        ' A booking with an empty package code gets 102.
        Assert.Equal(102, Code(Call1("patient/savePackage", New With {.HospitalCode = hospital, .BookingDate = day, .Pack_Code = "", .memberID = "1"}, h)))
    End Sub

    ''' <summary>Both packages booked on a day two days ahead: the history's items.</summary>
    Private Shared Function BookBoth(hospital As String, h As Dictionary(Of String, String)) As JToken
        ' This helper creates the packages itself. Callers must therefore not call MakePackages
        ' for the same hospital as well.
        MakePackages(hospital)
        Dim day = Date.Today.AddDays(2).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        For Each pk In {"PK1", "PK2"}
            Call1("patient/savePackage", New With {.HospitalCode = hospital, .BookingDate = day, .Pack_Code = pk, .memberID = "1"}, h)
        Next
        ' The history is read right after the two bookings, so it holds both of them.
        Return Call1("patient/packageHistory", New With {.HospitalCode = hospital, .memberID = "1"}, h)("data")("packageHistorydtl")
    End Function

    <Fact>
    Public Sub PackageHistoryListsTheMembersBookings()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        Dim history = BookBoth(hospital, h)
        Assert.Equal(2, history.Count())
        ' Every history item must carry the user's patient number.
        Assert.All(history, Sub(b) Assert.Equal(pt, b("patientID").ToString()))
    End Sub

    <Fact>
    Public Sub PackageCancelCancelsTheBooking()
        Dim hospital = "", d1 = "", d2 = "", pt = ""
        Dim h = PatientUser(hospital, d1, d2, pt)
        ' The first history item's pack_slno picks the booking to cancel. Isnewpat is N and prSlno
        ' is empty.
        Dim slno = BookBoth(hospital, h)(0)("pack_slno").ToString()
        Assert.True(Call1("patient/packageCancel", New With {.prSlno = "", .pack_slno = slno, .Isnewpat = "N"}, h)("success").Value(Of Boolean))
        ' Cancelling sets PBC_CANCEL to Y on that booking.
        Assert.Equal("Y", SqlText("SELECT PBC_CANCEL FROM PACKAGEBOOKING WHERE PB_SLNO::text = @p0", slno))
    End Sub

    <Fact>
    Public Sub RecordsAnswer101ForAUserIdThatIsNotTheTokens()
        Dim hospital = "", d1 = "", d2 = "", pt = "", visits As String() = Nothing
        Dim h = Setup(hospital, d1, d2, pt, visits)
        Dim otherToken = ""
        ' The headers pair a second user's id with the first user's token.
        Dim other = Headers(NewUser(otherToken), h("userToken"))
        ' Each of these records calls must refuse the mismatched pair with 101, including feedback
        ' submitted with an empty answer list.
        Assert.Equal(101, Code(Call1("patient/radiology_images", New With {.memberId = "1", .billNo = pt & "R"}, other)))
        Assert.Equal(101, Code(Call1("patient/immunization", New With {.memberId = "1", .showOptional = "true"}, other)))
        Assert.Equal(101, Code(Call1("patient/lab_result_chart_list", New With {.memberId = "1", .startDate = "", .endDate = ""}, other)))
        Assert.Equal(101, Code(Call1("patient/lab_result_chart_view", New With {.memberId = "1", .chartId = "HB", .startDate = "", .endDate = ""}, other)))
        Assert.Equal(101, Code(Call1("patient/submit_feedback", New With {.memberId = "1", .consultationId = visits(0), .feedback = New Object() {}}, other)))
    End Sub

    <Fact>
    Public Sub SubmitGeneralFeedbackTakesAUserWithoutPatientNumberAndNoComment()
        Dim token = ""
        Dim userId = NewUser(token)
        Dim form = MakeForm(Unique("GENERAL"))
        ' The user has no patient number, and the answer has no comment field. The submission must
        ' still succeed.
        Dim answer = Call1("patient/submitGeneralFeedback", New With {.memberId = "1", .fbSlno = form.ToString(), .HoCode = "H1", .feedback = {New With {.groupId = "1",
                           .subGroupId = "1", .questionId = (form * 100 + 1).ToString(), .rating = "4", .actionRequired = "false"}}}, Headers(userId, token))
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' Exactly one feedback row is counted for the form, since that user has no patient number
        ' to filter by.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM PATIENTFEEDBACK WHERE FB_SLNO = @p0", form))
    End Sub
End Class

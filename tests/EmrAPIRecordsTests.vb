''' <summary>
''' EmrAPI: out-patients and appointments, the doctor's details, discharge summaries and their
''' approval, lab results, files, references, customers and the signature check.
''' </summary>
Partial Public Class EmrAPITests

    ''' <summary>
    ''' Both visits are today's, for doctor D1 in hospital H and in the 'Morning' session, so only
    ''' VSC_STATUS tells them apart. P1's visit is 'V' and P2's is 'C', and the waiting list is
    ''' expected to hold P1 alone.
    ''' </summary>
    <Fact>
    Public Sub OutPatientListSplitsWaitingAndConsulted()
        Dim w = MakeWorld()
        Dim v1 = Unique("V"), v2 = Unique("V")
        ' The session is stored as 'Morning', but the request sends "morning". P1 is still listed,
        ' so the session match does not depend on letter case.
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE, VSC_STATUS, VSN_TOKEN, CSC_DESC) VALUES (@p0, @p0, now(), @p2, 'V', 1, 'Morning'), (@p1, @p1, now(), @p2, 'C', 2, 'Morning')",
            v1, v2, w.H)
        ' VISITDETL links each visit to its patient and doctor by VSC_SLNO: v1 goes to P1 with
        ' type 'N', and v2 goes to P2 with type 'R'.
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE, VSC_VISITTYPE) VALUES (@p0, @p2, @p4, 'N'), (@p1, @p3, @p4, 'R')", v1, v2, w.P1, w.P2, w.D1)
        Dim answer = Emr("home/outpatient_list", New With {.hospitalCode = w.H, .doCode = w.D1, .showType = "waiting", .asOnDate = "", .sessionCode = "morning",
                                                           .listCount = 10, .pageIndex = 1, .searchTerm = ""}, w.Doctor())
        Ok(answer)
        Assert.Equal({w.P1}, answer("data")("waitingOutPatientList").Select(Function(n) n("patientId").ToString()).ToArray())
        ' This request has showType "all" but leaves out asOnDate, sessionCode, listCount,
        ' pageIndex and searchTerm. It is expected to fail with code 107.
        Assert.Equal(107, Code(Emr("home/outpatient_list", New With {.hospitalCode = w.H, .doCode = w.D1, .showType = "all"}, w.Doctor())))
    End Sub

    ''' <summary>
    ''' A second hospital, h2, gets a waiting visit of P2 with the same doctor D1. Each hospital's
    ''' waiting list must hold only its own patient, and H's out-patient count must leave h2's visit
    ''' out.
    ''' </summary>
    <Fact>
    Public Sub OutPatientListAndCountsKeepToTheHospital()
        Dim w = MakeWorld()
        Dim h2 = Unique("H"), v1 = Unique("V"), v2 = Unique("V")
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC) VALUES (@p0, 'Town Hospital')", h2)
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE, VSC_STATUS, VSN_TOKEN, CSC_DESC) VALUES (@p0, @p0, now(), @p2, 'V', 1, 'Morning'), " &
            "(@p1, @p1, now(), @p3, 'V', 2, 'Morning')", v1, v2, w.H, h2)
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE, VSC_VISITTYPE) VALUES (@p0, @p2, @p4, 'N'), (@p1, @p3, @p4, 'N')", v1, v2, w.P1, w.P2, w.D1)
        ' Each pair is a hospital code and the one patient expected on its list: (H, P1), then
        ' (h2, P2).
        For Each pair In {New String() {w.H, w.P1}, New String() {h2, w.P2}}
            Dim answer = Emr("home/outpatient_list", New With {.hospitalCode = pair(0), .doCode = w.D1, .showType = "waiting", .asOnDate = "", .sessionCode = "morning",
                                                               .listCount = 10, .pageIndex = 1, .searchTerm = ""}, w.Doctor())
            Assert.Equal({pair(1)}, answer("data")("waitingOutPatientList").Select(Function(n) n("patientId").ToString()).ToArray())
        Next
        ' Both visits are today's and both have status 'V'. totalOutPatients for H is "1", not
        ' "2", so the count keeps to the requested hospital.
        Dim counts = Emr("home/appointment_list", New With {.hospitalCode = w.H, .doCode = w.D1, .asOnDate = "", .listCount = 10, .pageIndex = 1, .searchTerm = ""}, w.Doctor())
        Assert.Equal("1", counts("data")("totalOutPatients").ToString())
    End Sub

    ''' <summary>
    ''' Three bookings today for D1 in H: P1 confirmed, P2 unconfirmed, and a third, 'X', with
    ''' APBK_APPCANCEL 'Y'. Two are expected as today's appointments and one as cancelled, and the
    ''' cancelled booking is also absent from the two-entry list.
    ''' </summary>
    <Fact>
    Public Sub AppointmentListCountsTheDaysAppointmentsAndVisits()
        Dim w = MakeWorld()
        Sql("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_DOCTORCODE, APBK_APPHOSPITALCODE, APBK_PTNO, APBK_PTNAME, APBK_APPTOKEN, APBK_APPCANCEL, APBK_APPCONFIRM) VALUES " &
            "(now(), @p0, @p1, @p2, 'Asha Rao', 1, 'N', 'Y'), (now(), @p0, @p1, @p3, 'Ravi Nair', 2, 'N', 'N'), (now(), @p0, @p1, 'X', 'Gone', 3, 'Y', 'N')", w.D1, w.H, w.P1, w.P2)
        ' asOnDate is sent as today in dd/MM/yyyy form; the bookings were stored with now().
        Dim answer = Emr("home/appointment_list", New With {.hospitalCode = w.H, .doCode = w.D1, .asOnDate = Now.ToString("dd/MM/yyyy"), .listCount = 10, .pageIndex = 1,
                                                            .searchTerm = ""}, w.Doctor())
        Ok(answer)
        Assert.Equal("2", answer("data")("todayAppointments").ToString())
        Assert.Equal("1", answer("data")("cancelledAppointments").ToString())
        Assert.Equal(2, answer("data")("appointmentList").Count())
        ' The search "ravi" in lower case finds 'Ravi Nair', so P2 comes back. A page size of one
        ' is enough because only one booking matches.
        Dim search = Emr("home/appointment_list", New With {.hospitalCode = w.H, .doCode = w.D1, .asOnDate = Now.ToString("dd/MM/yyyy"), .listCount = 1, .pageIndex = 1,
                                                            .searchTerm = "ravi"}, w.Doctor())
        Assert.Equal({w.P2}, search("data")("appointmentList").Select(Function(n) n("patientId").ToString()).ToArray())
    End Sub

    ''' <summary>
    ''' The doctor's name comes from the DOCTOR row that MakeWorld inserts for D1. The call is also
    ''' expected to add exactly one DOCTORLOGIN row for the doctor user, and an empty doCode gives
    ''' 107.
    ''' </summary>
    <Fact>
    Public Sub DoctorInfoGivesTheDoctorAndRecordsTheLogin()
        Dim w = MakeWorld()
        Dim answer = Emr("home/doctor_info", New With {.hospitalCode = w.H, .doCode = w.D1}, w.Doctor())
        Ok(answer)
        Assert.Equal("Dr One", answer("data")("doctorInfo")("doctorName").ToString())
        ' In PostgreSQL, COUNT(*) is a bigint, so it is converted with CLng and compared with 1L.
        Assert.Equal(1L, CLng(Scalar("SELECT COUNT(*) FROM DOCTORLOGIN WHERE US_CODE = @p0", w.DocUser)))
        Assert.Equal(107, Code(Emr("home/doctor_info", New With {.hospitalCode = w.H, .doCode = ""}, w.Doctor())))
    End Sub

    Private Shared Function MakeSummary(w As World) As String
        Return CStr(Scalar("INSERT INTO DISCHARGESUMMARY (IP_NO, PT_NO, DO_CODE, DSC_MHCODE) VALUES (@p0, @p1, @p2, @p3) RETURNING DS_SLNO::text", w.IP1, w.P1, w.D1, w.H))
    End Function

    ''' <summary>
    ''' The summary goes through its whole cycle here. Approval sets DSC_APPROVAL to 'Y',
    ''' deptDoctorlist reads back the department and doctor that were sent, and cancelling sets the
    ''' flag to 'N'. A bad serial number gives 107, and approving an admission that has no summary
    ''' gives a message.
    ''' </summary>
    <Fact>
    Public Sub DischargeSummaryIsApprovedWithItsDepartmentsAndDoctorsAndTheApprovalCancelled()
        Dim w = MakeWorld()
        Dim slNo = MakeSummary(w)
        ' The approval carries one department and one doctor, each with checked "Y" and rank "1".
        ' D1 acts as the main, preparing and verifying doctor.
        Dim approval = New With {.ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .hospitalCode = w.H, .referalDoCode = "", .referalDocName = "", .preparedDoCode = w.D1,
                                 .verifiedDoCode = w.D1, .employeeChecked = "N",
                                 .departmentAddList = {New With {.code = w.DP1, .description = "Medicine", .mainDoctorCode = w.D1, .mainDoctorName = "Dr One", .speciality = "",
                                                                 .rank = "1", .typeHeadAsst = "", .qualHeadAsst = "", .checked = "Y"}},
                                 .doctorAddList = {New With {.doctorCode = w.D1, .doctorName = "Dr One", .qualification = "MD", .rank = "1", .checked = "Y"}}}
        Ok(Emr("inpatient/discharge_summary_approval", approval, w.Doctor()))
        Assert.Equal("Y", CStr(Scalar("SELECT DSC_APPROVAL FROM DISCHARGESUMMARY WHERE DS_SLNO = @p0::int", slNo)))
        ' This operation takes its members under other spellings (mhCode, ip_no, CVSLNO, TRSLNo)
        ' than the approval does.
        Dim depts = Emr("inpatient/deptDoctorlist", New With {.mhCode = w.H, .ip_no = w.IP1, .CVSLNO = "", .TRSLNo = ""}, w.Doctor())
        Ok(depts)
        ' DOCODEEXST of the first department row is expected to hold D1, the main doctor sent with
        ' the approval.
        Assert.Equal(w.D1, depts("data")("deptDoctorList")(0)("DOCODEEXST").ToString())
        Assert.Equal("1", depts("data")("doctorList")(0)("RANK").ToString())
        ' The cancel uses Mode "CANCEL" and the summary's serial number, with the doctor user as
        ' US_CODE.
        Dim cancel = Emr("inpatient/discharge_summary_Cancel", New With {.Mode = "CANCEL", .PreparedDoCode = w.D1, .IP_NO = w.IP1, .TRSLNO = "", .CVSLNO = "", .US_CODE = w.DocUser,
                                                                         .DS_SLNO = slNo, .RefDoCode = "", .RefDocname = "", .SignedUserCode = ""}, w.Doctor())
        Ok(cancel)
        Assert.Equal("N", CStr(Scalar("SELECT DSC_APPROVAL FROM DISCHARGESUMMARY WHERE DS_SLNO = @p0::int", slNo)))
        ' DS_SLNO "x" is not a number, and the call is expected to give 107.
        Assert.Equal(107, Code(Emr("inpatient/discharge_summary_Cancel", New With {.IP_NO = w.IP1, .DS_SLNO = "x"}, w.Doctor())))
        ' MakeSummary only writes a summary for IP1, so IP2 has none. Here the failure text comes
        ' back under errorinfo.message.
        Assert.Equal("Discharge Summary not found.", Emr("inpatient/discharge_summary_approval", New With {.ipNo = w.IP2, .patientId = w.P2, .doCode = w.D1, .hospitalCode = w.H,
                                                                                                            .referalDoCode = "", .referalDocName = "", .preparedDoCode = "",
                                                                                                            .verifiedDoCode = "", .employeeChecked = "N"}, w.Doctor())("errorinfo")("message").ToString())
    End Sub

    ''' <summary>
    ''' Empty admission and discharge dates still return IP1, admitted two days earlier. Only P1's
    ''' admission, which has the summary, is listed.
    ''' </summary>
    <Fact>
    Public Sub DischargeRequestListHasTheAdmissionsWithASummary()
        Dim w = MakeWorld()
        MakeSummary(w)
        Dim answer = Emr("inpatient/discharge_request_list", New With {.HospitalCode = w.H, .PatientID = w.P1, .DO_CODE = w.D1, .AdmitDateFrom = "", .AdmitDateTo = "",
                                                                       .DisDateFrom = "", .DisDateTo = "", .ListCount = 10, .PageIndex = 1}, w.Doctor())
        Ok(answer)
        Assert.Equal({w.IP1}, answer("data")("dischargeRequestList").Select(Function(n) n("IP_NO").ToString()).ToArray())
    End Sub

    ''' <summary>
    ''' MakeWorld gives D1 the signing password 'sign1'. A wrong password gets the text "Invalid
    ''' Password" in the top-level message, and the right one sets DSC_SIGNAUTH to 'Y' on the
    ''' summary.
    ''' </summary>
    <Fact>
    Public Sub ValidateSignChecksTheDoctorsSigningPassword()
        Dim w = MakeWorld()
        Dim slNo = MakeSummary(w)
        Dim wrong = Emr("inpatient/validateSign", New With {.doCode = w.D1, .password = "nope", .dsSlno = slNo}, w.Doctor())
        Assert.Equal("Invalid Password", wrong("message").ToString())
        Ok(Emr("inpatient/validateSign", New With {.doCode = w.D1, .password = "sign1", .dsSlno = slNo}, w.Doctor()))
        Assert.Equal("Y", CStr(Scalar("SELECT DSC_SIGNAUTH FROM DISCHARGESUMMARY WHERE DS_SLNO = @p0::int", slNo)))
    End Sub

    ''' <summary>
    ''' The bill number is P1's number followed by 'LB', dated yesterday. Both results carry the
    ''' same value in BMC_SLNO, which ties them to that bill.
    ''' </summary>
    Private Shared Sub MakeResults(w As World)
        Sql("INSERT INTO BILLMAST (BL_SLNO, PT_NO, MH_CODE, BLD_DATE, BLC_TYPE) VALUES (@p0 || 'LB', @p0, @p1, now() - interval '1 day', 'LB')", w.P1, w.H)
        ' The two results (HB 12.5 and PLT 250) share one collection time and one main group and
        ' group, so they fall under one day and one test type.
        Sql("INSERT INTO LABRESULT (BMC_SLNO, BMC_CNT, BMD_COLL, PD_CODE, TSC_RESULT, LRC_NORMAL, TSC_UNITS, TSC_MAINGROUP, TSC_GROUP) VALUES " &
            "(@p0 || 'LB', '1', now() - interval '1 day', 'HB', '12.5', '12-16', 'g/dL', 'Haematology', 'CBC'), (@p0 || 'LB', '2', now() - interval '1 day', 'PLT', '250', '150-400', 'x10^3', 'Haematology', 'CBC')", w.P1)
    End Sub

    ''' <summary>
    ''' With empty DateFrom and DateTo, yesterday's results are returned. An empty PatientID gives
    ''' 107.
    ''' </summary>
    <Fact>
    Public Sub LabResultsComeGroupedByCollectionDate()
        Dim w = MakeWorld()
        MakeResults(w)
        Dim answer = Emr("inpatient/EMRLabResult", New With {.PatientID = w.P1, .DateFrom = "", .DateTo = ""}, w.Doctor())
        Ok(answer)
        Assert.Contains("12.5", answer("data").ToString())
        Assert.Contains("250", answer("data").ToString())
        Assert.Equal(107, Code(Emr("inpatient/EMRLabResult", New With {.PatientID = ""}, w.Doctor())))
    End Sub

    ''' <summary>
    ''' The returned labResultUrl is expected to contain P1's patient number.
    ''' </summary>
    <Fact>
    Public Sub LabResultWebGivesTheResultViewLinks()
        Dim w = MakeWorld()
        MakeResults(w)
        Dim answer = Emr("inpatient/EMRLabResultWeb", New With {.PatientID = w.P1, .IpNo = w.IP1, .DateFrom = "", .DateTo = "", .DoCode = w.D1, .HoCode = w.H}, w.Doctor())
        Ok(answer)
        Assert.Contains(w.P1, answer("data")("labResultUrl").ToString())
    End Sub

    ''' <summary>
    ''' One folder gets two files of P1. The first file's url is built from the folder's PFC_FOLDER
    ''' and the stored PFC_FTPFILENAME.
    ''' </summary>
    <Fact>
    Public Sub FileListGivesEachFolderWithItsFiles()
        Dim w = MakeWorld()
        ' PHYFILECATEGORY is shared with other tests, so the new folder takes one more than the
        ' highest number in use. On an empty table, COALESCE gives 0 + 1 = 1.
        Dim f = CInt(Scalar("SELECT COALESCE(MAX(PF_SLNO), 0) + 1 FROM PHYFILECATEGORY"))
        Sql("INSERT INTO PHYFILECATEGORY (PF_SLNO, PFC_NAME, PFC_FOLDER, PFC_ACTIVE) VALUES (@p0, 'Reports', 'reports', 'Y')", f)
        Sql("INSERT INTO PATIENTFILE (PT_NO, PF_SLNO, PFC_FILENAME, PFC_FTPFILENAME, PFC_FILETYPE, PFD_DOCDATE, PFD_EDITDATE) VALUES " &
            "(@p0, @p1, 'xray.pdf', 'x1.pdf', 'application/pdf', now(), now()), (@p0, @p1, 'ecg.pdf', 'e1.pdf', 'application/pdf', now(), now())", w.P1, f)
        ' The request's member is "patientid": a VB anonymous type would take the casing of another test's patientId.
        Dim answer = Emr("inpatient/EMRFilelist", "{""patientid"":""" & w.P1 & """}", w.Doctor())
        Ok(answer)
        ' Other active folders may also come back, so the folder is picked by its folderId,
        ' compared as text.
        Dim folder = Enumerable.First(answer("data")("fileAttachments"), Function(n) n("folderId").ToString() = f.ToString())
        Assert.Equal(2, folder("files").Count())
        ' The url ends with "/reports/x1.pdf", from the folder 'reports' and the stored name
        ' 'x1.pdf'. The name shown to the user, 'xray.pdf', plays no part in it.
        Assert.EndsWith("/reports/x1.pdf", folder("files")(0)("url").ToString())
        ' An empty patientid gives 107.
        Assert.Equal(107, Code(Emr("inpatient/EMRFilelist", "{""patientid"":""""}", w.Doctor())))
    End Sub

    ''' <summary>
    ''' For requestType "OP", the list is expected to include "Consultation". An empty requestType
    ''' gives 107.
    ''' </summary>
    <Fact>
    Public Sub ReferenceRequestTypesAreThoseOfTheVisitKind()
        Dim w = MakeWorld()
        Dim answer = Emr("inpatient/referenceRequestTypeList", New With {.requestType = "OP"}, w.Doctor())
        Ok(answer)
        Assert.Contains("Consultation", answer("data").ToString())
        Assert.Equal(107, Code(Emr("inpatient/referenceRequestTypeList", New With {.requestType = ""}, w.Doctor())))
    End Sub

    ''' <summary>
    ''' The Link is expected to contain IP1. An empty ipNo gives 107.
    ''' </summary>
    <Fact>
    Public Sub MedicationSheetGivesItsLink()
        Dim w = MakeWorld()
        Dim answer = Emr("inpatient/GetMedicationSheetList", New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H, .cvSlNo = "", .trSlNo = "",
                                                                       .admitDate = ""}, w.Doctor())
        Ok(answer)
        Assert.Contains(w.IP1, answer("data")("Link").ToString())
        Assert.Equal(107, Code(Emr("inpatient/GetMedicationSheetList", New With {.patientId = w.P1, .ipNo = "", .doCode = w.D1, .hospitalCode = w.H}, w.Doctor())))
    End Sub

    ''' <summary>
    ''' Two references from D1 to D2 are saved for P1's admission IP1. Cancelling one by its refSlno
    ''' leaves a single reference on the list, and the number "0" is expected to fail with 107.
    ''' </summary>
    <Fact>
    Public Sub ReferencesAreSavedListedAndCancelled()
        Dim w = MakeWorld()
        ' Both dates are in dd/MM/yyyy form. admittedDate is two days back, matching the IPD_DATE
        ' that MakeWorld gives IP1.
        Dim request = New With {.patientId = w.P1, .ipNo = w.IP1, .admittedDate = Now.AddDays(-2).ToString("dd/MM/yyyy"), .hospitalCode = w.H, .ReqByDoctorCode = w.D1,
                                .reqFrom = "IP", .refSlno = "", .reqToDate = Now.ToString("dd/MM/yyyy"),
                                .referencerequest = {New With {.reqToDoctorCode = w.D2, .remarks = "surgical opinion", .requestType = "V", .referenceAs = "Opinion"},
                                                     New With {.reqToDoctorCode = w.D2, .remarks = "review", .requestType = "V", .referenceAs = "Review"}}}
        Ok(Emr("inpatient/saveReferenceRequest", request, w.Doctor()))
        Dim list = Emr("inpatient/previousReferenceList", New With {.patientId = w.P1, .doCode = w.D1, .ipNo = w.IP1, .hospitalCode = w.H, .dpCode = "", .check = ""}, w.Doctor())
        Ok(list)
        Assert.Equal(2, list("data")("previousReferenceList").Count())
        ' The cancel takes whichever reference the list returns first.
        Dim slNo = list("data")("previousReferenceList")(0)("refSlno").ToString()
        Ok(Emr("inpatient/ReferenceCancel", New With {.refSlNo = slNo, .patientID = w.P1, .doCode = w.D1, .mhCode = w.H}, w.Doctor()))
        Assert.Single(Emr("inpatient/previousReferenceList", New With {.patientId = w.P1, .doCode = w.D1, .ipNo = w.IP1, .hospitalCode = w.H, .dpCode = "", .check = ""},
                          w.Doctor())("data")("previousReferenceList"))
        Assert.Equal(107, Code(Emr("inpatient/ReferenceCancel", New With {.refSlNo = "0", .patientID = w.P1, .doCode = w.D1, .mhCode = w.H}, w.Doctor())))
    End Sub

    <Fact>
    Public Sub CustomerListFindsTheHospitalsCustomers()
        Dim w = MakeWorld()
        Dim c1 = Unique("CU"), c2 = Unique("CU")
        Sql("INSERT INTO CUSTOMER (CU_CODE, CUC_NAME, MH_CODE) VALUES (@p0, @p0 || ' Insurance', @p2), (@p1, @p0 || ' Assurance', @p2)", c1, c2, w.H)
        Dim answer = Emr("inpatient/customerList", Paged(w, c1), w.Doctor())
        Ok(answer)
        Assert.Equal(2, answer("data")("customerList").Count())
        ' An empty hospitalCode gives 107.
        Assert.Equal(107, Code(Emr("inpatient/customerList", New With {.hospitalCode = "", .listCount = 10, .pageIndex = 1}, w.Doctor())))
    End Sub

    ''' <summary>
    ''' A third result, GLU, is added to the same bill but collected three days ago. The results
    ''' split into two days: yesterday holds HB and PLT, and the earlier day holds GLU.
    ''' </summary>
    <Fact>
    Public Sub LabResultsOfEachDayHaveTheirOwnTestsAndThePatientsPrintLink()
        Dim w = MakeWorld()
        MakeResults(w)
        Sql("INSERT INTO LABRESULT (BMC_SLNO, BMC_CNT, BMD_COLL, PD_CODE, TSC_RESULT, LRC_NORMAL, TSC_UNITS, TSC_MAINGROUP, TSC_GROUP) VALUES " &
            "(@p0 || 'LB', '3', now() - interval '3 day', 'GLU', '98', '70-110', 'mg/dL', 'Biochemistry', 'Sugar')", w.P1)
        Dim answer = Emr("inpatient/EMRLabResult", New With {.PatientID = w.P1, .DateFrom = "", .DateTo = ""}, w.Doctor())
        Ok(answer)
        Dim days = answer("data")("labResults")
        Assert.Equal(2, days.Count())
        ' Each day's first procedure holds exactly one test type, because the tests of a day share
        ' one group.
        Assert.All(days, Sub(d) Assert.Single(d("ProcedureData")(0)("TestType")))
        ' {2, 1} puts yesterday's two tests before the single test of three days ago, so the newer
        ' day comes first.
        Assert.Equal({2, 1}, days.Select(Function(d) d("ProcedureData")(0)("TestType")(0)("Tests").Count()).ToArray())
        ' The trailing "&" checks that the patient number ends there. A longer number starting
        ' with P1's would not match.
        Assert.All(days, Sub(d) Assert.Contains("PT_NO=" & w.P1 & "&", d("PrintURL").ToString()))
    End Sub

    ''' <summary>
    ''' P1's visit is in the 'Morning' session and P2's is in the 'Evening' session, and both are
    ''' waiting visits with D1.
    ''' </summary>
    <Fact>
    Public Sub OutPatientListKeepsTheSessionUnderASearchAndListsEachPatientOnce()
        Dim w = MakeWorld()
        Dim v1 = Unique("V"), v2 = Unique("V")
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE, VSC_STATUS, VSN_TOKEN, CSC_DESC) VALUES (@p0, @p0, now(), @p2, 'V', 1, 'Morning'), (@p1, @p1, now(), @p2, 'V', 2, 'Evening')",
            v1, v2, w.H)
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE, VSC_VISITTYPE) VALUES (@p0, @p2, @p4, 'N'), (@p1, @p3, @p4, 'N')", v1, v2, w.P1, w.P2, w.D1)
        ' After this update, P1's name holds the patient number, so a search for that number
        ' matches both the name and the number.
        Sql("UPDATE PATIENT SET PTC_PTNAME = 'Asha ' || PT_NO WHERE PT_NO = @p0", w.P1)
        Dim ids = Function(session As String, search As String) Emr("home/outpatient_list", New With {.hospitalCode = w.H, .doCode = w.D1, .showType = "waiting", .asOnDate = "",
                      .sessionCode = session, .listCount = 10, .pageIndex = 1, .searchTerm = search}, w.Doctor())("data")("waitingOutPatientList").Select(Function(n) n("patientId").ToString()).ToArray()
        ' Both names hold "a": the morning session still leaves the evening patient out.
        Assert.Equal({w.P1}, ids("morning", "a"))
        ' The term is both in the name and in the number of one patient: he is listed once.
        Assert.Equal({w.P1}, ids("", w.P1))
        ' No session given: no session filter.
        Dim all = Emr("home/outpatient_list", New Dictionary(Of String, Object) From {{"hospitalCode", w.H}, {"doCode", w.D1}, {"showType", "waiting"}, {"listCount", 10}, {"pageIndex", 1}}, w.Doctor())
        ' The dictionary leaves out asOnDate, sessionCode and searchTerm entirely rather than
        ' sending them empty, and the call still succeeds.
        Ok(all)
        ' With no session filter, the morning visit of P1 and the evening visit of P2 both come
        ' back.
        Assert.Equal(2, all("data")("waitingOutPatientList").Count())
    End Sub

    ''' <summary>
    ''' d3 is put in DP1, the same department as the requesting doctor D1, while D2 is in DP2. Only
    ''' the reference to d3 is expected to get VREQ_AUTOVISIT 'Y'.
    ''' </summary>
    <Fact>
    Public Sub AReferenceWithinTheDepartmentIsConvertedToAVisit()
        Dim w = MakeWorld()
        Dim d3 = Unique("D")
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DP_CODE, DOC_QUAL, MH_CODE) VALUES (@p0, 'Dr Three', @p1, 'MD', @p2)", d3, w.DP1, w.H)
        Dim request = New With {.patientId = w.P1, .ipNo = w.IP1, .admittedDate = Now.AddDays(-2).ToString("dd/MM/yyyy"), .hospitalCode = w.H, .ReqByDoctorCode = w.D1,
                                .reqFrom = "IP", .refSlno = "", .reqToDate = Now.ToString("dd/MM/yyyy"),
                                .referencerequest = {New With {.reqToDoctorCode = d3, .remarks = "same unit", .requestType = "V", .referenceAs = "Opinion"},
                                                     New With {.reqToDoctorCode = w.D2, .remarks = "surgical opinion", .requestType = "V", .referenceAs = "Opinion"}}}
        Ok(Emr("inpatient/saveReferenceRequest", request, w.Doctor()))
        ' Appending "" makes the scalar a string, so both assertions compare text and the D2 row
        ' can be compared with "".
        Assert.Equal("Y", CStr(Scalar("SELECT VREQ_AUTOVISIT FROM VISITREQUEST WHERE PT_NO = @p0 AND REQTO_DOCODE = @p1", w.P1, d3) & ""))
        Assert.Equal("", CStr(Scalar("SELECT VREQ_AUTOVISIT FROM VISITREQUEST WHERE PT_NO = @p0 AND REQTO_DOCODE = @p1", w.P1, w.D2) & ""))
    End Sub
End Class

''' <summary>LabResultAPI (LabResultAPI/LabResultAPI.svc): lab and radiology machines, and the RIS.</summary>
Public Class LabResultAPITests

    ''' <summary>
    ''' Base path of the service; Post appends the operation name.
    ''' </summary>
    Private Const Url As String = "/LabResultAPI/LabResultAPI.svc/v1/"

    ''' <summary>The hospital of the database (the first HOSPITAL row), with a radiology outlet, default doctor, user and salutation.</summary>
    Friend Const Hospital As String = "0HOSP"

    ''' <summary>
    ''' ON CONFLICT DO NOTHING lets several tests call this on the same database without
    ''' duplicate-key errors. generateOrder bills with the salutation 0MR, doctor 0DOC and outlet
    ''' 0RAD set up here.
    ''' </summary>
    Friend Shared Sub TheHospital()
        Sql("INSERT INTO HOSPITAL (HO_CODE, HOC_DESC) VALUES (@p0, 'Main') ON CONFLICT DO NOTHING", Hospital)
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME) VALUES ('0DOC', 'Dr Mehta') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_BILL_DEFDOCODE, MHC_LP_DEFUSCODE) VALUES (@p0, 'City Hospital', '0DOC', '0USER') ON CONFLICT DO NOTHING", Hospital)
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES ('0RAD', 'Radiology', @p0, 'RD') ON CONFLICT DO NOTHING", Hospital)
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS, MH_CODE, SAC_DEFAULT) VALUES ('0MR', 'Mr', 'Mr.', @p0, 'Y') ON CONFLICT DO NOTHING", Hospital)
        ' The only procedure named 'X-Ray Chest PA' is set up here, in outlet 0RAD. An order
        ' naming it is billed under 0XCH.
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PDC_ALIAS, PG_CODE, PDC_STATUS, PDC_DEDCONS, PDC_MODALITY, OU_CODE) VALUES ('0XCH', 'X-Ray Chest PA', 'XCH', 'RAD', 'A', 'N', 'CR', '0RAD') ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary>
    ''' Credentials go as AuthUser and AuthKey headers. The key defaults to K1, the key LabBill
    ''' gives its user, and the user defaults to empty.
    ''' </summary>
    Private Shared Function Post(operation As String, body As Object, Optional user As String = "", Optional key As String = "K1") As JToken
        Return Json("POST", Url & operation, body, New With {.AuthUser = user, .AuthKey = key})
    End Function

    <Fact>
    Public Sub TheAnalysersPendingTestsOfASampleOrSinceADate()
        Dim lab As New LabBill
        ' The pending tests are asked for by sample number. Only HB of CBC is mapped to the
        ' analyser, and WBC has no EQUIPPROCEDURE row, so two tests come back: HGB and GLUC.
        Dim bySample = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .sampleId = lab.Sample}, lab.User)
        Assert.True(bySample("success").Value(Of Boolean))
        Dim tests = bySample("data")("labProcedureList")
        Assert.Equal(2, tests.Count())
        ' The test code is the analyser's code (HGB), not the sub test code. The birth date comes
        ' back day-first, and patientId is the PT_NO.
        Assert.Equal("HGB|001|BLD|Ravi|01/02/1984|" & lab.Patient, String.Join("|", {"testCode", "billItemSerial", "sampleTypeCode", "patientName", "dateOfBirth", "patientId"}.Select(Function(n) tests(0)(n).ToString())))
        Assert.Equal("GLUC", tests(1)("testCode").ToString())
        ' dateFrom is day-first with a 12-hour time. The sample was taken at 09:00 that day, so
        ' asking from midnight finds both tests, and asking from the next day finds none.
        Dim byDate = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .dateFrom = "01/06/2024 12:00:00 AM"}, lab.User)
        Assert.Equal(2, byDate("data")("labProcedureList").Count())
        Dim later = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .dateFrom = "02/06/2024 12:00:00 AM"}, lab.User)
        Assert.Empty(later("data")("labProcedureList"))
    End Sub

    <Fact>
    Public Sub ResultsAreStoredUnderTheSubAndMainTest()
        Dim lab As New LabBill
        ' One result has a mapped code and one (NOPE) matches nothing.
        Dim answer = Post("updateResults", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .sampleId = lab.Sample,
                                                      .results = {New With {.testCode = "HGB", .resultNumeric = "13.2"}, New With {.testCode = "NOPE", .resultNumeric = "1"}}}, lab.User)
        Assert.True(answer("success").Value(Of Boolean))
        ' The answer's testCode joins the sub test and its main test with '|'.
        Assert.Equal(lab.Hb & "|" & lab.Cbc, answer("data")(0)("testCode").ToString())
        Assert.True(answer("data")(0)("updateStatus").Value(Of Boolean))
        Assert.False(answer("data")(1)("updateStatus").Value(Of Boolean))
        ' success stays true, but the unmatched result makes the answer code 107.
        Assert.Equal(107, Code(answer))
        Assert.Equal("13.2000|001|" & lab.Analyser, CStr(Scalar("SELECT TSN_RESULT || '|' || BMC_CNT || '|' || EQ_CODE FROM LABRESULT WHERE SMC_SLNO = @p0 AND TSC_PDCODESUB = @p1", lab.Sample, lab.Hb)))
        ' Once HB has a result, only GLUC is still pending for the sample.
        Dim pending = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .sampleId = lab.Sample}, lab.User)
        Assert.Equal("GLUC", pending("data")("labProcedureList").Single()("testCode").ToString())
    End Sub

    <Fact>
    Public Sub StudyStatusOfThePatientsAccessionNumber()
        Dim lab As New LabBill, accession = Unique("ACC")
        Sql("UPDATE BILLDETL SET BDC_ACCESSIONNO = @p1 WHERE BMC_SLNO = @p0 AND BMC_CNT = '002'", lab.Bill, accession)
        ' completedTime is day-first with a 12-hour clock; it is stored and read back as 24-hour
        ' time.
        Dim answer = Post("updateStudyStatus", New With {.patientId = lab.Patient, .accessionNo = accession, .status = "COMPLETED", .completedTime = "03/06/2024 10:05:00 AM"}, lab.User)
        Assert.True(answer("data")("studyStatus").Value(Of Boolean))
        Assert.Equal("COMPLETED 2024-06-03 10:05", CStr(Scalar("SELECT BDC_STUDYSTATUS || ' ' || TO_CHAR(BDD_STUDYDATE, 'YYYY-MM-DD HH24:MI') FROM BILLDETL WHERE BDC_ACCESSIONNO = @p0", accession)))
        ' The same accession under another patient number is not updated and answers false.
        Dim other = Post("updateStudyStatus", New With {.patientId = Unique("P"), .accessionNo = accession, .status = "COMPLETED", .completedTime = "03/06/2024 10:05:00 AM"}, lab.User)
        Assert.False(other("data")("studyStatus").Value(Of Boolean))
    End Sub

    <Fact>
    Public Sub AnOrderRegistersThePatientOnceAndBillsEachStudy()
        TheHospital()
        ' The patient id is a random 8-digit number, which is stored zero-padded to 10 characters.
        Dim lab As New LabBill, patientId = New Random().Next(10000000, 99999999).ToString()
        Dim order = New With {.patientId = patientId, .patientName = "Anita Rao", .age = "35", .gender = "F", .dob = "05/03/1989", .hospitalCode = Hospital,
                              .studies = {New With {.procedure = "X-Ray Chest PA", .modality = "CR", .accessionNo = Unique("ACC")}, New With {.procedure = "CT Brain", .modality = "CT", .accessionNo = ""}}}
        Dim answer = Post("generateOrder", order, lab.User)
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Dim ptNo = patientId.PadLeft(10, "0"c)
        Assert.Equal("Anita Rao|F|1989-03-05", CStr(Scalar("SELECT PTC_PTNAME || '|' || PTC_SEX || '|' || TO_CHAR(PTD_DOB, 'YYYY-MM-DD') FROM PATIENT WHERE PT_NO = @p0", ptNo)))
        Dim orderId = answer("orderId").ToString()
        ' The bill takes the default salutation, doctor and radiology outlet set up by
        ' TheHospital.
        Assert.Equal(ptNo & "|0MR|0DOC|0RAD", CStr(Scalar("SELECT PT_NO || '|' || SA_CODE || '|' || DO_CODE || '|' || OU_CODE FROM BILLMAST WHERE BLC_BILLNO = @p0", orderId)))
        Assert.Equal(order.studies(0).accessionNo, answer("studies")(0)("accessionNo").ToString())
        ' An empty accession number is replaced by a generated one 18 characters long.
        Assert.Equal(18, answer("studies")(1)("accessionNo").ToString().Length)
        ' The unknown procedure is still billed but with a NULL PD_CODE, so the aggregate is
        ' '0XCH|'.
        Assert.Equal("0XCH|", CStr(Scalar("SELECT STRING_AGG(COALESCE(PD_CODE, ''), '|' ORDER BY BMC_CNT) FROM BILLDETL D JOIN BILLMAST B ON B.BL_SLNO = D.BMC_SLNO WHERE B.BLC_BILLNO = @p0", orderId)))
        ' Posting the same order again gives a new order id, while the patient row stays single.
        Dim again = Post("generateOrder", order, lab.User)
        Assert.NotEqual(orderId, again("orderId").ToString())
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM PATIENT WHERE PT_NO = @p0", ptNo))
        ' A null birth date and a null modality are both accepted.
        Dim noBirthDateOrModality = Post("generateOrder", New With {.patientId = New Random().Next(10000000, 99999999).ToString(), .patientName = "Kiran", .age = "30", .gender = "M", .dob = CStr(Nothing),
                                                                   .hospitalCode = Hospital, .studies = {New With {.procedure = "X-Ray Chest PA", .modality = CStr(Nothing), .accessionNo = ""}}}, lab.User)
        Assert.True(noBirthDateOrModality("success").Value(Of Boolean), noBirthDateOrModality.ToString())
    End Sub

    <Fact>
    Public Sub WrongCredentialsOrMissingFieldsAreRefused()
        TheHospital()
        Dim lab As New LabBill
        Dim wrongKey = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .sampleId = lab.Sample}, lab.User, "WRONG")
        ' A wrong key gives code 101 and success false.
        Assert.Equal(101, Code(wrongKey))
        Assert.False(wrongKey("success").Value(Of Boolean))
        Dim noSample = Post("updateResults", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .sampleId = ""}, lab.User)
        Assert.Equal("Invalid Sample Number", noSample("errorinfo")("message").ToString())
        Dim unknownAnalyser = Post("updateResults", New With {.facilityId = lab.Hospital, .analyzerId = "NONE", .sampleId = lab.Sample}, lab.User)
        Assert.Equal("Invalid Analyzer Id", unknownAnalyser("errorinfo")("message").ToString())
        ' A hospital code with no rows is refused before any study is looked at.
        Dim wrongHospital = Post("generateOrder", New With {.patientId = "1", .patientName = "A", .hospitalCode = "ELSEWHERE", .studies = {New With {.procedure = "X"}}}, lab.User)
        Assert.Equal("Invalid Hospital code", wrongHospital("errorinfo")("message").ToString())
        Dim noProcedure = Post("generateOrder", New With {.patientId = "1", .patientName = "A", .hospitalCode = Hospital, .studies = {New With {.procedure = ""}}}, lab.User)
        Assert.Equal("Invalid Procedure Name", noProcedure("errorinfo")("message").ToString())
        ' An ISO date in dateFrom is refused with code 107.
        Dim otherDateFormat = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .dateFrom = "2024-06-01"}, lab.User)
        Assert.Equal("107 Invalid Date From", Code(otherDateFormat) & " " & otherDateFormat("errorinfo")("message").ToString())
        Dim noCompletedTime = Post("updateStudyStatus", New With {.patientId = lab.Patient, .accessionNo = "A1", .status = "COMPLETED"}, lab.User)
        Assert.Equal("107 Invalid Completed Time", Code(noCompletedTime) & " " & noCompletedTime("errorinfo")("message").ToString())
        ' With EPC_SEND set to NULL for the analyser, the same lookup that succeeded earlier ends
        ' in code 500 rather than an empty list.
        Sql("UPDATE EQUIPPROCEDURE SET EPC_SEND = NULL WHERE EQ_CODE = @p0", lab.Analyser)
        Dim failedLookup = Post("getLabProcedures", New With {.facilityId = lab.Hospital, .analyzerId = lab.AnalyserId, .sampleId = lab.Sample}, lab.User)
        Assert.Equal(500, Code(failedLookup))
    End Sub

End Class

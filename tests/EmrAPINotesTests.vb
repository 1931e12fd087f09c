''' <summary>EmrAPI: nurse notes, diet booking, progress notes and ICD diagnoses of an in-patient.</summary>
Partial Public Class EmrAPITests

    ''' <summary>
    ''' LongDate writes a date with slashes, a literal T, a 24-hour time with milliseconds, and the
    ''' UTC offset from zzz, such as +05:30. It uses the invariant culture so the output does not
    ''' depend on the machine's settings.
    ''' </summary>
    Private Shared Function LongDate(d As Date) As String
        Return d.ToString("yyyy/MM/dd'T'HH:mm:ss.fffzzz", Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub NurseNotesAddedComeBackLatestFirst()
        Dim w = MakeWorld()
        ' The two notes are posted in order, and the list below must return the second one first.
        For Each n In {"first note", "second note"}
            Ok(Emr("inpatient/nursenote_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .notesDate = LongDate(Now), .notes = n,
                                                         .planOfAction = "watch", .precautionAlert = True}, w.Nurse()))
        Next
        Dim answer = Emr("inpatient/nursenote_list", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1}, w.Nurse())
        Ok(answer)
        Assert.Equal({"second note", "first note"}, answer("data")("nurseNotes").Select(Function(n) n("notes").ToString()).ToArray())
        ' MAX over the admission's notes returns w.OU only if the saved rows carry that value.
        Assert.Equal(w.OU, CStr(Scalar("SELECT MAX(OU_CODE) FROM NURSENOTES WHERE IP_NO = @p0", w.IP1)))
        ' A notesDate that cannot be read as a date must fail with code 107.
        Assert.Equal(107, Code(Emr("inpatient/nursenote_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .notesDate = "yesterday", .notes = "x"}, w.Nurse())))
        ' A second world from MakeWorld is used for the cross-access checks that follow; its own
        ' nurse first adds a note on its own admission.
        Dim other = MakeWorld()
        Ok(Emr("inpatient/nursenote_add", New With {.hospitalCode = other.H, .ipNo = other.IP1, .patientId = other.P1, .notesDate = LongDate(Now), .notes = "their note"}, other.Nurse()))
        ' The other world's nurse asking for w's patient must fail with 107.
        Assert.Equal(107, Code(Emr("inpatient/nursenote_list", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1}, other.Nurse())))
        ' w's nurse asking for the other world's patient gets an empty list rather than an error.
        Assert.Empty(Emr("inpatient/nursenote_list", New With {.hospitalCode = w.H, .patientId = other.P1, .ipNo = other.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1}, w.Nurse())("data")("nurseNotes"))
    End Sub

    <Fact>
    Public Sub DietBookingIsSavedWithItsItemsAndThenReplaced()
        Dim w = MakeWorld()
        ' A new booking has an empty DietBookSlNo. Only the second item sets AddDietToday, and
        ' that alone must mark the booking DBC_TODAY = Y.
        Dim booking = New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .BookedDate = Now.ToString("dd/MM/yyyy"), .DietBookSlNo = "", .DietType = "SOFT",
                                .DietList = {New With {.DgCode = "DG1", .Qty = "1", .SupplyTimeCode = "BF"}, New With {.DgCode = "DG2", .Qty = "2", .SupplyTimeCode = "LU", .AddDietToday = True}}}
        Ok(Emr("inpatient/dietbooking_add", booking, w.Nurse()))
        Dim slNo = Scalar("SELECT DB_SLNO FROM DIETBOOKING WHERE IP_NO = @p0", w.IP1).ToString()
        ' Both items are saved as detail rows under the new serial number.
        Assert.Equal(2L, CLng(Scalar("SELECT COUNT(*) FROM DIETBOOKINGDETL WHERE DB_SLNO = @p0::int", slNo)))
        Assert.Equal("Y", CStr(Scalar("SELECT DBC_TODAY FROM DIETBOOKING WHERE DB_SLNO = @p0::int", slNo)))
        ' Posting again with the saved serial number and a single item replaces the whole item
        ' list, so only DG3 is left.
        Ok(Emr("inpatient/dietbooking_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .BookedDate = Now.ToString("dd/MM/yyyy"), .DietBookSlNo = slNo,
                                                       .DietList = {New With {.DgCode = "DG3", .Qty = "1"}}}, w.Nurse()))
        Assert.Equal("DG3", CStr(Scalar("SELECT STRING_AGG(DG_CODE, ',') FROM DIETBOOKINGDETL WHERE DB_SLNO = @p0::int", slNo)))
        ' A BookedDate that cannot be read as a date must fail with the message Invalid Entry
        ' Date.
        Assert.Equal("Invalid Entry Date", Emr("inpatient/dietbooking_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .BookedDate = "bad"}, w.Nurse())("errorinfo")("message").ToString())
    End Sub

    <Fact>
    Public Sub DietBookingLeavesTheDatesNotSentEmpty()
        Dim w = MakeWorld()
        Ok(Emr("inpatient/dietbooking_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .BookedDate = Now.ToString("dd/MM/yyyy"), .DietBookSlNo = "",
                                                       .DietList = {New With {.DgCode = "DG1", .Qty = "1"}}}, w.Nurse()))
        Dim slNo = Scalar("SELECT DB_SLNO FROM DIETBOOKING WHERE IP_NO = @p0", w.IP1).ToString()
        ' None of the three date columns may be filled when the request sends no such dates.
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM DIETBOOKING WHERE DB_SLNO = @p0::int AND (DBD_TODATE IS NOT NULL OR DBD_USEREDDATE IS NOT NULL OR DBD_NSEDDATE IS NOT NULL)", slNo)))
        ' A to-date is set directly in the database, then the booking is saved again without one.
        ' DBD_TODATE must be back to null afterwards.
        Sql("UPDATE DIETBOOKING SET DBD_TODATE = now() WHERE DB_SLNO = @p0::int", slNo)
        Ok(Emr("inpatient/dietbooking_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .BookedDate = Now.ToString("dd/MM/yyyy"), .DietBookSlNo = slNo,
                                                       .DietList = {New With {.DgCode = "DG2", .Qty = "1"}}}, w.Nurse()))
        Assert.True(IsDBNull(Scalar("SELECT DBD_TODATE FROM DIETBOOKING WHERE DB_SLNO = @p0::int", slNo)))
    End Sub

    ''' <summary>
    ''' ProgressNote builds a full ProgressNotes body with sleep, pain score 2 and care plan filled
    ''' in, and the other fields left empty.
    ''' </summary>
    Private Shared Function ProgressNote(w As World, notes As String) As Object
        Return New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .notes = notes, .notesDate = LongDate(Now), .pain = "", .sleep = "ok",
                         .motion = "", .urine = "", .drainage = "", .drainageVolume = "0", .posted = "", .desired = "", .dressing = "", .diet = "", .painScore = "2",
                         .nutrition = "", .carePlan = "rest", .notesType = "ProgressNotes", .preparedBy = ""}
    End Function

    <Fact>
    Public Sub ProgressNoteKeepsTheUserWhoAddedIt()
        Dim w = MakeWorld()
        ' The note is added with the nurse's token but listed with the doctor's. createdUser must
        ' still be the nurse's user code.
        Ok(Emr("inpatient/progressnote_add", ProgressNote(w, "seen"), w.Nurse()))
        Dim answer = Emr("inpatient/progressnote_list", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1, .noteType = "ProgressNotes"}, w.Doctor())
        Assert.Equal(w.NurseUser, answer("data")("progressNotes")(0)("createdUser")("userCode").ToString())
    End Sub

    <Fact>
    Public Sub ProgressNotesAddedComeBackWithTheirDoctor()
        Dim w = MakeWorld()
        Ok(Emr("inpatient/progressnote_add", ProgressNote(w, "day one"), w.Doctor()))
        Ok(Emr("inpatient/progressnote_add", ProgressNote(w, "day two"), w.Doctor()))
        Dim answer = Emr("inpatient/progressnote_list", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1, .noteType = "ProgressNotes"}, w.Doctor())
        Ok(answer)
        ' Notes come back newest first.
        Assert.Equal({"day two", "day one"}, answer("data")("progressNotes").Select(Function(n) n("notes").ToString()).ToArray())
        Assert.Equal("Dr One", answer("data")("progressNotes")(0)("doctorDetails")("doctorName").ToString())
        ' A list request with the token from w.Wrong() must answer 101.
        Assert.Equal(101, Code(Emr("inpatient/progressnote_list", New With {.hospitalCode = w.H, .ipNo = w.IP1}, w.Wrong())))
    End Sub

    <Fact>
    Public Sub ProgressNotesAndOtherDiagnosisKeepTheirApostrophes()
        Dim w = MakeWorld()
        ' An apostrophe in the note must come back unchanged in the list.
        Ok(Emr("inpatient/progressnote_add", ProgressNote(w, "patient's cast is dry"), w.Doctor()))
        Dim answer = Emr("inpatient/progressnote_list", New With {.hospitalCode = w.H, .patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1, .noteType = "ProgressNotes"}, w.Doctor())
        Assert.Equal("patient's cast is dry", answer("data")("progressNotes")(0)("notes").ToString())
        Dim c1 = Unique("A"), c2 = Unique("B")
        MakeIcd(c1, c2)
        ' The other-diagnosis text also contains an apostrophe, and it is checked directly in
        ' IPCONSULT.
        Ok(Emr("inpatient/diagnosis_add", New With {.doCode = w.D1, .hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .cvSlNo = "", .trSlNo = "", .visitDate = LongDate(Now),
                                                    .ipOtherDiagnosis = "it's healing", .icdDescriptionAddList = {New With {.code = c1, .version = "10", .type = "P", .level = "1",
                                                                                                                             .catCode = "", .removed = "false"}}}, w.Doctor()))
        Assert.Equal("it's healing", CStr(Scalar("SELECT IPC_OTHRDIAGNOSIS FROM IPCONSULT WHERE IP_NO = @p0", w.IP1)))
    End Sub

    Private Shared Sub MakeIcd(code1 As String, code2 As String)
        ' MakeIcd stores two version 10 codes whose descriptions both begin with code1 followed by
        ' typhoid. A name search on that prefix therefore finds both.
        Sql("INSERT INTO ICD (IC_CODE, ICC_VERSION, ICC_DESC) VALUES (@p0, '10', @p0 || ' typhoid fever'), (@p1, '10', @p0 || ' typhoid carrier')", code1, code2)
    End Sub

    <Fact>
    Public Sub IcdListFindsByNameAndMarksFavourites()
        Dim w = MakeWorld()
        Dim c1 = Unique("A"), c2 = Unique("B")
        MakeIcd(c1, c2)
        ' Only the second code is made a favourite of w.D1.
        Ok(Emr("inpatient/diagnosis_favourites_add_remove", New With {.doCode = w.D1, .code = c2, .version = "10", .favourite = True}, w.Doctor()))
        ' The name filter is code1 plus typhoid, the prefix shared by both descriptions. The
        ' result is then narrowed to these two codes because the list may hold others.
        Dim request = New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .listCount = 10, .pageIndex = 1, .sIcdNameFilter = c1 & " typhoid", .sIcdCodeFilter = "", .version = "10",
                                .favourites = "false", .opIP = "IP", .entryMode = ""}
        Dim answer = Emr("inpatient/icd_list", request, w.Doctor())
        Ok(answer)
        Dim found = answer("data")("icdDescriptionList").Where(Function(n) n("code").ToString() = c1 OrElse n("code").ToString() = c2).ToList()
        Assert.Equal(2, found.Count)
        ' The favourite flag must be Y on c2.
        Assert.Equal("Y", found.First(Function(n) n("code").ToString() = c2)("favourite").ToString())
        ' Removing the favourite must leave no ICDFAVOURITE rows at all for the doctor.
        Ok(Emr("inpatient/diagnosis_favourites_add_remove", New With {.doCode = w.D1, .code = c2, .version = "10", .favourite = False}, w.Doctor()))
        Assert.Equal(0L, CLng(Scalar("SELECT COUNT(*) FROM ICDFAVOURITE WHERE DO_CODE = @p0", w.D1)))
    End Sub

    ''' <summary>
    ''' AddDiagnosis sends each code as a principal diagnosis with level i + 1 in list order, so two
    ''' codes get levels 1 and 2. With no codes, the list sent is empty.
    ''' </summary>
    Private Shared Function AddDiagnosis(w As World, ip As String, pt As String, ParamArray codes As String()) As JToken
        Return Emr("inpatient/diagnosis_add", New With {.doCode = w.D1, .hospitalCode = w.H, .ipNo = ip, .patientId = pt, .cvSlNo = "", .trSlNo = "",
                                                        .visitDate = LongDate(Now), .ipOtherDiagnosis = "",
                                                        .icdDescriptionAddList = codes.Select(Function(c, i) New With {.code = c, .version = "10", .type = "P", .level = (i + 1).ToString(),
                                                                                                                         .catCode = "", .removed = "false"}).ToArray()}, w.Doctor())
    End Function

    <Fact>
    Public Sub DiagnosesAddedShowOnTheConsultationAndInThePreviousList()
        Dim w = MakeWorld()
        Dim c1 = Unique("A"), c2 = Unique("B")
        MakeIcd(c1, c2)
        ' c1 and c2 are added at levels 1 and 2.
        Ok(AddDiagnosis(w, w.IP1, w.P1, c1, c2))
        Dim request = New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D1, .hospitalCode = w.H, .cvSlNo = "", .trSlNo = "", .admitDate = LongDate(Now.AddDays(-2))}
        Dim answer = Emr("inpatient/diagnosis_list", request, w.Doctor())
        Ok(answer)
        ' The consultation list must return the codes in the order they were added.
        Assert.Equal({c1, c2}, answer("data")("diagnosisList").Select(Function(n) n("code").ToString()).ToArray())
        ' The previous list, asked under w.D2, must still return both diagnoses entered by w.D1.
        Dim previous = Emr("inpatient/previous_diagnosis_list", New With {.patientId = w.P1, .ipNo = w.IP1, .doCode = w.D2, .hospitalCode = w.H, .cvSlNo = "", .trSlNo = "",
                                                                           .admitDate = LongDate(Now.AddDays(-2))}, w.Doctor())
        Ok(previous)
        Assert.Equal(2, previous("data")("diagnosisList").Count())
        ' A diagnosis call with no codes must fail with 107.
        Assert.Equal(107, Code(AddDiagnosis(w, w.IP1, w.P1)))
    End Sub

    <Fact>
    Public Sub DiagnosisTakesOnePrincipalAndNoneOnADischargedPatient()
        Dim w = MakeWorld()
        Dim c1 = Unique("A"), c2 = Unique("B")
        MakeIcd(c1, c2)
        ' Both codes are principal at level 1, unlike AddDiagnosis, which gives them levels 1 and
        ' 2. This request must fail with 107.
        Dim twoPrincipals = Emr("inpatient/diagnosis_add", New With {.doCode = w.D1, .hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .cvSlNo = "", .trSlNo = "",
                                                                     .visitDate = LongDate(Now), .ipOtherDiagnosis = "",
                                                                     .icdDescriptionAddList = {New With {.code = c1, .version = "10", .type = "P", .level = "1", .catCode = "", .removed = "false"},
                                                                                               New With {.code = c2, .version = "10", .type = "P", .level = "1", .catCode = "", .removed = "false"}}}, w.Doctor())
        Assert.Equal(107, Code(twoPrincipals))
        ' IP2 is marked discharged, with status D and a discharge time, after which a diagnosis
        ' for it must be refused.
        Sql("UPDATE IPADMISSION SET IPC_STATUS = 'D', IPD_DISC = now() WHERE IP_NO = @p0", w.IP2)
        Assert.Equal("Patient Already Discharged", AddDiagnosis(w, w.IP2, w.P2, c1)("errorinfo")("message").ToString())
    End Sub

    <Fact>
    Public Sub ProgressNoteWithoutTheOptionalFieldsIsSaved()
        Dim w = MakeWorld()
        ' Only the core fields are sent, yet the note must still be saved. Its text lands in
        ' IRC_REMARKS of IPROUNDS.
        Ok(Emr("inpatient/progressnote_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .doCode = w.D1, .notes = "brief round",
                                                        .notesDate = LongDate(Now)}, w.Doctor()))
        Assert.Equal("brief round", CStr(Scalar("SELECT IRC_REMARKS FROM IPROUNDS WHERE IP_NO = @p0", w.IP1)))
    End Sub

    <Fact>
    Public Sub DietBookingIsSavedUnderTheTokensUserAndAMissingPatientIsAnInputError()
        Dim w = MakeWorld()
        ' The body names the doctor's user in UserCode, but the booking is sent with the nurse's
        ' token and must be stored under the nurse's user.
        Ok(Emr("inpatient/dietbooking_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = w.P1, .BookedDate = Now.ToString("dd/MM/yyyy"), .DietBookSlNo = "",
                                                       .UserCode = w.DocUser, .DietList = {New With {.DgCode = "DG1", .Qty = "1"}}}, w.Nurse()))
        Assert.Equal(w.NurseUser, CStr(Scalar("SELECT US_CODE FROM DIETBOOKING WHERE IP_NO = @p0", w.IP1)))
        ' An empty patientId must fail with 107.
        Assert.Equal(107, Code(Emr("inpatient/dietbooking_add", New With {.hospitalCode = w.H, .ipNo = w.IP1, .patientId = "", .BookedDate = Now.ToString("dd/MM/yyyy")}, w.Nurse())))
    End Sub
End Class

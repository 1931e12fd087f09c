' The tests of the classes share the hospital settings (AppointmentMode) with other services'
' tests, so the assembly's tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The rows a MediwareAPI test needs, and its calls (JSON to MediwareAPI.asmx/Method, answer in d).
''' </summary>
Public Class MediwareSite
    ''' <summary>
    ''' Codes of the rows the constructor inserts, which the tests pass as call arguments and use in
    ''' their SQL. Token is writable, so a test can change it after the rows exist;
    ''' AWrongAuthorisationIdIsRefused does this to send a token no app row holds.
    ''' </summary>
    Public Token, User, Hospital, TokenDoctor, TimeDoctor, Morning, Evening, Patient, Mobile, Speciality As String

    ''' <summary>
    ''' An app token and a user of that app (the user name starts "MW", the module it books from);
    ''' a hospital with portal settings (fees 100, 300, 50; booking from today; registration
    ''' allowed); a doctor with a morning and an evening session (20 tokens, 10 for the internet)
    ''' and a doctor with a schedule every day 09:00-10:00 in slots of 15 minutes, of two
    ''' specialities; a patient (salutation MR) whose registration runs to 2099.
    ''' </summary>
    Public Sub New()
        ' Each code is built by Unique from a prefix. The two doctors come from separate
        ' Unique("D") calls, and the tests tell them apart only by these fields.
        Token = Unique("T") : User = Unique("MW") : Hospital = Unique("H") : TokenDoctor = Unique("D") : TimeDoctor = Unique("D")
        ' Patient and Mobile keep only the first ten characters of what Unique returns. Substring
        ' throws if Unique returns fewer than ten.
        Morning = Unique("S") : Evening = Unique("S") : Patient = Unique("").Substring(0, 10) : Mobile = Unique("9").Substring(0, 10) : Speciality = Unique("SP")
        ' The app code is the link between the APPTOKEN row, which holds Token as the
        ' authorisation ID, and the USERTOKEN row, which holds User. Call sends both, so the web
        ' methods can match the user to the token's app.
        Dim app = Unique("A")
        ' Values are given by position, so they follow the table's column order: app code, then
        ' token.
        Sql("INSERT INTO APPTOKEN VALUES (@p0, @p1)", app, Token)
        Sql("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN) VALUES (@p0, @p1)", app, User)
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_ALIAS, MHC_ADDRESS1, MHC_ADDRESS2, MHC_PHONE) VALUES (@p0, 'City Hospital', 'CITY', '1 Main St', 'Town', '555')", Hospital)
        ' PSN_REGFEE, PSN_CONFEE and PSN_ADVFEE (100, 300, 50) are what GetAppParameters reports
        ' and what GetAppAvailabilityWithFee charges. PSC_ALLOWREGISTRATION 'Y' is reported as
        ' True. PSC_DEFSACODE names the MR salutation inserted further down.
        Sql("INSERT INTO PORTALSETTINGS (MH_CODE, PSC_DEFPORTALUSCODE, PSC_OPCNTRCODE, PSC_REGCODE, PSN_REGFEE, PSC_CONCODE, PSN_CONFEE, PSC_ADVCODE, PSN_ADVFEE, " &
            "PSN_APPGRACEDAY, PSC_ALLOWREGISTRATION, PSC_DEFSACODE) VALUES (@p0, 'PORTAL', @p0, 'REG', 100, 'CON', 300, 'ADV', 50, 0, 'Y', 'MR')", Hospital)
        ' Inserted by position, with the hospital code in both the first and the last column.
        Sql("INSERT INTO OPCOUNTER VALUES (@p0, 'OP', 'BL1', @p0)", Hospital)
        ' Two specialities: Speciality and Speciality followed by "N" (|| is PostgreSQL
        ' concatenation). GetSpecialityDetailsListsTheSpecialities looks for both codes.
        Sql("INSERT INTO SPECIALITY (SP_CODE, SPC_DESC, SPC_ALIAS) VALUES (@p0, 'Cardiology', 'CAR'), (@p0 || 'N', 'Neurology', 'NEU')", Speciality)
        ' TokenDoctor gets the first speciality (Cardiology) and TimeDoctor the second. The name
        ' 'Asha ' plus the code is what the confirmation mail shows after "Dr.".
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, DOC_ALIAS, SP_CODE) VALUES (@p0, 'Asha ' || @p0, 'AR', @p2), (@p1, 'Ben ' || @p1, 'BC', @p2 || 'N')", TokenDoctor,
            TimeDoctor, Speciality)
        ' The descriptions "Morning" and "Evening" come back as SessionName in token-mode
        ' availability and as Session in the cancelled list.
        Sql("INSERT INTO CONSULTSESSION VALUES (@p0, 'Morning', '09:00', '12:00', 'MOR'), (@p1, 'Evening', '16:00', '19:00', 'EVE')", Morning, Evening)
        ' Only TokenDoctor gets sessions. Each has 20 tokens in total (SSN_TOTAL), and 10 of them
        ' (SSN_INETTOKEN) are what availability reports before any booking or block. For example,
        ' a block of tokens 1 to 15 brings Morning down to 5.
        Sql("INSERT INTO DOCTORSESSION (DO_CODE, MH_CODE, CS_CODE, SSN_TOTAL, SSN_INETTOKEN) VALUES (@p0, @p1, @p2, 20, 10), (@p0, @p1, @p3, 20, 10)", TokenDoctor,
            Hospital, Morning, Evening)
        ' generate_series(0, 6) makes one schedule row for each value d from 0 to 6, with codes
        ' TimeDoctor followed by d, so the doctor has a schedule on every weekday tomorrow can
        ' fall on. 09:00 to 10:00 in 15-minute steps gives the five slots 09:00, 09:15, 09:30,
        ' 09:45 and 10:00.
        Sql("INSERT INTO DOCTORSCHEDULE SELECT @p0 || d, @p0, @p1, d, '09:00', '10:00', NULL, NULL, 15 FROM generate_series(0, 6) d", TimeDoctor, Hospital)
        ' Every site uses the same code MR. ON CONFLICT DO NOTHING lets the second and later sites
        ' skip the insert instead of failing on an existing row.
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS) VALUES ('MR', 'Mister', 'Mr.') ON CONFLICT DO NOTHING")
        ' A renewal date in 2099 keeps the registration current, so GetAppAvailabilityWithFee and
        ' the payment methods charge this patient no registration fee.
        ' UpdateAppointmentWithFeeWritesTheRenewalFeeOfARegisteredPatient moves the date into the
        ' past to get one.
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTD_DOB, PTC_MOBILE, PTC_SEX, SA_CODE, PTC_EMAIL, MH_CODE, PTD_RENEWDATE) VALUES " &
            "(@p0, 'JOHN DOE', '1990-05-04', @p1, 'M', 'MR', 'john@example.org', @p2, '2099-01-01')", Patient, Mobile, Hospital)
    End Sub

    ''' <summary>The web method's parameters, as name, value, name, value ...</summary>
    Public Shared Function Args(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        ' Names are keys and the values are kept as given, so Call can send strings, numbers or
        ' Nothing.
        Dim d As New Dictionary(Of String, Object)
        ' The loop runs up to Length - 2 in steps of two, so a trailing name without a value is
        ' dropped. With no pairs the range is 0 To -2 and the dictionary stays empty.
        For i = 0 To pairs.Length - 2 Step 2
            ' The indexer overwrites, so if a name is given twice the later value wins.
            d(CStr(pairs(i))) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>Calls the web method with the app's token (under the method's name for it) and user.</summary>
    Public Function [Call](method As String, Optional fields As Dictionary(Of String, Object) = Nothing, Optional authName As String = "AuthorisationID") As JToken
        ' The web methods disagree on how the token parameter is spelled. Some tests pass
        ' "AuthorizationID", while the default "AuthorisationID" serves the booking methods.
        Dim body As New Dictionary(Of String, Object) From {{authName, Token}, {"UserName", User}}
        If fields IsNot Nothing Then
            For Each f In fields
                ' Fields are written after the token and user, so a field with the same name as
                ' either replaces it.
                body(f.Key) = f.Value
            Next
        End If
        ' ASP.NET script services wrap a JSON result in a property named d. Reading it here lets
        ' each test index the answer's own fields directly.
        Return Json("POST", "/MediwareAPI.asmx/" & method, body)("d")
    End Function

    ''' <summary>
    ''' The invariant culture keeps the "/" separators and digits the same under any current
    ''' culture. The result is a zero-padded day first, then the month, then four-digit year, which
    ''' is the form the tests send and compare.
    ''' </summary>
    Public Shared Function Dmy(d As Date) As String
        Return d.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared ReadOnly Property Tomorrow As String
        Get
            ' Recomputed from Date.Today on every read, so each call gets the day after the
            ' current date.
            Return Dmy(Date.Today.AddDays(1))
        End Get
    End Property
End Class

''' <summary>
''' MediwareAPI (MediwareAPI.asmx): hospitals, specialities, doctors and salutations; availability
''' in time and token mode; the booking path (blocked, confirmed with payment, cancelled).
''' </summary>
Public Class MediwareAPITests

    <Fact>
    Public Sub AWrongAuthorisationIdIsRefused()
        ' The site's rows, including a valid hospital and patient, exist; only the token sent is
        ' wrong. The failure is therefore down to the token check alone.
        Dim s As New MediwareSite
        s.Token = "wrong"
        Assert.Equal("Invalid Authorisation ID.", s.Call("GetHospitalDetails", Nothing, "AuthorizationID")("ReturnMessage").ToString())
        Assert.Equal("Invalid Authorisation ID.", s.Call("GetAppParameters", MediwareSite.Args("HospitalCode", s.Hospital), "AuthorizationID")("ReturnMessage").ToString())
        ' The third call keeps the default "AuthorisationID" spelling, so the refusal is checked
        ' under both spellings the methods use.
        Assert.Equal("Invalid Authorisation ID.", s.Call("CreatePackageBooking", MediwareSite.Args("BookingDate", "", "HospitalCode", s.Hospital, "PatientID", s.Patient,
            "PortalUserCode", "", "PortalUserMemberSlno", "", "PackageCode", "P", "IsNewUser", "N"))("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetAppParametersGivesThePortalsFeesAndTheDaysAhead()
        Dim s As New MediwareSite
        ' The 30 days added here become AdvanceBookingDays. The other four values in the joined
        ' string come from the portal settings the constructor wrote.
        Sql("UPDATE MULTIHOSPITAL SET MHN_MAXFUTUREAPPOINTDAYS = 30 WHERE MH_CODE = @p0", s.Hospital)
        Dim p = s.Call("GetAppParameters", MediwareSite.Args("HospitalCode", s.Hospital), "AuthorizationID")
        Assert.True(p("Success").Value(Of Boolean), p.ToString())
        ' String.Join uses each JToken's ToString, so the boolean shows as "True" and the fees as
        ' plain integers.
        Assert.Equal("30|True|100|300|50", String.Join("|", p("AdvanceBookingDays"), p("NewPatientRegistrationEnabled"), p("NewRegistrationFees"), p("ConsultationFees"), p("AdvanceBookingFees")))
    End Sub

    <Fact>
    Public Sub TheWebMethodsAnswerSoapToo()
        Dim s As New MediwareSite
        ' SoapText is given the method and its parameters as name, value pairs. The same method's
        ' result, checked here by its XML element text, shows it answers over SOAP as well as
        ' JSON.
        Dim answer = SoapText("/MediwareAPI.asmx", "GetSalutationDetails", "AuthorizationID", s.Token, "UserName", s.User)
        Assert.Contains("<Success>true</Success>", answer)
        Assert.Contains("<SalutationCode>MR</SalutationCode>", answer)
    End Sub

    <Fact>
    Public Sub GetHospitalDetailsListsTheActiveHospitalsWithTheirAddress()
        Dim s As New MediwareSite
        Dim other = Unique("H")
        ' MHC_ACTIVE 'N' marks this hospital closed; the last assertion expects it to be left out.
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_ALIAS, MHC_ACTIVE) VALUES (@p0, 'Closed', 'CL', 'N')", other)
        Dim d = s.Call("GetHospitalDetails", Nothing, "AuthorizationID")
        Assert.True(d("Success").Value(Of Boolean))
        ' Other tests may have left their own hospitals in the database, so the site's hospital is
        ' found by its code. First throws if it is missing.
        Dim mine = d("HospitalInfoList").Children().First(Function(h) h("HospitalCode").ToString() = s.Hospital)
        ' The address is the two address columns joined by a comma with no space.
        Assert.Equal("1 Main St,Town", mine("HospitalAddress").ToString())
        Assert.Equal("555", mine("HospitalPhone").ToString())
        Assert.DoesNotContain(d("HospitalInfoList"), Function(h) h("HospitalCode").ToString() = other)
    End Sub

    <Fact>
    Public Sub GetSpecialityDetailsListsTheSpecialities()
        Dim s As New MediwareSite
        Dim d = s.Call("GetSpecialityDetails", MediwareSite.Args("HospitalCode", s.Hospital), "AuthorizationID")
        ' Contains is used rather than Equal because specialities from other sites may be listed
        ' too.
        Dim codes = d("SpecialityInfoList").Select(Function(x) x("SpecialityCode").ToString()).ToList()
        Assert.Contains(s.Speciality, codes)
        Assert.Contains(s.Speciality & "N", codes)
    End Sub

    <Fact>
    Public Sub GetDoctorDetailsListsTheHospitalsDoctorsOfTheSpeciality()
        Dim s As New MediwareSite
        Dim all = s.Call("GetDoctorDetails", MediwareSite.Args("HospitalCode", s.Hospital, "DoctorCode", "", "SpecialtyCode", ""), "AuthorizationID")
        ' Empty DoctorCode and SpecialtyCode select no filter, so both doctors of the hospital
        ' come back. Assert.Equal on arrays also fixes their order.
        Assert.Equal({s.TokenDoctor, s.TimeDoctor}, all("DoctorInfoList").Select(Function(x) x("DoctorCode").ToString()).ToArray())
        Dim one = s.Call("GetDoctorDetails", MediwareSite.Args("HospitalCode", s.Hospital, "DoctorCode", "", "SpecialtyCode", s.Speciality), "AuthorizationID")
        ' Filtering by the first speciality code leaves only TokenDoctor. Single fails if a second
        ' doctor matches.
        Assert.Equal("Cardiology", one("DoctorInfoList").Single()("SpecialityName").ToString())
    End Sub

    <Fact>
    Public Sub GetSalutationDetailsLeavesOutInactiveOnes()
        Dim s As New MediwareSite
        Dim inactive = Unique("SA")
        ' SAC_ACTIVE 'N' makes this salutation inactive, which is what the last assertion expects
        ' to be left out.
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS, SAC_ACTIVE) VALUES (@p0, 'Old', 'O.', 'N')", inactive)
        Dim d = s.Call("GetSalutationDetails", Nothing, "AuthorizationID")
        ' SalutationShortCode comes from the SAC_ALIAS "Mr." the constructor wrote.
        Assert.Contains(d("SalutationInfoList"), Function(x) x("SalutationCode").ToString() = "MR" AndAlso x("SalutationShortCode").ToString() = "Mr.")
        Assert.DoesNotContain(d("SalutationInfoList"), Function(x) x("SalutationCode").ToString() = inactive)
    End Sub

    <Fact>
    Public Sub GetAppAvailabilityInTimeModeGivesTheFreeSlots()
        Dim s As New MediwareSite
        ' The mode value is written with this spelling. In this mode availability comes from
        ' DOCTORSCHEDULE, which only TimeDoctor has.
        Setting("AppointmentMode", "AppontmentByTime")
        ' No SessionCode is sent; time mode reads the doctor's schedule for the day.
        Dim d = s.Call("GetAppAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TimeDoctor))
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        ' All slots arrive as one comma-joined string in a single TokenList item. The five slots
        ' from 09:00 to 10:00 include the end time.
        Assert.Equal("09:00 AM,09:15 AM,09:30 AM,09:45 AM,10:00 AM", d("TokenList").Single()("TimeSlots").ToString())
        ' When tomorrow is open, the date asked for is echoed back unchanged.
        Assert.Equal(MediwareSite.Tomorrow, d("BookingDate").ToString())
    End Sub

    <Fact>
    Public Sub TimeSlotsTakenByABookingOrABlockAreLeftOut()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "AppontmentByTime")
        Dim day = Date.Today.AddDays(1)
        ' Adding a PostgreSQL time to a date gives a timestamp on that day. The booking takes
        ' 09:15 (not cancelled) and the 'P' block takes 09:45, so two of the five slots drop out
        ' and three remain.
        Sql("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_DOCTORCODE, APBK_LOCALHOSPITALCODE, APBK_APPFROM, APBK_APPTO, APBK_APPCANCEL) VALUES (@p0, @p1, @p2, @p0 + time '09:15', @p0 + time '09:15', 'N')",
            day, s.TimeDoctor, s.Hospital)
        Sql("INSERT INTO APPBLOCK (MH_CODE, AB_DOCTORCODE, AB_DATE, AB_APPFROM, AB_APPTO, APC_BLOCKTYPE) VALUES (@p2, @p1, @p0, @p0 + time '09:45', @p0 + time '09:45', 'P')",
            day, s.TimeDoctor, s.Hospital)
        Dim d = s.Call("GetAppAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TimeDoctor))
        Assert.Equal("09:00 AM,09:30 AM,10:00 AM", d("TokenList").Single()("TimeSlots").ToString())
    End Sub

    <Fact>
    Public Sub AHolidayGivesTheNextDayAndLeaveEndsTheScan()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "AppontmentByTime")
        ' HOLIDAY is filled by position: hospital, date, description.
        Sql("INSERT INTO HOLIDAY VALUES (@p0, @p1, 'Festival')", s.Hospital, Date.Today.AddDays(1))
        Dim d = s.Call("GetAppAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TimeDoctor))
        Assert.True(d("Success").Value(Of Boolean))
        ' The holiday closes tomorrow, so the answer moves to the next day instead of failing.
        Assert.Equal(MediwareSite.Dmy(Date.Today.AddDays(2)), d("BookingDate").ToString())
        ' Leave on that next day stops the scan with a failure rather than moving on another day.
        Sql("INSERT INTO DOCTORLEAVE (DO_CODE, MH_CODE, DLD_DATE) VALUES (@p0, @p1, @p2)", s.TimeDoctor, s.Hospital, Date.Today.AddDays(2))
        d = s.Call("GetAppAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TimeDoctor))
        Assert.False(d("Success").Value(Of Boolean))
        Assert.Equal("Doctor on leave.", d("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub GetAppAvailabilityInTokenModeCountsTheInternetTokensLeft()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        ' This blocks tokens 1 to 15 of Morning tomorrow. Of the 20 tokens, 16 to 20 are left, and
        ' the test expects 5 for Morning, while Evening keeps its internet count of 10.
        Sql("INSERT INTO APPBLOCK (MH_CODE, AB_DOCTORCODE, AB_SESSIONCODE, AB_DATE, APN_FROMTOKEN, APN_TOTOKEN) VALUES (@p0, @p1, @p2, @p3, 1, 15)",
            s.Hospital, s.TokenDoctor, s.Morning, Date.Today.AddDays(1))
        Dim d = s.Call("GetAppAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor))
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        Assert.Equal({"Morning:5", "Evening:10"}, d("TokenList").Select(Function(t) t("SessionName").ToString() & ":" & t("NoOfTokens").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub TheInternetQuotaIsCountedPerModule()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        ' This lowers Evening's internet quota to 2. The two bookings below would use it up if
        ' they counted against it.
        Sql("UPDATE DOCTORSESSION SET SSN_INETTOKEN = 2 WHERE CS_CODE = @p0", s.Evening)
        ' Tokens 1 and 2 are booked from module 'DM', which is not the 'MW' module of the site's
        ' user. Evening still showing 2 shows that bookings from another module don't reduce this
        ' quota.
        Sql("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_DOCTORCODE, APBK_SESSIONCODE, APBK_APPTOKEN, APBK_LOCALHOSPITALCODE, APBK_APPCANCEL, APBK_APPFROMMODULE) " &
            "SELECT @p0, @p1, @p2, t, @p3, 'N', 'DM' FROM generate_series(1, 2) t", Date.Today.AddDays(1), s.TokenDoctor, s.Evening, s.Hospital)
        Dim d = s.Call("GetAppAvailability", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor))
        Assert.Equal({"Morning:10", "Evening:2"}, d("TokenList").Select(Function(t) t("SessionName").ToString() & ":" & t("NoOfTokens").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub TokenBookingsSkipTheBlockedTokens()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        ' The blocks are given out of order, as 7 to 8 and then 1 to 5. The first free token is 6;
        ' after it is taken, 7 and 8 are skipped and the next token is 9.
        Sql("INSERT INTO APPBLOCK (MH_CODE, AB_DOCTORCODE, AB_SESSIONCODE, AB_DATE, APN_FROMTOKEN, APN_TOTOKEN) VALUES (@p0, @p1, @p2, @p3, 7, 8), (@p0, @p1, @p2, @p3, 1, 5)",
            s.Hospital, s.TokenDoctor, s.Morning, Date.Today.AddDays(1))
        ' Only the method differs between the two bookings. Empty Token and SlotTime leave the
        ' choice of token to the service.
        Dim book = Function(method As String) s.Call(method, MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor,
            "SessionCode", s.Morning, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno", ""))("TokenNumber").ToString()
        ' An array literal is evaluated left to right, so the blocked booking takes 6 before
        ' CreateAppointment is given 9.
        Assert.Equal({"6", "9"}, {book("CreateBlockedAppointment"), book("CreateAppointment")})
    End Sub

    <Fact>
    Public Sub GetAppAvailabilityWithFeeScansToTheNextDayAndPricesANewPatient()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        Sql("INSERT INTO HOLIDAY VALUES (@p0, @p1, 'Festival')", s.Hospital, Date.Today.AddDays(1))
        ' The holiday tomorrow moves the day ahead by one. An empty PatientID is priced as a new
        ' patient, so the registration fee of 100 is added to 300 and 50.
        Dim d = s.Call("GetAppAvailabilityWithFee", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "PatientID", "", "DoctorCode",
            s.TokenDoctor))
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        Assert.Equal(MediwareSite.Dmy(Date.Today.AddDays(2)), d("BookingDate").ToString())
        Dim fee = d("Fees").Single()
        Assert.Equal({100D, 300D, 50D}, {fee("RegistrationFee").Value(Of Decimal), fee("ConsultationFee").Value(Of Decimal), fee("BookingFee").Value(Of Decimal)})
        ' The site's patient, whose registration runs to 2099, is charged no registration fee.
        Dim registered = s.Call("GetAppAvailabilityWithFee", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "PatientID", s.Patient,
            "DoctorCode", s.TokenDoctor))
        Assert.Equal(0D, registered("Fees").Single()("RegistrationFee").Value(Of Decimal))
    End Sub

    <Fact>
    Public Sub CreateAppointmentBooksTheSlotOfARegisteredPatient()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "AppontmentByTime")
        ' This is time mode: the slot sent decides the booking's time. The stored APBK_APPFROM is
        ' read back through AppointmentSerialNumber, which is the booking's APBK_SLNO.
        Dim d = s.Call("CreateAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TimeDoctor, "SessionCode",
            "", "PatientID", s.Patient, "SlotTime", "09:30 AM", "Token", "3", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno", ""))
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        Assert.Equal("JOHN DOE", d("PatientName").ToString())
        Assert.Equal("09:30", CStr(Scalar("SELECT to_char(APBK_APPFROM, 'HH24:MI') FROM APPBOOKING WHERE APBK_SLNO = @p0", CInt(d("AppointmentSerialNumber")))))
        ' This patient number is not one the site inserted, so the booking is refused by its
        ' patient check.
        Dim unknown = s.Call("CreateAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TimeDoctor,
            "SessionCode", "", "PatientID", "0000000000", "SlotTime", "09:30 AM", "Token", "3", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno", ""))
        Assert.Equal("Invalid Patient ID.", unknown("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub CreateAppointmentRefusesATimeAlreadyBooked()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "AppontmentByTime")
        ' A fresh site has a fresh TimeDoctor, so the only bookings for this doctor are the ones
        ' made here.
        Dim book = Function(slot As String) s.Call("CreateAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode",
            s.TimeDoctor, "SessionCode", "", "PatientID", s.Patient, "SlotTime", slot, "Token", "3", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno", ""))("ReturnMessage").ToString()
        Assert.Equal("Appointment created successfully.", book("09:30 AM"))
        ' A second booking of the same slot gets the generic error message, not a specific one.
        Assert.Equal("Error in creating new appointment.", book("09:30 AM"))
        Assert.Equal("Appointment created successfully.", book("09:45 AM"))
        ' Two rows, not three, show that the refused call wrote nothing.
        Assert.Equal(2L, Scalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_DOCTORCODE = @p0", s.TimeDoctor))
    End Sub

    <Fact>
    Public Sub ABookingIsBlockedConfirmedWithPaymentCancelledAndListed()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        Dim blocked = s.Call("CreateBlockedAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor,
            "SessionCode", s.Morning, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno", ""))
        ' A blocked booking holds its token before payment and is stored with APBK_APPCANCEL 'Y'.
        Assert.Equal("Appointment Blocked successfully.", blocked("ReturnMessage").ToString())
        Dim slno = blocked("AppointmentSerialNumber").ToString()
        Assert.Equal("Y", CStr(Scalar("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO = @p0", CInt(slno))))
        Dim pay = MediwareSite.Args("BookingSlno", slno, "HospitalCode", s.Hospital, "Amount", "350", "TransactionID", "TX1", "ResponseString", "ok", "Status", "SUCCESS")
        ' Status "SUCCESS" confirms the booking. APBK_APPCANCEL turns to 'N', and RP_SLNO links
        ' the booking to the receipt it wrote.
        Assert.Equal("Appointment created successfully.", s.Call("UpdateAppointment", pay)("ReturnMessage").ToString())
        Assert.Equal("N", CStr(Scalar("SELECT APBK_APPCANCEL FROM APPBOOKING WHERE APBK_SLNO = @p0 AND RP_SLNO IS NOT NULL", CInt(slno))))
        ' Sending the same payment again is refused, so a repeated callback can't write a second
        ' receipt.
        Assert.Equal("This Appointment is already confirmed.", s.Call("UpdateAppointment", pay)("ReturnMessage").ToString())
        Assert.Equal("Appointment Cancelled successfully.", s.Call("CancelAppointment", MediwareSite.Args("BookingSlno", slno, "HospitalCode",
            s.Hospital))("ReturnMessage").ToString())
        ' A second cancel is answered with its own message.
        Assert.Equal("Appointment Already Cancelled", s.Call("CancelAppointment", MediwareSite.Args("BookingSlno", slno, "HospitalCode", s.Hospital))("ReturnMessage").ToString())
        ' The range runs from today to tomorrow and takes in the booked day; the parameter is
        ' spelled "Todate". The remark names the API user who cancelled it.
        Dim list = s.Call("GetCancelledAppointments", MediwareSite.Args("DoctorID", s.TokenDoctor, "FromDate", MediwareSite.Dmy(Date.Today), "Todate",
            MediwareSite.Tomorrow, "HospitalCode", s.Hospital), "AuthorizationID")
        Dim row = list("CancelAppInfoList").Single()
        Assert.Equal(slno, row("BookingSlno").ToString())
        Assert.Equal("Cancelled by API User- " & s.User, row("CancelRemarks").ToString())
        Assert.Equal("Morning", row("Session").ToString())
    End Sub

    <Fact>
    Public Sub CancelledAppointmentsNeedAnOrderedRange()
        Dim s As New MediwareSite
        ' FromDate is the later of the two dates here, which the method refuses before looking for
        ' any rows.
        Dim d = s.Call("GetCancelledAppointments", MediwareSite.Args("DoctorID", s.TokenDoctor, "FromDate", MediwareSite.Tomorrow, "Todate", MediwareSite.Dmy(Date.Today),
            "HospitalCode", s.Hospital), "AuthorizationID")
        Assert.Equal("To date must be greater than From date.", d("ReturnMessage").ToString())
    End Sub

    <Fact>
    Public Sub AFailedPaymentLeavesTheBookingBlocked()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        ' The New variant also takes a mobile and an email. The stored email comes back in lower
        ' case, as the check after it expects.
        Dim blocked = s.Call("CreateBlockedAppointmentNew", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode",
            s.TokenDoctor, "SessionCode", s.Evening, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno",
            "", "PatientMobile", "9111111111", "PatientEmail", "NEW@EXAMPLE.ORG"))
        Dim slno = CInt(blocked("AppointmentSerialNumber"))
        Assert.Equal("9111111111 new@example.org", CStr(Scalar("SELECT APBK_PTMOBILE || ' ' || APBK_PTEMAIL FROM APPBOOKING WHERE APBK_SLNO = @p0", slno)))
        ' Status "F" reports the payment as failed. The answer is an error, and the booking stays
        ' cancelled with the remark "Payment failed".
        Dim d = s.Call("UpdateAppointmentNew", MediwareSite.Args("BookingSlno", slno.ToString(), "HospitalCode", s.Hospital, "Amount", "350", "TransactionID", "TX2",
            "ResponseString", "declined", "Status", "F", "PatientMobile", "", "PatientEmail", ""))
        Assert.Equal("Error on Creating Appointment.", d("ReturnMessage").ToString())
        Assert.Equal("Y Payment failed", CStr(Scalar("SELECT APBK_APPCANCEL || ' ' || APBK_APPCANCELREMARK FROM APPBOOKING WHERE APBK_SLNO = @p0", slno)))
    End Sub

    <Fact>
    Public Sub UpdateAppointmentWithFeeChecksTheAmountAndWritesEachFee()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        Dim slno = s.Call("CreateBlockedAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor,
            "SessionCode", s.Morning, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno",
            ""))("AppointmentSerialNumber").ToString()
        ' The fees sent add up to 0 + 50 + 300 = 350, so only a collected amount of 350 matches.
        Dim pay = Function(amount As String) s.Call("UpdateAppointmentWithFee", MediwareSite.Args("BookingSlno", slno, "HospitalCode", s.Hospital, "RegistrationFee", "0",
            "BookingFee", "50", "ConsultationFee", "300", "CollectedAmount", amount, "TransactionID", "TX3", "ResponseString", "ok", "Status", "S", "PatientMobile", "",
            "PatientEmail", ""))
        ' 400 is not the 350 the fees add up to, so the payment is refused.
        Assert.Equal("Collected amount is not matching with fee details.", pay("400")("ReturnMessage").ToString())
        Assert.True(pay("350")("Success").Value(Of Boolean))
        ' Each nonzero fee gets a receipt line, ordered by RPC_CNT: the booking fee as AD and the
        ' consultation as CN. The zero registration fee writes none.
        Assert.Equal("AD:50.00 CN:300.00", CStr(Scalar("SELECT string_agg(D.RPC_CODE || ':' || D.RPN_NETAMT, ' ' ORDER BY D.RPC_CNT) FROM RECEIPTDETL D JOIN APPBOOKING A ON A.RP_SLNO = D.RP_SLNO WHERE A.APBK_SLNO = @p0", CInt(slno))))
    End Sub

    ''' <summary>The slip of src/html/AppointmentConfirmMail.html goes to the portal user the booking was blocked for.</summary>
    <Fact>
    Public Sub UpdateAppointmentWithFeeMailsTheSlipToThePortalUser()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        ' The address is in lower case so it can be compared with the recipient MailsTo searches
        ' for.
        Dim email = Unique("u").ToLower() & "@example.com"
        ' RETURNING gives the new portal user's serial number, which the booking below sends as
        ' PortalUserCode. Linking the portal user to this patient and this address is what lets
        ' the mail reach it.
        Dim pun = Scalar("INSERT INTO PORTALUSER (PUC_NAME, PUC_EMAIL, PT_NO, PUN_ACTIVE) VALUES ('John Doe', @p0, @p1, 1) RETURNING PUN_SLNO", email, s.Patient).ToString()
        Dim blocked = s.Call("CreateBlockedAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor,
            "SessionCode", s.Morning, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", pun, "PortalUserMemberSlno", ""))
        ' The mail is only expected after the payment is accepted, so the confirmation call must
        ' succeed first.
        Assert.True(s.Call("UpdateAppointmentWithFee", MediwareSite.Args("BookingSlno", blocked("AppointmentSerialNumber").ToString(), "HospitalCode", s.Hospital,
            "RegistrationFee", "0", "BookingFee", "50", "ConsultationFee", "300", "CollectedAmount", "350", "TransactionID", "TX4", "ResponseString", "ok", "Status", "S",
            "PatientMobile", "", "PatientEmail", ""))("Success").Value(Of Boolean))
        ' Single requires exactly one mail to this address, so a duplicate send fails the test.
        Dim mail = MailsTo(email).Single()
        Assert.Contains("Subject: Appointment Confirmation", mail)
        Assert.Contains("Dear JOHN DOE,", mail)
        Assert.Contains("<td>Doctor</td><td>Dr. Asha " & s.TokenDoctor & "</td>", mail)
        Assert.Contains("<td>Speciality</td><td>Cardiology</td>", mail)
        Assert.Contains("<td>Date</td><td>" & MediwareSite.Tomorrow & "</td>", mail)
        ' The mail shows the token given by the blocked booking.
        Assert.Contains("<td>Token</td><td>" & blocked("TokenNumber").ToString() & "</td>", mail)
    End Sub

    <Fact>
    Public Sub UpdateAppointmentChargesARegisteredPatientNoRegistrationAndNetsTheConsultation()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        Dim slno = s.Call("CreateBlockedAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor,
            "SessionCode", s.Morning, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno",
            ""))("AppointmentSerialNumber").ToString()
        ' The old method takes only a total Amount of 350, not separate fees.
        Dim pay = MediwareSite.Args("BookingSlno", slno, "HospitalCode", s.Hospital, "Amount", "350", "TransactionID", "TX5", "ResponseString", "ok", "Status", "SUCCESS")
        Assert.Equal("Appointment created successfully.", s.Call("UpdateAppointment", pay)("ReturnMessage").ToString())
        ' The gross amount 350.00 is split into AD 50.00 and CN 300.00. There is no RG line,
        ' because the patient's registration runs to 2099.
        Assert.Equal("350.00 AD:50.00 CN:300.00", CStr(Scalar("SELECT R.RPN_GROAMT || ' ' || (SELECT string_agg(D.RPC_CODE || ':' || D.RPN_NETAMT, ' ' ORDER BY D.RPC_CNT) " &
            "FROM RECEIPTDETL D WHERE D.RP_SLNO = R.RP_SLNO) FROM RECEIPTMAST R JOIN APPBOOKING A ON R.RP_SLNO = A.RP_SLNO WHERE A.APBK_SLNO = @p0", CInt(slno))))
    End Sub

    <Fact>
    Public Sub UpdateAppointmentWithFeeWritesTheRenewalFeeOfARegisteredPatient()
        Dim s As New MediwareSite
        Setting("AppointmentMode", "Token")
        ' A renewal date in the past makes the registered patient owe the registration fee again.
        Sql("UPDATE PATIENT SET PTD_RENEWDATE = '2000-01-01' WHERE PT_NO = @p0", s.Patient)
        Dim slno = s.Call("CreateBlockedAppointment", MediwareSite.Args("BookingDate", MediwareSite.Tomorrow, "HospitalCode", s.Hospital, "DoctorCode", s.TokenDoctor,
            "SessionCode", s.Morning, "PatientID", s.Patient, "SlotTime", "", "Token", "", "IsNewUser", "N", "PortalUserCode", "", "PortalUserMemberSlno",
            ""))("AppointmentSerialNumber").ToString()
        ' 100 + 50 + 300 = 450, which is why CollectedAmount is 450.
        Dim d = s.Call("UpdateAppointmentWithFee", MediwareSite.Args("BookingSlno", slno, "HospitalCode", s.Hospital, "RegistrationFee", "100", "BookingFee", "50",
            "ConsultationFee", "300", "CollectedAmount", "450", "TransactionID", "TX6", "ResponseString", "ok", "Status", "S", "PatientMobile", "", "PatientEmail", ""))
        Assert.True(d("Success").Value(Of Boolean), d.ToString())
        ' The renewal adds a third receipt line, RG 100.00, after AD and CN, and the gross rises
        ' to 450.00.
        Assert.Equal("450.00 AD:50.00 CN:300.00 RG:100.00", CStr(Scalar("SELECT R.RPN_GROAMT || ' ' || (SELECT string_agg(D.RPC_CODE || ':' || D.RPN_NETAMT, ' ' ORDER BY D.RPC_CNT) " &
            "FROM RECEIPTDETL D WHERE D.RP_SLNO = R.RP_SLNO) FROM RECEIPTMAST R JOIN APPBOOKING A ON R.RP_SLNO = A.RP_SLNO WHERE A.APBK_SLNO = @p0", CInt(slno))))
    End Sub
End Class

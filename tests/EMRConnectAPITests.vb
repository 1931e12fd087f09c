''' <summary>EMRConnectAPI (EMRConnectAPI/EMRConnectAPI.svc): what an outside EMR sends and reads.</summary>
Public Class EMRConnectAPITests

    Private Const Url As String = "/EMRConnectAPI/EMRConnectAPI.svc/v1/"
    Private Const Hospital As String = LabResultAPITests.Hospital
    ''' <summary>
    ''' Dates are sent as dd/MM/yyyy in the invariant culture, so the text does not depend on the
    ''' machine's culture. The service refuses yyyy-MM-dd, as the "Invalid From date" and "Invalid
    ''' DOB" checks below show. Being Shared ReadOnly, the value is fixed once for the class.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    ''' <summary>
    ''' This date is five days ahead. It is the requested date of the admission and reference
    ''' requests, and the reference test reads it back from VREQ_TODATE as yyyy-MM-dd.
    ''' </summary>
    Private Shared ReadOnly Later As String = Date.Today.AddDays(5).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

    ''' <summary>The hospital with its clinical outlet and pharmacy, the EMR's user, two doctors, a patient the EMR registered and the patient's visit to the first doctor today.</summary>
    Private Class Emr
        ''' <summary>
        ''' The inserts in the constructor have no ON CONFLICT clause for these codes, so they rely
        ''' on these values not already being in the tables.
        ''' </summary>
        Public User As String = Unique("EMR"), Doctor As String = Unique("D"), Other As String = Unique("D"), Patient As String = Unique("P"), Visit As String = Unique("V")

        ''' <summary>
        ''' The steps run in dependency order: the hospital, then its outlets, then the user,
        ''' doctors and patient, then the visit master before its detail row that names the patient
        ''' and doctor. The outlets use fixed codes shared by every instance, so their insert
        ''' ignores conflicts.
        ''' </summary>
        Public Sub New()
            LabResultAPITests.TheHospital()
            ' A service request is filed under the clinic outlet 0CL and a drug request under the
            ' pharmacy 0PH, as the later asserts check.
            Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES ('0CL', 'Clinic', @p0, 'CL'), ('0PH', 'Pharmacy', @p0, 'PH') ON CONFLICT DO NOTHING", Hospital)
            ' Post's default app token equals the key stored here, and its userToken is this user,
            ' so a plain Post is authenticated.
            Sql("INSERT INTO LABAPIUSER (LAU_USERNAME, LAU_AUTHKEY) VALUES (@p0, 'T1')", User)
            Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME) VALUES (@p0, 'Dr Mehta'), (@p1, 'Dr Rao')", Doctor, Other)
            ' This patient gets provider KK, which the service also sets on patients it registers.
            ' The registration test shows that a patient without it cannot be edited.
            Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_FIRSTNAME, PTC_LASTNAME, PTC_MOBILE, PTC_PROVIDER) VALUES (@p0, 'MEERA NAIR', 'MEERA', 'NAIR', '9000000011', 'KK')", Patient)
            ' The visit is dated now(), so requests that send VisitDate = Today find it.
            Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE) VALUES (@p0, '1', now(), @p1)", Visit, Hospital)
            ' The visit belongs only to the first doctor, so a request naming the other doctor for
            ' today finds no visit.
            Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE) VALUES (@p0, @p1, @p2)", Visit, Patient, Doctor)
        End Sub

        ''' <summary>
        ''' The body is posted to the operation under Url, with app_token and userToken as header
        ''' values, and the parsed JSON answer is returned. Passing another appToken exercises the
        ''' authentication failure.
        ''' </summary>
        Public Function Post(operation As String, body As Object, Optional appToken As String = "T1") As JToken
            Return Json("POST", Url & operation, body, New With {.app_token = appToken, .userToken = User})
        End Function
    End Class

    <Fact>
    Public Sub APatientIsRegisteredOnceAndThenEdited()
        ' Next(100000000, 999999999) yields a nine-digit number from 100000000 to 999999998.
        Dim emr As New Emr, mobile = New Random().Next(100000000, 999999999).ToString()
        Dim patient = New With {.FirstName = "Asha", .LastName = "Pillai", .FullName = "Asha Pillai", .Gender = "female", .DOB = "12/04/1990", .HospitalCode = Hospital, .Mobile = mobile, .Address1 = "1 Lake Rd"}
        Dim answer = emr.Post("GeneratePatient", patient)
        Assert.Equal("Success", answer("errorMessage").ToString())
        Dim ptNo = answer("PatientID").ToString()
        ' Trace: "Asha Pillai" is stored upper-cased, "female" becomes F, and 12/04/1990 is read
        ' day-first as 1990-04-12. Provider KK and type GENERAL are set by the service though not
        ' sent, and Address1 is upper-cased. CONCAT_WS skips NULLs, so a missing column shortens
        ' the string and fails the match.
        Assert.Equal("ASHA PILLAI|F|1990-04-12|KK|GENERAL|1 LAKE RD", CStr(Scalar("SELECT CONCAT_WS('|', PTC_PTNAME, PTC_SEX, TO_CHAR(PTD_DOB, 'YYYY-MM-DD'), PTC_PROVIDER, PTC_PTTYPE, PTC_LOADD1) FROM PATIENT WHERE PT_NO = @p0", ptNo)))
        ' Posting the identical body again creates nothing; the answer reports the existing PT_NO.
        Dim again = emr.Post("GeneratePatient", patient)
        Assert.Equal("Patient Already Registered|" & ptNo, again("errorMessage").ToString() & "|" & again("PatientID").ToString())
        ' Given a PatientID, the same operation edits that patient. Gender "F" is accepted as well
        ' as "female".
        Assert.Equal("Success", emr.Post("GeneratePatient", New With {.PatientID = ptNo, .FirstName = "Asha", .LastName = "Menon", .FullName = "Asha Menon", .Gender = "F", .DOB = "12/04/1990", .HospitalCode = Hospital, .Mobile = mobile})("errorMessage").ToString())
        Assert.Equal("ASHA MENON", CStr(Scalar("SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO = @p0", ptNo)))
        ' Clearing the provider directly in the table makes the service refuse the next edit.
        Sql("UPDATE PATIENT SET PTC_PROVIDER = NULL WHERE PT_NO = @p0", ptNo)
        Assert.StartsWith("Can't Edit", emr.Post("GeneratePatient", New With {.PatientID = ptNo, .FirstName = "Asha", .Gender = "F", .DOB = "12/04/1990", .HospitalCode = Hospital})("errorMessage").ToString())
    End Sub

    <Fact>
    Public Sub AServiceRequestForTheDoctorsVisit()
        ' The two procedures are in different groups, yet the asserts show both land in one
        ' request.
        Dim emr As New Emr, cbc = Unique("PR"), xray = Unique("PR")
        Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PDC_ALIAS, PG_CODE, PDC_STATUS, PDC_DEDCONS) VALUES (@p0, 'Blood count', 'CBC', 'HAEM', 'A', 'N'), (@p1, 'X-Ray', 'XR', 'RAD', 'A', 'N')", cbc, xray)
        Dim answer = emr.Post("GenerateServiceRequest", New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = Hospital, .VisitDate = Today,
                              .ServiceDetailsList = {New With {.ProcedureCode = cbc, .Quantity = 1, .Priority = "Routine"}, New With {.ProcedureCode = xray, .Quantity = 2, .Priority = "Urgent"}}})
        Assert.Equal("Success", answer("errorMessage").ToString())
        Dim serviceNo = answer("ServiceNo").ToString()
        ' Expected "<visit>|0CL|<cbc>:1.00,<xray>:2.00". The request is tied to the visit found
        ' for patient, doctor and date, and filed under the clinic outlet. Its details come in
        ' PRD_SLNO order, with quantities shown to two decimals. PR_NO is cast to text to match
        ' the ServiceNo string.
        Assert.Equal(emr.Visit & "|0CL|" & cbc & ":1.00," & xray & ":2.00", CStr(Scalar("SELECT R.VSC_SLNO || '|' || R.OU_CODE || '|' || STRING_AGG(D.PD_CODE || ':' || D.PRN_QTY, ',' ORDER BY D.PRD_SLNO) " &
                                                                                        "FROM PROCREQUEST R JOIN PROCREQUESTDETL D ON D.PR_NO = R.PR_NO WHERE R.PR_NO::text = @p0 GROUP BY R.VSC_SLNO, R.OU_CODE", serviceNo)))
        Dim unknown = emr.Post("GenerateServiceRequest", New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = Hospital, .VisitDate = Today,
                               .ServiceDetailsList = {New With {.ProcedureCode = "NOPE", .Quantity = 1}}})
        ' One unknown procedure code refuses the whole request.
        Assert.Equal("Procedure Not Found", unknown("errorMessage").ToString())
        Dim noVisit = emr.Post("GenerateServiceRequest", New With {.PatientID = emr.Patient, .DoctorCode = emr.Other, .HospitalCode = Hospital, .VisitDate = Today,
                               .ServiceDetailsList = {New With {.ProcedureCode = cbc, .Quantity = 1}}})
        ' The message names the doctor by DOC_NAME after "Dr." and echoes the date in the
        ' dd/MM/yyyy form it was sent.
        Assert.Equal("Visit Not found for Dr.Dr Rao , date " & Today, noVisit("errorMessage").ToString())
    End Sub

    <Fact>
    Public Sub AnAdmissionRequestOnceADay()
        Dim emr As New Emr
        ' This admission request goes from the first doctor to the other one, five days ahead,
        ' marked as an emergency.
        Dim request = New With {.PatientID = emr.Patient, .ReqByDoctorCode = emr.Doctor, .ReqToDoctorCode = emr.Other, .HospitalCode = Hospital, .ReqToDate = Later, .Remarks = "Surgery", .EmergencyPatient = "Y"}
        Assert.Equal("Success", emr.Post("GenerateAdmissionRequest", request)("errorMessage").ToString())
        ' An admission request is stored with visit type A, the sent emergency flag and the
        ' remarks.
        Assert.Equal("A|Y|Surgery", CStr(Scalar("SELECT VREQ_VISITTYPE || '|' || VREQ_EMERGENCY || '|' || VREQ_REMARKS FROM VISITREQUEST WHERE PT_NO = @p0 AND REQTO_DOCODE = @p1", emr.Patient, emr.Other)))
        ' A second identical request for the same patient and date is refused.
        Assert.Equal("Already Requested for the date", emr.Post("GenerateAdmissionRequest", request)("errorMessage").ToString())
    End Sub

    <Fact>
    Public Sub AReferenceToAnotherDoctor()
        Dim emr As New Emr
        Dim answer = emr.Post("GenerateReferenceRequest", New With {.PatientID = emr.Patient, .ReqByDoctorCode = emr.Doctor, .ReqToDoctorCode = emr.Other, .HospitalCode = Hospital, .ReqToDate = Later, .Remarks = "Opinion"})
        Assert.Equal("Success", answer("errorMessage").ToString())
        ' A reference is stored with visit type V and emergency N, though no flag was sent. The
        ' query filters on the patient only, so it relies on this fresh patient having just this
        ' one request.
        Assert.Equal("V|N|" & Date.Today.AddDays(5).ToString("yyyy-MM-dd"), CStr(Scalar("SELECT VREQ_VISITTYPE || '|' || VREQ_EMERGENCY || '|' || TO_CHAR(VREQ_TODATE, 'YYYY-MM-DD') FROM VISITREQUEST WHERE PT_NO = @p0", emr.Patient)))
        ' An unknown target doctor is refused.
        Assert.Equal("Request To Doctor Not found", emr.Post("GenerateReferenceRequest", New With {.PatientID = emr.Patient, .ReqByDoctorCode = emr.Doctor, .ReqToDoctorCode = "NONE", .HospitalCode = Hospital, .ReqToDate = Later})("errorMessage").ToString())
        ' A requested date before today is refused.
        Assert.Equal("Request date cannot be less than current date", emr.Post("GenerateReferenceRequest", New With {.PatientID = emr.Patient, .ReqByDoctorCode = emr.Doctor, .ReqToDoctorCode = emr.Other, .HospitalCode = Hospital, .ReqToDate = "01/01/2020"})("errorMessage").ToString())
    End Sub

    <Fact>
    Public Sub ADrugRequestToThePharmacy()
        Dim emr As New Emr, pcm = Unique("M"), amx = Unique("M")
        ' Both items are flagged as medicines with ITC_MEDICINE 'Y'.
        Sql("INSERT INTO ITEM (IT_CODE, ITC_DESC, ITC_MEDICINE) VALUES (@p0, 'Paracetamol', 'Y'), (@p1, 'Amoxicillin', 'Y')", pcm, amx)
        Dim answer = emr.Post("GenerateDrugRequest", New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = Hospital, .VisitDate = Today,
                              .DrugDetailsList = {New With {.ItemCode = pcm, .Quantity = 10, .Priority = "Routine"}, New With {.ItemCode = amx, .Quantity = 15}}})
        Assert.Equal("Success", answer("errorMessage").ToString())
        ' Both items go to the pharmacy outlet in DRD_SLNO order, with quantities 10.00 and 15.00.
        ' The second item had no Priority and is still accepted.
        Assert.Equal("0PH|" & pcm & ":10.00," & amx & ":15.00", CStr(Scalar("SELECT R.PH_CODE || '|' || STRING_AGG(D.IT_CODE || ':' || D.DRN_QTY, ',' ORDER BY D.DRD_SLNO) " &
                                                                              "FROM MEDREQUEST R JOIN MEDREQUESTDETL D ON D.DR_NO = R.DR_NO WHERE R.DR_NO::text = @p0 GROUP BY R.PH_CODE", answer("RequestNo").ToString())))
        Dim unknown = emr.Post("GenerateDrugRequest", New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = Hospital, .VisitDate = Today, .DrugDetailsList = {New With {.ItemCode = "NOPE", .Quantity = 1}}})
        ' The answer also names the item code it could not find.
        Assert.Equal("Medicine Not Found|NOPE", unknown("errorMessage").ToString() & "|" & unknown("ItemCode").ToString())
    End Sub

    <Fact>
    Public Sub TheClinicalSummaryOfTheVisitIsReplaced()
        Dim emr As New Emr
        ' Every call of this lambda names the same patient, doctor and date, so each one reaches
        ' the same visit, and only the description list changes.
        Dim summary = Function(items As Object) emr.Post("UpdateClinicalSummary", New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = Hospital, .VisitDate = Today, .DescriptionList = items})
        Assert.Equal("Success", summary({New With {.Description = "Fever 3 days", .Remarks = "Viral"}, New With {.Description = "Rest", .Remarks = ""}})("errorMessage").ToString())
        ' The entries are stored under the visit with type Summary, in EMN_SLNO order. An empty
        ' Remarks is accepted.
        Assert.Equal("Fever 3 days,Rest", CStr(Scalar("SELECT STRING_AGG(EMC_DESC, ',' ORDER BY EMN_SLNO) FROM EMRITEM WHERE VSC_SLNO = @p0 AND EMC_TYPE = 'Summary'", emr.Visit)))
        Assert.Equal("Success", summary({New With {.Description = "Recovered", .Remarks = ""}})("errorMessage").ToString())
        ' The second call replaces the first list rather than adding to it. With no type filter
        ' here, the visit has no other EMRITEM rows at all.
        Assert.Equal("Recovered", CStr(Scalar("SELECT STRING_AGG(EMC_DESC, ',') FROM EMRITEM WHERE VSC_SLNO = @p0", emr.Visit)))
    End Sub

    <Fact>
    Public Sub TheClinicalSummaryFileGoesToTheFtpPathAndIsFiled()
        Dim emr As New Emr, ftp = FtpStub.Instance
        ' The stub's Url is stored as the active scan path, so the uploaded file lands in the
        ' stub, whose Files are keyed by path.
        Sql("INSERT INTO SCANFILEPATH (SFC_FTPPATH, SFC_FTPPATHUSNAME, SFC_FTPPATHPWD, SFC_ACTIVE) VALUES (@p0, 'ftp', 'pw', 'Y')", ftp.Url)
        ' This is an aggregate with no GROUP BY, so it yields one row with MAX+1 (or 1 on an empty
        ' table). HAVING NOT EXISTS drops that row when an active category of type C is already
        ' there, so repeated runs add no duplicate.
        Sql("INSERT INTO PHYFILECATEGORY (PF_SLNO, PFC_NAME, PFC_ACTIVE, PFC_TYPE) SELECT COALESCE(MAX(PF_SLNO), 0) + 1, 'Clinical', 'Y', 'C' FROM PHYFILECATEGORY " &
            "HAVING NOT EXISTS (SELECT 1 FROM PHYFILECATEGORY WHERE PFC_ACTIVE = 'Y' AND PFC_TYPE = 'C')")
        Dim pdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4 summary")
        Dim answer = emr.Post("UpdateClinicalSummaryFile", New With {.PatientID = emr.Patient, .HospitalCode = Hospital, .DocumentDate = Today, .FileName = "Summary", .Description = "Discharge summary", .Base64Data = Convert.ToBase64String(pdf)})
        Assert.Equal("Success", answer("errorMessage").ToString())
        ' Single requires exactly one stored file under this patient's folder.
        Dim stored = ftp.Files.Single(Function(f) f.Key.StartsWith($"/PatientDocs/{emr.Patient}/"))
        Assert.Equal(pdf, stored.Value)
        ' FileName "Summary" is stored as "Summary.pdf". PFC_FTPFILENAME must equal the last
        ' segment of the uploaded path.
        Assert.Equal("Summary.pdf|Discharge summary|" & stored.Key.Substring(stored.Key.LastIndexOf("/"c) + 1), CStr(Scalar("SELECT PFC_FILENAME || '|' || PFC_DESC || '|' || PFC_FTPFILENAME FROM PATIENTFILE WHERE PT_NO = @p0", emr.Patient)))
        ' A body with no Base64Data is refused with its own message.
        Assert.Equal("Base64Data not found", emr.Post("UpdateClinicalSummaryFile", New With {.PatientID = emr.Patient, .HospitalCode = Hospital})("errorMessage").ToString())
    End Sub

    ''' <summary>The body of InvoiceDetails, as a dictionary: an anonymous type of the same names would take the casing of InventoryAPITests' one.</summary>
    Private Shared Function Invoice(fromDate As String) As Dictionary(Of String, String)
        ' ToDate is fixed to the day of both test bills, so the range covers only 10 January 2023
        ' when FromDate is the same day.
        Return New Dictionary(Of String, String) From {{"FromDate", fromDate}, {"ToDate", "10/01/2023"}, {"HospitalCode", Hospital}}
    End Function

    <Fact>
    Public Sub InvoicesAndRefundsOfThePatientsTheEmrRegistered()
        Dim emr As New Emr, bill = Unique("B"), cancelled = Unique("B")
        ' There are two bills on that day for the patient: an OP bill tied to the visit and not
        ' cancelled, and an IP bill with no visit that is cancelled. @p0 and @p1 serve as both
        ' serial and bill number.
        Sql("INSERT INTO BILLMAST (BL_SLNO, BLC_BILLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO, DO_CODE, VSC_SLNO, BLC_CANCEL) VALUES (@p0, @p0, @p2, '2023-01-10 10:00', 'OP', @p3, @p4, @p5, 'N'), " &
            "(@p1, @p1, @p2, '2023-01-10 11:00', 'IP', @p3, @p4, NULL, 'Y')", bill, cancelled, Hospital, emr.Patient, emr.Doctor, emr.Visit)
        Sql("INSERT INTO BILLDETL (BMC_SLNO, BMC_CNT, BDC_PRODESC, BDN_AMOUNT, BDN_TAXAMT, BDN_DISCAMT) VALUES (@p0, '001', 'Consultation', 300, 18, 10), (@p1, '001', 'Room', 1000, 0, 0)", bill, cancelled)
        Dim answer = emr.Post("InvoiceDetails", Invoice("10/01/2023"))
        Assert.Equal("success", answer("status").ToString())
        Dim rows = answer("result_data")
        Assert.Equal(2, rows.Count())
        ' Gross 318 = amount 300 + tax 18. Net 308 = 318 − discount 10. Refund is 0 because the
        ' bill is not cancelled.
        Assert.Equal(bill & "|" & emr.Visit & "|OP|Consultation|318|308|0", String.Join("|", {"bill_no", "visit_id", "visit_status", "service_name", "gross_amount", "net_amount", "refund"}.Select(Function(n) rows(0)(n).ToString())))
        ' For the cancelled bill, net is 0 and the refund is its full 1000.
        Assert.Equal(cancelled & "|IP|0|1000", String.Join("|", {"bill_no", "visit_status", "net_amount", "refund"}.Select(Function(n) rows(1)(n).ToString())))
        ' This operation reports in "status" and "message", not "errorMessage", and refuses a
        ' yyyy-MM-dd From date.
        Assert.Equal("Invalid From date", emr.Post("InvoiceDetails", Invoice("2023-01-10"))("message").ToString())
    End Sub

    <Fact>
    Public Sub TheHieMessagesOfAPatientForTheCrm()
        Dim emr As New Emr, ip = Unique("IP"), key = Unique("K7")
        ' The shared user-token row for app K7 is inserted only if it is missing. The app token is
        ' per test.
        Sql("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN) SELECT 'K7', 'K7USER' WHERE NOT EXISTS (SELECT 1 FROM USERTOKEN WHERE UT_TOKEN = 'K7USER')")
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('K7', @p0)", key)
        Sql("INSERT INTO IPADMISSION (IP_NO, PT_NO, MH_CODE, IPD_DATE, IPC_ROOMNO, IPC_ROOMTYPE) VALUES (@p0, @p1, @p2, '2024-06-01 08:00', '204', 'Deluxe')", ip, emr.Patient, Hospital)
        Sql("INSERT INTO HLHIE (PT_NO, VSC_SLNO) VALUES (@p0, @p1)", emr.Patient, emr.Visit)
        Sql("INSERT INTO HLHIE (PT_NO, IP_NO, HHC_ACKMSG) VALUES (@p0, @p1, 'A')", emr.Patient, ip)
        ' This call sends no body and authenticates with the X_APIKey header value alone.
        Dim answer = Json("POST", Url & "Get_patData_K7?PropId=1&RegNo=" & emr.Patient, headers:=New With {.X_APIKey = key})
        Assert.Equal("200", answer("status").ToString())
        ' Both rows come back in order. The OP visit row shows status Visit with an empty room;
        ' the IP admission row shows Admitted with room 204, even though it already carries an
        ' acknowledgement.
        Assert.Equal({"OP|Visit|MEERA|", "IP|Admitted|MEERA|204"}, answer("result").Select(Function(r) String.Join("|", {"PatientType", "Status", "FirstName", "RoomNo"}.Select(Function(n) r(n).ToString()))))
        ' After the read, no HLHIE row of this patient has CRM update status N. COUNT(*) comes
        ' back as a Long, hence 0L.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM HLHIE WHERE PT_NO = @p0 AND HHC_CRMUPDSTATUS = 'N'", emr.Patient))
        Dim wrong = Json("POST", Url & "Get_patData_K7?PropId=1&RegNo=" & emr.Patient, headers:=New With {.X_APIKey = "WRONG"})
        ' A key that matches no app token yields status 101.
        Assert.Equal("101", wrong("status").ToString())
    End Sub

    <Fact>
    Public Sub AWrongTokenUnknownPatientOrWrongHospitalIsRefused()
        Dim emr As New Emr
        Dim drug = New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = Hospital, .VisitDate = Today, .DrugDetailsList = {New With {.ItemCode = "X", .Quantity = 1}}}
        ' A wrong app token yields errorCode 101 on a request operation.
        Assert.Equal("101", emr.Post("GenerateDrugRequest", drug, "WRONG")("errorCode").ToString())
        ' On InvoiceDetails, the same failure is reported in "message".
        Assert.Equal("Authentication Failed", emr.Post("InvoiceDetails", Invoice("10/01/2023"), "WRONG")("message").ToString())
        Assert.Equal("Invalid Patient ID", emr.Post("UpdateClinicalSummary", New With {.PatientID = "NOSUCH", .DoctorCode = emr.Doctor, .HospitalCode = Hospital})("errorMessage").ToString())
        Assert.Equal("Invalid Hospital Code", emr.Post("GenerateDrugRequest", New With {.PatientID = emr.Patient, .DoctorCode = emr.Doctor, .HospitalCode = "ELSEWHERE"})("errorMessage").ToString())
        ' A blank first name is refused before the DOB is checked.
        Assert.Equal("First Name cannot be blank", emr.Post("GeneratePatient", New With {.FirstName = "", .Gender = "F", .DOB = "12/04/1990", .HospitalCode = Hospital})("errorMessage").ToString())
        Assert.Equal("Invalid DOB", emr.Post("GeneratePatient", New With {.FirstName = "A", .Gender = "F", .DOB = "1990-04-12", .HospitalCode = Hospital})("errorMessage").ToString())
    End Sub

    <Fact>
    Public Sub ACallWithoutTheUserTokenIsRefusedWhateverTheAppToken()
        Dim emr As New Emr, key = Unique("K7")
        Sql("INSERT INTO APPTOKEN (AT_APPID, AT_TOKEN) VALUES ('K7', @p0)", key)
        ' Both a K7 app token and the EMR user's key are refused when userToken is absent or
        ' empty.
        For Each app In {key, "T1"}
            Assert.Equal("Authentication Failed", Json("POST", Url & "InvoiceDetails", Invoice("10/01/2023"), New With {.app_token = app})("message").ToString())
            Assert.Equal("Authentication Failed", Json("POST", Url & "InvoiceDetails", Invoice("10/01/2023"), New With {.app_token = app, .userToken = ""})("message").ToString())
        Next
    End Sub

    <Fact>
    Public Sub AWrongApiKeyForTheHieMessagesIsNoSuccess()
        ' No Emr is built, so RegNo 0 names no test patient; the wrong key alone yields status 101
        ' with success False.
        Dim wrong = Json("POST", Url & "Get_patData_K7?PropId=1&RegNo=0", headers:=New With {.X_APIKey = "WRONG"})
        Assert.Equal("101|False", wrong("status").ToString() & "|" & wrong("success").ToString())
    End Sub
End Class

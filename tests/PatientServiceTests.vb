''' <summary>PatientService (PatientService.asmx, JSON): another hospital of the group asks for a patient's OP visits here.</summary>
Public Class PatientServiceTests

    ''' <summary>
    ''' The id the service accepts; a different id makes "d" come back as JSON null.
    ''' </summary>
    Private Const AuthenticationId As String = "YOUR_AUTHENTICATION_ID"

    Private Shared Function DataService(serviceName As String, ptNo As String, mhCode As String, Optional authenticationId As String = AuthenticationId) As JToken
        ' The JSON answer of an asmx method arrives wrapped in a "d" member, so callers get that
        ' member's content. For the data services it is a string that the tests parse as a JSON
        ' array, or an empty string when nothing matches.
        Return Json("POST", "/PatientService.asmx/DataService", New With {.sAuthenticationId = authenticationId, .ServiceName = serviceName, .PtNo = ptNo, .MhCode = mhCode})("d")
    End Function

    ''' <summary>A patient with two OP visits of a doctor in one hospital (served at this host) and one in another; returns the patient number.</summary>
    Private Shared Function PatientWithVisits(hospital As String, other As String) As String
        ' Three visits: two in hospital, dated 2024-11-02 and 2024-12-05, and one in other, dated
        ' 2024-12-06.
        Dim patient = Unique("P"), doctor = Unique("D"), salutation = Unique("SA"), visits = {Unique("V"), Unique("V"), Unique("V")}
        ' Both hospitals share one host, so any ServiceUrl or HospIp the service builds comes from
        ' this value.
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_HOSURL) VALUES (@p0, 'City Hospital', '127.0.0.1:8080'), (@p1, 'Town Hospital', '127.0.0.1:8080')", hospital, other)
        Sql("INSERT INTO SALUTATION (SA_CODE, SAC_DESC, SAC_ALIAS) VALUES (@p0, 'Doctor', 'Dr.')", salutation)
        Sql("INSERT INTO DOCTOR (DO_CODE, DOC_NAME, SA_CODE) VALUES (@p0, 'Mehta', @p1)", doctor, salutation)
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME) VALUES (@p0, 'Ravi')", patient)
        ' The third visit is the latest overall but belongs to the other hospital, so a
        ' hospital-scoped list must leave it out.
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE) VALUES (@p0, '1', '2024-11-02 10:00', @p3), (@p1, '2', '2024-12-05 11:00', @p3), (@p2, '3', '2024-12-06 11:00', @p4)",
            visits(0), visits(1), visits(2), hospital, other)
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE, OPN_KEY) VALUES (@p0, @p3, @p4, 'OPN1'), (@p1, @p3, @p4, 'OPN2'), (@p2, @p3, @p4, 'OPN3')",
            visits(0), visits(1), visits(2), patient, doctor)
        Return patient
    End Function

    <Fact>
    Public Sub TheHospitalIsNamedWhenThePatientHasOPVisits()
        Dim hospital = Unique("H"), patient = PatientWithVisits(hospital, Unique("H"))
        ' Single also checks that exactly one row comes back for the hospital.
        Dim answer = JArray.Parse(DataService("EMR-GetMHOPPatientDataExist", patient, hospital).ToString()).Single()
        Assert.Equal(hospital & "|City Hospital|" & patient, answer("MhCode").ToString() & "|" & answer("HospName").ToString() & "|" & answer("PatinetId").ToString())
        Assert.Equal("http://127.0.0.1:8080/PatientService.asmx/DataService", answer("ServiceUrl").ToString())
        ' A patient with no visits gives an empty string, not an empty array.
        Assert.Equal("", DataService("EMR-GetMHOPPatientDataExist", Unique("P"), hospital).ToString())
    End Sub

    <Fact>
    Public Sub TheConsultListOfTheHospitalLatestFirst()
        Dim hospital = Unique("H"), patient = PatientWithVisits(hospital, Unique("H"))
        Dim visits = JArray.Parse(DataService("EMR-GetMHOPPatientConsultList", patient, hospital).ToString())
        ' OPN3 is missing because it belongs to the other hospital; the rest run from latest to
        ' oldest.
        Assert.Equal({"OPN2", "OPN1"}, visits.Select(Function(v) v("OpnKey").ToString()))
        ' The latest visit (2024-12-05) takes the earlier one (2024-11-02) as PrevVisitDate, and
        ' the doctor's name is prefixed with the salutation alias.
        Assert.Equal("05/12/2024|2024-12-05|02/11/2024|Dr. Mehta|http://127.0.0.1:8080", String.Join("|", {"VisitDate", "JSVisitDate", "PrevVisitDate", "DocName", "HospIp"}.Select(Function(n) visits(0)(n).ToString())))
        ' The oldest visit has no earlier one, so its PrevVisitDate is null.
        Assert.Equal(JTokenType.Null, visits(1)("PrevVisitDate").Type)
    End Sub

    <Fact>
    Public Sub AWrongAuthenticationIdOrServiceNameIsRefused()
        Dim hospital = Unique("H"), patient = PatientWithVisits(hospital, Unique("H"))
        Assert.Equal(JTokenType.Null, DataService("EMR-GetMHOPPatientConsultList", patient, hospital, "WRONG").Type)
        ' With the right id, an unknown service name gives a text answer rather than null.
        Assert.Equal("Invalid Service", DataService("EMR-Other", patient, hospital).ToString())
    End Sub

End Class

Imports System.Xml.Linq

''' <summary>MediwareLabAPI (MediwareLabAPI.asmx, SOAP): what a lab interface reads and writes.</summary>
Public Class MediwareLabAPITests

    ''' <summary>Calls a web method with its parameters in order; the items of its result.</summary>
    Private Shared Function Soap(method As String, ParamArray parameters As String()) As List(Of XElement)
        Dim body As New Text.StringBuilder
        For i = 0 To parameters.Length - 1 Step 2
            body.Append($"<{parameters(i)}>{Security.SecurityElement.Escape(parameters(i + 1))}</{parameters(i)}>")
        Next
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                       $"<{method} xmlns=""http://tempuri.org/"">{body}</{method}></soap:Body></soap:Envelope>"
        Dim response = Send("POST", "/MediwareLabAPI.asmx", envelope, New With {.SOAPAction = $"""http://tempuri.org/{method}"""})
        Dim text = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, text)
        Dim result = XDocument.Parse(text).Descendants().First(Function(e) e.Name.LocalName = method & "Result")
        Return If(result.Elements().Any(Function(e) e.Name.LocalName = "Success"), New List(Of XElement) From {result}, result.Elements().ToList())
    End Function

    Private Shared Function Field(item As XElement, name As String) As String
        Return item.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
    End Function

    Private Shared Function LabUser() As String
        Dim user = Unique("LIS")
        Sql("INSERT INTO LABAPIUSER (LAU_USERNAME, LAU_AUTHKEY) VALUES (@p0, 'K1')", user)
        Return user
    End Function

    ''' <summary>A hospital with a lab outlet, and a patient's bill of CBC (sub tests HB, WBC) and GLU sampled there.</summary>
    Private Class LabBill
        Public Hospital As String = Unique("H"), Outlet As String = Unique("LB"), Bill As String = Unique("B"), Sample As String = Unique("S")
        Public Cbc As String = Unique("C"), Glu As String = Unique("G"), Hb As String = Unique("HB"), Wbc As String = Unique("W"), Analyser As String = Unique("").Substring(0, 4)

        Public Sub New()
            Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC) VALUES (@p0, 'City Hospital')", Hospital)
            Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES (@p0, 'Main Lab', @p1, 'LB')", Outlet, Hospital)
            Dim patient = Unique("P")
            Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX, PTN_YEARAGE) VALUES (@p0, 'Ravi', 'M', 40)", patient)
            Sql("INSERT INTO BILLMAST (BL_SLNO, MH_CODE, BLD_DATE, BLC_TYPE, PT_NO) VALUES (@p0, @p1, '2024-06-01', 'LB', @p2)", Bill, Hospital, patient)
            Sql("INSERT INTO PROCEDUREMAST (PD_CODE, PDC_DESC, PDC_ALIAS, PG_CODE, PDN_RATE, PDC_STATUS, PDC_DEDCONS) VALUES (@p0, 'Blood count', 'CBC', 'HAEM', 300, 'A', 'N'), " &
                "(@p1, 'Glucose', 'FBS', 'BIO', 100, 'A', 'N')", Cbc, Glu)
            Sql("INSERT INTO PROCEDURESUB (PD_CODE, TSC_PDCODESUB) VALUES (@p0, @p1), (@p0, @p2)", Cbc, Hb, Wbc)
            Sql("INSERT INTO BILLDETL (BMC_SLNO, BMC_CNT, PD_CODE) VALUES (@p0, '001', @p1), (@p0, '002', @p2)", Bill, Cbc, Glu)
            Sql("INSERT INTO LABSAMPLE (SMC_SLNO, BMC_SLNO, BMC_CNT, SM_CODE, OU_CODE, SMD_INSDATE) VALUES (@p0, @p1, '001', 'BLD', @p2, '2024-06-01 09:00'), " &
                "(@p0, @p1, '002', 'BLD', @p2, '2024-06-01 09:00')", Sample, Bill, Outlet)
            Sql("INSERT INTO EQUIPMENT (EQ_CODE, DEVICENAME, INSTANCENAME, IFC_MHCODE) VALUES (@p0, 'Analyser', 'INST1', @p1)", Analyser, Hospital)
            Sql("INSERT INTO EQUIPPROCEDURE (EQ_CODE, PD_CODE, EPC_PDCODE) VALUES (@p0, @p1, 'HGB')", Analyser, Hb)
        End Sub

        Public Function Pending(user As String) As List(Of XElement)
            Return Soap("GetPendingLabProcedures", "UserName", user, "AuthorisationID", "K1", "SampleDate", "01/06/2024 12:00:00 AM", "HospitalCode", Hospital)
        End Function

        Public Function Result(user As String, subTest As String, mainTest As String, serial As String, Optional equipment As String = Nothing) As XElement
            Return Soap("UpdateLabResult", "UserName", user, "AuthorizationID", "K1", "EquipmentID", If(equipment, Analyser), "PortNo", "1", "SampleNo", Sample,
                        "SubTestCode", subTest, "CharacterResult", "", "NumericResult", "13.5", "SerialNo", serial, "BillSerial", Bill, "MainTestCode", mainTest)(0)
        End Function
    End Class

    <Fact>
    Public Sub PendingProceduresOfTheHospitalsLabOneForEachSubTest()
        Dim lab As New LabBill, user = LabUser()
        Dim items = lab.Pending(user)
        Assert.Equal(3, items.Count)
        Dim hb = items.Single(Function(i) Field(i, "SubTestCode") = lab.Hb)
        Assert.Equal("true", Field(hb, "Success"))
        Assert.Equal(lab.Cbc, Field(hb, "MainTestCode"))
        Assert.Equal("Ravi|M|40|001|Analyser|" & lab.Hospital, String.Join("|", {"PatientName", "Gender", "YearAge", "SerialNo", "DeviceName", "MultiHospitalCode"}.Select(Function(n) Field(hb, n))))
        Assert.Equal("002", Field(items.Single(Function(i) Field(i, "SubTestCode") = lab.Glu), "SerialNo"))
    End Sub

    <Fact>
    Public Sub AResultIsStoredAndItsTestIsNoLongerPending()
        Dim lab As New LabBill, user = LabUser()
        Assert.Equal("Success", Field(lab.Result(user, lab.Hb, lab.Cbc, "001"), "ReturnMessage"))
        Assert.Equal("13.5000|" & lab.Analyser, CStr(Scalar("SELECT TSN_RESULT || '|' || EQ_CODE FROM LABRESULT WHERE SMC_SLNO = @p0 AND TSC_PDCODESUB = @p1", lab.Sample, lab.Hb)))
        Assert.DoesNotContain(lab.Pending(user), Function(i) Field(i, "SubTestCode") = lab.Hb)
        ' A test that is not on the sample's bill item stores nothing.
        Assert.Equal("Failure", Field(lab.Result(user, lab.Hb, lab.Glu, "001"), "ReturnMessage"))
        Assert.Equal("Equipment Code Length Exceeds 4 Characters.", Field(lab.Result(user, lab.Hb, lab.Cbc, "001", "ABCDE"), "ReturnMessage"))
    End Sub

    <Fact>
    Public Sub ProcedureListAllOrOne()
        Dim lab As New LabBill, user = LabUser()
        Dim all = Soap("GetLabProcedureList", "UserName", user, "AuthorisationID", "K1", "ProcedureCode", "")
        Assert.Contains(all, Function(i) Field(i, "ProcedureCode") = lab.Cbc)
        Assert.Contains(all, Function(i) Field(i, "ProcedureCode") = lab.Glu)
        Dim one = Soap("GetLabProcedureList", "UserName", user, "AuthorisationID", "K1", "ProcedureCode", lab.Glu).Single()
        Assert.Equal("Glucose|FBS|100", Field(one, "ProcedureDescription") & "|" & Field(one, "ProcedureAlias") & "|" & Field(one, "ProcedureRate"))
    End Sub

    <Fact>
    Public Sub LabOutletsOfTheHospital()
        Dim lab As New LabBill, user = LabUser(), second = Unique("LB")
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES (@p0, 'Second Lab', @p1, 'LB')", second, lab.Hospital)
        Dim outlets = Soap("GetLabOutletList", "UserName", user, "AuthorisationID", "K1", "LabOutlet", "", "HospitalCode", lab.Hospital)
        Assert.Equal({lab.Outlet, second}.OrderBy(Function(s) s, StringComparer.Ordinal), outlets.Select(Function(o) Field(o, "LabOutletCode")))
        Assert.Equal("City Hospital", Field(outlets(0), "HospitalName"))
    End Sub

    <Fact>
    Public Sub AWrongAuthorisationIdOrMissingDataAnswersWithAFailureItem()
        Dim lab As New LabBill, user = LabUser()
        Dim wrong = Soap("GetLabOutletList", "UserName", user, "AuthorisationID", "WRONG", "LabOutlet", "", "HospitalCode", lab.Hospital).Single()
        Assert.Equal("false|Invalid Authorisation ID.", Field(wrong, "Success") & "|" & Field(wrong, "ReturnMessage"))
        Dim none = Soap("GetPendingLabProcedures", "UserName", user, "AuthorisationID", "K1", "SampleDate", "01/06/2030 12:00:00 AM", "HospitalCode", lab.Hospital).Single()
        Assert.Equal("No Data found.", Field(none, "ReturnMessage"))
        Assert.Equal("Invalid Hospital Code.", Field(Soap("GetPendingLabProcedures", "UserName", user, "AuthorisationID", "K1", "SampleDate", "", "HospitalCode", " ").Single(), "ReturnMessage"))
    End Sub

End Class

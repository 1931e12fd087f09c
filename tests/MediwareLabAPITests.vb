Imports System.Xml.Linq

''' <summary>MediwareLabAPI (MediwareLabAPI.asmx, SOAP): what a lab interface reads and writes.</summary>
Public Class MediwareLabAPITests

    ''' <summary>Calls a web method with its parameters in order; the items of its result.</summary>
    Private Shared Function Soap(method As String, ParamArray parameters As String()) As List(Of XElement)
        ' The result element is matched by local name, so its namespace doesn't matter.
        Dim result = XDocument.Parse(SoapText("/MediwareLabAPI.asmx", method, parameters)).Descendants().First(Function(e) e.Name.LocalName = method & "Result")
        ' A result with its own Success child is a single status answer and is wrapped in a
        ' one-item list. Any other result is a list whose children are the items, so every caller
        ' gets a list either way.
        Return If(result.Elements().Any(Function(e) e.Name.LocalName = "Success"), New List(Of XElement) From {result}, result.Elements().ToList())
    End Function

    Private Shared Function Field(item As XElement, name As String) As String
        ' Returns Nothing when the item has no element of that name, so a missing field compares
        ' as unequal instead of throwing.
        Return item.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)?.Value
    End Function

    Private Shared Function Pending(lab As LabBill, user As String) As List(Of XElement)
        ' Lists the pending sub-tests of the samples on the date given, for the lab's hospital.
        Return Soap("GetPendingLabProcedures", "UserName", user, "AuthorisationID", "K1", "SampleDate", "01/06/2024 12:00:00 AM", "HospitalCode", lab.Hospital)
    End Function

    Private Shared Function Result(lab As LabBill, user As String, subTest As String, mainTest As String, serial As String, Optional equipment As String = Nothing) As XElement
        ' The equipment defaults to the lab's analyser, and a test can pass its own code. Only the
        ' first result item is returned.
        Return Soap("UpdateLabResult", "UserName", user, "AuthorizationID", "K1", "EquipmentID", If(equipment, lab.Analyser), "PortNo", "1", "SampleNo", lab.Sample,
                    "SubTestCode", subTest, "CharacterResult", "", "NumericResult", "13.5", "SerialNo", serial, "BillSerial", lab.Bill, "MainTestCode", mainTest)(0)
    End Function

    <Fact>
    Public Sub PendingProceduresOfTheHospitalsLabOneForEachSubTest()
        Dim lab As New LabBill, user = lab.User
        Dim items = Pending(lab, user)
        ' Three items, one for each pending sub-test, not one for each bill item.
        Assert.Equal(3, items.Count)
        Dim hb = items.Single(Function(i) Field(i, "SubTestCode") = lab.Hb)
        Assert.Equal("true", Field(hb, "Success"))
        Assert.Equal(lab.Cbc, Field(hb, "MainTestCode"))
        ' Joining six fields with "|" checks them in one comparison. The serial number keeps its
        ' leading zeros as text.
        Assert.Equal("Ravi|M|40|001|Analyser|" & lab.Hospital, String.Join("|", {"PatientName", "Gender", "YearAge", "SerialNo", "DeviceName", "MultiHospitalCode"}.Select(Function(n) Field(hb, n))))
        Assert.Equal("002", Field(items.Single(Function(i) Field(i, "SubTestCode") = lab.Glu), "SerialNo"))
    End Sub

    <Fact>
    Public Sub AResultIsStoredAndItsTestIsNoLongerPending()
        Dim lab As New LabBill, user = lab.User
        Assert.Equal("Success", Field(Result(lab, user, lab.Hb, lab.Cbc, "001"), "ReturnMessage"))
        ' The numeric result 13.5 is stored as 13.5000, together with the equipment that sent it.
        Assert.Equal("13.5000|" & lab.Analyser, CStr(Scalar("SELECT TSN_RESULT || '|' || EQ_CODE FROM LABRESULT WHERE SMC_SLNO = @p0 AND TSC_PDCODESUB = @p1", lab.Sample, lab.Hb)))
        Assert.DoesNotContain(Pending(lab, user), Function(i) Field(i, "SubTestCode") = lab.Hb)
        ' A test that is not on the sample's bill item stores nothing.
        Assert.Equal("Failure", Field(Result(lab, user, lab.Hb, lab.Glu, "001"), "ReturnMessage"))
        ' The five-character equipment code "ABCDE" is refused with a length message.
        Assert.Equal("Equipment Code Length Exceeds 4 Characters.", Field(Result(lab, user, lab.Hb, lab.Cbc, "001", "ABCDE"), "ReturnMessage"))
    End Sub

    <Fact>
    Public Sub ProcedureListAllOrOne()
        Dim lab As New LabBill, user = lab.User
        ' An empty ProcedureCode lists all procedures. Contains is used because procedures of
        ' other labs may be listed too.
        Dim all = Soap("GetLabProcedureList", "UserName", user, "AuthorisationID", "K1", "ProcedureCode", "")
        Assert.Contains(all, Function(i) Field(i, "ProcedureCode") = lab.Cbc)
        Assert.Contains(all, Function(i) Field(i, "ProcedureCode") = lab.Glu)
        Dim one = Soap("GetLabProcedureList", "UserName", user, "AuthorisationID", "K1", "ProcedureCode", lab.Glu).Single()
        Assert.Equal("Glucose|FBS|100", Field(one, "ProcedureDescription") & "|" & Field(one, "ProcedureAlias") & "|" & Field(one, "ProcedureRate"))
    End Sub

    <Fact>
    Public Sub LabOutletsOfTheHospital()
        Dim lab As New LabBill, user = lab.User, second = Unique("LB")
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES (@p0, 'Second Lab', @p1, 'LB')", second, lab.Hospital)
        Dim outlets = Soap("GetLabOutletList", "UserName", user, "AuthorisationID", "K1", "LabOutlet", "", "HospitalCode", lab.Hospital)
        ' Both outlets are expected, in ordinal code order.
        Assert.Equal({lab.Outlet, second}.OrderBy(Function(s) s, StringComparer.Ordinal), outlets.Select(Function(o) Field(o, "LabOutletCode")))
        Assert.Equal("City Hospital", Field(outlets(0), "HospitalName"))
    End Sub

    <Fact>
    Public Sub AWrongAuthorisationIdOrMissingDataAnswersWithAFailureItem()
        Dim lab As New LabBill, user = lab.User
        Dim wrong = Soap("GetLabOutletList", "UserName", user, "AuthorisationID", "WRONG", "LabOutlet", "", "HospitalCode", lab.Hospital).Single()
        Assert.Equal("false|Invalid Authorisation ID.", Field(wrong, "Success") & "|" & Field(wrong, "ReturnMessage"))
        ' No sample is taken on this date, so a single item with the "No Data found." message
        ' comes back.
        Dim none = Soap("GetPendingLabProcedures", "UserName", user, "AuthorisationID", "K1", "SampleDate", "01/06/2030 12:00:00 AM", "HospitalCode", lab.Hospital).Single()
        Assert.Equal("No Data found.", Field(none, "ReturnMessage"))
        ' A hospital code of a single blank is refused as invalid.
        Assert.Equal("Invalid Hospital Code.", Field(Soap("GetPendingLabProcedures", "UserName", user, "AuthorisationID", "K1", "SampleDate", "", "HospitalCode", " ").Single(), "ReturnMessage"))
    End Sub

End Class

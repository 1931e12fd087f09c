''' <summary>NmcAPI (NmcAPI/NmcAPI.svc): a client's token, then the statistics it opens.</summary>
Public Class NmcAPITests

    ''' <summary>
    ''' Base path of the NmcAPI; getToken and getDataForStatistics are appended to it.
    ''' </summary>
    Private Const Url As String = "/NmcAPI/NmcAPI.svc/v1/"

    Private Shared Function GetToken(clientId As String, secret As String) As JToken
        ' A client-credentials request; the answer carries token_type and access_token.
        Return Json("POST", Url & "getToken", New With {.client_id = clientId, .client_secret = secret, .grant_type = "client_credentials"})
    End Function

    <Fact>
    Public Sub TokenOnlyForTheClientsSecret()
        Dim clientId = Unique("C")
        ' The client row is seeded with no token of its own; the one issued by getToken is then
        ' read back from NAU_TOKEN and must equal the one returned.
        Sql("INSERT INTO NMCAPIUSER (NAU_CLIENTID, NAU_SECRET) VALUES (@p0, 'pw')", clientId)
        Dim answer = GetToken(clientId, "pw")
        Assert.Equal("Bearer", answer("token_type").ToString())
        Assert.Equal(CStr(Scalar("SELECT NAU_TOKEN FROM NMCAPIUSER WHERE NAU_CLIENTID = @p0", clientId)), answer("access_token").ToString())
        ' With a wrong secret the answer still has an access_token field, but its value is JSON
        ' null rather than an error.
        Assert.Equal(JTokenType.Null, GetToken(clientId, "wrong")("access_token").Type)
    End Sub

    <Fact>
    Public Sub StatisticsOfTheFacilityWithAValidToken()
        ' Every key comes from Unique, so the facility, patient, visit and admission belong to
        ' this run only.
        Dim clientId = Unique("C"), hospital = Unique("H"), abdm = Unique("ABDM"), patient = Unique("P"), visit = Unique("V"), ip = Unique("IP")
        Sql("INSERT INTO NMCAPIUSER (NAU_CLIENTID, NAU_SECRET) VALUES (@p0, 'pw')", clientId)
        ' The facility is looked up by MHC_HFIDABDM, the value the hfidABDM header carries, not by
        ' MH_CODE.
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_HFIDABDM) VALUES (@p0, 'City Hospital', @p1)", hospital, abdm)
        Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTN_YEARAGE, PTC_MOBILE) VALUES (@p0, 'Asha', 30, '9000000002')", patient)
        ' The visit and the admission both fall inside the from/to range of the headers, so module
        ' 01 lists the visit and module 02 the admission.
        Sql("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE) VALUES (@p0, @p0, '2024-03-05 10:00', @p1)", visit, hospital)
        Sql("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, VSC_VISITTYPE) VALUES (@p0, @p1, 'N')", visit, patient)
        Sql("INSERT INTO IPADMISSION (IP_NO, PT_NO, MH_CODE, IPD_DATE) VALUES (@p0, @p1, @p2, '2024-03-06 09:00')", ip, patient, hospital)
        Dim token = GetToken(clientId, "pw")("access_token").ToString()
        ' Every input of getDataForStatistics travels as a header: dates day-first with a time,
        ' and the token as a Bearer Authorization value.
        Dim headers = New With {.hfidABDM = abdm, .fromDate = "01/03/2024 00:00:00", .toDate = "31/03/2024 23:59:59", .Authorization = "Bearer " & token}

        Dim answer = Json("GET", Url & "getDataForStatistics", headers:=headers)
        Assert.Equal("200", answer("metadata")("code").ToString())
        ' module_wise_kpi holds one entry per module; unfiltered, visits come first and admissions
        ' second.
        Dim kpi = answer("result")(0)("module_wise_kpi")
        Assert.Equal("City Hospital", answer("result")(0)("health_facility_name").ToString())
        Assert.Equal(visit, kpi(0)("patient_details")(0)("visit_id").ToString())
        Assert.Equal(ip, kpi(1)("patient_details")(0)("admission_number").ToString())

        ' module_code is a JSON array inside a header string; Substring(2, 2) takes the code
        ' between the bracket and quote, e.g. ["01"] gives 01, and the answer must then hold that
        ' one module only. txn_id must come back unchanged.
        For Each modules In {"[""01""]", "[""02""]"}
            Dim filtered = Json("GET", Url & "getDataForStatistics", headers:=New Dictionary(Of String, String) From {
                {"hfidABDM", abdm}, {"fromDate", "01/03/2024 00:00:00"}, {"toDate", "31/03/2024 23:59:59"}, {"Authorization", "Bearer " & token},
                {"txn_id", "T-77"}, {"module_code", modules}})
            Assert.Equal("T-77", filtered("result")(0)("txn_id").ToString())
            Assert.Equal(modules.Substring(2, 2), filtered("result")(0)("module_wise_kpi").Single()("module_code").ToString())
        Next

        ' A wrong token gives metadata code 206 and a range with no rows gives 204; both still
        ' arrive as JSON answers.
        Dim wrongToken = Json("GET", Url & "getDataForStatistics", headers:=New With {.hfidABDM = abdm, .fromDate = "01/03/2024 00:00:00", .toDate = "31/03/2024 23:59:59", .Authorization = "Bearer WRONG"})
        Assert.Equal("206", wrongToken("metadata")("code").ToString())
        Dim noRows = Json("GET", Url & "getDataForStatistics", headers:=New With {.hfidABDM = abdm, .fromDate = "01/04/2024 00:00:00", .toDate = "30/04/2024 23:59:59", .Authorization = "Bearer " & token})
        Assert.Equal("204", noRows("metadata")("code").ToString())
    End Sub

    <Fact>
    Public Sub AWrongTokenGetsNoFacilityDetails()
        Dim hospital = Unique("H"), abdm = Unique("ABDM")
        Sql("INSERT INTO MULTIHOSPITAL (MH_CODE, MHC_DESC, MHC_HFIDABDM) VALUES (@p0, 'City Hospital', @p1)", hospital, abdm)
        Dim answer = Json("GET", Url & "getDataForStatistics", headers:=New With {.hfidABDM = abdm, .fromDate = "01/03/2024 00:00:00", .toDate = "31/03/2024 23:59:59",
            .Authorization = "Bearer WRONG"})
        Assert.Equal("206", answer("metadata")("code").ToString())
        ' With ?. a missing field yields Nothing, so this also passes when no name is sent at all;
        ' it fails only if the facility's name comes back for a wrong token.
        Assert.NotEqual("City Hospital", answer("result")(0)("health_facility_name")?.ToString())
    End Sub
End Class

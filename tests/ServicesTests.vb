''' <summary>
''' Service (Services.asmx): its web methods read an Oracle database through OleDb, which Mono does
''' not implement. A call answers with a SOAP fault that says so, and the host stays up.
''' </summary>
Public Class ServicesTests

    <Fact>
    Public Sub AWebMethodAnswersWithAFaultAndTheHostStaysUp()
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                       "<CheckUserAvailable xmlns=""http://tempuri.org/""><sAuthenticationId>x</sAuthenticationId><sUserName>ADMIN</sUserName>" &
                       "<bSuccess>false</bSuccess><Ermsg></Ermsg></CheckUserAvailable></soap:Body></soap:Envelope>"
        For i = 1 To 3
            Dim response = Send("POST", "/Services.asmx", envelope, New With {.SOAPAction = """http://tempuri.org/CheckUserAvailable"""})
            Assert.Equal(Net.HttpStatusCode.InternalServerError, response.StatusCode)
            Assert.Contains("OleDb is not implemented", response.Content.ReadAsStringAsync().Result)
        Next
        Assert.True(Send("GET", "/Services.asmx?WSDL").IsSuccessStatusCode)
    End Sub

End Class

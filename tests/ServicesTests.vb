''' <summary>
''' Service (Services.asmx): its web methods check the authentication id, then read an Oracle
''' database through OleDb (ClassDbFunctions), which can't be had here: a call with the right id
''' answers that it failed, and the host stays up.
''' </summary>
Public Class ServicesTests

    Private Shared Function CheckUserAvailable(authenticationId As String) As String
        Dim envelope = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                       "<CheckUserAvailable xmlns=""http://tempuri.org/""><sAuthenticationId>" & authenticationId & "</sAuthenticationId><sUserName>ADMIN</sUserName>" &
                       "<bSuccess>false</bSuccess><Ermsg></Ermsg></CheckUserAvailable></soap:Body></soap:Envelope>"
        Dim response = Send("POST", "/Services.asmx", envelope, New With {.SOAPAction = """http://tempuri.org/CheckUserAvailable"""})
        Assert.True(response.IsSuccessStatusCode)
        Return response.Content.ReadAsStringAsync().Result
    End Function

    <Fact>
    Public Sub AWrongAuthenticationIdIsRefused()
        Dim answer = CheckUserAvailable("x")
        Assert.Contains("<bSuccess>false</bSuccess><Ermsg>Authentication Id Mismatchecd...</Ermsg>", answer)
    End Sub

    <Fact>
    Public Sub TheDatabaseCallFailsAndTheHostStaysUp()
        For i = 1 To 3
            Dim answer = CheckUserAvailable("YOUR_AUTHENTICATION_ID")
            Assert.Contains("<bSuccess>false</bSuccess>", answer)
            Assert.DoesNotContain("<Ermsg></Ermsg>", answer)
        Next
        Assert.True(Send("GET", "/Services.asmx?WSDL").IsSuccessStatusCode)
    End Sub

End Class

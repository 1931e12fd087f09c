''' <summary>
''' Service (Services.asmx): its web methods check the authentication id, then read an Oracle
''' database through OleDb (ClassDbFunctions), which can't be had here: a call with the right id
''' answers that it failed, and the host stays up.
''' </summary>
Public Class ServicesTests

    Private Shared Function CheckUserAvailable(authenticationId As String) As String
        Return SoapText("/Services.asmx", "CheckUserAvailable", "sAuthenticationId", authenticationId, "sUserName", "ADMIN", "bSuccess", "false", "Ermsg", "")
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

''' <summary>
''' Service (Services.asmx): its web methods read an Oracle database through OleDb, which Mono does
''' not implement. A call answers with an error, and the host stays up.
''' </summary>
Public Class ServicesTests

    <Fact>
    Public Sub AWebMethodAnswersAndTheHostStaysUp()
        Dim response = Send("POST", "/Services.asmx/CheckUserAvailable", "sAuthenticationId=x&sUserName=ADMIN&bSuccess=false&Ermsg=")
        Assert.Equal(Net.HttpStatusCode.InternalServerError, response.StatusCode)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Assert.True(Send("GET", "/Services.asmx?WSDL").IsSuccessStatusCode)
    End Sub

End Class

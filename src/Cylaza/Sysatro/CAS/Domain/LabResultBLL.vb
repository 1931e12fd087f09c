Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class LabResultBLL

        ''' <summary>
        ''' How many ways the caller is known: an interface user with the name and authorisation id
        ''' (LABAPIUSER; the REST services pass the userToken and app-token headers), and the app
        ''' whose token (APPTOKEN) the authorisation id is when the name is empty or a token that a
        ''' user of that same app got at login (USERTOKEN); 0 when neither.
        ''' </summary>
        Public Function AuthenticateUser(ByVal sUserName As String, ByVal sAuthorisationId As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT (SELECT COUNT(*) FROM LABAPIUSER WHERE LAU_USERNAME = @p0 AND LAU_AUTHKEY = @p1) + " &
                                                 "(SELECT COUNT(*) FROM (SELECT DISTINCT A.AT_APPID FROM APPTOKEN A WHERE A.AT_TOKEN = @p1 " &
                                                 "AND (@p0 = '' OR EXISTS (SELECT 1 FROM USERTOKEN U WHERE U.UT_TOKEN = @p0 AND U.UT_APPID = A.AT_APPID))) T)",
                                                 sUserName & "", sAuthorisationId & ""))
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class LabResultBLL

        ''' <summary>
        ''' 1 when sAppToken is the token of an app (APPTOKEN) and sUserToken, when given, a token
        ''' that a user of that same app got at login (USERTOKEN); else 0.
        ''' </summary>
        Public Function AuthenticateUser(ByVal sUserToken As String, ByVal sAppToken As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM (SELECT DISTINCT A.AT_APPID FROM APPTOKEN A WHERE A.AT_TOKEN = @p0 " &
                                                 "AND (@p1 = '' OR EXISTS (SELECT 1 FROM USERTOKEN U WHERE U.UT_TOKEN = @p1 AND U.UT_APPID = A.AT_APPID))) T",
                                                 sAppToken & "", sUserToken & ""))
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class LabResultBLL

        ''' <summary>
        ''' How many interface users have the name and authorisation id (the REST services pass the
        ''' userToken and app-token headers).
        ''' </summary>
        Public Function AuthenticateUser(ByVal sUserName As String, ByVal sAuthorisationId As String) As Object
            Return DataAccess.ExecuteScalar("SELECT COUNT(*) FROM LABAPIUSER WHERE LAU_USERNAME = @p0 AND LAU_AUTHKEY = @p1", sUserName, sAuthorisationId)
        End Function

    End Class

End Namespace

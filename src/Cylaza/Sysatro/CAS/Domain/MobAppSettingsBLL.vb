Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The tokens of the mobile apps: an app's own token in APPTOKEN, the token a user gets at login
    ''' in USERTOKEN, each under the app's id (the caller's form name).
    ''' </summary>
    Public Class MobAppSettingsBLL

        ''' <summary>
        ''' sTokenType is "AppToken" or "UserToken". An empty sAppId or sUserCode matches any.
        ''' </summary>
        Public Function VerifyAppToken(ByVal sAppId As String, ByVal sToken As String, ByVal sTokenType As String, ByVal sUserCode As String) As Boolean
            Dim sSql As String
            If sTokenType = "AppToken" Then
                sSql = "SELECT COUNT(*) FROM APPTOKEN WHERE AT_TOKEN = @p0 AND (@p1 = '' OR AT_APPID = @p1)"
            Else
                sSql = "SELECT COUNT(*) FROM USERTOKEN WHERE UT_TOKEN = @p0 AND (@p1 = '' OR UT_APPID = @p1) AND (@p2 = '' OR US_CODE = @p2)"
            End If
            Return DataAccess.ExecuteScalar(sSql, sToken & "", sAppId & "", sUserCode & "") > 0
        End Function

        Public Sub InsertAppToken(ByVal sAppId As String, ByVal sUserToken As String, ByVal sUserCode As String)
            DataAccess.ExecuteNonQuery("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN, US_CODE) VALUES (@p0, @p1, @p2)", sAppId, sUserToken, sUserCode)
        End Sub

        Public Sub RemoveUserToken(ByVal sAppId As String, ByVal sUserToken As String, ByVal sUserCode As String)
            DataAccess.ExecuteNonQuery("DELETE FROM USERTOKEN WHERE UT_APPID = @p0 AND UT_TOKEN = @p1 AND US_CODE = @p2", sAppId, sUserToken, sUserCode & "")
        End Sub

        ''' <summary>
        ''' The hospitals (MH_CODE, MHC_DESC) the user may see in USERHOSPITAL, only sHospitalCode
        ''' when one is given, at most iMaxRows.
        ''' </summary>
        Public Function GetHospitalList(ByVal sUserCode As String, ByVal sHospitalCode As String, ByVal iMaxRows As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT M.MH_CODE AS ""MH_CODE"", M.MHC_DESC AS ""MHC_DESC"" FROM MULTIHOSPITAL M " &
                                           "JOIN USERHOSPITAL U ON U.MH_CODE = M.MH_CODE WHERE U.US_CODE = @p0 AND (@p1 = '' OR M.MH_CODE = @p1) " &
                                           "ORDER BY M.MH_CODE LIMIT @p2", sUserCode, sHospitalCode & "", iMaxRows)
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Public Class PortalUserBLL

        ''' <summary>
        ''' sTokenType is "AppToken" or "UserToken"; the token of any app counts.
        ''' </summary>
        Public Function VerifyAppToken(ByVal sToken As String, ByVal sTokenType As String) As Boolean
            Return New MobAppSettingsBLL().VerifyAppToken("", sToken, sTokenType, "")
        End Function

        Public Function InsertTransactionLog(ByVal oLog As MobappTransactionLog) As MobappTransactionLog
            DataAccess.ExecuteNonQuery("INSERT INTO MOBAPPTRANSACTIONLOG (APINAME, DESCRIPTION, MODULENAME, SUBMODULE, APPID, APPVERSION, CLIENTOS, " &
                                       "DEVICENAME, MH_CODE, DO_CODE, US_CODE, PUNSLONO, MEMBERID, PT_NO, HEADERDATA) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                                       oLog.APINAME, oLog.DESCRIPTION, oLog.MODULENAME, oLog.SUBMODULE, oLog.AppID, oLog.AppVersion, oLog.CLIENTOS,
                                       oLog.DeviceName, oLog.MH_CODE, oLog.DO_CODE, oLog.US_CODE, oLog.PUNSLONO, oLog.memberId, oLog.ptNo, oLog.headerData)
            Return oLog
        End Function

        ''' <summary>
        ''' The hospital's default salutation (SALUTATION with SAC_DEFAULT Y); "" when it has none.
        ''' </summary>
        Public Function GetDefaultSaCode(ByVal sMhCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT SA_CODE FROM SALUTATION WHERE MH_CODE = @p0 AND SAC_DEFAULT = 'Y' ORDER BY SA_CODE LIMIT 1", sMhCode) & ""
        End Function

    End Class

End Namespace

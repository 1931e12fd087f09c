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

        ''' <summary>The settings row of a mobile app (MOBAPPSETTINGS).</summary>
        Public Function GetMobAppSettings(ByVal sAppId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT MSC_APPID AS ""MSC_APPID"", COALESCE(MSC_PASSPROTECTED, 'N') AS ""MSC_PASSPROTECTED"", COALESCE(MSC_HOSTIPADDRESS, '') AS ""MSC_HOSTIPADDRESS"", " &
                                           "COALESCE(MSC_ENABLEADMITONLY, 'N') AS ""MSC_ENABLEADMITONLY"" FROM MOBAPPSETTINGS WHERE MSC_APPID = @p0", sAppId & "")
        End Function

        ''' <summary>Records that the user opened the app in the hospital (DOCTORLOGIN).</summary>
        Public Function AddDoctorLogin(ByVal sUserCode As String, ByVal sHospitalCode As String) As Boolean
            Return DataAccess.ExecuteNonQuery("INSERT INTO DOCTORLOGIN (US_CODE, MH_CODE) VALUES (@p0, @p1)", sUserCode & "", sHospitalCode & "") = 1
        End Function

        ''' <summary>The OP visit of the patient: its doctor, date and hospital, and the visit number as the consultation key.</summary>
        Public Function consultDetails(ByVal sPatientId As String, ByVal sVisitSlNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", to_char(V.VSD_DATE, 'DD/MM/YYYY') AS ""VisitDate"", V.MH_CODE AS ""mh_code"", V.VSC_SLNO AS ""opn_key"" " &
                                           "FROM VISITMAST V JOIN VISITDETL D ON D.VSC_SLNO = V.VSC_SLNO WHERE D.PT_NO = @p0 AND V.VSC_SLNO = @p1", sPatientId & "", sVisitSlNo & "")
        End Function

        ''' <summary>The customers (insurance companies) of the hospital, by name or code, a page of them.</summary>
        Public Function GetInsuranceList(ByVal sSearchTerm As String, ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT CU_CODE AS ""CU_CODE"", CUC_NAME AS ""CUC_NAME"" FROM CUSTOMER WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (COALESCE(@p1, '') = '' OR CUC_NAME ILIKE '%' || @p1 || '%' OR CU_CODE ILIKE @p1 || '%') ORDER BY CUC_NAME " &
                                           "LIMIT CASE WHEN @p2 > 0 THEN @p2 END OFFSET CASE WHEN @p2 > 0 AND @p3 > 1 THEN (@p3 - 1) * @p2 ELSE 0 END",
                                           sHospitalCode & "", sSearchTerm & "", iListCount, iPageIndex)
        End Function

    End Class

End Namespace

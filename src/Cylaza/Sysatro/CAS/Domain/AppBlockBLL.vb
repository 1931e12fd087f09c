Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class AppBlockBLL

        ''' <summary>
        ''' The doctor's blocked appointments at the hospital from dFrom to dTo: ab_doctorcode,
        ''' ab_sessioncode, ab_appfrom, ab_appto, ab_appnfrom and ab_appnto (the times as HHmm
        ''' numbers), apc_blocktype, apn_fromtoken, apn_totoken.
        ''' </summary>
        Public Function GetAppSlotBlockingForDoctor(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT AB_DOCTORCODE AS ""AB_DoctorCode"", AB_SESSIONCODE AS ""AB_SessionCode"", AB_APPFROM AS ""ab_appfrom"", " &
                                           "AB_APPTO AS ""ab_appto"", to_char(AB_APPFROM, 'HH24MI')::int AS ""ab_appnfrom"", to_char(AB_APPTO, 'HH24MI')::int AS ""ab_appnto"", " &
                                           "APC_BLOCKTYPE AS ""APC_BLOCKTYPE"", APN_FROMTOKEN AS ""APN_FROMTOKEN"", APN_TOTOKEN AS ""APN_TOTOKEN"" FROM APPBLOCK " &
                                           "WHERE MH_CODE = @p0 AND AB_DOCTORCODE = @p1 AND AB_DATE::date BETWEEN @p2::date AND @p3::date ORDER BY AB_SLNO",
                                           sHospitalCode & "", sDoctorCode & "", dFrom.Date, dTo.Date)
        End Function

    End Class

End Namespace

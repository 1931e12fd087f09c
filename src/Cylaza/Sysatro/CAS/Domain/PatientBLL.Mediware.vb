Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class PatientBLL

        ''' <summary>
        ''' The patients with that name (any case), birth date and mobile number: PT_NO, PTC_EMAIL
        ''' (null when he has none), HOC_NAME (the name of his hospital).
        ''' </summary>
        Public Function GetPatientMRDNumber(ByVal sName As String, ByVal dDob As Date, ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", NULLIF(P.PTC_EMAIL, '') AS ""PTC_EMAIL"", " &
                                           "COALESCE(M.MHC_DESC, (SELECT H.HOC_DESC FROM HOSPITAL H ORDER BY H.HO_CODE LIMIT 1), '') AS ""HOC_NAME"" " &
                                           "FROM PATIENT P LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = P.MH_CODE " &
                                           "WHERE UPPER(TRIM(P.PTC_PTNAME)) = UPPER(TRIM(@p0)) AND P.PTD_DOB::date = @p1::date AND P.PTC_MOBILE = TRIM(@p2) ORDER BY P.PT_NO",
                                           sName & "", dDob, sMobileNo & "")
        End Function

        ''' <summary>
        ''' The patient: PT_NO, PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, PTC_MOBILE.
        ''' </summary>
        Public Function GetPatientDetl(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", PTC_LOADD1 AS ""PTC_LOADD1"", PTC_LOADD2 AS ""PTC_LOADD2"", " &
                                           "PTC_LOADD3 AS ""PTC_LOADD3"", PTC_MOBILE AS ""PTC_MOBILE"" FROM PATIENT WHERE PT_NO = @p0", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The patient's last visit (not cancelled): VSD_DATE (dd/MM/yyyy), DOC_NAME, DPC_DESC
        ''' (the doctor's department).
        ''' </summary>
        Public Function GetPatientLastVisit(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(M.VSD_DATE, 'DD/MM/YYYY') AS ""VSD_DATE"", D.DOC_NAME AS ""DOC_NAME"", P.DPC_DESC AS ""DPC_DESC"" " &
                                           "FROM VISITDETL V JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO LEFT JOIN DOCTOR D ON D.DO_CODE = V.DO_CODE " &
                                           "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE WHERE V.PT_NO = @p0 AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                                           "ORDER BY M.VSD_DATE DESC LIMIT 1", sPatientNo & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class LabResultBLL

        ''' <summary>
        ''' The results of the patient's last lab bill that has any: TSD_SMPACCEPTEDDT, PDC_DESC,
        ''' TSC_NORMTYPE (N for a number result), TSC_RESULT, TSN_RESULT, TESTREMARKS.
        ''' </summary>
        Public Function GetLastLabResultDetl(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(R.LRD_SMPACCEPTEDDT, 'DD/MM/YYYY HH24:MI') AS ""TSD_SMPACCEPTEDDT"", M.PDC_DESC AS ""PDC_DESC"", " &
                                           "COALESCE(R.LRC_NORMTYPE, 'C') AS ""TSC_NORMTYPE"", R.LRC_RESULT AS ""TSC_RESULT"", R.LRN_RESULT AS ""TSN_RESULT"", " &
                                           "R.LRC_REMARKS AS ""TESTREMARKS"" FROM LABRESULT R LEFT JOIN PROCEDUREMAST M ON M.PD_CODE = R.PD_CODE " &
                                           "WHERE R.BL_SLNO = (SELECT B.BL_SLNO FROM BILLMAST B WHERE B.PT_NO = @p0 AND B.BLC_TYPE = 'LB' AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' " &
                                           "AND EXISTS (SELECT 1 FROM LABRESULT X WHERE X.BL_SLNO = B.BL_SLNO AND X.LRC_RESULT IS NOT NULL) ORDER BY B.BLD_DATE DESC LIMIT 1) " &
                                           "AND R.LRC_RESULT IS NOT NULL ORDER BY R.LR_SLNO", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The tests of the patient's lab and radiology bills and whether each has its result:
        ''' PROC (the test), STATUS ("Result Ready" or "Pending").
        ''' </summary>
        Public Function GetResultReadyLabRad(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE(M.PDC_DESC, T.PD_CODE) AS ""PROC"", CASE WHEN T.RESULT IS NULL THEN 'Pending' ELSE 'Result Ready' END AS ""STATUS"" " &
                                           "FROM (SELECT R.BL_SLNO, R.PD_CODE, R.LRC_RESULT AS RESULT, R.LR_SLNO::text AS CNT FROM LABRESULT R UNION ALL " &
                                           "SELECT R.BL_SLNO, R.PD_CODE, R.RRC_RESULT, R.RRC_CNT FROM RADIOLOGYRESULT R) T JOIN BILLMAST B ON B.BL_SLNO = T.BL_SLNO " &
                                           "LEFT JOIN PROCEDUREMAST M ON M.PD_CODE = T.PD_CODE WHERE B.PT_NO = @p0 AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' " &
                                           "ORDER BY B.BLD_DATE DESC, T.BL_SLNO, T.CNT", sPatientNo & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class BillingBLL

        ''' <summary>
        ''' The tests that have a result on the lab bill sBillNo of that day at the hospital, of
        ''' the patient sPatientNo (or, without a number, of the patient named sPatientName, any
        ''' case): PD_CODE, BMC_SLNO (the bill's serial).
        ''' </summary>
        Public Function GetLabBillDetails(ByVal sBillNo As String, ByVal dBillDate As Date, ByVal sPatientNo As String, ByVal sPatientName As String,
                                          ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.PD_CODE AS ""PD_CODE"", B.BL_SLNO AS ""BMC_SLNO"" FROM LABRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BL_SLNO " &
                                           "LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO WHERE B.BLC_BILLNO = @p0 AND B.BLD_DATE::date = @p1::date AND B.MH_CODE = @p4 " &
                                           "AND B.BLC_TYPE = 'LB' AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' AND R.LRC_RESULT IS NOT NULL " &
                                           "AND (CASE WHEN @p2 <> '' THEN B.PT_NO = @p2 ELSE UPPER(TRIM(COALESCE(B.BLC_PTNAME, P.PTC_PTNAME))) = UPPER(TRIM(@p3)) END) " &
                                           "ORDER BY R.LR_SLNO", (sBillNo & "").Trim, dBillDate.Date, (sPatientNo & "").Trim, sPatientName & "", (sHospitalCode & "").Trim)
        End Function

    End Class

End Namespace

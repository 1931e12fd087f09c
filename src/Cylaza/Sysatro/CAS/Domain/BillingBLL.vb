Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class BillingBLL

        ''' <summary>
        ''' The bill sBillNo of the patient sPatientNo made out to the mobile number sMobileNo:
        ''' MH_CODE, BMC_SLNO, BMC_MOBILENO, PTC_NAME. No row when any of the three does not match.
        ''' </summary>
        Public Function GetPatientDetailsFromBillno(ByVal sPatientNo As String, ByVal sBillNo As String, ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.MH_CODE AS ""MH_CODE"", B.BL_SLNO AS ""BMC_SLNO"", B.BLC_MOBILENO AS ""BMC_MOBILENO"", " &
                                           "COALESCE(B.BLC_PTNAME, P.PTC_PTNAME) AS ""PTC_NAME"" FROM BILLMAST B LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO " &
                                           "WHERE B.PT_NO = @p0 AND B.BLC_BILLNO = @p1 AND B.BLC_MOBILENO = @p2 AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y'",
                                           sPatientNo & "", sBillNo & "", sMobileNo & "")
        End Function

    End Class

End Namespace

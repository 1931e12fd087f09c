Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members PatientAPI calls.
    Partial Public Class PrescriptionBLL

        ''' <summary>
        ''' The patient's OP prescriptions (PRESCRIPTIONMAST) with their visits, from dFrom to dTo
        ''' (all when dFrom is not given), at the hospital, of the doctor, the last first, iListCount
        ''' a page from page iPageIndex (1 the first; all when either is under 1): PR_SLNO,
        ''' PRD_DATE, vsc_slno, OPN_KEY (the visit's consultation), vsd_date, pt_no, the doctor's
        ''' and the hospital's columns.
        ''' </summary>
        Public Function GetPrescriptionListForApi(ByVal sPatientNo As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sHospitalCode As String, ByVal sDoctorCode As String,
                                                  ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Dim sPage As String = If(iListCount > 0 AndAlso iPageIndex > 0, " LIMIT " & iListCount & " OFFSET " & (iPageIndex - 1) * iListCount, "")
            Return DataAccess.GetDataTable("SELECT R.PR_SLNO AS ""PR_SLNO"", R.PRD_DATE AS ""PRD_DATE"", R.VSC_SLNO AS ""vsc_slno"", R.VSC_SLNO AS ""OPN_KEY"", " &
                                           "to_char(COALESCE(V.VSD_DATE, R.PRD_DATE), 'DD/MM/YYYY') AS ""vsd_date"", R.PT_NO AS ""pt_no"", D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", " &
                                           "D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", D.DOC_IMAGEPATH AS ""doc_imagepath"", D.DON_AVGREVIEW AS ""don_avgreview"", " &
                                           "D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""SPC_DESC"", M.MH_CODE AS ""MH_CODE"", " &
                                           "M.MHC_DESC AS ""MHC_DESC"", M.MHC_ADDRESS AS ""MHC_ADD1"" FROM PRESCRIPTIONMAST R LEFT JOIN VISITMAST V ON V.VSC_SLNO = R.VSC_SLNO " &
                                           "LEFT JOIN DOCTOR D ON D.DO_CODE = R.DO_CODE LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = R.MH_CODE " &
                                           "WHERE R.PT_NO = @p0 AND (@p1::timestamp IS NULL OR R.PRD_DATE::date BETWEEN @p1::date AND @p2::date) AND (@p3 = '' OR R.MH_CODE = @p3) " &
                                           "AND (@p4 = '' OR R.DO_CODE = @p4) ORDER BY R.PRD_DATE DESC, R.PR_SLNO DESC" & sPage,
                                           sPatientNo & "", If(dFrom = Date.MinValue, CObj(DBNull.Value), dFrom), If(dTo = Date.MinValue, Date.MaxValue, dTo), sHospitalCode & "", sDoctorCode & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class DoctorBLL

        ''' <summary>
        ''' The doctor with his department: DO_CODE, DOC_NAME, DOC_ALIAS, DOC_QUAL, SP_CODE, DP_CODE,
        ''' DPC_DESC; no row for an unknown code.
        ''' </summary>
        Public Function GetDoctorInfo(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", " &
                                           "D.SP_CODE AS ""SP_CODE"", D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""DPC_DESC"" FROM DOCTOR D LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE " &
                                           "WHERE D.DO_CODE = @p0", sDoctorCode & "")
        End Function

        ''' <summary>Each doctor (DocCode) with his department (DEPARTMENTCODE).</summary>
        Public Function GetDoctorDepartment() As DataTable
            Return DataAccess.GetDataTable("SELECT DO_CODE AS ""DocCode"", DP_CODE AS ""DEPARTMENTCODE"" FROM DOCTOR ORDER BY DO_CODE")
        End Function

        ''' <summary>The department code of a doctor, "" when he has none.</summary>
        Public Function GetDoctorDepartment(ByVal sDoctorCode As String, ByVal bCodeOnly As Boolean) As String
            Return DataAccess.ExecuteScalar("SELECT DP_CODE FROM DOCTOR WHERE DO_CODE = @p0", sDoctorCode & "") & ""
        End Function

        ''' <summary>
        ''' The doctors whose code is sDoctorCode (any when empty) and whose name holds sDoctorName
        ''' (any case; any when empty): DO_CODE, DOC_NAME, DPC_DESC.
        ''' </summary>
        Public Function GetDoctorInfoList(ByVal sDoctorCode As String, ByVal sDoctorName As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", P.DPC_DESC AS ""DPC_DESC"" FROM DOCTOR D " &
                                           "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE WHERE (@p0 = '' OR D.DO_CODE = @p0) " &
                                           "AND (@p1 = '' OR D.DOC_NAME ILIKE '%' || @p1 || '%') ORDER BY D.DOC_NAME, D.DO_CODE",
                                           (sDoctorCode & "").Trim, (sDoctorName & "").Trim)
        End Function

        ''' <summary>
        ''' The doctor's day today: APMNTCNT (his booked appointments) and VISITCNT (his visits).
        ''' </summary>
        Public Function GetAppConsult(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT (SELECT COUNT(*) FROM APPBOOKING A WHERE A.APBK_DOCTORCODE = @p0 AND A.APBK_APPCANCEL = 'N' " &
                                           "AND A.APBK_APPDATE::date = current_date) AS ""APMNTCNT"", (SELECT COUNT(*) FROM VISITDETL V JOIN VISITMAST M " &
                                           "ON M.VSC_SLNO = V.VSC_SLNO WHERE V.DO_CODE = @p0 AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                                           "AND M.VSD_DATE::date = current_date) AS ""VISITCNT""", sDoctorCode & "")
        End Function

        ''' <summary>
        ''' The doctor's surgeries today: SURGCNT.
        ''' </summary>
        Public Function GetSurgeryCount(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COUNT(*) AS ""SURGCNT"" FROM SURGERY WHERE DO_CODE = @p0 AND SUD_DATE::date = current_date", sDoctorCode & "")
        End Function

        ''' <summary>
        ''' The doctor's patients admitted now (not discharged): ADMITCNT.
        ''' </summary>
        Public Function getAdmittedPatient(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COUNT(*) AS ""ADMITCNT"" FROM IPADMISSION WHERE DO_CODE = @p0 AND IPD_DISC IS NULL", sDoctorCode & "")
        End Function

        ''' <summary>
        ''' The panic values among the results of the doctor's lab bills: PT_NO, PTC_PTNAME,
        ''' PDC_DESC, TSC_NORMTYPE, TSC_RESULT, TSC_NORMAL, TSN_RESULT, TSN_FROM_NORM, TSN_TO_NORM.
        ''' </summary>
        Public Function GetPanicValueDetails(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", M.PDC_DESC AS ""PDC_DESC"", " &
                                           "COALESCE(R.LRC_NORMTYPE, 'N') AS ""TSC_NORMTYPE"", R.TSC_RESULT AS ""TSC_RESULT"", R.LRC_NORMAL AS ""TSC_NORMAL"", " &
                                           "R.TSN_RESULT AS ""TSN_RESULT"", R.LRN_FROMNORM AS ""TSN_FROM_NORM"", R.LRN_TONORM AS ""TSN_TO_NORM"" " &
                                           "FROM LABRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BMC_SLNO LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO " &
                                           "LEFT JOIN PROCEDUREMAST M ON M.PD_CODE = R.PD_CODE " &
                                           "WHERE B.DO_CODE = @p0 AND R.LRC_PANIC = 'Y' AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' ORDER BY R.TSD_DATE DESC, R.LR_SLNO", sDoctorCode & "")
        End Function

        ''' <summary>
        ''' The doctor's VIP patients (PTC_VIP Y) admitted now (IPOP "IP") or visiting today
        ''' ("OP"): PT_NO, PTC_PTNAME, PATIENTTYPE ("VIP"), IPOP.
        ''' </summary>
        Public Function GetVIPPatientDetails(ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", 'VIP' AS ""PATIENTTYPE"", T.IPOP AS ""IPOP"" FROM (" &
                                           "SELECT I.PT_NO, 'IP' AS IPOP FROM IPADMISSION I WHERE I.DO_CODE = @p0 AND I.IPD_DISC IS NULL UNION " &
                                           "SELECT V.PT_NO, 'OP' FROM VISITDETL V JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO WHERE V.DO_CODE = @p0 " &
                                           "AND M.VSD_DATE::date = current_date AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y') T " &
                                           "JOIN PATIENT P ON P.PT_NO = T.PT_NO WHERE P.PTC_VIP = 'Y' ORDER BY T.IPOP, P.PT_NO", sDoctorCode & "")
        End Function

    End Class

End Namespace

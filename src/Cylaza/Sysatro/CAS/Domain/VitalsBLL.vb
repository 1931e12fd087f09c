Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The vitals each department shows (DEPTVITALS) and their normal and panic ranges (VITALNORMS).</summary>
    Partial Public Class VitalsBLL

        ''' <summary>The vitals of a department in their order; the active ones for OP or IP when asked.</summary>
        Public Function GetDeptVitalsMappingData(ByVal sDepartmentCode As String, ByVal bOpOnly As Boolean, ByVal bIpOnly As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT DVC_TYPE AS ""DVC_TYPE"", DVN_ORDER AS ""DVN_ORDER"", COALESCE(DVC_OPACTIVE, 'Y') AS ""DVC_OPACTIVE"", COALESCE(DVC_IPACTIVE, 'Y') AS ""DVC_IPACTIVE"" " &
                                           "FROM DEPTVITALS WHERE DP_CODE = @p0 AND (NOT @p1 OR COALESCE(DVC_OPACTIVE, 'Y') = 'Y') AND (NOT @p2 OR COALESCE(DVC_IPACTIVE, 'Y') = 'Y') ORDER BY DVN_ORDER",
                                           sDepartmentCode & "", bOpOnly, bIpOnly)
        End Function

        ''' <summary>
        ''' The ranges for the in-patient: the VITALNORMS row of his sex and age (years) when one
        ''' fits, else the general row (no sex, no ages).
        ''' </summary>
        Public Function GetVitalsRange(ByVal sIpNo As String, ByVal sSex As String, ByVal sAge As String, ByVal sAgeType As String, ByVal sVisitType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT N.TEMP_NORM_MIN AS ""TEMP_NORM_MIN"", N.TEMP_NORM_MAX AS ""TEMP_NORM_MAX"", N.TEMP_PANIC_MIN AS ""TEMP_PANIC_MIN"", N.TEMP_PANIC_MAX AS ""TEMP_PANIC_MAX"", N.PULSE_NORM_MIN AS ""PULSE_NORM_MIN"", N.PULSE_NORM_MAX AS ""PULSE_NORM_MAX"", N.PULSE_PANIC_MIN AS ""PULSE_PANIC_MIN"", N.PULSE_PANIC_MAX AS ""PULSE_PANIC_MAX"", N.RESP_NORM_MIN AS ""RESP_NORM_MIN"", N.RESP_NORM_MAX AS ""RESP_NORM_MAX"", N.RESP_PANIC_MIN AS ""RESP_PANIC_MIN"", N.RESP_PANIC_MAX AS ""RESP_PANIC_MAX"", N.SBP_NORM_MIN AS ""SBP_NORM_MIN"", N.SBP_NORM_MAX AS ""SBP_NORM_MAX"", N.SBP_PANIC_MIN AS ""SBP_PANIC_MIN"", N.SBP_PANIC_MAX AS ""SBP_PANIC_MAX"", N.DBP_NORM_MIN AS ""DBP_NORM_MIN"", N.DBP_NORM_MAX AS ""DBP_NORM_MAX"", N.DBP_PANIC_MIN AS ""DBP_PANIC_MIN"", N.DBP_PANIC_MAX AS ""DBP_PANIC_MAX"", N.WEIGHT_MIN AS ""WEIGHT_MIN"", N.WEIGHT_MAX AS ""WEIGHT_MAX"", N.WEIGHT_PANIC_MIN AS ""WEIGHT_PANIC_MIN"", N.WEIGHT_PANIC_MAX AS ""WEIGHT_PANIC_MAX"", N.HEIGHT_MIN AS ""HEIGHT_MIN"", N.HEIGHT_MAX AS ""HEIGHT_MAX"", N.HEIGHT_PANIC_MIN AS ""HEIGHT_PANIC_MIN"", N.HEIGHT_PANIC_MAX AS ""HEIGHT_PANIC_MAX"", N.SPO2_NORM_MIN AS ""SPO2_NORM_MIN"", N.SPO2_NORM_MAX AS ""SPO2_NORM_MAX"", N.SPO2_PANIC_MIN AS ""SPO2_PANIC_MIN"", N.SPO2_PANIC_MAX AS ""SPO2_PANIC_MAX"", N.HEADC_MIN AS ""HEADC_MIN"", N.HEADC_MAX AS ""HEADC_MAX"", N.HEADC_PANIC_MIN AS ""HEADC_PANIC_MIN"", N.HEADC_PANIC_MAX AS ""HEADC_PANIC_MAX"", N.VNN_APGAR_NORM_MIN AS ""VNN_APGAR_NORM_MIN"", N.VNN_APGAR_NORM_MAX AS ""VNN_APGAR_NORM_MAX"", N.VNN_APGAR_PANIC_MIN AS ""VNN_APGAR_PANIC_MIN"", N.VNN_APGAR_PANIC_MAX AS ""VNN_APGAR_PANIC_MAX"", N.VNN_ABDOMGIRTH_NORM_MIN AS ""VNN_ABDOMGIRTH_NORM_MIN"", N.VNN_ABDOMGIRTH_NORM_MAX AS ""VNN_ABDOMGIRTH_NORM_MAX"", N.VNN_ABDOMGIRTH_PANIC_MIN AS ""VNN_ABDOMGIRTH_PANIC_MIN"", N.VNN_ABDOMGIRTH_PANIC_MAX AS ""VNN_ABDOMGIRTH_PANIC_MAX"" FROM VITALNORMS N LEFT JOIN (SELECT P.PTC_SEX, P.PTN_YEARAGE FROM IPADMISSION I JOIN PATIENT P ON P.PT_NO = I.PT_NO WHERE I.IP_NO = @p0) X ON TRUE " &
                                           "WHERE (N.VNC_SEX IS NULL OR N.VNC_SEX = X.PTC_SEX) AND (N.VNN_AGEFROM IS NULL OR N.VNN_AGEFROM <= X.PTN_YEARAGE) AND (N.VNN_AGETO IS NULL OR N.VNN_AGETO >= X.PTN_YEARAGE) " &
                                           "ORDER BY (N.VNC_SEX IS NULL), (N.VNN_AGEFROM IS NULL), N.VN_SLNO LIMIT 1", sIpNo & "")
        End Function

    End Class

End Namespace

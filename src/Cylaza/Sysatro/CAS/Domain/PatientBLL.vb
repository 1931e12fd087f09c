Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientBLL

        ''' <summary>
        ''' The patients that match the criteria, whose fields are PatientDto's property names.
        ''' </summary>
        Public Function Retrieve(ByVal oCriteria As Criteria) As List(Of PatientDto)
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"PtNo", "PT_NO"}, {"PtdRenewDate", "PTD_RENEWDATE"}, {"SchemeCode", "SC_CODE"}, {"MultiHospitalCode", "MH_CODE"}}
            Dim values As New List(Of Object)
            Dim sSql As String = "SELECT PT_NO, PTD_RENEWDATE, SC_CODE, MH_CODE FROM PATIENT"
            If oCriteria IsNot Nothing AndAlso oCriteria.Conditions.Count > 0 Then
                sSql &= " WHERE " & HospitalBLL.CriteriaSql(oCriteria, columns, values)
            End If
            Dim lst As New List(Of PatientDto)
            For Each dr As DataRow In DataAccess.GetDataTable(sSql & " ORDER BY PT_NO", values.ToArray).Rows
                lst.Add(New PatientDto With {
                    .PtNo = dr("PT_NO") & "",
                    .PtdRenewDate = If(IsDBNull(dr("PTD_RENEWDATE")), Date.MinValue, dr("PTD_RENEWDATE")),
                    .SchemeCode = dr("SC_CODE") & "",
                    .MultiHospitalCode = dr("MH_CODE") & ""})
            Next
            Return lst
        End Function

        ''' <summary>
        ''' The patient sPatientNo: PT_NO, PatientName (with the salutation's alias), PTC_PTNAME,
        ''' PTC_MOBILE, PTC_EMAIL, PTC_LOPHONE, PTC_LOADD1, SalutationCode, sc_code (his scheme) and
        ''' scc_onlineappointmentfee (whether the scheme asks a fee for an online appointment). The other arguments are
        ''' not used by any caller (all pass "").
        ''' </summary>
        Public Function GetPatientById(ByVal sPatientNo As String, ByVal sArg2 As String, ByVal sArg3 As String, ByVal sArg4 As String, ByVal sArg5 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", TRIM(COALESCE(S.SAC_ALIAS || ' ', '') || P.PTC_PTNAME) AS ""PatientName"", " &
                                           "P.PTC_PTNAME AS ""PTC_PTNAME"", P.PTC_MOBILE AS ""PTC_MOBILE"", P.PTC_EMAIL AS ""PTC_EMAIL"", P.PTC_LOPHONE AS ""PTC_LOPHONE"", " &
                                           "P.PTC_LOADD1 AS ""PTC_LOADD1"", P.SA_CODE AS ""SalutationCode"", P.SC_CODE AS ""sc_code"", C.SCC_ONLINEAPPOINTMENTFEE AS ""scc_onlineappointmentfee"" " &
                                           "FROM PATIENT P LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE LEFT JOIN SCHEME C ON C.SC_CODE = P.SC_CODE " &
                                           "WHERE P.PT_NO = @p0", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The patients with the mobile number sMobileNo: PT_NO, PTC_PTNAME, PTC_SEX, ADDRESS,
        ''' PTC_LOPHONE, PTC_MOBILE, DOB (dd/MM/yyyy), AGE (years), SALUTATION.
        ''' </summary>
        Public Function getPatientInfoByMobileNumber(ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", P.PTC_SEX AS ""PTC_SEX"", " &
                                           "CONCAT_WS(', ', NULLIF(P.PTC_LOADD1, ''), NULLIF(P.PTC_LOADD2, ''), NULLIF(P.PTC_LOADD3, '')) AS ""ADDRESS"", " &
                                           "P.PTC_LOPHONE AS ""PTC_LOPHONE"", P.PTC_MOBILE AS ""PTC_MOBILE"", to_char(P.PTD_DOB, 'DD/MM/YYYY') AS ""DOB"", " &
                                           "COALESCE(date_part('year', age(P.PTD_DOB))::int, P.PTN_YEARAGE) AS ""AGE"", S.SAC_ALIAS AS ""SALUTATION"" " &
                                           "FROM PATIENT P LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE WHERE P.PTC_MOBILE = @p0 ORDER BY P.PT_NO", sMobileNo & "")
        End Function

    End Class

End Namespace

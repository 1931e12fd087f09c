Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members PatientAPI calls.
    Partial Public Class DischargeSummaryBLL

        ''' <summary>
        ''' The patient's admissions at the hospital (all when empty) with their doctor, of the
        ''' doctor when given, discharged from dFrom to dTo (either open when not given), the last
        ''' first, iListCount a page from page iPageIndex (all when either is under 1): IP_NO,
        ''' IPD_DATE and IPD_DISC (dd-MM-yyyy HH:mm:ss; "01-01-8000 23:59:59" while admitted),
        ''' IPC_STATUS and PATSTATUS (A admitted, D discharged), PTNO, PTC_PTNAME, DO_CODE,
        ''' Doc_Name, DOC_ALIAS, doc_qual, doc_mobile, doc_imagepath. sArg5 and sArg6 are not used
        ''' by any caller (all pass "N").
        ''' </summary>
        Public Function GetDischargeSummarydtl(ByVal sPatientNo As String, ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sArg5 As String,
                                               ByVal sArg6 As String, ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Dim sPage As String = If(iListCount > 0 AndAlso iPageIndex > 0, " LIMIT " & iListCount & " OFFSET " & (iPageIndex - 1) * iListCount, "")
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", to_char(I.IPD_DATE, 'DD-MM-YYYY HH24:MI:SS') AS ""IPD_DATE"", " &
                                           "to_char(COALESCE(I.IPD_DISCHARGEDATE, '8000-01-01 23:59:59'), 'DD-MM-YYYY HH24:MI:SS') AS ""IPD_DISC"", " &
                                           "CASE WHEN I.IPD_DISCHARGEDATE IS NULL THEN 'A' ELSE 'D' END AS ""IPC_STATUS"", CASE WHEN I.IPD_DISCHARGEDATE IS NULL THEN 'A' ELSE 'D' END AS ""PATSTATUS"", " &
                                           "I.PT_NO AS ""PTNO"", P.PTC_PTNAME AS ""PTC_PTNAME"", D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""Doc_Name"", D.DOC_ALIAS AS ""DOC_ALIAS"", " &
                                           "D.DOC_QUAL AS ""doc_qual"", D.DOC_MOBILE AS ""doc_mobile"", D.DOC_IMAGEPATH AS ""doc_imagepath"" FROM IPADMISSION I " &
                                           "LEFT JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE " &
                                           "WHERE I.PT_NO = @p0 AND (@p1 = '' OR I.DO_CODE = @p1) AND (@p4 = '' OR I.MH_CODE = @p4) " &
                                           "AND (@p2::timestamp IS NULL OR I.IPD_DISCHARGEDATE::date >= @p2::date) AND (@p3::timestamp IS NULL OR I.IPD_DISCHARGEDATE::date <= @p3::date) " &
                                           "ORDER BY I.IPD_DATE DESC" & sPage, sPatientNo & "", sDoctorCode & "",
                                           If(dFrom = Date.MinValue, CObj(DBNull.Value), dFrom), If(dTo = Date.MinValue, CObj(DBNull.Value), dTo), sHospitalCode & "")
        End Function

    End Class

End Namespace

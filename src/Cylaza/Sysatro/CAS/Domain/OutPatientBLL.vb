Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class OutPatientBLL

        ''' <summary>
        ''' The OP visits of the doctor at the session's hospital (Session("hoCode")) between the dates (VISITMAST, VISITDETL) with the patient,
        ''' the visit's status (VSC_STATUS), token, triage and consultation session; text never null.
        ''' </summary>
        Public Function GetOutPatientList(ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal s1 As String, ByVal sMode As String, ByVal s2 As String, ByVal s3 As String) As DataTable
            ' The date window runs from the start of dFrom to the end of dTo: @p1 is dFrom.Date
            ' and @p2 + 1 day is exclusive, so 5 to 5 March gives >= 5 March 00:00 and < 6 March
            ' 00:00. Only VSC_CANCEL null or exactly 'N' passes. The hospital is read from
            ' Session("hoCode") of HttpContext.Current, so the call needs a live request with
            ' session state. s1, sMode, s2 and s3 are never bound. A null status reads as 'V'.
            Return DataAccess.GetDataTable("SELECT V.VSC_SLNO AS ""VSC_SLNO"", D.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PATIENTNAME"", COALESCE((SELECT SA.SAC_ALIAS FROM SALUTATION SA WHERE SA.SA_CODE = P.SA_CODE), '') AS ""SAC_ALIAS"", " &
                                           "COALESCE(P.PTN_YEARAGE, 0) AS ""YEARAGE"", COALESCE(P.PTN_MONTHAGE, 0) AS ""MONTHAGE"", COALESCE(P.PTN_DAYAGE, 0) AS ""DAYAGE"", COALESCE(P.PTC_SEX, '') AS ""PTC_SEX"", COALESCE(P.PTC_NATIONALITY, '') AS ""NATIONALITY"", " &
                                           "COALESCE(T.PTC_DESC, '') AS ""PATIENTTYPE"", COALESCE(D.VSC_VISITTYPE, '') AS ""VISIT"", COALESCE(V.VSC_STATUS, 'V') AS ""VSC_STATUS"", COALESCE(V.VSN_TOKEN::text, '') AS ""VSN_TOKEN"", " &
                                           "COALESCE(V.VSC_TRIAGE, '') AS ""VSC_TRIAGE"", COALESCE(P.PTC_MOBILE, '') AS ""PTC_MOBILE"", COALESCE(V.CSC_DESC, '') AS ""CSC_DESC"", " &
                                           "COALESCE(to_char(V.VSD_CONSULTSTART, 'HH12:MI AM'), '') AS ""CONSULTSTARTTIME"" FROM VISITMAST V JOIN VISITDETL D ON D.VSC_SLNO = V.VSC_SLNO " &
                                           "JOIN PATIENT P ON P.PT_NO = D.PT_NO LEFT JOIN PATIENTTYPE T ON T.PT_CODE = P.PT_CODE " &
                                           "WHERE D.DO_CODE = @p0 AND V.VSD_DATE >= @p1 AND V.VSD_DATE < @p2 + INTERVAL '1 day' AND COALESCE(V.VSC_CANCEL, 'N') = 'N' AND V.MH_CODE = @p3 " &
                                           "ORDER BY V.VSN_TOKEN, V.VSD_DATE", sDoctorCode & "", dFrom.Date, dTo.Date, System.Web.HttpContext.Current.Session("hoCode") & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class AppointmentBLL

        ''' <summary>The appointments booked with the doctor between the dates (APPBOOKING), with the patient's details as booked.</summary>
        Public Function GetAppointmentDetails(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_SLNO AS ""APBK_SLNO"", A.APBK_PTNO AS ""APBK_PTNO"", A.APBK_PTNAME AS ""APBK_PTNAME"", A.APBK_PTMOBILE AS ""APBK_PTMOBILE"", " &
                                           "A.APBK_APPTOKEN AS ""APBK_APPTOKEN"", COALESCE(A.APBK_APPCANCEL, 'N') AS ""ApBk_AppCancel"", COALESCE(A.APBK_APPCONFIRM, 'N') AS ""ApBk_AppConfirm"", " &
                                           "COALESCE(P.PTN_YEARAGE, 0) AS ""YEARAGE"", COALESCE(P.PTN_MONTHAGE, 0) AS ""MONTHAGE"", COALESCE(P.PTN_DAYAGE, 0) AS ""DAYAGE"", P.PTC_SEX AS ""SEX"", P.PTC_NATIONALITY AS ""NATIONALITY"", " &
                                           "COALESCE(A.CSC_DESC, '') AS ""CSC_DESC"", COALESCE(A.APBK_STATUS, '') AS ""VSC_STATUS"" FROM APPBOOKING A LEFT JOIN PATIENT P ON P.PT_NO = A.APBK_PTNO " &
                                           "WHERE A.APBK_DOCTORCODE = @p0 AND (COALESCE(@p1, '') = '' OR A.APBK_APPHOSPITALCODE IS NULL OR A.APBK_APPHOSPITALCODE = @p1) AND A.APBK_APPDATE >= @p2 AND A.APBK_APPDATE < @p3 + INTERVAL '1 day' " &
                                           "ORDER BY A.APBK_APPTOKEN", sDoctorCode & "", sHospitalCode & "", dFrom.Date, dTo.Date)
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class ScheduleBLL

        ''' <summary>
        ''' The doctor's time-mode schedule at the hospital on each day from dFrom to dTo, one row
        ''' a schedule and day: schedulecode, doccode, fromtime, totime, breakstarttime and
        ''' breakendtime (on that day; without a break both are fromtime), slotduation (minutes).
        ''' </summary>
        Public Function GetScheduleForDoctor(ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.SC_CODE AS ""schedulecode"", S.DO_CODE AS ""doccode"", D.DAY + S.SCT_FROMTIME AS ""fromtime"", " &
                                           "D.DAY + S.SCT_TOTIME AS ""totime"", D.DAY + COALESCE(S.SCT_BREAKSTART, S.SCT_FROMTIME) AS ""breakstarttime"", " &
                                           "D.DAY + COALESCE(S.SCT_BREAKEND, S.SCT_FROMTIME) AS ""breakendtime"", S.SCN_SLOTDURATION AS ""slotduation"" " &
                                           "FROM (SELECT generate_series(@p1::date, @p2::date, interval '1 day')::date AS DAY) D " &
                                           "JOIN DOCTORSCHEDULE S ON S.SCN_WEEKDAY = extract(dow FROM D.DAY) " &
                                           "WHERE S.DO_CODE = @p0 AND S.MH_CODE = @p3 ORDER BY D.DAY, S.SCT_FROMTIME",
                                           sDoctorCode & "", dFrom.Date, dTo.Date, sHospitalCode & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class RegistrationBLL

        ''' <summary>
        ''' The patient sPatientNo: PT_NO, PTC_PTNAME, PTC_TYPE (C cash, R credit), PTC_MOBILE,
        ''' PTC_EMAIL, SC_CODE. The other arguments are not used by any caller (all pass "").
        ''' </summary>
        Public Function GetPatientById(ByVal sPatientNo As String, ByVal sArg2 As String, ByVal sArg3 As String, ByVal sArg4 As String, ByVal sArg5 As String, ByVal sArg6 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", COALESCE(PTC_TYPE, 'C') AS ""PTC_TYPE"", PTC_MOBILE AS ""PTC_MOBILE"", " &
                                           "PTC_EMAIL AS ""PTC_EMAIL"", PTC_SCHEME AS ""SC_CODE"" FROM PATIENT WHERE PT_NO = @p0", sPatientNo & "")
        End Function

    End Class

End Namespace

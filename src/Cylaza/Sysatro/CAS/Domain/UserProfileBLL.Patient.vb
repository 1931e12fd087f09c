Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class UserProfileBLL

        ''' <summary>
        ''' The users (USERS): UserCode, UserName, UserAlias, RealName, Status, DoctorCode, HospitalCode.
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return DataAccess.GetDataTable("SELECT US_CODE AS ""UserCode"", USC_NAME AS ""UserName"", USC_ALIAS AS ""UserAlias"", USC_REALNAME AS ""RealName"", " &
                                           "USC_STATUS AS ""Status"", DO_CODE AS ""DoctorCode"", MH_CODE AS ""HospitalCode"" FROM USERS ORDER BY US_CODE")
        End Function

        ''' <summary>
        ''' The user code the portal's work is saved under (the portal settings of the first
        ''' hospital that has them): psc_defportaluscode.
        ''' </summary>
        Public Function Getusercode() As DataTable
            Return DataAccess.GetDataTable("SELECT PSC_DEFPORTALUSCODE AS ""psc_defportaluscode"" FROM PORTALSETTINGS ORDER BY MH_CODE LIMIT 1")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class DoctorBLL

        ''' <summary>Each doctor (DocCode) with his department (DEPARTMENTCODE).</summary>
        Public Function GetDoctorDepartment() As DataTable
            Return DataAccess.GetDataTable("SELECT DO_CODE AS ""DocCode"", DP_CODE AS ""DEPARTMENTCODE"" FROM DOCTOR ORDER BY DO_CODE")
        End Function

        ''' <summary>The department code of a doctor, "" when he has none.</summary>
        Public Function GetDoctorDepartment(ByVal sDoctorCode As String, ByVal bCodeOnly As Boolean) As String
            Return DataAccess.ExecuteScalar("SELECT DP_CODE FROM DOCTOR WHERE DO_CODE = @p0", sDoctorCode & "") & ""
        End Function

    End Class

End Namespace

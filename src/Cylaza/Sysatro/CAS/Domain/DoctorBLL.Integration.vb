Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class DoctorBLL

        ''' <summary>
        ''' The doctor: DO_CODE, Doc_Name, SP_CODE; no row for an unknown code.
        ''' </summary>
        Public Function GetDoctorInfo(ByVal sDoCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT DO_CODE AS ""DO_CODE"", DOC_NAME AS ""Doc_Name"", SP_CODE AS ""SP_CODE"" FROM DOCTOR WHERE DO_CODE = @p0", sDoCode & "")
        End Function

    End Class

End Namespace

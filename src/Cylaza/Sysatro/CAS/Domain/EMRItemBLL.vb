Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class EMRItemBLL

        ''' <summary>The special care templates of the doctor and the common ones (no doctor).</summary>
        Public Function LoadSpecialcareTemplates(ByVal sDoctorCode As String, ByVal bWithCommon As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT SCT_CODE AS ""SCC_CODE"", SCTC_DESC AS ""SCC_DESC"" FROM SPECIALCARETEMPLATE " &
                                           "WHERE DO_CODE = @p0 OR (@p1 AND DO_CODE IS NULL) ORDER BY SCTC_DESC", sDoctorCode & "", bWithCommon)
        End Function

    End Class

End Namespace

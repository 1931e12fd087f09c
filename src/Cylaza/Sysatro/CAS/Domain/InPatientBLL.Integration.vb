Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class InPatientBLL

        ''' <summary>
        ''' The in-patient outlets (OUTLET of type IP) of a hospital: OU_CODE, OUC_DESC.
        ''' </summary>
        Public Function GetOutletIp(ByVal sMhCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE AS ""OU_CODE"", OUC_DESC AS ""OUC_DESC"" FROM OUTLET WHERE MH_CODE = @p0 AND OUC_TYPE = 'IP' ORDER BY OU_CODE", sMhCode)
        End Function

    End Class

End Namespace

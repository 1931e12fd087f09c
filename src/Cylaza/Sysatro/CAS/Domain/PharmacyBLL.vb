Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PharmacyBLL

        ''' <summary>The pharmacies: outlets of type PH.</summary>
        Public Function GetPharmacy() As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE AS ""PharmacyCode"", OUC_DESC AS ""PharmacyName"" FROM OUTLET WHERE OUC_TYPE = 'PH' ORDER BY OUC_DESC")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PharmacyBLL

        ''' <summary>The pharmacies: outlets of type PH of the session's hospital (HoCode) or of none.</summary>
        Public Function GetPharmacy() As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE AS ""PharmacyCode"", OUC_DESC AS ""PharmacyName"" FROM OUTLET WHERE OUC_TYPE = 'PH' AND (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "ORDER BY OUC_DESC", System.Web.HttpContext.Current.Session("HoCode") & "")
        End Function

    End Class

End Namespace

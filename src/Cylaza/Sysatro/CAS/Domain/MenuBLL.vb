Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class MenuBLL

        ''' <summary>The menu privileges (CMENU_UNIQUEID) the user holds in a module (USERMENU).</summary>
        Public Function GetUserMenuData(ByVal sHospitalCode As String, ByVal sUserCode As String, ByVal s1 As String, ByVal sModule As String, ByVal sType As String, ByVal s2 As String) As DataTable
            ' Rows with a null or empty UMC_MODULE are returned for every module, alongside the
            ' requested module's rows. A Nothing module becomes "", which matches only those
            ' module-less rows.
            Return DataAccess.GetDataTable("SELECT CMENU_UNIQUEID AS ""CMENU_UNIQUEID"" FROM USERMENU WHERE US_CODE = @p0 AND (COALESCE(UMC_MODULE, '') = '' OR UMC_MODULE = @p1)",
                                           sUserCode & "", sModule & "")
        End Function

    End Class

End Namespace

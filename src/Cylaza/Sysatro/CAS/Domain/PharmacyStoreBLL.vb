Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PharmacyStoreBLL

        ''' <summary>The inventory settings (INVENTORYSETTINGS): HON_DECIMAL, the decimals of amounts.</summary>
        Public Function GetInventorySettingsForHospital() As DataTable
            ' No WHERE clause or hospital argument, so every INVENTORYSETTINGS row is returned;
            ' the quoted alias keeps the column name upper-case rather than folded to lower case.
            Return DataAccess.GetDataTable("SELECT HON_DECIMAL AS ""HON_DECIMAL"" FROM INVENTORYSETTINGS")
        End Function

    End Class

End Namespace

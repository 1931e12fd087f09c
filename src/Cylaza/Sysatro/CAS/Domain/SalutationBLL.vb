Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class SalutationBLL

        ''' <summary>
        ''' Every salutation: SaCode, SaDesc, SaAlias.
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return DataAccess.GetDataTable("SELECT SA_CODE AS ""SaCode"", SAC_DESC AS ""SaDesc"", SAC_ALIAS AS ""SaAlias"" FROM SALUTATION ORDER BY SA_CODE")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class HospitalBLL

        ''' <summary>The tax settings of a hospital (MULTIHOSPITAL): GST mode, tax on net, GSTIN.</summary>
        Public Function GetTaxSettings(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""MH_CODE"", MHC_GST AS ""MHC_GST"", MHC_TAXONNET AS ""MHC_TAXONNET"", MHC_GSTIN AS ""MHC_GSTIN"" FROM MULTIHOSPITAL WHERE MH_CODE = @p0",
                                           sHospitalCode & "")
        End Function

        ''' <summary>The taxes, by description or alias.</summary>
        Public Function GetTaxes(ByVal sSearchTerm As String) As DataTable
            Return DataAccess.GetDataTable("SELECT TX_CODE AS ""TX_CODE"", TXC_DESC AS ""TXC_DESC"", TXC_ALIAS AS ""TXC_ALIAS"", COALESCE(TXN_SALPER, 0) AS ""TXN_SALPER"", " &
                                           "COALESCE(TXN_MRPPER, 0) AS ""TXN_MRPPER"", COALESCE(TXN_PURPER, 0) AS ""TXN_PURPER"", COALESCE(TXN_CESSPER, 0) AS ""TXN_CESSPER"", " &
                                           "COALESCE(TXC_FREEQTYTAX, 'N') AS ""TXC_FREEQTYTAX"" FROM TAX WHERE COALESCE(@p0, '') = '' OR TXC_DESC ILIKE '%' || @p0 || '%' OR TXC_ALIAS ILIKE '%' || @p0 || '%' " &
                                           "ORDER BY TXC_DESC", sSearchTerm & "")
        End Function

    End Class

End Namespace

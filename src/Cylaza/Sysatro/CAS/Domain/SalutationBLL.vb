Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class SalutationBLL

        ''' <summary>
        ''' Every salutation, as RetrieveAsDt(Nothing).
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return RetrieveAsDt(Nothing)
        End Function

        ''' <summary>
        ''' The salutations that match the criteria (fields SaCode, SaName, SaAlias, Active):
        ''' SaCode, SaName (and as SaDesc), SaAlias.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal oCriteria As Criteria) As DataTable
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"SaCode", "SA_CODE"}, {"SaName", "SAC_DESC"}, {"SaAlias", "SAC_ALIAS"}, {"Active", "COALESCE(SAC_ACTIVE, 'Y')"}}
            Dim values As New List(Of Object)
            Dim sSql As String = "SELECT SA_CODE AS ""SaCode"", SAC_DESC AS ""SaName"", SAC_DESC AS ""SaDesc"", SAC_ALIAS AS ""SaAlias"" FROM SALUTATION"
            sSql &= HospitalBLL.CriteriaWhere(oCriteria, columns, values)
            Return DataAccess.GetDataTable(sSql & " ORDER BY SA_CODE", values.ToArray)
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The hospitals of the group (MULTIHOSPITAL).
    ''' </summary>
    Partial Public Class MultiHospitalBLL

        ''' <summary>
        ''' The hospitals that match the criteria (fields MH_Code, MultiHospitalName,
        ''' MultiHospitalAlias, Active): MH_Code, MultiHospitalName, MultiHospitalAlias,
        ''' MultiAddress1 to MultiAddress4, MultiPhone, MultiEmail, MultiWeb.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal oCriteria As Criteria) As DataTable
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"MH_Code", "MH_CODE"}, {"MultiHospitalName", "MHC_DESC"}, {"MultiHospitalAlias", "MHC_ALIAS"}, {"Active", "COALESCE(MHC_ACTIVE, 'Y')"}}
            Dim values As New List(Of Object)
            Dim sSql As String = "SELECT MH_CODE AS ""MH_Code"", MHC_DESC AS ""MultiHospitalName"", MHC_ALIAS AS ""MultiHospitalAlias"", " &
                "MHC_ADDRESS1 AS ""MultiAddress1"", MHC_ADDRESS2 AS ""MultiAddress2"", MHC_ADDRESS3 AS ""MultiAddress3"", MHC_ADDRESS4 AS ""MultiAddress4"", " &
                "MHC_PHONE AS ""MultiPhone"", MHC_EMAIL AS ""MultiEmail"", MHC_WEB AS ""MultiWeb"" FROM MULTIHOSPITAL"
            sSql &= HospitalBLL.CriteriaWhere(oCriteria, columns, values)
            Return DataAccess.GetDataTable(sSql & " ORDER BY MH_CODE", values.ToArray)
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The doctors' specialities (SPECIALITY).
    ''' </summary>
    Partial Public Class SpecialityBLL

        ''' <summary>
        ''' The specialities that match the criteria (fields SpCode, SpName, SpShortName, Active):
        ''' SpCode, SpName, SpShortName.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal oCriteria As Criteria) As DataTable
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"SpCode", "SP_CODE"}, {"SpName", "SPC_DESC"}, {"SpShortName", "SPC_ALIAS"}, {"Active", "COALESCE(SPC_ACTIVE, 'Y')"}}
            Dim values As New List(Of Object)
            Dim sSql As String = "SELECT SP_CODE AS ""SpCode"", SPC_DESC AS ""SpName"", SPC_ALIAS AS ""SpShortName"" FROM SPECIALITY"
            sSql &= HospitalBLL.CriteriaWhere(oCriteria, columns, values)
            Return DataAccess.GetDataTable(sSql & " ORDER BY SP_CODE", values.ToArray)
        End Function

    End Class

End Namespace

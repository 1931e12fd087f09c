Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class HospitalBLL

        ''' <summary>
        ''' The hospitals (HOSPITAL) that meet the criteria, whose fields are HospitalDto's
        ''' properties; all of them for an empty criteria.
        ''' </summary>
        Public Function Retrieve(ByVal oCriteria As Criteria) As List(Of HospitalDto)
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"HospitalCode", "HO_CODE"}, {"HospitalName", "HOC_DESC"}}
            Dim sWhere As String = "", values As New List(Of Object)
            For Each c As Criteria.Condition In oCriteria.Conditions
                sWhere &= If(values.Count = 0, " WHERE ", " " & oCriteria.Conditions(values.Count - 1).Joiner & " ") & columns(c.Field) & " " & c.Operator & " @p" & values.Count
                values.Add(c.Value)
            Next
            Dim oList As New List(Of HospitalDto)
            For Each dr As DataRow In DataAccess.GetDataTable("SELECT HO_CODE, HOC_DESC FROM HOSPITAL" & sWhere & " ORDER BY HO_CODE", values.ToArray()).Rows
                oList.Add(New HospitalDto With {.HospitalCode = dr("HO_CODE") & "", .HospitalName = dr("HOC_DESC") & ""})
            Next
            Return oList
        End Function

    End Class

End Namespace

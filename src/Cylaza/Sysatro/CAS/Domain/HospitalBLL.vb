Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class HospitalBLL

        ''' <summary>
        ''' The hospital sHospitalCode of MULTIHOSPITAL (all when it is empty): HospitalCode,
        ''' HospitalName, HospitalShortName, HospitalAddress. The criteria's fields are those
        ''' names, their conditions joined as given.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal oCriteria As Criteria, ByVal sHospitalCode As String) As DataTable
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"HospitalCode", "MH_CODE"}, {"HospitalName", "MHC_DESC"}, {"HospitalShortName", "MHC_ALIAS"}, {"HospitalAddress", "MHC_ADDRESS"}}
            Dim values As New List(Of Object) From {sHospitalCode & ""}
            Dim sWhere As String = "(@p0 = '' OR MH_CODE = @p0)"
            If oCriteria IsNot Nothing AndAlso oCriteria.Conditions.Count > 0 Then
                sWhere &= " AND (" & CriteriaSql(oCriteria, columns, values) & ")"
            End If
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""HospitalCode"", MHC_DESC AS ""HospitalName"", MHC_ALIAS AS ""HospitalShortName"", " &
                                           "MHC_ADDRESS AS ""HospitalAddress"" FROM MULTIHOSPITAL WHERE " & sWhere & " ORDER BY MH_CODE", values.ToArray)
        End Function

        ''' <summary>
        ''' The conditions as SQL on the mapped columns, their values added to values as parameters.
        ''' </summary>
        Friend Shared Function CriteriaSql(ByVal oCriteria As Criteria, ByVal columns As Dictionary(Of String, String), ByVal values As List(Of Object)) As String
            Dim allowed As String() = {"=", "<>", "<", ">", "<=", ">=", "LIKE"}
            Dim sb As New Text.StringBuilder
            For i As Integer = 0 To oCriteria.Conditions.Count - 1
                Dim c As Criteria.Condition = oCriteria.Conditions(i)
                Dim sOp As String = (c.Operator & "").Trim.ToUpper
                If Not columns.ContainsKey(c.Field) OrElse Array.IndexOf(allowed, sOp) < 0 Then
                    Throw New ArgumentException("Unknown condition " & c.Field & " " & c.Operator)
                End If
                If i > 0 Then
                    Dim sJoin As String = (oCriteria.Conditions(i - 1).Joiner & "").Trim.ToUpper
                    sb.Append(If(sJoin = "OR", " OR ", " AND "))
                End If
                sb.Append(columns(c.Field) & " " & sOp & " @p" & values.Count)
                values.Add(c.Value)
            Next
            Return sb.ToString
        End Function

    End Class

End Namespace

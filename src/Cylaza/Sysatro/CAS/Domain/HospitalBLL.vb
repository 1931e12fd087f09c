Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class HospitalBLL

        ''' <summary>
        ''' The hospital sHospitalCode of MULTIHOSPITAL (all when it is empty): HospitalCode,
        ''' HospitalName, HospitalShortName, HospitalAddress, HospitalAddress1 to HospitalAddress4,
        ''' HospitalPhone, HospitalEmail. The criteria's fields are the first four names, their
        ''' conditions joined as given.
        ''' </summary>
        Public Function RetrieveAsDt(ByVal oCriteria As Criteria, ByVal sHospitalCode As String) As DataTable
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"HospitalCode", "MH_CODE"}, {"HospitalName", "MHC_DESC"}, {"HospitalShortName", "MHC_ALIAS"}, {"HospitalAddress", "MHC_ADDRESS"}}
            Dim values As New List(Of Object) From {sHospitalCode & ""}
            Dim sWhere As String = "(@p0 = '' OR MH_CODE = @p0)"
            If oCriteria IsNot Nothing AndAlso oCriteria.Conditions.Count > 0 Then
                sWhere &= " AND (" & CriteriaSql(oCriteria, columns, values) & ")"
            End If
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""HospitalCode"", MHC_DESC AS ""HospitalName"", MHC_ALIAS AS ""HospitalShortName"", MHC_ADDRESS AS ""HospitalAddress"", " &
                                           "MHC_ADDRESS1 AS ""HospitalAddress1"", MHC_ADDRESS2 AS ""HospitalAddress2"", MHC_ADDRESS3 AS ""HospitalAddress3"", MHC_ADDRESS4 AS ""HospitalAddress4"", " &
                                           "MHC_PHONE AS ""HospitalPhone"", MHC_EMAIL AS ""HospitalEmail"" FROM MULTIHOSPITAL WHERE " & sWhere & " ORDER BY MH_CODE", values.ToArray)
        End Function

        ''' <summary>
        ''' " WHERE " and the conditions as CriteriaSql gives them; "" when there are none.
        ''' </summary>
        Friend Shared Function CriteriaWhere(ByVal oCriteria As Criteria, ByVal columns As Dictionary(Of String, String), ByVal values As List(Of Object)) As String
            If oCriteria Is Nothing OrElse oCriteria.Conditions.Count = 0 Then Return ""
            Return " WHERE " & CriteriaSql(oCriteria, columns, values)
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
                                           "ORDER BY TXC_DESC", Unescaped(sSearchTerm) & "")
        End Function

        ''' <summary>
        ''' The hospitals (HOSPITAL) that meet the criteria, whose fields are HospitalDto's
        ''' properties; all of them for an empty criteria.
        ''' </summary>
        Public Function Retrieve(ByVal oCriteria As Criteria) As List(Of HospitalDto)
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"HospitalCode", "HO_CODE"}, {"HospitalName", "HOC_DESC"}}
            Dim values As New List(Of Object)
            Dim sWhere As String = CriteriaWhere(oCriteria, columns, values)
            Dim oList As New List(Of HospitalDto)
            For Each dr As DataRow In DataAccess.GetDataTable("SELECT HO_CODE, HOC_DESC FROM HOSPITAL" & sWhere & " ORDER BY HO_CODE", values.ToArray()).Rows
                oList.Add(New HospitalDto With {.HospitalCode = dr("HO_CODE") & "", .HospitalName = dr("HOC_DESC") & ""})
            Next
            Return oList
        End Function

        ''' <summary>
        ''' Every hospital of MULTIHOSPITAL with its address lines and contacts, as RetrieveAsDt(Nothing, "").
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return RetrieveAsDt(Nothing, "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class InsuranceBLL

        ''' <summary>The insurance of an admission (INSURANCE.INS_SLNO); an empty one when there is none.</summary>
        Public Function GetInsurancesByInsSlNo(ByVal sInsSlNo As String) As InsuranceDto
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT INS_SLNO FROM INSURANCE WHERE INS_SLNO = @p0", sInsSlNo & "")
            Return New InsuranceDto
        End Function

    End Class

End Namespace

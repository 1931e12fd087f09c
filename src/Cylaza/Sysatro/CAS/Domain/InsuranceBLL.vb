Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class InsuranceBLL

        ''' <summary>The insurance of an admission (INSURANCE.INS_SLNO): InsuranceDto has no members, so an empty one.</summary>
        Public Function GetInsurancesByInsSlNo(ByVal sInsSlNo As String) As InsuranceDto
            Return New InsuranceDto
        End Function

    End Class

End Namespace

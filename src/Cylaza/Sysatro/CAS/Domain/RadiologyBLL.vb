Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class RadiologyBLL

        ''' <summary>
        ''' The radiology outlet (OUTLET of type RD) of the hospital; "" when it has none.
        ''' </summary>
        Public Function GetRadiooutlet(ByVal sMhCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT OU_CODE FROM OUTLET WHERE MH_CODE = @p0 AND OUC_TYPE = 'RD' ORDER BY OU_CODE LIMIT 1", sMhCode) & ""
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class MedicineBLL

        ''' <summary>
        ''' True when the medicine master (MEDICINE) has the code.
        ''' </summary>
        Public Function CheckValidMedicine(ByVal sCode As String) As Boolean
            Return DataAccess.ExecuteScalar("SELECT COUNT(*) FROM MEDICINE WHERE MD_CODE = @p0", sCode & "") > 0
        End Function

    End Class

End Namespace

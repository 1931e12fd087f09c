Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class IPAdmissionBLL

        ''' <summary>
        ''' The patient number when a patient has it, else "".
        ''' </summary>
        Public Function findValidPtno(ByVal sPtNo As String) As String
            Return DataAccess.ExecuteScalar("SELECT PT_NO FROM PATIENT WHERE PT_NO = @p0", sPtNo) & ""
        End Function

    End Class

End Namespace

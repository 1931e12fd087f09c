Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientBLL

        ''' <summary>
        ''' A patient number in its stored form: ten characters, left-padded with zeros.
        ''' </summary>
        Public Function PatientNumberConvert(ByVal sPtNo As String) As String
            Return (sPtNo & "").Trim().PadLeft(10, "0"c)
        End Function

    End Class

End Namespace

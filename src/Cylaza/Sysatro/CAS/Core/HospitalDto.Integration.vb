Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class HospitalDto
        Public Property HospitalCode As String = ""
        Public Property HospitalName As String = ""
    End Class

End Namespace

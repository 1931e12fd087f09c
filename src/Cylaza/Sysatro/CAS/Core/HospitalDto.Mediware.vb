Namespace Global.Cylaza.Sysatro.CAS.Core

    ' The members MediwareAPI reads.
    Partial Public Class HospitalDto
        Public Property HospitalName As String = ""
    End Class

End Namespace

Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A hospital of the group (MULTIHOSPITAL).
    ''' </summary>
    Partial Public Class HospitalDto
        Inherits DTO

        Public Property HospitalCode As String = ""
        Public Property HospitalName As String = ""

    End Class

End Namespace

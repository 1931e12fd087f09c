Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A hospital of the group (MULTIHOSPITAL).
    ''' </summary>
    Partial Public Class HospitalDto
        Inherits DTO
    End Class

End Namespace

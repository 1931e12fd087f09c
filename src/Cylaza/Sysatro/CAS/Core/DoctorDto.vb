Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A doctor (DOCTOR).
    ''' </summary>
    Partial Public Class DoctorDto
        Inherits DTO
    End Class

End Namespace

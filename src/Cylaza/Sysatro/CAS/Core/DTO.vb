Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' What every DTO carries: the user who writes the row and the hospital (MH_CODE) it belongs to.
    ''' </summary>
    Partial Public Class DTO
        Public Property UserCode As String = ""
        Public Property MultiHospitalCode As String = ""
    End Class

End Namespace

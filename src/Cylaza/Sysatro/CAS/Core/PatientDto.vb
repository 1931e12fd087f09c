Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A row of PATIENT, as PatientBLL.Retrieve reads it.
    ''' </summary>
    Partial Public Class PatientDto
        Inherits DTO

        Public Property PtNo As String = ""
        ''' <summary>The date the registration runs out (PTD_RENEWDATE); a registration fee is due after it.</summary>
        Public Property PtdRenewDate As Date
        Public Property SchemeCode As String = ""
    End Class

End Namespace

Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A policy a portal user holds (PORTALUSERINSURANCE row Slno; a new one when Slno is empty).
    ''' </summary>
    Partial Public Class PortalInsuranceDto
        Public Property Slno As String = ""
        Public Property punslno As String = ""
        Public Property PIC_CODE As String = ""
        Public Property PPC_CODE As String = ""
        Public Property US_CODE As String = ""
    End Class

End Namespace

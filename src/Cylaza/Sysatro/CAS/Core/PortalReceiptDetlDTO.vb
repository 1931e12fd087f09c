Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A line of a portal receipt (RECEIPTDETL): RPC_CODE AD (advance), CN (consultation) or RG
    ''' (registration).
    ''' </summary>
    Partial Public Class PortalReceiptDetlDTO
        Inherits DTO

        Public Property RPC_CNT As String = ""
        Public Property RPC_CODE As String = ""
        Public Property PD_CODE As String = ""
        Public Property RPN_GROAMT As Decimal
        Public Property RPN_DISPER As Decimal
        Public Property RPN_DISAMT As Decimal
        Public Property RPN_NETAMT As Decimal
        Public Property RPC_CACR As String = ""
        Public Property DO_CODE As String = ""
    End Class

End Namespace

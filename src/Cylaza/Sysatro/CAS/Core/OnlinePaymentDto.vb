Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A payment made online or alerted by a bank (ONLINEPAYMENT); OpcKey is its key once saved.
    ''' </summary>
    Partial Public Class OnlinePaymentDto
        Public Property OpcKey As String = ""
        Public Property PortalUser As Integer
        Public Property PtNo As String = ""
        Public Property IpNo As String = ""
        Public Property TransactionType As String = ""
        Public Property TransactionID As String = ""
        Public Property TransactionInfo As String = ""
        Public Property MultiHospitalCode As String = ""
        Public Property Amount As Double
        Public Property UserCode As String = ""
        Public Property TransactionFrom As String = ""
    End Class

End Namespace

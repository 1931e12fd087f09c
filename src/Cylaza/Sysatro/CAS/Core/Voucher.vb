Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A voucher of the FinanceAPI, posted to a book (FINVOUCHER and its lines in FINVOUCHERDETL).
    ''' VoucherDate is dd/MM/yyyy; VoucherNo is the key it gets when saved.
    ''' </summary>
    Partial Public Class Voucher
        Public Property VoucherNo As Long
        Public Property BookCode As Long
        Public Property VoucherDate As String
        Public Property Narration As String
        Public Property Lines As List(Of VoucherLine)
    End Class

End Namespace

Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A ledger line of a Voucher: DebitCredit is D (debit) or C (credit); CostCentreCode 0 for none.
    ''' </summary>
    Partial Public Class VoucherLine
        Public Property LedgerCode As Long
        Public Property Amount As Decimal
        Public Property DebitCredit As String
        Public Property CostCentreCode As Long
    End Class

End Namespace

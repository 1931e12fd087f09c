Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' An advance paid by a patient (OPADVANCE): its amounts by mode, the bank it went to, and
    ''' where it may be used (OP, IP, bills, pharmacy).
    ''' </summary>
    Partial Public Class OPAdvanceDto
        ''' <summary>
        ''' Every String member here starts as "", so code can call Trim or compare on a fresh
        ''' instance without a null check.
        ''' </summary>
        Public Property OnlinePaymentKey As String = ""
        Public Property PT_NO As String = ""
        Public Property Ip_No As String = ""
        Public Property MH_CODE As String = ""
        Public Property OU_CODE As String = ""
        ''' <summary>
        ''' AdvDate and CheqDate hold Date.MinValue until set, which is how an unset date shows up
        ''' in this class.
        ''' </summary>
        Public Property AdvDate As Date
        Public Property FinYear As String = ""
        Public Property AdvType As String = ""
        Public Property AdvDescription As String = ""
        Public Property CashAmount As Double
        Public Property CheqAmount As Double
        Public Property CardAmount As Double
        ''' <summary>
        ''' TotAdvAmount is set on its own; nothing in this class keeps it equal to CashAmount +
        ''' CheqAmount + CardAmount, so 100 + 50 + 0 gives a total of 150 only if the caller writes
        ''' 150.
        ''' </summary>
        Public Property TotAdvAmount As Double
        Public Property CheqNo As String = ""
        Public Property CheqDate As Date
        Public Property Chqref As String = ""
        Public Property Bkc_Code As String = ""
        Public Property Bp_Code As String = ""
        Public Property Opc_Banktranstype As String = ""
        Public Property US_CODE As String = ""
        Public Property ARD_SETTLED As Double
        Public Property CN_CODE As String = ""
        Public Property BL_CODE As String = ""
        ''' <summary>
        ''' OPC_OP through OPC_PHARM and the three CN-code fields are free Strings; this class
        ''' enforces no set of values for them.
        ''' </summary>
        Public Property OPC_OP As String = ""
        Public Property OPC_IP As String = ""
        Public Property OPC_BILL As String = ""
        Public Property OPC_PHARM As String = ""
        Public Property OPC_IPCNCODE As String = ""
        Public Property OPC_BLCNCODE As String = ""
        Public Property OPC_PHCNCODE As String = ""
    End Class

End Namespace

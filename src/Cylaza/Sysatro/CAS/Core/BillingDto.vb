Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A bill (BILLMAST) or one of its items (BILLDETL); the same class carries both.
    ''' </summary>
    Partial Public Class BillingDto
        ' The bill
        Public Property BillNo As String = ""
        ''' <summary>
        ''' BillDate has no initial value, so it reads as Date.MinValue until a caller sets it.
        ''' </summary>
        Public Property BillDate As Date
        Public Property billType As String = ""
        Public Property billMode As String = ""
        ''' <summary>
        ''' MultiHospitalCode and MH_Code are not linked, and neither are CounterCode and Cn_Code or
        ''' DoctorCode and Do_Code; setting one of a pair leaves the other at "".
        ''' </summary>
        Public Property MultiHospitalCode As String = ""
        Public Property MH_Code As String = ""
        Public Property OuCode As String = ""
        Public Property CounterCode As String = ""
        Public Property Cn_Code As String = ""
        Public Property PatientNo As String = ""
        Public Property PatientName As String = ""
        Public Property sa_Code As String = ""
        Public Property DoctorCode As String = ""
        Public Property Do_Code As String = ""
        Public Property Ptn_YearAge As Integer
        Public Property Ptn_MonthAge As Integer
        Public Property Ptn_DayAge As Integer
        Public Property Ptc_Sex As String = ""
        ''' <summary>
        ''' MLC is a Char with no initial value, so it holds the null character until set.
        ''' </summary>
        Public Property MLC As Char
        Public Property remarks As String = ""
        Public Property UserCode As String = ""
        ' An item
        Public Property ProSlNo As Integer
        Public Property BMCCNT As String = ""
        Public Property procedureCode As String = ""
        Public Property BDC_PRODESC As String = ""
        ''' <summary>
        ''' The class does not derive NetAmount from quantity, actualRate, DiscAmount or DiscPerc;
        ''' each is set on its own and starts at 0.
        ''' </summary>
        Public Property quantity As Double
        Public Property actualRate As Double
        Public Property NetAmount As Double
        Public Property DiscAmount As Double
        Public Property DiscPerc As Double
        Public Property prRemark As String = ""
        Public Property AccessionNo As String = ""
        ''' <summary>
        ''' IsEdited, IsRemoved and IsSaved start as False, and the class itself never changes them.
        ''' </summary>
        Public Property IsEdited As Boolean
        Public Property IsRemoved As Boolean
        Public Property IsSaved As Boolean
    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IPMedicineRequestDto

        ''' <summary>
        ''' The String properties start as Nothing, and Qty, UnitAmount and SaveOrder start at 0.
        ''' </summary>
        Public Property CancelReason As String
        Public Property DisReqStat As String
        Public Property DoCode As String
        Public Property IPNo As String
        ''' <summary>
        ''' IsBilled, IsEdited, IsRemoved and IsSaved are independent flags that start False; the
        ''' class itself sets none of them.
        ''' </summary>
        Public Property IsBilled As Boolean
        Public Property IsEdited As Boolean
        Public Property IsRemoved As Boolean
        Public Property IsSaved As Boolean
        Public Property Loose As String
        Public Property MedicineCode As String
        Public Property MedRemarks As String
        Public Property MultiHospitalCode As String
        Public Property OUCode As String
        Public Property PatientNo As String
        Public Property paymentMode As String
        Public Property PhCode As String
        Public Property PriorityStat As String
        Public Property Qty As Double
        Public Property ReqNo As String
        Public Property SaveOrder As Integer
        ''' <summary>
        ''' UnitAmount is a Single and Qty is a Double, so their product is computed as a Double,
        ''' while UnitAmount holds only about seven significant digits.
        ''' </summary>
        Public Property UnitAmount As Single
        Public Property UserCode As String
        Public Property VSC_SLNO As String

    End Class

End Namespace

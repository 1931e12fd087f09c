Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A doctor's drug request for a patient to a pharmacy (MEDREQUEST), or one of its items
    ''' (MEDREQUESTDETL); the same class carries both.
    ''' </summary>
    Partial Public Class IPMedicineRequestDto
        Public Property PatientNo As String = ""
        Public Property DoCode As String = ""
        Public Property VSC_SLNO As String = ""
        Public Property MultiHospitalCode As String = ""
        Public Property PhCode As String = ""
        Public Property OUCode As String = ""
        Public Property ReqNo As String = ""
        Public Property SaveOrder As Integer
        Public Property MedicineCode As String = ""
        Public Property Qty As Double
        Public Property PriorityStat As String = ""
        Public Property CancelReason As String = ""
        Public Property IsSaved As Boolean
        Public Property IsEdited As Boolean
        Public Property IsRemoved As Boolean
    End Class

End Namespace

Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A service (procedure) request of a doctor for a patient (PROCREQUEST), or one of its items
    ''' (PROCREQUESTDETL); the same class carries both.
    ''' </summary>
    Partial Public Class ProcedureRequestDto
        ' The request
        Public Property DoctorCode As String = ""
        Public Property IpNo As String = ""
        Public Property PatientNo As String = ""
        Public Property LabCode As String = ""
        Public Property MultiHospitalCode As String = ""
        Public Property VISIT_SLNO As String = ""
        Public Property OuCode As String = ""
        ' An item
        Public Property ProcedureNo As String = ""
        Public Property ItemSlno As Integer
        Public Property ProcCode As String = ""
        Public Property Qty As Double
        Public Property Priority As String = ""
        Public Property CancelReason As String = ""
        Public Property IsSaved As Boolean
        Public Property IsEdited As Boolean
        Public Property IsRemoved As Boolean
    End Class

End Namespace

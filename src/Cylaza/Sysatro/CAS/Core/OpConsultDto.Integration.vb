Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class OpConsultDto
        Public Property MultiHospitalCode As String = ""
        Public Property DoctorCode As String = ""
        Public Property PatientNo As String = ""
        Public Property VisitSlNo As String = ""
        Public Property VisitDate As Date
        Public Property FollowUpVisit As String = ""
    End Class

End Namespace

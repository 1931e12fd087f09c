Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A doctor's request that a patient see another doctor (VisitType V) or be admitted (A).
    ''' </summary>
    Partial Public Class ReferenceDto
        Public Property PtNo As String = ""
        Public Property ReqByDoctorCode As String = ""
        Public Property ReqToDoctorCode As String = ""
        Public Property VisitRequestIpNo As String = ""
        Public Property VisitslNo As String = ""
        Public Property RemarksBy As String = ""
        Public Property VisiReqByDate As Date
        Public Property VisiReqToDate As Date
        Public Property VisitType As String = ""
        Public Property RequestType As String = ""
        Public Property EmergencyPatient As Boolean
        Public Property RequestToHospital As String = ""
        Public Property MultiHospitalCode As String = ""
    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class OpConsultDto

        ''' <summary>
        ''' All members are Strings with no initializer, so each is Nothing until set, and VisitDate
        ''' is text rather than a Date.
        ''' </summary>
        Public Property CvSlno As String
        Public Property DoctorCode As String
        Public Property PatientNo As String
        Public Property TrSlno As String
        Public Property VisitDate As String
        Public Property VisitSlNo As String
        Public Property MultiHospitalCode As String
        Public Property FollowUpVisit As String

    End Class

End Namespace

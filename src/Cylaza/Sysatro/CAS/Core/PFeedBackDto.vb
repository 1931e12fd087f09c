Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A patient's feedback (PATIENTFEEDBACK): the form FeedBackFormSlNo, the visit and doctor it
    ''' is about (none for general feedback), the hospital, its answers (FeedBackList).
    ''' </summary>
    Partial Public Class PFeedBackDto
        Inherits DTO

        Public Property PatientNo As String = ""
        Public Property HoCode As String = ""
        Public Property VisitSlNo As String = ""
        Public Property DoctorCode As String = ""
        Public Property AdmissionDate As Date
        Public Property FeedBackFormSlNo As Long
        Public Property FeedBackType As String = ""
        Public Property EntryUser As String = ""
        Public Property CancelledStatus As Boolean
        Public Property FeedBackList As New List(Of PFeedBackDetlDto)
        ''' <summary>The serial (PF_SLNO) the feedback was saved under, 0 until then.</summary>
        Friend Property SavedSlNo As Integer
    End Class

End Namespace

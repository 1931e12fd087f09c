' The fees that apply to a booking; ChatbotAPI and MediwareAPI use it (moved here, as it was, from
' MediwareAPI.9.asmx.vb so that it compiles before the rest of that file does).
Public Class ApplicableFees
    Private _RegistrationFee As Integer
    Public Property RegistrationFee() As Integer
        Get
            Return _RegistrationFee
        End Get
        Set(ByVal Value As Integer)
            _RegistrationFee = Value
        End Set
    End Property
    Private _ConsultationFee As Integer
    Public Property ConsultationFee() As Integer
        Get
            Return _ConsultationFee
        End Get
        Set(ByVal Value As Integer)
            _ConsultationFee = Value
        End Set
    End Property
    Private _BookingFee As Integer
    Public Property BookingFee() As Integer
        Get
            Return _BookingFee
        End Get
        Set(ByVal Value As Integer)
            _BookingFee = Value
        End Set
    End Property
End Class

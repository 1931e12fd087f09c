' Declares plain data holders with no behaviour of their own: a token-list result that carries
' dates and fee amounts, a time-slot entry, a set of booking option flags, and a success, message
' and error envelope.
Namespace PatientAPI


Public Class GetTokenList
    Public Property doctorCode As String = ""
    Public Property hospitalCode As String = ""
    ''' <summary>
    ''' tokenList and availableDateList start as empty lists, so items can be added without a null
    ''' check. requestedDate and currentTimestamp have no initializer and start as Nothing.
    ''' </summary>
    Public Property tokenList As New List(Of TokenList)
    Public Property availableDateList As New List(Of String)
    Public Property requestedDate As String
    Public Property currentTimestamp As String
    Public Property bookingAvailable As Boolean
    ''' <summary>
    ''' The four fee properties are Integers that default to 0. Nothing in this class derives sumFee
    ''' from the other three, so the total is whatever the caller assigns.
    ''' </summary>
    Public Property regFee As Integer
    Public Property consultFee As Integer
    Public Property bookingFee As Integer
    Public Property sumFee As Integer
End Class

Public Class TimeSlots
    Public Property timeSlot As String = ""
    Public Property serialNo As String
    Public Property slotNo As String

End Class

Public Class EditAppResponse
    Public Property loginType As String
    Public Property appointmentBookingType As String
    Public Property OTPMandatory As Boolean
    Public Property appointmentCancelAvailable As Boolean
    Public Property markArrivalAvailable As Boolean
    Public Property onlinePaymentRequired As Boolean
    Public Property memberOTPMandatory As Boolean
    Public Property signupMRDMandatory As Boolean
    Public Property appointmentDateLimit As String
End Class

Public Class EditAppSet
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    ''' <summary>
    ''' A new ErrorInfo is created for each EditAppSet, so errorinfo is non-Nothing even when
    ''' success is True.
    ''' </summary>
    Public Property errorinfo As New ErrorInfo()
End Class
End Namespace

' Defines request and response shapes for doctor booking: a hospital response, a time-slot
' request, and token and token-time responses. Each response pairs a success flag, an API version,
' a message and an ErrorInfo with a data object that is created up front. Nested lists start
' empty, so callers can loop over them without null checks. GetTokenList and GetTokenTimeSlotList
' share the same fee and date fields. They differ only in the element type of tokenList: session
' summaries in one, individual token slots in the other.
Namespace ChatbotAPI
Public Class Hospital

#Region "Property"
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As HospitalData = New HospitalData
    Public Property errorinfo As New ErrorInfo
#End Region

End Class

Public Class TimeSlotRequest

#Region "Property"
    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""
    Public Property appointmentDate As String = ""
    Public Property patientId As String = ""
    Public Property session As String = ""
    Public Property teleConsultEnabled As Boolean
#End Region

End Class

Public Class DoctorToken
#Region "Property"
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo
    Public Property data As New GetTokenList
#End Region

End Class

Public Class GetTokenList

#Region "Property"
    Public Property doctorCode As String = ""
    Public Property hospitalCode As String = ""
    ''' <summary>
    ''' Starts as an empty list, so iterating it works before any assignment.
    ''' </summary>
    Public Property tokenList As List(Of TokenList) = New List(Of TokenList)
    Public Property availableDateList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' These text fields have no initializer, so they stay Nothing until set, unlike the codes
    ''' above.
    ''' </summary>
    Public Property requestedDate As String
    Public Property currentTimestamp As String
    Public Property bookingAvailable As Boolean
    ''' <summary>
    ''' The fees are integers here, while GetTimeSlotList carries them as strings.
    ''' </summary>
    Public Property regFee As Integer
    Public Property consultFee As Integer
    Public Property bookingFee As Integer
    Public Property sumFee As Integer
#End Region

End Class

Public Class TokenList

#Region "Property"
    Public Property sessionCode As String
    Public Property sessionName As String
    Public Property sessionStartTime As String
    Public Property sessionEndTime As String
    Public Property totalTokenCount As Integer
    ''' <summary>
    ''' Held as text while totalTokenCount is an integer, so it must be parsed before comparing or
    ''' subtracting.
    ''' </summary>
    Public Property availableTokenCount As String
    Public Property teleConsultEnabled As Boolean
#End Region

End Class

Public Class DoctorTokenTime

#Region "Property"
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    ''' <summary>
    ''' A plain-text error kept beside errorinfo; it starts as an empty string.
    ''' </summary>
    Public Property errormessage As String = ""
    Public Property errorinfo As New ErrorInfo()
    Public Property data As GetTokenTimeSlotList = New GetTokenTimeSlotList
#End Region

End Class

Public Class GetTokenTimeSlotList

#Region "Property"
    Public Property doctorCode As String = ""
    Public Property hospitalCode As String = ""
    ''' <summary>
    ''' Same shape as GetTokenList, except each entry is a single token with its time slot.
    ''' </summary>
    Public Property tokenList As List(Of TokenTimeList) = New List(Of TokenTimeList)
    Public Property availableDateList As List(Of String) = New List(Of String)
    Public Property requestedDate As String
    Public Property currentTimestamp As String
    Public Property bookingAvailable As Boolean
    Public Property regFee As Integer
    Public Property consultFee As Integer
    Public Property bookingFee As Integer
    Public Property sumFee As Integer
#End Region

End Class

Public Class TokenTimeList

#Region "Property"
    Public Property tokenNo As String
    Public Property timeSlot As String
    Public Property sessionStartTime As String
    Public Property sessionEndTime As String
    Public Property sessionCode As String
    Public Property sessionName As String
    Public Property teleConsultEnabled As Boolean
#End Region

End Class

Public Class DateAvailability

#Region "Property"
    Public Property sAdddate As String = ""
#End Region

End Class

''' <summary>
''' Lookup keys for a lab result; all three start empty, so an unset key is an empty string rather
''' than Nothing.
''' </summary>
Public Class ChatbotLabRequest

#Region "Property"
    Public Property PatientId As String = ""
    Public Property BillNo As String = ""
    Public Property MobileNo As String = ""

#End Region

End Class
End Namespace

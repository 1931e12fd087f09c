' Plain property classes that carry a patient appointment service's requests and responses:
' request objects describe a booking, a slot lookup or a push-notification registration, and
' response envelopes wrap a success flag, an API version, a message, an ErrorInfo and, in most
' cases, a data payload. The classes hold no logic and share no state; their only behavior is the
' initial value of each property on a new instance. Strings given "" start empty, while those
' without an initializer start as Nothing, so readers must handle both.
Namespace PatientAPI
#Region "book appointment request and response model"
    ''' <summary>
    ''' Because data is created with the instance, code can read data.bookingId on a new
    ''' AppointmentConfirm without a Nothing check and get "".
    ''' </summary>
    Public Class AppointmentConfirm
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String
        Public Property errorinfo As ErrorInfo = New ErrorInfo
        Public Property data As GetConfirmApppointmentData = New GetConfirmApppointmentData
    End Class

    ''' <summary>
    ''' This envelope has no data property, so only the flag, version, message and error details are
    ''' carried.
    ''' </summary>
    Public Class pushnotificationRegistration
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String
        Public Property errorinfo As ErrorInfo = New ErrorInfo
    End Class

    ''' <summary>
    ''' Both ids start as "", so an unset field stays an empty string rather than Nothing.
    ''' </summary>
    Public Class pushnotificationRegistrationrequest
        Public Property deviceId As String = ""
        Public Property fcmId As String = ""
    End Class

    Public Class GetConfirmApppointmentData
        Public Property session As String = ""
        Public Property sessionStartTime As String = ""
        Public Property sessionEndTime As String = ""
        Public Property sessionCode As String = ""
        Public Property tokenNo As String = ""
        Public Property serialNo As String = ""
        Public Property appointmentDate As String = ""
        Public Property memberId As String = ""
        Public Property memberName As String = ""
        Public Property bookingId As String = ""
        Public Property bookingDisplayId As String = ""
        ''' <summary>
        ''' The four fee values are strings with no initializer, so each is Nothing until assigned
        ''' and must be parsed before any arithmetic.
        ''' </summary>
        Public Property consultFee As String
        Public Property regFee As String
        Public Property bookingFee As String
        Public Property sumFee As String
        Public Property timeSlot As String = ""
        ''' <summary>
        ''' teleConsult is False on a new instance, and the three teleConsult strings after it start
        ''' as "", so they stay empty unless filled in.
        ''' </summary>
        Public Property teleConsult As Boolean
        Public Property teleConsultProvider As String = ""
        Public Property teleConsultId As String = ""
        Public Property teleConsultUrl As String = ""

        ''' <summary>
        ''' Created with the instance, so doctorDetails is never Nothing unless reassigned.
        ''' </summary>
        Public Property doctorDetails As RecentDoctorList = New RecentDoctorList

    End Class
#End Region

    ''' <summary>
    ''' Most string fields default to "", but type, token, slotNo and showCancelled start as Nothing
    ''' and teleConsult as False, so a caller that sets only some fields leaves a mix of empty and
    ''' Nothing values.
    ''' </summary>
    Public Class AppointmentRequest
        Public Property hospitalCode As String = ""
        Public Property doctorCode As String = ""
        Public Property appointmentDate As String = ""
        Public Property memberId As String = ""
        Public Property bookingType As String = ""
        Public Property session As String = ""
        Public Property sessionCode As String = ""
        Public Property serialNo As String = ""
        Public Property timeSlot As String = ""
        Public Property type As String
        Public Property startDate As String = ""
        Public Property token As String
        Public Property slotNo As String
        Public Property showCancelled As String
        Public Property teleConsult As Boolean
    End Class

#Region "Appointment request and response model"
    Public Class Appointment
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        ''' <summary>
        ''' Appointment is the only response class here with an errorlog string alongside errorinfo.
        ''' </summary>
        Public Property errorlog As String = ""
        Public Property errorinfo As ErrorInfo = New ErrorInfo
        Public Property data As GetTimeSlotData = New GetTimeSlotData
    End Class

    Public Class GetTimeSlotData
        Public Property doctorCode As String = ""
        Public Property bookingId As String = ""
        Public Property bookingDisplayId As String = ""
        Public Property hospitalCode As String = ""
        ''' <summary>
        ''' Apart from sessionStartTime and sessionEndTime, the fields from here to memberId have no
        ''' initializer and start as Nothing, unlike the identifiers above, which start as "".
        ''' </summary>
        Public Property sessionCode As String
        Public Property slotNo As String
        Public Property timeSlot As String
        Public Property serialNo As String
        Public Property session As String
        Public Property sessionStartTime As String = ""
        Public Property sessionEndTime As String = ""
        Public Property tokenNo As String
        Public Property appointmentDate As String
        Public Property memberName As String
        Public Property memberId As String
        Public Property authToken As String = ""
        ''' <summary>
        ''' Both payment flags read False on a new instance until set.
        ''' </summary>
        Public Property onlinePaymentRequired As Boolean
        Public Property onlinePaymentAvailable As Boolean

    End Class

    Public Class TimeSlotRequest
        Public Property hospitalCode As String = ""
        Public Property doctorCode As String = ""
        Public Property appointmentDate As String = ""
        Public Property memberId As String = ""
        Public Property session As String = ""
        ''' <summary>
        ''' The explicit False matches the Boolean default.
        ''' </summary>
        Public Property teleConsultEnabled As Boolean = False
    End Class

#End Region


#Region "Doctor available Time slot response model"
    Public Class DoctorTimeSlot
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        Public Property errorinfo As ErrorInfo = New ErrorInfo
        Public Property data As GetTimeSlotList = New GetTimeSlotList
    End Class

    Public Class DoctorToken
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        Public Property errorinfo As ErrorInfo = New ErrorInfo
        Public Property data As GetTokenList = New GetTokenList
    End Class

    Public Class GetTimeSlotList

        Public Property requestedDate As String
        Public Property currentTimestamp As String
        Public Property bookingAvailable As Boolean
        Public Property regFee As String
        Public Property consultFee As String
        Public Property bookingFee As String
        Public Property sumFee As String
        Public Property doctorCode As String = ""
        Public Property hospitalCode As String = ""
        ''' <summary>
        ''' timeSlotList starts as an empty list, so enumerating a new instance yields nothing.
        ''' availableDateList has no initializer, so a For Each over it throws a
        ''' NullReferenceException until it is assigned.
        ''' </summary>
        Public Property timeSlotList As List(Of TimeSlots) = New List(Of TimeSlots)
        Public Property availableDateList As List(Of String)


    End Class

    Public Class DateAvailability
        Public Property sAdddate As String = ""

    End Class

    Public Class TokenList
        Public Property sessionCode As String
        Public Property sessionName As String
        Public Property sessionStartTime As String
        Public Property sessionEndTime As String
        ''' <summary>
        ''' totalTokenCount is an Integer that starts at 0, while availableTokenCount is a String
        ''' that starts as Nothing, so comparing the two needs a conversion.
        ''' </summary>
        Public Property totalTokenCount As Integer
        Public Property availableTokenCount As String
        Public Property teleConsultEnabled As Boolean
    End Class

#End Region

End Namespace

' Response shape for a doctor's time slots, wrapping GetTimeSlotList with success, version,
' message and ErrorInfo fields.
Namespace ChatbotAPI
Public Class DoctorTimeSlot
#Region "Properties"
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo()
    Public Property data As New GetTimeSlotList

#End Region
End Class

Public Class GetTimeSlotList

#Region "Properties"

    Public Property requestedDate As String
    Public Property currentTimestamp As String
    Public Property bookingAvailable As Boolean
    ''' <summary>
    ''' The fees are strings here, unlike the integer fees of GetTokenList, so any arithmetic needs
    ''' parsing first.
    ''' </summary>
    Public Property regFee As String
    Public Property consultFee As String
    Public Property bookingFee As String
    Public Property sumFee As String
    Public Property doctorCode As String = ""
    Public Property hospitalCode As String = ""
    Public Property timeSlotList As List(Of TimeSlots) = New List(Of TimeSlots)
    ''' <summary>
    ''' Not initialized, so it stays Nothing when unset, while timeSlotList starts as an empty list.
    ''' </summary>
    Public Property availableDateList As List(Of String)
#End Region
End Class
Public Class TimeSlots

#Region "Properties"

    Public Property timeSlot As String = ""
    Public Property serialNo As String
    Public Property slotNo As String
#End Region

End Class
End Namespace

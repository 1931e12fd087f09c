' Defines reply objects for booking and cancellation. PatientInfo carries booking settings,
' enabled flags and fees; CancelAppInfo wraps a list of CancellDetls rows; CancelAppointmntInfo
' reports the outcome for one booking by its serial number. Each class pairs Success with
' ReturnMessage, so a caller checks the flag before reading the other members. The classes hold no
' logic and share no state; they are plain property bags filled by the code that builds the reply.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Public Class PatientInfo

    <DataMember()> _
    Public Property Success As Boolean
    <DataMember()> _
    Public Property ReturnMessage As String
    <DataMember()> _
    Public Property GracePeriod As Integer
    <DataMember()> _
    Public Property AdvanceBookingDays As Integer

    <DataMember()>
    Public Property NewPatientRegistrationEnabled As Boolean

    <DataMember()>
    Public Property AppointmentType As String

    ''' <summary>
    ''' Fees are whole Integers, so a fractional amount cannot be carried in these fields.
    ''' </summary>
    <DataMember()>
    Public Property ConsultationFees As Integer
    <DataMember()>
    Public Property AdvanceBookingFees As Integer
    <DataMember()>
    Public Property NewRegistrationFees As Integer


    <DataMember()>
    Public Property AdvanceBookingEnabled As Boolean
    <DataMember()>
    Public Property ConsultationEnabled As Boolean

    <DataMember()>
    Public Property RegistrationEnabled As Boolean

End Class

Public Class CancelAppInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    ''' <summary>
    ''' The initializer gives every new instance an empty list instead of Nothing, so rows can be
    ''' added directly without creating the list first.
    ''' </summary>
    <DataMember()>
    Public Property CancelAppInfoList As New List(Of CancellDetls)

End Class

Public Class CancellDetls

    <DataMember()>
    Public Property Ptno As String
    <DataMember()>
    Public Property Ptname As String
    ''' <summary>
    ''' Dates and times in this class are plain strings; their format is whatever the producer
    ''' writes and is not checked here.
    ''' </summary>
    <DataMember()>
    Public Property Appdate As String
    <DataMember()>
    Public Property Visitdate As String
    <DataMember()>
    Public Property TokenNo As Integer
    <DataMember()>
    Public Property Session As String
    <DataMember()>
    Public Property Docname As String
    <DataMember()>
    Public Property MobNo As String
    <DataMember()>
    Public Property PHNo As String
    <DataMember()>
    Public Property Remarks As String
    <DataMember()>
    Public Property CreateOn As String
    <DataMember()>
    Public Property CreatedBy As String
    <DataMember()>
    Public Property ChangedOn As String
    <DataMember()>
    Public Property CancelRemarks As String
    <DataMember()>
    Public Property BookingSlno As String
    <DataMember()>
    Public Property DocCode As String
    <DataMember()>
    Public Property SessionCode As String
End Class

Public Class CancelAppointmntInfo

    <DataMember()>
    Public Property Success As Boolean
    <DataMember()>
    Public Property ReturnMessage As String
    <DataMember()>
    Public Property BookSlno As String
    <DataMember()>
    Public Property hocode As String

    <DataMember()>
    Public Property remarks As String

End Class

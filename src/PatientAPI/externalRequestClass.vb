' Defines data-carrier classes for a patient-facing API. Request classes hold a hospital code plus
' filters such as dates, member IDs, booking IDs or package codes. Response classes pair a success
' flag and apiVersion with a data wrapper and an ErrorInfo. None of the classes has logic, and no
' class here reads or fills another. Classes with an errorinfo property create it and their data
' object up front, so callers can set fields on them without a null check. The list wrappers leave
' their lists as Nothing until something assigns them.
Imports Microsoft.VisualBasic

Namespace PatientAPI

    ''' <summary>
    ''' Nothing in this class ties sumFee to regFee, consultFee or bookingFee, so whoever fills it
    ''' must set the total separately.
    ''' </summary>
    Public Class GetTokenTimeSlotList
        Public Property doctorCode As String = ""
        Public Property hospitalCode As String = ""
        ''' <summary>
        ''' Both lists start empty rather than Nothing, so callers can Add items directly.
        ''' requestedDate and currentTimestamp stay Nothing until set.
        ''' </summary>
        Public Property tokenList As List(Of TokenTimeList) = New List(Of TokenTimeList)
        Public Property availableDateList As List(Of String) = New List(Of String)
        Public Property requestedDate As String
        Public Property currentTimestamp As String
        ''' <summary>
        ''' Left unassigned, bookingAvailable reads False and every fee reads 0.
        ''' </summary>
        Public Property bookingAvailable As Boolean
        Public Property regFee As Integer
        Public Property consultFee As Integer
        Public Property bookingFee As Integer
        Public Property sumFee As Integer
    End Class

    Public Class TokenTimeList
        Public Property tokenNo As String
        Public Property timeSlot As String
        Public Property sessionStartTime As String
        Public Property sessionEndTime As String
        Public Property sessionCode As String
        Public Property sessionName As String
        Public Property teleConsultEnabled As Boolean
    End Class

    Public Class tokentrackRequest
        Public Property hospitalCode As String
        Public Property bookingId As String
    End Class

    Public Class TokenTracking
        ''' <summary>
        ''' success has no initializer, so it is False until explicitly set.
        ''' </summary>
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String = ""
        Public Property errorinfo As ErrorInfo = New ErrorInfo
        ''' <summary>
        ''' data and errorinfo are created with each instance, so the tracking fields can be written
        ''' straight away.
        ''' </summary>
        Public Property data As TokenTrackList = New TokenTrackList

    End Class

    Public Class TokenTrackList
        Public Property lastToken As String = ""
        Public Property ramainingToken As String = ""
        Public Property myToken As String = ""
        Public Property currentTimestamp As String
        Public Property message As String = ""
    End Class

    Public Class DischargeSummaryRequest
        Property HospitalCode As String
        Property MemberID As String
        Property DO_CODE As String
        Property DischargeTo As String
        Property DischargeFrom As String
        ''' <summary>
        ''' A request that leaves paging unset keeps these defaults: ListCount 50 and PageIndex 1.
        ''' </summary>
        Property ListCount As Integer = 50
        Property PageIndex As Integer = 1

    End Class

    Public Class DischargeSummaryResponse
        Property success As Boolean = False
        Property apiVersion As String = ""
        Property data As DischargeSummaryListWrap = New DischargeSummaryListWrap
        Property errorinfo As New ErrorInfo
        ''' <summary>
        ''' Unlike the request, these paging fields have no initializer and read 0 unless assigned.
        ''' </summary>
        Property ListCount As Integer
        Property PageIndex As Integer
    End Class

    Public Class DischargeSummaryListWrap
        ''' <summary>
        ''' The list is Nothing until assigned, so consumers must check it before iterating, even
        ''' when data itself exists.
        ''' </summary>
        Property dischargeRequestList As List(Of DischargeRequestList)
    End Class

    Public Class DischargeRequestList
        Property IPD_DATE As String
        Property IP_NO As String
        Property doctor As DoctorDtl
        Property IPC_STATUS As String
        Property IPD_DISC As String
        Property PTC_PTNAME As String
        Property PTNO As String
        Property PATSTATUS As String
        Property SummaryURL As String
        ''' <summary>
        ''' Each list item also carries its own paging fields, with the same 50 and 1 defaults as
        ''' the request.
        ''' </summary>
        Property ListCount As Integer = 50
        Property PageIndex As Integer = 1

    End Class

    Public Class DoctorDtl
        Property doctorName As String
        Property doCode As String
        Property qualification As String
        Property department As String = ""
        Property departmentCode As String = ""
        Property mobile As String = ""
        Property status As String = ""
        Property imagepath As String = ""

    End Class

    Public Class DoctorLeaveListRequest
        Property HospitalCode As String
        Property LeaveDate As String
        ''' <summary>
        ''' These have no defaults, unlike DischargeSummaryRequest, so an omitted listCount or
        ''' pageIndex reaches the consumer as 0.
        ''' </summary>
        Property listCount As Integer
        Property pageIndex As Integer
    End Class

    Public Class DoctorLeaveListResponse
        Property success As Boolean = False
        Property apiVersion As String = ""
        Property data As DoctorListwrap = New DoctorListwrap
        Property errorinfo As New ErrorInfo
        Property ListCount As Integer
        Property PageIndex As Integer
    End Class

    Public Class DoctorListwrap
        ''' <summary>
        ''' Like the other wrappers, this list starts as Nothing.
        ''' </summary>
        Property doctorLeaveListdtl As List(Of DoctorLeaveListdtl)
    End Class

    Public Class DoctorLeaveListdtl
        Property doctorName As String
        Property doc_Code As String
        Property qualification As String = ""
        Property department As String = ""
        Property mobile As String = ""
        Property imagepath As String = ""
        ''' <summary>
        ''' Each doctor entry starts with an empty session list, so sessions can be appended without
        ''' creating it first.
        ''' </summary>
        Property consultationSessions As New List(Of ConsultDtl)
    End Class

    Public Class ConsultDtl
        Property ConsultationSession As String
        Property Status As String
    End Class

    Public Class PackageListRequest
        Property HospitalCode As String
        Property BookingDate As String
    End Class

    Public Class PackageListResponse
        Property success As Boolean = False
        Property apiVersion As String = ""
        Property data As PackageListwrap = New PackageListwrap
        Property errorinfo As New ErrorInfo
    End Class

    Public Class PackageListwrap
        ''' <summary>
        ''' The list is Nothing until assigned.
        ''' </summary>
        Property packageListdtl As List(Of PackageListdtl)
    End Class

    Public Class PackageListdtl
        Property package_Code As String
        Property package_desc As String
        Property amount As String = ""
        Property packageName As String = ""

        Property package_details As String = ""
    End Class

    Public Class PackageAvailabilityRequest
        Property HospitalCode As String
        Property BookingDate As String
        Property Pack_Code As String
    End Class

    Public Class PackageAvailabilityResponse
        Property success As Boolean = False
        Property apiVersion As String = ""
        ''' <summary>
        ''' `As New` gives every response its own PackageAvailability instance rather than a shared
        ''' one.
        ''' </summary>
        Property data As New PackageAvailability
        Property errorinfo As New ErrorInfo
    End Class

    Public Class PackageAvailability
        Property packStatus As String
    End Class
    Public Class SavePackageRequest
        Property HospitalCode As String
        Property BookingDate As String
        Property Pack_Code As String
        Property memberID As String
    End Class
    Public Class SavePackageResponse
        Property success As Boolean = False
        Property apiVersion As String = ""
        ''' <summary>
        ''' data is created with each response, the same way errorinfo is.
        ''' </summary>
        Property data As New SavePackage
        Property errorinfo As New ErrorInfo
    End Class

End Namespace

' Defines plain data-carrying classes for request and response payloads covering outpatient lists,
' appointment lists, tax calculation, doctor details and discharge summary approval; none of them
' holds any logic. Each response class follows one envelope shape: a success flag that starts
' False, an apiVersion that starts empty, and data and errorinfo objects created on construction.
' Request classes carry a hospital code plus filter values. Lists inside requests and wrappers are
' never pre-created, so code must assign them before adding items or iterating.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic

Namespace EmrAPI

    ''' <summary>
    ''' Because data and errorinfo are created with New, a fresh response never has Nothing in
    ''' either, and it reports failure until success is set to True.
    ''' </summary>
    Public Class OutPatientListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New OutPatientListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' Both lists stay Nothing until assigned, so a caller reading an empty result must check for
    ''' Nothing before looping.
    ''' </summary>
    Public Class OutPatientListWrap
        Public Property waitingOutPatientList As List(Of OutPatientList)
        Public Property consultedOutPatientList As List(Of OutPatientList)
    End Class

    Public Class OutPatientList
        ''' <summary>
        ''' Only visitId and patientId default to an empty string; every other property in this
        ''' class starts as Nothing.
        ''' </summary>
        Public Property visitId As String = ""
        Public Property patientId As String = ""
        Public Property patientName As String
        Public Property age As String
        Public Property gender As String
        Public Property nationality As String
        Public Property contacts As String
        Public Property patientType As String
        Public Property token As String
        Public Property session As String
        Public Property arrivalTime As String
        Public Property consultationTime As String
        Public Property info As String
        Public Property status As String
        Public Property triage As String
    End Class

    ''' <summary>
    ''' Holds filters and paging for an appointment list query; patientTypes is not created here and
    ''' stays Nothing unless the caller sets it.
    ''' </summary>
    Public Class OPAppointmentListRequest
        Public Property hospitalCode As String
        Public Property patientId As String
        Public Property patientName As String
        Public Property showType As String
        Public Property doCode As String
        Public Property asOnDate As String
        Public Property patientTypes As List(Of String)
        ''' <summary>
        ''' With no values set, a request asks for page 1 holding up to 50 rows.
        ''' </summary>
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
    End Class

    Public Class OPAppointmentListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New AppointmentListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' The summary counts are kept as strings, each starting at "0", so a consumer must parse them
    ''' before doing arithmetic; appointmentList starts as Nothing.
    ''' </summary>
    Public Class AppointmentListWrap
        Public Property appointmentList As List(Of AppointmentList)
        Public Property todayAppointments As String = "0"
        Public Property confirmedAppointments As String = "0"
        Public Property cancelledAppointments As String = "0"
        Public Property consultedPatients As String = "0"
        Public Property waitingOutPatients As String = "0"
        Public Property totalOutPatients As String = "0"
    End Class

    Public Class AppointmentList
        Public Property patientId As String
        Public Property patientName As String
        Public Property age As String
        Public Property gender As String
        Public Property nationality As String
        Public Property mobile As String
        Public Property token As String
        Public Property session As String
        ''' <summary>
        ''' The name is bracketed because Type is a reserved word in Visual Basic, which lets the
        ''' property keep the plain name "type".
        ''' </summary>
        Public Property [type] As String
        Public Property info As String
        Public Property status As String
        Public Property cancelled As String
    End Class

    ''' <summary>
    ''' All amounts and percentages are strings that default to "0.0", so an unset field still holds
    ''' a numeric-looking value rather than Nothing.
    ''' </summary>
    Public Class TaxCalculationRequest
        Public Property hospitalCode As String
        Public Property ipNo As String
        Public Property entryType As String
        Public Property schemeOrInsured As String
        Public Property taxCode As String
        Public Property taxName As String
        Public Property amount As String = "0.0"
        Public Property netAmount As String = "0.0"
        Public Property discountPercentage As String = "0.0"
        Public Property copayPercentage As String = "0.0"
        Public Property taxPercentage As String = "0.0"
        Public Property taxSplitPercentage As String = "0.0"
    End Class

    Public Class TaxCalculationListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' The data payload is a TaxDetails instance created on construction, so it is never
        ''' Nothing in a new response.
        ''' </summary>
        Public Property data As New TaxDetails
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class DoctorInfoRequest
        Public Property hospitalCode As String
        Public Property doCode As String
    End Class

    Public Class DoctorInfoResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New DoctorInfoListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' The nested DoctorInfo is created on construction and all of its fields default to an empty
    ''' string, so reading any field of a fresh response never hits Nothing.
    ''' </summary>
    Public Class DoctorInfoListWrap
        Public Property doctorInfo As New DoctorInfo
    End Class

    Public Class DoctorInfo
        Public Property doctorCode As String = ""
        Public Property doctorName As String = ""
        Public Property qualification As String = ""
        Public Property department As String = ""
        Public Property departmentCode As String = ""
        Public Property mobile As String = ""
        Public Property status As String = ""
        Public Property imagepath As String = ""
    End Class

    Public Class DischargeSummaryApprovalRequest
        Public Property ipNo As String
        Public Property patientId As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property referalDoCode As String
        Public Property referalDocName As String
        Public Property preparedDoCode As String
        Public Property verifiedDoCode As String
        Public Property employeeChecked As String
        ''' <summary>
        ''' Both add lists start as Nothing and must be created before items can be added.
        ''' </summary>
        Public Property departmentAddList As List(Of DepartmentAddList)
        Public Property doctorAddList As List(Of DoctorAddList)
    End Class

    Public Class DepartmentAddList
        Public Property code As String
        Public Property description As String
        Public Property mainDoctorCode As String
        Public Property mainDoctorName As String
        Public Property speciality As String
        Public Property rank As String
        Public Property typeHeadAsst As String
        Public Property qualHeadAsst As String
        Public Property checked As String
    End Class

    Public Class DoctorAddList
        Public Property doctorCode As String
        Public Property doctorName As String
        Public Property qualification As String
        Public Property rank As String
        Public Property checked As String
    End Class

    Public Class DischargeSummaryApprovalResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' The response payload reuses the request class, so the returned data has the same fields
        ''' as the approval request that was sent.
        ''' </summary>
        Public Property data As New DischargeSummaryApprovalRequest
        Public Property errorinfo As New ErrorInfo
    End Class

End Namespace

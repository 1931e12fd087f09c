' Holds the request and response shapes for nurse-station calls: procedure lists, earlier nurse
' medicine requests with their detail lines, medicine search and generic search. No class here has
' methods; each is a set of properties filled and read elsewhere. Every response class follows one
' pattern: a success flag, an apiVersion string, a data wrapper and an ErrorInfo. Collections sit
' inside wrapper classes rather than directly on the response. Nearly every value is a String,
' including quantities, amounts and flags, so callers parse and check them themselves.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.SqlDataLayer
Imports Cylaza.Sysatro.Core.Domain
Imports System.Collections.Generic
Imports Cylaza.Sysatro.Core.Common
Imports Cylaza.Sysatro.Model.Api.PP
Imports Newtonsoft.Json

Namespace EmrAPI
    ''' <summary>
    ''' One instance describes a single procedure row, despite the name; ProcedureAddListRequest
    ''' holds a list of these. Quantity, amount, unitAmount and the removed, saved and edited flags
    ''' are all text, so an empty or Nothing value must be handled before any arithmetic.
    ''' </summary>
    Public Class PreviousProcedureDetailsList
        Public Property slNo As String
        Public Property procedureName As String
        Public Property procedureCode As String
        Public Property priority As String
        Public Property pickContainer As String
        Public Property pickContainerCode As String
        Public Property pickContainerColor As String
        Public Property pickBy As String
        Public Property pickDate As String
        Public Property pickTime As String
        Public Property pickTimeCode As String
        Public Property quantity As String
        Public Property amount As String
        Public Property removed As String
        Public Property saved As String
        Public Property edited As String
        Public Property requestSlNo As String
        Public Property bmcSlNo As String
        Public Property pacMark As String
        Public Property proced As String
        Public Property reportType As String
        Public Property remarks As String
        Public Property unitAmount As String

    End Class
    Public Class ProcedureAddListRequest
        Public Property ipNo As String
        Public Property patientId As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property outletCode As String
        Public Property cancelReason As String
        ''' <summary>
        ''' The inline New means a fresh request already has an empty list, so rows can be added
        ''' without a null check. This holds only until someone assigns Nothing to the property.
        ''' </summary>
        Public Property previousProcedureDetailsList As New List(Of PreviousProcedureDetailsList)

    End Class

    ''' <summary>
    ''' The data property reuses the request type, so this response carries the same fields and row
    ''' list as ProcedureAddListRequest.
    ''' </summary>
    Public Class ProcedureAddListResponse
        ''' <summary>
        ''' On a new instance, success is False until code sets it, and apiVersion is empty. Because
        ''' data and errorinfo are created inline, neither is Nothing. The other response classes
        ''' use the same defaults.
        ''' </summary>
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New ProcedureAddListRequest
        Public Property errorinfo As New ErrorInfo
    End Class
    ''' <summary>
    ''' The only input is ipNo; no paging or hospital fields are sent with it.
    ''' </summary>
    Public Class PreviousNurseMedicineListRequest
        Public Property ipNo As String
    End Class
    Public Class PreviousNurseMedicineListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New PreviousNurseMedicineRequestListWrap
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class PreviousNurseMedicineRequestListWrap
        ''' <summary>
        ''' Unlike previousProcedureDetailsList, this list has no initializer and stays Nothing
        ''' until assigned. Code filling it must create the list first, and readers must allow for
        ''' Nothing.
        ''' </summary>
        Public Property previousNurseMedicineRequestList As List(Of PreviousNurseMedicineRequestList)
    End Class

    Public Class PreviousNurseMedicineRequestList
        ''' <summary>
        ''' orderId is the only Integer here; every other field on the row is a String.
        ''' </summary>
        Public Property orderId As Integer
        Public Property requestNo As String
        Public Property slNo As String
        Public Property pharmacyName As String
        Public Property pharmacyCode As String
        Public Property paymentMode As String
        Public Property doctorName As String
        Public Property doctorCode As String
        Public Property requestDate As String
        Public Property priority As String
        Public Property dischargeAdvice As String
        Public Property billed As String
        Public Property cancelled As String

    End Class
    Public Class PreviousNurseMedicineDetailsListRequest
        Public Property requestNo As String
    End Class
    Public Class PreviousNurseMedicineDetailsListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New PreviousNurseMedicineRequestDetailsListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class PreviousNurseMedicineRequestDetailsListWrap
        ''' <summary>
        ''' This list also has no initializer, so it is Nothing on a new wrapper.
        ''' </summary>
        Public Property previousNurseMedicineRequestDetails As List(Of PreviousNurseMedicineRequestDetails)
    End Class
    ''' <summary>
    ''' The sale, cancel and loose counts are all strings. Comparing or subtracting them needs
    ''' parsing first, since string comparison orders "10" before "9".
    ''' </summary>
    Public Class PreviousNurseMedicineRequestDetails
        Public Property slNo As String
        Public Property medicineName As String
        Public Property medicineCode As String
        Public Property pharmacyName As String
        Public Property pharmacyCode As String
        Public Property unitAmount As String
        Public Property quantity As String
        Public Property breakable As String
        Public Property loose As String
        Public Property breakQuantity As String
        Public Property billNo As String
        Public Property removed As String
        Public Property saved As String
        Public Property edited As String
        Public Property genericCode As String
        Public Property genericName As String
        Public Property saleQuantity As String
        Public Property cancelQuantity As String
        Public Property strip As String
        Public Property pack As String
        Public Property mrpType As String
        Public Property cancelled As String
        Public Property amount As String
        Public Property saleLoose As String
        Public Property cancelledLoose As String

    End Class
    ''' <summary>
    ''' A new instance starts with looseStatus "N", an empty genericCode and searchTerm, listCount
    ''' 50 and pageIndex 1. Those values stand unless a caller overrides them. schemeCode, ipNo,
    ''' hospitalCode and pharmacyCode have no default and remain Nothing.
    ''' </summary>
    Public Class NurseMedicineListRequest
        Public Property ipNo As String
        Public Property hospitalCode As String
        Public Property pharmacyCode As String
        Public Property looseStatus As String = "N"
        Public Property genericCode As String = ""
        Public Property schemeCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String = ""
    End Class
    Public Class NurseMedicineListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New NurseMedicineListWrap
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class NurseMedicineListWrap
        ''' <summary>
        ''' Like the other wrappers, this list is Nothing until it is assigned.
        ''' </summary>
        Public Property nurseMedicineList As List(Of NurseMedicineList)
    End Class

    ''' <summary>
    ''' One instance describes one medicine row. Stock, amount and unitAmount are text and must be
    ''' parsed before any arithmetic or numeric comparison.
    ''' </summary>
    Public Class NurseMedicineList
        Public Property medicineName As String
        Public Property medicineCode As String
        Public Property pharmacyCode As String
        Public Property unitAmount As String
        Public Property breakable As String
        Public Property breakQuantity As String
        Public Property genericCode As String
        Public Property genericName As String
        Public Property stock As String
        Public Property strip As String
        Public Property pack As String
        Public Property loose As String
        Public Property mrpType As String
        Public Property mcCode As String
        Public Property amount As String
        Public Property doubleVerification As String
    End Class

    ''' <summary>
    ''' This class uses the same paging defaults as NurseMedicineListRequest: listCount 50,
    ''' pageIndex 1 and an empty searchTerm. Only pharmacyCode has no default.
    ''' </summary>
    Public Class NurseGenericListRequest
        Public Property pharmacyCode As String
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String = ""
    End Class

End Namespace

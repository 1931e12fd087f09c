' Defines plain data holders for daily visit entries: a record shape with an integer orderId, a
' request shape carrying the same visit, pricing, discount, copay and tax fields without it, and a
' cancel request holding a visit serial number and a reason. Each response class pairs a success
' flag and apiVersion with one data object and an ErrorInfo. All four of those start non-null, so
' callers can read them before anything is assigned. No member holds logic, and amounts and
' percentages are strings, so any arithmetic has to parse them first.
Namespace EmrAPI
''' <summary>
''' Every field except orderId is a string, including rates, dates and visitCancel, so nothing here
''' checks format or range; taxDetails starts as an empty TaxDetails rather than Nothing.
''' </summary>
Public Class DailyVisitEntryList
    Public Property orderId As Integer
    Public Property visitName As String
    Public Property visitCode As String
    Public Property visitAlias As String
    Public Property doctorCode As String
    Public Property doctorName As String
    Public Property patientId As String
    Public Property ipNo As String
    Public Property visitDate As String
    Public Property visitRate As String
    Public Property discountPercentage As String
    Public Property discountAmount As String
    Public Property previousDiscountAmount As String
    Public Property copayAmount As String
    Public Property copayPercentage As String
    Public Property netAmount As String
    Public Property taxAmount As String
    Public Property visitSlNo As String
    Public Property slNo As String
    Public Property visitCancel As String
    Public Property insuranceSlNo As String
    Public Property consult As String
    Public Property scheme As String
    Public Property discountAuthority As String
    Public Property discountAuthorityCode As String
    Public Property discountCategory As String
    Public Property discountCategoryCode As String
    Public Property package As String
    Public Property packageCode As String
    Public Property userName As String
    Public Property taxDetails As New TaxDetails()
End Class
''' <summary>
''' Tax breakdown nested under a visit entry; it carries its own copay and discount amounts and
''' percentages alongside those on the parent, and nothing here keeps the two sets in step.
''' </summary>
Public Class TaxDetails
    Public Property taxCode As String
    Public Property taxName As String
    Public Property taxPercentage As String
    Public Property totalTax As String
    Public Property taxCash As String
    Public Property taxCredit As String
    Public Property taxCgst As String
    Public Property taxSgst As String
    Public Property copayAmount As String
    Public Property copayPercentage As String
    Public Property discountAmount As String
    Public Property discountPercentage As String
End Class

''' <summary>
''' Matches DailyVisitEntryList field for field except orderId, which this shape omits.
''' </summary>
Public Class DailyVisitEntryAddListRequest
    Public Property visitName As String
    Public Property visitCode As String
    Public Property visitAlias As String
    Public Property doctorCode As String
    Public Property doctorName As String
    Public Property patientId As String
    Public Property ipNo As String
    Public Property visitDate As String
    Public Property visitRate As String
    Public Property discountPercentage As String
    Public Property discountAmount As String
    Public Property previousDiscountAmount As String
    Public Property copayAmount As String
    Public Property copayPercentage As String
    Public Property netAmount As String
    Public Property taxAmount As String
    Public Property visitSlNo As String
    Public Property slNo As String
    Public Property visitCancel As String
    Public Property insuranceSlNo As String
    Public Property consult As String
    Public Property scheme As String
    Public Property discountAuthority As String
    Public Property discountAuthorityCode As String
    Public Property discountCategory As String
    Public Property discountCategoryCode As String
    Public Property package As String
    Public Property packageCode As String
    Public Property userName As String
    Public Property taxDetails As New TaxDetails()
End Class

Public Class DailyVisitEntryListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' Holds a single DailyVisitEntryAddListRequest rather than a collection, so one response
    ''' carries one visit entry.
    ''' </summary>
    Public Property data As New DailyVisitEntryAddListRequest
    Public Property errorinfo As New ErrorInfo
End Class

''' <summary>
''' Identifies the entry to cancel only by visitSlNo; both fields default to Nothing.
''' </summary>
Public Class CancelDailyVisitEntryRequest
    Public Property visitSlNo As String
    Public Property cancelReason As String
End Class
Public Class CancelDailyVisitEntryListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New CancelDailyVisitEntryRequest
    Public Property errorinfo As New ErrorInfo
End Class
End Namespace

' Defines the request and response shapes for lookups around daily visit entries and nurse
' medicine requests, all as plain auto-properties with no behaviour. Each response class follows
' one envelope: a success flag, an apiVersion string, a data object and an errorinfo object. The
' data object is usually a Wrap class that holds the list of result rows. Envelope objects are
' created up front, but the lists inside Wrap classes are not, so those lists stay Nothing until
' something assigns them.
Imports Microsoft.VisualBasic

Namespace EmrAPI
    ''' <summary>
    ''' A new response reports failure until success is set to True, and apiVersion starts as an
    ''' empty string. Because data and errorinfo are created here, code filling in a response can
    ''' set their members without checking for Nothing first; every Response class in this file sets
    ''' the same four defaults.
    ''' </summary>
    Public Class NurseGenericListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As NurseGenericListWrap = New NurseGenericListWrap()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class

    Public Class NurseGenericListWrap
        ''' <summary>
        ''' No initializer is given, so the list is Nothing until assigned, and code must check it
        ''' before enumerating or calling Add; the list in each Wrap class below behaves the same
        ''' way.
        ''' </summary>
        Public Property nurseGenericList As List(Of NurseGenericList)

    End Class
    Public Class NurseGenericList
        Public Property genericCode As String
        Public Property genericName As String
    End Class
    Public Class NurseMedicineAddListRequest
        Public Property ipNo As String
        Public Property patientId As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property pharmacyCode As String

        Public Property dischargeAdvice As String
        Public Property cancelReason As String
        Public Property looseStatus As String
        Public Property requestNo As String
        Public Property paymentMode As String
        Public Property priority As String

        ''' <summary>
        ''' Unlike the Wrap lists, this one starts as an empty list, so callers can Add detail rows
        ''' right away, and zero rows leaves an empty list rather than Nothing.
        ''' </summary>
        Public Property nurseMedicineDetailsList As List(Of PreviousNurseMedicineRequestDetails) = New List(Of PreviousNurseMedicineRequestDetails)
    End Class
    Public Class NurseMedicineAddListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' The data payload reuses the request class itself instead of a separate Wrap type, so the
        ''' response comes back in the same shape as an add-list request.
        ''' </summary>
        Public Property data As NurseMedicineAddListRequest = New NurseMedicineAddListRequest()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class

    Public Class NurseTemplateMedicineRequest
        Public Property templateCode As String
        Public Property pharmacyCode As String
        Public Property pharmacyName As String
    End Class
    Public Class VisitTypeListRequest
        ''' <summary>
        ''' Defaults to an empty string, so a request that never sets a search term carries ""
        ''' rather than Nothing, while hospitalCode has no default and stays Nothing unless set.
        ''' </summary>
        Public Property searchTerm As String = ""
        Public Property hospitalCode As String
    End Class

    Public Class VisitTypeListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As VisitTypeListWrap = New VisitTypeListWrap()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class
    ''' <summary>
    ''' Besides the visit type rows, the wrap carries taxMode and taxOnNet as strings at the list
    ''' level, so they apply to the response as a whole rather than to each row.
    ''' </summary>
    Public Class VisitTypeListWrap
        Public Property visitTypeList As List(Of VisitTypeList)
        Public Property taxMode As String
        Public Property taxOnNet As String
    End Class
    Public Class VisitTypeList
        Public Property visitName As String
        Public Property visitCode As String
        Public Property visitAlias As String
    End Class

    Public Class TaxHeadListRequest
        Public Property searchTerm As String = ""
    End Class

    Public Class TaxHeadListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As TaxHeadListWrap = New TaxHeadListWrap()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class
    Public Class TaxHeadListWrap
        Public Property taxHeadList As List(Of TaxHeadList)
    End Class
    ''' <summary>
    ''' Every percentage is held as a String, so callers must parse it before doing arithmetic with
    ''' it.
    ''' </summary>
    Public Class TaxHeadList
        Public Property taxCode As String
        Public Property taxName As String
        Public Property taxPurPercentage As String
        Public Property taxSalePercentage As String
        Public Property taxCessPercentage As String
        Public Property taxMrpPercentage As String
        Public Property taxAlias As String
        Public Property freeQuantityTax As String
    End Class

    Public Class DoctorTaxDetailsRequest
        Public Property hospitalCode As String
        Public Property doctorCode As String
        Public Property visitCode As String
        Public Property ipNo As String
    End Class
    Public Class DoctorTaxDetailsListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As DoctorTaxDetailsListWrap = New DoctorTaxDetailsListWrap()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class

    Public Class DoctorTaxDetailsListWrap
        Public Property doctorTaxDetails As List(Of DoctorTaxDetails)
    End Class
    ''' <summary>
    ''' Rates and percentages are strings here as well, and each of discount authority and discount
    ''' category comes as a name paired with a code.
    ''' </summary>
    Public Class DoctorTaxDetails
        Public Property taxCode As String
        Public Property taxName As String
        Public Property taxSplitPercentage As String
        Public Property taxSalePercentage As String
        Public Property visitRate As String
        Public Property copayPercentage As String
        Public Property discountPercentage As String
        Public Property discountAuthority As String
        Public Property discountAuthorityCode As String
        Public Property discountCategory As String
        Public Property discountCategoryCode As String


    End Class
    Public Class DiscountAuthorityCategoryListRequest
        Public Property discountType As String
        Public Property searchTerm As String = ""
    End Class

    Public Class DiscountAuthorityCategoryListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As DiscountAuthorityCategoryListWrap = New DiscountAuthorityCategoryListWrap()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class

    Public Class DiscountAuthorityCategoryListWrap
        Public Property discountAuthorityCategoryList As List(Of DiscountAuthorityCategoryList)
    End Class
    ''' <summary>
    ''' Each row is just a code and a description, so authorities and categories share one row shape
    ''' whatever discountType the request named.
    ''' </summary>
    Public Class DiscountAuthorityCategoryList
        Public Property code As String
        Public Property description As String
    End Class

    ''' <summary>
    ''' The only filter is ipNo; there is no hospital code or search term, unlike the other list
    ''' requests here.
    ''' </summary>
    Public Class PreviousDailyVisitEntryListRequest
        Public Property ipNo As String

    End Class

    Public Class PreviousDailyVisitEntryListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As PreviousDailyVisitEntryListWrap = New PreviousDailyVisitEntryListWrap()
        Public Property errorinfo As ErrorInfo = New ErrorInfo()
    End Class
    Public Class PreviousDailyVisitEntryListWrap
        ''' <summary>
        ''' Holds rows of DailyVisitEntryList, which start as Nothing like the other Wrap lists.
        ''' </summary>
        Public Property dailyVisitEntryList As List(Of DailyVisitEntryList)

    End Class

End Namespace

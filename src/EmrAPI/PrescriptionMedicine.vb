' Defines the request, the response envelope and the result rows for searching medicines.
' MedicineListRequest combines patient, doctor, hospital, pharmacy and scheme keys with search
' switches and paging defaults of 50 rows from page 1. MedicineListResponse starts as an
' unsuccessful reply with a non-Nothing MedicineListWrap and ErrorInfo, but the wrap's
' medicineList itself starts as Nothing. Medicine is a wide row whose every value, including
' prices, stock and codes, is stored as text, so all conversion is left to the caller.
Namespace EmrAPI
''' <summary>
''' Medicine search parameters. Defaults differ per field: some strings start as "" and others as
''' Nothing, and one flag starts True, so a new instance is not uniformly blank and code that checks
''' for "unset" must know each field's starting value.
''' </summary>
Public Class MedicineListRequest

    Public Property patientId() As String
        Get
            Return _patientId
        End Get
        Set(value As String)
            _patientId = value
        End Set
    End Property
    Private _patientId As String

    Public Property doCode() As String
        Get
            Return _doCode
        End Get
        Set(value As String)
            _doCode = value
        End Set
    End Property
    Private _doCode As String

    Public Property hospitalCode() As String
        Get
            Return _hospitalCode
        End Get
        Set(value As String)
            _hospitalCode = value
        End Set
    End Property
    Private _hospitalCode As String

    Public Property favourites() As Boolean
        Get
            Return _favourites
        End Get
        Set(value As Boolean)
            _favourites = value
        End Set
    End Property
    Private _favourites As Boolean


    ''' <summary>
    ''' allergyDisplay is a String here, unlike the Boolean of the same name in GenericListRequest,
    ''' so copying between the two needs a conversion such as CStr or CBool.
    ''' </summary>
    Public Property allergyDisplay() As String
        Get
            Return _allergyDisplay
        End Get
        Set(value As String)
            _allergyDisplay = value
        End Set
    End Property
    Private _allergyDisplay As String


    Public Property anyWhereSearch() As Boolean
        Get
            Return _anyWhereSearch
        End Get
        Set(value As Boolean)
            _anyWhereSearch = value
        End Set
    End Property
    ''' <summary>
    ''' anyWhereSearch starts as True, the only switch in this class that does; a new request has it
    ''' on unless it is set to False.
    ''' </summary>
    Private _anyWhereSearch As Boolean = True


    Public Property hideNonSaleable() As Boolean
        Get
            Return _hideNonSaleable
        End Get
        Set(value As Boolean)
            _hideNonSaleable = value
        End Set
    End Property
    ''' <summary>
    ''' hideNonSaleable, externalMedicine and templateMedicine start as False, so a new request has
    ''' all three off.
    ''' </summary>
    Private _hideNonSaleable As Boolean = False


    Public Property insured() As String
        Get
            Return _insured
        End Get
        Set(value As String)
            _insured = value
        End Set
    End Property
    ''' <summary>
    ''' insured, accessFrom, schemeCode and genericCode start as empty strings, so
    ''' String.IsNullOrEmpty treats them as unset and string methods can be called on them without a
    ''' Nothing check.
    ''' </summary>
    Private _insured As String = ""


    Public Property accessFrom() As String
        Get
            Return _accessFrom
        End Get
        Set(value As String)
            _accessFrom = value
        End Set
    End Property
    Private _accessFrom As String = ""


    Public Property schemeCode() As String
        Get
            Return _schemeCode
        End Get
        Set(value As String)
            _schemeCode = value
        End Set
    End Property
    Private _schemeCode As String = ""


    Public Property pharmacyCode() As String
        Get
            Return _pharmacyCode
        End Get
        Set(value As String)
            _pharmacyCode = value
        End Set
    End Property
    ''' <summary>
    ''' pharmacyCode has no initialiser and starts as Nothing, unlike the neighbouring scheme and
    ''' access fields that start as "".
    ''' </summary>
    Private _pharmacyCode As String


    Public Property externalMedicine() As Boolean
        Get
            Return _externalMedicine
        End Get
        Set(value As Boolean)
            _externalMedicine = value
        End Set
    End Property
    Private _externalMedicine As Boolean = False


    Public Property templateMedicine() As Boolean
        Get
            Return _templateMedicine
        End Get
        Set(value As Boolean)
            _templateMedicine = value
        End Set
    End Property
    Private _templateMedicine As Boolean = False


    Public Property searchTerm() As String
        Get
            Return _searchTerm
        End Get
        Set(value As String)
            _searchTerm = value
        End Set
    End Property
    ''' <summary>
    ''' searchTerm starts as Nothing, as in GenericListRequest, while genericCode just below starts
    ''' as "".
    ''' </summary>
    Private _searchTerm As String

    Public Property genericCode() As String
        Get
            Return _genericCode
        End Get
        Set(value As String)
            _genericCode = value
        End Set
    End Property
    ''' <summary>
    ''' genericCode matches the genericCode field on the Medicine rows; left as "" it is still a
    ''' non-Nothing value.
    ''' </summary>
    Private _genericCode As String = ""

    Public Property listCount() As Integer
        Get
            Return _listCount
        End Get
        Set(value As Integer)
            _listCount = value
        End Set
    End Property
    ''' <summary>
    ''' Page size defaults to 50 and, with pageIndex 1, a new request covers the first 50 rows.
    ''' Setting pageIndex to 2 with the default size would cover rows 51 to 100 if pages are counted
    ''' from 1.
    ''' </summary>
    Private _listCount As Integer = 50


    Public Property pageIndex() As Integer
        Get
            Return _pageIndex
        End Get
        Set(value As Integer)
            _pageIndex = value
        End Set
    End Property
    Private _pageIndex As Integer = 1
End Class

''' <summary>
''' Reply envelope for the medicine search. A new instance reads as unsuccessful, with apiVersion
''' "", and a data wrap and ErrorInfo already present.
''' </summary>
Public Class MedicineListResponse
    Public Property success() As Boolean
        Get
            Return _success
        End Get
        Set(value As Boolean)
            _success = value
        End Set
    End Property
    Private _success As Boolean = False

    Public Property apiVersion() As String
        Get
            Return _apiVersion
        End Get
        Set(value As String)
            _apiVersion = value
        End Set
    End Property
    Private _apiVersion As String = ""

    Public Property data() As MedicineListWrap
        Get
            Return _data
        End Get
        Set(value As MedicineListWrap)
            _data = value
        End Set
    End Property
    ''' <summary>
    ''' The wrap is created eagerly, so data is not Nothing on a new response, but data.medicineList
    ''' still is.
    ''' </summary>
    Private _data As MedicineListWrap = New MedicineListWrap

    Public Property errorinfo() As ErrorInfo
        Get
            Return _errorinfo
        End Get
        Set(value As ErrorInfo)
            _errorinfo = value
        End Set
    End Property
    Private _errorinfo As ErrorInfo = New ErrorInfo
End Class

''' <summary>
''' medicineList has no initialiser and stays Nothing until assigned; check it before iterating,
''' since a For Each over Nothing throws.
''' </summary>
Public Class MedicineListWrap

    Public Property medicineList() As List(Of Medicine)
        Get
            Return _medicineList
        End Get
        Set(value As List(Of Medicine))
            _medicineList = value
        End Set
    End Property
    Private _medicineList As List(Of Medicine)
End Class

''' <summary>
''' One medicine row with its generic link, item identity, dosing defaults, pricing, stock and
''' scheme details. Every member is a String that starts as Nothing; no member parses or validates
''' its value.
''' </summary>
Public Class Medicine

    Public Property genericName() As String
        Get
            Return _genericName
        End Get
        Set(value As String)
            _genericName = value
        End Set
    End Property
    Private _genericName As String

    Public Property genericCode() As String
        Get
            Return _genericCode
        End Get
        Set(value As String)
            _genericCode = value
        End Set
    End Property
    Private _genericCode As String

    Public Property genericAlias() As String
        Get
            Return _genericAlias
        End Get
        Set(value As String)
            _genericAlias = value
        End Set
    End Property
    Private _genericAlias As String

    ''' <summary>
    ''' doubleVerification, highValue, isConsumable and inDrugList are text flags; any test against
    ''' them must match the exact text the producer writes, including case.
    ''' </summary>
    Public Property doubleVerification() As String
        Get
            Return _doubleVerification
        End Get
        Set(value As String)
            _doubleVerification = value
        End Set
    End Property
    Private _doubleVerification As String

    Public Property highValue() As String
        Get
            Return _highValue
        End Get
        Set(value As String)
            _highValue = value
        End Set
    End Property
    Private _highValue As String

    Public Property itemCode() As String
        Get
            Return _itemCode
        End Get
        Set(value As String)
            _itemCode = value
        End Set
    End Property
    Private _itemCode As String

    Public Property itemName() As String
        Get
            Return _itemName
        End Get
        Set(value As String)
            _itemName = value
        End Set
    End Property
    Private _itemName As String

    Public Property itemAlias() As String
        Get
            Return _itemAlias
        End Get
        Set(value As String)
            _itemAlias = value
        End Set
    End Property
    Private _itemAlias As String

    Public Property strength() As String
        Get
            Return _strength
        End Get
        Set(value As String)
            _strength = value
        End Set
    End Property
    Private _strength As String

    Public Property drugCode() As String
        Get
            Return _drugCode
        End Get
        Set(value As String)
            _drugCode = value
        End Set
    End Property
    Private _drugCode As String

    Public Property category() As String
        Get
            Return _category
        End Get
        Set(value As String)
            _category = value
        End Set
    End Property
    Private _category As String

    Public Property isConsumable() As String
        Get
            Return _isConsumable
        End Get
        Set(value As String)
            _isConsumable = value
        End Set
    End Property
    Private _isConsumable As String

    Public Property itc_medicine() As String
        Get
            Return _itc_medicine
        End Get
        Set(value As String)
            _itc_medicine = value
        End Set
    End Property
    Private _itc_medicine As String

    ''' <summary>
    ''' Several values come as name and code pairs: frequency with frequencyCode, route with
    ''' routeCode, and uom with uomCode. Each member is set separately, so nothing keeps a name and
    ''' its code in step.
    ''' </summary>
    Public Property frequency() As String
        Get
            Return _frequency
        End Get
        Set(value As String)
            _frequency = value
        End Set
    End Property
    Private _frequency As String

    Public Property favourites() As String
        Get
            Return _favourites
        End Get
        Set(value As String)
            _favourites = value
        End Set
    End Property
    Private _favourites As String

    Public Property remarkCode() As String
        Get
            Return _remarkCode
        End Get
        Set(value As String)
            _remarkCode = value
        End Set
    End Property
    Private _remarkCode As String

    ''' <summary>
    ''' periodType and periodType1 are two separate fields with no link between them in this class.
    ''' </summary>
    Public Property periodType() As String
        Get
            Return _periodType
        End Get
        Set(value As String)
            _periodType = value
        End Set
    End Property
    Private _periodType As String

    Public Property periodType1() As String
        Get
            Return _periodType1
        End Get
        Set(value As String)
            _periodType1 = value
        End Set
    End Property
    Private _periodType1 As String

    Public Property remarks() As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            _remarks = value
        End Set
    End Property
    Private _remarks As String

    ''' <summary>
    ''' period and dosage are text, so a period of "5" needs Integer.Parse before any date
    ''' arithmetic, and an empty value throws when parsed.
    ''' </summary>
    Public Property period() As String
        Get
            Return _period
        End Get
        Set(value As String)
            _period = value
        End Set
    End Property
    Private _period As String

    Public Property dosage() As String
        Get
            Return _dosage
        End Get
        Set(value As String)
            _dosage = value
        End Set
    End Property
    Private _dosage As String

    Public Property fmCode() As String
        Get
            Return _fmCode
        End Get
        Set(value As String)
            _fmCode = value
        End Set
    End Property
    Private _fmCode As String

    ''' <summary>
    ''' mrp is text; Decimal.Parse("12.50") gives 12.5, and totals must be computed after parsing
    ''' rather than by concatenation.
    ''' </summary>
    Public Property mrp() As String
        Get
            Return _mrp
        End Get
        Set(value As String)
            _mrp = value
        End Set
    End Property
    Private _mrp As String

    Public Property route() As String
        Get
            Return _route
        End Get
        Set(value As String)
            _route = value
        End Set
    End Property
    Private _route As String

    Public Property routeCode() As String
        Get
            Return _routeCode
        End Get
        Set(value As String)
            _routeCode = value
        End Set
    End Property
    Private _routeCode As String

    Public Property uomCode() As String
        Get
            Return _uomCode
        End Get
        Set(value As String)
            _uomCode = value
        End Set
    End Property
    Private _uomCode As String

    Public Property uom() As String
        Get
            Return _uom
        End Get
        Set(value As String)
            _uom = value
        End Set
    End Property
    Private _uom As String

    Public Property inDrugList() As String
        Get
            Return _inDrugList
        End Get
        Set(value As String)
            _inDrugList = value
        End Set
    End Property
    Private _inDrugList As String

    Public Property categoryAlias() As String
        Get
            Return _categoryAlias
        End Get
        Set(value As String)
            _categoryAlias = value
        End Set
    End Property
    Private _categoryAlias As String

    Public Property frequencyCode() As String
        Get
            Return _frequencyCode
        End Get
        Set(value As String)
            _frequencyCode = value
        End Set
    End Property
    Private _frequencyCode As String

    ''' <summary>
    ''' stock is text, so comparing it directly is lexical: "10" is less than "9" as strings. Parse
    ''' it before checking availability.
    ''' </summary>
    Public Property stock() As String
        Get
            Return _stock
        End Get
        Set(value As String)
            _stock = value
        End Set
    End Property
    Private _stock As String

    Public Property scheme() As String
        Get
            Return _scheme
        End Get
        Set(value As String)
            _scheme = value
        End Set
    End Property
    Private _scheme As String

    ''' <summary>
    ''' firstDoseTime is a plain string with no time format enforced here.
    ''' </summary>
    Public Property firstDoseTime() As String
        Get
            Return _firstDoseTime
        End Get
        Set(value As String)
            _firstDoseTime = value
        End Set
    End Property
    Private _firstDoseTime As String

    Public Property coCode() As String
        Get
            Return _coCode
        End Get
        Set(value As String)
            _coCode = value
        End Set
    End Property
    Private _coCode As String
End Class
End Namespace

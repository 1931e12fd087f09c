' Describes one detail line of a service entry, the item type carried by
' ServiceEntryAddListRequest and PreviousServiceEntryDetailsListWrap. A line holds serial numbers,
' procedure and doctor, quantities and rates, discount and copay terms, package and insurance
' values, a tax breakdown, a date span, hourly charging and equipment. Every member is a String in
' a private field whose property stores and returns it unchanged, so no number, date or flag is
' parsed, validated or derived here.
Namespace EmrAPI
Public Class ServiceEntryListDetails
    ''' <summary>
    ''' slNo, itemSlNo, serviceNo and serviceSlNo are four independent text values; nothing here
    ''' keeps them consistent with each other or unique within a list.
    ''' </summary>
    Private _slNo As String
    Private _itemSlNo As String
    Private _serviceNo As String
    Private _serviceSlNo As String
    Private _procedureDescription As String
    Private _procedureCode As String
    Private _doctorCode As String
    Private _doctorName As String
    Private _unit As String
    ''' <summary>
    ''' previousQuantity sits beside quantity as a separate value. Setting quantity does not move
    ''' the old value into previousQuantity, so callers who want both must set both.
    ''' </summary>
    Private _previousQuantity As String
    Private _rate As String
    ''' <summary>
    ''' discountAmount, concession and previousDiscountAmount are stored separately and never netted
    ''' against rate or amount here. With rate "500" and discountAmount "50", amount stays whatever
    ''' the caller stored rather than becoming "450".
    ''' </summary>
    Private _discountAmount As String
    Private _concession As String
    Private _amount As String
    ''' <summary>
    ''' insured and patientInsured are two separate values, and the class does not keep them equal.
    ''' </summary>
    Private _insured As String
    ''' <summary>
    ''' package and packageRate are independent; setting package does not switch rate to packageRate
    ''' or change amount.
    ''' </summary>
    Private _package As String
    Private _packageRate As String
    ''' <summary>
    ''' copayAmount and copayPercentage are not derived from each other. With amount "1000" and
    ''' copayPercentage "10", copayAmount stays as stored instead of becoming "100".
    ''' </summary>
    Private _copayAmount As String
    Private _copayPercentage As String
    ''' <summary>
    ''' Each discount authority and discount category is held as a name and a code in separate
    ''' fields, and setting one of a pair leaves its partner unchanged.
    ''' </summary>
    Private _discountAuthority As String
    Private _discountAuthorityCode As String
    Private _discountCategory As String
    Private _discountCategoryCode As String
    Private _serviceStatus As String
    Private _previousDiscountAmount As String
    ''' <summary>
    ''' rateEdit is text, not Boolean, so any value the caller chooses is stored; interpreting it is
    ''' left to code outside this class.
    ''' </summary>
    Private _rateEdit As String
    ''' <summary>
    ''' taxName, taxPercentage, taxAmount, taxCode and taxSplit are kept side by side without
    ''' calculation. taxAmount is not recomputed when taxPercentage or amount changes.
    ''' </summary>
    Private _taxName As String
    Private _taxPercentage As String
    Private _taxAmount As String
    ''' <summary>
    ''' patientPayTax and customerPayTax are separate text values, with no rule here that they add
    ''' up to taxAmount.
    ''' </summary>
    Private _patientPayTax As String
    Private _customerPayTax As String
    ''' <summary>
    ''' itemValidated is plain text; storing it performs no validation of the line.
    ''' </summary>
    Private _itemValidated As String
    Private _taxCode As String
    Private _taxSplit As String
    ''' <summary>
    ''' fromDate and toDate have no format or ordering check, so a toDate earlier than fromDate is
    ''' accepted unchanged.
    ''' </summary>
    Private _fromDate As String
    Private _toDate As String
    Private _quantity As String
    ''' <summary>
    ''' equipment and equipmentCode are set independently, so a code can be present with no name, or
    ''' the reverse.
    ''' </summary>
    Private _equipment As String
    Private _equipmentCode As String
    ''' <summary>
    ''' hour, minimumHour, hourlyRate and hourlyRateDiscount are stored without calculation. With
    ''' hour "1" and minimumHour "3", nothing here raises the billed hours to 3 or multiplies by
    ''' hourlyRate.
    ''' </summary>
    Private _hour As String
    Private _minimumHour As String
    Private _hourlyRate As String
    Private _hourlyRateDiscount As String
    Private _patientInsured As String
    ''' <summary>
    ''' taxCgst and taxSgst are separate text values; the class does not check that they add up to
    ''' taxAmount or match taxPercentage.
    ''' </summary>
    Private _taxCgst As String
    Private _taxSgst As String

    Public Property slNo() As String
        Get
            Return Me._slNo
        End Get
        Set(ByVal value As String)
            Me._slNo = value
        End Set
    End Property

    Public Property itemSlNo() As String
        Get
            Return Me._itemSlNo
        End Get
        Set(ByVal value As String)
            Me._itemSlNo = value
        End Set
    End Property

    Public Property serviceNo() As String
        Get
            Return Me._serviceNo
        End Get
        Set(ByVal value As String)
            Me._serviceNo = value
        End Set
    End Property

    Public Property serviceSlNo() As String
        Get
            Return Me._serviceSlNo
        End Get
        Set(ByVal value As String)
            Me._serviceSlNo = value
        End Set
    End Property

    Public Property procedureDescription() As String
        Get
            Return Me._procedureDescription
        End Get
        Set(ByVal value As String)
            Me._procedureDescription = value
        End Set
    End Property

    Public Property procedureCode() As String
        Get
            Return Me._procedureCode
        End Get
        Set(ByVal value As String)
            Me._procedureCode = value
        End Set
    End Property

    Public Property doctorCode() As String
        Get
            Return Me._doctorCode
        End Get
        Set(ByVal value As String)
            Me._doctorCode = value
        End Set
    End Property

    Public Property doctorName() As String
        Get
            Return Me._doctorName
        End Get
        Set(ByVal value As String)
            Me._doctorName = value
        End Set
    End Property

    Public Property unit() As String
        Get
            Return Me._unit
        End Get
        Set(ByVal value As String)
            Me._unit = value
        End Set
    End Property

    Public Property previousQuantity() As String
        Get
            Return Me._previousQuantity
        End Get
        Set(ByVal value As String)
            Me._previousQuantity = value
        End Set
    End Property

    Public Property rate() As String
        Get
            Return Me._rate
        End Get
        Set(ByVal value As String)
            Me._rate = value
        End Set
    End Property

    Public Property discountAmount() As String
        Get
            Return Me._discountAmount
        End Get
        Set(ByVal value As String)
            Me._discountAmount = value
        End Set
    End Property

    Public Property concession() As String
        Get
            Return Me._concession
        End Get
        Set(ByVal value As String)
            Me._concession = value
        End Set
    End Property

    ''' <summary>
    ''' amount is never derived here from quantity, rate, discount or tax; it returns the last
    ''' stored text.
    ''' </summary>
    Public Property amount() As String
        Get
            Return Me._amount
        End Get
        Set(ByVal value As String)
            Me._amount = value
        End Set
    End Property

    Public Property insured() As String
        Get
            Return Me._insured
        End Get
        Set(ByVal value As String)
            Me._insured = value
        End Set
    End Property

    Public Property package() As String
        Get
            Return Me._package
        End Get
        Set(ByVal value As String)
            Me._package = value
        End Set
    End Property

    Public Property packageRate() As String
        Get
            Return Me._packageRate
        End Get
        Set(ByVal value As String)
            Me._packageRate = value
        End Set
    End Property

    Public Property copayAmount() As String
        Get
            Return Me._copayAmount
        End Get
        Set(ByVal value As String)
            Me._copayAmount = value
        End Set
    End Property

    Public Property copayPercentage() As String
        Get
            Return Me._copayPercentage
        End Get
        Set(ByVal value As String)
            Me._copayPercentage = value
        End Set
    End Property

    Public Property discountAuthority() As String
        Get
            Return Me._discountAuthority
        End Get
        Set(ByVal value As String)
            Me._discountAuthority = value
        End Set
    End Property

    Public Property discountAuthorityCode() As String
        Get
            Return Me._discountAuthorityCode
        End Get
        Set(ByVal value As String)
            Me._discountAuthorityCode = value
        End Set
    End Property

    Public Property discountCategory() As String
        Get
            Return Me._discountCategory
        End Get
        Set(ByVal value As String)
            Me._discountCategory = value
        End Set
    End Property

    Public Property discountCategoryCode() As String
        Get
            Return Me._discountCategoryCode
        End Get
        Set(ByVal value As String)
            Me._discountCategoryCode = value
        End Set
    End Property

    ''' <summary>
    ''' Opaque text; the class assigns no meaning to any status value.
    ''' </summary>
    Public Property serviceStatus() As String
        Get
            Return Me._serviceStatus
        End Get
        Set(ByVal value As String)
            Me._serviceStatus = value
        End Set
    End Property

    Public Property previousDiscountAmount() As String
        Get
            Return Me._previousDiscountAmount
        End Get
        Set(ByVal value As String)
            Me._previousDiscountAmount = value
        End Set
    End Property

    Public Property rateEdit() As String
        Get
            Return Me._rateEdit
        End Get
        Set(ByVal value As String)
            Me._rateEdit = value
        End Set
    End Property

    Public Property taxName() As String
        Get
            Return Me._taxName
        End Get
        Set(ByVal value As String)
            Me._taxName = value
        End Set
    End Property

    ''' <summary>
    ''' Held as written, so "18" and "18.00" are different strings even though they are numerically
    ''' equal.
    ''' </summary>
    Public Property taxPercentage() As String
        Get
            Return Me._taxPercentage
        End Get
        Set(ByVal value As String)
            Me._taxPercentage = value
        End Set
    End Property

    Public Property taxAmount() As String
        Get
            Return Me._taxAmount
        End Get
        Set(ByVal value As String)
            Me._taxAmount = value
        End Set
    End Property

    Public Property patientPayTax() As String
        Get
            Return Me._patientPayTax
        End Get
        Set(ByVal value As String)
            Me._patientPayTax = value
        End Set
    End Property

    Public Property customerPayTax() As String
        Get
            Return Me._customerPayTax
        End Get
        Set(ByVal value As String)
            Me._customerPayTax = value
        End Set
    End Property

    Public Property itemValidated() As String
        Get
            Return Me._itemValidated
        End Get
        Set(ByVal value As String)
            Me._itemValidated = value
        End Set
    End Property

    Public Property taxCode() As String
        Get
            Return Me._taxCode
        End Get
        Set(ByVal value As String)
            Me._taxCode = value
        End Set
    End Property

    Public Property taxSplit() As String
        Get
            Return Me._taxSplit
        End Get
        Set(ByVal value As String)
            Me._taxSplit = value
        End Set
    End Property

    Public Property fromDate() As String
        Get
            Return Me._fromDate
        End Get
        Set(ByVal value As String)
            Me._fromDate = value
        End Set
    End Property

    Public Property toDate() As String
        Get
            Return Me._toDate
        End Get
        Set(ByVal value As String)
            Me._toDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns exactly what was last set, Nothing on a new instance, so numeric callers must handle
    ''' Nothing and non-numeric text.
    ''' </summary>
    Public Property quantity() As String
        Get
            Return Me._quantity
        End Get
        Set(ByVal value As String)
            Me._quantity = value
        End Set
    End Property

    Public Property equipment() As String
        Get
            Return Me._equipment
        End Get
        Set(ByVal value As String)
            Me._equipment = value
        End Set
    End Property

    Public Property equipmentCode() As String
        Get
            Return Me._equipmentCode
        End Get
        Set(ByVal value As String)
            Me._equipmentCode = value
        End Set
    End Property

    Public Property hour() As String
        Get
            Return Me._hour
        End Get
        Set(ByVal value As String)
            Me._hour = value
        End Set
    End Property

    Public Property minimumHour() As String
        Get
            Return Me._minimumHour
        End Get
        Set(ByVal value As String)
            Me._minimumHour = value
        End Set
    End Property

    ''' <summary>
    ''' Held as text, so a value like "250.50" keeps its exact written form, trailing zeros
    ''' included.
    ''' </summary>
    Public Property hourlyRate() As String
        Get
            Return Me._hourlyRate
        End Get
        Set(ByVal value As String)
            Me._hourlyRate = value
        End Set
    End Property

    Public Property hourlyRateDiscount() As String
        Get
            Return Me._hourlyRateDiscount
        End Get
        Set(ByVal value As String)
            Me._hourlyRateDiscount = value
        End Set
    End Property

    Public Property patientInsured() As String
        Get
            Return Me._patientInsured
        End Get
        Set(ByVal value As String)
            Me._patientInsured = value
        End Set
    End Property

    Public Property taxCgst() As String
        Get
            Return Me._taxCgst
        End Get
        Set(ByVal value As String)
            Me._taxCgst = value
        End Set
    End Property

    ''' <summary>
    ''' Like every setter here, accepts Nothing and empty text without complaint.
    ''' </summary>
    Public Property taxSgst() As String
        Get
            Return Me._taxSgst
        End Get
        Set(ByVal value As String)
            Me._taxSgst = value
        End Set
    End Property
End Class
End Namespace

' Describes one recorded service entry row: identifiers such as serial numbers, ipNo, patient and
' financial year, plus the outlet, procedure, doctor and equipment involved, and the billing
' figures. Every member except orderId is a String in a private field behind a get/set property
' that stores and returns it unchanged. No parsing, rounding or checking happens here.
Namespace EmrAPI
Public Class ServiceEntryList
    ''' <summary>
    ''' orderId is the only numeric member and an auto-property, so it reads 0 until set, while
    ''' every String member reads Nothing until set.
    ''' </summary>
    Public Property orderId As Integer
    ''' <summary>
    ''' slNo, serviceNo and serviceSlNo are separate text values; nothing in this class ties them
    ''' together or keeps them unique across rows.
    ''' </summary>
    Private _slNo As String
    ''' <summary>
    ''' presentOutlet and outletCode are stored independently; setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Private _presentOutlet As String
    Private _serviceNo As String
    Private _ipNo As String
    Private _outletCode As String
    Private _outletName As String
    ''' <summary>
    ''' serviceDate is free text with no enforced format, so sorting or comparing it as a String
    ''' orders by characters, not by date.
    ''' </summary>
    Private _serviceDate As String
    Private _procedureDescription As String
    Private _procedureCode As String
    Private _doctorCode As String
    Private _doctorName As String
    ''' <summary>
    ''' equipmentCode shares its name with EquipmentList.equipmentCode, but equipment and
    ''' equipmentCode here are set independently of each other.
    ''' </summary>
    Private _equipment As String
    Private _equipmentCode As String
    ''' <summary>
    ''' quantity, rate, amount, discountAmount and totalTax are held as text and never computed from
    ''' one another here. Setting quantity to "2" and rate to "150" leaves amount as whatever was
    ''' last stored, Nothing on a new row, rather than "300".
    ''' </summary>
    Private _quantity As String
    Private _rate As String
    Private _amount As String
    Private _discountAmount As String
    ''' <summary>
    ''' serviceStatus is opaque text; this class attaches no meaning to any status value.
    ''' </summary>
    Private _serviceStatus As String
    Private _serviceSlNo As String
    Private _financialYear As String
    Private _patientId As String
    Private _patientName As String
    Private _totalTax As String
    Private _scheme As String
    Private _userName As String

    Public Property slNo() As String
        Get
            Return Me._slNo
        End Get
        Set(ByVal value As String)
            Me._slNo = value
        End Set
    End Property

    Public Property presentOutlet() As String
        Get
            Return Me._presentOutlet
        End Get
        Set(ByVal value As String)
            Me._presentOutlet = value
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

    Public Property ipNo() As String
        Get
            Return Me._ipNo
        End Get
        Set(ByVal value As String)
            Me._ipNo = value
        End Set
    End Property

    Public Property outletCode() As String
        Get
            Return Me._outletCode
        End Get
        Set(ByVal value As String)
            Me._outletCode = value
        End Set
    End Property

    Public Property outletName() As String
        Get
            Return Me._outletName
        End Get
        Set(ByVal value As String)
            Me._outletName = value
        End Set
    End Property

    Public Property serviceDate() As String
        Get
            Return Me._serviceDate
        End Get
        Set(ByVal value As String)
            Me._serviceDate = value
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

    Public Property quantity() As String
        Get
            Return Me._quantity
        End Get
        Set(ByVal value As String)
            Me._quantity = value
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

    ''' <summary>
    ''' Returns the stored text as is, so callers needing a number must parse it and handle Nothing
    ''' or non-numeric text themselves.
    ''' </summary>
    Public Property amount() As String
        Get
            Return Me._amount
        End Get
        Set(ByVal value As String)
            Me._amount = value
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

    Public Property serviceStatus() As String
        Get
            Return Me._serviceStatus
        End Get
        Set(ByVal value As String)
            Me._serviceStatus = value
        End Set
    End Property

    ''' <summary>
    ''' serviceSlNo and ipNo are the two values PreviousServiceEntryDetailsListRequest holds.
    ''' </summary>
    Public Property serviceSlNo() As String
        Get
            Return Me._serviceSlNo
        End Get
        Set(ByVal value As String)
            Me._serviceSlNo = value
        End Set
    End Property

    ''' <summary>
    ''' No format check; any string, including Nothing, is accepted.
    ''' </summary>
    Public Property financialYear() As String
        Get
            Return Me._financialYear
        End Get
        Set(ByVal value As String)
            Me._financialYear = value
        End Set
    End Property

    ''' <summary>
    ''' patientId and patientName are not linked; changing one does not update the other.
    ''' </summary>
    Public Property patientId() As String
        Get
            Return Me._patientId
        End Get
        Set(ByVal value As String)
            Me._patientId = value
        End Set
    End Property

    Public Property patientName() As String
        Get
            Return Me._patientName
        End Get
        Set(ByVal value As String)
            Me._patientName = value
        End Set
    End Property

    ''' <summary>
    ''' Kept apart from amount; adding tax to amount is left to callers.
    ''' </summary>
    Public Property totalTax() As String
        Get
            Return Me._totalTax
        End Get
        Set(ByVal value As String)
            Me._totalTax = value
        End Set
    End Property

    Public Property scheme() As String
        Get
            Return Me._scheme
        End Get
        Set(ByVal value As String)
            Me._scheme = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by the caller; the class fills in no default.
    ''' </summary>
    Public Property userName() As String
        Get
            Return Me._userName
        End Get
        Set(ByVal value As String)
            Me._userName = value
        End Set
    End Property
End Class
End Namespace

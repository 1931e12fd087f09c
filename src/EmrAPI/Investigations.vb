' Holds the data exchanged for investigation orders and for adding an investigation to a
' clinician's favourites or templates. Investigation is a flat record whose values are all text
' except one nested RadiologyCheckList object. InvestigationFavouritesAddRequestList carries the
' keys and two flags for a favourites add, and InvestigationFavouritesAddListResponse wraps one of
' those together with a success flag, apiVersion and errorinfo. No member validates or converts
' anything: each setter stores what it is given, including Nothing, so parsing and checking fall
' to the code that fills or reads these objects.
Namespace EmrAPI
''' <summary>
''' One investigation line with its ordering, billing, approval and scheduling details. Every String
''' member starts as Nothing until assigned, so a reader that calls string methods on an unset value
''' gets a NullReferenceException rather than an empty result.
''' </summary>
Public Class Investigation

    ''' <summary>
    ''' pdCode is the key this record shares with InvestigationFavouritesAddRequestList.pdCode
    ''' below; any lookup between the two depends on both holding the same text.
    ''' </summary>
    Public Property pdCode() As String
        Get
            Return _pdCode
        End Get
        Set(value As String)
            _pdCode = value
        End Set
    End Property
    Private _pdCode As String

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property
    Private _description As String

    Public Property cpt() As String
        Get
            Return _cpt
        End Get
        Set(value As String)
            _cpt = value
        End Set
    End Property
    Private _cpt As String

    ''' <summary>
    ''' The rate is stored as text, so arithmetic needs an explicit parse first, for example
    ''' Decimal.Parse("150.50") giving 150.5. A blank or Nothing value throws when parsed and is not
    ''' treated as zero.
    ''' </summary>
    Public Property rate() As String
        Get
            Return _rate
        End Get
        Set(value As String)
            _rate = value
        End Set
    End Property
    Private _rate As String
    Public Property docName() As String
        Get
            Return _docName
        End Get
        Set(value As String)
            _docName = value
        End Set
    End Property
    Private _docName As String
    ''' <summary>
    ''' reqDate, futureDate and requestedDate are plain strings with no format enforced. Comparing
    ''' them as strings orders them by characters, not by date: "9/1" sorts after "10/1".
    ''' </summary>
    Public Property reqDate() As String
        Get
            Return _reqDate
        End Get
        Set(value As String)
            _reqDate = value
        End Set
    End Property
    Private _reqDate As String
    Public Property remarks() As String
        Get
            Return _remarks
        End Get
        Set(value As String)
            _remarks = value
        End Set
    End Property
    Private _remarks As String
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
    ''' approvalRequired, approvalStatus and billed are text flags rather than Booleans, so their
    ''' accepted values are whatever the producer of the data writes. A check must compare against
    ''' that exact text, including its case.
    ''' </summary>
    Public Property approvalRequired() As String
        Get
            Return _approvalRequired
        End Get
        Set(value As String)
            _approvalRequired = value
        End Set
    End Property
    Private _approvalRequired As String
    Public Property outletCode() As String
        Get
            Return _outletCode
        End Get
        Set(value As String)
            _outletCode = value
        End Set
    End Property
    Private _outletCode As String
    Public Property approvalStatus() As String
        Get
            Return _approvalStatus
        End Get
        Set(value As String)
            _approvalStatus = value
        End Set
    End Property
    Private _approvalStatus As String
    Public Property billed() As String
        Get
            Return _billed
        End Get
        Set(value As String)
            _billed = value
        End Set
    End Property
    Private _billed As String
    Public Property group() As String
        Get
            Return _group
        End Get
        Set(value As String)
            _group = value
        End Set
    End Property
    Private _group As String
    Public Property type() As String
        Get
            Return _type
        End Get
        Set(value As String)
            _type = value
        End Set
    End Property
    Private _type As String
    Public Property priority() As String
        Get
            Return _priority
        End Get
        Set(value As String)
            _priority = value
        End Set
    End Property
    Private _priority As String
    ''' <summary>
    ''' itemSlNo and prSlNo are text, so sorting by them is lexical: "10" comes before "9" unless
    ''' the values are parsed to numbers first.
    ''' </summary>
    Public Property itemSlNo() As String
        Get
            Return _itemSlNo
        End Get
        Set(value As String)
            _itemSlNo = value
        End Set
    End Property
    Private _itemSlNo As String
    Public Property procName() As String
        Get
            Return _procName
        End Get
        Set(value As String)
            _procName = value
        End Set
    End Property
    Private _procName As String
    Public Property labStatus() As String
        Get
            Return _labStatus
        End Get
        Set(value As String)
            _labStatus = value
        End Set
    End Property
    Private _labStatus As String
    Public Property ipNo() As String
        Get
            Return _ipNo
        End Get
        Set(value As String)
            _ipNo = value
        End Set
    End Property
    Private _ipNo As String
    ''' <summary>
    ''' isFutureRequest is a text flag set independently of futureDate; nothing here requires
    ''' futureDate to be filled when the flag is set, or empty when it is not.
    ''' </summary>
    Public Property isFutureRequest() As String
        Get
            Return _isFutureRequest
        End Get
        Set(value As String)
            _isFutureRequest = value
        End Set
    End Property
    Private _isFutureRequest As String
    Public Property futureDate() As String
        Get
            Return _futureDate
        End Get
        Set(value As String)
            _futureDate = value
        End Set
    End Property
    Private _futureDate As String
    Public Property requestedDate() As String
        Get
            Return _requestedDate
        End Get
        Set(value As String)
            _requestedDate = value
        End Set
    End Property
    Private _requestedDate As String
    Public Property prSlNo() As String
        Get
            Return _prSlNo
        End Get
        Set(value As String)
            _prSlNo = value
        End Set
    End Property
    Private _prSlNo As String
    Public Property procd_priority() As String
        Get
            Return _procd_priority
        End Get
        Set(value As String)
            _procd_priority = value
        End Set
    End Property
    Private _procd_priority As String
    Public Property reportType() As String
        Get
            Return _reportType
        End Get
        Set(value As String)
            _reportType = value
        End Set
    End Property
    Private _reportType As String
    Public Property orderCheckList() As String
        Get
            Return _orderCheckList
        End Get
        Set(value As String)
            _orderCheckList = value
        End Set
    End Property
    Private _orderCheckList As String
    Public Property checkListMandatory() As String
        Get
            Return _checkListMandatory
        End Get
        Set(value As String)
            _checkListMandatory = value
        End Set
    End Property
    Private _checkListMandatory As String
    Public Property rateEdit() As String
        Get
            Return _rateEdit
        End Get
        Set(value As String)
            _rateEdit = value
        End Set
    End Property
    Private _rateEdit As String
    ''' <summary>
    ''' quantity is text like rate. Integer.Parse("2") gives 2, while an empty string throws, so
    ''' callers that total quantities must decide what an unset value means.
    ''' </summary>
    Public Property quantity() As String
        Get
            Return _quantity
        End Get
        Set(value As String)
            _quantity = value
        End Set
    End Property
    Private _quantity As String
    Public Property radiologyCheckList() As RadiologyCheckList
        Get
            Return _radiologyCheckList
        End Get
        Set(value As RadiologyCheckList)
            _radiologyCheckList = value
        End Set
    End Property
    ''' <summary>
    ''' Created at construction, so radiologyCheckList is a usable object on a new Investigation
    ''' even when no radiology data is supplied. It becomes Nothing only if something assigns
    ''' Nothing through the setter.
    ''' </summary>
    Private _radiologyCheckList As New RadiologyCheckList
End Class
''' <summary>
''' Input for adding one investigation code, identified by hospitalCode, doCode and pdCode, to a
''' clinician's favourites or templates. It is also reused as the data payload of
''' InvestigationFavouritesAddListResponse.
''' </summary>
Public Class InvestigationFavouritesAddRequestList
    Public Property hospitalCode() As String
        Get
            Return _hospitalCode
        End Get
        Set(value As String)
            _hospitalCode = value
        End Set
    End Property
    Private _hospitalCode As String
    Public Property doCode() As String
        Get
            Return _doCode
        End Get
        Set(value As String)
            _doCode = value
        End Set
    End Property
    Private _doCode As String

    Public Property pdCode() As String
        Get
            Return _pdCode
        End Get
        Set(value As String)
            _pdCode = value
        End Set
    End Property
    Private _pdCode As String

    ''' <summary>
    ''' template and favourite are independent Booleans that default to False. A new instance
    ''' therefore requests neither, and setting both to True is not prevented here.
    ''' </summary>
    Public Property template() As Boolean
        Get
            Return _template
        End Get
        Set(value As Boolean)
            _template = value
        End Set
    End Property
    Private _template As Boolean


    Public Property favourite() As Boolean
        Get
            Return _favourite
        End Get
        Set(value As Boolean)
            _favourite = value
        End Set
    End Property
    Private _favourite As Boolean

End Class
''' <summary>
''' Reply envelope for the favourites add. Every field is initialised, so a freshly built response
''' reads as a failure with an empty version, an empty data record and an empty ErrorInfo.
''' </summary>
Public Class InvestigationFavouritesAddListResponse
    Public Property success() As Boolean
        Get
            Return _success
        End Get
        Set(value As Boolean)
            _success = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as False, so a response that no code updates reads as unsuccessful instead of
    ''' silently successful.
    ''' </summary>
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

    Public Property data() As InvestigationFavouritesAddRequestList
        Get
            Return _data
        End Get
        Set(value As InvestigationFavouritesAddRequestList)
            _data = value
        End Set
    End Property
    ''' <summary>
    ''' The payload has the same type as the request, so a reply can hand back the hospitalCode,
    ''' doCode, pdCode and flags it acted on. It starts as a new empty instance, so reading
    ''' data.pdCode on a new response gives Nothing without throwing.
    ''' </summary>
    Private _data As InvestigationFavouritesAddRequestList = New InvestigationFavouritesAddRequestList
    Public Property errorinfo() As ErrorInfo
        Get
            Return _errorinfo
        End Get
        Set(value As ErrorInfo)
            _errorinfo = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as a new ErrorInfo, so errorinfo can be dereferenced on a new response without a null
    ''' check.
    ''' </summary>
    Private _errorinfo As ErrorInfo = New ErrorInfo
End Class
End Namespace

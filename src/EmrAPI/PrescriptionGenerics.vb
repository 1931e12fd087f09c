' Defines the request, the response envelope and the result rows for searching generic drug names.
' GenericListRequest carries patient, doctor and hospital keys, a search term, three Boolean
' switches and paging defaults of 50 rows from page 1. GenericListResponse holds success,
' apiVersion, errorinfo and a GenericListWrap. The wrap has three separate lists, one for each row
' shape: Generics, ExternalGenerics and TemplateGenerics. The lists start as Nothing, so a reader
' must check each one before iterating.
Namespace EmrAPI
''' <summary>
''' Search parameters for generic names. The Boolean switches default to False and the strings to
''' Nothing, so a new instance asks for no favourites, externals or templates and carries no search
''' term.
''' </summary>
Public Class GenericListRequest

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

    ''' <summary>
    ''' favourites is a Boolean here, while the Generics rows returned report favourites as text, so
    ''' the two cannot be compared directly.
    ''' </summary>
    Public Property favourites() As Boolean
        Get
            Return _favourites
        End Get
        Set(value As Boolean)
            _favourites = value
        End Set
    End Property
    Private _favourites As Boolean


    Public Property allergyDisplay() As Boolean
        Get
            Return _allergyDisplay
        End Get
        Set(value As Boolean)
            _allergyDisplay = value
        End Set
    End Property
    Private _allergyDisplay As Boolean


    ''' <summary>
    ''' externalGenerics and templateGenerics are independent switches; the wrap has a matching list
    ''' for each, genericListExternal and genericListTemplate, alongside genericList.
    ''' </summary>
    Public Property externalGenerics() As Boolean
        Get
            Return _externalGenerics
        End Get
        Set(value As Boolean)
            _externalGenerics = value
        End Set
    End Property
    Private _externalGenerics As Boolean


    Public Property templateGenerics() As Boolean
        Get
            Return _templateGenerics
        End Get
        Set(value As Boolean)
            _templateGenerics = value
        End Set
    End Property
    Private _templateGenerics As Boolean

    Public Property pharmacyCode() As String
        Get
            Return _pharmacyCode
        End Get
        Set(value As String)
            _pharmacyCode = value
        End Set
    End Property
    Private _pharmacyCode As String


    ''' <summary>
    ''' searchTerm starts as Nothing rather than an empty string, so code that trims or measures it
    ''' must set it first.
    ''' </summary>
    Public Property searchTerm() As String
        Get
            Return _searchTerm
        End Get
        Set(value As String)
            _searchTerm = value
        End Set
    End Property
    Private _searchTerm As String


    Public Property listCount() As Integer
        Get
            Return _listCount
        End Get
        Set(value As Integer)
            _listCount = value
        End Set
    End Property
    ''' <summary>
    ''' Page size defaults to 50 rows; with pageIndex 1 a new request asks for rows 1 to 50, and
    ''' pageIndex 3 would ask for rows 101 to 150 if pages are counted from 1. Zero or negative
    ''' values are not rejected here.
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
    ''' <summary>
    ''' The first page is 1, not 0.
    ''' </summary>
    Private _pageIndex As Integer = 1
End Class

''' <summary>
''' Reply envelope for the generic search. success starts False and apiVersion starts empty, while
''' data and errorinfo start as new objects so they can be read without null checks.
''' </summary>
Public Class GenericListResponse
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

    Public Property data() As GenericListWrap
        Get
            Return _data
        End Get
        Set(value As GenericListWrap)
            _data = value
        End Set
    End Property
    ''' <summary>
    ''' The wrap is created eagerly, but its three lists are not, so data.genericList on a new
    ''' response is Nothing.
    ''' </summary>
    Private _data As GenericListWrap = New GenericListWrap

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
''' Groups the three result lists by row shape. None is initialised, so each is Nothing until
''' assigned; an empty result and a list that was never set are different states, and a For Each
''' over a Nothing list throws.
''' </summary>
Public Class GenericListWrap
    Public Property genericList() As List(Of Generics)
        Get
            Return _genericList
        End Get
        Set(value As List(Of Generics))
            _genericList = value
        End Set
    End Property
    Private _genericList As List(Of Generics)

    Public Property genericListExternal() As List(Of ExternalGenerics)
        Get
            Return _genericListExternal
        End Get
        Set(value As List(Of ExternalGenerics))
            _genericListExternal = value
        End Set
    End Property
    Private _genericListExternal As List(Of ExternalGenerics)

    Public Property genericListTemplate() As List(Of TemplateGenerics)
        Get
            Return _genericListTemplate
        End Get
        Set(value As List(Of TemplateGenerics))
            _genericListTemplate = value
        End Set
    End Property
    Private _genericListTemplate As List(Of TemplateGenerics)
End Class

''' <summary>
''' Row for a generic drug: display text, code, alias and a favourites marker, all as text.
''' </summary>
Public Class Generics

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property
    Private _description As String

    Public Property code() As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property
    Private _code As String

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
    ''' favourites is text in this row, unlike the Boolean favourites in GenericListRequest; its
    ''' values are whatever the data producer supplies.
    ''' </summary>
    Public Property favourites() As String
        Get
            Return _favourites
        End Get
        Set(value As String)
            _favourites = value
        End Set
    End Property
    Private _favourites As String
End Class
''' <summary>
''' Row for an external generic, carrying only a description and a code.
''' </summary>
Public Class ExternalGenerics

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property
    Private _description As String

    Public Property code() As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property
    Private _code As String
End Class
''' <summary>
''' Row for a template generic: the Generics fields plus sortOrder.
''' </summary>
Public Class TemplateGenerics

    Public Property description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property
    Private _description As String

    Public Property code() As String
        Get
            Return _code
        End Get
        Set(value As String)
            _code = value
        End Set
    End Property
    Private _code As String

    Public Property genericAlias() As String
        Get
            Return _genericAlias
        End Get
        Set(value As String)
            _genericAlias = value
        End Set
    End Property
    Private _genericAlias As String

    Public Property favourites() As String
        Get
            Return _favourites
        End Get
        Set(value As String)
            _favourites = value
        End Set
    End Property
    Private _favourites As String

    ''' <summary>
    ''' sortOrder is text, so ordering rows by it directly is lexical: "10" precedes "2". Parse it
    ''' to a number first to get 2 before 10.
    ''' </summary>
    Public Property sortOrder() As String
        Get
            Return _sortOrder
        End Get
        Set(value As String)
            _sortOrder = value
        End Set
    End Property
    Private _sortOrder As String
End Class
End Namespace

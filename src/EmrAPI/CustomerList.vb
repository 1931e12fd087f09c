' Data shapes for a paged customer lookup. A customerListRequest carries the hospital code, page
' size, page number and search text. A customerListResponse returns a status, a message, an API
' version, error details and paging echoes. Its data member holds a customerListWrap, whose list
' contains customerdata code/description pairs. None of these classes has logic: each property
' only stores and returns its backing field, so all checks and paging happen in the code that
' fills them.
Imports System.Collections.Generic

Namespace EmrAPI
  Public Class customerListRequest

    Private _hospitalCode As String
    Public Property hospitalCode() As String
      Get
        Return _hospitalCode
      End Get
      Set(value As String)
        _hospitalCode = value
      End Set
    End Property
    ''' <summary>
    ''' Page size starts at 50 when the caller never sets it; nothing here rejects zero or negative
    ''' values, which are stored as given.
    ''' </summary>
    Private _listCount As Integer = 50
    Public Property listCount() As Integer
      Get
        Return _listCount
      End Get
      Set(value As Integer)
        _listCount = value
      End Set
    End Property

    ''' <summary>
    ''' The page number starts at 1, so an unset request asks for the first page under a 1-based
    ''' scheme; it is not range-checked.
    ''' </summary>
    Private _pageIndex As Integer = 1
    Public Property pageIndex() As Integer
      Get
        Return _pageIndex
      End Get
      Set(value As Integer)
        _pageIndex = value
      End Set
    End Property

    Private _searchTerm As String
    Public Property searchTerm() As String
      Get
        Return _searchTerm
      End Get
      Set(value As String)
        _searchTerm = value
      End Set
    End Property
  End Class
  ''' <summary>
  ''' A freshly built response reads as a failure with empty text (success False, message ""), so
  ''' code that returns it unfilled reports failure rather than a null message.
  ''' </summary>
  Public Class customerListResponse

    Private _success As Boolean = False
    Public Property success() As Boolean
      Get
        Return _success
      End Get
      Set(ByVal value As Boolean)
        _success = value
      End Set
    End Property
    Private _message As String = ""
    Public Property message() As String
      Get
        Return _message
      End Get
      Set(value As String)
        _message = value
      End Set
    End Property
    Private _apiVersion As String = ""
    Public Property apiVersion() As String
      Get
        Return _apiVersion
      End Get
      Set(ByVal value As String)
        _apiVersion = value
      End Set
    End Property
    ''' <summary>
    ''' Created eagerly, so data.customerList is an empty list rather than Nothing until a setter
    ''' replaces it.
    ''' </summary>
    Private _data As New customerListWrap
    Public Property data() As customerListWrap
      Get
        Return _data
      End Get
      Set(ByVal value As customerListWrap)
        _data = value
      End Set
    End Property
    Private _errorinfo As New ErrorInfo
    Public Property errorinfo() As ErrorInfo
      Get
        Return _errorinfo
      End Get
      Set(ByVal value As ErrorInfo)
        _errorinfo = value
      End Set
    End Property
    ''' <summary>
    ''' These paging echoes start at 0, not at the request's 50 and 1; they hold the request's
    ''' values only if the producer copies them across.
    ''' </summary>
    Private _ListCount As Integer
    Public Property ListCount() As Integer
      Get
        Return _ListCount
      End Get
      Set(value As Integer)
        _ListCount = value
      End Set
    End Property

    Private _PageIndex As Integer
    Public Property PageIndex() As Integer
      Get
        Return _PageIndex
      End Get
      Set(value As Integer)
        _PageIndex = value
      End Set
    End Property
  End Class

  Public Class customerListWrap
    Private _customerList As New List(Of customerdata)
    Public Property customerList() As List(Of customerdata)
      Get
        Return _customerList
      End Get
      Set(ByVal value As List(Of customerdata))
        _customerList = value
      End Set
    End Property
  End Class
  ''' <summary>
  ''' Code and description start as Nothing, so consumers that display them should expect null for
  ''' rows that were never filled.
  ''' </summary>
  Public Class customerdata
    Private _cuCode As String
    Public Property cuCode() As String
      Get
        Return _cuCode
      End Get
      Set(value As String)
        _cuCode = value
      End Set
    End Property
    Private _cuDesc As String
    Public Property cuDesc() As String
      Get
        Return _cuDesc
      End Get
      Set(value As String)
        _cuDesc = value
      End Set
    End Property

  End Class

End Namespace

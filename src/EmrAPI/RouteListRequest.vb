' Holds the search term and paging for a route lookup, defaulting to 50 rows from page 1.
Namespace EmrAPI
Public Class RouteListRequest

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
    ''' Same paging defaults as the generic and medicine requests: 50 rows per page, starting at
    ''' page 1.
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
End Namespace

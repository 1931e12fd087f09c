' Carries the header values ipNo and entryType together with the ServiceEntryListDetails lines to
' add. It has the same members as PreviousServiceEntryDetailsListWrap.
Namespace EmrAPI
Public Class ServiceEntryAddListRequest
    Private _ipNo As String
    Private _entryType As String
    ''' <summary>
    ''' Nothing until a list is set. The setter keeps the caller's list instance, so later changes
    ''' to that list show up here.
    ''' </summary>
    Private _serviceEntryListDetails As List(Of ServiceEntryListDetails)

    Public Property ipNo() As String
        Get
            Return Me._ipNo
        End Get
        Set(ByVal value As String)
            Me._ipNo = value
        End Set
    End Property

    Public Property entryType() As String
        Get
            Return Me._entryType
        End Get
        Set(ByVal value As String)
            Me._entryType = value
        End Set
    End Property

    Public Property serviceEntryListDetails() As List(Of ServiceEntryListDetails)
        Get
            Return Me._serviceEntryListDetails
        End Get
        Set(ByVal value As List(Of ServiceEntryListDetails))
            Me._serviceEntryListDetails = value
        End Set
    End Property
End Class
End Namespace

' Holds an earlier service entry's header values, ipNo and entryType, together with its detail
' lines. Its members match ServiceEntryAddListRequest by name and type, so values read here can be
' copied across member by member.
Namespace EmrAPI
Public Class PreviousServiceEntryDetailsListWrap
    Private _ipNo As String
    Private _entryType As String
    ''' <summary>
    ''' Nothing until set; each item is one ServiceEntryListDetails line.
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

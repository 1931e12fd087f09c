' Envelope for the details of an earlier service entry, pairing a success flag and API version
' with a PreviousServiceEntryDetailsListWrap payload and an ErrorInfo.
Namespace EmrAPI
Public Class PreviousServiceEntryDetailsListResponse
    ''' <summary>
    ''' Starts False, so a response nobody fills in reads as a failure.
    ''' </summary>
    Private _success As Boolean = False
    Private _apiVersion As String = ""
    ''' <summary>
    ''' data and errorinfo are created with the response, so callers can read them without a Nothing
    ''' check unless a setter later assigns Nothing. The payload's own detail list still starts as
    ''' Nothing.
    ''' </summary>
    Private _data As PreviousServiceEntryDetailsListWrap = New PreviousServiceEntryDetailsListWrap()
    Private _errorinfo As ErrorInfo = New ErrorInfo()

    Public Property success() As Boolean
        Get
            Return Me._success
        End Get
        Set(ByVal value As Boolean)
            Me._success = value
        End Set
    End Property

    Public Property apiVersion() As String
        Get
            Return Me._apiVersion
        End Get
        Set(ByVal value As String)
            Me._apiVersion = value
        End Set
    End Property

    Public Property data() As PreviousServiceEntryDetailsListWrap
        Get
            Return Me._data
        End Get
        Set(ByVal value As PreviousServiceEntryDetailsListWrap)
            Me._data = value
        End Set
    End Property

    Public Property errorinfo() As ErrorInfo
        Get
            Return Me._errorinfo
        End Get
        Set(ByVal value As ErrorInfo)
            Me._errorinfo = value
        End Set
    End Property
End Class

End Namespace

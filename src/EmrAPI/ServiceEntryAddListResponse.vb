' Envelope for the result of an add request: a success flag, an API version, an ErrorInfo and a
' data payload. The payload is typed as ServiceEntryAddListRequest, so the result carries the same
' ipNo, entryType and detail-line shape as the request.
Namespace EmrAPI
Public Class ServiceEntryAddListResponse
    Private _success As Boolean = False
    Private _apiVersion As String = ""
    ''' <summary>
    ''' data starts as a fresh ServiceEntryAddListRequest whose fields and list are all Nothing
    ''' until set.
    ''' </summary>
    Private _data As ServiceEntryAddListRequest = New ServiceEntryAddListRequest()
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

    Public Property data() As ServiceEntryAddListRequest
        Get
            Return Me._data
        End Get
        Set(ByVal value As ServiceEntryAddListRequest)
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

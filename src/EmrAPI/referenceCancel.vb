' Request and result for cancelling one reference. The request names the reference serial number,
' patient, doctor and a further code. The response mirrors the other responses' status, message
' and error details, except that apiVersion has no initializer. An unset apiVersion is therefore
' Nothing rather than "".
Namespace EmrAPI
''' <summary>
''' All four identifiers start as Nothing; nothing here requires any of them before the request is
''' used.
''' </summary>
Public Class referenceCancelRequest
  Private _refSlNo As String
  Public Property refSlNo() As String
    Get
      Return _refSlNo
    End Get
    Set(value As String)
      _refSlNo = value
    End Set
  End Property
  Private _patientID As String
  Public Property patientID() As String
    Get
      Return _patientID
    End Get
    Set(value As String)
      _patientID = value
    End Set
  End Property
  Private _doCode As String
  Public Property doCode() As String
    Get
      Return _doCode
    End Get
    Set(ByVal value As String)
      _doCode = value
    End Set
  End Property

  Private _mhCode As String
  Public Property mhCode() As String
    Get
      Return _mhCode
    End Get
    Set(ByVal value As String)
      _mhCode = value
    End Set
  End Property
End Class

''' <summary>
''' success defaults to False through Boolean's default value and message defaults to "", so an
''' untouched response reads as a failed cancel with empty text.
''' </summary>
Public Class referenceCancelResponse

  Private _success As Boolean
  Public Property success() As Boolean
    Get
      Return _success
    End Get
    Set(ByVal value As Boolean)
      _success = value
    End Set
  End Property
  Private _apiVersion As String
  Public Property apiVersion() As String
    Get
      Return _apiVersion
    End Get
    Set(ByVal value As String)
      _apiVersion = value
    End Set
  End Property
  Private _message As String = ""
  Public Property message() As String
    Get
      Return _message
    End Get
    Set(ByVal value As String)
      _message = value
    End Set
  End Property
  ''' <summary>
  ''' Created eagerly so callers can read errorinfo without a null check unless it is replaced.
  ''' </summary>
  Private _errorinfo As New ErrorInfo
  Public Property errorinfo() As ErrorInfo
    Get
      Return _errorinfo
    End Get
    Set(ByVal value As ErrorInfo)
      _errorinfo = value
    End Set
  End Property
End Class

End Namespace

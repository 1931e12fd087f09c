' Signature validation exchange. The request carries a doctor code, a password and a dsSlno value
' as plain strings, with no transformation here. The response carries status, message and error
' details. apiVersion has no initializer, so it is Nothing until set, while message starts as "".
Namespace EmrAPI
''' <summary>
''' All three fields start as Nothing; nothing here checks that any is present before the request is
''' sent.
''' </summary>
Public Class validateSignRequest
  Private _doCode As String
  Public Property doCode() As String
    Get
      Return _doCode
    End Get
    Set(ByVal value As String)
      _doCode = value
    End Set
  End Property
  Private _password As String
  Public Property password() As String
    Get
      Return _password
    End Get
    Set(ByVal value As String)
      _password = value
    End Set
  End Property
  Private _dsSlno As String
  Public Property dsSlno() As String
    Get
      Return _dsSlno
    End Get
    Set(ByVal value As String)
      _dsSlno = value
    End Set
  End Property
End Class

''' <summary>
''' success defaults to False, so a response that was never filled in reads as a failed validation.
''' </summary>
Public Class validateSignResponse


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
  ''' Pre-created so error details can be read without a null check unless replaced.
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

' A single-field request that carries the request type used to filter reference request types.
Imports System
Namespace EmrAPI
    Public Class referenceRequestTypeListRequest
    Private _requestType As String
    Public Property requestType() As String
      Get
        Return _requestType
      End Get
      Set(ByVal value As String)
        _requestType = value
      End Set
    End Property
  End Class
End Namespace

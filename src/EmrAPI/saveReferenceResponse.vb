' The result of a save is a response holding status, version, error details and a data member with
' a message. Unlike the list responses, data is not pre-created.
Imports System
Namespace EmrAPI
  Public Class saveReferenceResponse
    Private _success As Boolean = False
    Public Property success() As Boolean
      Get
        Return _success
      End Get
      Set(ByVal value As Boolean)
        _success = value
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
    ''' Nothing until assigned, so reading data.message on a response that was never filled throws
    ''' NullReferenceException.
    ''' </summary>
    Private _data As savereference
    Public Property data() As savereference
      Get
        Return _data
      End Get
      Set(ByVal value As savereference)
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
  End Class
  ''' <summary>
  ''' Wraps only the save's result text, which starts as Nothing.
  ''' </summary>
  Public Class savereference
    Private _message As String
    Public Property message() As String
      Get
        Return _message
      End Get
      Set(ByVal value As String)
        _message = value
      End Set
    End Property
  End Class


End Namespace

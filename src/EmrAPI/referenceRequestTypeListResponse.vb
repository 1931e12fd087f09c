' The reply listing reference request types follows the same layout as the other list replies. A
' status and version sit at the top, error details are pre-created, and a wrapper holds the list
' of text/value pairs. The wrapper and its list exist from construction, so an empty result is an
' empty list rather than Nothing. Each pair appears suited to display text plus a stored value,
' but both are plain strings with no checks.
Imports System
Imports System.Collections.Generic
Namespace EmrAPI
    Public Class referenceRequestTypeListResponse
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
      ''' Built at construction, so data.referenceRequestType can be read or appended to on a new
      ''' response without a null check.
      ''' </summary>
      Private _data As New referenceRequestTypewrap
      Public Property data() As referenceRequestTypewrap
        Get
          Return _data
        End Get
        Set(ByVal value As referenceRequestTypewrap)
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
    Public Class referenceRequestTypewrap
      ''' <summary>
      ''' Starts empty; a setter may replace it with Nothing, after which reads of Count would
      ''' throw.
      ''' </summary>
      Private _referenceRequestType As New List(Of referenceRequestType)
      Public Property referenceRequestType() As List(Of referenceRequestType)
        Get
          Return _referenceRequestType
        End Get
        Set(ByVal value As List(Of referenceRequestType))
          _referenceRequestType = value
        End Set
      End Property
    End Class
    ''' <summary>
    ''' Both members start as Nothing, and nothing ties the text to the value or enforces uniqueness
    ''' across entries.
    ''' </summary>
    Public Class referenceRequestType
      Private _ReqTypeText As String
      Public Property ReqTypeText() As String
        Get
          Return _ReqTypeText
        End Get
        Set(ByVal value As String)
          _ReqTypeText = value
        End Set
      End Property
      Private _ReqTypeValue As String
      Public Property ReqTypeValue() As String
        Get
          Return _ReqTypeValue
        End Get
        Set(ByVal value As String)
          _ReqTypeValue = value
        End Set
      End Property
    End Class
End Namespace

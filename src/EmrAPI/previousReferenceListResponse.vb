' The reply to a previous-reference query has three layers. previousReferenceListResponse holds
' status, API version and error details. Its data member holds a previousReferenceListwrap, which
' holds the list of previousReferenceList rows. Unlike the customer and cancel responses, it has
' no message property. Every row field is a String, including the date, so any formatting or
' parsing is done by whoever fills or reads it.
Imports System
Imports System.Collections.Generic
Namespace EmrAPI
    ''' <summary>
    ''' success starts False and apiVersion starts at "", so an unfilled response reads as failed
    ''' with an empty version.
    ''' </summary>
    Public Class previousReferenceListResponse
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
      ''' Pre-built wrapper: data.previousReferenceList is an empty list until replaced, so reading
      ''' Count on a new response does not throw.
      ''' </summary>
      Private _data As New previousReferenceListwrap
      Public Property data() As previousReferenceListwrap
        Get
          Return _data
        End Get
        Set(ByVal value As previousReferenceListwrap)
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
    ''' This wrapper's property shares its name with the row class, so inside this class that name
    ''' can refer to either; the declared type is the row class.
    ''' </summary>
    Public Class previousReferenceListwrap
      Private _previousReferenceList As New List(Of previousReferenceList)
      Public Property previousReferenceList() As List(Of previousReferenceList)
        Get
          Return _previousReferenceList
        End Get
        Set(ByVal value As List(Of previousReferenceList))
          _previousReferenceList = value
        End Set
      End Property
    End Class

    ''' <summary>
    ''' Each row describes one reference entry. Its fields start as Nothing and are neither
    ''' validated nor linked to each other here.
    ''' </summary>
    Public Class previousReferenceList
      Private _refSlno As String
      Public Property refSlno() As String
        Get
          Return _refSlno
        End Get
        Set(ByVal value As String)
          _refSlno = value
        End Set
      End Property
      ''' <summary>
      ''' The date is kept as text, so its format is whatever the producer writes and nothing here
      ''' converts or compares it as a date.
      ''' </summary>
      Private _RefDate As String
      Public Property RefDate() As String
        Get
          Return _RefDate
        End Get
        Set(ByVal value As String)
          _RefDate = value
        End Set
      End Property
      Private _RefReason As String
      Public Property RefReason() As String
        Get
          Return _RefReason
        End Get
        Set(ByVal value As String)
          _RefReason = value
        End Set
      End Property
      Private _RefReqAs As String
      Public Property RefReqAs() As String
        Get
          Return _RefReqAs
        End Get
        Set(ByVal value As String)
          _RefReqAs = value
        End Set
      End Property
      Private _RefDocTo As String
      Public Property RefDocTo() As String
        Get
          Return _RefDocTo
        End Get
        Set(ByVal value As String)
          _RefDocTo = value
        End Set
      End Property
      Private _RefDocFrom As String
      Public Property RefDocFrom() As String
        Get
          Return _RefDocFrom
        End Get
        Set(ByVal value As String)
          _RefDocFrom = value
        End Set
      End Property
      Private _RefDep As String
      Public Property RefDep() As String
        Get
          Return _RefDep
        End Get
        Set(ByVal value As String)
          _RefDep = value
        End Set
      End Property
      Private _RefNote As String
      Public Property RefNote() As String
        Get
          Return _RefNote
        End Get
        Set(ByVal value As String)
          _RefNote = value
        End Set
      End Property
      Private _RefReqType As String
      Public Property RefReqType() As String
        Get
          Return _RefReqType
        End Get
        Set(ByVal value As String)
          _RefReqType = value
        End Set
      End Property
    End Class
End Namespace

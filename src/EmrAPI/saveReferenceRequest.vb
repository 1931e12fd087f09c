' Input for saving a reference. saveReferenceRequest holds the patient, admission and
' requesting-doctor details once. Its referencerequest list carries one ReferenceRequestList entry
' per target doctor, each with its own remarks, request type and reference-as value. Dates travel
' as strings, with no parsing here.
Imports System
Imports System.Collections.Generic
Namespace EmrAPI
    Public Class saveReferenceRequest
    Private _patientId As String
    Public Property patientId() As String
      Get
        Return _patientId
      End Get
      Set(ByVal value As String)
        _patientId = value
      End Set
    End Property
    Private _ipNo As String
    Public Property ipNo() As String
      Get
        Return _ipNo
      End Get
      Set(ByVal value As String)
        _ipNo = value
      End Set
    End Property
    ''' <summary>
    ''' Kept as text, so the date format must match whatever the consumer of this request parses.
    ''' </summary>
    Private _admittedDate As String
    Public Property admittedDate() As String
      Get
        Return _admittedDate
      End Get
      Set(ByVal value As String)
        _admittedDate = value
      End Set
    End Property
    Private _hospitalCode As String
    Public Property hospitalCode() As String
      Get
        Return _hospitalCode
      End Get
      Set(ByVal value As String)
        _hospitalCode = value
      End Set
    End Property

    ''' <summary>
    ''' The requesting doctor is set once here, while each target doctor is set per entry in
    ''' referencerequest.
    ''' </summary>
    Private _ReqByDoctorCode As String
    Public Property ReqByDoctorCode() As String
      Get
        Return _ReqByDoctorCode
      End Get
      Set(ByVal value As String)
        _ReqByDoctorCode = value
      End Set
    End Property
    Private _reqFrom As String
    Public Property reqFrom() As String
      Get
        Return _reqFrom
      End Get
      Set(ByVal value As String)
        _reqFrom = value
      End Set
    End Property

    Private _refSlno As String
    Public Property refSlno() As String
      Get
        Return _refSlno
      End Get
      Set(ByVal value As String)
        _refSlno = value
      End Set
    End Property
    Private _reqToDate As String
    Public Property reqToDate() As String
      Get
        Return _reqToDate
      End Get
      Set(ByVal value As String)
        _reqToDate = value
      End Set
    End Property
    ''' <summary>
    ''' Unlike the response wrappers' lists, this list has no initializer and is Nothing until
    ''' assigned. Callers must set a list before adding entries, or iterating it throws
    ''' NullReferenceException.
    ''' </summary>
    Private _referencerequest As List(Of ReferenceRequestList)
  Public Property referencerequest() As List(Of ReferenceRequestList)
    Get
      Return _referencerequest
    End Get
    Set(ByVal value As List(Of ReferenceRequestList))
      _referencerequest = value
    End Set
  End Property
End Class
''' <summary>
''' One entry per target of the reference. Several doctors are expressed as several entries, all
''' sharing the parent's patient and requester fields.
''' </summary>
Public Class ReferenceRequestList
    Private _reqToDoctorCode As String
    Public Property reqToDoctorCode() As String
      Get
        Return _reqToDoctorCode
      End Get
      Set(ByVal value As String)
        _reqToDoctorCode = value
      End Set
    End Property
    Private _remarks As String
    Public Property remarks() As String
      Get
        Return _remarks
      End Get
      Set(ByVal value As String)
        _remarks = value
      End Set
    End Property
    Private _requestType As String
  Public Property requestType() As String
    Get
      Return _requestType
    End Get
    Set(ByVal value As String)
      _requestType = value
    End Set
  End Property
    Private _referenceAs As String
    Public Property referenceAs() As String
      Get
        Return _referenceAs
      End Get
      Set(ByVal value As String)
        _referenceAs = value
      End Set
    End Property

End Class
End Namespace

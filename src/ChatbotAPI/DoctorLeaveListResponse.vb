' Plain data classes form one nested response: a DoctorLeaveListResponse holds a DoctorListwrap,
' which holds a list of DoctorLeaveListdtl doctor records, and each record holds a list of
' ConsultDtl session entries. None of the classes has logic; every property only reads or writes
' its backing field. Callers fill the graph from the top down. The defaults differ by level, so
' which parts start as Nothing matters when adding entries.
Imports System.Collections.Generic

Namespace ChatbotAPI
    ''' <summary>
    ''' Top-level result object. success and apiVersion start as False and "", and data and
    ''' errorinfo start as fresh instances, so a new response can be read without null checks at
    ''' this level.
    ''' </summary>
    Public Class DoctorLeaveListResponse

        Public Sub New()
        End Sub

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
        ''' Each response gets its own wrapper, but the wrapper's doctor list still starts as
        ''' Nothing.
        ''' </summary>
        Private _data As DoctorListwrap = New DoctorListwrap
        Public Property data() As DoctorListwrap
            Get
                Return _data
            End Get
            Set(ByVal value As DoctorListwrap)
                _data = value
            End Set
        End Property

        ''' <summary>
        ''' A new ErrorInfo is created per response even when success ends up True.
        ''' </summary>
        Private _errorinfo As ErrorInfo = New ErrorInfo
        Public Property errorinfo() As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(ByVal value As ErrorInfo)
                _errorinfo = value
            End Set
        End Property

        ''' <summary>
        ''' ListCount and PageIndex default to 0. Nothing here ties ListCount to the number of
        ''' entries in data, so the caller must set it to match.
        ''' </summary>
        Private _ListCount As Integer
        Public Property ListCount() As Integer
            Get
                Return _ListCount
            End Get
            Set(ByVal value As Integer)
                _ListCount = value
            End Set
        End Property

        Private _PageIndex As Integer
        Public Property PageIndex() As Integer
            Get
                Return _PageIndex
            End Get
            Set(ByVal value As Integer)
                _PageIndex = value
            End Set
        End Property
    End Class

    Public Class DoctorListwrap
        Public Sub New()
        End Sub
        ''' <summary>
        ''' No initializer, so this list is Nothing until a caller assigns one; adding to it before
        ''' then fails with a NullReferenceException.
        ''' </summary>
        Private _doctorLeaveListdtl As List(Of DoctorLeaveListdtl)
        Public Property doctorLeaveListdtl() As List(Of DoctorLeaveListdtl)
            Get
                Return _doctorLeaveListdtl
            End Get
            Set(ByVal value As List(Of DoctorLeaveListdtl))
                _doctorLeaveListdtl = value
            End Set
        End Property
    End Class
    Public Class DoctorLeaveListdtl
        Public Sub New()
        End Sub
        ''' <summary>
        ''' doctorName and doc_Code default to Nothing, unlike the other strings in this class,
        ''' which start as "".
        ''' </summary>
        Private _doctorName As String
        Public Property doctorName() As String
            Get
                Return _doctorName
            End Get
            Set(ByVal value As String)
                _doctorName = value
            End Set
        End Property
        Private _doc_Code As String
        Public Property doc_Code() As String
            Get
                Return _doc_Code
            End Get
            Set(ByVal value As String)
                _doc_Code = value
            End Set
        End Property
        Private _qualification As String = ""
        Public Property qualification() As String
            Get
                Return _qualification
            End Get
            Set(ByVal value As String)
                _qualification = value
            End Set
        End Property
        Private _department As String = ""
        Public Property department() As String
            Get
                Return _department
            End Get
            Set(ByVal value As String)
                _department = value
            End Set
        End Property
        Private _mobile As String = ""
        Public Property mobile() As String
            Get
                Return _mobile
            End Get
            Set(ByVal value As String)
                _mobile = value
            End Set
        End Property
        Private _imagepath As String = ""
        Public Property imagepath() As String
            Get
                Return _imagepath
            End Get
            Set(ByVal value As String)
                _imagepath = value
            End Set
        End Property
        ''' <summary>
        ''' Starts as an empty list, so sessions can be added right away and an unfilled record
        ''' yields zero sessions rather than Nothing.
        ''' </summary>
        Private _consultationSessions As List(Of ConsultDtl) = New List(Of ConsultDtl)
        Public Property consultationSessions() As List(Of ConsultDtl)
            Get
                Return _consultationSessions
            End Get
            Set(ByVal value As List(Of ConsultDtl))
                _consultationSessions = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Single session entry. Both strings start as Nothing, and Status takes any text, since no set
    ''' of allowed values is checked here.
    ''' </summary>
    Public Class ConsultDtl
        Public Sub New()
        End Sub
        Private _ConsultationSession As String
        Public Property ConsultationSession() As String
            Get
                Return _ConsultationSession
            End Get
            Set(ByVal value As String)
                _ConsultationSession = value
            End Set
        End Property
        Private _Status As String
        Public Property Status() As String
            Get
                Return _Status
            End Get
            Set(ByVal value As String)
                _Status = value
            End Set
        End Property
    End Class
End Namespace

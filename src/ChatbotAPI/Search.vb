' SearchAll is a response envelope around a SearchData payload, and SearchListAll carries the
' search input. That input is a sort value, a context, the query text and department, doctor and
' hospital codes. In SearchListAll only context and query start as ""; the other four strings
' start as Nothing, so code reading a request built in code must allow for both.
Imports System.Runtime.Serialization

Namespace ChatbotAPI
    Public Class SearchAll
        ''' <summary>
        ''' _success starts False, so a response is reported as failed until code sets it.
        ''' </summary>
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        Private _errorinfo As ErrorInfo
        Private _data As SearchData

        ''' <summary>
        ''' Creates errorinfo and data at once, so code building a search response can write into
        ''' either without a null check.
        ''' </summary>
        Public Sub New()
            _errorinfo = New ErrorInfo()
            _data = New SearchData()
        End Sub

        <DataMember()>
        Public Property success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
            End Set
        End Property

        <DataMember()>
        Public Property apiVersion() As String
            Get
                Return _apiVersion
            End Get
            Set(ByVal value As String)
                _apiVersion = value
            End Set
        End Property

        <DataMember()>
        Public Property message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property

        <DataMember()>
        Public Property errorinfo() As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(ByVal value As ErrorInfo)
                _errorinfo = value
            End Set
        End Property

        <DataMember()>
        Public Property data() As SearchData
            Get
                Return _data
            End Get
            Set(ByVal value As SearchData)
                _data = value
            End Set
        End Property
    End Class

    <DataContract()>
    Public Class SearchListAll
        ''' <summary>
        ''' sort is a free string, and no accepted values are enforced here.
        ''' </summary>
        Private _sort As String
        Private _context As String = ""
        Private _query As String = ""
        ''' <summary>
        ''' These three codes start as Nothing, so an empty filter can arrive as either Nothing or
        ''' "" depending on how the request was built.
        ''' </summary>
        Private _departmentCode As String
        Private _doctorCode As String
        Private _hospitalCode As String


        <DataMember()>
        Public Property sort() As String
            Get
                Return _sort
            End Get
            Set(ByVal value As String)
                _sort = value
            End Set
        End Property


        <DataMember()>
        Public Property context() As String
            Get
                Return _context
            End Get
            Set(ByVal value As String)
                _context = value
            End Set
        End Property

        <DataMember()>
        Public Property query() As String
            Get
                Return _query
            End Get
            Set(ByVal value As String)
                _query = value
            End Set
        End Property

        <DataMember()>
        Public Property departmentCode() As String
            Get
                Return _departmentCode
            End Get
            Set(ByVal value As String)
                _departmentCode = value
            End Set
        End Property

        <DataMember()>
        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                _doctorCode = value
            End Set
        End Property

        <DataMember()>
        Public Property hospitalCode() As String
            Get
                Return _hospitalCode
            End Get
            Set(ByVal value As String)
                _hospitalCode = value
            End Set
        End Property

    End Class

End Namespace

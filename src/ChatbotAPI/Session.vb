' Session list response: Session wraps a SessionData payload holding a page number and a list of
' SessionList entries. Each entry names a session code, session name, doctor code and hospital
' code. The constructors chain, so a new Session already holds an empty list inside data, and code
' can call data.sessionList.Add without creating anything first. pageNo is an Int32 that starts at
' 0, and nothing here checks it against the list length or any bound.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization
Imports System.Collections.Generic

Namespace ChatbotAPI
    <DataContract()>
    Public Class SessionData
        Private _sessionList As System.Collections.Generic.List(Of SessionList)
        Private _pageNo As Int32

        Public Sub New()
            ' An empty list rather than Nothing, so a response with no sessions carries an empty
            ' collection instead of null. The setter can still replace the list with Nothing.
            _sessionList = New List(Of SessionList)
        End Sub

        <DataMember()>
        Public Property sessionList() As List(Of SessionList)
            Get
                Return _sessionList
            End Get
            Set(ByVal value As List(Of SessionList))
                _sessionList = value
            End Set
        End Property

        <DataMember()>
        Public Property pageNo() As Int32
            Get
                Return _pageNo
            End Get
            Set(ByVal value As Int32)
                _pageNo = value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' One session entry. Every string starts as "", so an entry added without setting its fields
    ''' carries empty codes rather than nulls.
    ''' </summary>
    <DataContract()>
    Public Class SessionList
        Private _sessionCode As String = ""
        Private _sessionName As String = ""
        Private _doctorCode As String = ""
        Private _hospitalCode As String = ""

        <DataMember()>
        Public Property sessionCode() As String
            Get
                Return _sessionCode
            End Get
            Set(ByVal value As String)
                _sessionCode = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionName() As String
            Get
                Return _sessionName
            End Get
            Set(ByVal value As String)
                _sessionName = value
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

    ''' <summary>
    ''' data is declared before errorinfo, but DataContractSerializer orders members that have no
    ''' explicit Order alphabetically. The declaration order here therefore does not decide the
    ''' order on the wire.
    ''' </summary>
    <DataContract()>
    Public Class Session
        ''' <summary>
        ''' _success starts False, so a Session returned without setting it reports failure even
        ''' when sessionList holds entries.
        ''' </summary>
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        Private _data As SessionData
        Private _errorinfo As ErrorInfo

        Public Sub New()
            _data = New SessionData()
            _errorinfo = New ErrorInfo()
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
        Public Property data() As SessionData
            Get
                Return _data
            End Get
            Set(ByVal value As SessionData)
                _data = value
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
    End Class
End Namespace

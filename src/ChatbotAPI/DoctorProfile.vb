' Response envelope holding a success flag, apiVersion, message, an ErrorInfo and a
' DoctorProfileInfo payload, each serialized under its property name. The constructor creates
' errorinfo and data so a new instance can be filled without null checks. success starts as False
' and message starts as "".
Imports System.Runtime.Serialization

Namespace ChatbotAPI
    <DataContract()>
    Public Class DoctorProfile
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        Private _errorinfo As ErrorInfo
        Private _data As DoctorProfileInfo

        Public Sub New()
            _errorinfo = New ErrorInfo()
            _data = New DoctorProfileInfo()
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


        ''' <summary>
        ''' Assigning Nothing here discards the constructor's instance, and the getter then returns
        ''' Nothing.
        ''' </summary>
        <DataMember()>
        Public Property data() As DoctorProfileInfo
            Get
                Return _data
            End Get
            Set(ByVal value As DoctorProfileInfo)
                _data = value
            End Set
        End Property


    End Class

End Namespace

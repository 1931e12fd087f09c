' Holds a logout result: a success flag, apiVersion, message, an ErrorInfo and a data value that,
' unlike the other result classes, is a plain string rather than a nested object.
Imports Microsoft.VisualBasic

Namespace PatientAPI

    Public Class logoutdto

        ''' <summary>
        ''' Defaults to False until set.
        ''' </summary>
        Private _success As Boolean
        ''' <summary>
        ''' Starts as "", so data reads as an empty string on a new instance, not Nothing.
        ''' </summary>
        Private _data As String = ""
        Private _apiVersion As String = ""
        Private _message As String = ""

        ''' <summary>
        ''' Created eagerly, so errorinfo is never Nothing until a caller assigns Nothing to it.
        ''' </summary>
        Private _errorinfo As New ErrorInfo

        Public Property success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
            End Set
        End Property
        Public Property data() As String
            Get
                Return _data
            End Get
            Set(ByVal value As String)
                _data = value
            End Set
        End Property

        Public Property apiVersion() As String
            Get
                Return _apiVersion
            End Get
            Set(ByVal value As String)
                _apiVersion = value
            End Set
        End Property
        Public Property message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property
        Public Property errorinfo As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(value As ErrorInfo)
                _errorinfo = value
            End Set
        End Property
    End Class

End Namespace

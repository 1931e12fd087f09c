' Holds a user-name availability result. UserNameAvailability carries a success flag, apiVersion,
' message, an ErrorInfo and a UserNameAvailabilityInfo payload that pairs a userName string with
' an available flag. The payload is created with its parent, so on a new instance data.userName
' reads "" and data.available reads False.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    Public Class UserNameAvailability
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Created eagerly, so data is never Nothing unless a caller assigns Nothing.
        ''' </summary>
        Private _data As New UserNameAvailabilityInfo
        Private _errorinfo As New ErrorInfo

        Public Property success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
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
        Public Property data() As UserNameAvailabilityInfo
            Get
                Return _data
            End Get
            Set(ByVal value As UserNameAvailabilityInfo)
                _data = value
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

    Public Class UserNameAvailabilityInfo

        Private _userName As String = ""
        ''' <summary>
        ''' Has no initializer, so available is False until set; a fresh object therefore reads as
        ''' not available, just as the outer success flag defaults to False.
        ''' </summary>
        Private _available As Boolean

        Public Property userName() As String
            Get
                Return _userName
            End Get
            Set(ByVal value As String)
                _userName = value
            End Set
        End Property
        Public Property available() As Boolean
            Get
                Return _available
            End Get
            Set(ByVal value As Boolean)
                _available = value
            End Set
        End Property

    End Class


End Namespace

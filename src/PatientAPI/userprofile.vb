Imports Microsoft.VisualBasic


Namespace PatientAPI


    ''' <summary>
    ''' success starts False and the strings start "". data and errorinfo are created with the
    ''' object, so they are not Nothing unless a caller assigns Nothing.
    ''' </summary>
    Public Class userprofile

        Private _success As Boolean
        Private _apiVersion As String = ""
        ''' <summary>
        ''' message is independent of success and nothing here keeps the two consistent, so a reply
        ''' may carry success True with a non-empty message.
        ''' </summary>
        Private _message As String = ""
        ''' <summary>
        ''' _data is created along with this object, so callers can fill its members directly
        ''' without first assigning data.
        ''' </summary>
        Private _data As New userprofileinfoData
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
        Public Property data() As userprofileinfoData
            Get
                Return _data
            End Get
            Set(ByVal value As userprofileinfoData)
                ' Assigning a new object replaces the old one entirely, and member values set on
                ' the previous data are not carried over.
                _data = value
            End Set
        End Property

        Public Property errorinfo As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(value As ErrorInfo)
                ' As with data, assigning Nothing here leaves errorinfo Nothing, and callers
                ' reading its members must then check for it.
                _errorinfo = value
            End Set
        End Property
    End Class


End Namespace

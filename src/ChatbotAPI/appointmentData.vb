' Wraps a result made of a success flag, apiVersion and message strings, one appointmentList as
' data and one ErrorInfo object; it only stores these values.
Namespace ChatbotAPI
    Public Class appointmentData
        ''' <summary>
        ''' No initializer, so success is False until set, and a reader cannot tell this apart from
        ''' a value explicitly set to False.
        ''' </summary>
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Both nested objects are built with the instance, so data and errorinfo are not Nothing
        ''' on a new object. Their getters return those same instances, so edits made through them
        ''' change this object.
        ''' </summary>
        Private _data As New appointmentList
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

        Public Property data() As appointmentList
            Get
                Return _data
            End Get
            Set(ByVal value As appointmentList)
                _data = value
            End Set
        End Property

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

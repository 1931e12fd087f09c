' Carries mobNo, dateOfBirth and MRDNo values as strings, with no checks or conversion.
Namespace ChatbotAPI

    Public Class MRDRequest

        ''' <summary>
        ''' Unlike MRDNo, mobNo and dateOfBirth have no initializer, so on a new instance they read
        ''' back as Nothing rather than an empty string.
        ''' </summary>
        Private _mobNo As String
        Private _dateOfBirth As String
        Private _MRDNo As String = ""

        Public Property mobNo() As String
            Get
                Return _mobNo
            End Get
            Set(ByVal value As String)
                _mobNo = value
            End Set
        End Property

        Public Property dateOfBirth() As String
            Get
                Return _dateOfBirth
            End Get
            Set(ByVal value As String)
                _dateOfBirth = value
            End Set
        End Property


        Public Property MRDNo() As String
            Get
                Return _MRDNo
            End Get
            Set(ByVal value As String)
                _MRDNo = value
            End Set
        End Property

    End Class

End Namespace

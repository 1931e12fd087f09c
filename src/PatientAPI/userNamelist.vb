' Declares three classes. Hospital and Data have the same shape: each has a success flag,
' apiVersion, message, an ErrorInfo and a HospitalData payload created at construction.
' userNamelist holds a single userName auto-property. Hospital and Data are not related types, so
' a value of one cannot be assigned where the other is expected even though their members match.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    Public Class Hospital
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Created eagerly, so data is never Nothing on a new Hospital; the setter stores the given
        ''' object by reference.
        ''' </summary>
        Private _data As New HospitalData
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
        Public Property data() As HospitalData
            Get
                Return _data
            End Get
            Set(ByVal value As HospitalData)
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

    ''' <summary>
    ''' Mirrors Hospital member for member, but the two classes are independent, so a change to one
    ''' does not carry over to the other.
    ''' </summary>
    Public Class Data
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Also created eagerly, so Data.data behaves like Hospital.data on a new instance.
        ''' </summary>
        Private _data As New HospitalData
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
        Public Property data() As HospitalData
            Get
                Return _data
            End Get
            Set(ByVal value As HospitalData)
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


    ''' <summary>
    ''' Unlike the classes above, userName here is an auto-property with no initializer, so it reads
    ''' Nothing rather than "" until set.
    ''' </summary>
    Public Class userNamelist

        Public Property userName() As String

    End Class


End Namespace

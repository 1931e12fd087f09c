' Holds a doctor listing. Doctor carries a success flag, apiVersion, message, an ErrorInfo and a
' DoctorData payload, and DoctorData carries a list of DoctorrListt entries with a page number.
' Each nested object and the list are created when their parent is constructed, so a new Doctor
' can be read down to data.doctorList without a Nothing check until a setter replaces something.
Namespace PatientAPI


    Public Class DoctorData
        ''' <summary>
        ''' Starts as an empty list rather than Nothing; the setter stores whatever list reference
        ''' it is given, Nothing included.
        ''' </summary>
        Private _doctorList As New List(Of DoctorrListt)
        ''' <summary>
        ''' Has no initializer, so it reads 0 until set, and no range is enforced on it here.
        ''' </summary>
        Private _pageNo As Integer

        Public Property doctorList() As List(Of DoctorrListt)
            Get
                Return _doctorList
            End Get
            Set(ByVal value As List(Of DoctorrListt))
                _doctorList = value
            End Set
        End Property
        Public Property pageNo() As Integer
            Get
                Return _pageNo
            End Get
            Set(ByVal value As Integer)
                _pageNo = value
            End Set
        End Property


    End Class
    Public Class Doctor
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        Private _data As New DoctorData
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
        Public Property data() As DoctorData
            Get
                Return _data
            End Get
            Set(ByVal value As DoctorData)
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
End Namespace

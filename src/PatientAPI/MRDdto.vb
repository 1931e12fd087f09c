' Holds the result of an MRD lookup in two layers. MRDdto carries a success flag, apiVersion,
' message, an ErrorInfo and an MRDinfO payload, and MRDinfO carries mobNo, userId, name,
' dateOfBirth, MRDNo, gender and the three sa values. Every string field starts as "" and both
' nested objects are created with their parent, so a new MRDdto reads data.name as "" rather than
' failing. Setters store values as given, so assigning Nothing to data or errorinfo removes that
' guarantee.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    Public Class MRDdto

        ''' <summary>
        ''' Has no initializer, so success reads False on a new instance until set.
        ''' </summary>
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Created eagerly, so data is never Nothing on a fresh object; its fields are separate
        ''' from the mobNo, dateOfBirth and MRDNo held by an MRDRequest.
        ''' </summary>
        Private _data As New MRDinfO
        ''' <summary>
        ''' Created eagerly like data, so errorinfo is present whether success is True or False.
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
        Public Property data() As MRDinfO
            Get
                Return _data
            End Get
            Set(ByVal value As MRDinfO)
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


    Public Class MRDinfO

        Private _mobNo As String = ""
        Private _userId As String = ""
        Private _name As String = ""
        ''' <summary>
        ''' dateOfBirth and MRDNo are strings here too, so values pass through without any date or
        ''' number parsing.
        ''' </summary>
        Private _dateOfBirth As String = ""
        Private _MRDNo As String = ""
        Private _gender As String = ""
        ''' <summary>
        ''' saCode, saDescription and saAlias are three separate strings; setting one neither fills
        ''' in nor checks the others.
        ''' </summary>
        Private _saCode As String = ""
        Private _saDescription As String = ""
        Private _saAlias As String = ""


        Public Property mobNo() As String
            Get
                Return _mobNo
            End Get
            Set(ByVal value As String)
                _mobNo = value
            End Set
        End Property
        Public Property userId() As String
            Get
                Return _userId
            End Get
            Set(ByVal value As String)
                _userId = value
            End Set
        End Property
        Public Property name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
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
        Public Property gender() As String
            Get
                Return _gender
            End Get
            Set(ByVal value As String)
                _gender = value
            End Set
        End Property
        Public Property saCode() As String
            Get
                Return _saCode
            End Get
            Set(ByVal value As String)
                _saCode = value
            End Set
        End Property
        Public Property saDescription() As String
            Get
                Return _saDescription
            End Get
            Set(ByVal value As String)
                _saDescription = value
            End Set
        End Property
        Public Property saAlias() As String
            Get
                Return _saAlias
            End Get
            Set(ByVal value As String)
                _saAlias = value
            End Set
        End Property
    End Class

End Namespace

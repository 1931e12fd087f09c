Imports Microsoft.VisualBasic

Namespace PatientAPI


    ''' <summary>
    ''' Every field starts "", so a property that is never assigned reads "" rather than Nothing. An
    ''' empty value and an absent one cannot be told apart here.
    ''' </summary>
    Public Class SignupRequest
        ''' <summary>
        ''' mobNo is held as text, so leading zeros or a leading plus sign stay exactly as given,
        ''' and nothing here checks its length or digits.
        ''' </summary>
        Private _mobNo As String = ""
        ''' <summary>
        ''' name and userName are separate fields, so setting one leaves the other as it was.
        ''' </summary>
        Private _name As String = ""
        ''' <summary>
        ''' dateOfBirth is a String, and this class checks no format or range for it.
        ''' </summary>
        Private _dateOfBirth As String = ""
        ''' <summary>
        ''' This is spelled MRDNo, matching MRDinfO and MRDRequest. logininfo uses MRDNumber
        ''' instead, and renaming either property changes its key.
        ''' </summary>
        Private _MRDNo As String = ""
        ''' <summary>
        ''' email is kept as given, and no format check or case change happens here.
        ''' </summary>
        Private _email As String = ""
        ''' <summary>
        ''' gender is free text with no set of allowed values, so "M", "male" and "" are all
        ''' accepted.
        ''' </summary>
        Private _gender As String = ""
        Private _userName As String = ""
        ''' <summary>
        ''' password is stored exactly as assigned, with no trimming, hashing or length rule in this
        ''' class.
        ''' </summary>
        Private _password As String = ""
        ''' <summary>
        ''' The address arrives as four independent lines and none is required. The class does not
        ''' join or reorder them, so an address1 of "" with address2 set is kept as is.
        ''' </summary>
        Private _address1 As String = ""
        Private _address2 As String = ""
        Private _address3 As String = ""
        Private _address4 As String = ""
        ''' <summary>
        ''' pinCode is a String, so a code with leading zeros keeps them, and changing it to a
        ''' number type would drop them.
        ''' </summary>
        Private _pinCode As String = ""
        ''' <summary>
        ''' saCode carries the same name as saCode in logininfo and MRDinfO.
        ''' </summary>
        Private _saCode As String = ""

        ''' <summary>
        ''' Each setter stores the value unchanged, including Nothing, so after an explicit
        ''' assignment of Nothing the getter returns Nothing rather than the "" the field started
        ''' with.
        ''' </summary>
        Public Property mobNo() As String
            Get
                Return _mobNo
            End Get
            Set(ByVal value As String)
                _mobNo = value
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
        Public Property email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                _email = value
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
        Public Property userName() As String
            Get
                Return _userName
            End Get
            Set(ByVal value As String)
                _userName = value
            End Set
        End Property
        Public Property password() As String
            Get
                Return _password
            End Get
            Set(ByVal value As String)
                _password = value
            End Set
        End Property
        Public Property address1() As String
            Get
                Return _address1
            End Get
            Set(ByVal value As String)
                _address1 = value
            End Set
        End Property
        Public Property address2() As String
            Get
                Return _address2
            End Get
            Set(ByVal value As String)
                _address2 = value
            End Set
        End Property
        Public Property address3() As String
            Get
                Return _address3
            End Get
            Set(ByVal value As String)
                _address3 = value
            End Set
        End Property
        Public Property address4() As String
            Get
                Return _address4
            End Get
            Set(ByVal value As String)
                _address4 = value
            End Set
        End Property
        Public Property pinCode() As String
            Get
                Return _pinCode
            End Get
            Set(ByVal value As String)
                _pinCode = value
            End Set
        End Property
        ''' <summary>
        ''' Getters have no side effects, so the properties can be read in any order and any number
        ''' of times.
        ''' </summary>
        Public Property saCode() As String
            Get
                Return _saCode
            End Get
            Set(ByVal value As String)
                _saCode = value
            End Set
        End Property


    End Class
End Namespace

' Holds a login result as three nested layers. logindto carries a success flag, apiVersion,
' message, an ErrorInfo and a logininfoData payload; logininfoData carries an OTPMandatory flag,
' mobNo, userToken, userId and a logininfo userProfile; logininfo carries profile strings such as
' name, email, the address lines, pinCode, dpUrl and dpThumbUrl. Each layer creates the next when
' it is constructed, so a new logindto can be read down to data.userProfile.email, which gives "".
' Strings start as "" and both flags start False, and setters accept any value, so assigning
' Nothing to data or userProfile breaks that chain.
Imports Microsoft.VisualBasic

Namespace PatientAPI


    ''' <summary>
    ''' The names listed in the comments below match fields declared in logininfoData and logininfo
    ''' further down, not members of this class.
    ''' </summary>
    Public Class logindto

        '         OTPMandatory	
        'mobNo	
        'userId	
        'userToken	
        'userName	
        'saDescription	
        'saAlias	
        'MRDNumber	
        'userName	
        'gender	
        'email	
        'mobNo	
        'address1	
        'dateOfBirth	
        'address2	
        'address3	
        'address4	
        'pinCode	
        'dpUrl	
        'dpThumbUrl	
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' Created eagerly, and logininfoData in turn creates its userProfile, so both levels exist
        ''' as soon as a logindto is constructed.
        ''' </summary>
        Private _data As New logininfoData
        ''' <summary>
        ''' Created eagerly like data, so errorinfo is present on success and failure alike.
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
        Public Property data() As logininfoData
            Get
                Return _data
            End Get
            Set(ByVal value As logininfoData)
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

    Public Class logininfoData
        ''' <summary>
        ''' Has no initializer, so OTPMandatory reads False until set; nothing here ties it to
        ''' success or to the token fields.
        ''' </summary>
        Private _OTPMandatory As Boolean
        ''' <summary>
        ''' This mobNo is a separate field from userProfile.mobNo; setting one leaves the other
        ''' unchanged, so code that fills both has to assign each.
        ''' </summary>
        Private _mobNo As String = ""
        ''' <summary>
        ''' userToken and userId are plain strings that start as "", with no check on their length
        ''' or content.
        ''' </summary>
        Private _userToken As String = ""
        Private _userId As String = ""
        ''' <summary>
        ''' Created with its parent, so userProfile is never Nothing on a fresh instance; the setter
        ''' replaces the whole profile object by reference.
        ''' </summary>
        Private _userProfile As New logininfo

        Public Property OTPMandatory() As Boolean
            Get
                Return _OTPMandatory
            End Get
            Set(ByVal value As Boolean)
                _OTPMandatory = value
            End Set
        End Property
        Public Property mobNo() As String
            Get
                Return _mobNo
            End Get
            Set(ByVal value As String)
                _mobNo = value
            End Set
        End Property
        Public Property userToken() As String
            Get
                Return _userToken
            End Get
            Set(ByVal value As String)
                _userToken = value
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
        Public Property userProfile() As logininfo
            Get
                Return _userProfile
            End Get
            Set(ByVal value As logininfo)
                _userProfile = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds seventeen profile strings, each starting as "" and set on its own with no validation
    ''' or formatting.
    ''' </summary>
    Public Class logininfo
        Private _name As String = ""
        ''' <summary>
        ''' saCode, saDescription and saAlias are kept separately here, as in MRDinfO; setting
        ''' saCode does not fill the other two.
        ''' </summary>
        Private _saCode As String = ""
        Private _userName As String = ""
        Private _saDescription As String = ""
        Private _saAlias As String = ""
        ''' <summary>
        ''' Named MRDNumber here, while MRDinfO and MRDRequest use MRDNo, so the property names do
        ''' not line up when values are copied between these classes.
        ''' </summary>
        Private _MRDNumber As String = ""
        Private _gender As String = ""
        Private _email As String = ""
        Private _mobNo As String = ""
        ''' <summary>
        ''' dateOfBirth is kept as text, so whatever format is assigned is stored and returned
        ''' unchanged.
        ''' </summary>
        Private _dateOfBirth As String = ""
        ''' <summary>
        ''' address1 to address4 are four independent lines; no ordering or required line is
        ''' enforced.
        ''' </summary>
        Private _address1 As String = ""
        Private _address2 As String = ""
        Private _address3 As String = ""
        Private _address4 As String = ""
        ''' <summary>
        ''' pinCode is a string, so leading zeros are kept as given.
        ''' </summary>
        Private _pinCode As String = ""
        ''' <summary>
        ''' dpUrl and dpThumbUrl are stored as plain strings; nothing here checks that they form a
        ''' URL.
        ''' </summary>
        Private _dpUrl As String = ""
        Private _dpThumbUrl As String = ""


        Public Property name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                _name = value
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
        Public Property userName() As String
            Get
                Return _userName
            End Get
            Set(ByVal value As String)
                _userName = value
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
        Public Property MRDNumber() As String
            Get
                Return _MRDNumber
            End Get
            Set(ByVal value As String)
                _MRDNumber = value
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
        Public Property email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                _email = value
            End Set
        End Property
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
        Public Property dpUrl() As String
            Get
                Return _dpUrl
            End Get
            Set(ByVal value As String)
                _dpUrl = value
            End Set
        End Property
        Public Property dpThumbUrl() As String
            Get
                Return _dpThumbUrl
            End Get
            Set(ByVal value As String)
                _dpThumbUrl = value
            End Set
        End Property

    End Class
End Namespace

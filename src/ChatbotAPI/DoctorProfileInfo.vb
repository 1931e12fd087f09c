Namespace ChatbotAPI
    ''' <summary>
    ''' Doctor profile reply, with its hospital and department fields flattened into one object.
    ''' Every field defaults to "", so an unfilled field serializes as an empty string rather than
    ''' null.
    ''' </summary>
    Public Class DoctorProfileInfo
        ''' <summary>
        ''' The four hospital fields are stored independently: nothing here looks up a name or
        ''' address from hospitalCode or checks that they match, so a reply can carry a code with an
        ''' empty name.
        ''' </summary>
        Private _hospitalCode As String = ""
        Private _hospitalName As String = ""
        Private _hospitalAddress As String = ""
        Private _hospitalIconUrl As String = ""
        ''' <summary>
        ''' Department code and name are held side by side without any cross-check against each
        ''' other or against the hospital fields, so a department can be set while the hospital
        ''' fields stay "".
        ''' </summary>
        Private _departmentCode As String = ""
        Private _departmentName As String = ""
        ''' <summary>
        ''' doctorShortName is never derived from doctorName; if only doctorName is assigned,
        ''' doctorShortName stays "".
        ''' </summary>
        Private _doctorCode As String = ""
        Private _doctorName As String = ""
        Private _doctorShortName As String = ""
        ''' <summary>
        ''' The three plain description fields are filled one by one, so any of them can be "" while
        ''' another holds text.
        ''' </summary>
        Private _primaryDescription As String = ""
        Private _experienceDescription As String = ""
        Private _specializationDescription As String = ""
        ''' <summary>
        ''' descriptionHtml holds markup as a raw string. It is kept apart from the three plain
        ''' description fields above, and setting one does not fill the others.
        ''' </summary>
        Private _descriptionHtml As String = ""
        ''' <summary>
        ''' dpThumbUrl and dpUrl are separate values. Setting one does not fill the other.
        ''' </summary>
        Private _dpThumbUrl As String = ""
        Private _dpUrl As String = ""
        ''' <summary>
        ''' rating and reviewCount are strings, not numbers, so parse them before comparing or
        ''' summing, and expect "" when no value was set. For example, as text "12" sorts before
        ''' "4.5".
        ''' </summary>
        Private _rating As String = ""
        Private _reviewCount As String = ""

        ''' <summary>
        ''' Every property below is a plain get/set over its backing field. The getter returns the
        ''' field as stored, and the setter assigns the value with no trimming or validation.
        ''' Assigning Nothing therefore replaces the "" default with Nothing.
        ''' </summary>
        Public Property hospitalCode() As String
            Get
                Return _hospitalCode
            End Get
            Set(ByVal value As String)
                ' Because a setter can store Nothing, String.IsNullOrEmpty(hospitalCode) is the
                ' check that covers both an untouched field ("") and one explicitly cleared
                ' (Nothing).
                _hospitalCode = value
            End Set
        End Property

        Public Property hospitalName() As String
            Get
                Return _hospitalName
            End Get
            Set(ByVal value As String)
                _hospitalName = value
            End Set
        End Property

        Public Property hospitalAddress() As String
            Get
                Return _hospitalAddress
            End Get
            Set(ByVal value As String)
                _hospitalAddress = value
            End Set
        End Property

        Public Property hospitalIconUrl() As String
            Get
                Return _hospitalIconUrl
            End Get
            Set(ByVal value As String)
                ' The icon URL is stored exactly as given; no format or scheme check happens here.
                _hospitalIconUrl = value
            End Set
        End Property

        Public Property departmentCode() As String
            Get
                Return _departmentCode
            End Get
            Set(ByVal value As String)
                _departmentCode = value
            End Set
        End Property

        Public Property departmentName() As String
            Get
                Return _departmentName
            End Get
            Set(ByVal value As String)
                _departmentName = value
            End Set
        End Property

        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                ' doctorCode is not compared with departmentCode or hospitalCode. Any pairing
                ' between them comes from whoever fills this object.
                _doctorCode = value
            End Set
        End Property

        Public Property doctorName() As String
            Get
                Return _doctorName
            End Get
            Set(ByVal value As String)
                _doctorName = value
            End Set
        End Property

        Public Property doctorShortName() As String
            Get
                Return _doctorShortName
            End Get
            Set(ByVal value As String)
                _doctorShortName = value
            End Set
        End Property

        Public Property primaryDescription() As String
            Get
                Return _primaryDescription
            End Get
            Set(ByVal value As String)
                _primaryDescription = value
            End Set
        End Property

        Public Property experienceDescription() As String
            Get
                Return _experienceDescription
            End Get
            Set(ByVal value As String)
                _experienceDescription = value
            End Set
        End Property

        Public Property specializationDescription() As String
            Get
                Return _specializationDescription
            End Get
            Set(ByVal value As String)
                _specializationDescription = value
            End Set
        End Property

        Public Property descriptionHtml() As String
            Get
                Return _descriptionHtml
            End Get
            Set(ByVal value As String)
                ' The markup is stored unchanged. No encoding or tag stripping happens in this
                ' class, so whatever renders descriptionHtml decides how the markup is treated.
                _descriptionHtml = value
            End Set
        End Property

        Public Property dpThumbUrl() As String
            Get
                Return _dpThumbUrl
            End Get
            Set(ByVal value As String)
                ' Assigning a thumbnail URL leaves dpUrl at its previous value, which is "" on a
                ' new object.
                _dpThumbUrl = value
            End Set
        End Property

        Public Property dpUrl() As String
            Get
                Return _dpUrl
            End Get
            Set(ByVal value As String)
                ' As with dpThumbUrl, no URL format is checked.
                _dpUrl = value
            End Set
        End Property

        Public Property rating() As String
            Get
                Return _rating
            End Get
            Set(ByVal value As String)
                ' The value is kept as text. For example, after rating = "4.5",
                ' Double.Parse(rating) gives 4.5, but on the default "" Double.Parse throws
                ' FormatException, so use Double.TryParse or test for "" first.
                _rating = value
            End Set
        End Property

        Public Property reviewCount() As String
            Get
                Return _reviewCount
            End Get
            Set(ByVal value As String)
                ' Integer.TryParse returns False for the default "", so a missing count can be
                ' told apart from a real "0".
                _reviewCount = value
            End Set
        End Property

    End Class
End Namespace

' Defines two plain data holders. LabResultDetails carries a bill number, visit date, type and
' link as strings, plus one nested RecentDoctorList. RecentDoctorList carries doctor, department
' and hospital details, all as strings. Neither class computes or checks anything, so every value
' is stored and returned as given. Each string field starts empty and the nested doctor object is
' created with the outer object, so reading fields on a fresh instance does not meet Nothing
' unless a caller has assigned it.
Namespace ChatbotAPI
    Public Class LabResultDetails
        Private _billNo As String = ""
        ''' <summary>
        ''' The visit date is kept as text, so no format is checked or converted here; whatever
        ''' string the caller supplies is returned unchanged.
        ''' </summary>
        Private _visitDate As String = ""
        Private _type As String = ""
        Private _pdfBuilderLink As String = ""
        ''' <summary>
        ''' Created eagerly, so doctorDetails is never Nothing on a new instance; a caller can still
        ''' replace it, or set Nothing, through the setter.
        ''' </summary>
        Private _doctorDetails As New RecentDoctorList

        Public Property billNo() As String
            Get
                Return _billNo
            End Get
            Set(ByVal value As String)
                _billNo = value
            End Set
        End Property

        Public Property visitDate() As String
            Get
                Return _visitDate
            End Get
            Set(ByVal value As String)
                _visitDate = value
            End Set
        End Property

        Public Property type() As String
            Get
                Return _type
            End Get
            Set(ByVal value As String)
                _type = value
            End Set
        End Property

        Public Property pdfBuilderLink() As String
            Get
                Return _pdfBuilderLink
            End Get
            Set(ByVal value As String)
                _pdfBuilderLink = value
            End Set
        End Property

        ''' <summary>
        ''' The getter hands back the stored instance itself, because RecentDoctorList is a class,
        ''' so changes made through the returned object also show up in this LabResultDetails.
        ''' </summary>
        Public Property doctorDetails() As RecentDoctorList
            Get
                Return _doctorDetails
            End Get
            Set(ByVal value As RecentDoctorList)
                _doctorDetails = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Groups doctor, department and hospital fields into one flat object. All seventeen values are
    ''' strings, so number-like data such as rating or coordinates are not parsed or validated here.
    ''' </summary>
    Public Class RecentDoctorList

        Private _doctorCode As String = ""
        Private _doctorName As String = ""
        Private _doctorShortName As String = ""
        Private _description As String = ""
        Private _departmentCode As String = ""
        Private _departmentName As String = ""
        Private _dpThumbUrl As String = ""
        Private _dpUrl As String = ""
        ''' <summary>
        ''' Rating and review count are text, so a caller that needs to sort or compare them
        ''' numerically must parse them first; an empty string is the unset state.
        ''' </summary>
        Private _rating As String = ""
        Private _reviewCount As String = ""
        Private _hospitalCode As String = ""
        Private _hospitalName As String = ""
        Private _hospitalAddress As String = ""
        Private _hospitalIconUrl As String = ""
        ''' <summary>
        ''' Latitude, longitude and radius are stored as strings with no range or number check, so
        ''' converting them for any distance calculation is left to the code that reads them.
        ''' </summary>
        Private _hospitalLatitude As String = ""
        Private _hospitalLongitude As String = ""
        Private _hospitalRadius As String = ""

        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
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

        ''' <summary>
        ''' The short name is kept apart from doctorName and is not derived from it, so each must be
        ''' set on its own.
        ''' </summary>
        Public Property doctorShortName() As String
            Get
                Return _doctorShortName
            End Get
            Set(ByVal value As String)
                _doctorShortName = value
            End Set
        End Property


        Public Property description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                _description = value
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

        ''' <summary>
        ''' dpThumbUrl and dpUrl are independent fields; setting one leaves the other unchanged,
        ''' empty by default.
        ''' </summary>
        Public Property dpThumbUrl() As String
            Get
                Return _dpThumbUrl
            End Get
            Set(ByVal value As String)
                _dpThumbUrl = value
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

        Public Property rating() As String
            Get
                Return _rating
            End Get
            Set(ByVal value As String)
                _rating = value
            End Set
        End Property

        Public Property reviewCount() As String
            Get
                Return _reviewCount
            End Get
            Set(ByVal value As String)
                _reviewCount = value
            End Set
        End Property

        Public Property hospitalCode() As String
            Get
                Return _hospitalCode
            End Get
            Set(ByVal value As String)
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
                _hospitalIconUrl = value
            End Set
        End Property

        Public Property hospitalLatitude() As String
            Get
                Return _hospitalLatitude
            End Get
            Set(ByVal value As String)
                _hospitalLatitude = value
            End Set
        End Property

        Public Property hospitalLongitude() As String
            Get
                Return _hospitalLongitude
            End Get
            Set(ByVal value As String)
                _hospitalLongitude = value
            End Set
        End Property

        Public Property hospitalRadius() As String
            Get
                Return _hospitalRadius
            End Get
            Set(ByVal value As String)
                _hospitalRadius = value
            End Set
        End Property

    End Class

End Namespace

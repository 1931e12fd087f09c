' Plain data classes for appointment booking, with no logic of their own. AppointmentRequest
' carries the booking input, and Appointment wraps one GetTimeSlotData record in a success,
' message and error envelope. ConfirmRequest carries fee amounts and a payment transaction.
' AppointmentConfirm wraps a GetConfirmApppointmentData result, which itself holds a
' RecentDoctorList. No property validates, converts or derives a value, so every rule about which
' fields must be filled lives in the code that builds or reads these objects. Every DataMember is
' declared without a Name, so the wire name is the property name exactly as spelled, and renaming
' a property renames the field in the payload.
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization

Namespace ChatbotAPI
    ''' <summary>
    ''' Request contract in which every member is a String except teleConsult. Dates such as
    ''' appointmentDate, startDate and dob are therefore held as text, and any format check or
    ''' parsing happens in the reading code.
    ''' </summary>
    <DataContract()>
    Public Class AppointmentRequest
        ''' <summary>
        ''' Fields initialised to "" start as empty strings, so a request built in code and sent
        ''' without setting them carries "" rather than null.
        ''' </summary>
        Private _hospitalCode As String = ""
        Private _doctorCode As String = ""
        Private _appointmentDate As String = ""
        Private _patientId As String = ""
        Private _firstname As String = ""
        Private _lastname As String = ""
        Private _gender As String = ""
        Private _dob As String = ""
        Private _mobileno As String = ""
        Private _bookingType As String = ""
        Private _session As String = ""
        Private _sessionCode As String = ""
        Private _serialNo As String = ""
        Private _timeSlot As String = ""
        ''' <summary>
        ''' _type has no initialiser, so it stays Nothing until set, as do _token, _slotNo and
        ''' _showCancelled. Code reading these four must allow for Nothing, where the fields above
        ''' would give "".
        ''' </summary>
        Private _type As String
        Private _startDate As String = ""
        Private _token As String
        Private _slotNo As String
        Private _showCancelled As String
        ''' <summary>
        ''' _teleConsult defaults to False when never set.
        ''' </summary>
        Private _teleConsult As Boolean

        ''' <summary>
        ''' The same hospitalCode name also appears in GetTimeSlotData, ConfirmRequest and
        ''' SessionList; nothing here keeps those values in step.
        ''' </summary>
        <DataMember()>
        Public Property hospitalCode() As String
            Get
                Return _hospitalCode
            End Get
            Set(ByVal value As String)
                _hospitalCode = value
            End Set
        End Property

        <DataMember()>
        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                _doctorCode = value
            End Set
        End Property

        ''' <summary>
        ''' Held as text with no format enforced. startDate is a separate field, and nothing here
        ''' checks how the two dates relate.
        ''' </summary>
        <DataMember()>
        Public Property appointmentDate() As String
            Get
                Return _appointmentDate
            End Get
            Set(ByVal value As String)
                _appointmentDate = value
            End Set
        End Property

        <DataMember()>
        Public Property patientId() As String
            Get
                Return _patientId
            End Get
            Set(ByVal value As String)
                _patientId = value
            End Set
        End Property

        ''' <summary>
        ''' Names are kept as separate first and last parts here, whereas GetConfirmApppointmentData
        ''' has a single patientName; nothing in these classes joins or splits them.
        ''' </summary>
        <DataMember()>
        Public Property firstname() As String
            Get
                Return _firstname
            End Get
            Set(ByVal value As String)
                _firstname = value
            End Set
        End Property

        <DataMember()>
        Public Property lastname() As String
            Get
                Return _lastname
            End Get
            Set(ByVal value As String)
                _lastname = value
            End Set
        End Property

        <DataMember()>
        Public Property gender() As String
            Get
                Return _gender
            End Get
            Set(ByVal value As String)
                _gender = value
            End Set
        End Property

        <DataMember()>
        Public Property dob() As String
            Get
                Return _dob
            End Get
            Set(ByVal value As String)
                _dob = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as a String, so leading zeros and a leading plus sign survive a round trip; any
        ''' digit or length check is left to the reading code.
        ''' </summary>
        <DataMember()>
        Public Property mobileno() As String
            Get
                Return _mobileno
            End Get
            Set(ByVal value As String)
                _mobileno = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingType() As String
            Get
                Return _bookingType
            End Get
            Set(ByVal value As String)
                _bookingType = value
            End Set
        End Property


        ''' <summary>
        ''' session and sessionCode are independent strings; nothing here keeps them consistent with
        ''' each other.
        ''' </summary>
        <DataMember()>
        Public Property session() As String
            Get
                Return _session
            End Get
            Set(ByVal value As String)
                _session = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionCode() As String
            Get
                Return _sessionCode
            End Get
            Set(ByVal value As String)
                _sessionCode = value
            End Set
        End Property

        ''' <summary>
        ''' serialNo, timeSlot and slotNo are three separate strings, and none is derived from
        ''' another in this class.
        ''' </summary>
        <DataMember()>
        Public Property serialNo() As String
            Get
                Return _serialNo
            End Get
            Set(ByVal value As String)
                _serialNo = value
            End Set
        End Property

        <DataMember()>
        Public Property timeSlot() As String
            Get
                Return _timeSlot
            End Get
            Set(ByVal value As String)
                _timeSlot = value
            End Set
        End Property

        <DataMember()>
        Public Property type() As String
            Get
                Return _type
            End Get
            Set(ByVal value As String)
                _type = value
            End Set
        End Property

        <DataMember()>
        Public Property startDate() As String
            Get
                Return _startDate
            End Get
            Set(ByVal value As String)
                _startDate = value
            End Set
        End Property

        ''' <summary>
        ''' This token is a request field of its own and is not linked to the authToken held by
        ''' JSON_result or GetTimeSlotData.
        ''' </summary>
        <DataMember()>
        Public Property token() As String
            Get
                Return _token
            End Get
            Set(ByVal value As String)
                _token = value
            End Set
        End Property
        <DataMember()>
        Public Property slotNo() As String
            Get
                Return _slotNo
            End Get
            Set(ByVal value As String)
                _slotNo = value
            End Set
        End Property
        ''' <summary>
        ''' A String rather than a Boolean, so the accepted values are whatever text the reading
        ''' code compares against.
        ''' </summary>
        <DataMember()>
        Public Property showCancelled() As String
            Get
                Return _showCancelled
            End Get
            Set(ByVal value As String)
                _showCancelled = value
            End Set
        End Property
        ''' <summary>
        ''' The only non-String member of the request; it reads False whenever it was never set.
        ''' </summary>
        <DataMember()>
        Public Property teleConsult() As Boolean
            Get
                Return _teleConsult
            End Get
            Set(ByVal value As Boolean)
                _teleConsult = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Response envelope: a success flag, apiVersion, message, errorlog text, an ErrorInfo and one
    ''' GetTimeSlotData record. Unlike AppointmentConfirm, it carries the extra errorlog field.
    ''' </summary>
    <DataContract()>
    Public Class Appointment
        ''' <summary>
        ''' _success starts False, so a new envelope reads as a failure until code sets it.
        ''' </summary>
        Private _success As Boolean
        Private _apiVersion As String = ""
        Private _message As String = ""
        ''' <summary>
        ''' errorlog is free text separate from errorinfo.message, and nothing here copies one into
        ''' the other.
        ''' </summary>
        Private _errorlog As String = ""
        Private _errorinfo As ErrorInfo
        Private _data As GetTimeSlotData

        ''' <summary>
        ''' Creates errorinfo and data up front, so code filling a response can set errorinfo.code
        ''' or data.bookingId without a null check. DataContractSerializer skips constructors and
        ''' field initialisers when it deserializes, so on that path both members stay Nothing
        ''' unless the payload supplies them.
        ''' </summary>
        Public Sub New()
            _errorinfo = New ErrorInfo()
            _data = New GetTimeSlotData()
        End Sub

        <DataMember()>
        Public Property success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
            End Set
        End Property

        <DataMember()>
        Public Property apiVersion() As String
            Get
                Return _apiVersion
            End Get
            Set(ByVal value As String)
                _apiVersion = value
            End Set
        End Property

        <DataMember()>
        Public Property message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property

        <DataMember()>
        Public Property errorlog() As String
            Get
                Return _errorlog
            End Get
            Set(ByVal value As String)
                _errorlog = value
            End Set
        End Property

        ''' <summary>
        ''' The setter accepts any ErrorInfo, including Nothing, and the getter then returns exactly
        ''' what was stored.
        ''' </summary>
        <DataMember()>
        Public Property errorinfo() As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(ByVal value As ErrorInfo)
                _errorinfo = value
            End Set
        End Property

        ''' <summary>
        ''' Assigning a new value discards the instance the constructor made; assigning Nothing
        ''' makes the getter return Nothing.
        ''' </summary>
        <DataMember()>
        Public Property data() As GetTimeSlotData
            Get
                Return _data
            End Get
            Set(ByVal value As GetTimeSlotData)
                _data = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Carries no DataContract attribute and has two public fields, both starting as "".
    ''' DataContractSerializer would treat it as a plain type and take both fields by their exact
    ''' names.
    ''' </summary>
    Public Class JSON_result
        Public authToken As String = ""
        Public authId As String = ""
    End Class
    ''' <summary>
    ''' Slot or booking record returned in Appointment.data. It repeats doctorCode, hospitalCode,
    ''' sessionCode, slotNo, timeSlot and serialNo alongside booking identifiers, member details and
    ''' payment flags.
    ''' </summary>
    <DataContract()>
    Public Class GetTimeSlotData
        Private _doctorCode As String = ""
        ''' <summary>
        ''' bookingId and bookingDisplayId are independent strings; nothing derives one from the
        ''' other.
        ''' </summary>
        Private _bookingId As String = ""
        Private _bookingDisplayId As String = ""
        Private _hospitalCode As String = ""
        ''' <summary>
        ''' These five strings, like _tokenNo through _memberId below, have no initialiser and start
        ''' as Nothing. The codes, booking ids, session times and authToken start as "" instead.
        ''' </summary>
        Private _sessionCode As String
        Private _slotNo As String
        Private _timeSlot As String
        Private _serialNo As String
        Private _session As String
        Private _sessionStartTime As String = ""
        Private _sessionEndTime As String = ""
        Private _tokenNo As String
        Private _appointmentDate As String
        Private _memberName As String
        Private _memberId As String
        ''' <summary>
        ''' Shares the authToken name with JSON_result.authToken, but the two are not linked here.
        ''' </summary>
        Private _authToken As String = ""
        ''' <summary>
        ''' Both payment flags default to False, so a record whose flags are never set reports
        ''' online payment as neither required nor available.
        ''' </summary>
        Private _onlinePaymentRequired As Boolean
        Private _onlinePaymentAvailable As Boolean

        <DataMember()>
        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                _doctorCode = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingId() As String
            Get
                Return _bookingId
            End Get
            Set(ByVal value As String)
                _bookingId = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingDisplayId() As String
            Get
                Return _bookingDisplayId
            End Get
            Set(ByVal value As String)
                _bookingDisplayId = value
            End Set
        End Property

        <DataMember()>
        Public Property hospitalCode() As String
            Get
                Return _hospitalCode
            End Get
            Set(ByVal value As String)
                _hospitalCode = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionCode() As String
            Get
                Return _sessionCode
            End Get
            Set(ByVal value As String)
                _sessionCode = value
            End Set
        End Property

        <DataMember()>
        Public Property slotNo() As String
            Get
                Return _slotNo
            End Get
            Set(ByVal value As String)
                _slotNo = value
            End Set
        End Property

        <DataMember()>
        Public Property timeSlot() As String
            Get
                Return _timeSlot
            End Get
            Set(ByVal value As String)
                _timeSlot = value
            End Set
        End Property

        <DataMember()>
        Public Property serialNo() As String
            Get
                Return _serialNo
            End Get
            Set(ByVal value As String)
                _serialNo = value
            End Set
        End Property

        <DataMember()>
        Public Property session() As String
            Get
                Return _session
            End Get
            Set(ByVal value As String)
                _session = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionStartTime() As String
            Get
                Return _sessionStartTime
            End Get
            Set(ByVal value As String)
                _sessionStartTime = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionEndTime() As String
            Get
                Return _sessionEndTime
            End Get
            Set(ByVal value As String)
                _sessionEndTime = value
            End Set
        End Property

        <DataMember()>
        Public Property tokenNo() As String
            Get
                Return _tokenNo
            End Get
            Set(ByVal value As String)
                _tokenNo = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing here, unlike appointmentDate in AppointmentRequest, which starts as
        ''' "".
        ''' </summary>
        <DataMember()>
        Public Property appointmentDate() As String
            Get
                Return _appointmentDate
            End Get
            Set(ByVal value As String)
                _appointmentDate = value
            End Set
        End Property

        <DataMember()>
        Public Property memberName() As String
            Get
                Return _memberName
            End Get
            Set(ByVal value As String)
                _memberName = value
            End Set
        End Property

        <DataMember()>
        Public Property memberId() As String
            Get
                Return _memberId
            End Get
            Set(ByVal value As String)
                _memberId = value
            End Set
        End Property

        <DataMember()>
        Public Property authToken() As String
            Get
                Return _authToken
            End Get
            Set(ByVal value As String)
                _authToken = value
            End Set
        End Property

        ''' <summary>
        ''' onlinePaymentRequired and onlinePaymentAvailable are set independently. The combination
        ''' True and False, required but not available, can therefore occur, and the reader has to
        ''' handle it.
        ''' </summary>
        <DataMember()>
        Public Property onlinePaymentRequired() As Boolean
            Get
                Return _onlinePaymentRequired
            End Get
            Set(ByVal value As Boolean)
                _onlinePaymentRequired = value
            End Set
        End Property

        <DataMember()>
        Public Property onlinePaymentAvailable() As Boolean
            Get
                Return _onlinePaymentAvailable
            End Get
            Set(ByVal value As Boolean)
                _onlinePaymentAvailable = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Input for confirming a booking: codes, fee amounts and a payment transaction. Amounts are
    ''' whole Integers, so a value such as 199.50 has to be turned into a whole number before it
    ''' fits.
    ''' </summary>
    <DataContract()>
    Public Class ConfirmRequest
        Private _hospitalCode As String = ""
        Private _doctorCode As String = ""
        Private _patientId As String = ""
        Private _bookingType As String = ""
        Private _consultFee As Integer
        Private _regFee As Integer
        Private _bookingFee As Integer
        ''' <summary>
        ''' sumFee is stored as given and never computed from the other fees. With consultFee 300,
        ''' regFee 50 and bookingFee 20, it stays 0 until the caller sets it to 370.
        ''' </summary>
        Private _sumFee As Integer
        ''' <summary>
        ''' collectedAmount is independent of sumFee, and nothing here compares them, so a collected
        ''' 200 against a sumFee of 370 is accepted as plain data.
        ''' </summary>
        Private _collectedAmount As Integer
        Private _bookingId As String = ""
        Private _transactionId As String = ""
        ''' <summary>
        ''' _transactionStatus alone has no initialiser and starts as Nothing, while _transactionId
        ''' starts as "". A reader comparing against "" will therefore treat the two unset fields
        ''' differently.
        ''' </summary>
        Private _transactionStatus As String

        <DataMember()>
        Public Property hospitalCode() As String
            Get
                Return _hospitalCode
            End Get
            Set(ByVal value As String)
                _hospitalCode = value
            End Set
        End Property

        <DataMember()>
        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                _doctorCode = value
            End Set
        End Property

        <DataMember()>
        Public Property patientId() As String
            Get
                Return _patientId
            End Get
            Set(ByVal value As String)
                _patientId = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingType() As String
            Get
                Return _bookingType
            End Get
            Set(ByVal value As String)
                _bookingType = value
            End Set
        End Property

        ''' <summary>
        ''' Integer here but String in GetConfirmApppointmentData, so moving a fee between them
        ''' needs a conversion. For example, 250 becomes "250" one way, and the other way needs a
        ''' parse that throws on text that is not a whole number.
        ''' </summary>
        <DataMember()>
        Public Property consultFee() As Integer
            Get
                Return _consultFee
            End Get
            Set(ByVal value As Integer)
                _consultFee = value
            End Set
        End Property

        <DataMember()>
        Public Property regFee() As Integer
            Get
                Return _regFee
            End Get
            Set(ByVal value As Integer)
                _regFee = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingFee() As Integer
            Get
                Return _bookingFee
            End Get
            Set(ByVal value As Integer)
                _bookingFee = value
            End Set
        End Property

        <DataMember()>
        Public Property sumFee() As Integer
            Get
                Return _sumFee
            End Get
            Set(ByVal value As Integer)
                _sumFee = value
            End Set
        End Property
        <DataMember()>
        Public Property collectedAmount() As Integer
            Get
                Return _collectedAmount
            End Get
            Set(ByVal value As Integer)
                _collectedAmount = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingId() As String
            Get
                Return _bookingId
            End Get
            Set(ByVal value As String)
                _bookingId = value
            End Set
        End Property

        <DataMember()>
        Public Property transactionId() As String
            Get
                Return _transactionId
            End Get
            Set(ByVal value As String)
                _transactionId = value
            End Set
        End Property

        <DataMember()>
        Public Property transactionStatus() As String
            Get
                Return _transactionStatus
            End Get
            Set(ByVal value As String)
                _transactionStatus = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Confirmation response envelope with the same success, apiVersion, message and errorinfo
    ''' members as Appointment. It has no errorlog, and its data is a GetConfirmApppointmentData.
    ''' </summary>
    <DataContract()>
    Public Class AppointmentConfirm
        Private _success As Boolean
        Private _apiVersion As String = ""
        ''' <summary>
        ''' _message has no initialiser here, so an unset message is Nothing rather than the "" that
        ''' Appointment gives.
        ''' </summary>
        Private _message As String
        Private _errorinfo As ErrorInfo
        Private _data As GetConfirmApppointmentData

        ''' <summary>
        ''' Builds errorinfo and data, and the GetConfirmApppointmentData constructor in turn builds
        ''' doctorDetails, so a new AppointmentConfirm has all three levels ready to fill.
        ''' </summary>
        Public Sub New()
            _errorinfo = New ErrorInfo()
            _data = New GetConfirmApppointmentData()
        End Sub

        <DataMember()>
        Public Property success() As Boolean
            Get
                Return _success
            End Get
            Set(ByVal value As Boolean)
                _success = value
            End Set
        End Property

        <DataMember()>
        Public Property apiVersion() As String
            Get
                Return _apiVersion
            End Get
            Set(ByVal value As String)
                _apiVersion = value
            End Set
        End Property

        <DataMember()>
        Public Property message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property

        <DataMember()>
        Public Property errorinfo() As ErrorInfo
            Get
                Return _errorinfo
            End Get
            Set(ByVal value As ErrorInfo)
                _errorinfo = value
            End Set
        End Property

        <DataMember()>
        Public Property data() As GetConfirmApppointmentData
            Get
                Return _data
            End Get
            Set(ByVal value As GetConfirmApppointmentData)
                _data = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Confirmed booking details: session, token and serial numbers, patient and booking
    ''' identifiers, fees as text, teleconsult fields and a nested RecentDoctorList.
    ''' </summary>
    <DataContract()>
    Public Class GetConfirmApppointmentData
        Private _session As String = ""
        Private _sessionStartTime As String = ""
        Private _sessionEndTime As String = ""
        Private _sessionCode As String = ""
        Private _tokenNo As String = ""
        Private _serialNo As String = ""
        Private _appointmentDate As String = ""
        Private _patientId As String = ""
        Private _patientName As String = ""
        Private _bookingId As String = ""
        Private _bookingDisplayId As String = ""
        ''' <summary>
        ''' The four fee fields are the only strings in this class with no initialiser, so they
        ''' start as Nothing while every other string starts as "".
        ''' </summary>
        Private _consultFee As String
        Private _regFee As String
        Private _bookingFee As String
        Private _sumFee As String
        Private _timeSlot As String = ""
        ''' <summary>
        ''' _teleConsult defaults to False. The provider, id and url fields below start as "", and
        ''' nothing here ties filling them to the flag.
        ''' </summary>
        Private _teleConsult As Boolean
        Private _teleConsultProvider As String = ""
        Private _teleConsultId As String = ""
        Private _teleConsultUrl As String = ""
        Private _doctorDetails As RecentDoctorList

        ''' <summary>
        ''' Creates doctorDetails so the nested doctor record can be filled at once. A
        ''' constructor-skipping deserializer leaves it Nothing when the payload omits it.
        ''' </summary>
        Public Sub New()
            _doctorDetails = New RecentDoctorList()
        End Sub

        <DataMember()>
        Public Property session() As String
            Get
                Return _session
            End Get
            Set(ByVal value As String)
                _session = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionStartTime() As String
            Get
                Return _sessionStartTime
            End Get
            Set(ByVal value As String)
                _sessionStartTime = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionEndTime() As String
            Get
                Return _sessionEndTime
            End Get
            Set(ByVal value As String)
                _sessionEndTime = value
            End Set
        End Property

        <DataMember()>
        Public Property sessionCode() As String
            Get
                Return _sessionCode
            End Get
            Set(ByVal value As String)
                _sessionCode = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as "" here, whereas tokenNo in GetTimeSlotData starts as Nothing.
        ''' </summary>
        <DataMember()>
        Public Property tokenNo() As String
            Get
                Return _tokenNo
            End Get
            Set(ByVal value As String)
                _tokenNo = value
            End Set
        End Property

        <DataMember()>
        Public Property serialNo() As String
            Get
                Return _serialNo
            End Get
            Set(ByVal value As String)
                _serialNo = value
            End Set
        End Property

        <DataMember()>
        Public Property appointmentDate() As String
            Get
                Return _appointmentDate
            End Get
            Set(ByVal value As String)
                _appointmentDate = value
            End Set
        End Property

        <DataMember()>
        Public Property patientId() As String
            Get
                Return _patientId
            End Get
            Set(ByVal value As String)
                _patientId = value
            End Set
        End Property

        ''' <summary>
        ''' A single name field. AppointmentRequest splits first and last names, and nothing here
        ''' combines them.
        ''' </summary>
        <DataMember()>
        Public Property patientName() As String
            Get
                Return _patientName
            End Get
            Set(ByVal value As String)
                _patientName = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingId() As String
            Get
                Return _bookingId
            End Get
            Set(ByVal value As String)
                _bookingId = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingDisplayId() As String
            Get
                Return _bookingDisplayId
            End Get
            Set(ByVal value As String)
                _bookingDisplayId = value
            End Set
        End Property

        <DataMember()>
        Public Property consultFee() As String
            Get
                Return _consultFee
            End Get
            Set(ByVal value As String)
                _consultFee = value
            End Set
        End Property

        <DataMember()>
        Public Property regFee() As String
            Get
                Return _regFee
            End Get
            Set(ByVal value As String)
                _regFee = value
            End Set
        End Property

        <DataMember()>
        Public Property bookingFee() As String
            Get
                Return _bookingFee
            End Get
            Set(ByVal value As String)
                _bookingFee = value
            End Set
        End Property

        ''' <summary>
        ''' Fees are text here, so a reader that totals them must parse first. Joining "300" and
        ''' "50" as strings gives "30050", while parsing them gives 350.
        ''' </summary>
        <DataMember()>
        Public Property sumFee() As String
            Get
                Return _sumFee
            End Get
            Set(ByVal value As String)
                _sumFee = value
            End Set
        End Property

        <DataMember()>
        Public Property timeSlot() As String
            Get
                Return _timeSlot
            End Get
            Set(ByVal value As String)
                _timeSlot = value
            End Set
        End Property

        <DataMember()>
        Public Property teleConsult() As Boolean
            Get
                Return _teleConsult
            End Get
            Set(ByVal value As Boolean)
                _teleConsult = value
            End Set
        End Property

        <DataMember()>
        Public Property teleConsultProvider() As String
            Get
                Return _teleConsultProvider
            End Get
            Set(ByVal value As String)
                _teleConsultProvider = value
            End Set
        End Property

        <DataMember()>
        Public Property teleConsultId() As String
            Get
                Return _teleConsultId
            End Get
            Set(ByVal value As String)
                _teleConsultId = value
            End Set
        End Property

        <DataMember()>
        Public Property teleConsultUrl() As String
            Get
                Return _teleConsultUrl
            End Get
            Set(ByVal value As String)
                _teleConsultUrl = value
            End Set
        End Property

        ''' <summary>
        ''' Replacing doctorDetails discards the instance the constructor made; assigning Nothing
        ''' leaves the getter returning Nothing.
        ''' </summary>
        <DataMember()>
        Public Property doctorDetails() As RecentDoctorList
            Get
                Return _doctorDetails
            End Get
            Set(ByVal value As RecentDoctorList)
                _doctorDetails = value
            End Set
        End Property
    End Class


End Namespace

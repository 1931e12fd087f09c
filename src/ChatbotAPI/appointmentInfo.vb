' Defines two parallel data holders, each describing a single booking. appointmentInfoToken and
' appointmentInfoTime share eleven properties: status, arrival flag, slot, date, timestamp, the
' booking ids and the teleConsult group. appointmentInfoToken adds five more for a session and a
' token number. The classes are declared with no common base or interface, so code that handles
' both must treat each separately and keep the shared fields in step by hand. All strings start
' empty and both Booleans start False.
Namespace ChatbotAPI
    ''' <summary>
    ''' Token variant: besides the shared fields it records the session name, session start and end
    ''' times, session code and tokenNo, all as text.
    ''' </summary>
    Public Class appointmentInfoToken

        Private _status As String = ""
        ''' <summary>
        ''' Set explicitly to False; _teleConsult further down gets the same value from the Boolean
        ''' default, so both flags start False.
        ''' </summary>
        Private _patientArrived As Boolean = False
        Private _session As String = ""
        ''' <summary>
        ''' Session times are plain strings, so nothing here checks that start precedes end or that
        ''' either matches a time format.
        ''' </summary>
        Private _sessionStartTime As String = ""
        Private _sessionEndTime As String = ""
        Private _sessionCode As String = ""
        ''' <summary>
        ''' tokenNo is a string, so token numbers compare as text, where "10" sorts before "9";
        ''' parse them before any numeric ordering.
        ''' </summary>
        Private _tokenNo As String = ""
        Private _timeSlot As String = ""
        ''' <summary>
        ''' appointmentDate, timeSlot and timeStamp are three separate strings; none is derived from
        ''' another, so updating one leaves the others as they were.
        ''' </summary>
        Private _appointmentDate As String = ""
        Private _timeStamp As String = ""
        ''' <summary>
        ''' bookingId and bookingDisplayId are independent; nothing here keeps them in agreement or
        ''' derives one from the other.
        ''' </summary>
        Private _bookingId As String = ""
        Private _bookingDisplayId As String = ""
        ''' <summary>
        ''' No initializer, so teleConsult is False on a new instance. The provider, id and url
        ''' strings beside it stay empty until set and are not cleared when the flag is False.
        ''' </summary>
        Private _teleConsult As Boolean
        Private _teleConsultProvider As String = ""
        Private _teleConsultId As String = ""
        Private _teleConsultUrl As String = ""

        ''' <summary>
        ''' status is free text; no set of allowed values is enforced here.
        ''' </summary>
        Public Property status() As String
            Get
                Return _status
            End Get
            Set(ByVal value As String)
                _status = value
            End Set
        End Property

        ''' <summary>
        ''' patientArrived changes only through this setter; nothing in the class derives it from
        ''' status.
        ''' </summary>
        Public Property patientArrived() As Boolean
            Get
                Return _patientArrived
            End Get
            Set(ByVal value As Boolean)
                _patientArrived = value
            End Set
        End Property

        Public Property session() As String
            Get
                Return _session
            End Get
            Set(ByVal value As String)
                _session = value
            End Set
        End Property

        Public Property sessionStartTime() As String
            Get
                Return _sessionStartTime
            End Get
            Set(ByVal value As String)
                _sessionStartTime = value
            End Set
        End Property

        Public Property sessionEndTime() As String
            Get
                Return _sessionEndTime
            End Get
            Set(ByVal value As String)
                _sessionEndTime = value
            End Set
        End Property

        Public Property sessionCode() As String
            Get
                Return _sessionCode
            End Get
            Set(ByVal value As String)
                _sessionCode = value
            End Set
        End Property

        Public Property tokenNo() As String
            Get
                Return _tokenNo
            End Get
            Set(ByVal value As String)
                _tokenNo = value
            End Set
        End Property

        Public Property timeSlot() As String
            Get
                Return _timeSlot
            End Get
            Set(ByVal value As String)
                _timeSlot = value
            End Set
        End Property

        Public Property appointmentDate() As String
            Get
                Return _appointmentDate
            End Get
            Set(ByVal value As String)
                _appointmentDate = value
            End Set
        End Property

        Public Property timeStamp() As String
            Get
                Return _timeStamp
            End Get
            Set(ByVal value As String)
                _timeStamp = value
            End Set
        End Property

        Public Property bookingId() As String
            Get
                Return _bookingId
            End Get
            Set(ByVal value As String)
                _bookingId = value
            End Set
        End Property

        Public Property bookingDisplayId() As String
            Get
                Return _bookingDisplayId
            End Get
            Set(ByVal value As String)
                _bookingDisplayId = value
            End Set
        End Property

        Public Property teleConsult() As Boolean
            Get
                Return _teleConsult
            End Get
            Set(ByVal value As Boolean)
                _teleConsult = value
            End Set
        End Property

        Public Property teleConsultProvider() As String
            Get
                Return _teleConsultProvider
            End Get
            Set(ByVal value As String)
                _teleConsultProvider = value
            End Set
        End Property

        Public Property teleConsultId() As String
            Get
                Return _teleConsultId
            End Get
            Set(ByVal value As String)
                _teleConsultId = value
            End Set
        End Property

        Public Property teleConsultUrl() As String
            Get
                Return _teleConsultUrl
            End Get
            Set(ByVal value As String)
                _teleConsultUrl = value
            End Set
        End Property


    End Class

    ''' <summary>
    ''' Time variant: it has the same fields as appointmentInfoToken minus the five session and
    ''' token members. They are declared again rather than inherited, so a change to one class's
    ''' shared fields must be repeated in the other.
    ''' </summary>
    Public Class appointmentInfoTime

        Private _status As String = ""
        Private _patientArrived As Boolean = False
        ''' <summary>
        ''' With no session fields, timeSlot is the only slot field this class has; an empty string
        ''' means it was never set.
        ''' </summary>
        Private _timeSlot As String = ""
        Private _appointmentDate As String = ""
        Private _timeStamp As String = ""
        Private _bookingId As String = ""
        Private _bookingDisplayId As String = ""
        ''' <summary>
        ''' Takes False from the Boolean default; the three teleConsult strings after it are
        ''' independent of this flag.
        ''' </summary>
        Private _teleConsult As Boolean
        Private _teleConsultProvider As String = ""
        Private _teleConsultId As String = ""
        Private _teleConsultUrl As String = ""

        Public Property status() As String
            Get
                Return _status
            End Get
            Set(ByVal value As String)
                _status = value
            End Set
        End Property

        Public Property patientArrived() As Boolean
            Get
                Return _patientArrived
            End Get
            Set(ByVal value As Boolean)
                _patientArrived = value
            End Set
        End Property


        Public Property timeSlot() As String
            Get
                Return _timeSlot
            End Get
            Set(ByVal value As String)
                _timeSlot = value
            End Set
        End Property

        Public Property appointmentDate() As String
            Get
                Return _appointmentDate
            End Get
            Set(ByVal value As String)
                _appointmentDate = value
            End Set
        End Property

        Public Property timeStamp() As String
            Get
                Return _timeStamp
            End Get
            Set(ByVal value As String)
                _timeStamp = value
            End Set
        End Property

        Public Property bookingId() As String
            Get
                Return _bookingId
            End Get
            Set(ByVal value As String)
                _bookingId = value
            End Set
        End Property

        Public Property bookingDisplayId() As String
            Get
                Return _bookingDisplayId
            End Get
            Set(ByVal value As String)
                _bookingDisplayId = value
            End Set
        End Property
        Public Property teleConsult() As Boolean
            Get
                Return _teleConsult
            End Get
            Set(ByVal value As Boolean)
                _teleConsult = value
            End Set
        End Property

        Public Property teleConsultProvider() As String
            Get
                Return _teleConsultProvider
            End Get
            Set(ByVal value As String)
                _teleConsultProvider = value
            End Set
        End Property

        Public Property teleConsultId() As String
            Get
                Return _teleConsultId
            End Get
            Set(ByVal value As String)
                _teleConsultId = value
            End Set
        End Property

        Public Property teleConsultUrl() As String
            Get
                Return _teleConsultUrl
            End Get
            Set(ByVal value As String)
                _teleConsultUrl = value
            End Set
        End Property

    End Class
End Namespace

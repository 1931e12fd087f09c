' Holds memberId, startDate, hospitalCode and doctorCode as strings for a consultation request;
' every field starts empty and nothing is validated.
Namespace ChatbotAPI

    Public Class consultationRequest

        Private _memberId As String = ""
        ''' <summary>
        ''' Only a start date is kept, with no end date, and it is text, so its format is whatever
        ''' the caller sets.
        ''' </summary>
        Private _startDate As String = ""
        ''' <summary>
        ''' hospitalCode and doctorCode are stored separately; nothing here checks that the doctor
        ''' belongs to the hospital.
        ''' </summary>
        Private _hospitalCode As String = ""
        Private _doctorCode As String = ""

        Public Property memberId() As String
            Get
                Return _memberId
            End Get
            Set(ByVal value As String)
                _memberId = value
            End Set
        End Property


        Public Property startDate() As String
            Get
                Return _startDate
            End Get
            Set(ByVal value As String)
                _startDate = value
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

        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                _doctorCode = value
            End Set
        End Property

    End Class

End Namespace

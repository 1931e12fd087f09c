' Collects appointments for one memberId over a startDate to endDate range, keeping token-style
' and time-style entries in two separate lists. The class only stores these values and does no
' filtering by the dates.
Namespace ChatbotAPI
    Public Class appointmentList
        ''' <summary>
        ''' Defaults to "1" rather than an empty string, so a new instance already carries a member
        ''' id unless the caller overrides it.
        ''' </summary>
        Private _memberId As String = "1"
        Private _startDate As String = ""
        Private _endDate As String = ""

        ''' <summary>
        ''' Both lists are created empty with the instance, so callers can Add without a Nothing
        ''' check. The setters replace the whole list, and the getters return the live list, so
        ''' additions made through them change this object.
        ''' </summary>
        Private _appointmentTokenList As New List(Of appointmentInfoToken)
        Private _appointmentTimeList As New List(Of appointmentInfoTime)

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
        Public Property endDate() As String
            Get
                Return _endDate
            End Get
            Set(ByVal value As String)
                _endDate = value
            End Set
        End Property

        Public Property appointmentTokenList() As List(Of appointmentInfoToken)
            Get
                Return _appointmentTokenList
            End Get
            Set(ByVal value As List(Of appointmentInfoToken))
                _appointmentTokenList = value
            End Set
        End Property

        Public Property appointmentTimeList() As List(Of appointmentInfoTime)
            Get
                Return _appointmentTimeList
            End Get
            Set(ByVal value As List(Of appointmentInfoTime))
                _appointmentTimeList = value
            End Set
        End Property
    End Class
End Namespace

' Holds three string inputs, a doctor code, a department code and a sort value, for a hospital
' list request. Every field starts as an empty string, so a fresh instance reads back "" rather
' than Nothing until a caller sets it.
Namespace ChatbotAPI
    Public Class HospitalListRequest

        Private _doctorCode As String = ""
        Private _departmentCode As String = ""
        Private _sort As String = ""

        Public Property doctorCode() As String
            Get
                Return _doctorCode
            End Get
            Set(ByVal value As String)
                _doctorCode = value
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

        Public Property sort() As String
            Get
                Return _sort
            End Get
            Set(ByVal value As String)
                _sort = value
            End Set
        End Property

    End Class
End Namespace

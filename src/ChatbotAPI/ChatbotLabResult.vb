' Holds a lab lookup outcome: a success flag, a message, patient and bill identifiers and a link,
' with every text field starting as an empty string.
Namespace ChatbotAPI
Public Class ChatbotLabResult

#Region "Properties"
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property PatientId As String = ""
    Public Property Billno As String = ""
    Public Property HospitalCode As String = ""
    Public Property PatientName As String = ""
    Public Property MobileNo As String = ""
    Public Property BmcSlno As String = ""
    Public Property message As String = ""
    Public Property PDCode As String = ""
    Public Property ChatbotLink As String = ""
    ''' <summary>
    ''' Created up front, so it is not Nothing unless something reassigns it.
    ''' </summary>
    Public Property errorinfo As New ErrorInfo()
#End Region
End Class
End Namespace

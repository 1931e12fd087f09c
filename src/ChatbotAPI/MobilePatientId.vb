' Request and response for finding patients by mobile number; one response can hold several
' PatientInfo records.
Namespace ChatbotAPI
Public Class MobilePatientIdRequest

#Region "Properties"


    Public Property mobileNo As String

#End Region

End Class
Public Class MobilePatientIdResponse

#Region "Properties"
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    ''' <summary>
    ''' Unlike the other fields it has no initializer, so it is Nothing until filled and needs a
    ''' null check before looping.
    ''' </summary>
    Public Property data As List(Of PatientInfo)
    Public Property errorinfo As New ErrorInfo
#End Region
End Class

Public Class PatientInfo

#Region "Properties"

    Public Property patientName As String
    Public Property gender As String
    Public Property patientId As String
    Public Property address As String
    Public Property phone As String
    Public Property mobile As String
    Public Property dob As String
    Public Property age As String
    Public Property salutation As String
#End Region


End Class
End Namespace

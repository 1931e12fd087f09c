' Carries one patient document's details and content as string fields; each starts as an empty
' string rather than Nothing, so an unset field reads as empty.
Imports Microsoft.VisualBasic

Namespace EMRConnectAPI
    Public Class ClinicalFile
        Public Property PatientID As String = ""
        Public Property HospitalCode As String = ""
        Public Property DocumentDate As String = ""
        Public Property DocumentType As String = ""
        Public Property FileName As String = ""
        Public Property Base64Data As String = ""
        Public Property Description As String = ""
    End Class
End Namespace

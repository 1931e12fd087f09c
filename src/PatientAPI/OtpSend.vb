' Response envelope for sending an OTP. OtpSend nests an OtpDataResponse that is created per
' instance with empty strings.
Namespace PatientAPI
Public Class OtpDataResponse
    Public Property userId As String = ""
    Public Property otpSignature As String = ""
    Public Property txtFormat As String = ""
    ''' <summary>
    ''' timeOutSec defaults to 0 when unset.
    ''' </summary>
    Public Property timeOutSec As Integer

End Class

Public Class OtpSend
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New OtpDataResponse()
    Public Property errorinfo As New ErrorInfo()
End Class
End Namespace

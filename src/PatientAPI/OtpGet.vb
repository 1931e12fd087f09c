' Response envelope that carries an OTP string. The strings start empty and errorinfo is created
' per instance.
Namespace PatientAPI
Public Class OtpGet
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo()
    Public Property Otp As String = ""
End Class


End Namespace

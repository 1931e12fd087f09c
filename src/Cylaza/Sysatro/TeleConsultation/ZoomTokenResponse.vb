' Shape of an access-token reply; property names match the JSON keys so deserialization fills them
' directly.
Imports Cylaza.Sysatro.RestAPI
Namespace Global.Cylaza.Sysatro.TeleConsultation
    Public Class ZoomTokenResponse
        Public Property access_token As String
        Public Property token_type As String
        Public Property expires_in As Long
        Public Property scope As String
    End Class
End Namespace

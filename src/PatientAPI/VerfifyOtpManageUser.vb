' Declares the response and request shapes for OTP verification. VerifyOtpResponse nests
' VerifyOtpDataResponse, which in turn nests OtpUserProfileInfo. Each level is created on
' construction, so a fresh response exposes data.userProfile with empty strings rather than
' Nothing. VerifyOtpRequest and GetOtpType have no initializers, so their String properties start
' as Nothing.
Namespace PatientAPI
Public Class VerifyOtpResponse
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New VerifyOtpDataResponse()
    Public Property errorinfo As New ErrorInfo()
End Class

Public Class VerifyOtpDataResponse
    Public Property userToken As String = ""
    Public Property userId As String = ""
    Public Property userProfile As New OtpUserProfileInfo
End Class

Public Class OtpUserProfileInfo
    Public Property name As String = ""
    Public Property saCode As String = ""
    Public Property userName As String = ""
    Public Property saDescription As String = ""
    Public Property saAlias As String = ""
    Public Property MRDNumber As String = ""
    Public Property gender As String = ""
    Public Property email As String = ""
    Public Property mobNo As String = ""
    ''' <summary>
    ''' dateOfBirth is a plain String, and these classes enforce no format on it.
    ''' </summary>
    Public Property dateOfBirth As String = ""
    Public Property address1 As String = ""
    Public Property address2 As String = ""
    Public Property address3 As String = ""
    Public Property address4 As String = ""
    Public Property pinCode As String = ""
    Public Property dpUrl As String = ""
    Public Property dpThumbUrl As String = ""

End Class

''' <summary>
''' Unlike the response types, nothing here is initialized, so unset fields stay Nothing and code
''' that reads them must check for that.
''' </summary>
Public Class VerifyOtpRequest
    Public Property mobNo As String
    Public Property email As String
    Public Property loginType As String
    Public Property otpSignature As String
    Public Property userId As String
    Public Property otp As String
    Public Property newPassword As String
End Class

''' <summary>
''' Combines profile fields with login and OTP fields in one flat type. It reuses property names
''' from OtpUserProfileInfo and VerifyOtpRequest without inheriting from either.
''' </summary>
Public Class GetOtpType
    Public Property gender As String
    Public Property address1 As String
    Public Property address2 As String
    Public Property address3 As String
    Public Property address4 As String
    Public Property saCode As String
    Public Property pinCode As String
    Public Property name As String
    Public Property dateOfBirth As String
    Public Property mobNo As String
    Public Property MRDNumber As String
    Public Property loginType As String
    Public Property email As String
    Public Property userId As String
    Public Property memberId As String
    Public Property actionType As String
    Public Property otp As String
    Public Property otpSignature As String
End Class
End Namespace

' Data shapes for a patient API: request bodies (credentials, deletion, logout, search, doctor
' profile lookup, appointment cancellation) and response envelopes. Most responses share one
' envelope of a success flag, apiVersion, message and an ErrorInfo, and some add a typed data
' payload. Nested objects and lists are created with New, so a freshly built response already
' holds empty children rather than Nothing. None of the types has logic; callers set the
' properties directly.
Namespace PatientAPI
''' <summary>
''' A new instance already carries a version code, minimum OS version, client type, message and app
''' id. Only the two Boolean flags start False, so a caller must set them to signal an update.
''' </summary>
Public Class NewRelease
    Public Property requireForceUpdate As Boolean
    Public Property updateAvailable As Boolean
    Public Property newVersionCode As String = "2"
    Public Property minOsVersionRequired As String = "16"
    Public Property releaseDate As String = "2001-07-04T12:08:56.000+00:00"
    Public Property clientType As String = "android"
    Public Property message As String = "New update available"
    Public Property appId As String = "OurAppStoreId"
End Class
''' <summary>
''' code defaults to 0, and message and failureType default to Nothing. The envelope strings, by
''' contrast, default to empty.
''' </summary>
Public Class ErrorInfo
    Public Property code As Integer
    Public Property message As String
    Public Property failureType As String

End Class
Public Class HosptalListDto
End Class
''' <summary>
''' data starts as an empty list, so items can be added without a null check, and an empty result
''' still holds a list.
''' </summary>
Public Class signupListdto
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New List(Of signupinfo)
    Public Property errorinfo As New ErrorInfo

End Class
''' <summary>
''' Unlike the other envelopes, data here is a plain String that defaults to empty rather than a
''' nested object.
''' </summary>
Public Class DefaultHospital
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property data As String = ""

    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo
End Class
''' <summary>
''' Neither field has a default, so an unset credential is Nothing, not an empty string.
''' </summary>
Public Class UserValidate
    Public Property userName As String
    Public Property passWord As String

End Class
Public Class DeleteRequest
    Public Property patientId As String
End Class
Public Class logoutRequest
    Public Property deviceId As String
End Class
Public Class DeleteUser
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo

End Class
Public Class SearchAll
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo
    Public Property data As New SearchData
End Class
''' <summary>
''' context and query default to empty strings, but sort and the three codes default to Nothing.
''' Code that reads this type has to handle both kinds of absent value.
''' </summary>
Public Class SearchListAll
    Public Property sort As String
    Public Property context As String = ""
    Public Property query As String = ""
    Public Property departmentCode As String
    Public Property doctorCode As String
    Public Property hospitalCode As String

End Class
Public Class DoctorProfile
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo
    Public Property data As New DoctorProfileInfo
End Class
Public Class DoctorProfileInfo
    Public Property hospitalCode As String = ""
    Public Property hospitalName As String = ""
    Public Property hospitalAddress As String = ""
    Public Property hospitalIconUrl As String = ""
    Public Property departmentCode As String = ""
    Public Property departmentName As String = ""
    Public Property doctorCode As String = ""
    Public Property doctorName As String = ""
    Public Property doctorShortName As String = ""
    Public Property primaryDescription As String = ""
    Public Property experienceDescription As String = ""
    Public Property specializationDescription As String = ""
    Public Property descriptionHtml As String = ""
    Public Property dpThumbUrl As String = ""
    Public Property dpUrl As String = ""
    Public Property rating As String = ""
    Public Property reviewCount As String = ""

End Class
''' <summary>
''' Both codes start empty, so a request with no codes set still has non-null strings.
''' </summary>
Public Class DoctorProfileRequest
    Public Property hospitalCode As String = ""
    Public Property doctorCode As String = ""

End Class
Public Class CancelAppointmentInfo
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property errorinfo As New ErrorInfo
End Class
Public Class CancelAppReq
    Public Property bookingId As String = ""
    Public Property hospitalCode As String = ""
End Class
Public Class appointmentData
    Public Property success As Boolean
    Public Property apiVersion As String = ""
    Public Property message As String = ""
    Public Property data As New appointmentList
    Public Property errorinfo As New ErrorInfo
End Class
''' <summary>
''' memberId is preset to "1" rather than empty, so an empty check cannot tell that it was never
''' set. Both appointment lists start empty.
''' </summary>
Public Class appointmentList
    Public Property memberId As String = "1"
    Public Property startDate As String = ""
    Public Property endDate As String = ""
    Public Property appointmentTokenList As New List(Of appointmentInfoToken)
    Public Property appointmentTimeList As New List(Of appointmentInfoTime)
End Class
''' <summary>
''' All dates and times are kept as strings and are never parsed here. patientArrived and
''' teleConsult both start False, and doctorDetails is constructed eagerly, so it is never Nothing
''' on a new token.
''' </summary>
Public Class appointmentInfoToken
    Public Property status As String = ""
    Public Property patientArrived As Boolean = False
    Public Property session As String = ""
    Public Property sessionStartTime As String = ""
    Public Property sessionEndTime As String = ""
    Public Property sessionCode As String = ""
    Public Property tokenNo As String = ""
    Public Property timeSlot As String = ""
    Public Property appointmentDate As String = ""
    Public Property timeStamp As String = ""
    Public Property bookingId As String = ""

    Public Property bookingDisplayId As String = ""
    Public Property teleConsult As Boolean
    Public Property teleConsultProvider As String = ""
    Public Property teleConsultId As String = ""
    Public Property teleConsultUrl As String = ""
    Public Property doctorDetails As New RecentDoctorList
    Public Property appointmentPdfLink As String = ""
    Public Property patientId As String = ""
    Public Property patientName As String = ""
End Class
End Namespace

' Models the JSON responses of a patient API: each response carries a success flag, version,
' message and error info, and most add a data payload whose type depends on the call. No
' attributes rename the properties, so they map to JSON keys by name. Nested objects and lists
' start as new instances, so a response that omits those keys still gives empty objects rather
' than Nothing.
Imports Newtonsoft.Json

Namespace PatientAPI

    Partial Public Class PatientAPI
    End Class

#Region "OtpMember"

    Public Class VerifyOtpMemberResponse
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String
        ''' <summary>
        ''' An explicit null in the JSON can still replace this default instance with Nothing.
        ''' </summary>
        Public Property errorinfo As New ErrorInfo
        Public Property data As New OtpMemberData
    End Class

    Public Class OtpMemberData
        Public Property memberId As String = ""
        ''' <summary>
        ''' Unlike memberId, this has no default, so it stays Nothing when the key is absent.
        ''' </summary>
        Public Property userId As String
    End Class

    Public Class GetOtpMemberResponse
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String
        Public Property errorinfo As New ErrorInfo
        Public Property data As New OtpMember
    End Class

    Public Class OtpMember
        Public Property otpSignature As String = ""
        Public Property txtFormat As String = ""
        ''' <summary>
        ''' An absent timeout gives 0.
        ''' </summary>
        Public Property timeOutSec As Integer
    End Class

#End Region

#Region "Feedback"

    Public Class Feedback
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String
        Public Property errorinfo As New ErrorInfo
        Public Property data As New DataResults
    End Class

    Public Class DataResults
        ''' <summary>
        ''' Feedback forms a three-level tree: groups hold subgroups, which hold questions, and each
        ''' level has its own id and title.
        ''' </summary>
        Public Property results As New List(Of ResultsData)
    End Class

    Public Class ResultsData
        Public Property groupId As String = ""
        Public Property title As String = ""
        Public Property subGroup As New List(Of SubGroupIdData)
    End Class

    Public Class SubGroupIdData
        Public Property subGroupId As String = ""
        Public Property title As String = ""
        Public Property question As New List(Of QuestionData)
    End Class

    Public Class QuestionData
        Public Property questionId As String = ""
        Public Property title As String = ""
    End Class

#End Region

#Region "AddDoctorReview"

    ''' <summary>
    ''' Carries only the common status fields, with no data payload.
    ''' </summary>
    Public Class AddDoctorReview
        Public Property success As Boolean
        Public Property apiVersion As String = ""
        Public Property message As String
        Public Property errorinfo As New ErrorInfo
    End Class

#End Region

End Namespace

' Declares the data shapes for package history and cancellation, feedback popups and general
' feedback questionnaires in the patient API. Requests are plain property holders. Every response
' pairs a success flag, an apiVersion string, a data object and an ErrorInfo. These are preset, so
' a response left unfilled reports failure with empty but non-null parts. Results nest as
' envelope, then a data object, then a list of detail rows.
Imports Cylaza.Sysatro.RestAPI.ApiContant
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.RestAPI.ApiOpertaion



Namespace PatientAPI

    Public Class SavePackage
        Public Property savePackage As String
    End Class
    Public Class PackageHistoryRequest
        Public Property HospitalCode As String
        Public Property memberID As String
    End Class
    Public Class PackageHistoryResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As PackageHistorywrap = New PackageHistorywrap
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class PackageHistorywrap
        ''' <summary>
        ''' Unlike the other list properties in this file, this one has no initializer and stays
        ''' Nothing until assigned. A PackageHistoryResponse left unfilled therefore carries a data
        ''' object whose list is null.
        ''' </summary>
        Public Property packageHistorydtl As List(Of packageHistorydtl)
    End Class
    Public Class packageHistorydtl
        Public Property package_Code As String
        Public Property packageName As String
        Public Property bookingDate As String
        ''' <summary>
        ''' Only pack_slno, patientID and Isnewpat default to empty strings; the other strings stay
        ''' Nothing and billStatus stays False when unset.
        ''' </summary>
        Public Property pack_slno As String = ""
        Public Property prSlno As String
        Public Property patientID As String = ""
        Public Property patientName As String
        Public Property Isnewpat As String = ""
        Public Property billStatus As Boolean
        Public Property Status As String
    End Class
    ''' <summary>
    ''' Its three properties repeat names found on packageHistorydtl, so a history row already holds
    ''' the values needed to fill this request.
    ''' </summary>
    Public Class PackageCancelRequest
        Public Property prSlno As String
        Public Property pack_slno As String
        Public Property Isnewpat As String
    End Class
    Public Class PackageCancelResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As PackageCancel = New PackageCancel
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class PackageCancel
        Public Property packageCancel As String
    End Class

    Public Class FeedBackpopupRequest
        Public Property MemberID As String
        Public Property Hospital_Code As String

    End Class
    Public Class FeedBackPopupResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As FeedBackPopupdlt = New FeedBackPopupdlt
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class FeedBackPopupdlt
        Public Property Pt_No As String
        Public Property Pt_Name As String
        ''' <summary>
        ''' Preset to an empty list so consumers can iterate it even when no doctors are added.
        ''' </summary>
        Public Property doctor As New List(Of DoctorDtl)
        Public Property LastVisitedDate As String
        Public Property ConsultationID As String
        Public Property PbtnVisible As Boolean
    End Class

    Public Class UpdateFBpopupRequest

        ''' <summary>
        ''' Carries only a ConsultationID, the same field that FeedBackPopupdlt returns.
        ''' </summary>
        Public Property ConsultationID As String

    End Class

    Public Class UpdateFBPopupResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As UpdateFBPopup = New UpdateFBPopup
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class UpdateFBPopup
        Public Property Status As String
    End Class

    Public Class GeneralFeedbackRequest
        Public Property feedBackName As String
        Public Property HoCode As String
    End Class

    Public Class GeneralFeedBackResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' Only this envelope adds a message string, which has no default and stays Nothing unless
        ''' set.
        ''' </summary>
        Public Property message As String
        Public Property data As GeneralFeedBack = New GeneralFeedBack
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class GeneralFeedBack
        ''' <summary>
        ''' Starts as an empty list, as do subGroup below and feedback on the submit request, so a
        ''' questionnaire with no groups serializes as an empty array rather than null.
        ''' </summary>
        Public Property results As New List(Of generalResultsData)
    End Class

    Public Class generalResultsData
        Public Property groupId As String = ""
        Public Property title As String = ""
        Public Property fbslno As String = ""
        Public Property subGroup As New List(Of SubGroupIdData)
    End Class

    Public Class submitGeneralFeedbackRequest
        Public Property memberId As String
        Public Property fbSlno As String
        ''' <summary>
        ''' Depending on the class, the hospital code is named HospitalCode, Hospital_Code or
        ''' HoCode, so callers must use each class's own property name.
        ''' </summary>
        Public Property HoCode As String
        Public Property feedback As New List(Of submitFeedbackRequestlist)
    End Class

End Namespace

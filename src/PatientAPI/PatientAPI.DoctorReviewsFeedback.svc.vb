' Implements three patient-app service operations on the partial PatientAPI class: listing a
' doctor's reviews, listing the general feedback questionnaire, and storing a patient's feedback
' answers. Each operation reads the app-token, userToken and userId headers from the current WCF
' HTTP request and runs the same gate: a non-blank app token, then PortalUserBLL.VerifyAppToken
' for the app token and the user token, then VerifyUserId for the user pair, answering code 101
' when any step fails. Required request fields are then counted, and the data path runs only when
' all of them are non-blank; otherwise the response carries code 102. Rows from PortalUserBLL are
' shaped into response objects, or PatientFeedBackBLL stores the submitted rows, and a
' MobappTransactionLog entry is written with the token headers masked. Any exception is logged
' through _genFun and turned into code 500 with no data.
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Imports System.IO

Imports System.ServiceModel

Imports System.Web

Imports System.ServiceModel.Channels

Imports Newtonsoft.Json

Imports System.Reflection

Imports System.Security.Cryptography


Imports System.Data.SqlClient

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI
#Region "PatientRegistration"

        ''' <summary>
        ''' Builds one page of reviews for the doctor and hospital named in the request. The caller
        ''' must pass the header gate and then supply all four of nextPageId, doctorCode,
        ''' hospitalCode and sort. The page is fetched with GetDoctorReviewListForApi, and each row
        ''' becomes one DoctorReviewData entry. A missing or empty result is still a success, with
        ''' an empty review list.
        ''' </summary>
        Public Function GetDoctorReviews(ByVal notificationRequest As NotificationRequest) As DoctorReview Implements IPatientAPI.GetDoctorReviews

            ' This single response object is filled in on every branch and returned. Its errorinfo
            ' and data members are written to directly, so both must already be usable objects
            ' when a new DoctorReview is created.
            Dim DoctorReviewData As New DoctorReview
            Dim DoctorReviewList As New DoctorReviewList
            Dim reviewData As DoctorReviewData
            Dim boolDResult As Boolean = False
            Dim errMsg As String = ""
            Dim dtReview As DataTable

            ' Despite its name, hShowDoctorFlag holds the result of the user-token check.
            Dim hShowDoctorFlag As Boolean
            Dim dtHShowDoctor As DataTable

            ' Counts how many of the four request fields are non-blank. It starts at zero and must
            ' reach 4 before the query runs.
            Dim queryparams As Integer
            Try
                Dim m_strAPIName As String = "PatientApp"

                Dim t As String
                ' The raw HTTP request property is kept so that its full header set can be
                ' serialized into the audit entry after the response is built.
                Dim req As System.ServiceModel.Channels.HttpRequestMessageProperty = _
          DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"),  _
          System.ServiceModel.Channels.HttpRequestMessageProperty)
                'Patient API Version 2.1

                Dim AppToken As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
         System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("app-token")
                Dim UserToken As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
        System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userToken")
                Dim UserId As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
        System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userId")
                ' A missing app-token header comes back as Nothing, so it is turned into an empty
                ' string before Trim is called on it.
                If IsNothing(AppToken) Then
                    AppToken = ""
                End If
                ' A blank or whitespace-only token stops here with code 101 and the message
                ' "Authentication failed" in lower case. The later token failures use
                ' "Authentication Failed", so clients comparing the text will see both forms.
                If AppToken.Trim.Length <= 0 Then
                    DoctorReviewData.errorinfo.code = 101
                    DoctorReviewData.errorinfo.message = "Authentication failed"
                    DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                    DoctorReviewData.success = False
                    DoctorReviewData.data = Nothing
                    Return DoctorReviewData
                End If
                If AppToken.Trim.Length >= 0 Then
                    ' The app token is checked first. Only when it passes is the user token
                    ' checked, with the same call under the "UserToken" kind, and only after that
                    ' is the user id checked against that token. Each failing step falls to its
                    ' own else branch with code 101.
                    boolDResult = New PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                    If boolDResult = True Then
                        hShowDoctorFlag = New PortalUserBLL().VerifyAppToken(UserToken, "UserToken")
                        If hShowDoctorFlag = True Then
                            dtHShowDoctor = New PortalUserBLL().VerifyUserId(UserId, UserToken)
                            ' A non-empty table from VerifyUserId is what accepts the userId and
                            ' userToken pair; zero rows means code 101.
                            If dtHShowDoctor.Rows.Count > 0 Then
                                ' Each of the four fields adds one to queryparams only when it is
                                ' neither Nothing nor blank after trimming. The empty Then blocks
                                ' leave the count unchanged.
                                If notificationRequest.nextPageId Is Nothing Then
                                Else
                                    If notificationRequest.nextPageId.Trim.Length = 0 Then
                                    Else
                                        queryparams = queryparams + 1
                                    End If
                                End If
                                If notificationRequest.doctorCode Is Nothing Then
                                Else
                                    If notificationRequest.doctorCode.Trim.Length = 0 Then
                                    Else
                                        queryparams = queryparams + 1
                                    End If
                                End If
                                If notificationRequest.hospitalCode Is Nothing Then
                                Else
                                    If notificationRequest.hospitalCode.Trim.Length = 0 Then
                                    Else
                                        queryparams = queryparams + 1
                                    End If
                                End If
                                If notificationRequest.sort Is Nothing Then
                                Else
                                    If notificationRequest.sort.Trim.Length = 0 Then
                                    Else
                                        queryparams = queryparams + 1
                                    End If
                                End If
                                ' All four fields are required. For example, a request with sort
                                ' left blank counts 3 and gets code 102 "Invalid Request", with no
                                ' query run and no audit entry written.
                                If queryparams = 4 Then
                                    ' nextPageId is the paging position and sort is the ordering.
                                    ' Both are passed to the data layer exactly as sent, without
                                    ' trimming.
                                    dtReview = New PortalUserBLL().GetDoctorReviewListForApi(UserId, notificationRequest.hospitalCode, notificationRequest.doctorCode, notificationRequest.nextPageId, notificationRequest.sort)

                                    If Not IsNothing(dtReview) Then
                                        If dtReview.Rows.Count > 0 Then
                                            Dim sAppointmentDate As String
                                            Dim aptDate As Date
                                            Dim dRes As Integer
                                            ' The image base path for the "PatientApp" settings is
                                            ' read once per request and prefixed to each user's
                                            ' stored picture path below.
                                            Dim strDocImagePath As String = New PortalUserBLL().GetImagePath(m_strAPIName)
                                            DoctorReviewData.success = True
                                            DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                                            DoctorReviewData.message = ""

                                            ' Each table row becomes one DoctorReviewData. Fields
                                            ' are read with & "" so that a DBNull column turns
                                            ' into an empty string instead of throwing.
                                            For dRes = 0 To dtReview.Rows.Count - 1
                                                reviewData = New DoctorReviewData
                                                sAppointmentDate = (dtReview.Rows(dRes).Item("drd_eddate") & "").Trim
                                                ' An empty drd_eddate leaves timeStamp empty.
                                                ' Otherwise the text is converted to a Date and
                                                ' written as year-month-day, a literal T, time with
                                                ' milliseconds, and the server's local UTC offset as
                                                ' ±hh:mm.
                                                If sAppointmentDate = "" Then
                                                    reviewData.timeStamp = sAppointmentDate
                                                Else
                                                    ' The implicit String-to-Date conversion parses with
                                                    ' the current culture. Text that is not a valid date
                                                    ' throws, and the whole call ends in the catch with
                                                    ' code 500.
                                                    aptDate = (dtReview.Rows(dRes).Item("drd_eddate") & "").Trim
                                                    reviewData.timeStamp = aptDate.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                                End If
                                                ' doctorCode and hospitalCode sit on the page, not
                                                ' on each review. Every row overwrites them, so the
                                                ' client sees the last row's values.
                                                DoctorReviewData.data.doctorCode = (dtReview.Rows(dRes).Item("do_code") & "").Trim
                                                DoctorReviewData.data.hospitalCode = (dtReview.Rows(dRes).Item("mh_code") & "").Trim
                                                reviewData.id = (dtReview.Rows(dRes).Item("drn_slno") & "").Trim
                                                reviewData.description = (dtReview.Rows(dRes).Item("doc_remarks") & "").Trim
                                                reviewData.rating = (dtReview.Rows(dRes).Item("don_rate") & "").Trim
                                                reviewData.userId = (dtReview.Rows(dRes).Item("pun_slno") & "").Trim
                                                reviewData.userName = (dtReview.Rows(dRes).Item("puc_name") & "").Trim

                                                ' DBNull.ToString gives an empty string, so both a
                                                ' null and an empty picture path produce an empty
                                                ' userDpThumbUrl rather than the bare base path.
                                                If dtReview.Rows(dRes).Item("PPC_IMAGEPATH").ToString = "" Then
                                                    reviewData.userDpThumbUrl = ""
                                                Else
                                                    reviewData.userDpThumbUrl = strDocImagePath + dtReview.Rows(dRes).Item("PPC_IMAGEPATH").ToString.Trim
                                                End If
                                                DoctorReviewList.reviews.Add(reviewData)
                                            Next
                                            ' When a VB For loop finishes, its counter is one past
                                            ' the upper bound, so dRes - 1 is the last row. With 3
                                            ' rows the loop exits with dRes = 3, and nextPageId
                                            ' becomes row 2's drn_slno, the id of the last review
                                            ' on this page.
                                            DoctorReviewData.data.nextPageId = (dtReview.Rows(dRes - 1).Item("drn_slno") & "").Trim
                                            DoctorReviewData.data.reviews = DoctorReviewList.reviews

                                            ' errorinfo is cleared on success so that the response
                                            ' carries no error block.
                                            DoctorReviewData.errorinfo = Nothing
                                        Else
                                            ' No rows is still a success. The request's own codes
                                            ' are echoed back, reviews is the empty list from
                                            ' DoctorReviewList, and no nextPageId is set.
                                            DoctorReviewData.errorinfo = Nothing
                                            DoctorReviewData.message = ""
                                            DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                                            DoctorReviewData.success = True
                                            DoctorReviewData.data.hospitalCode = notificationRequest.hospitalCode
                                            DoctorReviewData.data.doctorCode = notificationRequest.doctorCode
                                            DoctorReviewData.data.reviews = DoctorReviewList.reviews

                                        End If
                                    Else
                                        ' A Nothing table is answered the same way as an empty
                                        ' one.
                                        DoctorReviewData.errorinfo = Nothing
                                        DoctorReviewData.message = ""
                                        DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                                        DoctorReviewData.success = True
                                        DoctorReviewData.data.hospitalCode = notificationRequest.hospitalCode
                                        DoctorReviewData.data.doctorCode = notificationRequest.doctorCode
                                        DoctorReviewData.data.reviews = DoctorReviewList.reviews
                                    End If

                                    ' The audit entry is written only on this valid-request path,
                                    ' after the response is fully built. Authentication failures
                                    ' and 102 failures return without logging.
                                    Dim AuditLog As New MobappTransactionLog

                                    'Log the Audit

                                    AuditLog.APINAME = "GetDoctorReviews"

                                    AuditLog.MH_CODE = notificationRequest.hospitalCode

                                    AuditLog.DO_CODE = notificationRequest.doctorCode

                                    AuditLog.DESCRIPTION = "/v1/doctor/reviews"
                                    ' Every header name maps to its value in a JSON object, app-token and
                                    ' userToken masked. AllKeys holds each name once, and a header sent several
                                    ' times comes back from the indexer as one comma-joined value.
                                    t = JsonConvert.SerializeObject(req.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", req.Headers(k))))

                                    AuditLog.headerData = t
                                    ' Logging runs before the return, so an exception inside it
                                    ' turns the already-built response into code 500.
                                    MobileapptransactioLog(AuditLog)
                                    Return DoctorReviewData
                                Else
                                    ' Missing fields give code 102, and control falls through to
                                    ' the final Return.
                                    DoctorReviewData.errorinfo.code = 102
                                    DoctorReviewData.errorinfo.message = "Invalid Request"
                                    DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                                    DoctorReviewData.success = False
                                    DoctorReviewData.data = Nothing
                                End If
                            Else
                                DoctorReviewData.errorinfo.code = 101
                                DoctorReviewData.errorinfo.message = "Authentication Failed"
                                DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                                DoctorReviewData.success = False
                                DoctorReviewData.data = Nothing
                            End If
                        Else
                            DoctorReviewData.errorinfo.code = 101
                            DoctorReviewData.errorinfo.message = "Authentication Failed"
                            DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                            DoctorReviewData.success = False
                            DoctorReviewData.data = Nothing
                        End If
                    Else
                        DoctorReviewData.errorinfo.code = 101
                        DoctorReviewData.errorinfo.message = "Authentication Failed"
                        DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                        DoctorReviewData.success = False
                        DoctorReviewData.data = Nothing
                    End If
                End If

                ' Reached by every failure branch, since the success paths have already returned.
                Return DoctorReviewData
            Catch ex As Exception
                ' Logs the method name, message, request URL and exception source, then rewrites
                ' the response as code 500 with no data.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' The success branches set errorinfo to Nothing before steps that can still throw,
                ' such as audit logging, so it is recreated here before the code is written.
                If DoctorReviewData.errorinfo Is Nothing Then DoctorReviewData.errorinfo = New ErrorInfo
                DoctorReviewData.errorinfo.code = 500
                DoctorReviewData.errorinfo.message = "Internal Server Error "
                DoctorReviewData.apiVersion = AssemblyInfo.GetVersionNumber
                DoctorReviewData.success = False
                DoctorReviewData.data = Nothing
                Return DoctorReviewData
            End Try
        End Function

        ''' <summary>
        ''' Returns the general feedback questionnaire as groups that hold subgroups, which in turn
        ''' hold questions. After the same header gate as GetDoctorReviews, only a non-blank
        ''' memberId is required. memberId gates the request but is not passed to
        ''' GetFeedBackListForApi, which takes no arguments, so every accepted caller gets the same
        ''' questionnaire.
        ''' </summary>
        Public Function GetFeedback(ByVal notificationRequest As NotificationRequest) As Feedback Implements IPatientAPI.GetFeedback
            Dim Feedback1 As New Feedback
            Dim Results As New DataResults
            Dim GroupResult As New ResultsData
            Dim boolDResult As Boolean = False
            Dim errMsg As String = ""

            Dim hShowDoctorFlag As Boolean
            Dim dtHShowDoctor As DataTable

            ' Must reach 1, meaning memberId was supplied.
            Dim queryparams As Integer
            Dim dtFeedbackList As DataTable
            Dim iRow As Integer
            Dim GroupData As ResultsData
            Dim SubGroupData As SubGroupIdData
            Dim OptionData As QuestionData

            Dim dr As DataRow
            Dim subgrp_dr As DataRow
            Try
                Dim m_strAPIName As String = ""

                Dim t As String
                Dim req As System.ServiceModel.Channels.HttpRequestMessageProperty = _
          DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
          System.ServiceModel.Channels.HttpRequestMessageProperty)
                'Patient API Version 2.1

                Dim AppToken As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
         System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("app-token")
                Dim UserToken As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
       System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userToken")
                Dim UserId As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
                            System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userId")
                If IsNothing(AppToken) Then
                    AppToken = ""
                End If
                If AppToken.Trim.Length <= 0 Then
                    Feedback1.errorinfo.code = 101
                    Feedback1.errorinfo.message = "Authentication failed"
                    Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                    Feedback1.success = False
                    Feedback1.data = Nothing
                    Return Feedback1

                End If
                If AppToken.Trim.Length >= 0 Then
                    boolDResult = New PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                    If boolDResult = True Then
                        hShowDoctorFlag = New PortalUserBLL().VerifyAppToken(UserToken, "UserToken")
                        If hShowDoctorFlag = True Then
                            dtHShowDoctor = New PortalUserBLL().VerifyUserId(UserId, UserToken)
                            If dtHShowDoctor.Rows.Count > 0 Then
                                If notificationRequest.memberId Is Nothing Then
                                Else
                                    If notificationRequest.memberId.Trim.Length = 0 Then
                                    Else
                                        queryparams = queryparams + 1
                                    End If
                                End If
                                ' These track the last group, subgroup and question codes seen, so
                                ' that consecutive duplicates are skipped. The subgroup and
                                ' question trackers are not reset when a new group starts.
                                Dim sGroupCode_ As String = ""
                                Dim sSubGroupCode_ As String = ""
                                Dim sOptionCode_ As String = ""

                                If queryparams = 1 Then
                                    ' The flat table has one row per question, carrying its group
                                    ' and subgroup codes and titles. The nesting below is rebuilt
                                    ' from that table.
                                    dtFeedbackList = New PortalUserBLL().GetFeedBackListForApi()
                                    If Not IsNothing(dtFeedbackList) Then
                                        If dtFeedbackList.Rows.Count > 0 Then

                                            Feedback1.success = True
                                            Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                                            Feedback1.message = ""
                                            ' A group is built only when its code differs from the
                                            ' previous row's code, so the rows of one group must
                                            ' be adjacent or that group is emitted again. Example
                                            ' with rows (G1,S1,Q1), (G1,S1,Q2), (G1,S2,Q3),
                                            ' (G2,S3,Q4): row 0 builds G1, with S1 holding Q1 and
                                            ' Q2 and S2 holding Q3; rows 1 and 2 are skipped; row
                                            ' 3 builds G2, with S3 holding Q4.
                                            For iRow = 0 To dtFeedbackList.Rows.Count - 1

                                                If sGroupCode_ <> dtFeedbackList.Rows(iRow).Item("GR_CODE").ToString Then
                                                    GroupData = New ResultsData
                                                    GroupData.groupId = dtFeedbackList.Rows(iRow).Item("GR_CODE").ToString
                                                    GroupData.title = dtFeedbackList.Rows(iRow).Item("GRC_DESC").ToString
                                                    sGroupCode_ = GroupData.groupId

                                                    ' DataTable.Select returns every row with this group
                                                    ' code. Each change of subgroup code among those
                                                    ' rows starts a new SubGroupIdData.
                                                    For Each dr In dtFeedbackList.Select("[GR_CODE]='" & sGroupCode_ & "'")
                                                        If sSubGroupCode_ <> dr("SG_CODE").ToString Then
                                                            SubGroupData = New SubGroupIdData
                                                            SubGroupData.subGroupId = dr("SG_CODE").ToString
                                                            SubGroupData.title = dr("SGC_DESC").ToString()
                                                            sSubGroupCode_ = SubGroupData.subGroupId

                                                            ' Question rows are selected by subgroup code alone,
                                                            ' across the whole table. A subgroup therefore
                                                            ' collects questions from every row carrying that
                                                            ' subgroup code, whatever its group.
                                                            For Each subgrp_dr In dtFeedbackList.Select("[SG_CODE]='" & sSubGroupCode_ & "'")

                                                                ' Consecutive rows with the same pfop_slno add only
                                                                ' one question.
                                                                If sOptionCode_ <> subgrp_dr("pfop_slno").ToString Then

                                                                    OptionData = New QuestionData
                                                                    OptionData.questionId = subgrp_dr("pfop_slno").ToString
                                                                    OptionData.title = subgrp_dr("PFC_OPTION").ToString
                                                                    sOptionCode_ = OptionData.questionId


                                                                    SubGroupData.question.Add(OptionData)
                                                                End If
                                                            Next
                                                            GroupData.subGroup.Add(SubGroupData)
                                                        End If

                                                    Next
                                                    Results.results.Add(GroupData)
                                                End If

                                                ' This is assigned on every iteration, but always to
                                                ' the same Results.results list, so the final value
                                                ' is the full list.
                                                Feedback1.data.results = Results.results
                                            Next
                                            Feedback1.errorinfo = Nothing
                                        Else
                                            ' No rows, or no table at all, is still a success with
                                            ' an empty results list.
                                            Feedback1.errorinfo = Nothing
                                            Feedback1.message = ""
                                            Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                                            Feedback1.success = True

                                            Feedback1.data.results = Results.results

                                        End If
                                    Else
                                        Feedback1.errorinfo = Nothing
                                        Feedback1.message = ""
                                        Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                                        Feedback1.success = True
                                        Feedback1.data.results = Results.results
                                    End If

                                    ' As in GetDoctorReviews, the entry is written only after
                                    ' validation passes. Here it records the userId header as
                                    ' PUNSLONO and carries no hospital or doctor code.
                                    Dim AuditLog As New MobappTransactionLog

                                    'Log the Audit

                                    AuditLog.APINAME = "GetGeneralFeedback"

                                    AuditLog.PUNSLONO = UserId

                                    AuditLog.DESCRIPTION = "/v1/patient/GetGeneralFeedback"
                                    t = JsonConvert.SerializeObject(req.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", req.Headers(k))))

                                    AuditLog.headerData = t
                                    MobileapptransactioLog(AuditLog)
                                    Return Feedback1
                                Else
                                    ' A missing memberId gives code 102 without an audit entry.
                                    Feedback1.errorinfo.code = 102
                                    Feedback1.errorinfo.message = "Invalid Request"
                                    Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                                    Feedback1.success = False
                                    Feedback1.data = Nothing
                                End If
                            Else
                                Feedback1.errorinfo.code = 101
                                Feedback1.errorinfo.message = "Authentication Failed"
                                Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                                Feedback1.success = False
                                Feedback1.data = Nothing
                            End If
                        Else
                            Feedback1.errorinfo.code = 101
                            Feedback1.errorinfo.message = "Authentication Failed"
                            Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                            Feedback1.success = False
                            Feedback1.data = Nothing
                        End If
                    Else
                        Feedback1.errorinfo.code = 101
                        Feedback1.errorinfo.message = "Authentication Failed"
                        Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                        Feedback1.success = False
                        Feedback1.data = Nothing
                    End If
                End If

                Return Feedback1
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' The success branches have set errorinfo to Nothing, so it is recreated before
                ' the 500 code is written.
                If Feedback1.errorinfo Is Nothing Then Feedback1.errorinfo = New ErrorInfo
                Feedback1.errorinfo.code = 500
                Feedback1.errorinfo.message = "Internal Server Error "
                Feedback1.apiVersion = AssemblyInfo.GetVersionNumber
                Feedback1.success = False
                Feedback1.data = Nothing
                Return Feedback1
            End Try
        End Function

        ''' <summary>
        ''' Stores a patient's answers for one consultation. After the header gate it requires
        ''' memberId, consultationId and at least one answer. It then resolves the patient number,
        ''' default entry user, form serial and doctor. Finally it writes the feedback header, then
        ''' its detail lines, then the consultation's feedback status, in that order.
        ''' </summary>
        Public Function submitFeedback(ByVal feedback As submitFeedbackRequest) As submitFeedbackDetails Implements IPatientAPI.submitFeedback
            Dim feedbackResponse As New submitFeedbackDetails
            Dim qParams As Integer
            Dim boolDResult As Boolean = False
            Dim dtHShowDoctor As DataTable
            ' _feebackBll performs the inserts and _portalUserBll the status update, while each
            ' lookup uses a fresh PortalUserBLL instance.
            Dim _feebackBll As New PatientFeedBackBLL
            Dim feedbackLst As New List(Of PFeedBackDetlDto)
            ' feeddback is the header object being stored. It is separate from the parameter
            ' feedback, which holds the incoming request.
            Dim feeddback As New PFeedBackDto
            Dim userTOkenFlag As Boolean
            Dim formslnoStr As String = ""
            Dim userCode As String = ""
            Dim dt_PortalSettings As DataTable
            Dim _portalUserBll As New PortalUserBLL
            Try
                Dim t As String
                Dim req As System.ServiceModel.Channels.HttpRequestMessageProperty = _
          DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
          System.ServiceModel.Channels.HttpRequestMessageProperty)
                'Patient API Version 2.1

                Dim AppToken As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
         System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("app-token")
                ' Lookups on the request's WebHeaderCollection ignore case, so "UserId" reads the
                ' same header that the other operations read as "userId".
                Dim UserId As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
                     System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("UserId")

                Dim UserToken As String = (DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), _
        System.ServiceModel.Channels.HttpRequestMessageProperty)).Headers("userToken")

                If IsNothing(AppToken) Then
                    AppToken = ""
                End If
                ' Unlike the listing operations, this early return leaves data untouched and uses
                ' the capitalised message "Authentication Failed".
                If AppToken.Trim.Length <= 0 Then
                    feedbackResponse.errorinfo.code = 101
                    feedbackResponse.errorinfo.message = "Authentication Failed"
                    feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                    feedbackResponse.success = False
                    Return feedbackResponse
                End If
                If AppToken.Trim.Length > 0 Then
                    boolDResult = New PortalUserBLL().VerifyAppToken(AppToken, "AppToken")
                    If boolDResult = True Then
                        userTOkenFlag = New PortalUserBLL().VerifyAppToken(UserToken, "UserToken")
                        If userTOkenFlag = True Then
                            dtHShowDoctor = New PortalUserBLL().VerifyUserId(UserId, UserToken)
                            If dtHShowDoctor.Rows.Count > 0 Then
                                ' memberId, consultationId and a non-empty feedback list each add
                                ' one. All three are needed, so qParams must equal 3.
                                If feedback.memberId Is Nothing Then
                                Else
                                    If feedback.memberId.Trim.Length = 0 Then
                                    Else
                                        qParams = qParams + 1
                                    End If
                                End If
                                If feedback.consultationId Is Nothing Then
                                Else
                                    If feedback.consultationId.Trim.Length = 0 Then
                                    Else
                                        qParams = qParams + 1
                                    End If
                                End If
                                If feedback.feedback Is Nothing Then
                                Else
                                    If feedback.feedback.Count > 0 Then
                                        qParams = qParams + 1
                                    Else

                                    End If
                                End If

                                ' Here the audit entry is written before the field check.
                                ' Authenticated requests that then fail with 102 are therefore
                                ' logged too.
                                Dim AuditLog As New MobappTransactionLog

                                'Log the Audit

                                AuditLog.APINAME = "submitFeedback"

                                AuditLog.DESCRIPTION = "/v1/patient/submit_feedback"
                                t = JsonConvert.SerializeObject(req.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", req.Headers(k))))

                                AuditLog.headerData = t
                                MobileapptransactioLog(AuditLog)
                                If qParams = 3 Then
                                    Dim patientNo As String = ""


                                    ' The patient number comes from the first row matched by
                                    ' memberId and the userId header. When nothing matches,
                                    ' patientNo stays empty and the request is rejected below with
                                    ' 102, after the settings reads and answer conversion have
                                    ' already run.
                                    Dim dtpatientId As DataTable = New PortalUserBLL().GettPatientIdByRequest(feedback.memberId, UserId)
                                    If IsNothing(dtpatientId) = False Then
                                        If dtpatientId.Rows.Count > 0 Then
                                            patientNo = dtpatientId.Rows(0)("PT_NO").ToString.Trim
                                            feeddback.PatientNo = patientNo
                                        End If
                                    End If
                                    ' The default portal user code becomes EntryUser on the
                                    ' header. With no settings row, userCode stays empty.
                                    dt_PortalSettings = (New PortalUserBLL()).GetPortalSettings("")
                                    If Not IsNothing(dt_PortalSettings) Then
                                        If dt_PortalSettings.Rows.Count > 0 Then
                                            userCode = dt_PortalSettings.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""
                                        End If
                                    End If

                                    ' MSN_FBSLNO supplies FeedBackFormSlNo for the header. If no
                                    ' row is found, formslnoStr stays empty and CLng on it throws,
                                    ' ending the call with code 500.
                                    Dim dtMobAppSetttings As DataTable = (New PortalUserBLL()).GetMobAppSettings("PatientApp")

                                    If Not IsNothing(dtMobAppSetttings) Then
                                        If dtMobAppSetttings.Rows.Count > 0 Then
                                            formslnoStr = dtMobAppSetttings.Rows(0).Item("MSN_FBSLNO").ToString
                                        End If
                                    End If
                                    ' Each answer becomes one detail line. groupId, subGroupId and
                                    ' questionId pass through their text form into Int64, so a
                                    ' non-numeric value throws and the submission ends with code
                                    ' 500 before anything is stored.
                                    For Each feed_ In feedback.feedback


                                        Dim FeedbackDto As New PFeedBackDetlDto
                                        FeedbackDto.GroupId = CType(feed_.groupId.ToString, Int64)
                                        FeedbackDto.SubGroupId = CType(feed_.subGroupId.ToString, Int64)
                                        ' A missing comment is stored as an empty remark.
                                        FeedbackDto.Remarks = If(feed_.comment, "").ToString
                                        FeedbackDto.OptionSlNo = CType(feed_.questionId.ToString, Int64)
                                        FeedbackDto.ActionReq = feed_.actionRequired.ToString
                                        ' Val reads the leading number of the rating, and the
                                        ' Int64 conversion rounds half to even. A rating of 4
                                        ' gives 4, 3.5 gives 4, 2.5 gives 2, and non-numeric text
                                        ' gives 0.
                                        FeedbackDto.AnswerValue = CType(Val(feed_.rating), Int64)
                                        ' ActionReq first holds the text of actionRequired. CBool
                                        ' accepts "True", "False" or numeric text, and the value
                                        ' is then replaced by "Y" or "N". Any other text throws
                                        ' and yields code 500.
                                        If CBool(FeedbackDto.ActionReq) Then
                                            FeedbackDto.ActionReq = "Y"
                                        Else

                                            FeedbackDto.ActionReq = "N"

                                        End If

                                        ' This sets the header's flag on every pass, with the same
                                        ' value each time.
                                        feeddback.CancelledStatus = False
                                        feedbackLst.Add(FeedbackDto)

                                    Next
                                    feeddback.FeedBackList = feedbackLst
                                    Dim doc_dt As DataTable
                                    ' Doctor details are looked up by consultation and patient. A
                                    ' missing patient number or no matching visit gives code 102,
                                    ' and nothing is inserted.
                                    doc_dt = (New PortalUserBLL).GetDoctorDetails(feedback.consultationId, patientNo)
                                    If patientNo = "" OrElse IsNothing(doc_dt) OrElse doc_dt.Rows.Count = 0 Then
                                        feedbackResponse.errorinfo.code = 102
                                        feedbackResponse.errorinfo.message = "Invalid Request"
                                        feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                        feedbackResponse.success = False
                                        feedbackResponse.message = Nothing
                                        Return feedbackResponse
                                    End If
                                    ' The first row supplies the doctor code and visit date for
                                    ' the consultation being rated.
                                    feeddback.DoctorCode = doc_dt.Rows(0).Item("Do_code").ToString
                                    ' The vsd_date text, the AdmissionDate member and a
                                    ' day/month/year pattern are handed to _genFun.ConvertToDate.
                                    _genFun.ConvertToDate(doc_dt.Rows(0).Item("vsd_date").ToString, feeddback.AdmissionDate, "dd/MM/yyyy")
                                    feeddback.EntryUser = userCode
                                    feeddback.FeedBackFormSlNo = CLng(formslnoStr)
                                    feeddback.FeedBackType = "O"
                                    ' VisitSlNo takes the consultation id exactly as the client
                                    ' sent it.
                                    feeddback.VisitSlNo = feedback.consultationId


                                    ' The header insert runs before the detail insert, and both
                                    ' use the same object carrying FeedBackList. The
                                    ' consultation's status is updated only after both inserts
                                    ' return. If any of these steps throws, the catch answers 500
                                    ' and the remaining steps are skipped.
                                    _feebackBll.InsertFeedBack(feeddback)
                                    _feebackBll.InsertFeedBackDetails(feeddback)

                                    _portalUserBll.UpdateFeedBackStatus(feedback.consultationId)
                                    feedbackResponse.errorinfo = Nothing
                                    feedbackResponse.message = "FeedBack submitted successfully"
                                    feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                    feedbackResponse.success = True
                                    Return feedbackResponse
                                Else
                                    ' Missing fields give 102; the audit entry for this request
                                    ' was already written above.
                                    feedbackResponse.errorinfo.code = 102
                                    feedbackResponse.errorinfo.message = "Invalid Request"
                                    feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                    feedbackResponse.success = False
                                    feedbackResponse.message = Nothing
                                End If
                            Else
                                feedbackResponse.errorinfo.code = 101
                                feedbackResponse.errorinfo.message = "Authentication Failed"
                                feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                                feedbackResponse.success = False
                                feedbackResponse.message = Nothing
                            End If
                        Else
                            feedbackResponse.errorinfo.code = 101
                            feedbackResponse.errorinfo.message = "Authentication Failed"
                            feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                            feedbackResponse.success = False
                            feedbackResponse.message = Nothing
                        End If
                    Else
                        feedbackResponse.errorinfo.code = 101
                        feedbackResponse.errorinfo.message = "Authentication Failed"
                        feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                        feedbackResponse.success = False
                        feedbackResponse.message = Nothing
                    End If
                Else
                    feedbackResponse.errorinfo.code = 101
                    feedbackResponse.errorinfo.message = "Authentication Failed"
                    feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                    feedbackResponse.success = False
                    feedbackResponse.message = Nothing
                End If

                Return feedbackResponse
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' Where errorinfo was cleared, the errorinfo a new submitFeedbackDetails starts
                ' with is taken before code 500 is written. message is cleared so that only
                ' errorinfo describes the failure.
                If feedbackResponse.errorinfo Is Nothing Then feedbackResponse.errorinfo = New submitFeedbackDetails().errorinfo
                feedbackResponse.errorinfo.code = 500
                feedbackResponse.errorinfo.message = "Internal Server Error"
                feedbackResponse.apiVersion = AssemblyInfo.GetVersionNumber
                feedbackResponse.success = False
                feedbackResponse.message = Nothing
                Return feedbackResponse
            End Try
        End Function

#End Region

    End Class
End Namespace

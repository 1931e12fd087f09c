Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Linq
Imports System.IO
Imports System.Collections.Specialized
Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Security.Cryptography
Imports System.Web
Imports Newtonsoft.Json
Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI


#Region "GetGeneralFeedback"
        ''' <summary>
        ''' Checks three request headers before anything else: app-token, then userToken, then the
        ''' userId and userToken pair. Only after that does it read the feedback form named in the
        ''' request and reshape its flat rows into a group, subgroup and question tree. Each
        ''' authentication failure returns code 101. Each request-field failure returns code 102. A
        ''' successful read is also written to the mobile transaction log before the response is
        ''' returned.
        ''' </summary>
        Function GetGeneralFeedback(generalFBRequest As GeneralFeedbackRequest) As GeneralFeedBackResponse Implements IPatientAPI.GetGeneralFeedback
            Dim GenFBResponse As GeneralFeedBackResponse = New GeneralFeedBackResponse
            ' A Boolean initialised with Nothing starts as False, so the flag stays False unless
            ' VerifyAppToken sets it.
            Dim isAppTokenVerified As Boolean = Nothing
            Dim _genFun As GenFunction
            _genFun = New GenFunction
            Dim generalFB As GeneralFeedBack = New GeneralFeedBack
            Try
                ' The request property is kept so its full header collection can be copied into
                ' the transaction log after a successful read.
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                ' A header that is absent yields Nothing here, not an empty string; only the app
                ' token is normalised below.
                Dim AppTokenValue As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim userId As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")
                Dim userToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")

                ' Turning a missing app-token into "" lets Trim run without a null error, so a
                ' missing, empty or whitespace-only token all reach the final Else and return 101.
                If IsNothing(AppTokenValue) Then
                    AppTokenValue = ""
                End If
                If AppTokenValue.Trim().Length > 0 Then
                    ' validate the app
                    isAppTokenVerified = New Domain.PortalUserBLL().VerifyAppToken(AppTokenValue, "AppToken")

                    ' Only a verified app token moves on to the user token check; otherwise the
                    ' Else below returns 101.
                    If isAppTokenVerified Then
                        'validate the User Id/ UserToken
                        Dim isValidUserId As Boolean = New Domain.PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        ' The user token goes through the same VerifyAppToken call as the app
                        ' token, with "UserToken" as the second argument.
                        If (isValidUserId) Then
                            '************************************End Validate API metods

                            Dim userVerifcationDtl As DataTable = Nothing
                            ' VerifyUserId is given both the userId and userToken headers; an
                            ' empty result table is handled as an authentication failure.
                            userVerifcationDtl = New Domain.PortalUserBLL().VerifyUserId(userId, userToken)
                            ' Returning here stops the method before any feedback data is read for
                            ' an unmatched user.
                            If userVerifcationDtl.Rows.Count = 0 Then
                                GenFBResponse.errorinfo.code = 101
                                GenFBResponse.errorinfo.message = "authentication failed"
                                GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                GenFBResponse.success = False
                                GenFBResponse.data = Nothing
                                Return GenFBResponse
                            End If
                            ' In VB, comparing a Nothing string with "" gives True, so a missing
                            ' HoCode is rejected here as well as an empty one; a value of spaces
                            ' passes.
                            If (generalFBRequest.HoCode = "") Then
                                GenFBResponse.errorinfo.code = 102
                                GenFBResponse.errorinfo.message = "Invalid Ho_Code"
                                GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                GenFBResponse.success = False
                                GenFBResponse.data = Nothing
                                Return GenFBResponse
                            End If
                            ' The same Nothing-equals-"" rule holds here, which also guards the
                            ' ToUpper call below from a Nothing name.
                            If (generalFBRequest.feedBackName = "") Then
                                GenFBResponse.errorinfo.code = 102
                                GenFBResponse.errorinfo.message = "Invalid FeedBack Name"
                                GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                GenFBResponse.success = False
                                GenFBResponse.data = Nothing
                                Return GenFBResponse
                            End If
                            ' These hold the last group, subgroup and question codes already
                            ' emitted, so repeated consecutive codes are skipped instead of
                            ' producing duplicate nodes.
                            Dim Tempgroupid As String = ""
                            Dim Tempsubgroupid As String = ""
                            Dim Tempquestionid As String = ""
                            ' The form name is uppercased before lookup, so "patient" and
                            ' "PATIENT" request the same form.
                            Dim dstGenFC As DataTable = New Domain.PortalUserBLL().GetGeneralFeedBack(generalFBRequest.feedBackName.ToUpper())
                            If Not IsNothing(dstGenFC) Then
                                ' A table with rows gives success; a table with no rows goes to
                                ' the Else that returns 102, and a Nothing table goes to the outer
                                ' Else.
                                If dstGenFC.Rows.Count > 0 Then
                                    GenFBResponse.success = True
                                    GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    GenFBResponse.message = ""
                                    ' Example: rows (G1,S1,Q1), (G1,S1,Q2), (G1,S2,Q3),
                                    ' (G2,S3,Q4). Row 0 builds G1 with S1[Q1,Q2] and S2[Q3]. Rows
                                    ' 1 and 2 are skipped because their group code equals
                                    ' Tempgroupid. Row 3 builds G2 with S3[Q4]. A group therefore
                                    ' appears once only if its rows are contiguous in the table.
                                    For i As Integer = 0 To dstGenFC.Rows.Count - 1
                                        ' A new group node is built only when the group code
                                        ' changes from the previous row's code.
                                        If Tempgroupid <> dstGenFC.Rows(i)("GR_CODE").ToString Then

                                            Dim resultData As New ResultsData
                                            Dim generalfbresults As New generalResultsData
                                            generalfbresults.groupId = dstGenFC.Rows(i)("GR_CODE").ToString
                                            generalfbresults.title = dstGenFC.Rows(i)("GRC_DESC").ToString
                                            ' The form serial number for the group is taken from
                                            ' the first row where the group code changes.
                                            generalfbresults.fbslno = dstGenFC.Rows(i)("fb_slno").ToString
                                            Tempgroupid = generalfbresults.groupId

                                            ' Every row of the current group is scanned, so all
                                            ' its subgroups are gathered at the moment the group
                                            ' is first met.
                                            For Each commonResr As DataRow In dstGenFC.Select("[GR_CODE]='" & Tempgroupid & "'")
                                                ' Tempsubgroupid is not reset per group, so only a
                                                ' subgroup code equal to the one just emitted is
                                                ' skipped.
                                                If Tempsubgroupid <> commonResr("SG_CODE").ToString Then
                                                    Dim subGroupData As New SubGroupIdData
                                                    subGroupData.subGroupId = commonResr("SG_CODE").ToString
                                                    subGroupData.title = commonResr("SGC_DESC").ToString
                                                    Tempsubgroupid = subGroupData.subGroupId

                                                    ' The filter is on SG_CODE alone, so the questions
                                                    ' collected are every row in the table that carries
                                                    ' this subgroup code.
                                                    For Each commonResr1 As DataRow In dstGenFC.Select("[SG_CODE]='" & Tempsubgroupid & "'")
                                                        ' As with subgroups, only a question code equal to
                                                        ' the previous one is skipped; Tempquestionid
                                                        ' carries over between subgroups.
                                                        If Tempquestionid <> commonResr1("pfop_slno").ToString Then
                                                            Dim questionrec As New QuestionData
                                                            questionrec.questionId = commonResr1("pfop_slno").ToString
                                                            questionrec.title = commonResr1("PFC_OPTION").ToString
                                                            Tempquestionid = questionrec.questionId
                                                            subGroupData.question.Add(questionrec)
                                                        End If
                                                    Next
                                                    ' The subgroup is attached after its questions are
                                                    ' filled, so each subgroup reaches the group already
                                                    ' complete.
                                                    generalfbresults.subGroup.Add(subGroupData)
                                                End If
                                            Next
                                            generalFB.results.Add(generalfbresults)
                                        End If
                                        ' The same results list is reassigned on every pass, so
                                        ' after the loop the response holds every group built.
                                        GenFBResponse.data.results = generalFB.results
                                    Next
                                    ' On success errorinfo is cleared, so the response carries no
                                    ' error block.
                                    GenFBResponse.errorinfo = Nothing

                                    ' The log entry is written only after a successful read; the
                                    ' error paths above return without logging.
                                    Dim lognew As New MobappTransactionLog

                                    lognew.APINAME = "GetGeneralFeedback"
                                    ' This value is replaced inside MobileapptransactioLog by the
                                    ' userId header read back from headerData, which is the same
                                    ' header.
                                    lognew.PUNSLONO = userId
                                    lognew.DESCRIPTION = "/v1/patient/GetGeneralFeedback"
                                    Dim myNameValueCollection As NameValueCollection = request.Headers 'Here we convert the Namevaluecollection to Dictionary.
                                    ' All headers except app-token and userToken go into the log.
                                    ' The key match ignores case, so "App-Token" and "usertoken"
                                    ' are left out too. Keys come from AllKeys and are distinct,
                                    ' so ToDictionary gets no duplicates.
                                    Dim dict As Dictionary(Of String, String) = myNameValueCollection.AllKeys.Where(Function(k) String.Compare(k, "app-token", True) <> 0 AndAlso String.Compare(k, "userToken", True) <> 0).ToDictionary(Function(k) k, Function(k) request.Headers(k))
                                    Dim serialized As String = JsonConvert.SerializeObject(dict)
                                    lognew.headerData = serialized
                                    ' An exception raised while logging reaches the Catch below,
                                    ' so a tree already built is replaced by a 500 response.
                                    MobileapptransactioLog(lognew)

                                    Return GenFBResponse
                                Else

                                    ' This empty-result case sets the top-level message and leaves
                                    ' errorinfo.message as it was when the response was created.
                                    GenFBResponse.errorinfo.code = 102
                                    GenFBResponse.message = "internal server error"
                                    GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    GenFBResponse.success = False
                                    GenFBResponse.data.results = Nothing
                                    Return GenFBResponse
                                End If
                            Else
                                ' When the lookup returns Nothing, the response goes back without
                                ' any fields set here.
                                Return GenFBResponse
                            End If
                        Else

                            ' Reached when the user token fails verification.
                            GenFBResponse.errorinfo.code = 101
                            GenFBResponse.errorinfo.message = "authentication failed"
                            GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            GenFBResponse.success = False
                            GenFBResponse.data = Nothing
                            Return GenFBResponse
                        End If
                    Else
                        ' Reached when the app token is not empty but fails verification.
                        GenFBResponse.errorinfo.code = 101
                        GenFBResponse.errorinfo.message = "authentication failed"
                        GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        GenFBResponse.success = False
                        GenFBResponse.data = Nothing
                        Return GenFBResponse
                    End If
                Else
                    'App is not registered / AppToken Expired with our system
                    GenFBResponse.errorinfo.code = 101
                    GenFBResponse.errorinfo.message = "authentication failed"
                    GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    GenFBResponse.success = False
                    GenFBResponse.data = Nothing
                    Return GenFBResponse
                End If
            Catch ex As Exception
                ' The log line records the method name, the exception message, the raw request URL
                ' and the exception source.
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source(), Nothing, "", "")
                ' errorinfo may already be Nothing if the failure came after it was cleared on
                ' success, for example in logging. A fresh one is taken from a new response
                ' instance so the 500 code can be set.
                If GenFBResponse.errorinfo Is Nothing Then GenFBResponse.errorinfo = New GeneralFeedBackResponse().errorinfo
                GenFBResponse.errorinfo.code = 500
                GenFBResponse.errorinfo.message = "Internal server error"
                GenFBResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                GenFBResponse.success = False
                GenFBResponse.data = Nothing
                Return GenFBResponse
            End Try
        End Function
#End Region

#Region "submitGeneralFeedback"
        ''' <summary>
        ''' Uses the same three-header authentication as GetGeneralFeedback. It then requires four
        ''' request fields, resolves the patient number for the member, and turns each answer into a
        ''' detail record. The feedback is stored through two BLL inserts and then logged.
        ''' Validation failures return 102, authentication failures 101, and any exception 500.
        ''' </summary>
        Function submitGeneralFeedback(submitgeneralfeedbackRequest As submitGeneralFeedbackRequest) As submitFeedbackDetails Implements IPatientAPI.submitGeneralFeedback
            Dim submitgeneralfeedbackresponse As submitFeedbackDetails = New submitFeedbackDetails
            Dim pFeedBack As PFeedBackDto = New PFeedBackDto
            Dim isAppTokenVerified As Boolean = Nothing
            ' An Integer initialised with Nothing is 0. Each of the four required fields that is
            ' present adds one.
            Dim cnt As Integer = Nothing  'For request parameters count
            Dim pUserBll As Domain.PortalUserBLL = New Domain.PortalUserBLL
            Dim lstPFDtl As List(Of PFeedBackDetlDto) = New List(Of PFeedBackDetlDto)
            Dim hocode As String = ""
            Dim pUser As String = ""
            Dim pUserMangBll As Domain.PortalUserBLL = New Domain.PortalUserBLL
            Dim PFBBBL As Domain.PatientFeedBackBLL = New Domain.PatientFeedBackBLL
            Try
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim AppTokenValue As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim userToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                ' Header names are matched without regard to case, so "UserId" reads the same
                ' header that GetGeneralFeedback reads as "userId".
                Dim userId = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
                ' As in GetGeneralFeedback, a missing app-token is treated as empty and ends in
                ' the outer Else with 101.
                If IsNothing(AppTokenValue) Then
                    AppTokenValue = ""
                End If

                If AppTokenValue.Trim().Length > 0 Then
                    ' validate the app
                    isAppTokenVerified = New Domain.PortalUserBLL().VerifyAppToken(AppTokenValue, "AppToken")

                    If isAppTokenVerified Then
                        Dim Ventoken As Boolean = New Domain.PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                        If (Ventoken) Then

                            Dim userVerifcationDtl As DataTable = Nothing
                            userVerifcationDtl = New Domain.PortalUserBLL().VerifyUserId(userId, userToken)

                            ' When no user row matches, control falls to the Else below, which
                            ' sets 101 and reaches the shared Return after the If blocks.
                            If (userVerifcationDtl.Rows.Count > 0) Then
                                ' Each of the first three fields counts only when it is
                                ' non-Nothing and non-blank after Trim; a memberId of "  " is not
                                ' counted.
                                If submitgeneralfeedbackRequest.memberId IsNot Nothing Then
                                    If submitgeneralfeedbackRequest.memberId.Trim.Length <> 0 Then
                                        cnt = cnt + 1
                                    End If
                                End If
                                If submitgeneralfeedbackRequest.fbSlno IsNot Nothing Then
                                    If submitgeneralfeedbackRequest.fbSlno.Trim.Length <> 0 Then
                                        cnt = cnt + 1
                                    End If
                                End If
                                If submitgeneralfeedbackRequest.HoCode IsNot Nothing Then
                                    If submitgeneralfeedbackRequest.HoCode.Trim.Length <> 0 Then
                                        cnt = cnt + 1
                                    End If
                                End If

                                ' The feedback list counts only when it has at least one entry.
                                If submitgeneralfeedbackRequest.feedback IsNot Nothing Then
                                    If submitgeneralfeedbackRequest.feedback.Count > 0 Then
                                        cnt = cnt + 1
                                    End If
                                End If
                                ' Example: memberId, fbSlno and HoCode filled but an empty
                                ' feedback list gives cnt = 3, which fails this test and returns
                                ' 102 "Invalid Request".
                                If cnt = 4 Then
                                    Dim patidNo As String = ""

                                    ' The patient number is looked up from memberId together with
                                    ' the userId header; the first row's PT_NO is used, trimmed.
                                    Dim datatable As DataTable = New Domain.PortalUserBLL().GettPatientIdByRequest(submitgeneralfeedbackRequest.memberId, userId)
                                    If Not IsNothing(datatable) Then
                                        If datatable.Rows.Count > 0 Then
                                            patidNo = datatable.Rows(0)("PT_NO").ToString.Trim
                                            pFeedBack.PatientNo = patidNo
                                        End If
                                    End If
                                    ' A Nothing or empty lookup stops the submission with 102
                                    ' before any detail is built or stored.
                                    If IsNothing(datatable) OrElse datatable.Rows.Count = 0 Then
                                        submitgeneralfeedbackresponse.errorinfo.code = 102
                                        submitgeneralfeedbackresponse.errorinfo.message = "Invalid Request"
                                        submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        submitgeneralfeedbackresponse.success = False
                                        submitgeneralfeedbackresponse.message = Nothing
                                        Return submitgeneralfeedbackresponse
                                    End If

                                    ' Each answer in the request becomes one detail record; the
                                    ' order of the list is the order of the request.
                                    For Each submitfeedbackrequestlist As submitFeedbackRequestlist In submitgeneralfeedbackRequest.feedback
                                        Dim pFBDetDTO As New PFeedBackDetlDto

                                        pFBDetDTO.GroupId = submitfeedbackrequestlist.groupId.ToString
                                        pFBDetDTO.SubGroupId = submitfeedbackrequestlist.subGroupId.ToString
                                        ' If() with two arguments replaces a Nothing comment with
                                        ' "", so Remarks is never Nothing.
                                        pFBDetDTO.Remarks = If(submitfeedbackrequestlist.comment, "").ToString
                                        pFBDetDTO.OptionSlNo = submitfeedbackrequestlist.questionId.ToString
                                        ' The value is first stored as text, and the If below
                                        ' converts that text back to Boolean. Text such as "True"
                                        ' or "False" works. Text that cannot convert raises an
                                        ' exception, which the Catch returns as 500.
                                        pFBDetDTO.ActionReq = submitfeedbackrequestlist.actionRequired.ToString
                                        ' Val reads the leading number in the rating's text and
                                        ' gives 0 when there is none, so "4" gives 4 and "x" gives
                                        ' 0.
                                        pFBDetDTO.AnswerValue = Val(submitfeedbackrequestlist.rating)
                                        If pFBDetDTO.ActionReq Then
                                            pFBDetDTO.ActionReq = "Y"
                                        Else
                                            pFBDetDTO.ActionReq = "N"
                                        End If
                                        ' This flag belongs to the parent feedback, so setting it
                                        ' on each pass leaves the same False value.
                                        pFeedBack.CancelledStatus = False
                                        lstPFDtl.Add(pFBDetDTO)
                                    Next
                                    pFeedBack.FeedBackList = lstPFDtl
                                    pFeedBack.FeedBackType = ""
                                    pFeedBack.HoCode = submitgeneralfeedbackRequest.HoCode
                                    ' CLng converts the serial text to a Long; text that is not
                                    ' numeric throws and ends in the 500 response.
                                    pFeedBack.FeedBackFormSlNo = CLng(submitgeneralfeedbackRequest.fbSlno)
                                    ' Both inserts receive the same pFeedBack object, in this
                                    ' order. If the second one throws, the first has already run
                                    ' and the caller still gets 500.
                                    pUserBll.InsertGeneralFeedBack(pFeedBack)

                                    PFBBBL.InsertFeedBackDetails(pFeedBack)

                                    submitgeneralfeedbackresponse.errorinfo = Nothing
                                    submitgeneralfeedbackresponse.message = "FeedBack submitted successfully"
                                    submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    submitgeneralfeedbackresponse.success = True
                                    Dim lognew As New MobappTransactionLog

                                    lognew.APINAME = "submitGeneralFeedback"
                                    lognew.PUNSLONO = userId
                                    ' Setting ptNo here means MobileapptransactioLog skips its own
                                    ' patient lookup for this call.
                                    lognew.ptNo = patidNo
                                    lognew.DESCRIPTION = "/v1/patient/submitGeneralFeedback"
                                    Dim myNameValueCollection As NameValueCollection = request.Headers 'Here we convert the Namevaluecollection to Dictionary.
                                    ' Header filtering matches GetGeneralFeedback: app-token and
                                    ' userToken are left out, ignoring case.
                                    Dim dict As Dictionary(Of String, String) = myNameValueCollection.AllKeys.Where(Function(k) String.Compare(k, "app-token", True) <> 0 AndAlso String.Compare(k, "userToken", True) <> 0).ToDictionary(Function(k) k, Function(k) request.Headers(k))
                                    Dim serialized As String = JsonConvert.SerializeObject(dict)
                                    lognew.headerData = serialized
                                    MobileapptransactioLog(lognew)

                                    Return submitgeneralfeedbackresponse
                                Else

                                    ' Reached when fewer than four required fields were counted.
                                    submitgeneralfeedbackresponse.errorinfo.code = 102
                                    submitgeneralfeedbackresponse.errorinfo.message = "Invalid Request"
                                    submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    submitgeneralfeedbackresponse.success = False
                                    submitgeneralfeedbackresponse.message = Nothing
                                    Return submitgeneralfeedbackresponse
                                End If
                            Else
                                ' This branch and the two below set the failure fields without
                                ' returning; the single Return after the If blocks sends them
                                ' back.
                                submitgeneralfeedbackresponse.errorinfo.code = 101
                                submitgeneralfeedbackresponse.errorinfo.message = "Authentication Failed"
                                submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                submitgeneralfeedbackresponse.success = False
                                submitgeneralfeedbackresponse.message = Nothing
                            End If

                            '************************************End Validate API metods
                        Else
                            submitgeneralfeedbackresponse.errorinfo.code = 101
                            submitgeneralfeedbackresponse.errorinfo.message = "Authentication Failed"
                            submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            submitgeneralfeedbackresponse.success = False
                            submitgeneralfeedbackresponse.message = Nothing
                        End If
                    Else
                        submitgeneralfeedbackresponse.errorinfo.code = 101
                        submitgeneralfeedbackresponse.errorinfo.message = "Authentication Failed"
                        submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        submitgeneralfeedbackresponse.success = False
                        submitgeneralfeedbackresponse.message = Nothing
                    End If
                Else
                    submitgeneralfeedbackresponse.errorinfo.code = 101
                    submitgeneralfeedbackresponse.errorinfo.message = "Authentication Failed"
                    submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    submitgeneralfeedbackresponse.success = False
                End If
                ' Every authentication-failure branch ends here; the success and validation paths
                ' returned earlier.
                Return submitgeneralfeedbackresponse
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source(), Nothing, "", "")
                ' errorinfo is Nothing when the failure came after it was cleared on success, so
                ' it is recreated before the 500 code is written.
                If submitgeneralfeedbackresponse.errorinfo Is Nothing Then submitgeneralfeedbackresponse.errorinfo = New submitFeedbackDetails().errorinfo
                submitgeneralfeedbackresponse.errorinfo.code = 500
                submitgeneralfeedbackresponse.errorinfo.message = "Internal Server Error"
                submitgeneralfeedbackresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                submitgeneralfeedbackresponse.success = False
                submitgeneralfeedbackresponse.message = Nothing
                Return submitgeneralfeedbackresponse
            End Try

        End Function

#End Region

#Region "Mobile transaction log"
        ''' <summary>
        ''' Builds a transaction record from the JSON header snapshot the caller left in headerData.
        ''' It fills module, app, user, client, version, device and member fields. It looks up the
        ''' patient number when none was given, then passes the record to InsertTransactionLog. Both
        ''' callers here ignore the returned string.
        ''' </summary>
        Public Function MobileapptransactioLog(_mobtrans As MobappTransactionLog) As String
            Dim _GenFun As New GenFunction
            Dim _count As Integer = 0
            ' headerData has to be a JSON object of string values, which the callers produce by
            ' serialising the filtered header dictionary.
            Dim Dict As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(_mobtrans.headerData)
            Dim myobj As MobappTransactionLog
            ' The copy is keyed without regard to case, so "userid" or "UserId" both match
            ' "userId". Header keys are already distinct ignoring case, so the copy raises no
            ' duplicate-key error.
            Dim ignoreCaseDict As Dictionary(Of String, String) = New Dictionary(Of String, String)(Dict, StringComparer.OrdinalIgnoreCase)
            _mobtrans.MODULENAME = "EA"
            _mobtrans.AppID = "PatientApp"
            ' Each field takes its header value, or "" when the header is absent, replacing
            ' anything the caller set, including PUNSLONO.
            _mobtrans.PUNSLONO = If(ignoreCaseDict.ContainsKey("userId"), ignoreCaseDict.Item("userId"), "")
            _mobtrans.CLIENTOS = If(ignoreCaseDict.ContainsKey("clientType"), ignoreCaseDict.Item("clientType"), "")
            _mobtrans.AppVersion = If(ignoreCaseDict.ContainsKey("appVersionName"), ignoreCaseDict.Item("appVersionName"), "")
            _mobtrans.DeviceName = If(ignoreCaseDict.ContainsKey("deviceName"), ignoreCaseDict.Item("deviceName"), "")
            _mobtrans.memberId = If(ignoreCaseDict.ContainsKey("memberId"), ignoreCaseDict.Item("memberId"), "")
            ' VB's "=" treats Nothing as "", so the lookup also runs when the caller never set
            ' ptNo, as in GetGeneralFeedback.
            If _mobtrans.ptNo = "" Then
                ' The patient is looked up by the user and member values just read from the
                ' headers; with no row, ptNo stays as it was.
                Dim _dtblPatId As DataTable = New PortalUserBLL().GetpatientID(_mobtrans.PUNSLONO, _mobtrans.memberId)
                If _dtblPatId.Rows.Count > 0 Then
                    _mobtrans.ptNo = _dtblPatId.Rows(0)("PT_NO").ToString
                End If
            End If
            ' IIf evaluates both branches and keeps SUBMODULE unless it compares equal to "".
            ' Because Nothing also compares equal to "", a Nothing value becomes "".
            _mobtrans.SUBMODULE = IIf(_mobtrans.SUBMODULE = "", "", _mobtrans.SUBMODULE)
            ' Any exception from the insert goes back to the calling service method, whose Catch
            ' turns the response into a 500.
            myobj = New Domain.PortalUserBLL().InsertTransactionLog(_mobtrans)
        End Function
#End Region


    End Class


End Namespace

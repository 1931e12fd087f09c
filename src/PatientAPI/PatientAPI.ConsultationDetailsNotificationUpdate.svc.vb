Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports paytm
Imports com.awl.MerchantToolKit

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' Returns one consultation's details for a member of the calling user. Checks run in a
        ''' fixed order: app token, then user token, then user id against that user token. Any
        ''' failure gives code 101, missing data gives 102, and any exception gives 500.
        ''' </summary>
        Public Function consultationDetails(consreq As consultationRequestNew) As consultation Implements IPatientAPI.consultationDetails
            ' The response starts with an errorinfo object that each failure path below writes
            ' into directly, without creating one, and only the success path replaces errorinfo
            ' with Nothing. The same object is returned from every branch, so anything a branch
            ' leaves unset keeps the value it had when constructed.
            Dim resultResponse As New consultation
            Dim ConsultList As DataTable = Nothing
            Dim isconsulted As Boolean = False
            Dim aptdto As New AppointmentDto
            Dim doctordt As New DataTable
            Dim publl As New PortalUserBLL
            Dim settingbl As New SettingsBLL
            Dim genfunc As New GenFunction
            Dim hbl As New HospitalDto
            Dim appblo As New AppointmentBLL
            Dim consultationListobj As New consultationList
            Dim prescriptionbl As New PrescriptionBLL
            Dim prescriptionpdfbuilder As String
            Dim treatmentpdfbuilder As String
            ' The value "PatientApp" is passed to GetImagePath. It picks which image folder
            ' setting is used for doctor pictures.
            Dim source As String = "PatientApp"
            ' Both link strings start empty. Each consultation row rebuilds them from scratch with
            ' "=", not "&=", so no part of an earlier row's link carries into the next one.
            treatmentpdfbuilder = ""
            prescriptionpdfbuilder = ""
            Try
                ' This is the same HTTP request property that the header reads below fetch by the
                ' "httpRequest" key. It is kept here so the transaction log can serialize the
                ' request headers once processing is done.
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)
                ' Header lookups on WebHeaderCollection ignore case, so "UserId" here and "userId"
                ' in UpdateNotificationsForApi read the same header.
                Dim _APPToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                ' The user id is taken from a header, not from the request body. It is used for
                ' the patient and review lookups only after VerifyUserId has returned rows for it
                ' together with the user token.
                Dim _UserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
                Dim _UserToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                ' Only app-token is defaulted to empty. The userToken and UserId values go on to
                ' the checks as read, possibly Nothing.
                If IsNothing(_APPToken) Then
                    _APPToken = ""
                End If
                ' An app-token that is missing or only whitespace returns 101 at once, before any
                ' database call. This early return leaves data as constructed, while the later 101
                ' branches set data to Nothing.
                If _APPToken.Trim.Length <= 0 Then
                    resultResponse.errorinfo.code = 101
                    resultResponse.errorinfo.message = "Authentication Failed"
                    resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    resultResponse.success = False
                    Return resultResponse
                End If
                If _APPToken.Trim.Length > 0 Then
                    ' The app token is checked first. Only when that gives True is the user token
                    ' checked, through the same VerifyAppToken call with the "UserToken" kind.
                    ' Each stage that fails gives an identical 101 response, so the client cannot
                    ' tell which stage rejected it.
                    Dim verifytoken = (New PortalUserBLL).VerifyAppToken(_APPToken, "AppToken")
                    If verifytoken = True Then
                        Dim usertokenverify As Boolean = (New PortalUserBLL).VerifyAppToken(_UserToken, "UserToken")
                        If usertokenverify = True Then
                            ' The user id must belong to the user token, not just exist. Zero rows
                            ' means code 101.
                            Dim verifyuserid As DataTable = (New PortalUserBLL).VerifyUserId(_UserId, _UserToken)
                            ' The rows returned for the user id are not read. Only whether any
                            ' exist decides between going on and code 101.
                            If verifyuserid.Rows.Count > 0 Then


                                ' The image folder is looked up once per request and reused for
                                ' every consultation row's doctor picture URLs.
                                Dim imagepath = (New PortalUserBLL).GetImagePath(source)


                                ' Resolves PT_NO from the caller's user id together with memberId.
                                ' Consultations are only looked up under a patient linked to that
                                ' user.
                                Dim dt As DataTable = (New PortalUserBLL).GetpatientID(_UserId, consreq.memberId)
                                If dt.Rows.Count > 0 Then
                                    ' PT_NO is taken from row 0 only. Any further rows returned by
                                    ' GetpatientID are ignored.
                                    Dim patientid As String = dt.Rows(0)("PT_NO").ToString.Trim()
                                    If patientid <> "" Then

                                        ' Details are looked up by the resolved patient number,
                                        ' not by the raw memberId, together with the
                                        ' consultationId from the request.
                                        ConsultList = (New PortalUserBLL).consultDetails(patientid, consreq.consultationId)

                                        ' When consultDetails returns Nothing, neither the success
                                        ' branch nor the 102 branch runs. The response then
                                        ' reaches the transaction log and is returned without any
                                        ' code or data being set here.
                                        If Not IsNothing(ConsultList) Then
                                            If ConsultList.Rows.Count > 0 Then

                                                ' Every row writes the same consultationListobj
                                                ' fields, so when several rows match, the last row's
                                                ' values are returned.
                                                For Each dr As DataRow In ConsultList.Rows
                                                    ' The success flag, version and message are set
                                                    ' inside the loop, once per row. They end up with
                                                    ' the same values however many rows match.
                                                    resultResponse.success = True
                                                    resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    resultResponse.message = ""

                                                    Dim recentdoctorobjs As New RecentDoctorList

                                                    ' The consultation id comes from the request and not
                                                    ' from the row, so it matches what the client asked
                                                    ' for.
                                                    consultationListobj.consultationId = consreq.consultationId
                                                    ' Concatenating with "" turns a DBNull column into
                                                    ' an empty string before Trim, so null columns come
                                                    ' out as "".
                                                    consultationListobj.visitDate = (dr("vsd_date") & "").Trim
                                                    ' Feedback status is looked up again for each row
                                                    ' with the same patient and consultation id, so
                                                    ' every row gets the same value.
                                                    consultationListobj.feedbackPending = GetFeedbackStatus(patientid, consreq.consultationId)


                                                    ' The trimmed doctor code set here is also used to
                                                    ' build the picture folder and to key the review
                                                    ' lookup further down. It has to be assigned before
                                                    ' those steps run.
                                                    consultationListobj.doctorDetails.doctorCode = (dr("DO_CODE") & "").Trim
                                                    consultationListobj.doctorDetails.doctorName = (dr("DOC_NAME") & "").Trim
                                                    consultationListobj.doctorDetails.doctorShortName = (dr("DOC_ALIAS") & "").Trim
                                                    consultationListobj.doctorDetails.description = (dr("DOC_QUAL") & "").Trim

                                                    ' A null image column gives empty picture URLs
                                                    ' rather than a bare folder path.
                                                    If Not IsDBNull(dr("doc_imagepath")) Then
                                                        ' The picture URL is the doctor folder returned by
                                                        ' getdoctorpath followed by the trimmed
                                                        ' doc_imagepath file name. The thumbnail URL and the
                                                        ' full URL receive identical strings.
                                                        consultationListobj.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, consultationListobj.doctorDetails.doctorCode) + (dr("doc_imagepath") & "").Trim
                                                        consultationListobj.doctorDetails.dpUrl = getdoctorpath(imagepath, consultationListobj.doctorDetails.doctorCode) + (dr("doc_imagepath") & "").Trim
                                                    Else
                                                        consultationListobj.doctorDetails.dpThumbUrl = ""
                                                        consultationListobj.doctorDetails.dpUrl = ""
                                                    End If

                                                    ' Rating and review count are passed on as trimmed
                                                    ' strings, so a null column gives an empty string
                                                    ' rather than zero.
                                                    consultationListobj.doctorDetails.rating = (dr("don_avgreview") & "").Trim
                                                    consultationListobj.doctorDetails.reviewCount = (dr("don_reviewtotcount") & "").Trim
                                                    consultationListobj.doctorDetails.hospitalCode = (dr("MH_CODE") & "").Trim
                                                    consultationListobj.doctorDetails.hospitalName = (dr("MHC_DESC") & "").Trim
                                                    consultationListobj.doctorDetails.hospitalAddress = (dr("MHC_ADD1") & "").Trim
                                                    ' No hospital icon is looked up, and this field is
                                                    ' an empty string for every row.
                                                    consultationListobj.doctorDetails.hospitalIconUrl = ""
                                                    consultationListobj.doctorDetails.departmentCode = (dr("DP_CODE") & "").Trim
                                                    consultationListobj.doctorDetails.departmentName = (dr("SPC_DESC") & "").Trim

                                                    ' SAC_DESC gets an explicit DBNull check, though
                                                    ' concatenating with "" would already turn a null
                                                    ' into an empty string.
                                                    If Not IsDBNull(dr("SAC_DESC")) Then
                                                        consultationListobj.doctorDetails.doctorSalutation = (dr("SAC_DESC") & "").Trim
                                                    Else
                                                        consultationListobj.doctorDetails.doctorSalutation = ""
                                                    End If


                                                    ' When a table is returned, Rows(0) is read without
                                                    ' a count check. An empty table ends in the catch
                                                    ' block and code 500. Nothing leaves myReview as
                                                    ' Nothing in the response.
                                                    Dim dtxx As DataTable = (New PortalUserBLL).getmyreview(_UserId, consultationListobj.doctorDetails.doctorCode, consultationListobj.doctorDetails.hospitalCode)
                                                    If Not IsNothing(dtxx) Then
                                                        consultationListobj.myReview.rating = dtxx.Rows(0)("DON_RATE").ToString.Trim()
                                                        consultationListobj.myReview.comment = dtxx.Rows(0)("DOC_REMARKS").ToString.Trim()
                                                        ' The doctor and hospital codes in myReview are
                                                        ' copied from the consultation row, not from the
                                                        ' review table, and are trimmed the same way as in
                                                        ' doctorDetails.
                                                        consultationListobj.myReview.doctorCode = (dr("DO_CODE") & "").Trim
                                                        consultationListobj.myReview.hospitalCode = (dr("MH_CODE") & "").Trim
                                                        consultationListobj.myReview.consultationId = dr("vsc_slno").Trim
                                                    Else
                                                        consultationListobj.myReview = Nothing
                                                    End If

                                                    ' App settings come from row 0 of the "PatientApp"
                                                    ' settings and are re-read for every consultation
                                                    ' row. An empty settings table also ends in code
                                                    ' 500.
                                                    Dim mobappsettdt As DataTable = (New PortalUserBLL).GetMobAppSettings("PatientApp")

                                                    ' All four settings are read with ToString, and
                                                    ' DBNull.ToString gives an empty string. A null
                                                    ' setting column therefore falls into the
                                                    ' empty-setting branches below, which leave the
                                                    ' matching parameter out of the link.
                                                    Dim ispasspassword As String = mobappsettdt.Rows(0)("MSC_PASSPROTECTED").ToString()
                                                    Dim prescriptionenable As String = mobappsettdt.Rows(0)("MSC_PRESCRIPTIONENABLED").ToString()
                                                    Dim showvital As String = mobappsettdt.Rows(0)("MSC_SHOWVITALS").ToString()
                                                    ' The host address is put in front of the link
                                                    ' exactly as stored, with "/EMR/..." appended
                                                    ' straight after it. Any scheme, port or trailing
                                                    ' slash in the setting appears unchanged in every
                                                    ' generated link.
                                                    Dim hostip As String = mobappsettdt.Rows(0)("MSC_HOSTIPADDRESS").ToString()

                                                    ' Query values are appended without URL encoding. A
                                                    ' value containing "&", "=" or "#" would change the
                                                    ' parameters the print page receives.
                                                    treatmentpdfbuilder = hostip & "/EMR/TeatmentSummaryPrint.aspx?PT_NO=" & dr("pt_no").ToString()
                                                    treatmentpdfbuilder &= "&VisitNo=" & dr("vsc_slno").ToString()
                                                    ' DoCode here comes from the untrimmed column, while
                                                    ' doctorDetails.doctorCode is trimmed. A code padded
                                                    ' with spaces therefore goes into the link with its
                                                    ' padding.
                                                    treatmentpdfbuilder &= "&DoCode=" & dr("DO_CODE").ToString()
                                                    ' VisitDate, Tdate and Fdate all carry the same
                                                    ' VisitDate column value.
                                                    treatmentpdfbuilder &= "&VisitDate=" & dr("VisitDate").ToString()
                                                    treatmentpdfbuilder &= "&Tdate=" & dr("VisitDate").ToString()
                                                    treatmentpdfbuilder &= "&Fdate=" & dr("VisitDate").ToString()
                                                    ' OPN_KEY is passed as a plain parameter and also
                                                    ' goes into the Session hash below, so the print
                                                    ' page receives both the raw key and the hash
                                                    ' computed from it.
                                                    treatmentpdfbuilder &= "&opn_key=" & dr("OPN_KEY").ToString()
                                                    ' Page=APIResultPreview, PrintPDF=Y and From=API are
                                                    ' fixed values that appear in every treatment link,
                                                    ' whatever the settings say.
                                                    treatmentpdfbuilder &= "&Page=APIResultPreview"
                                                    treatmentpdfbuilder &= "&HoCode=" & dr("mh_code").ToString()
                                                    ' IsPasswordProtect passes the MSC_PASSPROTECTED
                                                    ' setting through unchanged.
                                                    treatmentpdfbuilder &= "&PrintPDF=Y&IsPasswordProtect=" & ispasspassword

                                                    ' The setting says whether prescriptions are
                                                    ' enabled, but the link parameter says whether to
                                                    ' hide them, so Y and N are swapped. For example,
                                                    ' MSC_PRESCRIPTIONENABLED = "N" gives
                                                    ' HIDEPRESCRIPTION=Y. Any other non-empty value is
                                                    ' passed through as is. An empty setting omits the
                                                    ' parameter.
                                                    If prescriptionenable <> "" Then
                                                        If prescriptionenable = "N" Then
                                                            prescriptionenable = "Y"
                                                        ElseIf prescriptionenable = "Y" Then
                                                            prescriptionenable = "N"
                                                        End If
                                                        treatmentpdfbuilder &= "&HIDEPRESCRIPTION=" & prescriptionenable
                                                    End If
                                                    ' ShowVitals is only added when the setting is
                                                    ' non-empty.
                                                    If showvital <> "" Then
                                                        treatmentpdfbuilder &= "&ShowVitals=" & showvital
                                                    End If
                                                    ' From=API is appended after the optional
                                                    ' HIDEPRESCRIPTION and ShowVitals parameters and
                                                    ' before Session, so Session is always the last
                                                    ' parameter of the treatment link.
                                                    treatmentpdfbuilder &= "&From=API"
                                                    ' The Session value is an HMAC-SHA256 over vsc_slno
                                                    ' followed by OPN_KEY, with no separator. Changing
                                                    ' either column, their order or the key string
                                                    ' changes every generated link.
                                                    treatmentpdfbuilder &= "&Session=" & genfunc.GetHMACSHA256(dr("vsc_slno").ToString() & dr("OPN_KEY").ToString(), "ElAPISession", True)

                                                    ' Each row overwrites the link on the same
                                                    ' treatmentSummary object, so when several rows
                                                    ' match, the link for the last row is the one
                                                    ' returned.
                                                    consultationListobj.treatmentSummary.pdfBuilderLink = treatmentpdfbuilder

                                                    ' The prescription link is built the same way as the
                                                    ' treatment summary link. PT_NO and OPN_KEY identify
                                                    ' the record.
                                                    prescriptionpdfbuilder = hostip & "/EMR/PrintPreview.aspx?Page=APIPRESCRIPTIONDET"
                                                    prescriptionpdfbuilder &= "&PT_NO=" & dr("pt_no").ToString()
                                                    prescriptionpdfbuilder &= "&OpnKey=" & dr("OPN_KEY").ToString()
                                                    prescriptionpdfbuilder &= "&DoCode=" & dr("DO_CODE").ToString()
                                                    prescriptionpdfbuilder &= "&HoCode=" & dr("mh_code").ToString()
                                                    ' PrescRegLang, REG, HideUOMPrint, BrandOnlyinPrint
                                                    ' and PrintPDF are fixed values. Only
                                                    ' IsPasswordProtect comes from the app settings.
                                                    prescriptionpdfbuilder &= "&PrescRegLang=N&REG=Y&HideUOMPrint=N&BrandOnlyinPrint=Y&PrintPDF=Y&IsPasswordProtect=" & ispasspassword
                                                    ' This Session hash covers pt_no followed by
                                                    ' OPN_KEY, not vsc_slno as the treatment summary
                                                    ' link does. The two links carry different Session
                                                    ' values for the same visit.
                                                    prescriptionpdfbuilder &= "&Session=" & genfunc.GetHMACSHA256(dr("pt_no").ToString() & dr("OPN_KEY").ToString(), "ElAPISession", True)

                                                    consultationListobj.prescription.pdfBuilderLink = prescriptionpdfbuilder


                                                    consultationListobj.doctorDetails = consultationListobj.doctorDetails
                                                    consultationListobj.myReview = consultationListobj.myReview
                                                    consultationListobj.treatmentSummary = consultationListobj.treatmentSummary
                                                    consultationListobj.prescription = consultationListobj.prescription

                                                Next
                                                ' Success clears errorinfo. The failure paths fill
                                                ' in the errorinfo object that the response started
                                                ' with.
                                                resultResponse.errorinfo = Nothing
                                                ' The response data takes the objects filled in the
                                                ' loop, so doctor details, review and both links
                                                ' reflect the last row processed.
                                                resultResponse.data.doctorDetails = consultationListobj.doctorDetails
                                                resultResponse.data.myReview = consultationListobj.myReview
                                                resultResponse.data.treatmentSummary = consultationListobj.treatmentSummary
                                                resultResponse.data.prescription = consultationListobj.prescription
                                                ' consultationId echoes the request value, not the
                                                ' vsc_slno column.
                                                consultationListobj.consultationId = consreq.consultationId
                                                resultResponse.data.consultationId = consultationListobj.consultationId
                                                ' Visit date and feedback status also come from the
                                                ' last row, because the loop overwrote them on each
                                                ' pass.
                                                resultResponse.data.visitDate = consultationListobj.visitDate
                                                resultResponse.data.feedbackPending = consultationListobj.feedbackPending
                                            Else
                                                ' A linked patient with zero consultation rows gives
                                                ' 102 "No Data Found", with data set to Nothing.
                                                resultResponse.errorinfo.code = 102
                                                resultResponse.errorinfo.message = "No Data Found"
                                                resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                                resultResponse.success = False
                                                resultResponse.data = Nothing
                                            End If
                                        End If
                                    Else
                                        ' A PT_NO that trims to empty gives 102. When no patient
                                        ' row exists at all, the success response below is
                                        ' returned instead.
                                        resultResponse.errorinfo.code = 102
                                        resultResponse.errorinfo.message = "No Data Found"
                                        resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        resultResponse.success = False
                                        resultResponse.data = Nothing
                                    End If
                                Else
                                    ' When no patient is linked to this user and member, the call
                                    ' still reports success, with no data and no error. A blank
                                    ' PT_NO instead gives code 102.
                                    resultResponse.success = True
                                    resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    resultResponse.message = ""
                                    resultResponse.data = Nothing
                                    resultResponse.errorinfo = Nothing
                                End If
                                ' The transaction log is written only after all three token checks
                                ' pass, so authentication failures and exceptions are not logged
                                ' here.
                                Dim appTrnsLog = New MobappTransactionLog
                                ' APINAME and DESCRIPTION tag the log entry with this operation's
                                ' name and its route.
                                appTrnsLog.APINAME = "consultationDetails"
                                appTrnsLog.DESCRIPTION = "/v1/patient/consultation_details"
                                ' Every request header except the app and user tokens is stored as a JSON
                                ' object keyed by header name.
                                Dim headerdata As String = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))
                                appTrnsLog.headerData = headerdata
                                ' The log is written before the return. If MobileapptransactioLog
                                ' throws, control goes to the catch block, and a response that was
                                ' already filled becomes code 500.
                                MobileapptransactioLog(appTrnsLog)
                                Return resultResponse
                            Else
                                ' Reached when the user id does not match the user token. Like the
                                ' two 101 branches below, it does not return here but falls
                                ' through to the final Return.
                                resultResponse.errorinfo.code = 101
                                resultResponse.errorinfo.message = "Authentication Failed"
                                resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                resultResponse.success = False
                                resultResponse.data = Nothing
                            End If
                        Else
                            resultResponse.errorinfo.code = 101
                            resultResponse.errorinfo.message = "Authentication Failed"
                            resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            resultResponse.success = False
                            resultResponse.data = Nothing
                        End If
                    Else
                        resultResponse.errorinfo.code = 101
                        resultResponse.errorinfo.message = "Authentication Failed"
                        resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        resultResponse.success = False
                        resultResponse.data = Nothing
                    End If
                End If
                ' Only the three 101 branches reach this return. The paths that get past
                ' authentication have already returned after writing the log.
                Return resultResponse
            Catch ex As Exception
                ' HttpContext.Current is only available when WCF runs in ASP.NET compatibility
                ' mode.
                genfunc.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , exception name: " & ex.Message() & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source(), Nothing, "", "")
                ' errorinfo is Nothing here when the exception came after the success path cleared
                ' it, for example from the transaction log. A new ErrorInfo is created so that
                ' code 500 can be written.
                If resultResponse.errorinfo Is Nothing Then resultResponse.errorinfo = New ErrorInfo
                resultResponse.errorinfo.code = 500
                resultResponse.errorinfo.message = "Internal Server Error"
                resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                resultResponse.success = False
                ' data is cleared so that a partly built consultation is not returned along with
                ' code 500.
                resultResponse.data = Nothing
                Return resultResponse
            End Try
        End Function

        ''' <summary>
        ''' Marks notifications as read or deleted, or records a PDF download, for a member of the
        ''' calling user. Authentication follows the same order and codes as consultationDetails.
        ''' After that, the request is validated: action first, then the id that action needs, then
        ''' memberId.
        ''' </summary>
        Public Function UpdateNotificationsForApi(ByVal notificationRequest As NotificationRequest) As NotifictionUpdate Implements IPatientAPI.UpdateNotificationsForApi
            ' As in consultationDetails, each failure path writes straight into errorinfo on this
            ' new response, and only the success path sets it to Nothing.
            Dim updatecontentresponse As New NotifictionUpdate
            Dim updatecontentdata As New NotificationData
            Dim isauth As Boolean = False
            Dim dt As DataTable
            Dim dtuser As DataTable
            Dim _authuser As Boolean = False
            Dim ptno As String = ""
            Dim uhid As String = ""
            Try
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)
                ' Headers are read from the same httpRequest property that request holds. A
                ' missing userToken or userId stays Nothing and goes on to the checks as it is.
                Dim _APPToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
                Dim _UserToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
                Dim _UserId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userId")

                If IsNothing(_APPToken) Then
                    _APPToken = ""
                End If

                ' The message here is "Authentication failed" with a lower-case f, unlike the
                ' "Authentication Failed" text in the later 101 branches.
                If _APPToken.Trim.Length <= 0 Then
                    updatecontentresponse.errorinfo.code = 101
                    updatecontentresponse.errorinfo.message = "Authentication failed"
                    updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    updatecontentresponse.success = False
                    Return updatecontentresponse

                End If

                If _APPToken.Trim.Length >= 0 Then
                    ' The three-stage check matches consultationDetails: the app token first, then
                    ' the user token, then the user id against the user token. Each stage runs
                    ' only when the one before it passed.
                    isauth = (New PortalUserBLL).VerifyAppToken(_APPToken, "AppToken")
                    If isauth = True Then
                        _authuser = (New PortalUserBLL).VerifyAppToken(_UserToken, "UserToken")
                        If _authuser = True Then
                            dtuser = (New PortalUserBLL).VerifyUserId(_UserId, _UserToken)
                            ' Zero rows means the user id does not belong to the token, and the
                            ' Else branch below returns 101.
                            If dtuser.Rows.Count > 0 Then
                                ' A missing action throws here and is reported as 500, not 102.
                                If notificationRequest.action.Trim.Length = 0 Then
                                    updatecontentresponse.errorinfo.code = 102
                                    updatecontentresponse.errorinfo.message = "Invalid Request"
                                    updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    updatecontentresponse.success = False
                                    updatecontentresponse.message = ""
                                    Return (updatecontentresponse)
                                End If
                                ' The log entry is written once authentication and the action
                                ' check pass. Requests later rejected for a missing id or memberId
                                ' are still logged.
                                Dim appTrnsLog = New MobappTransactionLog
                                appTrnsLog.APINAME = "UpdateNotificationsForApi"
                                appTrnsLog.DESCRIPTION = "/v1/patient/notification_action"
                                ' The headers are serialized the same way as in
                                ' consultationDetails: every header except app-token and
                                ' userToken, as a JSON object keyed by header name.
                                Dim headerdata As String = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))
                                appTrnsLog.headerData = headerdata
                                ' The log entry is written before the action-specific checks run,
                                ' so requests rejected below still leave an entry. An exception
                                ' thrown by the log call is reported as 500.
                                MobileapptransactioLog(appTrnsLog)
                                ' Action names are compared case-sensitively, so only "read",
                                ' "delete" and "download_pdf" are accepted. "read" and "delete"
                                ' require notificationId. "download_pdf" requires entityId. Both
                                ' fields are passed to the update whichever action applies.
                                If notificationRequest.action = "read" Or notificationRequest.action = "delete" Then
                                    ' A notificationId that is Nothing throws on Trim and is
                                    ' reported as 500, not 102.
                                    If notificationRequest.notificationId.Trim.Length = 0 Then
                                        updatecontentresponse.errorinfo.code = 102
                                        updatecontentresponse.errorinfo.message = "Invalid Request"
                                        updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        updatecontentresponse.success = False
                                        updatecontentresponse.message = ""
                                        Return (updatecontentresponse)
                                    End If
                                ElseIf notificationRequest.action = "download_pdf" Then
                                    ' For download_pdf only entityId is checked, and
                                    ' notificationId may be blank. For read and delete, entityId
                                    ' is not checked.
                                    If notificationRequest.entityId.Trim.Length = 0 Then
                                        updatecontentresponse.errorinfo.code = 102
                                        updatecontentresponse.errorinfo.message = "Invalid Request"
                                        updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                        updatecontentresponse.success = False
                                        updatecontentresponse.message = ""
                                        Return (updatecontentresponse)
                                    End If
                                Else
                                    ' An action that is none of the three accepted names gives
                                    ' 102. By this point the log entry has already been written.
                                    updatecontentresponse.errorinfo.code = 102
                                    updatecontentresponse.errorinfo.message = "Invalid Request"
                                    updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    updatecontentresponse.success = False
                                    updatecontentresponse.message = ""
                                    Return (updatecontentresponse)
                                End If

                                ' memberId is checked last. A request with a blank id and a blank
                                ' memberId reports the id failure first, and both cases give the
                                ' same 102.
                                If notificationRequest.memberId.Trim.Length = 0 Then
                                    updatecontentresponse.errorinfo.code = 102
                                    updatecontentresponse.errorinfo.message = "Invalid Request"
                                    updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                    updatecontentresponse.success = False
                                    updatecontentresponse.message = ""
                                    Return (updatecontentresponse)
                                End If
                            Else
                                ' An unmatched user id returns straight away with 101. The two
                                ' token-failure branches below instead fall through to the final
                                ' Return.
                                updatecontentresponse.errorinfo.code = 101
                                updatecontentresponse.errorinfo.message = "Authentication Failed"
                                updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                updatecontentresponse.success = False
                                updatecontentresponse.message = ""
                                Return updatecontentresponse
                            End If

                            ' When no patient matches the member and user, ptno stays "" and the
                            ' update still runs with an empty patient number.
                            dt = (New PortalUserBLL).GettPatientIdByRequest(notificationRequest.memberId, _UserId)
                            ' GettPatientIdByRequest takes memberId first and the user id second,
                            ' the reverse of the GetpatientID argument order in
                            ' consultationDetails. A Nothing result leaves ptno as "".
                            If Not IsNothing(dt) Then
                                If dt.Rows.Count > 0 Then
                                    ' Only PT_NO from row 0 is used, trimmed. Any further rows are
                                    ' ignored.
                                    ptno = dt.Rows(0)("PT_NO").ToString.Trim()
                                End If
                            End If

                            ' A False result is reported as code 107 with the message "Invalid
                            ' Request".
                            Dim ress As Boolean = (New PortalUserBLL).UpdateNotificationListForAPI(notificationRequest.action, notificationRequest.notificationId, ptno, notificationRequest.entityId)

                            ' On success errorinfo is cleared, and the response carries only the
                            ' success flag, the version and an empty message.
                            If ress = True Then
                                updatecontentresponse.success = True
                                updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                updatecontentresponse.message = ""
                                updatecontentresponse.errorinfo = Nothing
                            Else
                                ' Code 107 marks a rejected update and keeps it apart from the 102
                                ' validation failures, which share the same message text.
                                updatecontentresponse.errorinfo.code = 107
                                updatecontentresponse.errorinfo.message = "Invalid Request"
                                updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                                updatecontentresponse.success = False
                                updatecontentresponse.message = ""
                            End If
                            Return updatecontentresponse
                        Else
                            ' Reached when the user token check fails. It sets 101 and falls
                            ' through to the final Return.
                            updatecontentresponse.errorinfo.code = 101
                            updatecontentresponse.errorinfo.message = "Authentication Failed"
                            updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            updatecontentresponse.success = False
                            updatecontentresponse.message = ""
                        End If
                    Else
                        ' Reached when the app token check fails. It also falls through to the
                        ' final Return.
                        updatecontentresponse.errorinfo.code = 101
                        updatecontentresponse.errorinfo.message = "Authentication Failed"
                        updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        updatecontentresponse.success = False
                        updatecontentresponse.message = ""
                    End If
                End If

                ' Only the two token-failure branches reach this return. Every other path has
                ' returned earlier.
                Return updatecontentresponse
            Catch ex As Exception
                ' The exception is logged through _genFun rather than a local instance, and the
                ' log line has the same format as in consultationDetails.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , exception name: " & ex.Message() & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source(), Nothing, "", "")
                ' When the success path has already cleared errorinfo, the errorinfo of a newly
                ' constructed NotifictionUpdate is used so that code 500 can be written.
                If updatecontentresponse.errorinfo Is Nothing Then updatecontentresponse.errorinfo = New NotifictionUpdate().errorinfo
                updatecontentresponse.errorinfo.code = 500
                ' This message ends with a trailing space, unlike the "Internal Server Error" text
                ' in consultationDetails, so clients that compare the message text see two
                ' different strings.
                updatecontentresponse.errorinfo.message = "Internal Server Error "
                updatecontentresponse.apiVersion = AssemblyInfo.GetVersionNumber()
                updatecontentresponse.success = False
                Return updatecontentresponse
            End Try
        End Function

    End Class
End Namespace

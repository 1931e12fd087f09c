Imports System.Web
Imports System.ServiceModel
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json

Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI

        ''' <summary>
        ''' The member's prescriptions, as consultationDetails checks the caller (app-token,
        ''' userToken, UserId headers) and builds each one's link; from startDate (yyyy/MM/dd) to
        ''' three months later or today, at the hospital and with the doctor when given, listCount
        ''' a page from page pageIndex.
        ''' </summary>
        Public Function prescriptions(ByVal prescriptionreq As prescriptionRequest) As prescription Implements IPatientAPI.prescriptions
            Dim resultResponse As New prescription
            Dim genfunc As New GenFunction
            Dim source As String = "PatientApp"
            Try
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim _APPToken As String = request.Headers("app-token")
                Dim _UserId As String = request.Headers("UserId")
                Dim _UserToken As String = request.Headers("userToken")
                If IsNothing(_APPToken) Then
                    _APPToken = ""
                End If
                If _APPToken.Trim.Length <= 0 OrElse Not (New PortalUserBLL).VerifyAppToken(_APPToken, "AppToken") OrElse Not (New PortalUserBLL).VerifyAppToken(_UserToken, "UserToken") _
                    OrElse (New PortalUserBLL).VerifyUserId(_UserId, _UserToken).Rows.Count = 0 Then
                    resultResponse.errorinfo.code = 101
                    resultResponse.errorinfo.message = "Authentication Failed"
                    resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    resultResponse.success = False
                    resultResponse.data = Nothing
                    Return resultResponse
                End If
                If prescriptionreq Is Nothing OrElse (prescriptionreq.memberId & "").Trim.Length = 0 Then
                    resultResponse.errorinfo.code = 102
                    resultResponse.errorinfo.message = "Invalid Request"
                    resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    resultResponse.success = False
                    resultResponse.data = Nothing
                    Return resultResponse
                End If
                Dim imagepath = (New PortalUserBLL).GetImagePath(source)
                Dim dt As DataTable = (New PortalUserBLL).GetpatientID(_UserId, prescriptionreq.memberId)
                If dt.Rows.Count = 0 OrElse (dt.Rows(0)("PT_NO") & "").Trim = "" Then
                    resultResponse.success = True
                    resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                    resultResponse.message = ""
                    resultResponse.data = Nothing
                    resultResponse.errorinfo = Nothing
                    Return resultResponse
                End If
                Dim patientid As String = dt.Rows(0)("PT_NO").ToString.Trim()
                Dim startDate As Date
                Dim endDate As Date
                Dim sStart As String = (prescriptionreq.startDate & "").Trim
                If sStart <> "" Then
                    If Not genfunc.ConvertToDate(sStart, startDate, "yyyy/MM/dd") Then
                        resultResponse.errorinfo.code = 102
                        resultResponse.errorinfo.message = "Invalid Date"
                        resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                        resultResponse.success = False
                        resultResponse.data = Nothing
                        Return resultResponse
                    End If
                    endDate = startDate.AddMonths(3)
                    If endDate > Date.Today Then endDate = Date.Today
                    resultResponse.data.startDate = sStart
                    resultResponse.data.endDate = endDate.ToString("yyyy-MM-dd")
                Else
                    resultResponse.data.startDate = ""
                    resultResponse.data.endDate = ""
                End If
                Dim mobappsettdt As DataTable = (New PortalUserBLL).GetMobAppSettings("PatientApp")
                Dim ispasspassword As String = mobappsettdt.Rows(0)("MSC_PASSPROTECTED").ToString()
                Dim hostip As String = mobappsettdt.Rows(0)("MSC_HOSTIPADDRESS").ToString()
                Dim dtPresc As DataTable = (New PrescriptionBLL).GetPrescriptionListForApi(patientid, If(sStart = "", Date.MinValue, startDate), If(sStart = "", Date.MinValue, endDate),
                                                                                          prescriptionreq.hospitalCode & "", prescriptionreq.doctorCode & "", prescriptionreq.listCount, prescriptionreq.pageIndex)
                For Each dr As DataRow In dtPresc.Rows
                    Dim item As New prescriptionDetails
                    item.consultationId = (dr("vsc_slno") & "").Trim
                    item.prescriptionId = (dr("PR_SLNO") & "").Trim
                    item.visitDate = (dr("vsd_date") & "").Trim
                    item.timestamp = CDate(dr("PRD_DATE")).ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                    Dim prescriptionpdfbuilder As String = hostip & "/EMR/PrintPreview.aspx?Page=APIPRESCRIPTIONDET"
                    prescriptionpdfbuilder &= "&PT_NO=" & dr("pt_no").ToString()
                    prescriptionpdfbuilder &= "&OpnKey=" & dr("OPN_KEY").ToString()
                    prescriptionpdfbuilder &= "&DoCode=" & dr("DO_CODE").ToString()
                    prescriptionpdfbuilder &= "&HoCode=" & dr("mh_code").ToString()
                    prescriptionpdfbuilder &= "&PrescRegLang=N&REG=Y&HideUOMPrint=N&BrandOnlyinPrint=Y&PrintPDF=Y&IsPasswordProtect=" & ispasspassword
                    prescriptionpdfbuilder &= "&Session=" & genfunc.GetHMACSHA256(dr("pt_no").ToString() & dr("OPN_KEY").ToString(), "ElAPISession", True)
                    item.pdfBuilderLink = prescriptionpdfbuilder
                    item.doctorDetails.doctorCode = (dr("DO_CODE") & "").Trim
                    item.doctorDetails.doctorName = (dr("DOC_NAME") & "").Trim
                    item.doctorDetails.doctorShortName = (dr("DOC_ALIAS") & "").Trim
                    item.doctorDetails.description = (dr("DOC_QUAL") & "").Trim
                    item.doctorDetails.departmentCode = (dr("DP_CODE") & "").Trim
                    item.doctorDetails.departmentName = (dr("SPC_DESC") & "").Trim
                    If Not IsDBNull(dr("doc_imagepath")) Then
                        item.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, item.doctorDetails.doctorCode) + (dr("doc_imagepath") & "").Trim
                        item.doctorDetails.dpUrl = item.doctorDetails.dpThumbUrl
                    End If
                    item.doctorDetails.rating = (dr("don_avgreview") & "").Trim
                    item.doctorDetails.reviewCount = (dr("don_reviewtotcount") & "").Trim
                    item.doctorDetails.hospitalCode = (dr("MH_CODE") & "").Trim
                    item.doctorDetails.hospitalName = (dr("MHC_DESC") & "").Trim
                    item.doctorDetails.hospitalAddress = (dr("MHC_ADD1") & "").Trim
                    resultResponse.data.results.Add(item)
                Next
                resultResponse.success = True
                resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                resultResponse.message = ""
                resultResponse.errorinfo = Nothing
                Dim appTrnsLog = New MobappTransactionLog
                appTrnsLog.APINAME = "prescriptions"
                appTrnsLog.DESCRIPTION = "/v1/patient/prescriptions"
                appTrnsLog.PUNSLONO = _UserId
                appTrnsLog.ptNo = patientid
                appTrnsLog.headerData = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))
                MobileapptransactioLog(appTrnsLog)
                Return resultResponse
            Catch ex As Exception
                genfunc.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , exception name: " & ex.Message() & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                If resultResponse.errorinfo Is Nothing Then resultResponse.errorinfo = New prescription().errorinfo
                resultResponse.errorinfo.code = 500
                resultResponse.errorinfo.message = "Internal Server Error"
                resultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                resultResponse.success = False
                resultResponse.data = Nothing
                Return resultResponse
            End Try
        End Function

        ''' <summary>
        ''' The unread notifications of the caller's members (app-token, userToken and userId
        ''' headers, as GetNotificationsForApi checks them), and among them those of investigation
        ''' results.
        ''' </summary>
        Public Function NotificationCountForUnread() As NotifictionUnread Implements IPatientAPI.NotificationCountForUnread
            Dim unread As New NotifictionUnread
            Dim genfunc As New GenFunction
            Try
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim appToken As String = request.Headers("app-token")
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 OrElse Not New PortalUserBLL().VerifyAppToken(appToken, "AppToken") OrElse Not New PortalUserBLL().VerifyAppToken(userToken, "UserToken") _
                    OrElse New PortalUserBLL().VerifyUserId(userId, userToken).Rows.Count = 0 Then
                    unread.errorinfo.code = 101
                    unread.errorinfo.message = "Authentication failed"
                    unread.apiVersion = AssemblyInfo.GetVersionNumber
                    unread.success = False
                    unread.data = Nothing
                    Return unread
                End If
                Dim dt As DataTable = New PortalUserBLL().GetUnreadNotificationCount(userId)
                unread.data.unreadNotificationCount = dt.Rows(0)("UNREADCOUNT").ToString
                unread.data.unreadInvstRsltCount = dt.Rows(0)("UNREADRESULTCOUNT").ToString
                unread.success = True
                unread.apiVersion = AssemblyInfo.GetVersionNumber
                unread.message = ""
                unread.errorinfo = Nothing
                Dim appTrnsLog = New MobappTransactionLog
                appTrnsLog.APINAME = "NotificationCountForUnread"
                appTrnsLog.DESCRIPTION = "/v1/user/home"
                appTrnsLog.PUNSLONO = userId
                appTrnsLog.headerData = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))
                MobileapptransactioLog(appTrnsLog)
                Return unread
            Catch ex As Exception
                genfunc.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , exception name: " & ex.Message() & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                If unread.errorinfo Is Nothing Then unread.errorinfo = New NotifictionUnread().errorinfo
                unread.errorinfo.code = 500
                unread.errorinfo.message = "Internal Server Error"
                unread.apiVersion = AssemblyInfo.GetVersionNumber
                unread.success = False
                unread.data = Nothing
                Return unread
            End Try
        End Function

    End Class
End Namespace

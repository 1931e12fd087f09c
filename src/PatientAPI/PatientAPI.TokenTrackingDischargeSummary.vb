Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.IO
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Data.SqlTypes
Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

#Region "Appointments"
    ''' <summary>
    ''' Returns a patient's token-queue status for one booking: where consultation has reached in
    ''' that doctor's session, the patient's own token and how many tokens lie between them. It
    ''' checks the app token, the user token and the user ID in that order. It then checks the
    ''' request fields, loads the booking, looks up the last called token for the booking's doctor
    ''' and session, and writes a transaction log entry before returning.
    ''' </summary>
    Public Function GetNextCallingToken(tokentrackreq As tokentrackRequest) As TokenTracking Implements IPatientAPI.GetNextCallingToken
        Dim AppToken As Boolean = False
        Dim tokenTrack As New TokenTracking

        Dim VerifyToken As New PortalUserBLL()

        Try

            ' Header lookups on the request's header collection ignore case, so "UserId" here and
            ' "userId" in GetDischargeSummary read the same header.
            Dim requestHeader As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim headersApp As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
            Dim userId As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserId")
            Dim userToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")

            ' A missing app-token header arrives as Nothing; it is turned into an empty string so
            ' the Trim call below cannot throw, and the request fails with code 101 instead.
            If IsNothing(headersApp) Then
                headersApp = ""
            End If
            If headersApp.Trim.Length <= 0 Then

                tokenTrack.errorinfo.code = 101
                tokenTrack.errorinfo.message = "Authentication Failed"
                tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                tokenTrack.success = False
                tokenTrack.data = Nothing

                Return tokenTrack

            End If
            If headersApp.Trim.Length > 0 Then

                ' VerifyAppToken checks both credentials, and the second argument names which kind
                ' of token it is. The user token is checked only after the app token passes, and
                ' the user ID only after both pass.
                AppToken = VerifyToken.VerifyAppToken(headersApp, "AppToken")
                If AppToken = True Then
                    Dim verifyUserToken As Boolean = VerifyToken.VerifyAppToken(userToken, "UserToken")

                    If verifyUserToken = True Then
                        ' A non-empty table means the user ID matches the user token; zero rows
                        ' falls through to the 101 "Authentication Failed" response further down.
                        Dim userIdDt As DataTable = VerifyToken.VerifyUserId(userId, userToken)

                        If userIdDt.Rows.Count > 0 Then
                            ' VB compares Nothing equal to "", so a missing hospital code or
                            ' booking ID is rejected with 102 just like an empty one. Or evaluates
                            ' both sides.
                            If tokentrackreq.hospitalCode = "" Or tokentrackreq.bookingId = "" Then

                                tokenTrack.errorinfo.code = 102
                                tokenTrack.errorinfo.message = "Invalid request"
                                tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                                tokenTrack.success = False
                                tokenTrack.data = Nothing

                                Return tokenTrack

                            End If

                            ' CLng throws on a non-numeric booking ID, which lands in the Catch
                            ' block and yields the 500 response instead of 102.
                            Dim AppointmentDetail As DataTable = New Cylaza.Sysatro.CAS.Domain.AppointmentBLL().GetAppointmentInfo(CLng(tokentrackreq.bookingId), tokentrackreq.hospitalCode, "", "T")

                            If Not IsNothing(AppointmentDetail) Then
                                If AppointmentDetail.Rows.Count > 0 Then

                                    ' The queue is looked up by the doctor code and session code
                                    ' stored on the booking row, not by anything the client sends,
                                    ' so the client cannot ask about another doctor's queue.
                                    Dim dt As DataTable = VerifyToken.GetNextCallingToken(tokentrackreq.hospitalCode, CStr(AppointmentDetail.Rows(0).Item("APBK_DOCTORCODE")), CStr(AppointmentDetail.Rows(0).Item("ApBk_SessionCode")))
                                    If dt.Rows.Count > 0 Then
                                        tokenTrack.success = True
                                        tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                                        tokenTrack.message = ""
                                        Dim dateval As Date

                                        ' A row with a null lastToken means the session exists but
                                        ' nobody has been called yet. This is handled the same way
                                        ' as having no row at all, except that the remaining count
                                        ' equals the patient's own token.
                                        If Not IsDBNull(dt.Rows(0)("lastToken")) Then
                                            tokenTrack.data.lastToken = (dt.Rows(0).Item("lastToken") & "").Trim
                                            ' Both operands are strings, and VB converts them to
                                            ' numbers for the subtraction. For example, booked
                                            ' token "12" minus last token "7" gives 5 remaining.
                                            ' If the last token is already past the patient's
                                            ' token, the result is negative.
                                            tokenTrack.data.ramainingToken = (AppointmentDetail.Rows(0)("APBK_APPTOKEN") & "").Trim - (dt.Rows(0).Item("lastToken") & "").Trim
                                            tokenTrack.data.message = "Current consulted token is " & tokenTrack.data.lastToken
                                            ' The timestamp goes from the database value to a
                                            ' string and is then converted back to Date using the
                                            ' current culture's date format.
                                            dateval = dt.Rows(0).Item("currentTimestamp").ToString
                                        Else
                                            ' Before consultation starts the remaining count is
                                            ' the patient's whole token number. For example, token
                                            ' 12 reports 12 remaining and a last token of 0.
                                            tokenTrack.data.lastToken = 0
                                            tokenTrack.data.ramainingToken = (AppointmentDetail.Rows(0)("APBK_APPTOKEN") & "").Trim
                                            tokenTrack.data.message = "Consultation is not yet started for this session "
                                            dateval = DateTime.Now.ToString
                                        End If

                                        tokenTrack.data.myToken = (AppointmentDetail.Rows(0)("APBK_APPTOKEN") & "").Trim
                                        ' The "zzz" specifier adds the server's local UTC offset,
                                        ' such as +05:30, so clients can read the time as an ISO
                                        ' 8601 timestamp.
                                        tokenTrack.data.currentTimestamp = dateval.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                        ' errorinfo is cleared on success so the response carries
                                        ' no error object; the Catch block rebuilds it if a later
                                        ' step throws.
                                        tokenTrack.errorinfo = Nothing


                                    ElseIf dt.Rows.Count = 0 Then
                                        ' When no queue row exists, both lastToken and
                                        ' ramainingToken are 0, unlike the null-lastToken case
                                        ' above. The call still counts as a success.
                                        tokenTrack.errorinfo = Nothing
                                        tokenTrack.data.message = "Consultation is not yet started for this session "
                                        tokenTrack.data.lastToken = 0
                                        tokenTrack.data.ramainingToken = 0
                                        tokenTrack.data.myToken = (AppointmentDetail.Rows(0)("APBK_APPTOKEN") & "").Trim
                                        tokenTrack.data.currentTimestamp = DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                        tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                                        tokenTrack.success = True

                                    End If

                                End If
                            End If

                            ' The log entry is written for every verified request that passes the
                            ' field check, even when the booking was not found. In that case the
                            ' response is returned with no queue data filled in.
                            Dim MobappTransaction = New MobappTransactionLog()

                            MobappTransaction.APINAME = "GetNextCallingToken"
                            MobappTransaction.PUNSLONO = userId
                            MobappTransaction.MH_CODE = tokentrackreq.hospitalCode
                            MobappTransaction.DESCRIPTION = "/v1/booking/token_track"

                            ' Every request header except app-token and userToken is stored as a
                            ' JSON object of name to value, and matching ignores case. The UserId
                            ' header is kept.
                            Dim MyJsonstring As String = JsonConvert.SerializeObject(requestHeader.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestHeader.Headers(k)))
                            MobappTransaction.headerData = MyJsonstring

                            MobileapptransactioLog(MobappTransaction)

                            Return tokenTrack

                        Else

                            tokenTrack.errorinfo.code = 101
                            tokenTrack.errorinfo.message = "Authentication Failed"
                            tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                            tokenTrack.success = False
                            tokenTrack.data = Nothing
                            Return tokenTrack
                        End If
                    Else

                        ' This branch and the one below do not return here; both fall through to
                        ' the shared Return after the If block.
                        tokenTrack.errorinfo.code = 101
                        tokenTrack.errorinfo.message = "Authentication Failed"
                        tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                        tokenTrack.success = False
                        tokenTrack.data = Nothing

                    End If

                Else

                    tokenTrack.errorinfo.code = 101
                    tokenTrack.errorinfo.message = "Authentication Failed"
                    tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
                    tokenTrack.success = False
                    tokenTrack.data = Nothing

                End If
            End If

            Return tokenTrack

        Catch ex As Exception

            _genFun.AddToLogFile("method name : " & Reflection.MethodBase.GetCurrentMethod.Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")

            ' errorinfo may already be Nothing if the exception came after a success path cleared
            ' it. A fresh object is taken from a new TokenTracking so the 500 code can be set
            ' without a null reference.
            If tokenTrack.errorinfo Is Nothing Then tokenTrack.errorinfo = New TokenTracking().errorinfo
            tokenTrack.errorinfo.code = 500
            tokenTrack.errorinfo.message = "Internal Server Error"
            tokenTrack.apiVersion = AssemblyInfo.GetVersionNumber
            tokenTrack.success = False
            tokenTrack.data = Nothing
            Return tokenTrack

        End Try

    End Function

#End Region
#Region "Document Feature start here"


#End Region
#Region "Discharge Summary Feature"

    ''' <summary>
    ''' Returns a page of the patient's discharge summaries, each with doctor details and a view
    ''' link. It uses the same three-step token and user check as GetNextCallingToken, then resolves
    ''' the member to a patient number that is owned by the user. Optional date bounds and paging
    ''' values from the request are passed to the query.
    ''' </summary>
    Public Function GetDischargeSummary(dischargesummaryrequest As DischargeSummaryRequest) As DischargeSummaryResponse Implements IPatientAPI.GetDischargeSummary
        Dim DischargeSummary As New DischargeSummaryResponse
        Dim DChargeDepart As New DepartmentData
        Dim result As Boolean = False
        ' Dates left unassigned keep VB's default Date value, midnight of 1 January year 1, so an
        ' omitted bound reaches the query as that value.
        Dim fromDate, toDate As Date
        Dim count As Integer = 0

        Dim dt As New DataTable
        Dim objdischarge As New DischargeSummaryBLL
        Dim objGenFun As New GenFunction

        Dim ipdisc As String = ""
        Try
            Dim requestHeader As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim appToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
            Dim userId As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userId")
            Dim userToken As String = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")

            If IsNothing(appToken) Then
                appToken = ""
            End If
            If appToken.Trim.Length <= 0 Then
                DischargeSummary.errorinfo.code = 101
                DischargeSummary.errorinfo.message = "authentication failed"
                DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
                DischargeSummary.success = False
                DischargeSummary.data = Nothing
                Return DischargeSummary
            End If
            If appToken.Trim.Length > 0 Then
                result = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                If result = True Then
                    Dim tokenresult As Boolean = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                    If tokenresult = True Then
                        Dim useridDetail As DataTable = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().VerifyUserId(userId, userToken)
                        If useridDetail.Rows.Count > 0 Then
                            ' The member ID is resolved against the logged-in user ID. If no row
                            ' comes back, the member is not linked to this user, and the request
                            ' is answered with 101 "authentication failed" rather than a not-found
                            ' error.
                            Dim PatientId As DataTable = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetpatientID(userId, dischargesummaryrequest.MemberID)
                            If PatientId.Rows.Count > 0 Then
                                Dim ptNo As String = PatientId.Rows(0)("PT_NO").ToString.Trim
                                ' Conversion runs only when the request supplies the string, and
                                ' the input must follow the day/month/year pattern with slashes.
                                If Not String.IsNullOrEmpty(dischargesummaryrequest.DischargeFrom) Then objGenFun.ConvertToDate(dischargesummaryrequest.DischargeFrom, fromDate, "dd/MM/yyyy")
                                If Not String.IsNullOrEmpty(dischargesummaryrequest.DischargeTo) Then objGenFun.ConvertToDate(dischargesummaryrequest.DischargeTo, toDate, "dd/MM/yyyy")
                                Dim usertype As String = "PatientApp"
                                ' ListCount and PageIndex are passed through to the query for
                                ' paging; the two "N" flags are fixed for this caller.
                                dt = objdischarge.GetDischargeSummarydtl(ptNo, dischargesummaryrequest.DO_CODE, fromDate, toDate, "N", "N", dischargesummaryrequest.HospitalCode, dischargesummaryrequest.ListCount, dischargesummaryrequest.PageIndex)
                                ' The image root for the "PatientApp" user type is read once here
                                ' and reused for every row's doctor photo.
                                Dim docpath As String = New Cylaza.Sysatro.CAS.Domain.PortalUserBLL().GetImagePath(usertype)
                                ' A null table is reported as code 102; data is not cleared on
                                ' this path, unlike the authentication failures.
                                If IsNothing(dt) Then
                                    DischargeSummary.errorinfo.code = 102
                                    DischargeSummary.errorinfo.message = "internal server error"
                                    DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
                                    DischargeSummary.success = False
                                    Return DischargeSummary
                                Else
                                    ' The list is created even when the query returns no rows, so
                                    ' an empty result is a success with an empty list rather than
                                    ' an error.
                                    DischargeSummary.data.dischargeRequestList = New List(Of DischargeRequestList)

                                    For Each dr As DataRow In dt.Rows
                                        Dim imagepath As String
                                        ' The photo URL combines the doctor-specific folder from
                                        ' getdoctorpath with the trimmed file name. Rows without a
                                        ' stored image get an empty string.
                                        If Not IsDBNull(dr.Item("doc_imagepath")) Then
                                            imagepath = getdoctorpath(docpath, dr.Item("DO_CODE") & "") + (dr.Item("DOC_IMAGEPATH") & "").Trim

                                        Else
                                            imagepath = ""
                                        End If

                                        If Not IsDBNull(dr.Item("IPD_DISC")) Then
                                            ' The discharge value is compared as text against this
                                            ' fixed marker. A match is blanked out, so the client
                                            ' gets the same empty string as for a null value.
                                            If dr.Item("IPD_DISC") = "01-01-8000 23:59:59" Then
                                                ipdisc = ""
                                            Else
                                                ipdisc = dr.Item("IPD_DISC")
                                            End If

                                        Else
                                            ipdisc = ""
                                        End If

                                        ' Appending "" to a field value turns DBNull into an empty
                                        ' string, so null columns serialise as "" and not null.
                                        DischargeSummary.data.dischargeRequestList.Add(New DischargeRequestList With {
                                         .IPD_DATE = dr.Item("IPD_DATE") & "",
                                            .IP_NO = dr.Item("IP_NO") & "",
                                            .doctor = New DoctorDtl With {
                                            .doCode = dr.Item("DO_CODE") & "",
                                            .department = dr.Item("DOC_ALIAS") & "",
                                            .doctorName = dr.Item("Doc_Name") & "",
                                            .qualification = dr.Item("doc_qual") & "",
                                            .mobile = dr.Item("doc_mobile") & "",
                                            .imagepath = imagepath + ""
                                        },
                                            .IPC_STATUS = dr.Item("IPC_STATUS") & "",
                                            .IPD_DISC = ipdisc + "",
                                            .PTC_PTNAME = dr.Item("PTC_PTNAME") & "",
                                            .PTNO = dr.Item("PTNO") & "",
                                            .PATSTATUS = dr.Item("PATSTATUS") & "",
                                            .SummaryURL = FillDischargeSummaryURL(dr, dischargesummaryrequest.HospitalCode)
                                            })

                                    Next
                                    ' ListCount reports how many rows this page actually returned,
                                    ' not the number requested. For example, asking for 10 on the
                                    ' last page with 4 remaining gives 4.
                                    DischargeSummary.PageIndex = dischargesummaryrequest.PageIndex
                                    DischargeSummary.ListCount = dt.Rows.Count
                                    DischargeSummary.success = True
                                    DischargeSummary.errorinfo = Nothing
                                    ' Only successful list requests are logged; none of the
                                    ' failure branches write a transaction entry.
                                    Dim MobappTransaction = New MobappTransactionLog()
                                    MobappTransaction.APINAME = "GetDischargeSummary"
                                    MobappTransaction.PUNSLONO = userId
                                    MobappTransaction.ptNo = ptNo
                                    MobappTransaction.DO_CODE = dischargesummaryrequest.DO_CODE
                                    MobappTransaction.MH_CODE = dischargesummaryrequest.HospitalCode
                                    MobappTransaction.DESCRIPTION = "/v1/patient/dischargesummary"

                                    Dim MyJsonstring As String = JsonConvert.SerializeObject(requestHeader.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestHeader.Headers(k)))
                                    MobappTransaction.headerData = MyJsonstring

                                    MobileapptransactioLog(MobappTransaction)

                                    Return DischargeSummary
                                End If
                            Else
                                ' An unmatched member is answered the same way as a failed token,
                                ' with code 101.
                                DischargeSummary.errorinfo.code = 101
                                DischargeSummary.errorinfo.message = "authentication failed"
                                DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
                                DischargeSummary.success = False
                                DischargeSummary.data = Nothing
                            End If
                        Else
                            DischargeSummary.errorinfo.code = 101
                            DischargeSummary.errorinfo.message = "authentication failed"
                            DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
                            DischargeSummary.success = False
                            DischargeSummary.data = Nothing
                        End If
                    Else
                        DischargeSummary.errorinfo.code = 101
                        DischargeSummary.errorinfo.message = "authentication failed"
                        DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
                        DischargeSummary.success = False
                        DischargeSummary.data = Nothing
                    End If
                Else
                    DischargeSummary.errorinfo.code = 101
                    DischargeSummary.errorinfo.message = "authentication failed"
                    DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
                    DischargeSummary.success = False
                    DischargeSummary.data = Nothing
                End If
            End If
            ' Reached only from the failure branches above that set the error but do not return
            ' themselves.
            Return DischargeSummary
        Catch ex As Exception
            _genFun.AddToLogFile("method name : " & Reflection.MethodBase.GetCurrentMethod.Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            If DischargeSummary.errorinfo Is Nothing Then DischargeSummary.errorinfo = New DischargeSummaryResponse().errorinfo
            DischargeSummary.errorinfo.code = 500
            DischargeSummary.errorinfo.message = "Internal server error"
            DischargeSummary.apiVersion = AssemblyInfo.GetVersionNumber
            DischargeSummary.success = False
            DischargeSummary.data = Nothing
            Return DischargeSummary
        End Try
    End Function

    ''' <summary>
    ''' Builds the link to the hospital's discharge summary view page for one admission row. It
    ''' returns an empty string when no summary exists for that IP number. Any exception, including
    ''' a settings table with no rows, goes up to GetDischargeSummary's Catch block.
    ''' </summary>
    Private Function FillDischargeSummaryURL(dr As DataRow, HOCode As String) As String
        Dim surl As String = ""
        Dim MrdDdoc As DataTable
        Dim passprotected As String
        Dim dt As New DataTable
        Dim nets As String = ""
        Dim obj As New DischargeSummaryBLL
        Dim ds As DataTable
        ' The settings table is read for every call, and only its first row is used; the host
        ' address comes from the MSC_HOSTIPADDRESS column.
        ds = New PortalUserBLL().GetMobAppSettings("PatientApp")
        passprotected = ds.Rows(0)("MSC_PASSPROTECTED").ToString
        Dim hosIpAddress As String = ds.Rows(0)("MSC_HOSTIPADDRESS").ToString
        Dim _genFunct As New GenFunction
        MrdDdoc = New DataTable

        ' This call only checks that a summary exists for the admission; the table's contents are
        ' not used in the link.
        dt = obj.GetDischargeSummary(CStr(dr.Item("IP_NO")), "", "", "")
        If IsNothing(dt) Then
            surl = ""
        ElseIf dt.Rows.Count = 0 Then
            surl = ""
        Else
            ' The host address is joined to the page name with nothing in between, so the stored
            ' setting must already end with a path separator.
            nets = hosIpAddress & "EMR/IPDiscahrgeSummaryDynamicView.aspx?"
            nets = nets & "Page=DSAPI"
            nets = nets & "&CallFrom=PR"
            nets = nets & "&ViewType=G"
            nets = nets & "&DispDDate=Y"
            nets = nets & "&NewMode=Y"
            nets = nets & "&HtmlReport=Y"
            nets = nets & "&HIDEOTHERINHEAD=Y"
            nets = nets & "&DateOnly=N"
            nets = nets & "&Mortality=Y"
            nets = nets & "&ShowAdmDoc=Y"
            nets = nets & "&TableNorm=Y"
            nets = nets & "&GroupHead=Y"
            ' Patient number, IP number, doctor code and admission date are copied as they appear
            ' in the row; the hospital code comes from the caller's request.
            nets = nets & "&Pt_No=" & dr("PTNO")
            nets = nets & "&ipno=" & dr("IP_NO")
            nets = nets & "&DoCode=" & dr("DO_CODE")
            nets = nets & "&AdmitDate=" & dr("IPD_DATE")
            nets = nets & "&CvSlno="
            nets = nets & "&TrSlno="
            nets = nets & "&OPIP=IP"
            nets = nets & "&Cmodule=DS"
            nets = nets & "&HoCode=" & HOCode
            ' The Session value is a keyed hash of the IP number alone, so every link built for
            ' the same admission carries the same value.
            nets = nets & "&Session=" & _genFunct.GetHMACSHA256(dr("IP_NO").ToString, "ElAPISession", True)
            surl = nets
        End If
        ' An empty string means there is no summary to view, and the client receives SummaryURL as
        ' "".
        Return surl
    End Function


#End Region

End Class
End Namespace

' Handles four authenticated mobile-API calls: reporting a doctor review, listing lab-result
' charts, returning one chart's data points, and uploading a profile picture. Each call reads the
' app-token, user id and user token from the HTTP headers and checks them with PortalUserBLL in a
' fixed order: app token, then user token, then the user id and token pair. Only when all three
' pass does it do its own work. Each call builds and returns its own response object, with code
' 101 for authentication failures and 500 for any exception. Apart from some early returns, each
' call also writes a transaction-log row whose header dump has every token-named header masked.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Drawing
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Net.Mail
Imports System.Web.HttpContext
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core.Constants
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Namespace PatientAPI
    Partial Public Class PatientAPI : Implements IPatientAPI

        ''' <summary>
        ''' Saves a report against a doctor review for the calling user. The report is saved only
        ''' when doctorCode, hospitalCode, reviewId and customMessage are all non-blank. The result
        ''' of PortalUserBLL.AddDoctorReviewReport sets success and the message, and errorinfo is
        ''' cleared on those paths. Authentication failures keep errorinfo with code 101.
        ''' </summary>
        Public Function AddDoctorReviewReport(ByVal addEditRequest As AddEditRequest) As AddDoctorReview Implements IPatientAPI.AddDoctorReviewReport

            Dim objcconprofile As New AddDoctorReview
            Dim occloffers As New OffersData
            Dim authenticationStatus As Boolean = False
            Dim i As Integer = 0
            Try
                ' The raw request property is kept so its headers can be serialized into the
                ' transaction log after the branching below.
                Dim action As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties.Item("httpRequest")
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim userid As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userid")
                Dim usertoken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("usertoken")
                ' A missing app-token header comes back as Nothing, so it is turned into an empty
                ' string before Trim is called on it.
                If IsNothing(appToken) = True Then
                    appToken = ""
                End If
                ' A blank app token returns right away, so no transaction-log row is written for
                ' this case.
                If appToken.Trim.Length <= 0 Then
                    objcconprofile.errorinfo.code = 101
                    objcconprofile.errorinfo.message = "authentication failed"
                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                    objcconprofile.success = False
                    Return objcconprofile
                ElseIf appToken.Trim.Length >= 0 Then
                    ' The same VerifyAppToken method checks both tokens, and its second argument
                    ' picks which kind is checked; the user token is only checked once the app
                    ' token has passed.
                    authenticationStatus = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    Dim usertokenValid As Boolean
                    If authenticationStatus = True Then
                        usertokenValid = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If usertokenValid = True Then
                            ' The user is accepted when VerifyUserId returns at least one row for
                            ' this user id and user token pair; an empty table gives code 101.
                            Dim dt As DataTable = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dt.Rows.Count > 0 Then
                                ' The four checks below each add one to i when their field is
                                ' neither Nothing nor whitespace; the empty branches mean a
                                ' missing or blank field adds nothing.
                                If addEditRequest.doctorCode Is Nothing = True Then

                                ElseIf addEditRequest.doctorCode.Trim.Length = 0 Then

                                Else
                                    i = i + 1
                                End If
                                If addEditRequest.hospitalCode Is Nothing = True Then

                                ElseIf addEditRequest.hospitalCode.Trim.Length = 0 Then

                                Else
                                    i = i + 1
                                End If
                                If addEditRequest.reviewId Is Nothing = True Then

                                ElseIf addEditRequest.reviewId.Trim.Length = 0 Then

                                Else
                                    i = i + 1
                                End If
                                If addEditRequest.customMessage Is Nothing = True Then

                                ElseIf addEditRequest.customMessage.Trim.Length = 0 Then

                                Else
                                    i = i + 1
                                End If
                                ' The report is saved only when all four fields counted. For
                                ' example, a request with a customMessage of only spaces leaves i
                                ' at 3 and gets "Invalid Request" without reaching the database.
                                If i = 4 Then
                                    ' rating is passed through without being checked here, and
                                    ' userid comes from the header rather than the request body.
                                    Dim dt3 As Boolean = New PortalUserBLL().AddDoctorReviewReport(userid, addEditRequest.hospitalCode, addEditRequest.doctorCode, addEditRequest.reviewId, addEditRequest.rating, addEditRequest.customMessage)
                                    If dt3 = True Then
                                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objcconprofile.success = True
                                        objcconprofile.message = "Review reported successfully!"
                                        ' On both the saved and the not-saved outcomes errorinfo
                                        ' is set to Nothing, so callers tell them apart by success
                                        ' and message alone.
                                        objcconprofile.errorinfo = Nothing
                                    Else
                                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objcconprofile.success = False
                                        objcconprofile.message = "Invalid Request"
                                        objcconprofile.errorinfo = Nothing
                                    End If
                                Else
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.success = False
                                    objcconprofile.message = "Invalid Request"
                                    objcconprofile.errorinfo = Nothing
                                End If
                            Else
                                objcconprofile.errorinfo.code = 101
                                objcconprofile.errorinfo.message = "authentication failed"
                                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                objcconprofile.success = False
                                objcconprofile.message = Nothing
                            End If
                        Else
                            objcconprofile.errorinfo.code = 101
                            objcconprofile.errorinfo.message = "authentication failed"
                            objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                            objcconprofile.success = False
                            objcconprofile.message = Nothing
                        End If
                    Else
                        objcconprofile.errorinfo.code = 101
                        objcconprofile.errorinfo.message = "authentication failed"
                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                        objcconprofile.success = False
                        objcconprofile.message = Nothing
                    End If
                End If
                ' The log row is written after every authentication outcome except the
                ' blank-app-token return and exceptions; it records the hospital and doctor codes
                ' from the request even when validation failed.
                Dim dr2 As New MobappTransactionLog
                dr2.APINAME = "AddDoctorReviewReport"
                dr2.MH_CODE = addEditRequest.hospitalCode
                dr2.DO_CODE = addEditRequest.doctorCode
                dr2.DESCRIPTION = "/v1/doctor/review_report"
                ' Headers are logged by name, and any header whose name contains "token" in any
                ' letter case is logged as "***". For example, app-token and usertoken are masked
                ' while userid is logged as sent.
                Dim headerData As String = JsonConvert.SerializeObject(action.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(v) If(v.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0, "***", action.Headers(v))))
                dr2.headerData = headerData
                MobileapptransactioLog(dr2)
                Return objcconprofile
            Catch ex As Exception
                ' The log line joins the running method's name, the exception message, the request
                ' URL and the exception source.
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                ' errorinfo may already have been set to Nothing on a success or validation path,
                ' so it is recreated before the 500 code is written.
                If objcconprofile.errorinfo Is Nothing Then objcconprofile.errorinfo = New ErrorInfo
                objcconprofile.errorinfo.code = 500
                objcconprofile.errorinfo.message = "internal server error"
                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                objcconprofile.success = False
                Return objcconprofile
            End Try
        End Function

        ''' <summary>
        ''' Lists the lab-result charts a patient has within a date range, each with the date of its
        ''' latest check. After the caller passes the three authentication checks, memberId is
        ''' resolved to a patient number, which drives the chart query. A further query per chart
        ''' fetches that chart's latest date.
        ''' </summary>
        Public Function LabResultChartList(ByVal labresultchartreq As LabresultChartRequest) As LabresultChartList Implements IPatientAPI.LabResultChartList
            Dim objcconprofile As New LabresultChartList
            Dim lablist As New Lablists
            Dim authenticationStatus As Boolean = False
            Dim imgList As New ImageList
            Dim scrObj As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
            Try
                Dim action As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties.Item("httpRequest")
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim userid As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserId")
                Dim usertoken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) = True Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    objcconprofile.errorinfo.code = 101
                    objcconprofile.errorinfo.message = "Authentication Failed"
                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                    objcconprofile.success = False
                    Return objcconprofile
                ElseIf (appToken.Trim.Length > 0) Then
                    authenticationStatus = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    Dim usertokenValid As Boolean
                    If (authenticationStatus = True) Then
                        usertokenValid = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If (usertokenValid = True) Then
                            Dim obj As DataTable = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If (obj.Rows.Count > 0) Then
                                Dim obj1 As DataTable = New PortalUserBLL().GetpatientID(userid, labresultchartreq.memberId)
                                ' Only the first matching patient row is used. If no row comes
                                ' back, the caller gets code 102.
                                If obj1.Rows.Count = 0 Then
                                    objcconprofile.errorinfo.code = 102
                                    objcconprofile.errorinfo.message = "Invalid Patient"
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.success = False
                                    objcconprofile.data = Nothing
                                    Return objcconprofile
                                End If
                                ' PT_NO from the first patient row is the key for the chart query
                                ' and for each per-chart date lookup below.
                                Dim ptno As String = obj1.Rows(0).Item("PT_NO").ToString.Trim
                                ' The chart list is filtered by the request's startDate and
                                ' endDate, which are passed through as given.
                                Dim _chartlist As DataTable = New PortalUserBLL().GetLabResultChartnew(ptno, labresultchartreq.startDate, labresultchartreq.endDate)
                                ' When the chart query returns Nothing, the call still reports
                                ' success, and data keeps whatever the response object started
                                ' with.
                                If (Not IsNothing(_chartlist)) Then
                                    objcconprofile.success = True
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.message = ""
                                    ' The response object's own data.results is not filled row by
                                    ' row: each chart goes into the local lablist first and is
                                    ' copied over once the loop ends.
                                    For i As Integer = 0 To _chartlist.Rows.Count - 1
                                        Dim labresults As New LabResults
                                        ' Joining the cell with an empty string turns a DBNull
                                        ' column into "" before Trim, so missing codes or titles
                                        ' become empty strings instead of throwing.
                                        labresults.chartId = (_chartlist.Rows(i).Item("TSC_PDCODESUB") & "").Trim
                                        labresults.title = (_chartlist.Rows(i).Item("PDC_DESC") & "").Trim
                                        ' One extra query runs per chart, so ten charts mean ten
                                        ' Getmaxdate calls. Only row 0's tsddate is read, and if a
                                        ' chart has no rows, Rows(0) throws and the caller gets
                                        ' code 500 from the catch.
                                        Dim dt2 As DataTable = New PortalUserBLL().Getmaxdate(labresults.chartId, ptno)
                                        Dim chkdate As String = dt2.Rows(0).Item("tsddate").ToString.Trim
                                        labresults.checkDate = chkdate
                                        lablist.results.Add(labresults)
                                    Next
                                    ' An empty chart table still gives success with an empty
                                    ' results list, because the loop runs zero times.
                                    objcconprofile.data.results = lablist.results
                                    objcconprofile.errorinfo = Nothing
                                Else
                                    objcconprofile.errorinfo = Nothing
                                    objcconprofile.message = ""
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.success = True
                                    objcconprofile.data.results = objcconprofile.data.results
                                End If
                                'insert into logtable
                                Dim dr2 As New MobappTransactionLog
                                ' The transaction-log row is written only on this fully
                                ' authenticated path; the invalid-patient return above and the
                                ' authentication failures below skip it.
                                dr2.APINAME = "LabResultChartList"
                                dr2.DESCRIPTION = "/v1/patient/lab_result_chart_list"
                                Dim headerData As String = JsonConvert.SerializeObject(action.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(v) If(v.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0, "***", action.Headers(v))))
                                dr2.headerData = headerData
                                MobileapptransactioLog(dr2)
                                Return objcconprofile
                            Else
                                ' This failure and the three below do not return at once; they
                                ' fall through to the shared Return after the outer If, so no log
                                ' row is written for them.
                                objcconprofile.errorinfo.code = 101
                                objcconprofile.errorinfo.message = "Authentication Failed"
                                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                objcconprofile.success = False
                                objcconprofile.data = Nothing
                            End If
                        Else
                            objcconprofile.errorinfo.code = 101
                            objcconprofile.errorinfo.message = "Authentication Failed"
                            objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                            objcconprofile.success = False
                            objcconprofile.data = Nothing
                        End If
                    Else
                        objcconprofile.errorinfo.code = 101
                        objcconprofile.errorinfo.message = "Authentication Failed"
                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                        objcconprofile.success = False
                        objcconprofile.data = Nothing
                    End If
                Else
                    objcconprofile.errorinfo.code = 101
                    objcconprofile.errorinfo.message = "Authentication Failed"
                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                    objcconprofile.success = False
                    objcconprofile.data = Nothing
                End If
                ' Reached only by the nested authentication failures; the success path and the
                ' blank-token path have already returned.
                Return objcconprofile
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                If objcconprofile.errorinfo Is Nothing Then objcconprofile.errorinfo = New ErrorInfo
                objcconprofile.errorinfo.code = 500
                objcconprofile.errorinfo.message = "Internal Server Error"
                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                objcconprofile.success = False
                objcconprofile.data = Nothing
                Return objcconprofile
            End Try
        End Function


        ''' <summary>
        ''' Returns the points of one lab-result chart for a patient and date range. The patient
        ''' number is resolved from memberId, then the chart rows are read for that patient, range
        ''' and chartId. The labels and normal range are copied from each row, and each row's check
        ''' date and result become one point.
        ''' </summary>
        Public Function LabResultChartView(ByVal labresultchartviewreq As LabresultChartViewRequest) As LabresultChartView Implements IPatientAPI.LabResultChartView
            Dim objcconprofile As New LabresultChartView
            Dim authenticationStatus As Boolean = False
            Dim imgList As New ImageList
            Dim scrObj As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
            ' data1 is created once, before the loop, so every row below adds its point to the
            ' same series object.
            Dim data1 As New seriesData
            Try
                Dim action As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties.Item("httpRequest")
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim userid As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("UserId")
                Dim usertoken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) = True Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    objcconprofile.errorinfo.code = 101
                    objcconprofile.errorinfo.message = "Authentication Failed"
                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                    objcconprofile.success = False
                    Return objcconprofile
                ElseIf (appToken.Trim.Length > 0) Then
                    authenticationStatus = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    Dim usertokenValid As Boolean
                    If (authenticationStatus = True) Then
                        usertokenValid = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If (usertokenValid = True) Then
                            Dim obj As DataTable = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If (obj.Rows.Count > 0) Then
                                Dim obj1 As DataTable = New PortalUserBLL().GetpatientID(userid, labresultchartviewreq.memberId)
                                If obj1.Rows.Count = 0 Then
                                    objcconprofile.errorinfo.code = 102
                                    objcconprofile.errorinfo.message = "Invalid Patient"
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.success = False
                                    objcconprofile.data = Nothing
                                    Return objcconprofile
                                End If
                                Dim ptno As String = obj1.Rows(0).Item("PT_NO").ToString.Trim
                                ' Unlike the list call, this query is also filtered by the
                                ' requested chartId.
                                Dim chart_data As DataTable = New PortalUserBLL().GetLabResultChartList(ptno, labresultchartviewreq.startDate, labresultchartviewreq.endDate, labresultchartviewreq.chartId)
                                If (Not IsNothing(chart_data)) Then
                                    ' When the table has no rows, nothing on the response is set
                                    ' here, so success, apiVersion and message keep the values the
                                    ' response object started with.
                                    If (chart_data.Rows.Count > 0) Then
                                        objcconprofile.success = True
                                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objcconprofile.message = ""

                                        ' Each row builds a new viewResults, but every one of them
                                        ' receives the same shared series.
                                        For Each rw As DataRow In chart_data.Rows
                                            Dim chartData As New viewResults
                                            Dim _labdata As New Labdata
                                            chartData.chartId = (rw.Item("TSC_PDCODESUB") & "").Trim
                                            chartData.title = (rw.Item("PDC_DESC") & "").Trim
                                            chartData.description = ""
                                            ' The normal-range bounds and unit are copied as
                                            ' trimmed strings, with DBNull giving "", and are not
                                            ' parsed as numbers here.
                                            chartData.minValue = (rw.Item("TSN_FROM_NORM") & "").Trim
                                            chartData.maxValue = (rw.Item("TSN_TO_NORM") & "").Trim
                                            chartData.unit = (rw.Item("TSC_UNITS") & "").Trim
                                            ' type is always "line", and description is always
                                            ' empty, whatever the rows contain.
                                            chartData.type = "line"

                                            ' Each point's x is the row's check date and its value
                                            ' is the test result, both kept as strings.
                                            _labdata.x = (rw.Item("TSD_CHECKDATE") & "").Trim
                                            _labdata.value = (rw.Item("TSN_RESULT") & "").Trim

                                            ' After n rows, data1.data holds n points in the order
                                            ' the query returned them.
                                            data1.data.Add(_labdata)
                                            chartData.series.Add(data1)
                                            ' data is replaced on every pass, so the response
                                            ' carries the viewResults built from the last row; its
                                            ' title, range and unit come from that row, and its
                                            ' series holds all the points.
                                            objcconprofile.data = chartData
                                        Next

                                        objcconprofile.errorinfo = Nothing
                                        objcconprofile.data = objcconprofile.data
                                    End If

                                Else
                                    ' A Nothing table still reports success, with data left as the
                                    ' response object started.
                                    objcconprofile.errorinfo = Nothing
                                    objcconprofile.message = ""
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.success = True
                                    objcconprofile.data = objcconprofile.data
                                End If
                                ' As in the list call, the log row is written only after the
                                ' patient check passes; authentication failures fall through to
                                ' the Return after the outer If without logging.
                                Dim dr2 As New MobappTransactionLog
                                dr2.APINAME = "LabResultChartView"
                                dr2.DESCRIPTION = "/v1/patient/lab_result_chart_view"
                                Dim headerData As String = JsonConvert.SerializeObject(action.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(v) If(v.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0, "***", action.Headers(v))))
                                dr2.headerData = headerData
                                MobileapptransactioLog(dr2)
                                Return objcconprofile
                            Else
                                objcconprofile.errorinfo.code = 101
                                objcconprofile.errorinfo.message = "Authentication Failed"
                                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                objcconprofile.success = False
                                objcconprofile.data = Nothing
                            End If
                        Else
                            objcconprofile.errorinfo.code = 101
                            objcconprofile.errorinfo.message = "Authentication Failed"
                            objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                            objcconprofile.success = False
                            objcconprofile.data = Nothing
                        End If
                    Else
                        objcconprofile.errorinfo.code = 101
                        objcconprofile.errorinfo.message = "Authentication Failed"
                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                        objcconprofile.success = False
                        objcconprofile.data = Nothing
                    End If
                Else
                    objcconprofile.errorinfo.code = 101
                    objcconprofile.errorinfo.message = "Authentication Failed"
                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                    objcconprofile.success = False
                    objcconprofile.data = Nothing
                End If
                Return objcconprofile
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                If objcconprofile.errorinfo Is Nothing Then objcconprofile.errorinfo = New ErrorInfo
                objcconprofile.errorinfo.code = 500
                objcconprofile.errorinfo.message = "Internal Server Error"
                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                objcconprofile.success = False
                objcconprofile.data = Nothing
                Return objcconprofile
            End Try
        End Function

        ''' <summary>
        ''' Takes the raw request body as an image and decodes it with GDI+. The bytes are uploaded
        ''' to the FTP location named in the hospital settings, and the uploaded path is saved as
        ''' the profile picture of the user, or of the member named in the memberId header. Success
        ''' or failure of the upload and of the database update decides the message, with code 102
        ''' when the upload does not happen.
        ''' </summary>
        Public Function UpdateUserdpForApi(ByVal mobimage As Stream) As UpdateUsers Implements IPatientAPI.UpdateUserdpForApi
            Dim objcconprofile As New UpdateUsers
            Dim occloffers As New OffersData
            Dim authenticationStatus As Boolean = False
            Dim i As Integer = 0
            Dim descrip As String = ""
            Dim o As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
            Dim scrObj As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
            Try
                Dim action As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties.Item("httpRequest")
                Dim appToken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                Dim userid As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userid")
                Dim usertoken As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("usertoken")
                ' The body is the image stream, so memberId has to travel as a header.
                Dim memberId As String = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("memberId")
                If IsNothing(appToken) = True Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    objcconprofile.errorinfo.code = 101
                    objcconprofile.errorinfo.message = "authentication failed"
                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                    objcconprofile.success = False
                    Return objcconprofile
                ElseIf appToken.Trim.Length >= 0 Then
                    authenticationStatus = New PortalUserBLL().VerifyAppToken(appToken, "AppToken")
                    Dim usertokenValid As Boolean
                    If authenticationStatus = True Then
                        usertokenValid = New PortalUserBLL().VerifyAppToken(usertoken, "UserToken")
                        If usertokenValid = True Then
                            Dim dt As DataTable = New PortalUserBLL().VerifyUserId(userid, usertoken)
                            If dt.Rows.Count > 0 Then
                                ' The FTP host path, user name and password all come from these
                                ' hospital settings, read only after the caller has authenticated.
                                scrObj = o.GetHospitalSettingsForApi
                                Dim barr() As Byte
                                ' The stream is decoded as a Bitmap, and a body that is not a
                                ' readable image throws, giving code 500. The bytes are taken
                                ' inside the Using block because the Bitmap is disposed as soon as
                                ' it ends.
                                Using b As Bitmap = New Bitmap(mobimage)
                                    barr = ImageToByte(b)
                                End Using
                                ' The file name joins the user id with a yyyyMMddhhmmss timestamp.
                                ' hh is the 12-hour clock, so 3 AM and 3 PM both give 03.
                                Dim strimage As String = "/MobileImages/" & userid & "_" & Date.Now.ToString("yyyyMMddhhmmss") & ".jpeg"
                                ' The folder step must return True before the upload is tried, and
                                ' the upload must return True before descrip is set; a False from
                                ' either leaves descrip empty.
                                If _genFun.FtpCreateFolder(scrObj.FtpImagePath, scrObj.FtpUserName, scrObj.FtpPassword, "/MobileImages") Then
                                    If _genFun.FtpUploadFile(barr, scrObj.FtpImagePath & strimage, scrObj.FtpUserName, scrObj.FtpPassword) Then
                                        descrip = strimage
                                    End If
                                End If
                                ' descrip is non-empty only after a successful upload, so this
                                ' test is how upload failures reach the 102 branch.
                                If descrip <> "" Then
                                    ' The saved value is the relative path starting with
                                    ' /MobileImages, without the FTP host prefix from the
                                    ' settings.
                                    Dim dt3 As Boolean = New PortalUserBLL().Updatedpprofile(userid, memberId, descrip)
                                    If dt3 = True Then
                                        objcconprofile.errorinfo = Nothing
                                        objcconprofile.message = "Image updated successfully!"
                                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objcconprofile.success = True
                                    Else
                                        objcconprofile.errorinfo = Nothing
                                        objcconprofile.message = "Image not updated!"
                                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                        objcconprofile.success = False
                                    End If
                                Else
                                    ' Code 102 here means the file never reached the FTP server; a
                                    ' failed database update after a good upload instead clears
                                    ' errorinfo and reports "Image not updated!" through message.
                                    objcconprofile.errorinfo.code = 102
                                    objcconprofile.errorinfo.message = "Image not updated!"
                                    objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                    objcconprofile.success = False
                                    objcconprofile.message = Nothing
                                End If
                            Else
                                objcconprofile.errorinfo.code = 101
                                objcconprofile.errorinfo.message = "authentication failed"
                                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                                objcconprofile.success = False
                                objcconprofile.message = Nothing
                            End If
                        Else
                            objcconprofile.errorinfo.code = 101
                            objcconprofile.errorinfo.message = "authentication failed"
                            objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                            objcconprofile.success = False
                            objcconprofile.message = Nothing
                        End If
                    Else
                        objcconprofile.errorinfo.code = 101
                        objcconprofile.errorinfo.message = "authentication failed"
                        objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                        objcconprofile.success = False
                        objcconprofile.message = Nothing
                    End If
                End If
                ' Unlike the two lab calls, this log row is written after every authentication
                ' outcome except the blank-app-token return and exceptions.
                Dim dr2 As New MobappTransactionLog
                dr2.APINAME = "UpdateUserdpForApi"
                dr2.DESCRIPTION = "/v1/user/update_dp_file"
                Dim headerData As String = JsonConvert.SerializeObject(action.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(v) If(v.IndexOf("token", StringComparison.OrdinalIgnoreCase) >= 0, "***", action.Headers(v))))
                dr2.headerData = headerData
                MobileapptransactioLog(dr2)
                Return objcconprofile
            Catch ex As Exception
                _genFun.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
                If objcconprofile.errorinfo Is Nothing Then objcconprofile.errorinfo = New ErrorInfo
                objcconprofile.errorinfo.code = 500
                objcconprofile.errorinfo.message = "internal server error"
                objcconprofile.apiVersion = AssemblyInfo.GetVersionNumber()
                objcconprofile.success = False
                Return objcconprofile
            End Try
        End Function

        ''' <summary>
        ''' Turns an Image into a byte array through System.Drawing's ImageConverter; the image is
        ''' not disposed here, so the caller stays responsible for it.
        ''' </summary>
        Public Shared Function ImageToByte(ByVal img As Image) As Byte()
            Dim converter As New ImageConverter()
            ' ConvertTo to Byte() asks the converter to serialize the image into bytes; the result
            ' is cast back because ConvertTo returns Object.
            Dim imgByte() As Byte = CType(converter.ConvertTo(img, GetType(Byte())), Byte())
            Return imgByte
        End Function

    End Class
End Namespace

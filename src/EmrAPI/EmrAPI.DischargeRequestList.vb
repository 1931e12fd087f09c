Imports System.Collections.Generic

Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Security.Cryptography
Imports System.Configuration.ConfigurationManager
Imports System.Reflection
Imports System.Web.Services
Imports System.ComponentModel
Imports System.Web.Script.Services
Imports System.Web

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json

Imports SHC = Cylaza.Sysatro.CAS.Core.StaticHelperClass
Imports com.awl.MerchantToolKit
Imports DotNetIntegrationKit
Imports Paytm
Imports Razorpay.Api
Imports Cylaza.Sysatro.CAS.Domain.PaymentGatewayTransBLL
Imports Cylaza.Sysatro.CAS.Domain.MobAppConfigBLL
Imports System.Net.Mail
Imports Cylaza.Sysatro.CAS.Core.CityPharmaClasses
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace EmrAPI

    Partial Public Class EmrAPI
        Implements IEmrAPI


        ''' <summary>
        ''' Returns one page of discharge-summary search results for a hospital and doctor,
        ''' optionally narrowed by patient and by admit and discharge date ranges. Each row also
        ''' carries an edit link and a view link built by FillDischargeSummaryURL.
        ''' </summary>
        Public Function GetDischargeRequestList(dischargeRequestList As DischargeRequestList) As DischargeRequestListResponse Implements IEmrAPI.GetDischargeRequestList

            Dim objDischargeRequestListResponse As New DischargeRequestListResponse
            Dim dt As New DataTable, gf = New GenFunction, boolValue As Boolean = False, FromDate As DateTime, ToDate As DateTime, dtResult As New DataTable
            Dim DisFromDate As DateTime, DisToDate As DateTime, dtMenuItems As New DataTable, ObjBLL As New MenuBLL

            Dim dtMobAppSettings As DataTable
            Dim objMobAppSettingsBLL As New MobAppSettingsBLL

            Try

                ' Headers come from the HTTP request property of the current WCF call. Missing
                ' values are defaulted below exactly as in the diagnosis methods.
                Dim Request As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim hdUserToken = Request.Headers("userToken")
                Dim hdUserId = Request.Headers("userId")
                Dim hdUserType = Request.Headers("userType")

                If IsNothing(hdUserToken) Then hdUserToken = ""
                If IsNothing(hdUserId) Then hdUserId = ""
                If IsNothing(hdUserType) Then hdUserType = "D"

                objDischargeRequestListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                If ValidateUserToken(hdUserToken, hdUserId) = True Then

                    Dim objDischargeSummaryBLL As New DischargeSummaryBLL

                    ' Hospital code and doctor code are the only required inputs. A missing one
                    ' sets errorinfo and throws, and the catch block then returns that message
                    ' with success False.
                    If String.IsNullOrEmpty(dischargeRequestList.HospitalCode) Then
                        objDischargeRequestListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New System.Exception(objDischargeRequestListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(dischargeRequestList.DO_CODE) Then
                        objDischargeRequestListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New System.Exception(objDischargeRequestListResponse.errorinfo.message)
                    End If

                    ' Only non-empty date strings are converted, using dd/MM/yyyy. A date that is
                    ' left out stays at the default DateTime value when it is passed to the
                    ' search. ConvertToDate's return value is not checked here.
                    If Not String.IsNullOrEmpty(dischargeRequestList.AdmitDateFrom) Then
                        gf.ConvertToDate(dischargeRequestList.AdmitDateFrom, FromDate, "dd/MM/yyyy")
                    End If
                    If Not String.IsNullOrEmpty(dischargeRequestList.AdmitDateTo) Then
                        gf.ConvertToDate(dischargeRequestList.AdmitDateTo, ToDate, "dd/MM/yyyy")
                    End If
                    If Not String.IsNullOrEmpty(dischargeRequestList.DisDateFrom) Then
                        gf.ConvertToDate(dischargeRequestList.DisDateFrom, DisFromDate, "dd/MM/yyyy")
                    End If
                    If Not String.IsNullOrEmpty(dischargeRequestList.DisDateTo) Then
                        gf.ConvertToDate(dischargeRequestList.DisDateTo, DisToDate, "dd/MM/yyyy")
                    End If
                    Dim lngIntDischargeSummaryHour As Integer = 0
                    ' The discharge-summary hour is fetched only when all four dates and the
                    ' patient ID are empty. Any single filter leaves it at 0; for example,
                    ' supplying only a patient ID passes 0 to the search.
                    If String.IsNullOrEmpty(dischargeRequestList.DisDateFrom) And String.IsNullOrEmpty(dischargeRequestList.DisDateTo) And String.IsNullOrEmpty(dischargeRequestList.AdmitDateTo) _
                        And String.IsNullOrEmpty(dischargeRequestList.AdmitDateFrom) And String.IsNullOrEmpty(dischargeRequestList.PatientID) Then
                        lngIntDischargeSummaryHour = objDischargeSummaryBLL.GetDischargeSummaryHour(dischargeRequestList.HospitalCode)
                    End If

                    dtMobAppSettings = New DataTable
                    Dim objPatientAppBLL As New PatientAppBLL

                    ' Admit-only mode is Y only when the first row of the patient-app settings has
                    ' MSC_ENABLEADMITONLY Y and the patient ID is the sole filter. With a patient
                    ' ID and no dates it is Y; adding any date makes it N. An empty settings table
                    ' also leaves it N.
                    dtMobAppSettings = objPatientAppBLL.GetPatientAppSettings()
                    Dim strEnableAdmitOnly As String = "N"
                    If dtMobAppSettings.Rows.Count > 0 Then
                        If dtMobAppSettings.Rows(0)("MSC_ENABLEADMITONLY") = "Y" Then
                            If String.IsNullOrEmpty(dischargeRequestList.DisDateFrom) And String.IsNullOrEmpty(dischargeRequestList.DisDateTo) And String.IsNullOrEmpty(dischargeRequestList.AdmitDateTo) _
                        And String.IsNullOrEmpty(dischargeRequestList.AdmitDateFrom) And Not String.IsNullOrEmpty(dischargeRequestList.PatientID) Then
                                strEnableAdmitOnly = "Y"
                            End If
                        End If
                    End If

                    ' The search receives the parsed dates, two fixed N flags, the caller's page
                    ' size and page index, the summary hour and the admit-only flag. A Nothing
                    ' result is reported as an internal server error without throwing.
                    dt = objDischargeSummaryBLL.SearchDischargeSummary(dischargeRequestList.PatientID, dischargeRequestList.DO_CODE, FromDate, ToDate, DisFromDate, DisToDate, "N", "N", dischargeRequestList.HospitalCode, dischargeRequestList.ListCount, dischargeRequestList.PageIndex, lngIntDischargeSummaryHour, strEnableAdmitOnly)
                    If IsNothing(dt) Then
                        objDischargeRequestListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return objDischargeRequestListResponse
                    End If
                    objDischargeRequestListResponse.data.dischargeRequestList = New List(Of DischargeRequestList)

                    If dt.Rows.Count > 0 Then

                        ' Each column is turned into a string by concatenating with an empty
                        ' string, so DBNull becomes empty. FillDischargeSummaryURL runs twice per
                        ' row, once for the edit link and once for the view link.
                        For Each rows As DataRow In dt.Rows
                            objDischargeRequestListResponse.data.dischargeRequestList.Add(New DischargeRequestList() With {
                                .IPD_DATE = rows("IPD_DATE") & "",
                                .IP_NO = rows("IP_NO") & "",
                                .DOC_NAME = rows("DOC_NAME") & "",
                                .DO_CODE = rows("DO_CODE") & "",
                                .DP_CODE = rows("DP_CODE") & "",
                                .PTC_SEX = rows("PTC_SEX") & "",
                                .PTN_YEARAGE = rows("PTN_YEARAGE") & "",
                                .PTN_MONTHAGE = rows("PTN_MONTHAGE") & "",
                                .PTN_DAYAGE = rows("PTN_DAYAGE") & "",
                                .BDC_NO = rows("BDC_NO") & "",
                                 .NSC_ALIAS = rows("NSC_ALIAS") & "",
                                 .IPC_STATUS = rows("IPC_STATUS") & "",
                                .IPD_DISC = rows("IPD_DISC") & "",
                                .TRD_DATE = rows("TRD_DATE") & "",
                                .CV_SLNO = rows("CV_SLNO") & "",
                                .CVC_CLOSE = rows("CVC_CLOSE") & "",
                                .TR_SLNO = rows("TR_SLNO") & "",
                                .NSC_DESC = rows("NSC_DESC") & "",
                                .PTC_PTNAME = rows("PTC_PTNAME") & "",
                                .PTNO = rows("PTNO") & "",
                                .PTD_DOB = rows("PTD_DOB") & "",
                                .PTC_MOBILE = rows("PTC_MOBILE") & "",
                                 .PATIENTPHOTO = rows("PATIENTPHOTO") & "",
                                 .PATSTATUS = rows("PATSTATUS") & "",
                                 .DISPREPAID = rows("DISPREPAID") & "",
                                .DS_SLNO = rows("DS_SLNO") & "",
                                .SAC_ALIAS = rows("SAC_ALIAS") & "",
                                .SC_STATUS = rows("SC_STATUS") & "",
                                .CU_CODE = rows("CU_CODE") & "",
                                .EditSummaryURL = FillDischargeSummaryURL(rows, dischargeRequestList.HospitalCode, True),
                                .SummaryURL = FillDischargeSummaryURL(rows, dischargeRequestList.HospitalCode)
                                })
                        Next

                    End If

                    ' PageIndex is echoed from the request. ListCount is the number of rows
                    ' actually returned, not the requested page size: a request for 20 rows that
                    ' returns 7 replies with 7.
                    objDischargeRequestListResponse.PageIndex = dischargeRequestList.PageIndex
                    objDischargeRequestListResponse.ListCount = dt.Rows.Count
                    objDischargeRequestListResponse.success = True
                    objDischargeRequestListResponse.errorinfo = Nothing

                    ' The transaction log is written only after a successful search. It records
                    ' the doctor, hospital and route, plus all headers except userToken.
                    Dim objMobileInst As New MobappTransactionLog

                    objMobileInst.APINAME = "GetDischargeRequestList"
                    objMobileInst.DO_CODE = dischargeRequestList.DO_CODE
                    objMobileInst.MH_CODE = dischargeRequestList.HospitalCode
                    objMobileInst.DESCRIPTION = "/v1/inpatient/discharge_request_list"

                    Dim strHeader As String = JsonConvert.SerializeObject(Request.Headers.AllKeys.
                        Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) Request.Headers(k)))
                    objMobileInst.headerData = strHeader
                    MobileapptransactioLog(objMobileInst)

                    Return objDischargeRequestListResponse

                Else
                    ' An invalid token or user pair returns immediately with only apiVersion and
                    ' this error set, and no log entry is written.
                    objDischargeRequestListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return objDischargeRequestListResponse
                End If
            Catch ex As Exception
                ' A validation message set before the throw is kept; otherwise the generic text is
                ' used. data is cleared so no partial list is returned.
                If IsNothing(objDischargeRequestListResponse.errorinfo) OrElse IsNothing(objDischargeRequestListResponse.errorinfo.message) Then
                    objDischargeRequestListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                objDischargeRequestListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                objDischargeRequestListResponse.success = False
                objDischargeRequestListResponse.data = Nothing
                gf.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return objDischargeRequestListResponse
        End Function

        ''' <summary>
        ''' Builds either an edit link to DischargeSummary.aspx or a view link to
        ''' IPDiscahrgeSummaryDynamicView.aspx for one search row. Both links start with the host
        ''' address from the EMRApp mobile-app settings.
        ''' </summary>
        Private Function FillDischargeSummaryURL(dr As DataRow, HOCode As String, Optional IsEdit As Boolean = False) As String
            Dim strURL As String = ""
            Dim objGenFun As New GenFunction
            Dim strURLVal As String = ""
            Dim strCVSlno As String = "", strTRSlno As String = ""
            Dim strPassprotected As String, strcallFrom As String = "", strCallingModule As String = ""
            Dim strAllocationTemplate As String = "", strOPIP As String = ""
            Dim strSessionData As String = ""
            Dim strDSStatus As String = "", strSCStatus As String = ""
            Dim dt As New DataTable
            Dim objDisSumBLL As New DischargeSummaryBLL

            Dim objportalUserBLL As New PortalUserBLL


            ' Only the first row of the EMRApp settings is read. An empty table makes Rows(0)
            ' throw, and because this runs while result rows are built, GetDischargeRequestList
            ' turns that into an internal-server-error reply.
            Dim dtEMRAppSettings As DataTable = objportalUserBLL.GetMobAppSettings("EMRApp")
            strPassprotected = dtEMRAppSettings.Rows(0).Item("MSC_PASSPROTECTED").ToString()
            Dim strHost = dtEMRAppSettings.Rows(0).Item("MSC_HOSTIPADDRESS").ToString()

            Dim objIPDischargeBLL As New IPDischargeBLL
            Dim dtPTDetl As New DataTable
            Dim strTRNo As String = ""
            ' The cv_slno value from the first CheckCVno row is trimmed, and a lone "." is treated
            ' as no value. Only the edit link uses the result.
            dtPTDetl = objIPDischargeBLL.CheckCVno(dr("PTNO"), dr("IP_NO"))
            If dtPTDetl.Rows.Count > 0 Then
                strTRNo = dtPTDetl.Rows(0)("cv_slno").ToString()
            Else
                strTRNo = ""
            End If
            If strTRNo.Length > 0 Then
                strTRNo = strTRNo.Trim()
                If strTRNo = "." Then strTRNo = ""
            End If

            ' The discharge summary is looked up on every call, but only the view branch uses it,
            ' to decide whether a link can be built at all.
            dt = objDisSumBLL.GetDischargeSummary(dr("IP_NO"), "", "", "")


            ' The edit link is built whether or not a summary exists yet. It carries the trimmed
            ' cv_slno as CvSlno, leaves TrSlno empty and uses OPIP=DS.
            If IsEdit = True Then
                strURL = strHost & "EMR/DischargeSummary.aspx?"
                strURL &= "Page=DSAPI"
                strURL &= "&Newmode=Y"
                strURL = strURL & "&Pt_No=" & dr("PTNO")
                strURL = strURL & "&IpNo=" & dr("IP_NO")
                strURL = strURL & "&DoCode=" & dr("DO_CODE")
                strURL = strURL & "&AdmitDate=" & dr("IPD_DATE")
                strURL &= "&CvSlno=" & strTRNo
                strURL &= "&TrSlno="
                strURL &= "&OPIP=DS"
                strURL &= "&Cmodule=DS"
                strURL &= "&HoCode=" & HOCode
                ' The Session parameter is derived from the row's IP number by
                ' GenFunction.GetHMACSHA256 with the same arguments in both branches.
                strURL &= "&Session=" & objGenFun.GetHMACSHA256(dr("IP_NO").ToString, "ElAPISession", True)
            Else


                ' No view link is produced unless the summary lookup returned at least one row. An
                ' empty string tells the client that there is nothing to view.
                If IsNothing(dt) Then Return ""
                If dt.Rows.Count = 0 Then Return ""
                ' The view page receives a fixed set of display switches. CvSlno and TrSlno are
                ' always empty here, and OPIP is IP rather than DS.
                strURL = strHost & "EMR/IPDiscahrgeSummaryDynamicView.aspx?"
                strURL &= "Page=DSAPI"
                strURL &= "&CallFrom=PR"
                strURL &= "&ViewType=G"
                strURL &= "&DispDDate=Y"
                strURL &= "&NewMode=Y"
                strURL &= "&HtmlReport=Y"
                strURL &= "&HIDEOTHERINHEAD=Y"
                strURL &= "&DateOnly=N"
                strURL &= "&Mortality=Y"
                strURL &= "&ShowAdmDoc=Y"
                strURL &= "&TableNorm=Y"
                strURL &= "&GroupHead=Y"

                ' The row values are appended unchanged. For example, PTNO P1 and IP_NO I9 give
                ' "&Pt_No=P1&ipno=I9"; note that this link names the parameter ipno in lower case,
                ' while the edit link uses IpNo.
                strURL = strURL & "&Pt_No=" & dr("PTNO")
                strURL = strURL & "&ipno=" & dr("IP_NO")
                strURL = strURL & "&DoCode=" & dr("DO_CODE")
                strURL = strURL & "&AdmitDate=" & dr("IPD_DATE")
                strURL &= "&CvSlno="
                strURL &= "&TrSlno="
                strURL &= "&OPIP=IP"
                strURL &= "&Cmodule=DS"
                strURL &= "&HoCode=" & HOCode
                strURL &= "&Session=" & objGenFun.GetHMACSHA256(dr("IP_NO").ToString, "ElAPISession", True)
            End If

            Return strURL

        End Function

    End Class

End Namespace

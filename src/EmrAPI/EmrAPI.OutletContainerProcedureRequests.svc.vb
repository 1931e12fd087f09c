Imports System.Data
Imports System.ServiceModel.Web
Imports System.Web
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.Web.Script.Services

Imports Newtonsoft.Json.Linq
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.Services
Imports System.ComponentModel


Imports System.ServiceModel.Security.Tokens
Imports System.ServiceModel.Description
Imports System.Web.Services.Protocols

Imports Razorpay
Imports DotNetIntegrationKit
Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI
        'changes done 05.02.2022 for emr pocus
        Public Function FillLabResult(visitSlNo As String, patientId As String, HoCode As String, DoCode As String, Optional VisitDate As String = "", Optional IsprogressNoteUrl As Boolean = False) As String
            ' Builds the address of the lab results page for one outpatient visit as a query
            ' string appended to the host address from the EMRApp mobile app settings. Arguments
            ' are inserted as given. VisitDate defaults to "", which sends an empty VisitDate
            ' parameter.
            Dim FillReportUrlresult As String = ""
            Dim genfn As New GenFunction
            Dim strReportUrl As String = ""
            Dim IPAdmitDt As String = ""
            Dim PotalUserBll = New CAS.Domain.PortalUserBLL


            ' The settings table must contain at least one row. Rows(0) throws when
            ' GetMobAppSettings returns none, and the exception reaches the caller because this
            ' method has no handler.
            Dim TblMobAppSettings As DataTable = PotalUserBll.GetMobAppSettings("EMRApp")

            'changes done 30.09.2022
            Dim strpasspro = TblMobAppSettings.Rows(0)("MSC_PASSPROTECTED").ToString
            'changes done 30.09.2022

            Dim strHostIpaddress = TblMobAppSettings.Rows(0)("MSC_HOSTIPADDRESS").ToString

            ' The host value is used as the prefix unchanged, so it must end with a path separator
            ' for EMR/LabResults.aspx to join into a valid address.
            strReportUrl = strHostIpaddress & "EMR/LabResults.aspx?"
            strReportUrl = strReportUrl & "Page=LabResultView"
            strReportUrl = strReportUrl & "&Pt_No=" & patientId
            strReportUrl = strReportUrl & "&VisitNo=" & visitSlNo
            strReportUrl = strReportUrl & "&DoCode=" & DoCode
            strReportUrl = strReportUrl & "&VisitDate=" & VisitDate
            strReportUrl = strReportUrl & "&OPIP=" & "OP"
            strReportUrl = strReportUrl & "&Cmodule=" & "WE"
            strReportUrl = strReportUrl & "&CVSLNO="
            strReportUrl = strReportUrl & "&MenuId=" & "WE028"
            strReportUrl = strReportUrl & "&HoCode=" & HoCode
            strReportUrl = strReportUrl & "&MenuName=" & "Lab Results"
            ' The Session parameter is computed by GetHMACSHA256 from the patient id and a fixed
            ' key string. It depends on patientId alone, not on the visit or the doctor.
            strReportUrl = strReportUrl & "&Session=" & genfn.GetHMACSHA256(patientId, "ElAPISession", True)

            FillReportUrlresult = strReportUrl
            Return FillReportUrlresult
        End Function

        ''' <summary>
        ''' Chooses one of three report pages from visitType and IsprogressNoteUrl: the inpatient
        ''' discharge summary, the inpatient treatment summary used for progress notes, or the
        ''' outpatient treatment summary. Each branch builds a URL only when its lookup returns a
        ''' row; otherwise it returns "". Any other combination also returns "", such as OP with
        ''' IsprogressNoteUrl True or a visitType other than IP or OP.
        ''' </summary>
        Private Function FillReportUrlforLastVisit(visitSlNo As String, patientId As String, visitType As String, Optional IpNo As String = "", Optional DoCode As String = "", Optional ByVal IsprogressNoteUrl As Boolean = False) As String
            Dim FillReportUrlresult As String = ""
            Dim genfn As New GenFunction
            Dim strReportUrl As String = ""
            Dim strDSSLNO, strDOCodeforApi As String
            Dim IPAdmitDt, DsHoCode As String
            Dim OpnKey As String
            'changes done 12.02.2022 for pocus  add ds_slno and ho_code in the discharge summary url
            strDSSLNO = ""
            strDOCodeforApi = ""
            IPAdmitDt = ""
            DsHoCode = ""
            OpnKey = ""
            Dim dsBll As New CAS.Domain.DischargeSummaryBLL
            ' The discharge summary is looked up by IpNo and DoCode. The doctor code, summary
            ' serial and hospital code written into the URL come from the first summary row, not
            ' from the arguments.
            If visitType = "IP" And IsprogressNoteUrl = False Then
                Dim dtvisits As DataTable = dsBll.GetDischargeSummary(IpNo, "", "", DoCode)
                If (dtvisits.Rows.Count > 0) Then
                    strDSSLNO = IIf(IsDBNull(dtvisits.Rows(0)("DS_SLNO").ToString()), "", dtvisits.Rows(0)("DS_SLNO").ToString())
                    strDOCodeforApi = IIf(IsDBNull(dtvisits.Rows(0)("DO_CODE").ToString()), "", dtvisits.Rows(0)("DO_CODE").ToString())
                    DsHoCode = IIf(IsDBNull(dtvisits.Rows(0)("DSC_MHCODE").ToString()), "", dtvisits.Rows(0)("DSC_MHCODE").ToString())
                    Dim PotalUserBll = New CAS.Domain.PortalUserBLL

                    Dim TblMobAppSettings As DataTable = PotalUserBll.GetMobAppSettings("EMRApp")

                    'changes done 30.09.2022
                    Dim strpasspro = TblMobAppSettings.Rows(0)("MSC_PASSPROTECTED").ToString
                    'changes done 30.09.2022

                    Dim strHostIpaddress = TblMobAppSettings.Rows(0)("MSC_HOSTIPADDRESS").ToString

                    ' This page always requests a PDF print and sends CVSLNO and TRSLNo empty.
                    ' Unlike the other two branches, its Session value is derived from IpNo rather
                    ' than from the visit serial and OPN key.
                    strReportUrl = strHostIpaddress & "EMR/IPDiscahrgeSummaryDynamicView.aspx?"
                    strReportUrl = strReportUrl & "Page=DSAPI"
                    strReportUrl = strReportUrl & "&Pt_No=" & patientId
                    strReportUrl = strReportUrl & "&IpNo=" & IpNo
                    strReportUrl = strReportUrl & "&DoCode=" & strDOCodeforApi
                    strReportUrl = strReportUrl & "&CVSLNO="
                    strReportUrl = strReportUrl & "&TRSLNo="
                    strReportUrl = strReportUrl & "&Pdfprint=" & "Y"
                    strReportUrl = strReportUrl & "&DsSlno=" & strDSSLNO
                    strReportUrl = strReportUrl & "&HoCode=" & DsHoCode
                    strReportUrl = strReportUrl & "&Session=" & genfn.GetHMACSHA256(IpNo, "ElAPISession", True)
                End If
                ' Assigning to the function name sets the return value, and execution then runs on
                ' to End Function. When no summary row was found, the result is the empty
                ' strReportUrl.
                FillReportUrlforLastVisit = strReportUrl
            ElseIf visitType = "IP" And IsprogressNoteUrl = True Then
                'changes done 31.07.2023 EMR Pocus for progress note download
                Dim inpBll As New CAS.Domain.IPConsultBLL
                ' The admission list is filtered by IpNo and patientId. IpNo is then sent as both
                ' VisitNo and IPNO, because an inpatient stay has no separate visit number here.
                Dim dt As DataTable = inpBll.EMR_IPAdmitList(IpNo, "", patientId, 0)
                If (dt.Rows.Count > 0) Then
                    strDOCodeforApi = IIf(IsDBNull(dt.Rows(0)("DO_CODE").ToString()), "", dt.Rows(0)("DO_CODE").ToString())
                    IPAdmitDt = IIf(IsDBNull(dt.Rows(0)("ADMITDATE").ToString()), "", dt.Rows(0)("ADMITDATE").ToString())
                    ' The hospital code comes from session state under HoCode, not from the
                    ' admission row. This branch therefore relies on an earlier call in the same
                    ' session having stored it; a missing entry yields an empty HoCode parameter.
                    DsHoCode = System.Web.HttpContext.Current.Session("HoCode")
                    OpnKey = IIf(IsDBNull(dt.Rows(0)("OPN_KEY").ToString()), "", dt.Rows(0)("OPN_KEY").ToString())
                    Dim PotalUserBllcode = New CAS.Domain.PortalUserBLL

                    Dim TblMobAppSettings As DataTable = PotalUserBllcode.GetMobAppSettings("EMRApp")
                    Dim stpasswordprot = TblMobAppSettings.Rows(0)("MSC_PASSPROTECTED").ToString
                    Dim strHostIpaddress = TblMobAppSettings.Rows(0)("MSC_HOSTIPADDRESS").ToString

                    strReportUrl = strHostIpaddress & "/EMR/TeatmentSummaryPrint.aspx?" & "PT_NO=" & patientId
                    strReportUrl = strReportUrl & "&VisitNo=" & IpNo
                    strReportUrl = strReportUrl & "&IPNO=" & IpNo
                    strReportUrl = strReportUrl & "&DoCode=" & strDOCodeforApi
                    strReportUrl = strReportUrl & "&IpDate=" & IPAdmitDt
                    strReportUrl = strReportUrl & "&Mode=IP"
                    strReportUrl = strReportUrl & "&opn_key=" & OpnKey
                    strReportUrl = strReportUrl & "&PrintFrom=IP"
                    strReportUrl = strReportUrl & "&Callfrom=IPPrint&Cmodule=WI"
                    strReportUrl = strReportUrl & "&Page=APIResultPreview"
                    strReportUrl = strReportUrl & "&HoCode=" & DsHoCode
                    ' IsPasswordProtect passes the MSC_PASSPROTECTED setting straight through to
                    ' the print page.
                    strReportUrl = strReportUrl & "&PrintPDF=Y" & "&IsPasswordProtect=" & stpasswordprot
                    ' The hash input is visitSlNo followed directly by OpnKey, with no separator.
                    ' For example, visit serial 15 and OPN key 27 give the input 1527.
                    strReportUrl = strReportUrl & "&Session=" & genfn.GetHMACSHA256(visitSlNo & OpnKey, "ElAPISession", True)
                End If
                FillReportUrlforLastVisit = strReportUrl
            ElseIf visitType = "OP" And IsprogressNoteUrl = False Then
                Dim POBll = New CAS.Domain.PortalUserBLL
                ' The consultation is looked up by patient id and visit serial. Single quotes in
                ' both values are doubled, which is the form that keeps a quote literal inside an
                ' SQL string.
                Dim dtvisits As DataTable = POBll.consultDetails(patientId.Replace("'", "''"), visitSlNo.Replace("'", "''"))
                If (dtvisits.Rows.Count > 0) Then
                    strDOCodeforApi = IIf(IsDBNull(dtvisits.Rows(0)("DO_CODE").ToString()), "", dtvisits.Rows(0)("DO_CODE").ToString())
                    IPAdmitDt = IIf(IsDBNull(dtvisits.Rows(0)("VisitDate").ToString()), "", dtvisits.Rows(0)("VisitDate").ToString())
                    DsHoCode = IIf(IsDBNull(dtvisits.Rows(0)("mh_code").ToString()), "", dtvisits.Rows(0)("mh_code").ToString())
                    OpnKey = IIf(IsDBNull(dtvisits.Rows(0)("opn_key").ToString()), "", dtvisits.Rows(0)("opn_key").ToString())
                    Dim PotalUserBllcode = New CAS.Domain.PortalUserBLL

                    Dim TblMobAppSettings As DataTable = PotalUserBllcode.GetMobAppSettings("EMRApp")
                    Dim strpasspro = TblMobAppSettings.Rows(0)("MSC_PASSPROTECTED").ToString
                    Dim strHostIpaddress = TblMobAppSettings.Rows(0)("MSC_HOSTIPADDRESS").ToString

                    strReportUrl = strHostIpaddress & "/EMR/TeatmentSummaryPrint.aspx?" & "PT_NO=" & patientId
                    strReportUrl = strReportUrl & "&VisitNo=" & visitSlNo
                    strReportUrl = strReportUrl & "&DoCode=" & strDOCodeforApi
                    ' The visit date is sent as VisitDate and also as both Fdate and Tdate, so the
                    ' printed range is that single day.
                    strReportUrl = strReportUrl & "&VisitDate=" & IPAdmitDt
                    strReportUrl = strReportUrl & "&Tdate=" & IPAdmitDt
                    strReportUrl = strReportUrl & "&Fdate=" & IPAdmitDt
                    strReportUrl = strReportUrl & "&opn_key=" & OpnKey
                    strReportUrl = strReportUrl & "&Page=APIResultPreview"
                    strReportUrl = strReportUrl & "&HoCode=" & DsHoCode
                    strReportUrl = strReportUrl & "&PrintPDF=Y" & "&IsPasswordProtect=" & strpasspro
                    ' The same visitSlNo and OPN key concatenation as the progress-note branch
                    ' feeds the hash. Here the OPN key comes from the consultation row.
                    strReportUrl = strReportUrl & "&Session=" & genfn.GetHMACSHA256(visitSlNo & OpnKey, "ElAPISession", True)
                End If
                FillReportUrlforLastVisit = strReportUrl
            Else
                ' This branch is reached only for the combinations not handled above, and returns
                ' directly instead of assigning to the function name.
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns the lab outlets of one hospital as description and code pairs, after the same
        ''' header token check used by the other endpoints. A missing hospitalCode sets
        ''' InvalidInputParameters and throws, and the catch block keeps that message.
        ''' </summary>
        Public Function GetOutletList(outletListRequest As OutletListRequest) As OutletListResponse Implements IEmrAPI.GetOutletList
            Dim response As New OutletListResponse
            Dim PotalUserBll = New CAS.Domain.MobAppSettingsBLL
            Dim GenFn As New GenFunction
            Dim IsAuthenticate As Boolean = 0
            Dim dtresponse As DataTable = New DataTable
            Try
                ' HttpRequestMessageProperty.Name is the standard key httpRequest, the same
                ' property GetOutPatientList reads through the literal string.
                Dim httpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim usertoken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")

                If IsNothing(usertoken) Then usertoken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D" 'for drtype check - Doctor is default from app.

                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.data = New OutletListWrap

                Dim checkToken As Boolean = ValidateUserToken(usertoken, userId)
                If checkToken = True Then
                    If String.IsNullOrEmpty(outletListRequest.hospitalCode) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw (New Exception(response.errorinfo.message))
                    Else
                        Dim InPatientBll = New Cylaza.Sysatro.CAS.Domain.InPatientBLL
                        ' Single quotes in the hospital code are doubled before the lookup, the
                        ' form that keeps a quote literal inside an SQL string.
                        dtresponse = InPatientBll.GetAllLabOutlets(outletListRequest.hospitalCode.Replace("'", "''"))

                        ' A Nothing table returns an internal error immediately, without the catch
                        ' block. success stays unset and no transaction log entry is written.
                        If IsNothing(dtresponse) Then
                            response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                            Return response
                        Else
                            ' The list is created even when no outlet is found, so the client
                            ' receives an empty array together with success True.
                            response.data.outletList = New List(Of OutletList)
                            If dtresponse.Rows.Count > 0 Then
                                For Each dr As DataRow In dtresponse.Rows
                                    ' Concatenating each column with "" turns database nulls into
                                    ' empty strings instead of failing the mapping.
                                    response.data.outletList.Add(New OutletList With {
                                       .description = dr("BCC_DESC") & "",
                                       .outletCode = dr("OU_CODE") & ""
                                    })
                                Next
                            End If
                            response.success = True
                            response.errorinfo = Nothing
                            Dim transactioLog As New MobappTransactionLog
                            transactioLog.APINAME = "GetOutletList"
                            transactioLog.DO_CODE = ""
                            transactioLog.MH_CODE = outletListRequest.hospitalCode
                            transactioLog.DESCRIPTION = "/v1/inpatient/outlet_list"
                            ' Headers other than userToken are logged as JSON. MH_CODE records the
                            ' requested hospital, and DO_CODE stays blank because no doctor is
                            ' involved.
                            Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(a) Not String.Equals(a, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(a) a, Function(a) httpRequest.Headers(a)))
                            transactioLog.headerData = json
                            MobileapptransactioLog(transactioLog)
                        End If
                    End If
                Else
                    ' An authentication failure sets the error without throwing. The catch block
                    ' is skipped, and data keeps its empty wrapper rather than being cleared.
                    response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                End If
            Catch ex As Exception
                ' An earlier error is kept only when both errorinfo and its message are set.
                ' Otherwise the response gets the generic internal server error, and data is
                ' cleared so no partial list is returned.
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
                GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Finally
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Returns every pick container as description and code pairs after the header token check.
        ''' It takes no request body, so an authentication failure is its only input error.
        ''' </summary>
        Public Function GetPickContainerList() As PickContainerListResponse Implements IEmrAPI.GetPickContainerList
            Dim response As New PickContainerListResponse
            Dim PotalUserBll = New CAS.Domain.MobAppSettingsBLL
            Dim GenFn As New GenFunction
            Dim IsAuthenticate As Boolean = 0
            Dim dtresponse As DataTable = New DataTable
            Try
                Dim httpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim usertoken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")

                If IsNothing(usertoken) Then usertoken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D" 'for drtype check - Doctor is default from app.

                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.data = New PickContainerListWrap

                Dim checkToken As Boolean = ValidateUserToken(usertoken, userId)
                If checkToken = True Then

                    Dim InPatientBll = New Cylaza.Sysatro.CAS.Domain.InPatientBLL
                    ' GetContainers takes no arguments, so every authenticated caller receives the
                    ' same list regardless of hospital or user.
                    dtresponse = InPatientBll.GetContainers()

                    ' A Nothing table yields an internal error returned directly, without a log
                    ' entry. An empty table still counts as success with an empty array.
                    If IsNothing(dtresponse) Then
                        response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return response
                    Else
                        response.data.pickContainerList = New List(Of PickContainerList)
                        If dtresponse.Rows.Count > 0 Then
                            For Each dr As DataRow In dtresponse.Rows
                                response.data.pickContainerList.Add(New PickContainerList With {
                                   .description = dr("PPC_CONTAINER") & "",
                                   .pickContainerCode = dr("PPC_CODE") & ""
                                })
                            Next
                        End If
                        response.success = True
                        response.errorinfo = Nothing
                        Dim transactioLog As New MobappTransactionLog
                        transactioLog.APINAME = "GetPickContainerList"
                        transactioLog.DO_CODE = ""
                        ' Both DO_CODE and MH_CODE are logged blank because the request carries
                        ' neither value.
                        transactioLog.MH_CODE = ""
                        transactioLog.DESCRIPTION = "/v1/inpatient/pick_container_list"
                        Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(a) Not String.Equals(a, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(a) a, Function(a) httpRequest.Headers(a)))
                        transactioLog.headerData = json
                        MobileapptransactioLog(transactioLog)
                    End If
                Else
                    response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                End If
            Catch ex As Exception
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
                GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Finally
            End Try
            Return response
        End Function
        ' changes done 05.09.2023 for pocus pat attachment
        Public Function GetPreviousProcedureRequestList(previousProcedureListRequest As PreviousProcedureListRequest) As PreviousProcedureListResponse Implements IEmrAPI.GetPreviousProcedureRequestList
            ' Lists the earlier procedure requests for one inpatient admission, identified by
            ' patientId and ipNo, with each row's outlet, doctor, date and cancel flag. Validation
            ' failures throw after setting errorinfo, so the catch block returns the
            ' field-specific message.
            Dim response As New PreviousProcedureListResponse
            Dim PotalUserBll = New CAS.Domain.MobAppSettingsBLL
            Dim GenFn As New GenFunction
            Dim IsAuthenticate As Boolean = 0
            Dim dtresponse As DataTable = New DataTable
            Try
                Dim httpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim usertoken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")

                If IsNothing(usertoken) Then usertoken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D" 'for drtype check - Doctor is default from app.

                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.data = New PreviousProcedureListWrap

                Dim checkToken As Boolean = ValidateUserToken(usertoken, userId)
                If checkToken = True Then
                    ' patientId is checked before ipNo. When both are missing, only Invalid
                    ' Patient Id is reported.
                    If String.IsNullOrEmpty(previousProcedureListRequest.patientId) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient Id")
                        Throw (New Exception(response.errorinfo.message))
                    ElseIf String.IsNullOrEmpty(previousProcedureListRequest.ipNo) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw (New Exception(response.errorinfo.message))
                    Else

                        Dim IPProcRequestBll = New Cylaza.Sysatro.CAS.Domain.IPProcRequestBLL
                        ' Single quotes in both keys are doubled before the lookup, and the third
                        ' argument is passed as an empty string.
                        dtresponse = IPProcRequestBll.GetMasterDataByPatientNoandId(previousProcedureListRequest.patientId.Replace("'", "''"), previousProcedureListRequest.ipNo.Replace("'", "''"), "")

                        ' As in the other list endpoints, a Nothing table returns an internal
                        ' error without a log entry, while an empty table returns success with an
                        ' empty list.
                        If IsNothing(dtresponse) Then
                            response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                            Return response
                        Else
                            response.data.previousProcedureList = New List(Of PreviousProcedureList)
                            If dtresponse.Rows.Count > 0 Then
                                For Each dr As DataRow In dtresponse.Rows
                                    ' Every field is mapped as text, with database nulls turned
                                    ' into empty strings. cancelled carries PRC_CANCEL as stored,
                                    ' without converting it to a boolean.
                                    response.data.previousProcedureList.Add(New PreviousProcedureList With {
                                       .slNo = dr("Slno") & "",
                                       .requestNo = dr("ReqNo") & "",
                                       .doctorCode = dr("DoctorCode") & "",
                                       .doctorName = dr("DoctorName") & "",
                                       .procedureDate = dr("ProcedureDate") & "",
                                       .outletCode = dr("OutletCode") & "",
                                       .outletName = dr("OutletName") & "",
                                       .cancelled = dr("PRC_CANCEL") & ""
                                    })
                                Next
                            End If
                            ' success is set only after all rows map without error. A failure
                            ' partway through the loop ends in the catch block with data cleared.
                            response.success = True
                            response.errorinfo = Nothing
                            Dim transactioLog As New MobappTransactionLog
                            transactioLog.APINAME = "GetPreviousProcedureRequestList"
                            transactioLog.DO_CODE = ""
                            transactioLog.MH_CODE = ""
                            transactioLog.DESCRIPTION = "/v1/inpatient/previous_procedure_request_list"
                            Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(a) Not String.Equals(a, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(a) a, Function(a) httpRequest.Headers(a)))
                            transactioLog.headerData = json
                            MobileapptransactioLog(transactioLog)
                        End If
                    End If
                Else
                    response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                End If
            Catch ex As Exception
                ' Same error rule as the other endpoints: a message set by a validation check
                ' survives, and anything else becomes the generic internal server error.
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
                GenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Finally
            End Try
            ' The single exit returns the success response, the authentication failure, or the
            ' error response built in the catch block.
            Return response
        End Function
    End Class
End Namespace

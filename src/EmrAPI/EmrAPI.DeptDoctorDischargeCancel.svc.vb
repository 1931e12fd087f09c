Imports System
Imports System.IO
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.Security.Cryptography
Imports paytm
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core.ExtDto
Imports System.Transactions
Imports Cylaza.Sysatro.CAS.Domain.MobApp
Imports System.ServiceModel.Activation
Imports Razorpay.Api
Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI

    ''' <summary>
    ''' Reads the caller's identity from the WCF request headers, then builds three things for one
    ''' inpatient: whether a discharge summary exists, the department doctors, and the treating
    ''' doctors. For each doctor list, the saved settings rows are merged in by doctor code. The
    ''' response is returned with success True and a transaction log entry written, unless a step
    ''' throws or returns early.
    ''' </summary>
    Public Function GetDeptDoctorList(ByVal deptDoctorList As DeptDoctorList) As DeptDoctorListResponse Implements IEmrAPI.GetDeptDoctorList
        Dim DeptDoctorResponse As New DeptDoctorListResponse()
        Dim objDischargeSummaryBLL As New DischargeSummaryBLL
        Dim genFn As New GenFunction
        Try
            ' The headers come from the raw HTTP request property of the current WCF operation.
            ' They are read here, before validation, because both the token check and the final
            ' log entry depend on them.
            Dim httpRequest As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim UserToken As String = httpRequest.Headers.Item("userToken")
            Dim UserId As String = httpRequest.Headers.Item("userId")
            Dim UserType As String = httpRequest.Headers.Item("userType")
            Dim ClientType As String = httpRequest.Headers.Item("clientType")
            Dim DeviceName As String = httpRequest.Headers.Item("deviceName")
            Dim AppversionName As String = httpRequest.Headers.Item("appVersionName")
            ' Missing headers become empty strings, so ValidateUserToken always receives non-null
            ' arguments.
            If (IsNothing(UserToken)) Then UserToken = ""
            If (IsNothing(UserId)) Then UserId = ""
            ' No data is queried unless ValidateUserToken accepts the token and user pair. On
            ' rejection the method returns the authentication error at the Else branch, without
            ' setting apiVersion and without logging.
            If ValidateUserToken(UserToken, UserId) Then
                If String.IsNullOrEmpty(deptDoctorList.ip_no) Then
                    ' The error info is stored before throwing so that the Catch block keeps this
                    ' specific message instead of replacing it with the generic internal-error
                    ' text.
                    DeptDoctorResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP Number")
                    Throw New Exception(DeptDoctorResponse.errorinfo.message)
                ElseIf String.IsNullOrEmpty(deptDoctorList.mhCode) Then
                    DeptDoctorResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ho Code")
                    Throw New Exception(DeptDoctorResponse.errorinfo.message)
                End If
                ' The summary is looked up by IP number alone, with the other three arguments left
                ' empty. Only the first returned row is examined.
                Dim getDischargeSummary As DataTable = objDischargeSummaryBLL.GetDischargeSummary(deptDoctorList.ip_no, "", "", "")
                If (IsNothing(getDischargeSummary)) Then
                    ' Both a Nothing table and an empty table are treated as "no summary". In that
                    ' case the approval, signing and prepared-doctor fields are left at whatever
                    ' the response object defaults to.
                    DeptDoctorResponse.data.SummaryExists = False
                ElseIf (getDischargeSummary.Rows.Count = 0) Then
                    DeptDoctorResponse.data.SummaryExists = False
                Else
                    DeptDoctorResponse.data.SummaryExists = True
                    ' The flags are inverted. A stored "Y" means the approval has already been
                    ' given, so approval is reported as not enabled. Any other non-null value
                    ' enables it. A DBNull value leaves the flag untouched.
                    If Not IsDBNull(getDischargeSummary.Rows(0).Item("DSC_APPROVAL")) Then
                        If getDischargeSummary.Rows(0).Item("DSC_APPROVAL") = "Y" Then
                            DeptDoctorResponse.data.ApprovalEnabled = False
                        Else
                            DeptDoctorResponse.data.ApprovalEnabled = True
                        End If
                    End If
                    ' Same inversion for sign authorisation: "Y" yields IsSignAuthorised = False,
                    ' and any other non-null value yields True.
                    If Not IsDBNull(getDischargeSummary.Rows(0).Item("DSC_SIGNAUTH")) Then
                        If getDischargeSummary.Rows(0).Item("DSC_SIGNAUTH") = "Y" Then
                            DeptDoctorResponse.data.IsSignAuthorised = False
                        Else
                            DeptDoctorResponse.data.IsSignAuthorised = True
                        End If
                    End If
                    ' The prepared doctor code is copied only when it is neither DBNull nor an
                    ' empty string. Otherwise PREPARED_DOCODE keeps its default.
                    If Not IsDBNull(getDischargeSummary.Rows(0).Item("PREPAREDCODE")) Then
                        If (getDischargeSummary.Rows(0).Item("PREPAREDCODE") <> "") Then
                            DeptDoctorResponse.data.PREPARED_DOCODE = getDischargeSummary.Rows(0).Item("PREPAREDCODE").ToString()
                        End If
                    End If

                End If
                Dim getDepartmentDtls As DataTable = objDischargeSummaryBLL.GetDepartmentDtls(deptDoctorList.ip_no, deptDoctorList.CVSLNO, deptDoctorList.TRSLNo, deptDoctorList.mhCode)
                ' DOCODEEXST is added as an empty column. It stays DBNull for every department
                ' doctor that has no matching settings row, and the "& """ conversion later turns
                ' that into an empty string.
                getDepartmentDtls.Columns.Add("DOCODEEXST")
                Dim gtDepDoctor As DataTable = objDischargeSummaryBLL.GetDepartmentStngs(deptDoctorList.ip_no, deptDoctorList.CVSLNO, deptDoctorList.TRSLNo, deptDoctorList.mhCode)
                ' The RANK column is made writable before the merge loop, because the loop below
                ' overwrites RANK in place with the rank from the settings.
                getDepartmentDtls.Columns("RANK").ReadOnly = False
                ' This is a nested merge: every settings row is compared against every department
                ' row by doctor code. For example, a department row with DO_CODE D1 and a settings
                ' row with MAINDO_CODE D1 and RANK 2 give DOCODEEXST "D1" and RANK 2. If several
                ' settings rows share a code, the last one processed supplies the rank.
                For Each dr As DataRow In gtDepDoctor.Rows
                    For Index As Integer = 0 To getDepartmentDtls.Rows.Count - 1
                        If (getDepartmentDtls.Rows(Index).Item("DO_CODE") = dr.Item("MAINDO_CODE")) Then
                            getDepartmentDtls.Rows(Index).Item("DOCODEEXST") = dr.Item("MAINDO_CODE")
                            getDepartmentDtls.Rows(Index).Item("RANK") = dr.Item("RANK")
                        End If
                    Next
                    gtDepDoctor.NewRow()
                Next
                If IsNothing(getDepartmentDtls) Then
                    DeptDoctorResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return DeptDoctorResponse
                End If
                ' The list is created even when the table has no rows, so callers receive an empty
                ' list rather than Nothing.
                DeptDoctorResponse.data.deptDoctorList = New List(Of Discharge_DeptDoctorLists)
                If getDepartmentDtls.Rows.Count > 0 Then
                    For Each dr As DataRow In getDepartmentDtls.Rows
                        ' Each column is concatenated with an empty string so that DBNull values
                        ' become "" instead of failing the string assignment.
                        DeptDoctorResponse.data.deptDoctorList.Add(New Discharge_DeptDoctorLists() With {
                                             .DP_CODE = dr.Item("DP_CODE") & "",
                                             .DPC_DESC = dr.Item("DPC_DESC") & "",
                                             .MAINDOC_NAME = dr.Item("MAINDOC_NAME") & "",
                                             .DO_CODE = dr.Item("DO_CODE") & "",
                                             .SPC_DESC = dr.Item("SPC_DESC") & "",
                                             .TYPE_HEAD_ASST = dr.Item("TYPE_HEAD_ASST") & "",
                                             .QUAL = dr.Item("QUAL") & "",
                                            .RANK = dr.Item("RANK") & "",
                                             .DOCODEEXST = dr.Item("DOCODEEXST") & ""})
                    Next
                End If
                ' The doctor details table receives two new columns, which are filled by the merge
                ' against the doctor settings below. Unlike the department settings, the settings
                ' query takes no hospital code.
                Dim getDoctorDetails As DataTable = objDischargeSummaryBLL.GetDoctorDetails(deptDoctorList.ip_no, deptDoctorList.CVSLNO, deptDoctorList.TRSLNo, deptDoctorList.mhCode)
                getDoctorDetails.Columns.Add("DOCODEEXST")
                getDoctorDetails.Columns.Add("Rank")
                Dim getSettings As DataTable = objDischargeSummaryBLL.GetDoctorSettings(deptDoctorList.ip_no, deptDoctorList.CVSLNO, deptDoctorList.TRSLNo)
                For Each dr As DataRow In getSettings.Rows
                    ' Matching is by DO_CODE on both sides. A matched doctor gets its own code in
                    ' DOCODEEXST and the setting's rank, so a non-empty DOCODEEXST marks a doctor
                    ' that already has a saved setting.
                    For Y As Integer = 0 To getDoctorDetails.Rows.Count - 1
                        If getDoctorDetails.Rows(Y).Item("DO_CODE") = dr.Item("DO_CODE") Then
                            getDoctorDetails.Rows(Y).Item("DOCODEEXST") = dr.Item("DO_CODE")
                            getDoctorDetails.Rows(Y).Item("Rank") = dr.Item("RANK")
                        End If
                    Next

                    getSettings.NewRow()

                Next
                DeptDoctorResponse.data.doctorList = New List(Of Discharge_DoctorList)
                If getDoctorDetails.Rows.Count > 0 Then
                    For Each dr As DataRow In getDoctorDetails.Rows
                        ' Unmatched doctors come through with an empty DOCODEEXST and an empty
                        ' rank, for the same DBNull-to-string reason as the department list.
                        DeptDoctorResponse.data.doctorList.Add(New Discharge_DoctorList() With {.DO_CODE = dr.Item("DO_CODE") & "",
                                          .DOC_QUAL = dr.Item("DOC_QUAL") & "",
                                          .DOC_NAME = dr.Item("DOC_NAME") & "",
                                        .RANK = dr.Item("RANK") & "",
                                          .DOCODEEXST = dr.Item("DOCODEEXST") & ""})
                    Next
                End If
            Else
                DeptDoctorResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return DeptDoctorResponse
            End If

            ' The version and success flag are set only after both lists are built. Any exception
            ' above leaves success at False through the Catch block.
            DeptDoctorResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            DeptDoctorResponse.success = True

            Dim transactionLog As New MobappTransactionLog()

            transactionLog.APINAME = "GetDeptDoctorList"

            transactionLog.DO_CODE = ""

            transactionLog.MH_CODE = deptDoctorList.mhCode

            transactionLog.DESCRIPTION = "/v1/inpatient/deptDoctorlist"
            ' The logged header data is every request header except userToken, matched
            ' case-insensitively, serialised as a JSON name-to-value object.
            Dim headerData As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpRequest.Headers(v)))
            transactionLog.headerData = headerData
            ' The transaction log is written only on the successful path. The early returns and
            ' the Catch block do not log a transaction.
            MobileapptransactioLog(transactionLog)
        Catch ex As Exception
            ' A message set by a validation branch is kept. Otherwise a generic internal-error
            ' message is used. In every case the data payload is cleared so a failed call returns
            ' no partial lists.
            If IsNothing(DeptDoctorResponse.errorinfo.message) Then DeptDoctorResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            DeptDoctorResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            DeptDoctorResponse.success = False
            DeptDoctorResponse.data = Nothing
            ' The log line records the declaring type, the method name, the exception message and
            ' the raw request URL, together with the exception object itself.
            genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return DeptDoctorResponse
    End Function
    ''' <summary>
    ''' Validates the caller and the summary identifiers, then asks the discharge summary layer to
    ''' cancel the approval in "CANCEL" mode. It returns one status message, passed through the same
    ''' page window that list endpoints use.
    ''' </summary>
    Public Function CancelDischargeSummaryApproval(ByVal CancelResultRequest As CancelResultRequest) As CancelResultResponse Implements IEmrAPI.CancelDischargeSummaryApproval

        Dim CancelDSanctionResponse As New CancelResultResponse()
        Dim objMobAppSettingsBLL As New MobAppSettingsBLL()
        Dim dtbDischargeListForSummaryApproval As New DataTable()
        Dim genFn As New GenFunction

        Dim strMessage As String = ""
        Dim blnStatus As Boolean = False
        Dim dtStatus As New DataTable
        Try
            Dim httpRequest As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim UserToken As String = httpRequest.Headers.Item("userToken")
            Dim UserId As String = httpRequest.Headers.Item("userId")
            Dim UserType As String = httpRequest.Headers.Item("userType")

            If (IsNothing(UserToken)) Then UserToken = ""
            If (IsNothing(UserId)) Then UserId = ""
            ' A missing userType defaults to "D", unlike GetDeptDoctorList, which leaves it unset.
            If (IsNothing(UserType)) Then UserType = "D"

            ' apiVersion is set before the token check, so authentication failures and validation
            ' errors also report it.
            CancelDSanctionResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            Dim objDischargeSummaryBLL As New DischargeSummaryBLL
            Dim counter As Integer = 0
            Dim pageIndex As Integer = CancelResultRequest.pageIndex
            Dim listCount As Integer = CancelResultRequest.listCount
            If ValidateUserToken(UserToken, UserId) Then

                If String.IsNullOrEmpty(CancelResultRequest.IP_NO) Then
                    CancelDSanctionResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                    Throw New Exception(CancelDSanctionResponse.errorinfo.message)
                ElseIf String.IsNullOrEmpty(CancelResultRequest.DS_SLNO) OrElse
                Not IsNumeric(CancelResultRequest.DS_SLNO) OrElse Convert.ToInt32(CancelResultRequest.DS_SLNO) <= 0 Then
                    CancelDSanctionResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid DS_SLNO")
                    Throw New Exception(CancelDSanctionResponse.errorinfo.message)
                End If

                ' Apart from the fields taken from the request, the DTO carries blanks, Nothing or
                ' False. Null request strings for the prepared, signed and referring doctor are
                ' turned into "" by IIf.
                Dim dischargeDto = New DischargeSummaryDto With {
                            .Description = "",
                            .ColumnName = "",
                            .DisplayDesc = "",
                            .EDate = Nothing,
                            .USCode = CancelResultRequest.US_CODE,
                            .SortOrder = Nothing,
                            .SlNo = Nothing,
                            .Status = "",
                            .DpCode = "",
                            .DisplayDescRpt = "",
                            .SortOrderRpt = Nothing,
                            .Type = "",
                            .DSSlno = CancelResultRequest.DS_SLNO,
                            .Selected = Nothing,
                            .SourceType = "",
                            .TemplateReqd = "",
                            .DeathSumSel = "N",
                            .DisChargeApproval = False,
                            .PreparedDoCode = IIf(IsNothing(CancelResultRequest.PreparedDoCode), "", CancelResultRequest.PreparedDoCode),
                            .ApprovedDocode = "",
                            .ApprovedUserCode = "",
                            .ApprovedDate = Nothing,
                            .ApprCancelDate = Nothing,
                            .ApprCancelUserCode = "",
                            .SignedUserCode = IIf(IsNothing(CancelResultRequest.SignedUserCode), "", CancelResultRequest.SignedUserCode),
                            .SigAuthorisation = False,
                            .DischrgeDate = Nothing,
                            .MainDoctoName = "",
                            .mainDoctCode = "",
                            .spcDesc = "",
                            .Rank = "",
                            .TypeHeadAsst = "",
                            .QualHeadAsst = "",
                            .DepartmentCode = "",
                            .DeptDesc = "",
                            .DoctorName = "",
                            .DoctorCode = "",
                            .DoctorQual = "",
                            .RefDocname = IIf(IsNothing(CancelResultRequest.RefDocname), "", CancelResultRequest.RefDocname),
                            .RefDoCode = IIf(IsNothing(CancelResultRequest.RefDoCode), "", CancelResultRequest.RefDoCode)
                            }
                dtbDischargeListForSummaryApproval.Columns.Add("Status", GetType(String))
                ' The IP, TRSLNO and CVSLNO numbers travel as separate arguments rather than
                ' inside the DTO. The returned Boolean alone decides which status message is
                ' produced.
                If objDischargeSummaryBLL.SaveorCancelDischargeApproval(dischargeDto, "CANCEL", CancelResultRequest.IP_NO, CancelResultRequest.TRSLNO, CancelResultRequest.CVSLNO) Then
                    blnStatus = True
                Else
                    blnStatus = False
                End If
                ' Exactly one status row is added on either outcome. A failed cancel therefore
                ' still continues on to build the result list and write the transaction log, but
                ' with success False and an error set.
                If (blnStatus = True) Then
                    dtbDischargeListForSummaryApproval.Rows.Add("Successfully canceled your approval")
                    CancelDSanctionResponse.success = True
                    ' errorinfo is cleared on success. This is why the Catch block checks for a
                    ' Nothing errorinfo before reading its message.
                    CancelDSanctionResponse.errorinfo = Nothing
                Else
                    dtbDischargeListForSummaryApproval.Rows.Add("Check your input fields")
                    CancelDSanctionResponse.success = False
                    CancelDSanctionResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Failed To Cancel Data.")
                End If
                If (dtbDischargeListForSummaryApproval.Rows.Count > 0) Then

                    ' Rows are numbered from 1 in a new Slno column so that the page filter can
                    ' select by position.
                    dtbDischargeListForSummaryApproval.Columns.Add("Slno")

                    For Each dr As DataRow In dtbDischargeListForSummaryApproval.Rows
                        counter += 1
                        dr("Slno") = counter
                    Next

                    ' A row is kept when its Slno lies in the range from pageIndex times
                    ' listCount, exclusive, to (pageIndex + 1) times listCount, inclusive. With
                    ' pageIndex 0 and listCount 10, rows 1 to 10 qualify, so the single status row
                    ' is returned. With pageIndex 1, or with listCount 0, nothing qualifies and
                    ' dtStatus stays the empty table created at the start.
                    If (dtbDischargeListForSummaryApproval.AsEnumerable().Where(Function(row) Convert.ToInt32(row("Slno")) > (pageIndex * listCount) AndAlso Convert.ToInt32(row("Slno")) <= ((pageIndex + 1) * listCount)).Count > 0) Then
                        dtStatus = dtbDischargeListForSummaryApproval.AsEnumerable().Where(Function(row) Convert.ToInt32(row("Slno")) > (pageIndex * listCount) AndAlso Convert.ToInt32(row("Slno")) <= ((pageIndex + 1) * listCount)).CopyToDataTable()
                    End If
                End If
                If IsNothing(dtStatus) Then
                    CancelDSanctionResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return CancelDSanctionResponse
                End If

                ' When the page window excluded the status row, dtStatus has no rows and the
                ' result list is returned empty.
                CancelDSanctionResponse.data.result = New List(Of ListResult)
                For Each dr As DataRow In dtStatus.Rows
                    CancelDSanctionResponse.data.result.Add(New ListResult() With {
                 .Lresult = dr.Item("Status").ToString()
                  })
                Next

                Dim transactionLog As New MobappTransactionLog()
                transactionLog.APINAME = "CancelDischargeSummaryApproval"
                transactionLog.DO_CODE = ""
                transactionLog.MH_CODE = ""
                transactionLog.DESCRIPTION = "/v1/inpatient/discharge_summary_Cancel"
                ' As in the department endpoint, every header except userToken is serialised into
                ' the log. Here no hospital code is recorded.
                Dim headerData As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).
    ToDictionary(Function(k) k, Function(v) httpRequest.Headers(v)))
                transactionLog.headerData = headerData
                MobileapptransactioLog(transactionLog)
            Else
                CancelDSanctionResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return CancelDSanctionResponse
            End If
        Catch ex As Exception
            ' Both a Nothing errorinfo (left by the success branch) and a missing message fall
            ' back to the generic internal-error text. A validation message is kept.
            If IsNothing(CancelDSanctionResponse.errorinfo) OrElse IsNothing(CancelDSanctionResponse.errorinfo.message) Then CancelDSanctionResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            CancelDSanctionResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            CancelDSanctionResponse.success = False
            CancelDSanctionResponse.data = Nothing
            genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return CancelDSanctionResponse
    End Function
    ''' <summary>
    ''' Builds the PACS viewer address for a patient from the hospital settings and returns it as a
    ''' string. On any failure it returns an empty string, since the link is only assigned as the
    ''' last step of the Try block.
    ''' </summary>
    Private Function PACResultView(ByVal PACResultRequest As PACResultRequest) As String

        Dim DoctorNotes As New PACResultRequestResponse()
        Dim objMobAppSettingsBLL As New MobAppSettingsBLL()
        Dim genFn As New GenFunction
        Dim objHospitalSettings As New HospitalSettingsDto()
        Dim objSettingsBLL As New SettingsBLL()
        Dim dtStngs As String
        Dim pacslink As String = ""
        Dim dtRes As New DataTable
        Dim cntr As Integer = 0
        Try

            Dim httpRequest As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
            Dim UserToken As String = httpRequest.Headers.Item("userToken")
            Dim UserId As String = httpRequest.Headers.Item("userId")
            Dim UserType As String = httpRequest.Headers.Item("userType")

            If (IsNothing(UserToken)) Then UserToken = ""
            If (IsNothing(UserId)) Then UserId = ""


            ' HO_Code is checked and written to the session before PT_No is checked, so the
            ' session value is set even when the patient number then fails validation.
            If String.IsNullOrEmpty(PACResultRequest.HO_Code) Then
                DoctorNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                Throw New Exception(DoctorNotes.errorinfo.message)
            End If
            HttpContext.Current.Session("hoCode") = PACResultRequest.HO_Code
            If String.IsNullOrEmpty(PACResultRequest.PT_No) Then
                DoctorNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient Number")
                Throw New Exception(DoctorNotes.errorinfo.message)
            End If


            Dim objAppSettings As New AppSettings
            ' The settings are fetched on every call. On a public network, PacsLink is replaced by
            ' the public link in this local settings object before either format is applied.
            objHospitalSettings = objSettingsBLL.GetHospitalSettings()
            If objAppSettings.IsPublicNetwork() Then
                objHospitalSettings.PacsLink = objHospitalSettings.PacsLinkPublic
            End If

            dtStngs = objHospitalSettings.EnablePACSButton

            ' Only "Format-4" appends named PatientID, Username and Password query parameters
            ' taken from the settings, and it uses PT_No untrimmed. Every other format appends the
            ' trimmed patient number directly to the base link: a PT_No of " 123 " adds "123".
            If objHospitalSettings.PacsLinkFormat = "Format-4" Then
                pacslink = objHospitalSettings.PacsLink + "PatientID=" + PACResultRequest.PT_No + "&Username=" + objHospitalSettings.PacsUserName + "&Password=" + objHospitalSettings.PacsPassword
            Else
                pacslink = objHospitalSettings.PacsLink + PACResultRequest.PT_No.ToString().Trim()
            End If
        Catch ex As Exception
            ' The response object only collects error details for the log. The caller of this
            ' function receives just the link string, which is still "" at this point.
            If IsNothing(DoctorNotes.errorinfo.message) Then DoctorNotes.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            DoctorNotes.apiVersion = AssemblyInfo.GetVersionNumber()
            DoctorNotes.success = False
            DoctorNotes.data = Nothing
            genFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return pacslink
    End Function
End Class
End Namespace

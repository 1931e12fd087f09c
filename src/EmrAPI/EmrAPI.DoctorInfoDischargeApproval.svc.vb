Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.IO
Imports System.ServiceModel.Channels
Imports System.Data
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "NewimplementationGetdoctor details"
        ''' <summary>
        ''' Returns one doctor's profile for a hospital. Identity comes from headers and is checked
        ''' first, then the two codes are validated, a doctor login is recorded, the doctor rows are
        ''' loaded and, on success, a transaction log entry is written. Each validation failure sets
        ''' errorinfo before throwing, so the catch block keeps that specific message instead of
        ''' replacing it with the generic one.
        ''' </summary>
        Function GetDoctorDetails(ByVal doctorInfoRequest As DoctorInfoRequest) As Cylaza.Sysatro.RestAPI.EmrAPI.DoctorInfoResponse Implements IEmrAPI.GetDoctorDetails
            Dim resultDoctorInfoResponse As New DoctorInfoResponse()
            Dim APPbll As New MobAppSettingsBLL
            Dim applaunch As New GenFunction
            Dim readmobiledata As Boolean = False
            Dim dtBeanList As New DataTable
            Dim dtBeanList1 As New DataTable
            Dim MenuList As New MenuBLL
            Try
                ' The caller's identity arrives in HTTP headers rather than the request body, and
                ' HttpRequestMessageProperty is how this WCF operation reaches those headers.
                Dim request As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim usertoken As String = request.Headers("userToken")
                Dim userid As String = request.Headers("userId")
                Dim usertype As String = request.Headers("userType")
                ' Missing headers become empty strings so the token check always receives non-null
                ' values. A missing userType defaults to "D".
                If IsNothing(usertoken) Then
                    usertoken = ""
                End If
                If IsNothing(userid) Then
                    userid = ""
                End If
                If IsNothing(usertype) Then
                    usertype = "D"
                End If
                ' apiVersion is set before anything can fail, so authentication failures also
                ' carry it. The catch block sets it again for thrown errors.
                resultDoctorInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                ' An empty DoctorInfo is placed in the response up front, so paths that return
                ' before the lookup still expose a non-null doctorInfo object.
                resultDoctorInfoResponse.data.doctorInfo = New DoctorInfo
                ' A failed token check returns AuthenticationFailed directly without throwing. The
                ' catch block therefore does not run, and no transaction log entry is written for
                ' rejected callers.
                If ValidateUserToken(usertoken, userid) Then
                    Dim EMRAppBLL As New EMRAppBLL
                    ' Hospital code and doctor code are both required; Nothing and "" are rejected
                    ' alike. The thrown exception goes to the catch block, which keeps this
                    ' errorinfo because its message is already set.
                    If String.IsNullOrEmpty(doctorInfoRequest.hospitalCode) Then
                        resultDoctorInfoResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(resultDoctorInfoResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(doctorInfoRequest.doCode) Then
                        resultDoctorInfoResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New Exception(resultDoctorInfoResponse.errorinfo.message)
                    End If
                    Dim isloginAdded As Boolean = True
                    Dim portaluserBLL As New PortalUserBLL
                    ' The login is recorded with the header userId and the request's hospital code
                    ' before the details query runs.
                    isloginAdded = portaluserBLL.AddDoctorLogin(userid, doctorInfoRequest.hospitalCode)
                    ' The details query is keyed by hospital code, doctor code and the header
                    ' userId, not only by the doctor code.
                    dtBeanList1 = EMRAppBLL.GetDoctorDetails(doctorInfoRequest.hospitalCode, doctorInfoRequest.doCode, userid)
                    ' A Nothing table is reported as InternalServerError and returned without
                    ' throwing, so nothing is logged. An empty table still counts as success and
                    ' returns the blank DoctorInfo.
                    If Not IsNothing(dtBeanList1) Then
                        resultDoctorInfoResponse.data.doctorInfo = New DoctorInfo
                        If dtBeanList1.Rows.Count > 0 Then
                            ' Each row replaces doctorInfo, so when several rows come back the
                            ' values of the last row are returned. Appending "" turns DBNull
                            ' columns into empty strings, because VB's & operator treats DBNull as
                            ' an empty string.
                            For Each beanlist As DataRow In dtBeanList1.Rows
                                resultDoctorInfoResponse.data.doctorInfo = New DoctorInfo With {
                                    .doctorCode = beanlist("DO_CODE") & "",
                                    .doctorName = beanlist("DOC_NAME") & "",
                                    .qualification = beanlist("QUALIFICATION") & "",
                                    .department = beanlist("DPC_DESC") & "",
                                    .departmentCode = beanlist("DP_CODE") & "",
                                    .mobile = beanlist("DOC_MOBILE") & "",
                                    .status = beanlist("DOC_STATUS") & "",
                                    .imagepath = beanlist("COMBINED_IMAGEPATH") & ""
                                }
                            Next
                        End If
                        ' errorinfo is cleared so a successful response carries only data.
                        resultDoctorInfoResponse.success = True
                        resultDoctorInfoResponse.errorinfo = Nothing
                        Dim objtrans As New MobappTransactionLog()
                        objtrans.APINAME = "GetDoctorDetails"
                        objtrans.DO_CODE = doctorInfoRequest.doCode
                        objtrans.MH_CODE = doctorInfoRequest.hospitalCode
                        objtrans.DESCRIPTION = "/v1/home/doctor_info"
                        ' Every request header is serialized to JSON for the log. The value of
                        ' userToken, matched case-insensitively, is replaced with "***" so the
                        ' token itself is not written. Example: headers userId=42 and
                        ' userToken=abc are logged as {"userId":"42","userToken":"***"}.
                        Dim headerDetails As String = JsonConvert.SerializeObject((From kv In request.Headers.AllKeys Select kv).ToDictionary(Function(k) k, Function(v) If(String.Equals(v, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(v))))
                        objtrans.headerData = headerDetails
                        ' The log entry is written only on this success path. Authentication,
                        ' validation and null-table outcomes return or throw before reaching it.
                        MobileapptransactioLog(objtrans)
                        Return resultDoctorInfoResponse
                    Else
                        resultDoctorInfoResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return resultDoctorInfoResponse
                    End If

                Else
                    resultDoctorInfoResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return resultDoctorInfoResponse
                End If
            Catch ex As Exception
                ' An errorinfo already set by a validation check is kept. Only an unexpected
                ' exception, which leaves errorinfo unset, gets the generic InternalServerError.
                If IsNothing(resultDoctorInfoResponse.errorinfo) OrElse IsNothing(resultDoctorInfoResponse.errorinfo.message) Then
                    resultDoctorInfoResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                resultDoctorInfoResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                resultDoctorInfoResponse.success = False
                ' data is cleared so a failed response never carries partially filled doctor
                ' details alongside success = False.
                resultDoctorInfoResponse.data = Nothing
                ' The file log records the class and method names through reflection, the
                ' exception message and the raw request URL taken from the current HttpContext.
                applaunch.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Every branch inside the Try returns on its own, so this line is reached only after
            ' the catch block has run.
            Return resultDoctorInfoResponse
        End Function
#End Region

#Region "AddDischargeSummaryApproval"
        ''' <summary>
        ''' Approves a discharge summary for an inpatient admission. It validates identity and four
        ''' required fields, then loads the existing summary by IP number and doctor code. From the
        ''' request it builds one header DTO plus lists of checked departments and checked doctors.
        ''' The three are saved in order, and on success the response data echoes the request back.
        ''' </summary>
        Function AddDischargeSummaryApproval(ByVal dischargeSummaryApprovalRequest As DischargeSummaryApprovalRequest) As Cylaza.Sysatro.RestAPI.EmrAPI.DischargeSummaryApprovalResponse Implements IEmrAPI.AddDischargeSummaryApproval
            Dim result As New DischargeSummaryApprovalResponse()
            Dim APPbll As New MobAppSettingsBLL
            Dim applaunch As New GenFunction
            Dim readmobiledata As Boolean = False
            Dim dtBeanList As New DataTable
            Try
                Dim request As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim usertoken As String = request.Headers("userToken")
                Dim userid As String = request.Headers("userId")
                Dim usertype As String = request.Headers("userType")
                Dim deviceName As String = request.Headers("deviceName")
                Dim appVersionName As String = request.Headers("appVersionName")
                Dim clientType As String = request.Headers("clientType")
                If IsNothing(usertoken) Then
                    usertoken = ""
                End If
                If IsNothing(userid) Then
                    userid = ""
                End If
                If IsNothing(usertype) Then
                    usertype = "D"
                End If
                result.apiVersion = AssemblyInfo.GetVersionNumber()


                ' An authentication failure returns without throwing and without writing a
                ' transaction log entry.
                If ValidateUserToken(usertoken, userid) Then

                    Dim depList As New List(Of DepartmentAddList)
                    Dim docList As New List(Of DoctorAddList)
                    Dim dischargeSummaryDepdocupdate As Boolean
                    Dim dischargeSummaryDto As New DischargeSummaryDto()
                    Dim dischargeSummaryDepdocadd As New List(Of DischargeSummaryDto)
                    Dim dischargeSummaryDepdocedit As New List(Of DischargeSummaryDto)
                    Dim dischargeSummaryBLL As New DischargeSummaryBLL
                    ' The four required inputs are checked in order, and the first failure throws,
                    ' so the caller sees only the first problem. For example, a request missing
                    ' both ipNo and doCode reports "Invalid IP number".
                    If String.IsNullOrEmpty(dischargeSummaryApprovalRequest.ipNo) Then
                        result.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                        Throw New Exception(result.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(dischargeSummaryApprovalRequest.patientId) Then
                        result.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient Id")
                        Throw New Exception(result.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(dischargeSummaryApprovalRequest.doCode) Then
                        result.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New Exception(result.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(dischargeSummaryApprovalRequest.hospitalCode) Then
                        result.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(result.errorinfo.message)
                    End If

                    Dim DSDT As New DataTable
                    Dim disbll As New DischargeSummaryBLL
                    Dim DS_SLNO As String = ""
                    Dim EMP_PREPARED As String = ""

                    ' Single quotes in the lookup keys are doubled, as SQL string literals
                    ' require; an IP number O'1 becomes O''1. When no rows come back, the request
                    ' fails with "Discharge Summary not found.", and only the first row is read
                    ' after that.
                    DSDT = disbll.GetDischargeSummary(dischargeSummaryApprovalRequest.ipNo.Replace("'", "''"), "", "", dischargeSummaryApprovalRequest.doCode.Replace("'", "''"))
                    If DSDT.Rows.Count = 0 Then
                        result.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Discharge Summary not found.")
                        Throw New Exception(result.errorinfo.message)
                    End If
                    ' DBNull columns leave the "" defaults in place. A summary without DS_SLNO
                    ' therefore skips the approval block below.
                    If Not IsDBNull(DSDT.Rows(0)("DS_SLNO")) Then
                        DS_SLNO = DSDT.Rows(0)("DS_SLNO")
                    End If
                    If Not IsDBNull(DSDT.Rows(0)("DSC_EMPPREPARED")) Then
                        EMP_PREPARED = DSDT.Rows(0)("DSC_EMPPREPARED")
                    End If
                    depList = dischargeSummaryApprovalRequest.departmentAddList
                    docList = dischargeSummaryApprovalRequest.doctorAddList
                    ' Only entries with checked = "Y" are kept for saving. If departmentAddList is
                    ' Nothing, For Each throws NullReferenceException, which reaches the caller as
                    ' a generic internal server error.
                    For Each doList As DepartmentAddList In depList

                        Dim dischargeSummary As New DischargeSummaryDto()
                        If doList.checked = "Y" Then
                            dischargeSummary.DepartmentCode = doList.code
                            dischargeSummary.DeptDesc = doList.description
                            dischargeSummary.MainDoctoName = doList.mainDoctorName
                            dischargeSummary.mainDoctCode = doList.mainDoctorCode
                            dischargeSummary.spcDesc = doList.speciality
                            ' A blank rank is stored as "0". Because VB string comparison treats
                            ' Nothing as equal to "", a missing rank also becomes "0".
                            If doList.rank = "" Then
                                dischargeSummary.Rank = "0"
                            Else
                                dischargeSummary.Rank = doList.rank
                            End If
                            dischargeSummary.TypeHeadAsst = doList.typeHeadAsst
                            dischargeSummary.QualHeadAsst = doList.qualHeadAsst

                            dischargeSummaryDepdocadd.Add(dischargeSummary)
                        End If

                    Next
                    ' Doctors are filtered the same way as departments, but these entries carry
                    ' the doctor's name, code and qualification instead of department and
                    ' main-doctor fields.
                    For Each docdoList As DoctorAddList In docList

                        Dim dischargeSummary As New DischargeSummaryDto()
                        If docdoList.checked = "Y" Then
                            dischargeSummary.DoctorName = docdoList.doctorName
                            dischargeSummary.DoctorCode = docdoList.doctorCode
                            dischargeSummary.DoctorQual = docdoList.qualification
                            If docdoList.rank = "" Then
                                dischargeSummary.Rank = "0"
                            Else
                                dischargeSummary.Rank = docdoList.rank
                            End If

                            dischargeSummaryDepdocedit.Add(dischargeSummary)
                        End If
                    Next

                    ' The serial number, the approving, preparing and signing doctor codes,
                    ' EmpPrepared and DisChargeApproval are set only when the existing summary has
                    ' a serial number.
                    If Not DS_SLNO = "" Then
                        dischargeSummaryDto.DSSlno = DS_SLNO
                        If dischargeSummaryApprovalRequest.doCode.Length > 0 Then
                            dischargeSummaryDto.ApprovedDocode = dischargeSummaryApprovalRequest.doCode.Replace("'", "''")
                        Else
                            dischargeSummaryDto.ApprovedDocode = ""
                        End If
                        ' preparedDoCode and verifiedDoCode must be present, because Replace on
                        ' Nothing throws NullReferenceException and the caller then gets a generic
                        ' internal server error. The referral fields below behave the same way.
                        dischargeSummaryDto.PreparedDoCode = dischargeSummaryApprovalRequest.preparedDoCode.Replace("'", "''")
                        dischargeSummaryDto.SignedUserCode = dischargeSummaryApprovalRequest.verifiedDoCode.Replace("'", "''")
                        ' EmpPrepared is "Y" only when a preparer is given and employeeChecked is
                        ' "Y". With a preparer and any other flag it is "N", and with no preparer
                        ' it is "".
                        If Not dischargeSummaryApprovalRequest.preparedDoCode = "" Then
                            dischargeSummaryDto.EmpPrepared = IIf(dischargeSummaryApprovalRequest.employeeChecked = "Y", "Y", "N") 'update prep by condition to the flag EMP PREP
                        Else
                            dischargeSummaryDto.EmpPrepared = ""
                        End If
                        dischargeSummaryDto.DisChargeApproval = True

                    End If
                    dischargeSummaryDto.RefDocname = dischargeSummaryApprovalRequest.referalDocName.Replace("'", "''")
                    ' The check uses Trim, so a whitespace-only referral code is stored as "".
                    If Not dischargeSummaryApprovalRequest.referalDoCode.Trim = "" Then
                        dischargeSummaryDto.RefDoCode = dischargeSummaryApprovalRequest.referalDoCode.Replace("'", "''")
                    Else
                        dischargeSummaryDto.RefDoCode = ""
                    End If
                    ' The discharge date is the server's local current time; the request supplies
                    ' no date.
                    dischargeSummaryDto.DischrgeDate = DateTime.Now
                    dischargeSummaryDto.SigAuthorisation = True


                    ' Three saves run as a chain, all in "UPDATE" mode: the summary header, then
                    ' the checked departments, then the checked doctors. Each runs only if the
                    ' previous one returned True. The flag starts False and becomes True only when
                    ' all three succeed. For example, if the department save returns False, the
                    ' doctors are not saved and the response reports "Failed To Save Data."
                    If dischargeSummaryBLL.SaveorCancelDischargeApproval(dischargeSummaryDto, "UPDATE", dischargeSummaryApprovalRequest.ipNo, "", "") = True Then
                        If dischargeSummaryBLL.SaveDepartmentDetails(dischargeSummaryDepdocadd, dischargeSummaryApprovalRequest.patientId, dischargeSummaryApprovalRequest.ipNo, "", "", "UPDATE") = True Then
                            If dischargeSummaryBLL.SaveDoctorDetails(dischargeSummaryDepdocedit, dischargeSummaryApprovalRequest.patientId, dischargeSummaryApprovalRequest.ipNo, "", "", "UPDATE") = True Then
                                dischargeSummaryDepdocupdate = True
                            Else
                                dischargeSummaryDepdocupdate = False
                            End If
                        End If
                    End If
                    If dischargeSummaryDepdocupdate Then
                        result.data = dischargeSummaryApprovalRequest
                        result.success = True
                        result.errorinfo = Nothing
                    Else
                        result.data = Nothing
                        result.success = False
                        result.errorinfo = SetError(ErrorNumber.InternalServerError, "Failed To Save Data.")
                    End If
                    ' The log entry is written on both the success and the failure outcome of the
                    ' saves, because it follows that branch.
                    Dim objtrans As New MobappTransactionLog()
                    objtrans.APINAME = "AddDischargeSummaryApproval"
                    objtrans.DO_CODE = dischargeSummaryApprovalRequest.doCode
                    objtrans.MH_CODE = dischargeSummaryApprovalRequest.hospitalCode
                    objtrans.DESCRIPTION = "/v1/inpatient/discharge_summary_approval"
                    ' The userToken header value is masked as "***", the same way GetDoctorDetails
                    ' masks it.
                    Dim headerDetails As String = JsonConvert.SerializeObject((From kv In request.Headers.AllKeys Select kv).ToDictionary(Function(k) k, Function(v) If(String.Equals(v, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(v))))
                    objtrans.headerData = headerDetails
                    MobileapptransactioLog(objtrans)
                    Return result
                Else
                    result.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return result
                End If


            Catch ex As Exception
                ' A validation message set before the throw is kept; only unexpected exceptions
                ' get the generic text.
                If IsNothing(result.errorinfo) OrElse IsNothing(result.errorinfo.message) Then
                    result.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                ' After any thrown error the response is reset to a failure state with no data,
                ' and the exception is written to the file log.
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.success = False
                result.data = Nothing
                applaunch.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return result
        End Function
#End Region

    End Class

End Namespace

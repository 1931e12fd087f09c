Imports System.Data
Imports System.Reflection.MethodBase
Imports System.ServiceModel.Channels
Imports System.Web
Imports Cylaza.Sysatro.Cas.Core
Imports Cylaza.Sysatro.Cas.Domain
Imports Cylaza.Sysatro.RestAPI.Authentication
Imports Cylaza.Sysatro.RestAPI.Session
Imports Newtonsoft.Json
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Description
Imports System.ServiceModel.Web
Imports System.Web.HttpContext

Imports System.IO
Imports System.Security.Cryptography

Imports System.Net.Mail
Imports System.Web.HttpBrowserCapabilities
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports paytm
Imports Razorpay.Api
Imports MCPG.CCA.Util
Imports com.awl.MerchantToolKit
Imports System.Web.UI.Page
Imports System.Data.SqlClient
Imports System.Reflection
Imports DotNetIntegrationKit
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports Razorpay

Namespace EmrAPI

    Public Partial Class EmrAPI
        Implements IEmrAPI


        ''' <summary>
        ''' Checks the caller's token, requires a template code, and loads that template's medicines
        ''' through GetAllCommonMedByCode. Each row becomes a request detail line numbered from 1.
        ''' Row values fill the descriptive fields, while the cancel, sale and loose counters start
        ''' at "0" and the pharmacy comes from the request. A transaction log entry is written only
        ''' when the list is built successfully.
        ''' </summary>
        Public Function GetNurseTemplateMedicineList(ByVal nurseTemplateMedicineRequest As NurseTemplateMedicineRequest) As PreviousNurseMedicineDetailsListResponse Implements IEmrAPI.GetNurseTemplateMedicineList

            Dim previousNurseMedicineDetailsListResponse As New PreviousNurseMedicineDetailsListResponse

            Dim MobAppSettingsBLL As New MobAppSettingsBLL
            Dim genFunctions As New GenFunction

            Dim validKey As Boolean = Nothing

            Dim authenticationToken, UserId, usertype As String

            Dim dtNurseMedicine As New DataTable
            Try
                Dim webContext As OperationContext = OperationContext.Current

                ' DirectCast needs the stored property to be an HttpRequestMessageProperty. If it
                ' is not, the cast throws and the Catch returns an internal-server-error response.
                Dim requestProperty As HttpRequestMessageProperty = _
                    DirectCast(webContext.IncomingMessageProperties("httpRequest"), _
                                HttpRequestMessageProperty)

                authenticationToken = requestProperty.Headers("userToken")
                UserId = requestProperty.Headers("userId")
                usertype = requestProperty.Headers("userType")

                ' Missing headers get defaults, so ValidateUserToken is always called with
                ' strings. A missing user type becomes "D".
                If IsNothing(authenticationToken) Then
                    authenticationToken = ""
                End If

                If IsNothing(UserId) Then
                    UserId = ""
                End If

                If IsNothing(usertype) Then
                    usertype = "D"
                End If

                ' The version and an empty data wrapper are set before validation, so an
                ' authentication failure still returns both.
                previousNurseMedicineDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                previousNurseMedicineDetailsListResponse.data = New PreviousNurseMedicineRequestDetailsListWrap
                validKey = ValidateUserToken(authenticationToken, UserId)
                If validKey = True Then

                    ' Validation failures store the error first and then throw. The Catch sees a
                    ' message is already present and keeps it, so the caller gets "Invalid
                    ' Template Code" with success False and data Nothing, and no transaction log
                    ' entry is written.
                    If String.IsNullOrEmpty(nurseTemplateMedicineRequest.templateCode) Then
                        previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Template Code")
                        Throw New Exception(previousNurseMedicineDetailsListResponse.errorinfo.message)
                    End If

                    Dim iPMedicineRequestBLL As New IPMedicineRequestBLL
                    ' Each single quote in the template code is doubled before the value is passed
                    ' on. For example, A'B becomes A''B.
                    dtNurseMedicine = iPMedicineRequestBLL.GetAllCommonMedByCode(nurseTemplateMedicineRequest.templateCode.Replace("'", "''"))

                    ' A Nothing table is returned as an internal server error without throwing, so
                    ' data keeps its empty wrapper and no transaction log entry is written.
                    If IsNothing(dtNurseMedicine) Then
                        previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousNurseMedicineDetailsListResponse
                    End If

                    ' The detail list is created even for a template with no rows, so an empty
                    ' template returns success with an empty list.
                    previousNurseMedicineDetailsListResponse.data.previousNurseMedicineRequestDetails = New List(Of PreviousNurseMedicineRequestDetails)

                    If dtNurseMedicine.Rows.Count > 0 Then
                        ' Line numbers follow the table's row order, starting at 1. Three rows
                        ' give slNo 1, 2 and 3.
                        Dim slno As Integer = 1
                        For Each itemRow As DataRow In dtNurseMedicine.Rows
                            ' Column values are concatenated with "" so DBNull becomes an empty
                            ' string. The cancel, sale and loose counters are fixed at "0" and
                            ' cancelled at "N" because template lines have not been processed yet.
                            ' The pharmacy code and name come from the request, not from the
                            ' table.
                            previousNurseMedicineDetailsListResponse.data.previousNurseMedicineRequestDetails.Add(New PreviousNurseMedicineRequestDetails With
                            {
                                .amount = itemRow("AMOUNT") & "",
                                .billNo = itemRow("BILLNO") & "",
                                .breakable = itemRow("ITC_BREAKABLE") & "",
                                .breakQuantity = itemRow("ITN_BREAKQTY") & "",
                                .cancelled = "N",
                                .cancelledLoose = "0",
                                .cancelQuantity = "0",
                                .edited = itemRow("EDITED") & "",
                                .genericCode = itemRow("GENERICCODE") & "",
                                .genericName = itemRow("GENERIC") & "",
                                .loose = "0",
                                .medicineCode = itemRow("MEDICINECODE") & "",
                                .medicineName = itemRow("MEDICINE") & "",
                                .mrpType = itemRow("ITC_MRPTYPE") & "",
                                .pack = itemRow("ITN_PACK") & "",
                                .pharmacyCode = nurseTemplateMedicineRequest.pharmacyCode,
                                .pharmacyName = nurseTemplateMedicineRequest.pharmacyName,
                                .quantity = itemRow("QTY") & "",
                                .removed = itemRow("REMOVED") & "",
                                .saleLoose = "0",
                                .saleQuantity = "0",
                                .saved = itemRow("SAVED") & "",
                                .slNo = slno,
                                .strip = itemRow("ITN_STRIP") & "",
                                .unitAmount = itemRow("UNITAMOUNT") & ""
                                })
                            slno = slno + 1
                        Next
                    End If

                    previousNurseMedicineDetailsListResponse.success = True
                    previousNurseMedicineDetailsListResponse.errorinfo = Nothing

                    Dim objMobileappLog As New MobappTransactionLog
                    objMobileappLog.APINAME = "GetNurseTemplateMedicineList"
                    objMobileappLog.DO_CODE = ""
                    ' Neither a doctor code nor a hospital code is recorded for this call, because
                    ' the request carries no hospital code.
                    objMobileappLog.MH_CODE = ""
                    objMobileappLog.DESCRIPTION = "/v1/inpatient/nurse_template_medicine_list"
                    ' Every header is logged except the userToken value, which is replaced by
                    ' "***" whatever its letter case.
                    Dim headerData = JsonConvert.SerializeObject(Enumerable.ToDictionary(requestProperty.Headers.AllKeys, Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", requestProperty.Headers(k))))
                    objMobileappLog.headerData = headerData
                    MobileapptransactioLog(objMobileappLog)

                    Return previousNurseMedicineDetailsListResponse
                Else
                    previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return previousNurseMedicineDetailsListResponse
                End If
            Catch ex As Exception
                ' An earlier validation message is kept. Only when none exists is the generic
                ' internal-server-error message used.
                If IsNothing(previousNurseMedicineDetailsListResponse.errorinfo) OrElse IsNothing(previousNurseMedicineDetailsListResponse.errorinfo.message) Then
                    previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousNurseMedicineDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                previousNurseMedicineDetailsListResponse.success = False
                previousNurseMedicineDetailsListResponse.data = Nothing
                ' The file log entry combines the type and method names, the exception message and
                ' the raw request URL. It relies on HttpContext.Current being available.
                genFunctions.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                            MethodBase.GetCurrentMethod().Name & _
                                            " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            Return previousNurseMedicineDetailsListResponse
        End Function

        ''' <summary>
        ''' Saves a nurse medicine request. The method checks the token and the required request
        ''' fields, then checks each line for quantities still waiting to be billed. It builds one
        ''' header DTO plus one DTO per line, derives the header's edited, removed and saved flags
        ''' from the lines, and hands everything to SaveMedicineRequest. A returned value of "False"
        ''' is reported as an internal server error; any other value counts as success. In both
        ''' cases the request itself is echoed back as data.
        ''' </summary>
        Public Function AddMedicineRequest(ByVal nurseMedicineAddListRequest As NurseMedicineAddListRequest) As NurseMedicineAddListResponse Implements IEmrAPI.AddMedicineRequest
            Dim addMedicineListResponse As New NurseMedicineAddListResponse
            Dim MobAppSettingsBLL As New MobAppSettingsBLL
            Dim genFunctions As New GenFunction
            Dim validKey As Boolean = Nothing

            Dim authenticationToken, UserId, usertype As String
            Dim MedReqNo As String
            Dim listIPPrevious As New List(Of PreviousNurseMedicineRequestDetails)
            Dim dto As New ProcedureRequestDto
            Dim editedList As New ArrayList
            Dim removeList As New ArrayList
            Dim saveList As New ArrayList
            Dim procRequestBLL As New IPProcRequestBLL
            Dim medRequestDto As New IPMedicineRequestDto
            Dim medRequestList As New List(Of IPMedicineRequestDto)
            Dim iPMedicineRequestBLL As New IPMedicineRequestBLL
            Dim CASettingsBLL As New CASettingsBLL
            Dim ipNursingNotesBLL As New IPNursingNotesBLL

            Try
                Dim webContext As OperationContext = OperationContext.Current
                Dim requestProperty As HttpRequestMessageProperty = DirectCast(webContext.IncomingMessageProperties("httpRequest"),
                HttpRequestMessageProperty)
                authenticationToken = requestProperty.Headers("userToken")
                UserId = requestProperty.Headers("userId")
                usertype = requestProperty.Headers("userType")
                If IsNothing(authenticationToken) Then authenticationToken = ""
                If IsNothing(UserId) Then UserId = ""
                If IsNothing(usertype) Then usertype = "D"

                addMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber

                validKey = ValidateUserToken(authenticationToken, UserId)
                If validKey = True Then
                    Dim inPatientBLL As New InPatientBLL
                    ' higherCount starts at 1 and becomes each line's SaveOrder, so lines are
                    ' saved in the order they arrive in the request.
                    Dim higherCount As Integer = 1
                    Dim procedureRequestDtoList As New List(Of ProcedureRequestDto)

                    ' The user code is stored in the session before the input checks. The session
                    ' values therefore remain set even when a later check rejects the request.
                    HttpContext.Current.Session("UserCode") = UserId

                    ' The checks run in a fixed order: hospital, doctor, patient, IP number,
                    ' pharmacy, then items. The first failure decides the returned message, and it
                    ' is preserved through the throw by the Catch.
                    If String.IsNullOrEmpty(nurseMedicineAddListRequest.hospitalCode) Then
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                    Else
                        HttpContext.Current.Session("HoCode") = nurseMedicineAddListRequest.hospitalCode
                    End If

                    If String.IsNullOrEmpty(nurseMedicineAddListRequest.doCode) Then
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseMedicineAddListRequest.patientId) Then
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient Id")
                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseMedicineAddListRequest.ipNo) Then
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseMedicineAddListRequest.pharmacyCode) Then
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Pharmacy Code")
                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                    End If

                    ' An empty item list is rejected with its own message. A Nothing list instead
                    ' fails on .Count and is reported as the generic internal server error.
                    If nurseMedicineAddListRequest.nurseMedicineDetailsList.Count = 0 Then
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "No Medicine Items Found.")
                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                    End If

                    medRequestDto.PatientNo = nurseMedicineAddListRequest.patientId
                    medRequestDto.DoCode = nurseMedicineAddListRequest.doCode
                    medRequestDto.PhCode = nurseMedicineAddListRequest.pharmacyCode
                    medRequestDto.IPNo = nurseMedicineAddListRequest.ipNo
                    medRequestDto.CancelReason = nurseMedicineAddListRequest.cancelReason
                    medRequestDto.ReqNo = nurseMedicineAddListRequest.requestNo
                    medRequestDto.MedRemarks = ""
                    medRequestDto.paymentMode = nurseMedicineAddListRequest.paymentMode
                    ' The outlet code is looked up from the IP number, with single quotes doubled,
                    ' and stored on the header DTO.
                    medRequestDto.OUCode = ipNursingNotesBLL.GetOutLetCode(nurseMedicineAddListRequest.ipNo.Replace("'", "''"))
                    medRequestDto.UserCode = UserId
                    medRequestDto.PriorityStat = nurseMedicineAddListRequest.priority
                    medRequestDto.DisReqStat = nurseMedicineAddListRequest.dischargeAdvice
                    medRequestDto.MultiHospitalCode = nurseMedicineAddListRequest.hospitalCode


                    ' The loop works directly on the list supplied in the request.
                    listIPPrevious = nurseMedicineAddListRequest.nurseMedicineDetailsList


                    ' Lines whose saved value is empty or Nothing (Nothing compares equal to "" in
                    ' Visual Basic) or numerically zero are checked for an unbilled quantity. A
                    ' line is rejected when DRN_QTY exceeds DRN_SALEQTY plus DRN_CANCELQTY. For
                    ' example, 10 against 6 + 2 is rejected as "<description> is Pending to Bill",
                    ' while 8 against 6 + 2 passes. If any of the three columns is null, the check
                    ' is skipped.
                    For Each value In listIPPrevious
                        If value.saved = "" Then
                            Dim dtMedCountsSaved As DataTable = iPMedicineRequestBLL.GetMedicinceCounts(If(value.medicineCode Is Nothing, Nothing, value.medicineCode.Replace("'", "''")), nurseMedicineAddListRequest.ipNo.Replace("'", "''"))
                            If dtMedCountsSaved.Rows.Count > 0 Then
                                If Not IsDBNull(dtMedCountsSaved.Rows(0)("DRN_QTY")) AndAlso Not IsDBNull(dtMedCountsSaved.Rows(0)("DRN_SALEQTY")) AndAlso Not IsDBNull(dtMedCountsSaved.Rows(0)("DRN_CANCELQTY")) Then
                                    If dtMedCountsSaved.Rows(0)("DRN_QTY") > dtMedCountsSaved.Rows(0)("DRN_SALEQTY") + dtMedCountsSaved.Rows(0)("DRN_CANCELQTY") Then
                                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "" & dtMedCountsSaved.Rows(0)("ITC_DESC").ToString() & " is Pending to Bill")
                                        Throw New Exception(addMedicineListResponse.errorinfo.message)
                                    End If
                                End If
                            End If
                        Else
                            ' CDbl throws for a non-numeric saved value such as "yes", and the
                            ' request then fails with the generic internal server error. Lines
                            ' with a non-zero saved value skip the pending-bill check.
                            If CDbl(value.saved) = 0 Then
                                Dim dtMedCounts As DataTable = iPMedicineRequestBLL.GetMedicinceCounts(If(value.medicineCode Is Nothing, Nothing, value.medicineCode.Replace("'", "''")), nurseMedicineAddListRequest.ipNo.Replace("'", "''"))
                                If dtMedCounts.Rows.Count > 0 Then
                                    If Not IsDBNull(dtMedCounts.Rows(0)("DRN_QTY")) AndAlso Not IsDBNull(dtMedCounts.Rows(0)("DRN_SALEQTY")) AndAlso Not IsDBNull(dtMedCounts.Rows(0)("DRN_CANCELQTY")) Then
                                        If dtMedCounts.Rows(0)("DRN_QTY") > dtMedCounts.Rows(0)("DRN_SALEQTY") + dtMedCounts.Rows(0)("DRN_CANCELQTY") Then
                                            addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "" & dtMedCounts.Rows(0)("ITC_DESC").ToString() & " is Pending to Bill")
                                            Throw New Exception(addMedicineListResponse.errorinfo.message)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        Dim medRequestDtoForeach As New IPMedicineRequestDto
                        medRequestDtoForeach.MedicineCode = value.medicineCode


                        ' When looseStatus is "Y", empty quantity and loose values become "0" and
                        ' a zero quantity is accepted. Otherwise Val reads the leading number, so
                        ' "3x" gives 3 and "x" gives 0, and a zero quantity is rejected with the
                        ' medicine name.
                        If nurseMedicineAddListRequest.looseStatus = "Y" Then
                            medRequestDtoForeach.Qty = IIf(value.quantity = "", "0", value.quantity)
                            medRequestDtoForeach.Loose = IIf(value.loose = "", "0", value.loose)
                        Else
                            medRequestDtoForeach.Qty = Val(value.quantity)
                            If medRequestDtoForeach.Qty = 0 Then
                                addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Set Quantity Greater Than 0 for " & value.medicineName & "")
                                Throw New Exception(addMedicineListResponse.errorinfo.message)
                            End If
                        End If

                        medRequestDtoForeach.PhCode = value.pharmacyCode
                        ' Convert.ToSingle throws for an empty or non-numeric unit amount, which
                        ' turns into the generic internal-server-error response.
                        medRequestDtoForeach.UnitAmount = Convert.ToSingle(value.unitAmount)
                        medRequestDtoForeach.SaveOrder = higherCount
                        ' Edited and removed are true only when Val gives exactly 1, while saved
                        ' is true for any non-zero value. A line sent with "2" for each is
                        ' therefore not edited, not removed, but saved.
                        medRequestDtoForeach.IsEdited = IIf(Val(value.edited) = 1, True, False)
                        medRequestDtoForeach.IsRemoved = IIf(Val(value.removed) = 1, True, False)
                        medRequestDtoForeach.IsSaved = IIf(Val(value.saved) = 0, False, True)
                        medRequestDtoForeach.MultiHospitalCode = nurseMedicineAddListRequest.hospitalCode
                        ' Only a bill number of exactly "N" marks the line as not billed. Any
                        ' other text, including "" or Nothing, marks it as billed.
                        medRequestDtoForeach.IsBilled = IIf(value.billNo = "N", False, True)
                        ' A removed line needs a cancellation reason. Because Nothing compares
                        ' equal to "", a missing reason is rejected the same way as an empty one.
                        If medRequestDtoForeach.IsRemoved = True And nurseMedicineAddListRequest.cancelReason = "" Then
                            addMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Enter Reason for Cancellation")
                            Throw New Exception(addMedicineListResponse.errorinfo.message)
                        End If
                        medRequestDtoForeach.ReqNo = nurseMedicineAddListRequest.requestNo
                        ' These ArrayLists serve only as counters; their Count decides the header
                        ' flags after the loop.
                        If medRequestDtoForeach.IsEdited = True Then
                            editedList.Add(1)

                        End If
                        If medRequestDtoForeach.IsRemoved = True Then
                            removeList.Add(1)

                        End If
                        If medRequestDtoForeach.IsSaved = True Then
                            saveList.Add(1)
                        End If


                        medRequestList.Add(medRequestDtoForeach)
                        higherCount = higherCount + 1

                    Next


                    ' The header is marked edited or removed when at least one line is. For
                    ' example, one removed line among five sets IsRemoved on the header.
                    If editedList.Count > 0 Then
                        medRequestDto.IsEdited = True
                    Else
                        medRequestDto.IsEdited = False
                    End If
                    If removeList.Count > 0 Then
                        medRequestDto.IsRemoved = True
                    Else
                        medRequestDto.IsRemoved = False
                    End If
                    ' IsSaved on the header is only ever set to True here. When no line is saved,
                    ' it keeps whatever value the DTO already holds.
                    If saveList.Count > 0 Then
                        medRequestDto.IsSaved = True
                    End If

                    ' The header DTO, the per-line DTOs and two empty strings go to
                    ' SaveMedicineRequest. The returned request number is compared only against
                    ' "False" and is not put into the response.
                    MedReqNo = iPMedicineRequestBLL.SaveMedicineRequest(medRequestDto, medRequestList, "", "")

                    If MedReqNo <> "False" Then
                        addMedicineListResponse.data = nurseMedicineAddListRequest
                        addMedicineListResponse.success = True
                        addMedicineListResponse.errorinfo = Nothing

                    Else
                        ' A failed save is not thrown. The request is still echoed as data with
                        ' success False, and the transaction log entry below is still written.
                        addMedicineListResponse.data = nurseMedicineAddListRequest
                        addMedicineListResponse.success = False
                        addMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    End If


                    ' The log entry records the doctor, the user and the hospital codes, and is
                    ' written whether the save succeeded or not.
                    Dim objMobileappLog As New MobappTransactionLog
                    objMobileappLog.APINAME = "AddMedicineRequest"
                    objMobileappLog.DO_CODE = nurseMedicineAddListRequest.doCode
                    objMobileappLog.US_CODE = UserId
                    objMobileappLog.MH_CODE = nurseMedicineAddListRequest.hospitalCode
                    objMobileappLog.DESCRIPTION = "/v1/inpatient/add_medicine_request"
                    Dim headerData = JsonConvert.SerializeObject(Enumerable.ToDictionary(requestProperty.Headers.AllKeys, Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", requestProperty.Headers(k))))
                    objMobileappLog.headerData = headerData
                    MobileapptransactioLog(objMobileappLog)
                    Return addMedicineListResponse
                Else
                    addMedicineListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return addMedicineListResponse
                End If
            Catch ex As Exception
                ' Validation messages stored before a throw are kept, so callers see messages such
                ' as "Invalid Ip No" rather than the generic error.
                If IsNothing(addMedicineListResponse.errorinfo) OrElse IsNothing(addMedicineListResponse.errorinfo.message) Then
                    addMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                addMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                addMedicineListResponse.success = False
                addMedicineListResponse.data = Nothing
                ' Besides the exception object, the file log entry records the type and method
                ' names, the exception message and the raw request URL.
                genFunctions.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                            MethodBase.GetCurrentMethod().Name & _
                                            " , Exception: " & ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End Try
            Return addMedicineListResponse
        End Function


    End Class
End Namespace

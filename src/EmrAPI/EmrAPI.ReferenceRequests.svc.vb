Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Newtonsoft.Json

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Handles doctor reference requests for patients through three authenticated endpoints:
        ''' listing earlier references, saving new ones and cancelling one. Each reads userToken,
        ''' userId and userType from the incoming HTTP request, checks them with ValidateUserToken,
        ''' validates the body and calls EMRAppBLL or ReferenceBLL. Saving and cancelling put the
        ''' hospital code into the ASP.NET session under "HoCode" before calling the business layer.
        ''' Successful paths write a transaction log whose header JSON leaves out userToken;
        ''' exceptions keep any error already set, otherwise fall back to a generic one, and are
        ''' written to the log file.
        ''' </summary>
        Public Function previousReferenceList(previousrefRequest As previousReferenceListRequest) As previousReferenceListResponse Implements IEmrAPI.previousReferenceList
            Dim previousrefresponse As New previousReferenceListResponse
            Dim displaydata As New DataTable
            Dim isValidtocken As Boolean = False
            Dim emrappbll As New EMRAppBLL
            Dim checkstring As String = ""
            Dim currentdate As Date
            Dim strDateTime As String
            Dim gennfunc As New GenFunction
            Try
                Dim userToken As String
                Dim requestHeader = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                userToken = requestHeader.Headers("userToken")
                Dim userId As String = requestHeader.Headers("userId")
                Dim userType As String = requestHeader.Headers("userType")
                ' Missing headers become empty strings, and userType defaults to "D", before the
                ' token check.
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                ' Set before authentication so every outcome carries the API version.
                previousrefresponse.apiVersion = AssemblyInfo.GetVersionNumber
                If (ValidateUserToken(userToken, userId)) Then
                    ' Comparing with "" also matches Nothing in VB, so a missing or empty patient,
                    ' hospital or doctor code is rejected; the first failing field sets the error,
                    ' which the catch keeps.
                    If previousrefRequest.patientId = "" Then
                        previousrefresponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient Id")
                        Throw (New System.Exception(previousrefresponse.errorinfo.message))
                    ElseIf previousrefRequest.hospitalCode = "" Then
                        previousrefresponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw (New System.Exception(previousrefresponse.errorinfo.message))
                    ElseIf previousrefRequest.doCode = "" Then
                        previousrefresponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw (New System.Exception(previousrefresponse.errorinfo.message))
                    Else
                        ' check selects the row shape: blank, missing or "APICall" gives the
                        ' detailed form, and "fromMenuCall" gives the short form. Any other value
                        ' leaves checkstring empty, so neither mapping loop runs and a non-empty
                        ' result still returns success with no items.
                        If previousrefRequest.check = "APICall" Or previousrefRequest.check = "" Then
                            checkstring = "APICall"
                        End If
                        If previousrefRequest.check = "fromMenuCall" Then
                            checkstring = "fromMenuCall"
                        End If
                        ' The fourth argument is passed as Nothing and the last two as empty
                        ' strings; dpCode is forwarded as sent.
                        displaydata = emrappbll.GetReferenceItems(previousrefRequest.patientId, previousrefRequest.hospitalCode, previousrefRequest.doCode, Nothing, previousrefRequest.dpCode, checkstring, "", "")
                        If displaydata.Rows.Count > 0 Then
                            If checkstring = "APICall" Then
                                For Each dr As DataRow In displaydata.Rows
                                    Dim datalist As New previousReferenceList
                                    ' The request-to date is parsed from dd/MM/yyyy text into
                                    ' currentdate, which is declared outside the loop and reused
                                    ' for each row.
                                    gennfunc.ConvertToDate(dr("vreqtodate"), currentdate, "dd/MM/yyyy")
                                    With datalist
                                        ' Each text column maps DBNull to an empty string;
                                        ' RefReason and RefNote both take visitremarks, so they
                                        ' carry the same text.
                                        .refSlno = CStr(IIf(IsDBNull(dr("VREQSLNO")), "", dr("VREQSLNO")))
                                        .RefDate = currentdate
                                        .RefDocTo = CStr(IIf(IsDBNull(dr("doctortoname")), "", dr("doctortoname")))
                                        .RefDocFrom = CStr(IIf(IsDBNull(dr("doctorbyname")), "", dr("doctorbyname")))
                                        .RefReason = CStr(IIf(IsDBNull(dr("visitremarks")), "", dr("visitremarks")))
                                        .RefReqAs = CStr(IIf(IsDBNull(dr("reqtype")), "", dr("reqtype")))
                                        .RefReqType = CStr(IIf(IsDBNull(dr("visittype")), "", dr("visittype")))
                                        .RefNote = CStr(IIf(IsDBNull(dr("visitremarks")), "", dr("visitremarks")))
                                        .RefDep = CStr(IIf(IsDBNull(dr("docdeptdesc")), "", dr("docdeptdesc")))
                                    End With
                                    previousrefresponse.data.previousReferenceList.Add(datalist)
                                Next
                            ElseIf checkstring = "fromMenuCall" Then
                                ' The menu form fills only the date and the two doctor names.
                                For Each dr As DataRow In displaydata.Rows
                                    Dim datalist As New previousReferenceList
                                    gennfunc.ConvertToDate(dr("vreqtodate"), currentdate, "dd/MM/yyyy")
                                    With datalist
                                        .RefDate = currentdate
                                        .RefDocTo = CStr(IIf(IsDBNull(dr("doctortoname")), "", dr("doctortoname")))
                                        .RefDocFrom = CStr(IIf(IsDBNull(dr("doctorbyname")), "", dr("doctorbyname")))
                                    End With
                                    previousrefresponse.data.previousReferenceList.Add(datalist)
                                Next
                            End If
                            previousrefresponse.success = True
                            previousrefresponse.errorinfo = Nothing
                        Else
                            previousrefresponse.success = False
                            previousrefresponse.data = Nothing
                        End If

                        Dim mtlog As New MobappTransactionLog
                        mtlog.APINAME = "previousReferenceList"
                        mtlog.DO_CODE = previousrefRequest.doCode
                        mtlog.MH_CODE = previousrefRequest.hospitalCode
                        mtlog.DESCRIPTION = "/v1/inpatient/previousReferenceList"
                        strDateTime = JsonConvert.SerializeObject(requestHeader.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestHeader.Headers(k)))
                        mtlog.headerData = strDateTime
                        MobileapptransactioLog(mtlog)

                    End If
                    ' Validation exceptions skip this Return and reach the final one through the
                    ' catch block.
                    Return previousrefresponse
                Else
                    previousrefresponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return previousrefresponse
                End If
            Catch ex As Exception
                If IsNothing(previousrefresponse.errorinfo) OrElse IsNothing(previousrefresponse.errorinfo.message) Then
                    previousrefresponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousrefresponse.apiVersion = AssemblyInfo.GetVersionNumber
                previousrefresponse.success = False
                previousrefresponse.data = Nothing
                gennfunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return previousrefresponse
        End Function


        ''' <summary>
        ''' Builds one ReferenceDto per item in the request's referencerequest list, with every item
        ''' sharing the patient, IP number, hospital, requesting doctor and edit serial. It then
        ''' saves them all, together with an OpConsultDto, through one ReferenceBLL.Save call under
        ''' module code "WI".
        ''' </summary>
        Public Function saveReferenceRequest(saveReferenceRequests As saveReferenceRequest) As saveReferenceResponse Implements IEmrAPI.saveReferenceRequest
            Dim saveReferenceRes As New saveReferenceResponse
            Dim IsValid As Boolean = False
            Dim strDateTime As String
            Dim gennfunc As New GenFunction
            Dim issuelistDT As New DataTable
            Dim refLst As New List(Of Cylaza.Sysatro.CAS.Core.ReferenceDto)
            Dim refDto As Cylaza.Sysatro.CAS.Core.ReferenceDto
            Dim VisiReqToDate As Date
            Dim strIPConsultBLL As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL
            Dim IpSetDt As New HospitalSettingsDto
            Dim setBll As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
            Dim OpConsultDTO As New Cylaza.Sysatro.CAS.Core.OpConsultDto
            Dim refBll As New ReferenceBLL

            Try
                Dim Token As String
                Dim requestHeader = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Token = requestHeader.Headers("userToken")
                Dim userId As String = requestHeader.Headers("userId")
                Dim userType As String = requestHeader.Headers("userType")
                If IsNothing(Token) Then Token = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                saveReferenceRes.apiVersion = AssemblyInfo.GetVersionNumber
                saveReferenceRes.data = New savereference
                If (ValidateUserToken(Token, userId)) Then

                    ' Hospital settings are read once and steer both the target-hospital rule and
                    ' the same-day cancel-state rule inside the loop.
                    IpSetDt = setBll.GetHospitalSettings
                    Dim ReferenceRequestListDataList As List(Of ReferenceRequestList) = New List(Of ReferenceRequestList)
                    ' These three checks run in order, and the first blank field stops the
                    ' request.
                    If String.IsNullOrEmpty(saveReferenceRequests.patientId) Then
                        saveReferenceRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw (New Exception(saveReferenceRes.errorinfo.message))
                    ElseIf String.IsNullOrEmpty(saveReferenceRequests.hospitalCode) Then
                        saveReferenceRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw (New Exception(saveReferenceRes.errorinfo.message))
                    ElseIf String.IsNullOrEmpty(saveReferenceRequests.ipNo) Then
                        saveReferenceRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP Number")
                        Throw (New Exception(saveReferenceRes.errorinfo.message))
                    End If
                    ' The list is taken as sent; a missing list makes For Each throw, which ends
                    ' in the generic error.
                    ReferenceRequestListDataList = saveReferenceRequests.referencerequest
                    For Each ReferenceRequestListDataItem As ReferenceRequestList In ReferenceRequestListDataList
                        refDto = New Cylaza.Sysatro.CAS.Core.ReferenceDto
                        refDto.PtNo = saveReferenceRequests.patientId
                        refDto.VisitRequestIpNo = saveReferenceRequests.ipNo
                        refDto.MultiHospitalCode = saveReferenceRequests.hospitalCode
                        refDto.ReqByDoctorCode = saveReferenceRequests.ReqByDoctorCode
                        refDto.sRefEditSlno = saveReferenceRequests.refSlno
                        refDto.ModuleCode = "WI"
                        refDto.RsCode = ""
                        refDto.ReqToDoctorCode = ReferenceRequestListDataItem.reqToDoctorCode
                        refDto.RemarksBy = ReferenceRequestListDataItem.remarks
                        ' reqToDate belongs to the request, not to the item, so every item gets
                        ' the same parsed date.
                        gennfunc.ConvertToDate(saveReferenceRequests.reqToDate, VisiReqToDate, "dd/MM/yyyy")
                        ' Both dates are stored through text produced with the server's current
                        ' culture; the request-by value joins today's date with the current time
                        ' as HH:mm:ss.
                        refDto.VisiReqToDate = VisiReqToDate.ToString
                        refDto.VisiReqByDate = Date.Today.Date & " " & DateTime.Now.ToString("HH:mm:ss")
                        refDto.UserCode = userId
                        ' Visit ("V") and "I" requests are marked pre-approved; other types leave
                        ' VisitPresReqApprove as the DTO supplies it.
                        If ReferenceRequestListDataItem.requestType = "V" Or ReferenceRequestListDataItem.requestType = "I" Then refDto.VisitPresReqApprove = "Y"
                        refDto.VisitType = ReferenceRequestListDataItem.requestType
                        refDto.RequestType = ReferenceRequestListDataItem.referenceAs

                        refDto.MultiHospitalCode = saveReferenceRequests.hospitalCode
                        ' The session value is written on each pass, always with the same hospital
                        ' code.
                        HttpContext.Current.Session("HoCode") = saveReferenceRequests.hospitalCode

                        ' Only requests from IP look up the admission; IsDonor becomes True
                        ' exactly when ISDONOR is "Y", and stays as the DTO supplies it when the
                        ' lookup returns no table, no rows or a null flag.
                        If saveReferenceRequests.reqFrom = "IP" Then
                            issuelistDT = strIPConsultBLL.Get_IPAdmissDetails(saveReferenceRequests.ipNo.Trim)
                            If Not Nothing Is issuelistDT AndAlso issuelistDT.Rows.Count > 0 AndAlso Not IsDBNull(issuelistDT.Rows(0)("ISDONOR")) Then
                                If issuelistDT.Rows(0)("ISDONOR") = "Y" Then
                                    refDto.IsDonor = True
                                Else
                                    refDto.IsDonor = False
                                End If

                            End If
                        End If

                        ' Every branch here assigns the request's hospital code as the target
                        ' hospital.
                        If IpSetDt.CentralHospital Then
                            If ReferenceRequestListDataItem.requestType = "B" Or ReferenceRequestListDataItem.requestType = "V" Then
                                refDto.RequestToHospital = saveReferenceRequests.hospitalCode
                            Else
                                refDto.RequestToHospital = saveReferenceRequests.hospitalCode
                            End If
                        Else
                            refDto.RequestToHospital = saveReferenceRequests.hospitalCode
                        End If
                        ' With the ConsultReqToMRD setting on, a visit request whose request-by
                        ' and request-to dates fall on the same calendar day gets
                        ' VisitRequestCancel "P"; a request-to date on any other day leaves it
                        ' unset.
                        If IpSetDt.ConsultReqToMRD = "Y" Then
                            If refDto.VisiReqByDate.Date = refDto.VisiReqToDate.Date Then
                                If Not String.IsNullOrEmpty(refDto.VisitType) Then
                                    If refDto.VisitType = "V" Then
                                        refDto.VisitRequestCancel = "P"
                                    End If
                                End If
                            End If
                        End If

                        ' For pre-approved visit requests, auto conversion is set to "Y" when the
                        ' requesting and target doctors share a department code. For example, two
                        ' doctors in the same department give "Y", while different departments
                        ' leave it unset; two DBNull department codes both read as empty and also
                        ' count as equal.
                        If ReferenceRequestListDataItem.requestType = "V" And refDto.VisitPresReqApprove = "Y" Then
                            If refDto.AutoVisitConversion = "Y" Then
                                refDto.AutoVisitConversion = "Y"
                            Else
                                Dim docBllObj As New DoctorBLL
                                Dim localDeptDT = New DataTable
                                Dim localDeptCd As String = ""
                                Dim towarddeptCd As String = ""
                                localDeptDT = docBllObj.GetDoctorDepartment()
                                ' A doctor code not found in the department table yields Nothing
                                ' from FirstOrDefault, and reading its column throws, ending the
                                ' request in the generic error.
                                Dim localdept As DataRow = (localDeptDT.Select("DocCode='" & saveReferenceRequests.ReqByDoctorCode & "'")).FirstOrDefault
                                If Not IsDBNull(localdept("DEPARTMENTCODE")) Then localDeptCd = localdept("DEPARTMENTCODE")
                                Dim towarddept As DataRow = (localDeptDT.Select("DocCode='" & ReferenceRequestListDataItem.reqToDoctorCode & "'")).FirstOrDefault
                                If Not IsDBNull(towarddept("DEPARTMENTCODE")) Then towarddeptCd = towarddept("DEPARTMENTCODE")
                                If localDeptCd = towarddeptCd Then
                                    refDto.AutoVisitConversion = "Y"
                                End If
                            End If

                        End If
                        refLst.Add(refDto)
                    Next
                    ' The consult header uses the requesting doctor, IP number and patient, with
                    ' the admission date as visit date and empty visit and transaction serials.
                    OpConsultDTO.DoctorCode = saveReferenceRequests.ReqByDoctorCode
                    OpConsultDTO.VisitSlNo = saveReferenceRequests.ipNo
                    OpConsultDTO.PatientNo = saveReferenceRequests.patientId
                    OpConsultDTO.VisitDate = saveReferenceRequests.admittedDate
                    OpConsultDTO.CvSlno = ""
                    OpConsultDTO.TrSlno = ""
                    ' An empty item list skips Save entirely, so success and the message stay
                    ' unset while the transaction log is still written.
                    If refLst.Count > 0 Then
                        Dim isSuccess As Boolean = False
                        Dim strPatientReferenceID As String = ""
                        ' Save receives every DTO at once, and its Boolean picks the "Data Saved"
                        ' or "Failed Save" message.
                        isSuccess = refBll.Save(refLst, strPatientReferenceID, "", OpConsultDTO, "WI")
                        If isSuccess = True Then
                            saveReferenceRes.data.message = "Data Saved"
                            saveReferenceRes.success = True

                        Else
                            saveReferenceRes.data.message = "Failed Save"
                            saveReferenceRes.success = False
                        End If
                    End If


                    Dim mtlog As New MobappTransactionLog
                    mtlog.APINAME = "saveReferenceRequest"
                    mtlog.DO_CODE = saveReferenceRequests.ReqByDoctorCode
                    mtlog.MH_CODE = saveReferenceRequests.hospitalCode
                    mtlog.DESCRIPTION = "/v1/inpatient/saveReferenceRequest"
                    strDateTime = JsonConvert.SerializeObject(requestHeader.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestHeader.Headers(k)))
                    mtlog.headerData = strDateTime
                    MobileapptransactioLog(mtlog)

                    Return saveReferenceRes
                Else
                    saveReferenceRes.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return saveReferenceRes
                End If
            Catch ex As Exception
                ' A validation message set before the throw is kept; data is cleared on every
                ' exception.
                If IsNothing(saveReferenceRes.errorinfo.message) Then
                    saveReferenceRes.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                saveReferenceRes.apiVersion = AssemblyInfo.GetVersionNumber
                saveReferenceRes.success = False
                saveReferenceRes.data = Nothing
                gennfunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            Return saveReferenceRes
        End Function

        ''' <summary>
        ''' Cancels one reference visit identified by refSlNo, looked up among the patient's
        ''' reference items for the given doctor. The business layer refuses when the patient has
        ''' already been consulted, and that refusal, like a missing match, is returned as an input
        ''' error rather than success.
        ''' </summary>
        Public Function ReferenceCancel(referenceCancelRequest As referenceCancelRequest) As referenceCancelResponse Implements IEmrAPI.ReferenceCancel
            Dim refEnqCancelRes As New referenceCancelResponse
            Dim issuelistDT As New DataTable
            Dim refPatientDBBLL As New ReferenceBLL
            Dim isValidtocken As Boolean = False
            Dim gennfunc As New GenFunction
            Try
                Dim userToken As String
                Dim requestHeader = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                userToken = requestHeader.Headers("userToken")
                Dim userId As String = requestHeader.Headers("userId")
                Dim userType As String = requestHeader.Headers("userType")
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                refEnqCancelRes.apiVersion = AssemblyInfo.GetVersionNumber

                If (ValidateUserToken(userToken, userId)) Then
                    ' Only the patient ID is checked here; a Nothing value also equals "" and is
                    ' rejected.
                    If referenceCancelRequest.patientID = "" Then
                        refEnqCancelRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw (New System.Exception(refEnqCancelRes.errorinfo.message))
                    End If
                    Dim strIPNo As String = ""
                    Dim strVisittypeCode As String = ""
                    ' The hospital code goes into the session before the lookup.
                    HttpContext.Current.Session("HoCode") = referenceCancelRequest.mhCode
                    issuelistDT = refPatientDBBLL.GetReferenceItems(referenceCancelRequest.patientID, referenceCancelRequest.doCode, Nothing, "", "", "", "")
                    Dim strToDate As Date
                    ' Every row is scanned; if several rows carry the same serial, the last one's
                    ' date and visit type code win.
                    For Each row As DataRow In issuelistDT.Rows
                        If row("VREQSLNO") = referenceCancelRequest.refSlNo Then
                            strIPNo = row("VREQSLNO")
                            ' The stored request-to date is parsed from dd/MM/yyyy and passed on
                            ' to the cancel call.
                            gennfunc.ConvertToDate(row("VREQTODATE"), strToDate, "dd/MM/yyyy")
                            strVisittypeCode = row("VISITTYPECODE")
                        End If
                    Next
                    ' Without a matching row, or with a blank visit type code, nothing is
                    ' cancelled and the request fails with "Cannot Cancel Visit".
                    If String.IsNullOrEmpty(strIPNo) Or String.IsNullOrEmpty(strVisittypeCode) Then
                        refEnqCancelRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Error, Cannot Cancel Visit")
                        refEnqCancelRes.success = False
                        Throw (New System.Exception(refEnqCancelRes.errorinfo.message))
                    End If
                    Dim isSuccess As Boolean = refPatientDBBLL.ReferedPatientConsultedCancel(referenceCancelRequest.patientID, strIPNo, strToDate, strVisittypeCode)
                    If IsNothing(isSuccess) Then
                        refEnqCancelRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Error on Visit Cancel")
                        refEnqCancelRes.success = False
                        Throw (New System.Exception(refEnqCancelRes.errorinfo.message))
                    End If
                    ' True means the visit was cancelled; False means the patient was already
                    ' consulted and throws, so the transaction log below is written only for
                    ' successful cancels.
                    If isSuccess = True Then
                        refEnqCancelRes.errorinfo = Nothing
                        refEnqCancelRes.success = True
                        refEnqCancelRes.message = "Visit Cancelled"
                    ElseIf isSuccess = False Then
                        refEnqCancelRes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Cannot cancel Visit, Patient Consulted")
                        refEnqCancelRes.success = False
                        Throw (New System.Exception(refEnqCancelRes.errorinfo.message))
                    End If

                    Dim mtlog As New MobappTransactionLog
                    mtlog.APINAME = "ReferenceCancel"
                    mtlog.DO_CODE = referenceCancelRequest.doCode
                    mtlog.MH_CODE = referenceCancelRequest.mhCode
                    mtlog.DESCRIPTION = "/v1/inpatient/ReferenceCancel"
                    Dim strDateTime = JsonConvert.SerializeObject(requestHeader.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestHeader.Headers(k)))
                    mtlog.headerData = strDateTime
                    MobileapptransactioLog(mtlog)

                    Return refEnqCancelRes
                Else
                    refEnqCancelRes.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return refEnqCancelRes
                End If
            Catch ex As Exception
                ' The catch keeps any earlier error, resets success and leaves the message field
                ' untouched.
                If IsNothing(refEnqCancelRes.errorinfo) OrElse IsNothing(refEnqCancelRes.errorinfo.message) Then
                    refEnqCancelRes.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                refEnqCancelRes.apiVersion = AssemblyInfo.GetVersionNumber
                refEnqCancelRes.success = False
                gennfunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return refEnqCancelRes
        End Function

    End Class

End Namespace

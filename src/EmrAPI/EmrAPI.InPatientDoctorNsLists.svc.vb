' Exposes three authenticated list endpoints of the EMR service: inpatients, doctors and nursing
' stations. Each method follows the same sequence: it reads the caller's identity from HTTP
' headers, checks the token, and rejects an empty hospital code. It then queries EMRAppBLL, maps
' the returned DataTable rows into response objects, and logs the call with its headers. Failures
' are turned into a response with success False and an error set, rather than a thrown fault. The
' inpatient list also uses the doctor lookup to default its doctor filter, and runs a second,
' unfiltered query to produce the per-status totals.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.Domain

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "In Patient"
        ''' <summary>
        ''' Builds one page of inpatients for the requested hospital, along with status totals.
        ''' Request lists are flattened into comma-separated strings before they reach the data
        ''' layer. Any list that is empty or missing becomes an empty string, which is passed
        ''' through as no filter, except the doctor list, which falls back to the user's own
        ''' doctors.
        ''' </summary>
        Public Function GetInPatientList(ipListRequest As IPListRequest) As InPatientList Implements IEmrAPI.GetInPatientList
            Dim inPatientListResp As New InPatientList()
            Dim mobAppSettingsBLL As New MobAppSettingsBLL()
            Dim genFun As New GenFunction()
            Dim blnResFlag As Boolean = Nothing
            Dim inPatientListDT, inPatientsCountDT As New DataTable
            Dim inPatientBLL As New InPatientBLL
            Try
                ' Headers are read from the WCF incoming message property rather than from the
                ' request body, so the caller's identity never comes from the JSON payload.
                Dim httpRequest As ServiceModel.Channels.HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")

                Dim userToken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")
                Dim clientType As String = httpRequest.Headers("clientType")
                Dim deviceName As String = httpRequest.Headers("deviceName")
                Dim appVersionName As String = httpRequest.Headers("appVersionName")

                ' Missing headers become empty strings so that ValidateUserToken always receives
                ' non-null values. userType is not defaulted here, unlike in the other two
                ' methods, so it can reach the doctor lookup below as Nothing.
                If (IsNothing(userToken)) Then userToken = ""
                If (IsNothing(userId)) Then userId = ""

                inPatientListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                inPatientListResp.data = New InPatientListWrap
                ' Everything inside this block runs only when the token check passes. Otherwise
                ' control falls through to the Authentication Failed error.
                If (ValidateUserToken(userToken, userId)) Then
                    ' The error info is set before throwing so that the catch block keeps this
                    ' specific message instead of replacing it with the generic server error.
                    If (String.IsNullOrEmpty(ipListRequest.hospitalCode)) Then
                        inPatientListResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                        Throw New Exception("Invalid hospital")
                    End If
                    Dim emrBll As New EMRAppBLL()
                    Dim drList As String = ""
                    Dim nsList As String = ""
                    Dim dpList As String = ""
                    Dim patTypeList As String = ""
                    Dim patConId As String = ""
                    Dim patStatus As String = ""


                    ' With no explicit doctor codes, the filter becomes the do_code values from
                    ' page 1 of the user's doctor list, capped at 100 rows, with no search,
                    ' department or doctor filter. The argument order matches the call in
                    ' GetDoctorList: listCount 100, pageIndex 1.
                    If Not IsNothing(ipListRequest.doctorCodes) AndAlso ipListRequest.doctorCodes.Count > 0 Then
                        drList = String.Join(",", ipListRequest.doctorCodes)
                    Else
                        Dim mobAppSettings As DataTable = emrBll.GetDoctorList(userId, userType, ipListRequest.hospitalCode, 100, 1, "", "", "")
                        drList = String.Join(",", mobAppSettings.AsEnumerable().[Select](Function(s) s.Field(Of String)("do_code")))
                    End If
                    If Not IsNothing(ipListRequest.nsCodes) AndAlso ipListRequest.nsCodes.Count > 0 Then
                        nsList = String.Join(",", ipListRequest.nsCodes)
                    End If
                    If Not IsNothing(ipListRequest.InsCode) AndAlso ipListRequest.InsCode.Count > 0 Then
                        patConId = String.Join(",", ipListRequest.InsCode)
                    End If
                    If Not IsNothing(ipListRequest.dpCodes) AndAlso ipListRequest.dpCodes.Count > 0 Then
                        dpList = String.Join(",", ipListRequest.dpCodes)
                    End If
                    If Not IsNothing(ipListRequest.patientTypes) AndAlso ipListRequest.patientTypes.Count > 0 Then
                        patTypeList = String.Join(",", ipListRequest.patientTypes)
                    End If
                    ' All three flags start True, so a request with no status filter returns
                    ' referred, admitted and discharged patients together.
                    Dim withRefer As Boolean = True
                    Dim isAdmited As Boolean = True
                    Dim isDischarge As Boolean = True
                    ' Once any status is supplied, only the statuses named in the request are
                    ' switched back on, compared case-insensitively. For example, ["admitted",
                    ' "Discharged"] leaves withRefer False. A list containing only unrecognised
                    ' values leaves all three flags False.
                    If Not IsNothing(ipListRequest.patientStatus) AndAlso ipListRequest.patientStatus.Count > 0 Then
                        withRefer = False
                        isAdmited = False
                        isDischarge = False
                        For Each sta In ipListRequest.patientStatus
                            If sta.ToUpper() = "REFERENCE" Then
                                withRefer = True
                            ElseIf sta.ToUpper() = "ADMITTED" Then
                                isAdmited = True
                            ElseIf sta.ToUpper() = "DISCHARGED" Then
                                isDischarge = True
                            End If
                        Next
                    End If
                    ' This is the paged, fully filtered query whose rows become the returned list.
                    ' The literal 0 is passed through to the data layer unchanged.
                    inPatientListDT = emrBll.GetInpatientList(userId, ipListRequest.hospitalCode, drList, nsList, dpList, patTypeList,
                                                              ipListRequest.patientId,
                                                              ipListRequest.patientName, ipListRequest.listCount, ipListRequest.pageIndex,
                                                              ipListRequest.searchTerm,
                                                              ipListRequest.groupBy, ipListRequest.orderBy, 0, withRefer, isAdmited, isDischarge, patConId)

                    ' A second query uses only the hospital and the resolved doctor list, with -1
                    ' for both count and page index and all three status flags True. The totals
                    ' below therefore cover every patient of those doctors, regardless of the
                    ' search, paging or status filters applied to the list itself.
                    inPatientsCountDT = emrBll.GetInpatientList(userId, ipListRequest.hospitalCode, drList, "", "", "", "", "", -1, -1, "", "", "", 0, True, True, True, "")
                    ' A Nothing result from the data layer returns immediately with an error set,
                    ' but success is left at its default and no log entry is written.
                    If (IsNothing(inPatientListDT)) Then
                        inPatientListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return inPatientListResp
                    End If
                    If inPatientListDT.Rows.Count > 0 Then
                        For Each inPatientRow As DataRow In inPatientListDT.Rows
                            Dim inPatient As New InPatient
                            With inPatient
                                .patientId = inPatientRow("PT_NO")
                                .ipno = inPatientRow("IP_NO")
                                ' Any periods are stripped from the title before one is appended,
                                ' so a title of "Mr" or "Mr." followed by PTNAME "ABC" both give
                                ' "Mr.ABC".
                                .patientName = inPatientRow("SAC_ALIAS").ToString().Replace(".", "") & "." & inPatientRow("PTNAME")
                                .nursingStation = New NursingStation With
                                    {
                                        .nsCode = inPatientRow("ns_code"),
                                        .nsName = inPatientRow("NURSTATION")
                                    }
                                .bedNo = inPatientRow("BDC_NO")
                                ' The age parts are converted with Val and handed to GetAge, which
                                ' shows only the largest non-zero unit.
                                .age = GetAge(Val(inPatientRow("PTN_YEARAGE")), Val(inPatientRow("ptn_monthage")),
                                        Val(inPatientRow("ptn_dayage")))
                                .gender = inPatientRow("PTC_SEX")
                                ' Concatenating with an empty string turns a DBNull column into an
                                ' empty string rather than failing the assignment. The same
                                ' pattern is used for every optional column below.
                                .nationality = inPatientRow("PTC_NATIONALITY") & ""
                                .reason = inPatientRow("rsc_desc") & ""
                                ' The admission date is formatted with a pattern that includes
                                ' milliseconds and the UTC offset.
                                .admitDate = genFun.GetDateString(CDate(inPatientRow("IPD_DATE")), "yyyy-MM-dd'T'HH:mm:ss.fffzzz")
                                .doctor = New Doctor With
                                    {
                                        .doCode = inPatientRow("Docode") & "",
                                        .doctorName = inPatientRow("DOC_NAME") & "",
                                        .qualification = inPatientRow("DocQualification") & ""
                                    }
                                .department = New Department With
                                    {
                                        .dpCode = inPatientRow("DP_CODE") & "",
                                        .depName = inPatientRow("DPC_DESC") & ""
                                    }
                                .patientType = New PatientType With
                                    {
                                        .ptCode = inPatientRow("PT_CODE") & "",
                                        .pttypeName = inPatientRow("PTC_DESC") & ""
                                    }

                                ' Status is decided by priority: a transfer record wins over a
                                ' consultation, and a consultation wins over a discharge. For
                                ' example, a row with both TR_SLNO and ipc_status set is reported
                                ' as "Transferred", not "Discharged".
                                If Not IsDBNull(inPatientRow("TR_SLNO")) Then
                                    .status = "Transferred"
                                ElseIf Not IsDBNull(inPatientRow("CV_SLNO")) Then
                                    ' A consultation with cvc_close "Y" counts as completed. Any
                                    ' other value, including "N", is shown as an open reference.
                                    If inPatientRow("cvc_close") = "Y" Then
                                        .status = "Completed"
                                    Else
                                        .status = "Reference"
                                    End If
                                ElseIf Not IsDBNull(inPatientRow("ipc_status")) Then
                                    .status = "Discharged"
                                Else
                                    .status = "Admitted"
                                End If
                            End With
                            inPatientListResp.data.inpatientList.Add(inPatient)
                        Next
                    End If
                    ' Each total repeats the status priority above as a DataTable filter
                    ' expression, so the counts agree with the labels. A consultation with
                    ' cvc_close 'Y' and no transfer matches none of the four expressions, so it is
                    ' not included in any total.
                    If (inPatientsCountDT.Rows.Count > 0) Then
                        inPatientListResp.data.admittedPatients = inPatientsCountDT.Select("TR_SLNO is null and CV_SLNO is null and ipc_status is null").Count
                        inPatientListResp.data.transferedPatients = inPatientsCountDT.Select("TR_SLNO is not null").Count
                        inPatientListResp.data.dischargedPatients = inPatientsCountDT.Select("ipc_status is not null and CV_SLNO is null and TR_SLNO is null").Count
                        inPatientListResp.data.referencedPatients = inPatientsCountDT.Select("CV_SLNO is not null  and cvc_close='N' and TR_SLNO is null").Count
                    End If

                    ' success is set to True only on this path. Both early exits leave it at the
                    ' response object's default.
                    inPatientListResp.success = True
                    inPatientListResp.errorinfo = Nothing

                    ' A transaction log entry is written only for successful calls. DO_CODE is
                    ' sent as an empty string and MH_CODE carries the hospital code.
                    Dim mobileTxn As New CAS.Core.MobappTransactionLog
                    mobileTxn.APINAME = "GetInPatientList"
                    mobileTxn.DO_CODE = ""
                    mobileTxn.MH_CODE = ipListRequest.hospitalCode
                    mobileTxn.DESCRIPTION = "/v1/home/inpatient_list"
                    ' Every request header but userToken is stored as a name-to-value JSON object. Repeated
                    ' headers arrive as one comma-joined value, so header names stay unique.
                    Dim headReq = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k.ToString(), Function(v) httpRequest.Headers(v).ToString()))
                    mobileTxn.headerData = headReq
                    MobileapptransactioLog(mobileTxn)
                    Return inPatientListResp

                End If

                ' Reached only when token validation fails. The response keeps its empty data
                ' wrapper and is returned through the final Return.
                inPatientListResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            Catch ex As Exception
                ' An error already set before the throw, such as Invalid hospital, is kept. Every
                ' other exception is reported as an internal server error, data is cleared, and
                ' the details go to the log file.
                If (IsNothing(inPatientListResp.errorinfo)) Then inPatientListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                inPatientListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                inPatientListResp.success = False
                inPatientListResp.data = Nothing
                ' The log entry records the declaring type, the method name, the exception message
                ' and the raw request URL.
                genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return inPatientListResp
        End Function

        ''' <summary>
        ''' Formats an age from its year, month and day parts, using the first non-zero one. For
        ''' Integer, comparing against Nothing means comparing against 0. For example, (0, 3, 10)
        ''' gives "3 Months", (1, 5, 0) gives "1 Year", and (0, 0, 0) gives an empty string.
        ''' </summary>
        Private Function GetAge(YearAge As Integer, MonthAge As Integer, DayAge As Integer) As String
            Dim age As String
            If YearAge > Nothing Then
                ' The plural "s" is added only for values above 1, so a value of 1 reads "1 Year".
                age = CStr(YearAge) & " Year" & IIf(YearAge > 1, "s", "")
            ElseIf MonthAge > Nothing Then
                age = CStr(MonthAge) & " Month" & IIf(MonthAge > 1, "s", "")
            ElseIf DayAge > Nothing Then
                age = CStr(DayAge) & " Day" & IIf(DayAge > 1, "s", "")
            Else
                age = ""
            End If
            Return age
        End Function
#End Region

        ''' <summary>
        ''' Returns one page of doctors for a hospital, filtered by search term, department code and
        ''' doctor code. The same data-layer call also supplies the default doctor filter in
        ''' GetInPatientList.
        ''' </summary>
        Public Function GetDoctorList(doctorListRequest As DoctorListRequest) As DoctorList Implements IEmrAPI.GetDoctorList
            Dim doctorListResp As New DoctorList
            Dim mobAppSettingsBLL As New MobAppSettingsBLL()
            Dim genFun As New GenFunction()
            Dim blnResFlag As Boolean = Nothing
            Dim doctorListDT As New DataTable
            Try
                Dim httpRequest As ServiceModel.Channels.HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")

                Dim userToken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")
                Dim clientType As String = httpRequest.Headers("clientType")
                Dim deviceName As String = httpRequest.Headers("deviceName")
                Dim appVersionName As String = httpRequest.Headers("appVersionName")

                If (IsNothing(userToken)) Then userToken = ""
                If (IsNothing(userId)) Then userId = ""
                ' A missing userType header defaults to "D" before it is passed to the doctor
                ' lookup.
                If (IsNothing(userType)) Then userType = "D"
                doctorListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                doctorListResp.data = New DoctorListWrap
                If (ValidateUserToken(userToken, userId)) Then
                    ' The error is set before throwing so that the catch block reports the
                    ' specific error instead of the generic one.
                    If (String.IsNullOrEmpty(doctorListRequest.hospitalCode)) Then
                        doctorListResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                        Throw New Exception("Invalid hospital")
                    End If
                    Dim emrBll As New EMRAppBLL()
                    ' Paging and filter values from the request are passed through unchanged.
                    ' Their meaning, such as how an empty search term behaves, is decided in
                    ' EMRAppBLL.
                    doctorListDT = emrBll.GetDoctorList(userId, userType, doctorListRequest.hospitalCode, doctorListRequest.listCount, doctorListRequest.pageIndex, doctorListRequest.searchTerm, doctorListRequest.departmentCode, doctorListRequest.doCode)
                    ' A Nothing table returns early with an error set. success keeps its default
                    ' value and nothing is logged.
                    If (IsNothing(doctorListDT)) Then
                        doctorListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return doctorListResp
                    End If
                    ' Doctor columns are read by their lowercase names, and each is joined with an
                    ' empty string so that DBNull values become empty strings.
                    For Each doctorRow As DataRow In doctorListDT.Rows
                        doctorListResp.data.doctorList.Add(New Doctor With
                            {
                                .doCode = doctorRow("do_code") & "",
                                .doctorName = doctorRow("doc_name") & "",
                                .qualification = doctorRow("qualification") & ""
                            })
                    Next
                    doctorListResp.success = True
                    doctorListResp.errorinfo = Nothing

                    ' The call is logged only after a successful mapping, with the same header
                    ' JSON built as in GetInPatientList, excluding userToken.
                    Dim mobileTxn As New CAS.Core.MobappTransactionLog
                    mobileTxn.APINAME = "GetDoctorList"
                    mobileTxn.DO_CODE = ""
                    mobileTxn.MH_CODE = doctorListRequest.hospitalCode
                    mobileTxn.DESCRIPTION = "/v1/home/doctor_list"
                    Dim headReq = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k.ToString(), Function(v) httpRequest.Headers(v).ToString()))
                    mobileTxn.headerData = headReq
                    MobileapptransactioLog(mobileTxn)
                    Return doctorListResp
                End If

                ' Reached only when token validation fails. The empty DoctorListWrap created
                ' earlier is returned alongside the error.
                doctorListResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            Catch ex As Exception
                ' Keeps any error that was set before the throw. Otherwise it records an internal
                ' server error, clears data and writes the exception to the log file.
                If (IsNothing(doctorListResp.errorinfo)) Then doctorListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                doctorListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                doctorListResp.success = False
                doctorListResp.data = Nothing
                genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return doctorListResp
        End Function

        ''' <summary>
        ''' Returns one page of nursing stations for a hospital, optionally narrowed by a search
        ''' term. Its response and error handling mirror GetDoctorList.
        ''' </summary>
        Public Function GetNSList(nsListRequest As NsListRequest) As NsList Implements IEmrAPI.GetNSList
            Dim nsListResp As New NsList
            Dim mobAppSettingsBLL As New CAS.Domain.MobAppSettingsBLL()

            Dim genFun As New GenFunction()
            Dim blnResFlag As Boolean = Nothing
            Dim nsListDT As New DataTable
            Try
                Dim httpRequest As ServiceModel.Channels.HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")

                Dim userToken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")
                Dim clientType As String = httpRequest.Headers("clientType")
                Dim deviceName As String = httpRequest.Headers("deviceName")
                Dim appVersionName As String = httpRequest.Headers("appVersionName")

                If (IsNothing(userToken)) Then userToken = ""
                If (IsNothing(userId)) Then userId = ""
                ' As in GetDoctorList, a missing userType header defaults to "D" before the
                ' data-layer call.
                If (IsNothing(userType)) Then userType = "D"
                nsListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                nsListResp.data = New NsListWrap
                If (ValidateUserToken(userToken, userId)) Then
                    ' The specific Invalid hospital error is stored first so that it survives the
                    ' catch block.
                    If (String.IsNullOrEmpty(nsListRequest.hospitalCode)) Then
                        nsListResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                        Throw New Exception("Invalid hospital")
                    End If
                    Dim emrBll As New EMRAppBLL()
                    ' listCount, pageIndex and searchTerm are forwarded unchanged, and the data
                    ' layer decides how they are applied.
                    nsListDT = emrBll.GetNSList(userId, userType, nsListRequest.hospitalCode, nsListRequest.listCount, nsListRequest.pageIndex, nsListRequest.searchTerm)
                    ' A Nothing table returns early with an error set. success keeps its default
                    ' value and no transaction log is written.
                    If (IsNothing(nsListDT)) Then
                        nsListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return nsListResp
                    End If
                    ' Each row becomes a NursingStation built from NS_CODE and NSC_DESC, with
                    ' DBNull values turned into empty strings. These are the same code and name
                    ' fields that GetInPatientList fills from its own columns.
                    For Each nsRow As DataRow In nsListDT.Rows
                        nsListResp.data.nsList.Add(New NursingStation With
                            {
                                .nsCode = nsRow("NS_CODE") & "",
                                .nsName = nsRow("NSC_DESC") & ""
                            })
                    Next
                    nsListResp.success = True
                    nsListResp.errorinfo = Nothing

                    ' The transaction log entry is written only on success, with header JSON that
                    ' leaves out userToken.
                    Dim mobileTxn As New CAS.Core.MobappTransactionLog
                    mobileTxn.APINAME = "GetNSList"
                    mobileTxn.DO_CODE = ""
                    mobileTxn.MH_CODE = nsListRequest.hospitalCode
                    mobileTxn.DESCRIPTION = "/v1/home/ns_list"
                    Dim headReq = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k.ToString(), Function(v) httpRequest.Headers(v).ToString()))
                    mobileTxn.headerData = headReq
                    MobileapptransactioLog(mobileTxn)
                    Return nsListResp
                End If

                ' Reached only when token validation fails. The response carries the
                ' authentication error and the empty NsListWrap.
                nsListResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            Catch ex As Exception
                ' Keeps any error set before the throw. Otherwise it reports an internal server
                ' error, clears data and logs the exception together with the request URL.
                If (IsNothing(nsListResp.errorinfo)) Then nsListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                nsListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                nsListResp.success = False
                nsListResp.data = Nothing
                genFun.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return nsListResp
        End Function

    End Class
End Namespace

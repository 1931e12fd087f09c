' Implements lookup endpoints of a web service contract: departments, patient types, application
' menus (two entry points) and nurse notes. Each operation follows the same path. It reads
' identity headers from the incoming HTTP request and checks them with ValidateUserToken. It then
' validates the request, fetches a DataTable from EMRAppBLL and maps each row into the response's
' data wrapper. Input errors are recorded in errorinfo and then thrown, so the shared catch block
' keeps that specific message and only falls back to a generic internal error otherwise. Every
' operation except the department list also writes a transaction log entry after a successful
' fetch, with the userToken header left out.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Web.HttpContext
Imports System.Web
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI


    ''' <summary>
    ''' Purpose   : This function is used to get LookupAPI department list .
    ''' Arguments : deptlistRequest - departmentListRequest object
    '''             It has  below properties
    '''             1.searchTerm        - code or description term user entered,
    '''             2.hospitalCode      - hospital code,
    '''             3.pageIndex         - page index,
    '''             4.listCount         - list count.
    ''' Return    : Custom Datatype     - DepartmentList.
    '''             It return department List details including
    '''             1.DpCode           - Department Code 
    '''             2.depName          - Department Description 
    ''' </summary>
    Public Function GetDepartmentList(departmentListRequest As DepartmentListRequest) As DepartmentList Implements IEmrAPI.GetDepartmentList
        ' The response is created before the Try so that every path, including the catch, fills
        ' and returns this same instance.
        Dim deptList As New DepartmentList
        Dim MobAppConfig = New MobAppSettingsBLL
        Dim gn = New GenFunction
        Dim blnExist As Boolean
        Dim resultSet As Data.DataTable = New Data.DataTable
        Try
            Dim httpReq As ServiceModel.Channels.HttpRequestMessageProperty
            ' The HTTP headers come from the WCF operation context rather than the request body.
            ' Any exception while reading them lands in the catch, which reports an internal
            ' server error.
            httpReq = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"),  _
                                                    ServiceModel.Channels.HttpRequestMessageProperty)
            Dim userToken As String = httpReq.Headers("userToken")
            Dim userid As String = httpReq.Headers("userId")
            Dim usertype As String = httpReq.Headers("userType")
            Dim ClientType As String = httpReq.Headers("clientType")
            Dim deviceName As String = httpReq.Headers("deviceName")
            Dim AppVersionName As String = httpReq.Headers("appVersionName")
            ' Missing headers are replaced with defaults: empty strings for the token and user id,
            ' which then go to ValidateUserToken, and "D" for the user type.
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(userid) Then userid = ""
            If IsNothing(usertype) Then usertype = "D"

            ' The version is stamped before validation so that authentication failures and early
            ' returns also carry it. The catch stamps it again.
            deptList.apiVersion = AssemblyInfo.GetVersionNumber
            ' Data starts as an empty wrapper. It stays that way on authentication failure or a
            ' Nothing result, and only the catch sets it to Nothing.
            deptList.data = New DepartmentListWrap


            ' No query runs unless the token and user id pass validation. On failure the Else
            ' branch sets the error, and success is never set to True.
            If ValidateUserToken(userToken, userid) Then
                If String.IsNullOrEmpty(departmentListRequest.hospitalCode) Then
                    ' The error is set before throwing because the catch only fills errorinfo when
                    ' it is still empty. This keeps "Invalid hospital" instead of the generic
                    ' message.
                    deptList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    Throw New Exception("Invalid hospital")
                End If
                Dim dataBLL = New EMRAppBLL
                ' The user id, user type, hospital and the caller's paging and search values are
                ' passed through unchanged. Zero or negative listCount or pageIndex values are not
                ' checked here.
                resultSet = dataBLL.GetDepartmentList(userid, usertype, departmentListRequest.hospitalCode, departmentListRequest.listCount, departmentListRequest.pageIndex, departmentListRequest.searchTerm)
                ' A Nothing table is treated as a backend failure. The method returns at once with
                ' errorinfo set, success not set to True, the empty data wrapper and no file log
                ' entry.
                If IsNothing(resultSet) Then
                    deptList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return deptList
                End If

                ' Concatenating with "" turns a DBNull cell into an empty string. For example, a
                ' row with DP_CODE null and DPC_DESC "Cardiology" yields dpCode "" and depName
                ' "Cardiology".
                For Each dr As DataRow In resultSet.Rows
                    deptList.data.departmentList.Add(New Department With {.dpCode = dr.Item("DP_CODE") & "",
                                                                           .depName = dr.Item("DPC_DESC") & ""
                            })
                Next
                ' Success is flagged and any earlier error cleared only after every row has been
                ' mapped.
                deptList.success = True
                deptList.errorinfo = Nothing
            Else
                deptList.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            End If
        Catch ex As Exception
            ' A message set by an input check before the throw is preserved. Only unexpected
            ' exceptions get the generic internal server error.
            If (IsNothing(deptList.errorinfo)) Then
                deptList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            deptList.apiVersion = AssemblyInfo.GetVersionNumber
            deptList.success = False
            ' Data is cleared so a failed response never carries a partly built list.
            deptList.data = Nothing
            ' The file log line combines the declaring type, the method name, the exception
            ' message and the raw request URL, and also passes the exception object.
            gn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        ' This single return serves both the success path and caught failures. Only the
        ' Nothing-result case returns earlier.
        Return deptList
    End Function

    ''' <summary>
    ''' Purpose   : This function is used to get LookupAPI Pattient type list .
    ''' Arguments : patientTypeListRequest - PatientTypeListRequest object
    '''             It has  below properties
    '''             1.searchTerm        - code or description term user entered,
    '''             2.hospitalCode      - hospital code,
    '''             3.pageIndex         - page index,
    '''             4.listCount         - list count.
    ''' Return    : Custom Datatype     - PatientTypeList.
    '''             It return Patient Type  List details including
    '''             1.ptCode           - Patient Type Code 
    '''             2.pttypeName       - Patient Type Description 
    ''' </summary>
    Public Function GetPatientTypeList(patientTypeListRequest As PatientTypeListRequest) As PatientTypeList Implements IEmrAPI.GetPatientTypeList
        ' Follows the same flow as the department list, but on success also records a transaction
        ' log entry for the call.
        Dim ptType As New PatientTypeList
        Dim MobAppConfig = New MobAppSettingsBLL
        Dim gn = New GenFunction
        Dim blnExist As Boolean
        Dim resultSet As Data.DataTable = New Data.DataTable
        Try
            Dim httpReq As ServiceModel.Channels.HttpRequestMessageProperty
            httpReq = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"),  _
                                                    ServiceModel.Channels.HttpRequestMessageProperty)
            Dim userToken As String = httpReq.Headers("userToken")
            Dim userid As String = httpReq.Headers("userId")
            Dim usertype As String = httpReq.Headers("userType")
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(userid) Then userid = ""
            ' An absent userType header defaults to "D", the same default used by every operation
            ' here.
            If IsNothing(usertype) Then usertype = "D"

            ptType.apiVersion = AssemblyInfo.GetVersionNumber
            ptType.data = New PatientTypeListWrap


            If ValidateUserToken(userToken, userid) Then
                If String.IsNullOrEmpty(patientTypeListRequest.hospitalCode) Then
                    ptType.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    Throw New Exception("Invalid hospital")
                End If
                Dim dataBLL = New EMRAppBLL
                ' Rows are fetched by user, user type, hospital and the caller's paging and search
                ' values.
                resultSet = dataBLL.GetPatientTypeList(userid, usertype, patientTypeListRequest.hospitalCode, patientTypeListRequest.listCount, patientTypeListRequest.pageIndex, patientTypeListRequest.searchTerm)
                If IsNothing(resultSet) Then
                    ptType.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return ptType
                End If

                ' PT_CODE and PTC_DESC map to the code and name. DBNull cells become empty strings
                ' through the concatenation.
                For Each dr As DataRow In resultSet.Rows
                    ptType.data.patientTypeList.Add(New PatientType With {.ptCode = dr.Item("PT_CODE") & "",
                                                                           .pttypeName = dr.Item("PTC_DESC") & ""
                            })
                Next
                ' The response is marked successful before logging. An exception from the logging
                ' steps below still reaches the catch, which then overrides this.
                ptType.success = True
                ptType.errorinfo = Nothing
                '*************** start SMR-543 - for Log the pattienttype realted api
                Dim logObj As MobappTransactionLog = New MobappTransactionLog
                ' The log record holds the API name, the hospital code and a route-like
                ' description. DO_CODE stays empty because this request has no doctor code.
                logObj.APINAME = "GetPatientTypeList"
                logObj.DO_CODE = ""
                logObj.MH_CODE = patientTypeListRequest.hospitalCode
                logObj.DESCRIPTION = "/v1/home/patienttype_list"

                ' Copies every request header except userToken, matched case-insensitively, into a
                ' dictionary so the token is not persisted. For example, headers userToken, userId
                ' and userType produce a dictionary holding only userId and userType.
                Dim headers As Dictionary(Of String, String) = httpReq.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpReq.Headers(v))
                ' The header dictionary is stored in the log as a JSON object string.
                Dim strHeaderdata As String = JsonConvert.SerializeObject(headers)
                logObj.headerData = strHeaderdata

                ' If this call throws, the catch sets success to False and data to Nothing.
                ' Because errorinfo was already cleared, it then reports the generic internal
                ' server error.
                MobileapptransactioLog(logObj)

                '*************** End SMR-543 - for Log the pattienttype realted api
            Else
                ' An authentication failure skips both the query and the transaction log.
                ptType.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            End If
        Catch ex As Exception
            If (IsNothing(ptType.errorinfo)) Then
                ptType.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            ptType.apiVersion = AssemblyInfo.GetVersionNumber
            ptType.success = False
            ptType.data = Nothing
            gn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return ptType
    End Function

    ''' <summary>
    ''' Only hospitalCode is read from the request. The result is the application menu, fetched with
    ''' fixed paging and no search term, and returned inside InPatientData.
    ''' </summary>
    Public Function GetInPatient(ipListRequest As InPatientRequest) As InPatientResponse Implements IEmrAPI.GetInPatient
        Dim ipList As New InPatientResponse
        Dim MobAppConfig = New MobAppSettingsBLL
        Dim gn = New GenFunction
        Dim blnExist As Boolean
        Dim resultSet As Data.DataTable = New Data.DataTable
        Try
            Dim httpReq As ServiceModel.Channels.HttpRequestMessageProperty
            httpReq = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), ServiceModel.Channels.HttpRequestMessageProperty)
            Dim userToken As String = httpReq.Headers("userToken")
            Dim userid As String = httpReq.Headers("userId")
            Dim usertype As String = httpReq.Headers("userType")
            Dim ClientType As String = httpReq.Headers("clientType")
            Dim deviceName As String = httpReq.Headers("deviceName")
            Dim AppVersionName As String = httpReq.Headers("appVersionName")
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(userid) Then userid = ""
            If IsNothing(usertype) Then usertype = "D"

            ipList.apiVersion = AssemblyInfo.GetVersionNumber
            ipList.data = New InPatientData


            If ValidateUserToken(userToken, userid) Then

                If String.IsNullOrEmpty(ipListRequest.hospitalCode) Then
                    ipList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    Throw New Exception("Invalid hospital")
                End If
                Dim dataBLL = New EMRAppBLL
                Dim strForm As String
                ' Maps the user type to a menu form code: "D" gives "DM", "N" gives "NM", and any
                ' other value falls back to "DM". For example, a request with no userType header
                ' defaults to "D" and therefore gets "DM".
                If (usertype = "D") Then
                    strForm = "DM"
                ElseIf (usertype = "N") Then
                    strForm = "NM"
                Else
                    strForm = "DM"
                End If

                ' Uses the constant "EA" and fixed values 100 and 1 for list count and page index,
                ' plus an empty search term, in place of request fields.
                resultSet = dataBLL.GetAppMenu("EA", userid, ipListRequest.hospitalCode, usertype, strForm, 100, 1, "")
                If IsNothing(resultSet) Then
                    ipList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return ipList
                End If
                ' A fresh menu list is attached to the data wrapper before rows are added.
                ipList.data.appMenu = New List(Of AppMenu)
                For Each dr As DataRow In resultSet.Rows
                    ' Four menu fields pass through the empty-string concatenation. menuGroupOrder
                    ' is assigned the raw cell value, so its conversion depends on that property's
                    ' type.
                    ipList.data.appMenu.Add(New AppMenu With {.menuId = dr.Item("CMENU_UNIQUEID") & "", .menuName = dr.Item("MenuName") & "", .menuGroupName = dr.Item("MenuGroup") & "", .menuOrder = dr.Item("MenuOrder") & "", .menuGroupOrder = dr.Item("MenuGroupOrder")})
                Next
                ipList.success = True
                ipList.errorinfo = Nothing
                '*************** start SMR-543 - for Log the inpatient realted api
                Dim logObj As MobappTransactionLog = New MobappTransactionLog
                ' The log entry differs from the app menu endpoint only in its API name and
                ' description.
                logObj.APINAME = "GetInPatient"
                logObj.DO_CODE = ""
                logObj.MH_CODE = ipListRequest.hospitalCode
                logObj.DESCRIPTION = "/v1/home/inpatient"

                ' The userToken header is removed before the headers are serialized into the log,
                ' as in the other logged operations.
                Dim headers As Dictionary(Of String, String) = httpReq.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpReq.Headers(v))
                Dim strHeaderdata As String = JsonConvert.SerializeObject(headers)
                logObj.headerData = strHeaderdata

                MobileapptransactioLog(logObj)

                '*************** End SMR-543 - for Log the inpatient realted api 
            Else
                ipList.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            End If
        Catch ex As Exception
            If (IsNothing(ipList.errorinfo)) Then
                ipList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            ipList.apiVersion = AssemblyInfo.GetVersionNumber
            ipList.success = False
            ipList.data = Nothing
            gn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return ipList
    End Function

    ''' <summary>
    ''' Works like the inpatient endpoint, except that the list count, page index and search term
    ''' come from the request instead of fixed values.
    ''' </summary>
    Public Function GetAppMenu(appMenuRequest As AppMenuRequest) As AppMenuResponse Implements IEmrAPI.GetAppMenu
        Dim empHome As New AppMenuResponse
        Dim MobAppConfig = New MobAppSettingsBLL
        Dim gn = New GenFunction
        Dim blnExist As Boolean
        Dim resultSet As Data.DataTable = New Data.DataTable
        Try
            Dim httpReq As ServiceModel.Channels.HttpRequestMessageProperty
            httpReq = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), ServiceModel.Channels.HttpRequestMessageProperty)
            Dim userToken As String = httpReq.Headers("userToken")
            Dim userid As String = httpReq.Headers("userId")
            Dim usertype As String = httpReq.Headers("userType")
            Dim ClientType As String = httpReq.Headers("clientType")
            Dim deviceName As String = httpReq.Headers("deviceName")
            Dim AppVersionName As String = httpReq.Headers("appVersionName")
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(userid) Then userid = ""
            If IsNothing(usertype) Then usertype = "D"

            empHome.apiVersion = AssemblyInfo.GetVersionNumber
            empHome.data = New AppMenuWrap


            If ValidateUserToken(userToken, userid) Then
                If String.IsNullOrEmpty(appMenuRequest.hospitalCode) Then
                    empHome.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    Throw New Exception("Invalid hospital")
                End If
                Dim dataBLL = New EMRAppBLL
                Dim strForm As String
                ' Uses the same user type to form code mapping as the inpatient endpoint, with
                ' "DM" as the fallback.
                If (usertype = "D") Then
                    strForm = "DM"
                ElseIf (usertype = "N") Then
                    strForm = "NM"
                Else
                    strForm = "DM"
                End If

                ' The caller's paging and search values are forwarded unvalidated to the same
                ' backend method the inpatient endpoint calls.
                resultSet = dataBLL.GetAppMenu("EA", userid, appMenuRequest.hospitalCode, usertype, strForm, appMenuRequest.listCount, appMenuRequest.pageIndex, appMenuRequest.searchTerm)
                If IsNothing(resultSet) Then
                    empHome.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return empHome
                End If
                ' The menu list is created only after a non-Nothing result, so a Nothing result
                ' leaves the wrapper's menu unset.
                empHome.data.appMenu = New List(Of AppMenu)
                For Each dr As DataRow In resultSet.Rows
                    ' The row mapping is identical to the inpatient endpoint: menuGroupOrder is
                    ' the raw value and the other fields are strings.
                    empHome.data.appMenu.Add(New AppMenu With {.menuId = dr.Item("CMENU_UNIQUEID") & "", .menuName = dr.Item("MenuName") & "", .menuGroupName = dr.Item("MenuGroup") & "", .menuOrder = dr.Item("MenuOrder") & "", .menuGroupOrder = dr.Item("MenuGroupOrder")})
                Next
                empHome.success = True
                empHome.errorinfo = Nothing
                '*************** start SMR-543 - for Log the appmenu realted api
                Dim logObj As MobappTransactionLog = New MobappTransactionLog
                logObj.APINAME = "GetAppMenu"
                logObj.DO_CODE = ""
                logObj.MH_CODE = appMenuRequest.hospitalCode
                ' The description identifies this route in the transaction log.
                logObj.DESCRIPTION = "/v1/home/appmenu"

                Dim headers As Dictionary(Of String, String) = httpReq.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpReq.Headers(v))
                Dim strHeaderdata As String = JsonConvert.SerializeObject(headers)
                logObj.headerData = strHeaderdata

                MobileapptransactioLog(logObj)

                '*************** End SMR-543 - for Log the appmenu realted api 
            Else
                empHome.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            End If
        Catch ex As Exception
            If (IsNothing(empHome.errorinfo)) Then
                empHome.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            empHome.apiVersion = AssemblyInfo.GetVersionNumber
            empHome.success = False
            empHome.data = Nothing
            gn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return empHome
    End Function

    ''' <summary>
    ''' Returns paged nurse notes for one inpatient stay. Several input and access checks run first,
    ''' each of which ends in the catch with its own message, and successful calls are logged with
    ''' the doctor code.
    ''' </summary>
    Public Function GetNurseNotes(nurseNotesListRequest As NurseNotesListRequest) As NurseNotesListResponse Implements IEmrAPI.GetNurseNotes
        Dim nurseNotesList As New NurseNotesListResponse
        Dim MobAppConfig = New MobAppSettingsBLL
        Dim gn = New GenFunction
        Dim blnExist As Boolean
        Dim resultSet As Data.DataTable = New Data.DataTable
        Try
            Dim httpReq As ServiceModel.Channels.HttpRequestMessageProperty
            httpReq = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), ServiceModel.Channels.HttpRequestMessageProperty)
            Dim userToken As String = httpReq.Headers("userToken")
            Dim userid As String = httpReq.Headers("userId")
            Dim usertype As String = httpReq.Headers("userType")
            Dim ClientType As String = httpReq.Headers("clientType")
            Dim deviceName As String = httpReq.Headers("deviceName")
            Dim AppVersionName As String = httpReq.Headers("appVersionName")
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(userid) Then userid = ""
            If IsNothing(usertype) Then usertype = "D"
            ' The version and empty wrapper are set before authentication, as in the other
            ' operations.
            nurseNotesList.apiVersion = AssemblyInfo.GetVersionNumber
            nurseNotesList.data = New NurseNotesListWrap

            If ValidateUserToken(userToken, userid) Then
                If String.IsNullOrEmpty(nurseNotesListRequest.hospitalCode) Then
                    nurseNotesList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    ' Each failed check throws using the message just stored in errorinfo, so the
                    ' catch returns that same text.
                    Throw New Exception(nurseNotesList.errorinfo.message)
                End If
                ' patientId and doCode are only checked for presence here; the query below is
                ' keyed by the user's hospital and an IP number of it. doCode is also written to the log.
                If String.IsNullOrEmpty(nurseNotesListRequest.patientId) Then
                    nurseNotesList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                    Throw New Exception(nurseNotesList.errorinfo.message)
                End If
                If String.IsNullOrEmpty(nurseNotesListRequest.ipNo) Then
                    nurseNotesList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                    Throw New Exception(nurseNotesList.errorinfo.message)
                End If
                If String.IsNullOrEmpty(nurseNotesListRequest.doCode) Then
                    nurseNotesList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid doctor code")
                    Throw New Exception(nurseNotesList.errorinfo.message)
                End If
                ' Runs after the presence checks. It confirms the hospital is among those
                ' GetHospitalList returns for this user, and zero rows are rejected as an invalid
                ' hospital. With a valid hospital but an empty patientId, the reply is "Invalid
                ' Patient ID", because the checks run in order: hospital, patient, IP number,
                ' doctor code, then hospital access.
                If MobAppConfig.GetHospitalList(userid, nurseNotesListRequest.hospitalCode, 1).Rows.Count = 0 Then
                    nurseNotesList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    Throw New Exception(nurseNotesList.errorinfo.message)
                End If
                Dim dataBLL As EMRAppBLL = New EMRAppBLL()
                ' The query is keyed by hospital code and IP number plus the caller's paging and
                ' search values. The user id is not passed.
                resultSet = dataBLL.GetNurseNotes(nurseNotesListRequest.hospitalCode, nurseNotesListRequest.ipNo, nurseNotesListRequest.listCount, nurseNotesListRequest.pageIndex, nurseNotesListRequest.searchTerm)

                If IsNothing(resultSet) Then
                    nurseNotesList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return nurseNotesList
                End If
                ' The notes list is created only once a non-Nothing table has been returned.
                nurseNotesList.data.nurseNotes = New List(Of NurseNote)

                For Each dr As DataRow In resultSet.Rows
                    ' The note text goes through StripHtmlTags before the final concatenation. The
                    ' date is formatted by GetDateString with milliseconds and a UTC offset.
                    ' precautionAlert is True only when PrecAlert equals "Y" and False for any
                    ' other value. The creating user is built from UseCode and UseName.
                    nurseNotesList.data.nurseNotes.Add(New NurseNote With {.ipNo = dr.Item("ip_no") & "", .notes = StripHtmlTags(dr.Item("Nursing_Note") & "") & "", .planOfAction = dr.Item("Planof_Action") & "", .notesID = dr("ReqNo") & "", .notesDate = gn.GetDateString(dr("NTD_DATE"), "yyyy-MM-dd'T'HH:mm:ss.fffzzz"), .precautionAlert = IIf(dr("PrecAlert") = "Y", True, False), .createdUser = New User With {.userCode = dr("UseCode") & "", .userName = dr("UseName") & ""}})
                Next

                ' Success is set only after every note has been mapped.
                nurseNotesList.success = True
                nurseNotesList.errorinfo = Nothing
                '*************** start SMR-543 - for Log the nursenotes realted api
                Dim logObj As MobappTransactionLog = New MobappTransactionLog
                logObj.APINAME = "GetNurseNotes"
                ' This is the only operation here that writes the request's doctor code into the
                ' log.
                logObj.DO_CODE = nurseNotesListRequest.doCode
                logObj.MH_CODE = nurseNotesListRequest.hospitalCode
                logObj.DESCRIPTION = "/v1/inpatient/nursenote_list"

                ' As elsewhere, the userToken header is excluded before the headers are serialized
                ' into the log.
                Dim headers As Dictionary(Of String, String) = httpReq.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) httpReq.Headers(v))
                Dim strHeaderdata As String = JsonConvert.SerializeObject(headers)
                logObj.headerData = strHeaderdata

                MobileapptransactioLog(logObj)

                '*************** End SMR-543 - for Log the nursenotes realted api
            Else
                ' An authentication failure leaves the data wrapper empty and writes no
                ' transaction log.
                nurseNotesList.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            End If
        Catch ex As Exception

            ' Keeps the specific validation message when one was stored before the throw.
            If (IsNothing(nurseNotesList.errorinfo)) Then
                nurseNotesList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            nurseNotesList.apiVersion = AssemblyInfo.GetVersionNumber
            nurseNotesList.success = False
            ' Data is cleared so that a failure never returns partially mapped notes.
            nurseNotesList.data = Nothing
            gn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try

        ' Returns the response for success and for every caught failure. Only the Nothing-result
        ' path returns earlier.
        Return nurseNotesList
    End Function

End Class
End Namespace

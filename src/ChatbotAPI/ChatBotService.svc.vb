' Exposes chatbot operations over WCF: one asks an external sender to message a patient a link to
' their lab bill results, and the others return hospital, department and doctor lists. Each
' operation here reads the app-token and userToken HTTP headers from the current OperationContext,
' rejects an empty app-token, and passes both tokens to LabResultBLL.AuthenticateUser, going on
' only when that returns 1. Data arrives as DataTables from PortalUserBLL, BillingBLL and
' SettingsBLL, and row columns are copied one by one into response objects. No exception leaves
' these operations: each catch turns it into code 500 with success False. The class requires
' ASP.NET compatibility mode from its host.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.RestAPI.ChatbotAPI
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels

Namespace ChatbotAPI
    <AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
    Partial Public Class ChatbotAPI
        Implements IChatbotAPI
        Private _genFun As New GenFunction
        Public TargetDT As DateTime
        ''' <summary>
        ''' Normalizes the patient and bill numbers, finds the bill's hospital, mobile number and
        ''' patient name, joins the bill's lab rows into code lists, builds a query-string URL to
        ''' the configured chatbot send address and calls it with GET. The caller gets back the
        ''' lookup fields, the built link and the sender's reply text.
        ''' </summary>
        Public Function SendLabResults(labreq As ChatbotLabRequest) As ChatbotLabResult Implements IChatbotAPI.SendLabResults
            Dim appToken As String = "", authToken As String = "", postPath As String = "", chatbotreq As String = "", OrderDrRow1 As DataRow
            Dim dtOrderDr As New DataTable, chatbotRes As LabResultDetails, chatbotResErr As LabResultDetails, chatbotResult As New ChatbotLabResult, dtLabDetails As New DataTable, _newAppBLL As AppointmentBLL, dtDept As New DataTable, deptData As New DepartmentData, spliFlg As Integer = 0
            Dim _portalBLL As New PortalUserBLL, newObjPortal As PortalUserBLL, _settings As New SettingsBLL, _reqIP As String = "", localGenFun As New GenFunction, newAppHosp As New HospitalDto, _apptBLL As New AppointmentBLL, aExistingDetail As New AppointmentDto, hospitalCode As String = "", hideRatings As Boolean = False, CustTransID As String = ""
            Dim hosStgngs As HospitalSettingsDto = New HospitalSettingsDto, boolList As Boolean, ChatPostApiUrl As String = "", BillNumber As String = "", BilIds As String = "", BilPatientIds As String = "", PatientNumber As String = "", PatientName As String = "", HospitalCode1 As String = "", MobileNo As String = "", ChatbotParams As String = ""
            Dim msg1 As String = "", serviceRes As String = "", _billBLL As New BillingBLL, MobileNo1 As String = ""
            MobileNo = ""
            Try
                ' Headers(...) yields Nothing when a header is absent, so app-token is set to ""
                ' before any Trim call. authToken is not normalized and may reach AuthenticateUser
                ' as Nothing.
                appToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                authToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    ' Each error return fills errorinfo.code, errorinfo.message, apiVersion and
                    ' success the same way. This relies on a new ChatbotLabResult already holding
                    ' an errorinfo object.
                    chatbotResult.errorinfo.code = 101
                    chatbotResult.errorinfo.message = "Authentication Failed"
                    chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                    chatbotResult.success = False
                    Return chatbotResult
                End If
                If appToken.Trim.Length > 0 Then
                    ' Only a return value of exactly 1 counts as authenticated. Any other value
                    ' falls through to the "Authentication Failed" branch further down.
                    Dim success5 = New LabResultBLL().AuthenticateUser(authToken, appToken)
                    If success5 = 1 Then
                        Dim patientId As String = labreq.PatientId
                        ' Ids whose trimmed length is not 10 go through PatientNoConvert, and a
                        ' 10-character id is used as given. The untrimmed value is what gets
                        ' converted. A Nothing PatientId throws at Trim, and the catch reports it
                        ' as error 500.
                        If (patientId.Trim.Length <> 10) And (patientId.Trim.Length > 0) Then
                            patientId = New PortalUserBLL().PatientNoConvert(patientId)
                            labreq.PatientId = patientId
                        End If
                        ' Short bill numbers are zero-padded to six characters, so "123" becomes
                        ' "000123" and "42" becomes "000042". PadLeft never shortens a string, so
                        ' "1234567" stays as it is. An empty bill number is left empty.
                        If (labreq.BillNo.Trim.Length <> 6) And (labreq.BillNo.Trim.Length > 0) Then
                            labreq.BillNo = labreq.BillNo.PadLeft(6, "0"c)
                        End If

                        If patientId <> "" Then
                            ' Only the first row of the "PatientApp" settings is read, for the
                            ' host address and the chatbot send URL. An empty table makes Rows(0)
                            ' throw, which the caller sees as error 500.
                            Dim dtpatientAppSettings As DataTable = New PortalUserBLL().GetMobAppSettings("PatientApp")
                            Dim hostipadres As String = dtpatientAppSettings.Rows(0)("MSC_HOSTIPADDRESS").ToString()
                            Dim chatbotsendurl As String = dtpatientAppSettings.Rows(0)("msc_chatbotSendURL").ToString()
                            Dim dtret As New DataTable
                            Dim dtLabDetails3 As DataTable
                            chatbotResult.PatientId = labreq.PatientId
                            chatbotResult.Billno = labreq.BillNo
                            ' The bill must match on patient id, bill number and mobile number
                            ' together. A Nothing table and an empty table both produce the same
                            ' 101 message asking the user to check all three values.
                            dtret = _billBLL.GetPatientDetailsFromBillno(labreq.PatientId, labreq.BillNo, labreq.MobileNo)

                            If Not IsNothing(dtret) Then
                                If dtret.Rows.Count > 0 Then
                                    ' Columns that hold DBNull are skipped, so HospitalCode1,
                                    ' MobileNo1 and PatientName keep their "" defaults instead of
                                    ' failing the cast.
                                    If Not IsDBNull(dtret.Rows(0)("MH_CODE")) Then
                                        HospitalCode1 = dtret.Rows(0)("MH_CODE")
                                    End If
                                    If Not IsDBNull(dtret.Rows(0)("BMC_MOBILENO")) Then
                                        MobileNo1 = dtret.Rows(0)("BMC_MOBILENO")
                                    End If
                                    If Not IsDBNull(dtret.Rows(0)("ptc_name")) Then
                                        PatientName = dtret.Rows(0)("ptc_name")
                                    End If
                                Else
                                    chatbotResult.errorinfo.code = 101
                                    chatbotResult.errorinfo.message = "Please check your Patient ID, Bill No and Mobile No in your bill. "
                                    chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                    chatbotResult.success = False
                                    Return chatbotResult
                                End If
                            Else
                                chatbotResult.errorinfo.code = 101
                                chatbotResult.errorinfo.message = "Please check your Patient ID, Bill No and Mobile No in your bill. "
                                chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                chatbotResult.success = False
                                Return chatbotResult
                            End If

                            chatbotResult.PatientName = PatientName
                            chatbotResult.HospitalCode = HospitalCode1
                            chatbotResult.MobileNo = MobileNo1

                            dtLabDetails3 = New DataTable
                            ' The lab rows are looked up by bill number, patient id and the
                            ' hospital code found above. Every other filter argument is passed as
                            ' "".
                            dtLabDetails3 = New PortalUserBLL().GetLabBillDetailsChatbot(labreq.BillNo, patientId, "", HospitalCode1, "", "", "", "")
                            BilIds = ""
                            BilPatientIds = ""
                            ' When this lookup returns Nothing, no link is built and no request is
                            ' sent. The method then returns the patient fields without setting
                            ' success or a message.
                            If Not IsNothing(dtLabDetails3) Then
                                Dim OrderDrRow11 As DataRow
                                If dtLabDetails3.Rows.Count > 0 Then
                                    ' PD_CODE and BMC_SLNO values are joined in row order with
                                    ' commas and no spaces. For example, two rows with PD_CODE 11
                                    ' and 12 give "11,12".
                                    For Each OrderDrRow11 In dtLabDetails3.Rows
                                        If (BilIds <> "") Then
                                            BilIds = BilIds + "," & OrderDrRow11("PD_CODE")
                                        Else
                                            BilIds = OrderDrRow11("PD_CODE")
                                        End If
                                        If (BilPatientIds <> "") Then
                                            BilPatientIds = BilPatientIds + "," & OrderDrRow11("BMC_SLNO")
                                        Else
                                            BilPatientIds = OrderDrRow11("BMC_SLNO")
                                        End If
                                    Next
                                End If
                                chatbotResult.PDCode = BilIds
                                ' A joined BMC_SLNO list shorter than 10 characters gets the
                                ' hospital code put in front. For example, hospital code "H1" and
                                ' list "4567" give "H14567". With no lab rows, the list is "" and
                                ' BmcSlno becomes just the hospital code. Lists of 10 characters
                                ' or more are used as they are.
                                If Len(BilPatientIds) < 10 Then
                                    chatbotResult.BmcSlno = HospitalCode1 & BilPatientIds
                                Else
                                    chatbotResult.BmcSlno = BilPatientIds
                                End If

                                Dim chatbotLink1 As String = ""
                                ' Both PD_CODE and BMC_SLNO lists go through GetEncriptData with
                                ' key "A". Every value is escaped with Uri.EscapeDataString
                                ' before it is put into the query string.
                                chatbotLink1 = chatbotsendurl & "?AuthId=YOUR_AUTH_ID&Mobileno=" & Uri.EscapeDataString(MobileNo1) & "&receivername=" & Uri.EscapeDataString(PatientName) + "&HoCode=" & Uri.EscapeDataString(HospitalCode1) + "&ptno=" & Uri.EscapeDataString(patientId) + "&sUrlpath=" + Uri.EscapeDataString(hostipadres) + "&Pdcode=" & Uri.EscapeDataString(localGenFun.GetEncriptData(BilIds, "A")) & "&BmcSlno=" & Uri.EscapeDataString(localGenFun.GetEncriptData(chatbotResult.BmcSlno, "A"))
                                ' ChatbotLink is the exact string sent next, with Pdcode and
                                ' BmcSlno encrypted inside it. The PDCode and BmcSlno properties
                                ' on the result keep the plain lists.
                                chatbotResult.ChatbotLink = chatbotLink1
                                ' If SendRequest returns False, the result is returned with
                                ' PatientId, Billno, patient fields, PDCode, BmcSlno and
                                ' ChatbotLink filled in, success False and error code 500.
                                If localGenFun.SendRequest(chatbotLink1, "", "GET", serviceRes, Nothing) Then
                                    ' success is True only when the reply text equals "Message
                                    ' Sent Successfully" exactly. Any other reply, even one
                                    ' differing only in case or whitespace, gives success False
                                    ' with that text as the message and errorinfo left untouched.
                                    If serviceRes = "Message Sent Successfully" Then
                                        chatbotRes = New LabResultDetails
                                        chatbotResult.success = True
                                        chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                        chatbotResult.message = serviceRes
                                    Else
                                        chatbotResErr = New LabResultDetails
                                        chatbotResult.success = False
                                        chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                        chatbotResult.message = serviceRes
                                    End If
                                Else
                                    chatbotResult.errorinfo.code = 500
                                    chatbotResult.errorinfo.message = "Internal Server Error"
                                    chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                                    chatbotResult.success = False
                                End If
                            End If
                        Else
                            chatbotResult.errorinfo.code = 101
                            ' Reached when PatientId is empty. An empty id skips the conversion
                            ' step because of its length > 0 guard.
                            chatbotResult.errorinfo.message = "Please enter PatientID"
                            chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                            chatbotResult.success = False
                            Return chatbotResult
                        End If
                    Else
                        ' A rejected token pair gets the same code and message as a missing
                        ' app-token, so a caller cannot tell the two apart.
                        chatbotResult.errorinfo.code = 101
                        chatbotResult.errorinfo.message = "Authentication Failed"
                        chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                        chatbotResult.success = False
                        Return chatbotResult
                    End If
                End If
                Return chatbotResult
            Catch ex As Exception
                ' This catches failures in header access, the BLL lookups, a missing settings row,
                ' encryption or sending. Fields filled before the failure, such as PatientId,
                ' Billno or ChatbotLink, stay on the returned object.
                chatbotResult.errorinfo.code = 500
                chatbotResult.errorinfo.message = "Internal Server Error"
                chatbotResult.apiVersion = AssemblyInfo.GetVersionNumber()
                chatbotResult.success = False
                Return chatbotResult
            End Try
        End Function

        ''' <summary>
        ''' Passes the request's doctorCode, departmentCode and sort straight to
        ''' GetHospitalListForAPI and maps each row to a HospitalList entry. A Nothing request
        ''' throws once it is authenticated and is reported as error 500.
        ''' </summary>
        Public Function GetHospitalList(HospitalListRequest As HospitalListRequest) As Hospital Implements IChatbotAPI.GetHospitalList
            Dim res As New Hospital, data As New HospitalData, boolList As Boolean
            Dim authToken As String = "", appToken As String = "", spliFlg As Integer = 0
            Try
                appToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                authToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    res.errorinfo.code = 101
                    res.errorinfo.message = "Authentication Failed"
                    res.apiVersion = AssemblyInfo.GetVersionNumber()
                    res.success = False
                    res.data = Nothing
                    Return res
                End If
                If appToken.Trim.Length > 0 Then
                    Dim success5 = New LabResultBLL().AuthenticateUser(authToken, appToken)
                    ' Unlike SendLabResults, a rejected token pair here returns code 102 "Invalid
                    ' Request", not 101.
                    If success5 = 1 Then

                        Dim dt As DataTable = New PortalUserBLL().GetHospitalListForAPI(HospitalListRequest.doctorCode, HospitalListRequest.departmentCode, HospitalListRequest.sort)
                        If Not IsNothing(dt) Then
                            If dt.Rows.Count > 0 Then
                                res.success = True
                                res.apiVersion = AssemblyInfo.GetVersionNumber()
                                res.message = ""
                                For i As Integer = 0 To dt.Rows.Count - 1
                                    Dim AppList As New HospitalList
                                    ' Concatenating with "" turns DBNull into "" so Trim cannot
                                    ' fail. Longitude, latitude and radius are returned as trimmed
                                    ' text, not numbers.
                                    AppList.hospitalCode = (dt.Rows(i)("hospitalcode") & "").Trim()
                                    AppList.hospitalName = (dt.Rows(i)("hospitalname") & "").Trim()
                                    AppList.hospitalShortCode = (dt.Rows(i)("hospitalshortname") & "").Trim()
                                    AppList.hospitalAddress = (dt.Rows(i)("hospitaladdress") & "").Trim()
                                    AppList.iconUrl = (dt.Rows(i)("MHC_IMAGEPATH") & "").Trim()
                                    AppList.hospitalLongitude = (dt.Rows(i)("MHC_Longitude") & "").Trim()
                                    AppList.hospitalLatitude = (dt.Rows(i)("MHC_LATITUDE") & "").Trim()
                                    AppList.hospitalRadius = (dt.Rows(i)("MHC_RADIUS") & "").Trim()
                                    data.hospitalList.Add(AppList)
                                Next
                                ' This assumes res.data already exists on a new Hospital.
                                ' errorinfo is set to Nothing on every successful path.
                                res.data.hospitalList = data.hospitalList
                                res.errorinfo = Nothing
                            Else
                                ' A table with no rows and a Nothing table both count as success,
                                ' with the list taken from a fresh HospitalData. Having no
                                ' hospitals is not an error.
                                res.errorinfo = Nothing
                                res.message = ""
                                res.apiVersion = AssemblyInfo.GetVersionNumber()
                                res.success = True
                                res.data.hospitalList = data.hospitalList
                            End If
                        Else
                            res.errorinfo = Nothing
                            res.message = ""
                            res.apiVersion = AssemblyInfo.GetVersionNumber()
                            res.success = True
                            res.data.hospitalList = data.hospitalList
                        End If
                        Return res
                    Else
                        res.errorinfo.code = 102
                        res.errorinfo.message = "Invalid Request"
                        res.apiVersion = AssemblyInfo.GetVersionNumber()
                        res.success = False
                        res.data = Nothing
                    End If
                Else
                    res.errorinfo.code = 101
                    res.errorinfo.message = "Authentication Failed"
                    res.apiVersion = AssemblyInfo.GetVersionNumber()
                    res.success = False
                    res.data = Nothing
                End If
                Return res
            Catch ex As Exception
                ' errorinfo may already have been set to Nothing on a success path. In that case a
                ' fresh one is borrowed from a new Hospital before the 500 code is written.
                If res.errorinfo Is Nothing Then res.errorinfo = New Hospital().errorinfo
                res.errorinfo.code = 500
                res.errorinfo.message = "Internal Server Error"
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                res.data = Nothing
                Return res
            End Try
        End Function
        ''' <summary>
        ''' Lists departments for the requested hospital, doctor and sort order, further limited by
        ''' the ChatBotDeptGroup hospital setting. Unlike the hospital list, there is no separate
        ''' row-count check: a table with zero rows just produces an empty list with success True.
        ''' </summary>
        Public Function GetDepartmentList(DepartmentListRequest As DepartmentListRequest) As Department Implements IChatbotAPI.GetDepartmentList
            Dim res As New Department, data As New DepartmentData, boolList As Boolean, hospstg As HospitalSettingsDto = New HospitalSettingsDto, _SettingBLL As New SettingsBLL()
            Dim authToken As String = "", appToken As String = "", spliFlg As Integer = 0
            Try
                appToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                authToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    res.errorinfo.code = 101
                    res.errorinfo.message = "Authentication Failed"
                    res.apiVersion = AssemblyInfo.GetVersionNumber()
                    res.success = False
                    res.data = Nothing
                    Return res
                End If
                If appToken.Trim.Length > 0 Then
                    Dim success5 = New LabResultBLL().AuthenticateUser(authToken, appToken)
                    If success5 = 1 Then
                        ' Settings must be loaded before the query because ChatBotDeptGroup is one
                        ' of its arguments. If GetHospitalSettingsForApi returns Nothing, reading
                        ' ChatBotDeptGroup throws and the caller gets error 500.
                        hospstg = _SettingBLL.GetHospitalSettingsForApi()
                        Dim dt As DataTable = New PortalUserBLL().GetDepartmentListForAPI(DepartmentListRequest.hospitalCode, DepartmentListRequest.doctorCode, DepartmentListRequest.sort, hospstg.ChatBotDeptGroup)
                        If dt IsNot Nothing Then
                            res.success = True
                            res.apiVersion = AssemblyInfo.GetVersionNumber()
                            res.message = ""
                            For i As Integer = 0 To dt.Rows.Count - 1
                                Dim AppList As New DepartmentList
                                ' dp_code, dpc_desc, DPC_ALIAS and DPC_IMAGEPATH map to code,
                                ' name, short code and icon URL. DBNull values become "".
                                AppList.departmentCode = (dt.Rows(i)("dp_code") & "").Trim()
                                AppList.departmentName = (dt.Rows(i)("dpc_desc") & "").Trim()
                                AppList.departmentShortCode = (dt.Rows(i)("DPC_ALIAS") & "").Trim()
                                AppList.iconUrl = (dt.Rows(i)("DPC_IMAGEPATH") & "").Trim()
                                data.departmentList.Add(AppList)
                            Next
                            res.data.departmentList = data.departmentList
                            res.errorinfo = Nothing
                        Else
                            res.errorinfo = Nothing
                            res.message = ""
                            res.apiVersion = AssemblyInfo.GetVersionNumber()
                            res.success = True
                            res.data.departmentList = data.departmentList
                        End If
                        Return res
                    Else
                        ' A token pair that AuthenticateUser does not accept gets 102 and a null
                        ' data object, while an empty app-token was already answered with 101.
                        res.errorinfo.code = 102
                        res.errorinfo.message = "Invalid Request"
                        res.message = ""
                        res.apiVersion = AssemblyInfo.GetVersionNumber()
                        res.success = False
                        res.data = Nothing
                    End If
                Else
                    res.errorinfo.code = 101
                    res.errorinfo.message = "Authentication Failed"
                    res.apiVersion = AssemblyInfo.GetVersionNumber()
                    res.success = False
                    res.data = Nothing
                End If
                Return res
            Catch ex As Exception
                ' This guards against errorinfo having been cleared by a success path, the same
                ' way as in the hospital list catch.
                If res.errorinfo Is Nothing Then res.errorinfo = New Department().errorinfo
                res.errorinfo.code = 500
                res.errorinfo.message = "Internal Server Error"
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                res.data = Nothing
                Return res
            End Try
        End Function
        ''' <summary>
        ''' Lists doctors filtered by hospital, department, sort order and doctorName, and by the
        ''' same ChatBotDeptGroup setting that the department list uses. Rows are mapped into
        ''' DoctorrListt entries.
        ''' </summary>
        Public Function GetDoctorList(DoctorListRequest As DoctorListRequest) As Doctor Implements IChatbotAPI.GetDoctorList
            Dim res As New Doctor, data As New DoctorData, boolList As Boolean, hospstg As HospitalSettingsDto = New HospitalSettingsDto, _SettingBLL As New SettingsBLL()
            Dim authToken As String = "", appToken As String = "", spliFlg As Integer = 0, AppName = "PatientApp"
            Try
                appToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
                authToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    res.errorinfo.code = 101
                    res.errorinfo.message = "Authentication Failed"
                    res.apiVersion = AssemblyInfo.GetVersionNumber()
                    res.success = False
                    res.data = Nothing
                    Return res
                End If
                If appToken.Trim.Length > 0 Then
                    Dim success5 = New LabResultBLL().AuthenticateUser(authToken, appToken)
                    If success5 = 1 Then
                        ' Settings come first for the same reason as in the department list:
                        ' ChatBotDeptGroup is passed into the doctor query.
                        hospstg = _SettingBLL.GetHospitalSettingsForApi()
                        Dim imagepath = New PortalUserBLL().GetImagePath(AppName)
                        Dim dt As DataTable = New PortalUserBLL().GetDoctorListForAPI(DoctorListRequest.hospitalCode, DoctorListRequest.departmentCode, DoctorListRequest.sort, DoctorListRequest.doctorName, hospstg.ChatBotDeptGroup)
                        If dt IsNot Nothing Then
                            res.success = True
                            res.apiVersion = AssemblyInfo.GetVersionNumber()
                            res.message = ""
                            For i As Integer = 0 To dt.Rows.Count - 1
                                Dim AppList As New DoctorrListt
                                AppList.doctorCode = (dt.Rows(i)("do_code") & "").Trim()
                                AppList.doctorName = (dt.Rows(i)("doc_name") & "").Trim()
                                AppList.doctorShortName = (dt.Rows(i)("doc_alias") & "").Trim()
                                AppList.description = (dt.Rows(i)("doc_qual") & "").Trim()
                                ' A doctor's department code and name come from the sp_code and
                                ' spc_desc columns, not the dp_code and dpc_desc columns that the
                                ' department list reads.
                                AppList.departmentCode = (dt.Rows(i)("sp_code") & "").Trim()
                                AppList.departmentName = (dt.Rows(i)("spc_desc") & "").Trim()
                                AppList.hospitalCode = (dt.Rows(i)("hospitalcode") & "").Trim()
                                AppList.hospitalName = (dt.Rows(i)("hospitalname") & "").Trim()
                                ' Rating and review count are passed on as trimmed text from
                                ' don_avgreview and don_reviewtotcount. A doctor with DBNull in
                                ' these columns gets "" rather than zero.
                                AppList.rating = (dt.Rows(i)("don_avgreview") & "").Trim()
                                AppList.reviewCount = (dt.Rows(i)("don_reviewtotcount") & "").Trim()
                                data.doctorList.Add(AppList)
                            Next
                            res.data.doctorList = data.doctorList
                            res.errorinfo = Nothing
                        Else
                            ' A Nothing table still returns success True with the empty list from
                            ' a fresh DoctorData, the same as the other list operations.
                            res.errorinfo = Nothing
                            res.message = ""
                            res.apiVersion = AssemblyInfo.GetVersionNumber()
                            res.success = True
                            res.data.doctorList = data.doctorList
                        End If
                        Return res
                    Else
                        res.errorinfo.code = 102
                        res.errorinfo.message = "Invalid request"
                        res.message = ""
                        res.apiVersion = AssemblyInfo.GetVersionNumber()
                        res.success = False
                        res.data = Nothing
                    End If
                Else
                    res.errorinfo.code = 101
                    res.errorinfo.message = "Authentication Failed"
                    res.apiVersion = AssemblyInfo.GetVersionNumber()
                    res.success = False
                    res.data = Nothing
                End If
                Return res
            Catch ex As Exception
                ' A fresh errorinfo is taken from a new Doctor when a success path has already
                ' cleared it, so the 500 code can always be written.
                If res.errorinfo Is Nothing Then res.errorinfo = New Doctor().errorinfo
                res.errorinfo.code = 500
                res.errorinfo.message = "Internal Server Error"
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                res.data = Nothing
                Return res
            End Try
        End Function
    End Class

End Namespace

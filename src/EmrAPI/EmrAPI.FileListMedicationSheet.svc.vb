Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Configuration
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json

Namespace EmrAPI

    Partial Public Class EmrAPI
        Implements IEmrAPI

        Public Function EMRFilelist(EMRFilelistResquest As EMRFilelistResquest) As EMRFilelistResponse Implements IEmrAPI.EMRFilelist
            Dim result As New EMRFilelistResponse()
            Dim comFunction As New GenFunction()
            Dim phyFile As New PhyFileBLL()
            Dim patientFile As New PatientFileBLL()
            Dim dtattachfile As DataTable
            Dim patientPath As String = ""
            Dim clntPath As String = ""
            Dim imgPath As String
            Dim url As String = ""
            Dim filepath As String = ""
            Dim Hsettings = New HospitalSettingsDto
            Dim portal = New SettingsBLL

            Try
                Dim request As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If ValidateUserToken(userToken, userId) Then
                    ' The error is set before throwing so the catch block keeps the invalid-input
                    ' code instead of replacing it with a 500. An empty patientid is rejected
                    ' here, but a non-empty one is not checked further.
                    If String.IsNullOrEmpty(EMRFilelistResquest.patientid) Then
                        result.errorinfo = Me.SetError(ErrorNumber.InvalidInputParameters, "Invalid IP Number")
                        Throw New System.Exception(result.errorinfo.message)
                    End If
                    ' Each row of this category table becomes one folder in the response, keyed by
                    ' its SLNO and NAME columns.
                    Dim dtFflise As DataTable = phyFile.GetPhyFileCategory("Y", EMRFilelistResquest.patientid, 0, True, False, "")
                    imgPath = ConfigurationManager.AppSettings("PatientFileFolder")
                    Hsettings = portal.GetHospitalSettings()
                    ' This returns early without the catch block, so success keeps its default,
                    ' data is not filled and no transaction is logged.
                    If IsNothing(dtFflise) Then
                        result.errorinfo = Me.SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return result
                    End If
                    Dim filelistarry As New List(Of EMRFilelists)
                    ' A folder is added even when it has no attachments. In that case its files
                    ' are never assigned and keep whatever default EMRFilelists gives them.
                    For Each dr As DataRow In dtFflise.Rows
                        Dim fileOBJS As New EMRFilelists()
                        Dim filelistdataArry = New List(Of EMRFilelistData) From {}
                        fileOBJS.folderId = CStr(dr("SLNO"))
                        fileOBJS.folderName = CStr(dr("NAME"))
                        ' The attachment lookup uses the patient id upper-cased and trimmed. The
                        ' path building and scanned-path lookup below use the id exactly as sent.
                        dtattachfile = patientFile.Loadfile(EMRFilelistResquest.patientid.ToUpper().Trim(), CStr(dr("SLNO")))
                        If dtattachfile.Rows.Count > 0 Then
                            Dim imgRoot As String
                            ' The root prefix depends on the PatientFileFolder setting. A missing
                            ' key gives "PatientDocs/", an empty value gives no prefix, and any
                            ' other value gets a slash appended, so "Docs" gives "Docs/".
                            If IsNothing(imgPath) Then
                                imgRoot = "PatientDocs/"
                            ElseIf String.IsNullOrEmpty(imgPath) Then
                                imgRoot = ""
                            Else
                                imgRoot = imgPath + "/"
                            End If
                            ' This lookup runs again for each folder that has files, although it
                            ' depends only on the patient id. url is declared outside the loop, so
                            ' if a later lookup returns no rows, url keeps the value found for an
                            ' earlier folder, or "" if none was found.
                            Dim GetScannedFilePathtbl As DataTable = patientFile.GetScannedFilePath(EMRFilelistResquest.patientid)
                            If GetScannedFilePathtbl.Rows.Count > 0 Then
                                ' Only the first row's SFC_HTTPPATH is used, and a DBNull value
                                ' becomes "".
                                url = CStr(IIf(IsDBNull(GetScannedFilePathtbl.Rows(0)("SFC_HTTPPATH")), "", GetScannedFilePathtbl.Rows(0)("SFC_HTTPPATH")))
                            End If
                            ' The physical folder name comes from GetPhyFolderName, not from the
                            ' NAME column. For example, the root "PatientDocs/", patient "P1" and
                            ' folder name "Lab" give "PatientDocs/P1/Lab".
                            patientPath = imgRoot + EMRFilelistResquest.patientid + "/" + phyFile.GetPhyFolderName(CInt(dr("SLNO")), "Y")
                            clntPath = EMRFilelistResquest.patientid + "/" + phyFile.GetPhyFolderName(CInt(dr("SLNO")), "Y")
                            For Each dtfile As DataRow In dtattachfile.Rows
                                ' A non-empty scanned HTTP path is preferred as the base.
                                ' Otherwise the hospital's WebImagePath is used. A base "B" and
                                ' file "a.pdf" give "B/PatientDocs/P1/Lab/a.pdf".
                                If url <> "" Then
                                    filepath = url + "/" + patientPath + "/" & dtfile("FTPFILENAME")
                                Else
                                    filepath = Hsettings.WebImagePath + "/" + patientPath + "/" & dtfile("FTPFILENAME")
                                End If
                                Dim filelistdataobj As New EMRFilelistData
                                ' Each optional column maps DBNull to "", so the client never
                                ' receives a null id, name, type or description.
                                filelistdataobj.id = If(IsDBNull(dtfile("PFILEID")), "", dtfile("PFILEID").ToString())
                                filelistdataobj.name = If(IsDBNull(dtfile("FILENAME")), "", dtfile("FILENAME").ToString())
                                filelistdataobj.url = filepath
                                filelistdataobj.mimeType = If(IsDBNull(dtfile("FILETYPE")), "", dtfile("FILETYPE").ToString())
                                ' The document date carries only the day. The upload date adds a
                                ' 24-hour time with no UTC offset, for example "2020-01-05
                                ' 14:30:00".
                                filelistdataobj.documentDate = If(IsDBNull(dtfile("DOCDATE")), "", Convert.ToDateTime(dtfile("DOCDATE")).ToString("yyyy-MM-dd"))
                                filelistdataobj.uploadDate = If(IsDBNull(dtfile("EDITDATE")), "", Convert.ToDateTime(dtfile("EDITDATE")).ToString("yyyy-MM-dd HH:mm:ss"))
                                filelistdataobj.description = If(IsDBNull(dtfile("DESCRIPTION")), "", dtfile("DESCRIPTION").ToString())
                                Dim listname As EMRFilelistData = filelistdataobj
                                filelistdataArry.Add(listname)
                            Next
                            With fileOBJS
                                .files = filelistdataArry
                            End With
                        End If
                        filelistarry.Add(fileOBJS)
                    Next
                    ' The folder list is attached only after every folder is built. An exception
                    ' partway through goes to the catch block, which discards data entirely.
                    result.data.fileAttachments = filelistarry
                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                    result.success = True
                    result.errorinfo = Nothing

                    ' A transaction is logged only on this success path. DO_CODE and MH_CODE are
                    ' left empty because this request carries neither.
                    Dim logData As New MobappTransactionLog
                    logData.APINAME = "EMRFilelist"
                    logData.DO_CODE = ""
                    logData.MH_CODE = ""
                    logData.DESCRIPTION = "/v1/inpatient/EMRFilelist"
                    ' All request headers are logged as a name-to-value JSON object. The values of
                    ' userToken and Authorization are replaced with "***", and those names are
                    ' matched case-insensitively.
                    Dim headerData As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "Authorization", StringComparison.OrdinalIgnoreCase), "***", request.Headers(k))))
                    logData.headerData = headerData
                    MobileapptransactioLog(logData)

                    Return result
                Else
                    ' On authentication failure, success keeps its default and apiVersion is not
                    ' set, because it is assigned only on the success and exception paths.
                    result.errorinfo = Me.SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return result
                End If
            Catch ex As System.Exception
                ' A specific error set before a throw is kept. A 500 is filled in only when there
                ' is no error object or its message is Nothing.
                If IsNothing(result.errorinfo) OrElse IsNothing(result.errorinfo.message) Then
                    result.errorinfo = Me.SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.success = False
                result.data = Nothing
                comFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, since both branches of the Try return directly.
            Return result
        End Function

        ''' <summary>
        ''' The method returns a link rather than data. It reads a host address from the "EMRApp"
        ''' mobile app settings and appends a MedicationSheet page path with the request fields as
        ''' escaped query parameters. A Session value derived from the IP number is added last.
        ''' </summary>
        Public Function GetMedicationSheetList(MedicationSheetRequest As MedicationSheetRequest) As MedicationSheetResponse Implements IEmrAPI.GetMedicationSheetList
            Dim finalResult As New MedicationSheetResponse()
            Dim flag As Boolean = Nothing
            Dim result As String = ""
            Dim common As New GenFunction

            Try
                Dim request As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' apiVersion is set before validation, so authentication-failure responses carry
                ' it too, unlike EMRFilelist.
                finalResult.apiVersion = AssemblyInfo.GetVersionNumber()
                flag = ValidateUserToken(userToken, userId)
                If flag = True Then
                    ' Four fields are required and are checked in this order, so the first missing
                    ' one decides the message. admitDate, cvSlNo and trSlNo are optional.
                    If String.IsNullOrEmpty(MedicationSheetRequest.doCode) Then
                        finalResult.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New System.Exception(finalResult.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(MedicationSheetRequest.ipNo) Then
                        finalResult.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP No")
                        Throw New System.Exception(finalResult.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(MedicationSheetRequest.patientId) Then
                        finalResult.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New System.Exception(finalResult.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(MedicationSheetRequest.hospitalCode) Then
                        finalResult.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New System.Exception(finalResult.errorinfo.message)
                    End If


                    Dim MBL = New PortalUserBLL

                    ' Only the first settings row is read. An empty table makes Rows(0) throw,
                    ' which the catch block reports as an internal server error.
                    Dim dtApp As DataTable = MBL.GetMobAppSettings("EMRApp")
                    Dim HostIP As String = dtApp.Rows(0).Item("MSC_HOSTIPADDRESS").ToString
                    ' Appending "" turns a Nothing field into an empty string before escaping,
                    ' because Uri.EscapeDataString throws on null. Escaping keeps values such as
                    ' "A B" (sent as "A%20B") or ones containing "&" from breaking the query
                    ' string.
                    result = HostIP & "/NS/MedicationSheet.aspx?ReqType=MedicationsheetAPI&Pt_No=" & Uri.EscapeDataString(MedicationSheetRequest.patientId & "")
                    result = result & "&IpNo=" & Uri.EscapeDataString(MedicationSheetRequest.ipNo & "")
                    result = result & "&DoCode=" & Uri.EscapeDataString(MedicationSheetRequest.doCode & "")
                    result = result & "&AdmitDate=" & Uri.EscapeDataString(MedicationSheetRequest.admitDate & "")
                    result = result & "&CvSlno=" & Uri.EscapeDataString(MedicationSheetRequest.cvSlNo & "")
                    result = result & "&TrSlno=" & Uri.EscapeDataString(MedicationSheetRequest.trSlNo & "")
                    ' OPIP is always "IP" and Cmodule is always sent empty, whatever the request
                    ' holds.
                    result = result & "&OPIP=IP"
                    result = result & "&Cmodule="
                    result = result & "&HoCode=" & Uri.EscapeDataString(MedicationSheetRequest.hospitalCode & "")
                    result = result & "&MenuName=" & Uri.EscapeDataString("Medication Record")
                    ' The Session value is appended without escaping. It comes from GetHMACSHA256
                    ' over the IP number and a fixed key string, so it changes only with ipNo.
                    result = result & "&Session=" & (common.GetHMACSHA256(MedicationSheetRequest.ipNo, "ElAPISession", True))

                    If result <> "" Then
                        finalResult.data.Link = result
                        finalResult.success = True
                        finalResult.errorinfo = Nothing
                    Else
                        finalResult.apiVersion = AssemblyInfo.GetVersionNumber()
                        finalResult.success = False
                        finalResult.data = Nothing
                    End If

                    ' Unlike EMRFilelist, this log records the doctor and hospital codes from the
                    ' request.
                    Dim logData As New MobappTransactionLog
                    logData.APINAME = "GetMedicationSheetList"
                    logData.DO_CODE = MedicationSheetRequest.doCode
                    logData.MH_CODE = MedicationSheetRequest.hospitalCode
                    logData.DESCRIPTION = "/v1/inpatient/GetMedicationSheetList"
                    Dim headerData As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "Authorization", StringComparison.OrdinalIgnoreCase), "***", request.Headers(k))))
                    logData.headerData = headerData
                    MobileapptransactioLog(logData)

                Else
                    finalResult.errorinfo = Me.SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return finalResult
                End If
            Catch ex As System.Exception
                If IsNothing(finalResult.errorinfo) OrElse IsNothing(finalResult.errorinfo.message) Then
                    finalResult.errorinfo = Me.SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                finalResult.apiVersion = AssemblyInfo.GetVersionNumber()
                finalResult.success = False
                finalResult.data = Nothing
                common.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' The success path falls through to here, because the Try has no Return on success.
            Return finalResult
        End Function

        ''' <summary>
        ''' The method builds a fixed list of reference request types from the requested type
        ''' without any database call. "OP" gives four types and "IP" gives two.
        ''' </summary>
        Public Function referenceRequestTypeList(referenceRequest As referenceRequestTypeListRequest) As referenceRequestTypeListResponse Implements IEmrAPI.referenceRequestTypeList
            Dim result As New referenceRequestTypeListResponse
            Dim commonFunction As New GenFunction
            Dim code As String = ""
            Dim xmlBRef As String = ""
            Dim dt As New DataTable

            Try
                Dim request As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                ' Setting apiVersion and an empty wrapper before authentication means a
                ' failed-authentication response still has a data object to serialise.
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.data = New referenceRequestTypewrap
                If ValidateUserToken(userToken, userId) Then
                    ' The transaction is logged right after authentication, before requestType is
                    ' checked. Requests with an invalid type are therefore logged too.
                    Dim logData As New MobappTransactionLog
                    logData.APINAME = "referenceRequestTypeList"
                    logData.DESCRIPTION = "/v1/inpatient/referenceRequestTypeList"
                    Dim headerData As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "Authorization", StringComparison.OrdinalIgnoreCase), "***", request.Headers(k))))
                    logData.headerData = headerData
                    MobileapptransactioLog(logData)

                    ' In Visual Basic, a Nothing string compares equal to "", so a missing
                    ' requestType is rejected here as well. Any other value that is neither "OP"
                    ' nor "IP" passes and yields success with an empty list.
                    If referenceRequest.requestType = "" Then
                        result.errorinfo = Me.SetError(ErrorNumber.InvalidInputParameters, "Invalid Reference Type")
                        Throw New System.Exception(result.errorinfo.message)
                    End If

                    ' The DataTable only stages the text and value pairs. The loop below copies
                    ' them into the response in insertion order.
                    dt.Columns.Add("ReqTypeText")
                    dt.Columns.Add("ReqTypeValue")

                    If referenceRequest.requestType = "OP" Then
                        Dim dtr As DataRow = dt.NewRow()
                        dtr("ReqTypeText") = "Consultation"
                        dtr("ReqTypeValue") = "V"
                        dt.Rows.Add(dtr)

                        dtr = dt.NewRow()
                        dtr("ReqTypeText") = "Admission"
                        dtr("ReqTypeValue") = "A"
                        dt.Rows.Add(dtr)

                        dtr = dt.NewRow()
                        dtr("ReqTypeText") = "Advance Booking"
                        dtr("ReqTypeValue") = "B"
                        dt.Rows.Add(dtr)

                        dtr = dt.NewRow()
                        dtr("ReqTypeText") = "Diet Counseling"
                        dtr("ReqTypeValue") = "D"
                        dt.Rows.Add(dtr)
                    End If

                    If referenceRequest.requestType = "IP" Then
                        Dim dtr As DataRow = dt.NewRow()
                        dtr("ReqTypeText") = "Reference to IP"
                        dtr("ReqTypeValue") = "I"
                        dt.Rows.Add(dtr)

                        dtr = dt.NewRow()
                        dtr("ReqTypeText") = "Diet Counseling"
                        dtr("ReqTypeValue") = "D"
                        dt.Rows.Add(dtr)
                    End If

                    If dt.Rows.Count > 0 Then
                        For Each dtRow As DataRow In dt.Rows
                            Dim referenceRequestType As New referenceRequestType
                            With referenceRequestType
                                ' Appending "" turns a DBNull cell into an empty string, although
                                ' every cell here is filled from a literal.
                                .ReqTypeText = dtRow("ReqTypeText") & ""
                                .ReqTypeValue = dtRow("ReqTypeValue") & ""
                            End With
                            result.data.referenceRequestType.Add(referenceRequestType)
                        Next
                    End If

                    result.success = True
                    result.errorinfo = Nothing
                Else
                    result.errorinfo = Me.SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                End If

                ' Both success and authentication failure return here. On failure, success keeps
                ' its default and data stays an empty wrapper.
                Return result
            Catch ex As System.Exception
                ' Unlike the other two methods, this check looks only at whether errorinfo exists,
                ' not at its message.
                If IsNothing(result.errorinfo) Then
                    result.errorinfo = Me.SetError(ErrorNumber.InternalServerError, "internal server error")
                End If
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.success = False
                result.data = Nothing
                commonFunction.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return result
        End Function

    End Class

End Namespace

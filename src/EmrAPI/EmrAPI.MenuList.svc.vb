Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports Newtonsoft.Json

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Reads the caller's credentials from the HTTP headers and checks them with
        ''' ValidateUserToken. It then loads the menu rows for the hospital and user type, and turns
        ''' each row into a MenuList entry. Each entry carries a JSON preview built by
        ''' FillSnapShotforEachMenu. A transaction log entry is written only on the successful path.
        ''' A failed token check returns an error without logging, and any exception is turned into
        ''' an internal-server-error response with success False and data cleared.
        ''' </summary>
        Public Function GetMenuList(ByVal menuListRequest As MenuListRequest) As MenuListResponse Implements IEmrAPI.GetMenuList
            Dim objMenuListResponse As New MenuListResponse
            Dim mobAppSettingsVo As New MobAppSettingsBLL
            Dim func As New GenFunction
            Dim isUserAuth As Boolean = Nothing
            Dim dt As New DataTable
            Try

                Dim objRequest = New HttpRequestMessageProperty()
                ' The headers come from the HttpRequestMessageProperty stored under "httpRequest"
                ' in the current operation's incoming message properties, so the empty property
                ' created just above is immediately replaced.
                objRequest = (CType(OperationContext.Current.IncomingMessageProperties("httpRequest"),  _
                   HttpRequestMessageProperty))
                'Check the authenticated User Access by validating the
                'token that is passed in the header
                Dim authToken = objRequest.Headers("userToken")
                Dim pUserId = objRequest.Headers("userId")
                Dim pUserType = objRequest.Headers("userType")
                ' Missing headers are replaced with defaults so the token check never receives
                ' Nothing. A request without a userType header is handled as type "D".
                If IsNothing(authToken) Then
                    authToken = ""
                End If
                If IsNothing(pUserId) Then
                    pUserId = ""
                End If
                If IsNothing(pUserType) Then
                    pUserType = "D"
                End If
                ' The version and an empty data wrapper are set before the token check, so an
                ' authentication failure still returns a version and a non-null data object whose
                ' menuList is unset.
                objMenuListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                objMenuListResponse.data = New MenuListWrap
                If (ValidateUserToken(authToken, pUserId)) Then
                    Dim bllEmrAPI = New EMRAppBLL
                    Dim moduleOrgUnitLevel As String
                    ' Maps the user type to a module level: "D" gives "DM", "N" gives "NM", and
                    ' any other value (for example "X") also gives "DM". The same level goes to
                    ' GetMenuDetails and to FillSnapShotforEachMenu, where "DM" selects one set of
                    ' menu keywords and every other value selects the nurse set.
                    If (pUserType = "D") Then
                        moduleOrgUnitLevel = "DM"
                    ElseIf (pUserType = "N") Then
                        moduleOrgUnitLevel = "NM"
                    Else
                        moduleOrgUnitLevel = "DM"
                    End If
                    Dim xx As HttpContext = HttpContext.Current
                    ' The hospital code is put into the session under "hoCode" before the menu
                    ' lookup, so it is available to the rest of the request, including the
                    ' snapshot calls made for each row.
                    xx.Session("hoCode") = menuListRequest.hospitalCode
                    dt = bllEmrAPI.GetMenuDetails("EA", pUserId, menuListRequest.hospitalCode, pUserType, moduleOrgUnitLevel)
                    ' A Nothing table is treated as a failure: an error is returned with success
                    ' left at its default and no menu list created.
                    If IsNothing(dt) Then
                        objMenuListResponse.errorinfo = SetError(TransactionStatus.InternalServerError, "internal server error")
                        Return objMenuListResponse
                    End If
                    ' The list is created even when there are no rows, so an authenticated call
                    ' that finds nothing still returns success with an empty list rather than a
                    ' missing one.
                    objMenuListResponse.data.menuList = New List(Of MenuList)
                    If dt.Rows.Count > 0 Then
                        Dim row As DataRow
                        For Each row In dt.Rows
                            ' Concatenating with "" turns DBNull column values into empty strings.
                            ' Each row triggers one snapshot lookup, so ten menu rows mean ten
                            ' downstream list calls. An exception raised inside
                            ' FillSnapShotforEachMenu reaches this method's Catch and discards the
                            ' whole menu list.
                            objMenuListResponse.data.menuList.Add(New MenuList With {
                                    .keyword = (row("CMENU_UNIQUEID") & ""),
                                    .name = (row("MENUNAME") & ""),
                                    .menuId = (row("MENUID") & ""),
                                    .snapShot = FillSnapShotforEachMenu((row("CMENU_UNIQUEID") & ""), menuListRequest.patientId, menuListRequest.ipNo, menuListRequest.doCode, menuListRequest.hospitalCode, moduleOrgUnitLevel)})

                        Next

                    End If

                    ' success is set to True only here. Every earlier return leaves it at its
                    ' default, and the Catch sets it to False.
                    objMenuListResponse.success = True
                    objMenuListResponse.errorinfo = Nothing
                    Dim objTransactionLog As New MobappTransactionLog
                    objTransactionLog.APINAME = "GetMenuList"
                    objTransactionLog.DO_CODE = ""
                    objTransactionLog.MH_CODE = menuListRequest.hospitalCode
                    objTransactionLog.DESCRIPTION = "/v1/inpatient/menu_list"
                    Dim header = objRequest.Headers
                    ' Builds a dictionary of every request header for the log, replacing the
                    ' userToken value (matched in any letter case) with "***". For example,
                    ' headers userId=U1 and UserToken=abc are logged as
                    ' {"userId":"U1","UserToken":"***"}.
                    Dim h1 = header.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(e) If(String.Equals(e, "userToken", StringComparison.OrdinalIgnoreCase), "***", header(e)))
                    Dim headerDetails = JsonConvert.SerializeObject(h1)
                    objTransactionLog.headerData = headerDetails
                    ' Logging happens only on this success path. Authentication failures, the
                    ' Nothing-table return and exceptions write no transaction log entry.
                    MobileapptransactioLog(objTransactionLog)
                    Return objMenuListResponse
                Else
                    objMenuListResponse.errorinfo = SetError(TransactionStatus.AuthenticationFailed, "Authentication Failed.")
                    Return objMenuListResponse
                End If
            Catch ex As Exception

                ' An error message already placed in errorinfo before the exception is kept. Only
                ' when there is none is the generic internal-server-error message used.
                If IsNothing(objMenuListResponse.errorinfo) OrElse IsNothing(objMenuListResponse.errorinfo.message) Then
                    objMenuListResponse.errorinfo = SetError(TransactionStatus.InternalServerError, "Internal server error.")
                End If
                objMenuListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                objMenuListResponse.success = False
                ' data is cleared so that a partly filled menu list is never returned alongside a
                ' failure.
                objMenuListResponse.data = Nothing


                ' The file log entry combines the declaring type name, the method name, the
                ' exception message and the raw request URL, and passes the exception itself
                ' along.
                func.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + "Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, String.Empty, String.Empty)
            End Try
            ' Reached only after the Catch has run, because every path inside the Try returns
            ' directly.
            Return objMenuListResponse
        End Function


        ''' <summary>
        ''' Returns a JSON preview for one menu keyword by calling the matching list method on this
        ''' same class and serializing its whole response object. The result is an empty string when
        ''' the keyword is not recognised or the returned list is empty. menuType "DM" selects the
        ''' keywords in the first branch, and any other menuType selects the nurse keywords. Because
        ''' the result is a string, the caller embeds it in MenuList.snapShot as JSON text inside
        ''' the outer JSON.
        ''' </summary>
        Private Function FillSnapShotforEachMenu(ByVal menuKeyword As String, ByVal patientId As String, ByVal ipNo As String, ByVal doctorCode As String, ByVal hospitalCode As String, ByVal menuType As String) As String
            ' This one variable carries the result for every keyword branch and stays "" unless a
            ' branch fills it.
            Dim vitalsListJSONOutput As String = ""
            Dim func As New GenFunction
            Dim DiagnosisJSONOutput As String
            DiagnosisJSONOutput = ""
            Dim PrevDiagnosisJSONOutput As String
            Dim InvestigationJSONOutput As String
            Dim progressNotesJSONOutput As String
            PrevDiagnosisJSONOutput = ""

            InvestigationJSONOutput = ""
            progressNotesJSONOutput = ""
            Dim dtIpRefInvestigation As New DataTable
            Dim dtIPDiagnosis As New DataTable
            Dim diagnosisBll As New IpDiagnosisBLL
            Dim investigationBll As New IPInvestigationBLL
            Dim bllEmrApp As New EMRAppBLL
            Dim consultation As New IPConsultDto
            Dim consultBll As New IPConsultBLL
            Dim pageCount As Integer = 0
            Dim totalRecords As Integer = 0
            Dim diagnosisResponse As New DiagnosisListResponse
            Dim investigationResponse As New InvestigationListResponse
            Dim progressNotesResponse As New ProgressNotesListResponse
            Dim specialCareResponse As New SpecialCareListResponse
            Dim vitalsResponse As New VitalsListResponse
            Dim prescriptionResponse As New PrescriptionListResponse
            Dim medicationResponse As New MedicationSheetResponse
            Dim referenceResponse As New previousReferenceListResponse
            If (menuType = "DM") Then
                If (menuKeyword = "DIAGNOSIS") Then
                    Dim diagnosisNeed As New DiagnosisListRequest
                    diagnosisNeed.cvSlNo = ""
                    diagnosisNeed.trSlNo = ""
                    diagnosisNeed.doCode = doctorCode
                    diagnosisNeed.hospitalCode = hospitalCode
                    diagnosisNeed.ipNo = ipNo
                    diagnosisNeed.patientId = patientId
                    diagnosisNeed.admitDate = ""
                    ' The call stays in-process, and the response's data is read without a null
                    ' check, so a Nothing data object raises an exception that fails the whole
                    ' menu request in GetMenuList.
                    diagnosisResponse = GetPreviousDiagnosisList(diagnosisNeed)
                    If (diagnosisResponse.data.diagnosisList.Count > 0) Then
                        ' Lists longer than five are cut down to the items whose orderId is at
                        ' most 5. For example, eight items numbered 1 to 8 leave items 1 to 5.
                        ' Lists of five or fewer are kept whole, whatever their orderId values.
                        If (diagnosisResponse.data.diagnosisList.Count > 5) Then
                            Dim q As IEnumerable(Of Diagnosis) = From diagnosisItem In diagnosisResponse.data.diagnosisList
                                                                 Where diagnosisItem.orderId <= 5
                                                                 Select diagnosisItem

                            diagnosisResponse.data.diagnosisList = q.ToList()
                        End If
                        ' The whole response is serialized, including its version and error
                        ' fields, not only the diagnosis list.
                        vitalsListJSONOutput = JsonConvert.SerializeObject(diagnosisResponse)
                    End If
                ElseIf (menuKeyword = "INVESTIGATION") Then
                    Dim investigationRequest As New InvestigationListRequest
                    investigationRequest.hospitalCode = hospitalCode
                    investigationRequest.ipNo = ipNo
                    investigationRequest.patientId = patientId
                    investigationRequest.doCode = doctorCode
                    investigationRequest.admitDate = ""
                    investigationRequest.cvSlNo = ""
                    investigationRequest.trSlNo = ""
                    investigationResponse = GetInvestigationList(investigationRequest)
                    If investigationResponse.data.investigationList.Count > 0 Then
                        vitalsListJSONOutput = JsonConvert.SerializeObject(investigationResponse)
                    End If
                ElseIf (menuKeyword = "PROGRESSNOTES") Then
                    Dim progressNotesRequest As New ProgressNotesListRequest
                    progressNotesRequest.doCode = doctorCode
                    progressNotesRequest.hospitalCode = hospitalCode
                    progressNotesRequest.ipNo = ipNo
                    progressNotesRequest.patientId = patientId
                    ' Instead of trimming afterwards, the progress-notes preview is limited
                    ' through paging: the first page of five notes of type "ProgressNotes" with no
                    ' search term.
                    progressNotesRequest.noteType = "ProgressNotes"
                    progressNotesRequest.listCount = 5
                    progressNotesRequest.pageIndex = 1
                    progressNotesRequest.searchTerm = ""

                    progressNotesResponse = GetProgressNotes(progressNotesRequest)

                    If progressNotesResponse.data.progressNotes.Count > 0 Then
                        vitalsListJSONOutput = JsonConvert.SerializeObject(progressNotesResponse)
                    End If
                ElseIf (menuKeyword = "SPECIALCAREREQUEST") Then
                    Dim specialCareRequest As New SpecialCareListRequest
                    specialCareRequest.doCode = doctorCode
                    specialCareRequest.ipNo = ipNo
                    ' Only the doctor code and IP number are sent for special care, and the result
                    ' is then cut to orderId 5 or less, like the diagnosis list.
                    specialCareResponse = GetSpecialCareList(specialCareRequest)
                    If (specialCareResponse.data.specialCareList.Count > 0) Then
                        If (specialCareResponse.data.specialCareList.Count > 5) Then
                            Dim q As IEnumerable(Of SpecialCare) = From specialCareItem In specialCareResponse.data.specialCareList
                                                                   Where specialCareItem.orderId <= 5
                                                                   Select specialCareItem

                            specialCareResponse.data.specialCareList = q.ToList()
                        End If
                        vitalsListJSONOutput = JsonConvert.SerializeObject(specialCareResponse)
                    End If
                ElseIf (menuKeyword = "VITALSIGNS") Then
                    Dim vitalsRequest As New VitalsListRequest
                    vitalsRequest.doCode = doctorCode
                    vitalsRequest.hospitalCode = hospitalCode
                    vitalsRequest.ipNo = ipNo
                    vitalsResponse = GetVitalsList(vitalsRequest)
                    If (vitalsResponse.data.vitalsList.Count > 0) Then
                        vitalsListJSONOutput = JsonConvert.SerializeObject(vitalsResponse)
                    End If
                ElseIf (menuKeyword = "PRESCRIPTION") Then
                    Dim prescriptionRequest As New PrescriptionListRequest
                    prescriptionRequest.doCode = doctorCode
                    prescriptionRequest.hospitalCode = hospitalCode
                    prescriptionRequest.ipNo = ipNo
                    prescriptionRequest.patientId = patientId
                    prescriptionResponse = GetPrescriptionList(prescriptionRequest)
                    ' The emptiness test for prescriptions looks one level deeper, at the
                    ' prescriptionDetails collection inside prescriptionList.
                    If (prescriptionResponse.data.prescriptionList.prescriptionDetails.Count > 0) Then
                        vitalsListJSONOutput = JsonConvert.SerializeObject(prescriptionResponse)
                    End If
                ElseIf (menuKeyword = "MEDICATIONSHEET") Then
                    Dim medicationRequest As New MedicationSheetRequest
                    Dim funcMedicationSheet As New GenFunction
                    medicationRequest.hospitalCode = hospitalCode
                    medicationRequest.ipNo = ipNo
                    medicationRequest.patientId = patientId
                    medicationRequest.doCode = doctorCode
                    medicationRequest.admitDate = ""
                    medicationRequest.cvSlNo = ""
                    medicationRequest.trSlNo = ""
                    medicationResponse = GetMedicationSheetList(medicationRequest)
                    ' For the medication sheet, the emptiness test uses the Link collection of the
                    ' response data.
                    If (medicationResponse.data.Link.Count > 0) Then
                        vitalsListJSONOutput = JsonConvert.SerializeObject(medicationResponse)
                    End If
                ElseIf (menuKeyword = "REFERENCEDOCTOR") Then
                    Dim referenceRequest As New previousReferenceListRequest
                    referenceRequest.hospitalCode = hospitalCode
                    referenceRequest.ipNo = ipNo
                    referenceRequest.patientId = patientId
                    referenceRequest.doCode = doctorCode
                    ' The "fromMenuCall" marker is passed to previousReferenceList. This is the
                    ' only branch that checks the response data for Nothing before reading its
                    ' list.
                    referenceRequest.check = "fromMenuCall"
                    referenceResponse = Me.previousReferenceList(referenceRequest)

                    If (referenceResponse.data IsNot Nothing) Then
                        If (referenceResponse.data.previousReferenceList.Count > 0) Then
                            vitalsListJSONOutput = JsonConvert.SerializeObject(referenceResponse)
                        End If
                    Else
                        vitalsListJSONOutput = ""
                    End If
                Else
                    ' An unrecognised keyword under "DM" yields an empty snapshot rather than an
                    ' error.
                    vitalsListJSONOutput = ""
                End If
            Else
                'Nurse Modules snapshot
                Dim nurseNotesResponse As NurseNotesListResponse
                Dim dailyVisitEntryListResponse As New PreviousDailyVisitEntryListResponse
                Dim nurseMedicineRequestListResponse As New PreviousNurseMedicineListResponse
                nurseNotesResponse = New NurseNotesListResponse
                Dim procedureRequestListResponse As New PreviousProcedureListResponse
                Dim serviceEntryListResponse As New PreviousServiceEntryListResponse
                ' The daily-visit lookup is keyed only by IP number, and results beyond five are
                ' cut to orderId 5 or less.
                If (menuKeyword = "DAILYVISITENTRY") Then
                    Dim dailyVisitEntryRequest As New PreviousDailyVisitEntryListRequest
                    dailyVisitEntryRequest.ipNo = ipNo

                    dailyVisitEntryListResponse = GetPreviousDailyVisitEntryList(dailyVisitEntryRequest)
                    If (dailyVisitEntryListResponse.data.dailyVisitEntryList.Count > 0) Then
                        If (dailyVisitEntryListResponse.data.dailyVisitEntryList.Count > 5) Then
                            Dim q As IEnumerable(Of DailyVisitEntryList) = From dailyVisitEntry In dailyVisitEntryListResponse.data.dailyVisitEntryList
                                                                           Where dailyVisitEntry.orderId <= 5
                                                                           Select dailyVisitEntry

                            dailyVisitEntryListResponse.data.dailyVisitEntryList = q.ToList()
                        End If
                        vitalsListJSONOutput = JsonConvert.SerializeObject(dailyVisitEntryListResponse)
                    End If
                ElseIf ((menuKeyword) = "MEDICINEREQUEST") Then
                    Dim nurseMedicineRequestListRequest As New PreviousNurseMedicineListRequest
                    nurseMedicineRequestListRequest.ipNo = ipNo
                    ' Medicine requests are also looked up by IP number alone and cut to orderId 5
                    ' or less when more than five come back.
                    nurseMedicineRequestListResponse = GetPreviousNurseMedicineRequestList(nurseMedicineRequestListRequest)
                    If (nurseMedicineRequestListResponse.data.previousNurseMedicineRequestList.Count > 0) Then
                        If (nurseMedicineRequestListResponse.data.previousNurseMedicineRequestList.Count > 5) Then
                            Dim q As IEnumerable(Of PreviousNurseMedicineRequestList) = From nurseMedicineRequest In nurseMedicineRequestListResponse.data.previousNurseMedicineRequestList
                                                                                        Where nurseMedicineRequest.orderId <= 5
                                                                                        Select nurseMedicineRequest

                            nurseMedicineRequestListResponse.data.previousNurseMedicineRequestList = q.ToList()
                        End If
                        vitalsListJSONOutput = JsonConvert.SerializeObject(nurseMedicineRequestListResponse)
                    End If
                ElseIf (menuKeyword = "NURSENOTES") Then
                    Dim nurseNotesRequestListRequest As New NurseNotesListRequest
                    nurseNotesRequestListRequest.doCode = doctorCode
                    nurseNotesRequestListRequest.hospitalCode = hospitalCode
                    nurseNotesRequestListRequest.ipNo = ipNo
                    ' Nurse notes use paging for the preview, taking page 1 with five entries and
                    ' no search term, the same way progress notes do.
                    nurseNotesRequestListRequest.listCount = 5
                    nurseNotesRequestListRequest.pageIndex = 1
                    nurseNotesRequestListRequest.patientId = patientId
                    nurseNotesRequestListRequest.searchTerm = ""
                    nurseNotesResponse = GetNurseNotes(nurseNotesRequestListRequest)
                    If (nurseNotesResponse.data.nurseNotes.Count > 0) Then
                        vitalsListJSONOutput = JsonConvert.SerializeObject(nurseNotesResponse)
                    End If
                ElseIf (menuKeyword) = "PROCEDUREREQUEST" Then
                    Dim procedureRequest As New PreviousProcedureListRequest
                    procedureRequest.ipNo = ipNo
                    procedureRequest.patientId = patientId
                    ' Procedure requests are looked up by IP number and patient ID, then trimmed
                    ' the same way as the other nurse lists.
                    procedureRequestListResponse = GetPreviousProcedureRequestList(procedureRequest)
                    If procedureRequestListResponse.data.previousProcedureList.Count > 0 Then
                        If procedureRequestListResponse.data.previousProcedureList.Count > 5 Then
                            Dim q As IEnumerable(Of PreviousProcedureList) = From previousProcedure In procedureRequestListResponse.data.previousProcedureList
                                                                             Where previousProcedure.orderId <= 5
                                                                             Select previousProcedure

                            procedureRequestListResponse.data.previousProcedureList = q.ToList()
                        End If
                        vitalsListJSONOutput = JsonConvert.SerializeObject(procedureRequestListResponse)
                    End If
                ElseIf (menuKeyword = "SERVICEENTRY") Then
                    Dim previousSerivceEntryListRequest As New PreviousServiceEntryListRequest
                    previousSerivceEntryListRequest.ipNo = ipNo
                    ' The type "Multiple" is sent with the service-entry request. The result is
                    ' trimmed to orderId 5 or less when more than five entries return.
                    previousSerivceEntryListRequest.type = "Multiple"
                    serviceEntryListResponse = GetPreviousServiceEntryList(previousSerivceEntryListRequest)
                    If (serviceEntryListResponse.data.serviceEntryList.Count > 0) Then
                        If (serviceEntryListResponse.data.serviceEntryList.Count > 5) Then
                            Dim q As IEnumerable(Of ServiceEntryList) = From serviceEntry In serviceEntryListResponse.data.serviceEntryList
                                                                        Where serviceEntry.orderId <= 5
                                                                        Select serviceEntry

                            serviceEntryListResponse.data.serviceEntryList = q.ToList()
                        End If
                        vitalsListJSONOutput = JsonConvert.SerializeObject(serviceEntryListResponse)
                    End If
                Else
                    ' Any keyword not in the nurse set yields an empty snapshot.
                    vitalsListJSONOutput = ""
                End If
            End If

            ' The returned value is "" when the keyword is unknown or its list is empty; otherwise
            ' it is the serialized response.
            Return vitalsListJSONOutput
        End Function
    End Class
End Namespace

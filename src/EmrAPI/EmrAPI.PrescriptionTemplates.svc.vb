Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.HttpContext
Imports System.ServiceModel.Channels
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Reflection

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Prescription"
        ''' <summary>
        ''' Returns the code and name of each prescription template that GetPrescriptionTemplate
        ''' yields for a hospital, doctor, scope flag and optional search term. Authentication from
        ''' headers, validation errors thrown into the Catch block and the success-only transaction
        ''' log follow the same pattern as the other EmrAPI operations.
        ''' </summary>
        Public Function GetPrescriptionTemplateList(prescriptionTemplateListRequest As PrescriptionTemplateListRequest) As PrescriptionTemplateListResponse Implements IEmrAPI.GetPrescriptionTemplateList
            Dim prescriptionTemplateListResponse As New PrescriptionTemplateListResponse
            Dim mobAppSettingsBLL As New MobAppSettingsBLL
            Dim getApiVersion As New GenFunction
            Dim isErrorInSession As Boolean = Nothing
            Dim prescriptionTemplateDt As New DataTable
            Dim prescriptionBLL As New PrescriptionBLL

            Dim type As String = ""
            Try
                ' Headers come from the raw HTTP request property of the WCF context. Missing
                ' values become "" below, so ValidateUserToken never receives Nothing.
                Dim httpRequest As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim authToken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")
                If IsNothing(authToken) Then
                    authToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' Version and an empty wrapper are set before authentication, so an authentication
                ' failure still returns both.
                prescriptionTemplateListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                prescriptionTemplateListResponse.data = New PrescriptionTemplateListWrap
                If (ValidateUserToken(authToken, userId) = True) Then
                    ' Doctor code is checked before hospital code here, the reverse of
                    ' GetPrescriptionSettings, so a request missing both reports "Invalid Doctor
                    ' code". The errorinfo set before each throw is what the Catch block returns.
                    If String.IsNullOrEmpty(prescriptionTemplateListRequest.doCode) Then
                        prescriptionTemplateListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw (New Exception(prescriptionTemplateListResponse.errorinfo.message))
                    End If
                    If String.IsNullOrEmpty(prescriptionTemplateListRequest.hospitalCode) Then
                        prescriptionTemplateListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw (New Exception(prescriptionTemplateListResponse.errorinfo.message))
                    End If
                    ' showAll chooses the type passed to GetPrescriptionTemplate: False sends "D"
                    ' and True sends an empty string.
                    If prescriptionTemplateListRequest.showAll = False Then
                        type = "D"
                    Else
                        type = ""
                    End If
                    ' A Nothing search term is passed on as Nothing; otherwise every apostrophe is
                    ' doubled, so a term a'b is sent as a''b. The hospital and doctor codes get
                    ' the same doubling. They cannot be Nothing here because the checks above have
                    ' already thrown for empty values.
                    Dim searchTerm As String = prescriptionTemplateListRequest.searchTerm
                    If Not IsNothing(searchTerm) Then
                        searchTerm = searchTerm.Replace("'", "''")
                    End If
                    prescriptionTemplateDt = prescriptionBLL.GetPrescriptionTemplate(type, prescriptionTemplateListRequest.hospitalCode.Replace("'", "''"), prescriptionTemplateListRequest.doCode.Replace("'", "''"), searchTerm)
                    ' Only a Nothing table takes this branch. It returns an error with data left
                    ' as the empty wrapper, success not set and no transaction log.
                    If IsNothing(prescriptionTemplateDt) Then
                        prescriptionTemplateListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return prescriptionTemplateListResponse
                    End If
                    ' The list is created before the row check, so zero matching templates gives
                    ' an empty list with success True rather than a null list.
                    prescriptionTemplateListResponse.data.prescriptionTemplateList = New List(Of PrescriptionTemplate)
                    If prescriptionTemplateDt.Rows.Count > 0 Then
                        ' Each row supplies the template code from co_code and its name from
                        ' coc_desc. Appending "" turns a DBNull into an empty string.
                        For Each row As DataRow In prescriptionTemplateDt.Rows
                            prescriptionTemplateListResponse.data.prescriptionTemplateList.Add(
                                New PrescriptionTemplate With {
                                    .templateCode = row.Item("co_code") & "",
                                    .templateName = row.Item("coc_desc") & ""
                                    })
                        Next
                    End If
                    prescriptionTemplateListResponse.success = True
                    prescriptionTemplateListResponse.errorinfo = Nothing

                    ' The transaction log is written only after a successful build. The header
                    ' JSON below drops userToken in any letter case.
                    Dim mobappTransactionLog As New MobappTransactionLog
                    mobappTransactionLog.APINAME = "GetPrescriptionTemplateList"
                    mobappTransactionLog.DO_CODE = prescriptionTemplateListRequest.doCode
                    mobappTransactionLog.MH_CODE = prescriptionTemplateListRequest.hospitalCode
                    mobappTransactionLog.DESCRIPTION = "/v1/inpatient/prescription_template_list"
                    Dim JSONString As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) httpRequest.Headers(k)))
                    mobappTransactionLog.headerData = JSONString
                    MobileapptransactioLog(mobappTransactionLog)
                    Return prescriptionTemplateListResponse
                Else
                    ' Authentication failure returns directly, so the Catch block and the
                    ' transaction log are both skipped.
                    prescriptionTemplateListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")

                    Return prescriptionTemplateListResponse
                End If
            Catch ex As Exception
                ' An errorinfo set by a validation check is kept; any other exception, such as one
                ' from GetPrescriptionTemplate, gets the generic message. Data is cleared, success
                ' becomes False, and the method name and raw URL are written to the file log.
                If IsNothing(prescriptionTemplateListResponse.errorinfo) OrElse IsNothing(prescriptionTemplateListResponse.errorinfo.message) Then
                    prescriptionTemplateListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                prescriptionTemplateListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                prescriptionTemplateListResponse.success = False
                prescriptionTemplateListResponse.data = Nothing
                getApiVersion.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the Catch block, since the Try returns on every other path.
            Return prescriptionTemplateListResponse
        End Function
#End Region

#Region "Template Medicine"
        ''' <summary>
        ''' Loads the medicines of one prescription template for a doctor and shapes each row into a
        ''' PrescriptionDetails entry with its own frequency list. The doctor's AllergyDisplay
        ''' setting is read first and passed into the template query. Authentication, validation
        ''' errors, the success-only log and Catch handling match GetPrescriptionTemplateList.
        ''' </summary>
        Public Function GetTemplateMedicineList(templateMedicineListRequest As TemplateMedicineListRequest) As TemplateMedicineListResponse Implements IEmrAPI.GetTemplateMedicineList
            Dim templateMedicineListResponse As New TemplateMedicineListResponse
            Dim mobAppSettingsBLL As New MobAppSettingsBLL
            Dim getApiVersion As New GenFunction
            Dim isErrorInSession As Boolean = Nothing
            Dim templateMedicineDt As New DataTable
            Dim allergyDisplay As Boolean = False
            ' type is fixed at "I" and is passed unchanged to LoadTemplateWisePresc.
            Dim type As String = "I"
            Dim prescriptionBLL As New PrescriptionBLL
            Dim doctorSettingsDto As New DoctorSettingsDto
            Dim settingsBLL As New SettingsBLL
            Dim hospitalSettingsDto As New HospitalSettingsDto
            Try
                Dim httpRequest As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim authToken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                Dim userType As String = httpRequest.Headers("userType")
                If IsNothing(authToken) Then
                    authToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                templateMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                templateMedicineListResponse.data = New TemplateMedicineListWrap
                If (ValidateUserToken(authToken, userId) = True) Then
                    ' Only doctor and hospital codes are required; patientId, templateCode and
                    ' pharmacyCode may be absent and are defaulted further down. Doctor code is
                    ' checked first.
                    If String.IsNullOrEmpty(templateMedicineListRequest.doCode) Then
                        templateMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw (New Exception(templateMedicineListResponse.errorinfo.message))
                    End If
                    If String.IsNullOrEmpty(templateMedicineListRequest.hospitalCode) Then
                        templateMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw (New Exception(templateMedicineListResponse.errorinfo.message))
                    End If

                    ' Always true after the hospital check above. Unlike the other operations, the
                    ' session gets the code with apostrophes doubled and under the key "HoCode".
                    If Not String.IsNullOrEmpty(templateMedicineListRequest.hospitalCode) Then
                        HttpContext.Current.Session("HoCode") = templateMedicineListRequest.hospitalCode.Replace("'", "''")
                    End If
                    ' Doctor settings are looked up with the apostrophe-doubled doctor code. The
                    ' result is used directly, so a Nothing result makes reading AllergyDisplay
                    ' throw. The Catch block then reports the generic internal error rather than
                    ' an early return.
                    doctorSettingsDto = settingsBLL.GetDoctorSettings(templateMedicineListRequest.doCode.Replace("'", "''"))
                    allergyDisplay = doctorSettingsDto.AllergyDisplay
                    ' If(value, "") turns an absent patientId, templateCode or pharmacyCode into
                    ' "" before apostrophes are doubled, so Replace is never called on Nothing.
                    ' The other arguments are fixed: two empty strings, type "I", the doctor's
                    ' AllergyDisplay flag and the text "False".
                    templateMedicineDt = prescriptionBLL.LoadTemplateWisePresc(If(templateMedicineListRequest.patientId, "").Replace("'", "''"), If(templateMedicineListRequest.templateCode, "").Replace("'", "''"), templateMedicineListRequest.doCode.Replace("'", "''"), "", "", If(templateMedicineListRequest.pharmacyCode, "").Replace("'", "''"), type, allergyDisplay, "False")
                    ' Only a Nothing table reaches this branch, which returns InternalServerError
                    ' with the empty wrapper and writes no transaction log.
                    If IsNothing(templateMedicineDt) Then
                        templateMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return templateMedicineListResponse
                    End If
                    ' Created before the row check, so a template with no medicines returns an
                    ' empty list and success True.
                    templateMedicineListResponse.data.templateMedicines = New List(Of PrescriptionDetails)
                    If templateMedicineDt.Rows.Count > 0 Then
                        For Each row As DataRow In templateMedicineDt.Rows
                            ' Each row becomes one PrescriptionDetails. Query columns are copied
                            ' as text, with DBNull becoming "". Fields with no template value,
                            ' such as dates, discontinuation details, status and day number, are
                            ' sent as "". billQuantity, opnKey and pdc_SlNo are "0", modType is
                            ' "IP", saveAndEdited is "F", and category reads the column spelled
                            ' "Catagory". frequencyList comes from
                            ' FillFrequencyForTemplateMedicineList with that row's Frequency,
                            ' Time, ItemCode, ItemSlno and FMCode, called once per row.
                            templateMedicineListResponse.data.templateMedicines.Add(
                                New PrescriptionDetails With {
                                    .autoTimeChange = row.Item("AutoTimeChange") & "",
                                    .billed = row.Item("Billed") & "",
                                    .billQuantity = "0",
                                    .cancelled = row.Item("Cancelled") & "",
                                    .category = row.Item("Catagory") & "",
                                    .categoryAlias = row.Item("catgalias") & "",
                                    .changeQuantity = row.Item("changeqty") & "",
                                    .controlledDrug = row.Item("ControlledDrug") & "",
                                    .dayNo = "",
                                    .dayNoDescription = "",
                                    .disContinuedBy = "",
                                    .disContinuedDate = "",
                                    .disContinuedReason = "",
                                    .dosage = row.Item("Dosage") & "",
                                    .dosageQuantity = row.Item("DosageQty") & "",
                                    .drSlNo = "",
                                    .drugMarked = "",
                                    .externalMedicine = row.Item("ExternalMedicine") & "",
                                    .favourites = row.Item("Favourite") & "",
                                    .fmCode = row.Item("FMCode") & "",
                                    .frequency = row.Item("Frequency") & "",
                                    .frequencyCode = row.Item("FrequencyCode") & "",
                                    .genericCode = row.Item("GenericCode") & "",
                                    .genericName = row.Item("GenericName") & "",
                                    .imcStatus = "",
                                    .imd_PrescriptionEndDate = "",
                                    .imd_prescriptionStartDate = "",
                                    .intMedStatus = row.Item("ITC_STATUS") & "",
                                    .isConsumable = row.Item("IsConsumable") & "",
                                    .itemCode = row.Item("ItemCode") & "",
                                    .itemSlNo = row.Item("ItemSlno") & "",
                                    .mark = row.Item("Mark") & "",
                                    .medicineDate = "",
                                    .medicineDrugCode = row.Item("MedicineDrugCode") & "",
                                    .medicineName = row.Item("MedicineName") & "",
                                    .medicineRepeatReason = "",
                                    .modType = "IP",
                                    .mrp = row.Item("MRP") & "",
                                    .multiDosage = row.Item("MultiDosage") & "",
                                    .multiDosageQuantity = row.Item("multidosageqty") & "",
                                    .multipleFrequency = row.Item("MultipleFreq") & "",
                                    .onceOnly = row.Item("OnceOnly") & "",
                                    .opnKey = "0",
                                    .pdc_SlNo = "0",
                                    .period = row.Item("Period") & "",
                                    .periodType = row.Item("PeriodType") & "",
                                    .periodTypeDescription = row.Item("PeriodTypeDesc") & "",
                                    .pharmacyCode = row.Item("PharmacyCode") & "",
                                    .prescriptionDate = row.Item("PrescDate") & "",
                                    .prescriptionEndDate = "",
                                    .prescriptionStartDate = "",
                                    .prescriptionType = row.Item("PrescType") & "",
                                    .remarkCode = row.Item("RMCode") & "",
                                    .remarks = row.Item("Remarks") & "",
                                    .removed = row.Item("Removed") & "",
                                    .removeReason = "",
                                    .requestPriority = row.Item("RequestPriority") & "",
                                    .roa_Code = row.Item("ROA_CODE") & "",
                                    .route = row.Item("Route") & "",
                                    .routeCode = row.Item("RouteCode") & "",
                                    .saveAndEdited = "F",
                                    .saved = row.Item("Saved") & "",
                                    .scheme = row.Item("Scheme") & "",
                                    .sendRequest = row.Item("SendRequest") & "",
                                    .slNo = row.Item("Slno") & "",
                                    .status = "",
                                    .strength = row.Item("Strength") & "",
                                    .time = row.Item("Time") & "",
                                    .totalQuantity = row.Item("Total_Qty") & "",
                                    .totalValue = row.Item("TotalValue") & "",
                                    .uom = row.Item("UOM") & "",
                                    .uomCode = row.Item("UOMCode") & "",
                                    .frequencyList = FillFrequencyForTemplateMedicineList(row.Item("Frequency") & "", row.Item("Time") & "", row.Item("ItemCode") & "", row.Item("ItemSlno") & "", row.Item("FMCode") & "")
                                    })
                        Next
                    End If
                    ' Success is marked only after every row and its frequency list are built. An
                    ' exception in FillFrequencyForTemplateMedicineList or a missing column sends
                    ' the whole call to the Catch block.
                    templateMedicineListResponse.success = True
                    templateMedicineListResponse.errorinfo = Nothing

                    ' The log records the API name, doctor and hospital codes as received, without
                    ' the apostrophe doubling, plus the route text.
                    Dim mobappTransactionLog As New MobappTransactionLog
                    mobappTransactionLog.APINAME = "GetTemplateMedicineList"
                    mobappTransactionLog.DO_CODE = templateMedicineListRequest.doCode
                    mobappTransactionLog.MH_CODE = templateMedicineListRequest.hospitalCode
                    mobappTransactionLog.DESCRIPTION = "/v1/inpatient/template_medicine_list"
                    ' Same header serialisation as the other operations, excluding userToken in
                    ' any letter case.
                    Dim JSONString As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) httpRequest.Headers(k)))
                    mobappTransactionLog.headerData = JSONString
                    MobileapptransactioLog(mobappTransactionLog)
                    Return templateMedicineListResponse
                Else
                    ' Authentication failure returns without throwing, so the version and empty
                    ' wrapper stay in the response and nothing is logged.
                    templateMedicineListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return templateMedicineListResponse
                End If
            Catch ex As Exception
                ' A validation message set before a throw is kept, including the doctor or
                ' hospital code messages. Any other failure gets the generic text, with success
                ' False and data Nothing.
                If IsNothing(templateMedicineListResponse.errorinfo) OrElse IsNothing(templateMedicineListResponse.errorinfo.message) Then
                    templateMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                templateMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                templateMedicineListResponse.success = False
                templateMedicineListResponse.data = Nothing
                getApiVersion.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the Catch block, since every other path returns inside the Try.
            Return templateMedicineListResponse
        End Function
#End Region

    End Class
End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web
Imports Newtonsoft.Json

Namespace EmrAPI

    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Builds one response of prescription flags for a hospital and a doctor. It reads the auth
        ''' values from HTTP headers, then loads hospital-wide and per-doctor settings and copies
        ''' them into five groups, each flag paired with a fixed display label. Input errors are
        ''' thrown inside the Try so the Catch block turns them into a failed response. The Catch
        ''' block keeps the specific error that was set just before each throw.
        ''' </summary>
        Public Function GetPrescriptionSettings(ByVal prescriptionSettingRequest As PrescriptionSettingRequest) As PrescriptionSettingResponse Implements IEmrAPI.GetPrescriptionSettings
            Dim response As New PrescriptionSettingResponse
            Dim objMobAppSettings As New MobAppSettingsBLL
            Dim objGen As New GenFunction
            Dim isValid As Boolean = False
            Dim dtFirst As New DataTable
            Dim dtSecond As New DataTable
            Dim dtThird As New DataTable
            Dim dtFourth As New DataTable
            Dim dtFifth As New DataTable
            Try
                ' The WCF operation context carries the underlying HTTP request as the
                ' "httpRequest" message property. Its headers, not the request body, supply the
                ' token and user id. Any exception raised while reading them is handled by the
                ' Catch block and reported as an internal server error.
                Dim request As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                ' Absent headers are replaced with empty strings, so ValidateUserToken receives
                ' text rather than Nothing. A request with no token header is checked with "".
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' The version and an empty data wrapper are set before authentication. An
                ' authentication failure therefore still returns the API version and a non-null
                ' data object; only the Catch block sets data to Nothing.
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.data = New PrescriptionSettingWrap
                ' Settings are read only when the token validates against the user id. Otherwise
                ' the Else branch returns AuthenticationFailed without writing the transaction
                ' log.
                If ValidateUserToken(userToken, userId) Then
                    ' Hospital code is checked before doctor code, so a request missing both
                    ' reports "Invalid Hospital code". Setting errorinfo before the throw matters
                    ' because the Catch block keeps any errorinfo whose message is already set.
                    ' The caller then sees InvalidInputParameters with this text instead of the
                    ' generic internal error.
                    If String.IsNullOrEmpty(prescriptionSettingRequest.hoCode) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(response.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(prescriptionSettingRequest.doCode) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(response.errorinfo.message)
                    End If
                    Dim hospitalSettings As New HospitalSettingsDto
                    Dim objSettings As New SettingsBLL
                    Dim objHospital As New HospitalBLL
                    Dim doctorSettings As New DoctorSettingsDto
                    ' GetHospitalSettings takes no hospital argument, so the session value stored
                    ' here is the only hospital code this request gives it. Keep this assignment
                    ' ahead of both settings calls.
                    HttpContext.Current.Session("hoCode") = prescriptionSettingRequest.hoCode
                    hospitalSettings = objSettings.GetHospitalSettings()
                    doctorSettings = objSettings.GetDoctorSettings(prescriptionSettingRequest.doCode)
                    ' A missing doctor or hospital settings object returns at once with
                    ' InternalServerError, and the doctor check runs first. This path bypasses the
                    ' Catch block, so data stays the empty wrapper created earlier and no
                    ' transaction log entry is written.
                    If IsNothing(doctorSettings) Then
                        response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return response
                    End If
                    If IsNothing(hospitalSettings) Then
                        response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return response
                    End If

                    ' The IP group copies four hospital flags unchanged. Each Desc member is a
                    ' fixed label sent with its flag, so the client can show it without text of
                    ' its own.
                    response.data.Genaral_IP_PrescriptionSetting = New GenaralIPPrescriptionSetting With {
                        .EnableIpMedcRequestDesc = "Medicine Requisition",
                        .EnableIpMedcRequest = hospitalSettings.EnableIpMedcRequest,
                        .EnableDrugScheduleDesc = "Drug Schedule",
                        .EnableDrugSchedule = hospitalSettings.EnableDrugSchedule,
                        .HidePrescColumnsDesc = "Hide Some prescription Entries",
                        .HidePrescColumns = hospitalSettings.HidePrescColumns,
                        .IsOnceOnlyDrugDesc = "Once Only Drugs Entry",
                        .IsOnceOnlyDrug = hospitalSettings.IsOnceOnlyDrug
                    }

                    ' The OP group likewise copies six hospital flags unchanged, each with its
                    ' fixed label.
                    response.data.Genaral_OP_PrescriptionSetting = New GeneralOPPrescriptionSetting With {
                        .SendMedRequestToPharmacyDesc = "Send Medicine Requisition to Pharmacy",
                        .SendMedRequestToPharmacy = hospitalSettings.SendMedRequestToPharmacy,
                        .chkGenericnameonlyDesc = "Generic Name Only In Prescription Print",
                        .chkGenericnameonly = hospitalSettings.chkGenericnameonly,
                        .CheckMedGenDesc = "Generic Name (Brand Name) In Prescription Print",
                        .CheckMedGen = hospitalSettings.CheckMedGen,
                        .ShowOtherDiagnosisDesc = "Show other diagnosis in prescription print",
                        .ShowOtherDiagnosis = hospitalSettings.ShowOtherDiagnosis,
                        .PharmacywisemedicineDesc = "Pharmacy wise medicine request in prescription",
                        .Pharmacywisemedicine = hospitalSettings.Pharmacywisemedicine,
                        .AlertOnMedicineGivenDesc = "Show medicine duplicated alert if it is pending to generate bill or billed",
                        .AlertOnMedicineGiven = hospitalSettings.AlertOnMedicineGiven
                    }

                    ' In the doctor group, flags stored as text become booleans through IIf, and
                    ' only exactly "Y" gives True; "N" or "" give False. Some members repeat
                    ' others: hideUOM and hideDrugsOnceOnly reuse the hospital's HidePrescColumns
                    ' and IsOnceOnlyDrug, and enableGenericMediniceAlert reuses the
                    ' PrevGenericAlert test. enableDuplicateMediniceAlert reuses
                    ' EnableDuplicatePrescription, so changing one source value changes two
                    ' members. hideSignAuth is True only when DigitalSignNeeded is True.
                    response.data.Genaral_Doc_PrescriptionSetting = New GeneralDocPrescriptionSetting With {
                        .ShowAllGeneric = doctorSettings.ShowAllGeneric,
                        .ShowAllGenericDesc = "Show All Generic",
                        .ShowStoreStock = doctorSettings.ShowStoreStock,
                        .ShowStoreStockDesc = "Display Store Stock In Prescription",
                        .DisablePharmacySelection = doctorSettings.DisablePharmacySelection,
                        .DisablePharmacySelectionDesc = "Disable pharmacy selection",
                        .DisableAllergyAlert = doctorSettings.DisableAllergyAlert,
                        .DisableAllergyAlertDesc = "Disable Allergy Alert in Prescription and Treatment Summary",
                        .DefaultPharmacyNotNeeded = doctorSettings.DefaultPharmacyNotNeeded,
                        .DefaultPharmacyNotNeededDesc = "Default pharmacy not needed in prescription",
                        .AllergyMandatory = doctorSettings.AllergyMandatory,
                        .AllergyMandatoryDesc = "Set Allergy as Mandatory",
                        .ExternalPharmacyRequest = IIf(doctorSettings.ExternalPharmacyRequest = "Y", True, False),
                        .ExternalPharmacyRequestDesc = "Send Prescription to External Pharmacy",
                        .PrevGenericAlert = IIf(doctorSettings.PrevGenericAlert = "Y", True, False),
                        .PrevGenericAlertDesc = "Enable duplicate Generic Prescription alert",
                        .EnableDuplicatePrescription = doctorSettings.EnableDuplicatePrescription,
                        .EnableDuplicatePrescriptionDesc = "Enable duplicate medicine prescription",
                        .PrevPrescAlert = IIf(doctorSettings.PrevPrescAlert = "Y", True, False),
                        .PrevPrescAlertDesc = "Enable duplicate Prescription alert based on previous visit",
                        .EnableAgeGroupMedBlock = doctorSettings.EnableAgeGroupMedBlock,
                        .EnableAgeGroupMedBlockDesc = "Enable Age wise Medicine Blocking",
                        .ShowAllPharmacyStockInPresc = IIf(doctorSettings.ShowAllPharmacyStockInPresc = "Y", True, False),
                        .ShowAllPharmacyStockInPrescDesc = "Stock From All Pharmacy In Prescription",
                        .ShowStockStatus = doctorSettings.ShowStockStatus,
                        .ShowStockStatusDesc = "Show stock available(Yes/No) instead of showing stock quantity",
                        .AllergyDisplay = doctorSettings.AllergyDisplay,
                        .AllergyDisplayDesc = "Display Allergic medicine in Prescription",
                        .AnyWhereSearch = doctorSettings.AnyWhereSearch,
                        .AnyWhereSearchDesc = "Enable AnyWhere Search",
                        .AutoAdviceNumberCalculation = doctorSettings.AutoAdviceNumberCalculation,
                        .AutoAdviceNumberCalculationDesc = "Enable Automatic Medicine Number Calculation",
                        .ShowAllFrequency = doctorSettings.ShowAllFrequency,
                        .ShowAllFrequencyDesc = "Show All Frequency",
                        .ShowAllMedicine = doctorSettings.ShowAllMedicine,
                        .ShowAllMedicineDesc = "Show All Medicine",
                        .hideUOM = hospitalSettings.HidePrescColumns,
                        .hideUOMDesc = "Hide Some prescription Entries",
                        .hideDrugsOnceOnly = hospitalSettings.IsOnceOnlyDrug,
                        .hideDrugsOnceOnlyDesc = "Once Only Drugs Entry",
                        .hideSignAuth = IIf(doctorSettings.DigitalSignNeeded = True, True, False),
                        .hideSignAuthDesc = "Hide Digital Sign Auth",
                        .enableGenericMediniceAlert = IIf(doctorSettings.PrevGenericAlert = "Y", True, False),
                        .enableGenericMediniceAlertDesc = "Enable Genaric Medicine Alert",
                        .enableDuplicateMediniceAlert = doctorSettings.EnableDuplicatePrescription,
                        .enableDuplicateMediniceAlertDesc = "Enable duplicate medicine prescription"
                    }

                    ' Five text flags here use the same "Y" test. The UOM, route, period and
                    ' remark flags pass through as stored, each with a one-word label.
                    response.data.Doc_OP_PrescriptionSetting = New DocOPPrescriptionSetting With {
                        .PrescRegLang = IIf(doctorSettings.PrescRegLang = "Y", True, False),
                        .PrescRegLangDesc = "Frequency and Remarks as Regional language in prescription print",
                        .DisablePharmSendReqSelection = IIf(doctorSettings.DisablePharmSendReqSelection = "Y", True, False),
                        .DisablePharmSendReqSelectionDesc = "Disable send request to pharmacy selection",
                        .ExternalMedicineDefault = doctorSettings.ExternalMedicineDefault,
                        .ExternalMedicineDefaultDesc = "Default External Medicine",
                        .RemarksdosagecolMandatory = doctorSettings.RemarksdosagecolMandatory,
                        .RemarksdosagecolMandatoryDesc = "Enable dosage mandatory in prescription",
                        .OPPrecUOMNonMandatory = doctorSettings.OPPrecUOMNonMandatory,
                        .OPPrecUOMNonMandatoryDesc = "UOM",
                        .OPPrecRouteNonMandatory = doctorSettings.OPPrecRouteNonMandatory,
                        .OPPrecRouteNonMandatoryDesc = "Route",
                        .OPPrecPeriodNonMandatory = doctorSettings.OPPrecPeriodNonMandatory,
                        .OPPrecPeriodNonMandatoryDesc = "Period",
                        .OPPrecRemarkNonMandatory = doctorSettings.OPPrecRemarkNonMandatory,
                        .OPPrecRemarkNonMandatoryDesc = "Remark",
                        .HidePrescHospitalHead = IIf(doctorSettings.HidePrescHospitalHead = "Y", True, False),
                        .HidePrescHospitalHeadDesc = "Hide Hospital Header",
                        .HidePrescDrHead = IIf(doctorSettings.HidePrescDrHead = "Y", True, False),
                        .HidePrescDrHeadDesc = "Hide Doctor Details from Header"
                    }

                    ' AutoPrescSelection and DrugMarkWithoutTime are compared with the text
                    ' "True", not "Y", so a stored "Y" in either yields False.
                    ' NewPrescTemplateStyle is turned into text with CStr, and every other value
                    ' passes through unchanged.
                    response.data.Doc_IP_PrescriptionSetting = New DocIPPrescriptionSetting With {
                        .SendMedReqToNS = doctorSettings.SendMedReqToNS,
                        .SendMedReqToNSDesc = "Medicine Request To Nursing Station",
                        .AutoPrescSelection = IIf(doctorSettings.AutoPrescSelection = "True", True, False),
                        .AutoPrescSelectionDesc = "Automatic Selection In Prescription",
                        .DrugMarkWithoutTime = IIf(doctorSettings.DrugMarkWithoutTime = "True", True, False),
                        .DrugMarkWithoutTimeDesc = "Enable Drug Scheduling Without Time",
                        .HidePrescriptionColumns = doctorSettings.HidePrescriptionColumns,
                        .HidePrescriptionColumnsDesc = "Hide Prescription Columns",
                        .PrescColumnsMandatory = doctorSettings.PrescColumnsMandatory,
                        .PrescColumnsMandatoryDesc = "Remarks & Route Mandatory in Prescription",
                        .ShowAllTPRValues = doctorSettings.ShowAllTPRValues,
                        .ShowAllTPRValuesDesc = "Show All TPR Values In Progress Notes Summary",
                        .SetColorForPrescStatus = doctorSettings.SetColorForPrescStatus,
                        .SetColorForPrescStatusDesc = "Set Color For Prescription Status",
                        .ShowConsumableToDrugMarking = doctorSettings.ShowConsumableToDrugMarking,
                        .ShowConsumableToDrugMarkingDesc = "Show Prescribed consumables in Drug Marking",
                        .HideScheduleTime = doctorSettings.HideScheduleTime,
                        .HideScheduleTimeDesc = "Hide Schedule Time",
                        .IPPharmacy = doctorSettings.IPPharmacy,
                        .IPPharmacyDesc = "Default IP Pharmacy",
                        .NewPrescTemplateStyle = CStr(doctorSettings.NewPrescTemplateStyle),
                        .NewPrescTemplateStyleDesc = "Load Prescription Templates"
                    }

                    ' Success is marked and any error cleared only after all five groups are
                    ' built. An exception while building any group reaches the Catch block, which
                    ' sets success to False and data to Nothing.
                    response.success = True
                    response.errorinfo = Nothing
                    ' The transaction log entry records the API name, doctor code, hospital code
                    ' and route text. It is written only on this success path.
                    Dim objLog As New MobappTransactionLog
                    objLog.APINAME = "GetPrescriptionSettings"
                    objLog.DO_CODE = prescriptionSettingRequest.doCode
                    objLog.MH_CODE = prescriptionSettingRequest.hoCode
                    objLog.DESCRIPTION = "/v1/inpatient/prescription_settings"
                    ' Every request header except userToken, matched in any letter case, is
                    ' serialised as a JSON object keyed by header name. For example, headers
                    ' userToken, userId 42 and userType D give an object holding userId "42" and
                    ' userType "D", plus any other headers present.
                    Dim headerJson As String = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(key) Not String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(key) key, Function(key) request.Headers(key)))
                    objLog.headerData = headerJson
                    MobileapptransactioLog(objLog)
                    Return response
                Else
                    ' Failed validation returns without throwing, so the Catch block does not run;
                    ' success is not set here, and data remains the empty wrapper.
                    response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return response
                End If
            Catch ex As Exception
                ' An errorinfo already filled by a validation check is kept. Anything else, such
                ' as an exception from a settings call, gets the generic "Internal server error."
                ' message.
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
                ' The file log line joins the class and method names taken by reflection, the
                ' exception message and the raw request URL. The exception object and two empty
                ' strings are passed alongside.
                objGen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the Catch block, since every other path returns inside the Try.
            Return response
        End Function

        ''' <summary>
        ''' Returns the vital-sign ranges mapped to the doctor's department, evaluated for the given
        ''' ipNo, as a flat list of text fields. Header reading, validation by throwing, error
        ''' handling and the success-only transaction log work as in GetPrescriptionSettings. This
        ''' call requires three request fields: hospital code, doctor code and ipNo.
        ''' </summary>
        Public Function GetVitalsRangeList(ByVal vitalsRangeListRequest As VitalsRangeListRequest) As VitalsRangeListResponse Implements IEmrAPI.GetVitalsRangeList
            Dim response As New VitalsRangeListResponse
            Dim objMobAppSettings As New MobAppSettingsBLL
            Dim objGen As New GenFunction
            Dim isValid As Boolean = False
            ' dtVitals starts as an empty table. When the department has no vitals mapping, the
            ' loop below adds nothing and the call still succeeds with an empty list.
            Dim dtVitals As New DataTable
            Dim objDoctor As New DoctorBLL
            Dim departmentCode As String = ""
            Dim objVitals As New VitalsBLL
            Try
                Dim request As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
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
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.data = New VitalsRangeListWrap
                If ValidateUserToken(userToken, userId) Then
                    ' Checks run in the order hospital code, doctor code, ipNo, and the first one
                    ' missing decides the reported message.
                    If String.IsNullOrEmpty(vitalsRangeListRequest.hospitalCode) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(response.errorinfo.message)
                    End If
                    ' This test always passes here because the check above has already thrown for
                    ' an empty code. The session therefore gets the hospital code before the
                    ' doctor code and ipNo are checked, so a request rejected later has already
                    ' updated it.
                    If Not IsNothing(vitalsRangeListRequest.hospitalCode) Then
                        HttpContext.Current.Session("hoCode") = vitalsRangeListRequest.hospitalCode
                    End If
                    If String.IsNullOrEmpty(vitalsRangeListRequest.doCode) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(response.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(vitalsRangeListRequest.ipNo) Then
                        response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(response.errorinfo.message)
                    End If
                    ' Ranges are chosen by the doctor's department, not the doctor. Two doctors in
                    ' the same department get the same mapping rows.
                    departmentCode = objDoctor.GetDoctorDepartment(vitalsRangeListRequest.doCode, True)
                    Dim dtMapping As DataTable = objVitals.GetDeptVitalsMappingData(departmentCode, False, True)
                    ' GetMinMaxUnitValuesForVitals runs only when the mapping has rows, and it
                    ' receives the mapping table and ipNo. If the mapping table were Nothing,
                    ' reading Rows would throw and end in the generic internal error.
                    If dtMapping.Rows.Count > 0 Then
                        dtVitals = GetMinMaxUnitValuesForVitals(dtMapping, vitalsRangeListRequest.ipNo)
                    End If
                    ' Only a Nothing returned by GetMinMaxUnitValuesForVitals reaches this branch.
                    ' It returns InternalServerError with the empty data wrapper and writes no
                    ' transaction log.
                    If IsNothing(dtVitals) Then
                        response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return response
                    End If
                    ' The list is created before the loop, so a table with no rows still sends an
                    ' empty list rather than a null one.
                    response.data.vitalsDetailList = New List(Of VitalsRangeList)
                    ' Each row becomes one entry, in row order. Appending "" turns every column
                    ' into text and a DBNull into an empty string, so a missing limit is sent as
                    ' "" rather than null. A column absent from the table throws and ends in the
                    ' generic internal error. The columns ending in 2 form a second range set with
                    ' its own unit, copied the same way.
                    For Each row As DataRow In dtVitals.Rows
                        response.data.vitalsDetailList.Add(New VitalsRangeList With {
                            .type = row("DVC_TYPE") & "",
                            .order = row("DVN_ORDER") & "",
                            .opActive = row("DVC_OPACTIVE") & "",
                            .ipActive = row("DVC_IPACTIVE") & "",
                            .normalMinimum = row("NORMALMIN") & "",
                            .normalMaximum = row("NORMALMAX") & "",
                            .panicMaximum = row("PANICMAX") & "",
                            .panicMinimum = row("PANICMIN") & "",
                            .unit = row("UNIT") & "",
                            .normalMinimum2 = row("NORMALMIN2") & "",
                            .normalMaximum2 = row("NORMALMAX2") & "",
                            .panicMaximum2 = row("PANICMAX2") & "",
                            .panicMinimum2 = row("PANICMIN2") & "",
                            .unit2 = row("UNIT2") & ""
                        })
                    Next
                    ' Success is set and the log written only after the full list is built; only
                    ' the API name and route text differ from GetPrescriptionSettings.
                    response.success = True
                    response.errorinfo = Nothing
                    Dim objLog As New MobappTransactionLog
                    objLog.APINAME = "GetVitalsRangeList"
                    objLog.DO_CODE = vitalsRangeListRequest.doCode
                    objLog.MH_CODE = vitalsRangeListRequest.hospitalCode
                    objLog.DESCRIPTION = "/v1/inpatient/vitals_range_list"
                    ' Same header serialisation as GetPrescriptionSettings, leaving out userToken
                    ' in any letter case.
                    Dim headerJson As String = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(key) Not String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(key) key, Function(key) request.Headers(key)))
                    objLog.headerData = headerJson
                    MobileapptransactioLog(objLog)
                    Return response
                Else
                    ' No exception is thrown on authentication failure, so this response keeps its
                    ' version and empty wrapper.
                    response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return response
                End If
            Catch ex As Exception
                ' A validation message set before a throw survives here; any other exception gets
                ' the generic message, success becomes False and data is cleared.
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                response.apiVersion = AssemblyInfo.GetVersionNumber()
                response.success = False
                response.data = Nothing
                objGen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the Catch block has run.
            Return response
        End Function

    End Class

End Namespace

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization.Json
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.AppointmentDetailsDto
Imports Newtonsoft.Json
Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI
#Region "3.Prescription"

        ''' <summary>
        ''' Checks the caller's token headers, then checks every medicine line not marked removed,
        ''' maps every line (removed ones included) into an IPPrescMedDto with its frequency times,
        ''' and saves the whole list in one call as either a discharge prescription or a regular
        ''' inpatient prescription. Each failed check stores its message in errorinfo before it
        ''' throws, so the catch block keeps that message, marks the call failed and clears data.
        ''' </summary>
        Public Function AddPrescription(ByVal prescriptionAddListRequest As PrescriptionAddListRequest) As PrescriptionAddListResponse Implements IEmrAPI.AddPrescription
            Dim prescriptionAddListResponse As New PrescriptionAddListResponse()
            Dim settingBll As New MobAppSettingsBLL()
            Dim genFun As New GenFunction()
            Dim stat As Boolean = False
            Dim dt As New DataTable
            Dim dt1 As New DataTable
            Dim dtPResDate As New DataTable

            Try
                ' Headers are read from the WCF HTTP request property; a header that is missing
                ' comes back as Nothing, which is why the next lines put defaults in place of the
                ' values that are used later.
                Dim request As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                Dim clientType As String = request.Headers("clientType")
                Dim deviceName As String = request.Headers("deviceName")
                Dim appVersionName As String = request.Headers("appVersionName")
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"

                prescriptionAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                ' On success and on authentication failure the response carries a data object that
                ' is not null; the catch block and the missing-pharmacy exit both set it back to
                ' Nothing.
                prescriptionAddListResponse.data = New PrescriptionAddListRequest()

                ' All prescription work happens only when the token and user id pair validates;
                ' otherwise the call falls through to the AuthenticationFailed branch at the end.
                If (ValidateUserToken(userToken, userId)) Then
                    ' A hospital code that is null or empty stops the request here; because
                    ' errorinfo is set before the throw, the catch block returns this message
                    ' instead of the generic one.
                    If String.IsNullOrEmpty(prescriptionAddListRequest.hospitalCode) Then
                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                    End If
                    If Not IsNothing(prescriptionAddListRequest.hospitalCode) Then

                        ' The code is written under both key spellings; the "HoCode" entry is read
                        ' back later to fill MhCode on each medicine line.
                        HttpContext.Current.Session("HoCode") = prescriptionAddListRequest.hospitalCode
                        HttpContext.Current.Session("hoCode") = prescriptionAddListRequest.hospitalCode
                    Else
                    End If

                    HttpContext.Current.Session("UserCode") = userId


                    Dim hospitalSettingsDto As New HospitalSettingsDto
                    Dim setBll As New SettingsBLL
                    Dim hosBll As New HospitalBLL
                    Dim consultDto As New IPConsultDto
                    Dim ipcBll As New IPConsultBLL
                    Dim ipPresBll As New IPPrescriptionBLL
                    Dim doctorSettingsDto As New DoctorSettingsDto
                    Dim doctorSettingsdBll As New SettingsBLL
                    Dim eMRAppBLL As New EMRAppBLL
                    Dim ipDisBll As New IPDischargeBLL
                    Dim operationNotesBll As New OperationNotesBLL
                    Dim ipPresMedDtoslist As New List(Of IPPrescMedDto)
                    Dim multiDosagelist As New List(Of MultiDosage)
                    Dim ipPresDTO As New IPPrescriptionDto
                    Dim dtResult As New DataTable
                    Dim medicineListItems As New List(Of MedicineList)

                    Dim usrMobileNo As String = ""
                    Dim mandateScheduleGeneration As Boolean = True
                    Dim hidePrescColumns As Boolean = False
                    Dim slnoInSecDec = False
                    Dim admitDate As Date
                    Dim defUOMDescription As String = ""

                    ' Hospital settings are loaded once for the whole request; the doctor settings
                    ' come from the request's doCode, and ShowConsumableAttribute comes from a
                    ' second GetDoctorSettings call.
                    hospitalSettingsDto = setBll.GetHospitalSettings()
                    doctorSettingsDto = setBll.GetDoctorSettings(prescriptionAddListRequest.doCode)
                    Dim ShowConsumableAttribute As Boolean = doctorSettingsdBll.GetDoctorSettings(prescriptionAddListRequest.doCode).ShowConsumableToDrugMarking

                    ' When this is "Y", the dosage and UOM error messages use the words "Unit(s)"
                    ' and "Form(s)"; the checks themselves stay the same.
                    Dim RenameDosageUOM As String = hospitalSettingsDto.RenameDosageUOM

                    ' hidePrescColumns ends up true if either the hospital setting or the doctor's
                    ' HidePrescriptionColumns is set; when it is true, the UOM check is skipped
                    ' and each line gets the default UOM code.
                    hidePrescColumns = hospitalSettingsDto.HidePrescColumns

                    ' When this is "Y", every line is later forced to send a request and TotalQty
                    ' is parsed with Val.
                    Dim EnableActiveMedIPPresc = hospitalSettingsDto.EnableActiveMedIPPresc

                    Dim enableRequestMedczn = hospitalSettingsDto.EnableIpMedcRequest

                    ' usrMobileNo holds the doctor's DrugMarkWithoutTime value; only the exact
                    ' text "true" skips the server lookup of frequency times in the branch where
                    ' the client sent an empty time list.
                    usrMobileNo = doctorSettingsDto.DrugMarkWithoutTime


                    ' The default UOM is the UN_CODE of the first row returned for "NO"; if no row
                    ' comes back, defUOMDescription stays an empty string and hidden-column lines
                    ' get that value.
                    Dim dtwtdefUOMdesc As DataTable = ipPresBll.GetDefaultUOM("NO")
                    If dtwtdefUOMdesc IsNot Nothing AndAlso dtwtdefUOMdesc.Rows.Count > 0 Then
                        defUOMDescription = dtwtdefUOMdesc.Rows(0)("UN_CODE")
                    End If

                    If doctorSettingsDto.HidePrescriptionColumns = True Then
                        hidePrescColumns = True
                    End If


                    ' This is kept as "Y"/"N" text. With "Y", non-insulin lines must carry an
                    ' fmCode (unless the frequency is SOS or PRN), and the fallback lookup of
                    ' frequency times is allowed for lines that have a client frequency list.
                    Dim enableDrugSchedule As String
                    If hospitalSettingsDto.EnableDrugSchedule Then
                        enableDrugSchedule = "Y"
                    Else
                        enableDrugSchedule = "N"
                    End If

                    ' With PrescColumnsMandatory set, each non-removed line must have a route code
                    ' and remarks that are not blank.
                    If doctorSettingsDto.PrescColumnsMandatory = True Then
                        mandateScheduleGeneration = True
                    Else
                        mandateScheduleGeneration = False
                    End If

                    ' When HideScheduleTime is false, each non-removed line's first dose time is
                    ' checked against the admission time.
                    slnoInSecDec = doctorSettingsDto.HideScheduleTime

                    ' The admission date is the IPD_DATE of the first row for this patient and IP
                    ' number; if there is no row, the current time is used, so a first dose set in
                    ' the past then fails the later check.
                    dtPResDate = ipPresBll.GetAdmitDate(prescriptionAddListRequest.patientId.ToString.Trim(), prescriptionAddListRequest.ipNo.ToString.Trim())
                    If dtPResDate.Rows.Count > 0 Then
                        admitDate = dtPResDate.Rows(0).Item("IPD_DATE")
                    Else
                        admitDate = Date.Now
                    End If

                    Dim ackstatus As Boolean = False

                    Dim prescriptionList = prescriptionAddListRequest.prescriptionDetails
                    medicineListItems = prescriptionList

                    For Each medicine As MedicineList In medicineListItems
                        Dim freqList As New List(Of MedicineFrequency)
                        Dim freqtimelst As New List(Of FrequencyTimeDetails)
                        Dim frequencyDtolist As New List(Of MedicineFrequency)
                        Dim ipinverstiDto As IpInvestigationDTO = New IpInvestigationDTO
                        Dim ipPresMedDto As New IPPrescMedDto()
                        ' Validation runs only for lines whose removed value is not 1 under Val;
                        ' removed lines skip every check here but are still mapped and saved with
                        ' Removed set to True.
                        If Val(medicine.removed) <> 1 Then
                            If medicine.multipleFrequency = False Then
                                ' Val returns 0 for empty or non-numeric text, so a blank dosage
                                ' or "abc" fails as invalid. A dosage of 100 or more fails unless
                                ' the category is "S". For example, "99.99" passes and "100" with
                                ' category "T" fails.
                                If Val(medicine.dosage) = 0 Then
                                    If RenameDosageUOM = "Y" Then
                                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Unit(s).")
                                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                    Else
                                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Dosage.")
                                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                    End If
                                ElseIf Val(medicine.dosage) >= 100 And medicine.category <> "S" Then
                                    If RenameDosageUOM = "Y" Then
                                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Unit(s) cannot be greater than 99.99.")
                                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)

                                    Else
                                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Dosage cannot be greater than 99.99.")
                                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                    End If
                                End If

                            End If

                            'check uom
                            If hidePrescColumns Then
                                medicine.uomCode = defUOMDescription
                            Else
                                If hidePrescColumns = True Then
                                    medicine.uomCode = defUOMDescription
                                Else
                                    If medicine.uomCode = "" Or medicine.uom = "" Then
                                        If RenameDosageUOM = "Y" Then
                                            prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Form(s).")
                                            Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                        Else
                                            prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid UOM.")
                                            Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                        End If
                                    End If
                                End If
                            End If
                            'end uom check

                            If medicine.multipleFrequency Then
                                ' Multi-frequency lines only need some frequency text; their times
                                ' come from frequencyList in the multi-dosage block further down.
                                If medicine.frequency = "" Then
                                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Frequency.")
                                    Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                End If
                            Else
                                ' For single-frequency lines, a blank frequency gets an
                                ' insulin-specific message when the category is "I". Non-insulin
                                ' lines must also carry a frequencyCode.
                                If medicine.frequency = "" Then
                                    If medicine.category = "I" Then
                                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Insulin Dosage.")
                                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                    Else
                                        prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Frequency .")
                                        Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                    End If
                                ElseIf medicine.category <> "I" AndAlso medicine.frequencyCode = "" Then
                                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid frequency.")
                                    Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                Else
                                    If enableDrugSchedule = "Y" Then
                                        Dim fmcode As String = medicine.fmCode
                                        ' String.Contains is ordinal and case-sensitive, so "SOS"
                                        ' or "1 PRN" skips the fmCode requirement, while "sos"
                                        ' does not.
                                        If medicine.frequency.Contains("SOS") Or medicine.frequency.Contains("PRN") Then
                                            'dont ask for schedule time
                                        Else
                                            If medicine.category <> "I" And medicine.fmCode = "" Then
                                                Dim medDesc As String = medicine.medicineName
                                                prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Set Frequency times for " & medDesc & " .")
                                                Throw New Exception(prescriptionAddListResponse.errorinfo.message)

                                            End If
                                        End If
                                    End If

                                End If
                            End If

                            ' Remarks are trimmed first, so remarks made only of spaces count as
                            ' missing.
                            If mandateScheduleGeneration Then
                                If medicine.routeCode = "" Then
                                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Route.")
                                    Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                ElseIf medicine.remarks.Trim.Length = 0 Then
                                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Remarks.")
                                    Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                End If
                            End If

                            ' The period must be present and give a value above zero under Val.
                            ' For example, "5" passes, while "0" or "x" fails with the same
                            ' message as a blank period.
                            If medicine.period = "" Then
                                prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Period.")
                                Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                            ElseIf Val(medicine.period) > 0 Then
                            Else
                                prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Period.")
                                Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                            End If


                            ' Val turns a blank or non-numeric quantity into 0, so both are
                            ' rejected along with zero and negative values.
                            If Val(medicine.totalQuantity) > 0 Then
                            Else
                                prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Quantity.")
                                Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                            End If

                            ' The first dose time is parsed with a 12-hour day-first pattern.
                            ' Date.Compare returns a negative value only when the dose is strictly
                            ' earlier than admission, so a dose 30 minutes before admission fails
                            ' and one at the same minute passes.
                            If slnoInSecDec = False Then
                                Dim datesring As String = medicine.time
                                Dim firstDoseTime As Date
                                genFun.ConvertToDate(datesring, firstDoseTime, "dd/MM/yyyy hh:mm tt")
                                Dim compres As Integer = Date.Compare(firstDoseTime, admitDate)
                                If compres < 0 Then
                                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "First dose time should be greater than admission time.")
                                    Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                                End If
                            End If
                        End If 'Removed Item or not

                        ' Mapping runs for every line, whether or not it was validated above.
                        With ipPresMedDto
                            ' An external medicine stores its itemCode as a number in
                            ' ExternalMedicineCode and blanks the generic and medicine codes. An
                            ' internal one keeps both codes and uses 0 as its external code.
                            If medicine.externalMedicine = "Y" Then
                                .ExternalMedicineCode = Val(medicine.itemCode)
                                .GenericCode = ""
                                .MedicineCode = ""
                            Else
                                .ExternalMedicineCode = 0
                                .GenericCode = medicine.genericCode
                                .MedicineCode = medicine.itemCode
                            End If
                            .GenericName = medicine.genericName
                            .MedicineName = medicine.medicineName

                            ' Both branches fill the same fields. They differ only in TotalQty:
                            ' "Y" uses Val, so non-numeric text becomes 0; otherwise only an empty
                            ' string becomes 0 and any other text is assigned as given.
                            If EnableActiveMedIPPresc = "Y" Then
                                .Dosage = Val(medicine.dosage)
                                .FrequencyDesc = medicine.frequency
                                .Remarks = medicine.remarks
                                .Strength = medicine.strength

                                ' CType parses the whole text as an integer, so the period must be
                                ' plain integer text at this point, including on removed lines,
                                ' which skipped validation.
                                .Period = CType(medicine.period, Integer)

                                .PeriodType = medicine.periodType

                                .TotalQty = Val(medicine.totalQuantity)
                                genFun.ConvertToDate(medicine.time, .ScheduleTime, "dd/MM/yyyy hh:mm tt")
                            Else
                                .Dosage = Val(medicine.dosage)
                                .FrequencyDesc = medicine.frequency
                                .Remarks = medicine.remarks
                                .Strength = medicine.strength

                                .Period = CType(medicine.period, Integer)

                                .PeriodType = medicine.periodType
                                .TotalQty = IIf(medicine.totalQuantity = "", 0, medicine.totalQuantity)
                                genFun.ConvertToDate(medicine.time, .ScheduleTime, "dd/MM/yyyy hh:mm tt")
                            End If

                            .PrescType = medicine.prescriptionType

                            .SerialNo = Val(medicine.slNo)

                            ' The numeric frequency code is taken as sent; multi-frequency lines
                            ' overwrite it with 0 further down.
                            .Frequency = Val(medicine.frequencyCode)
                            .FMCode = medicine.fmCode

                            .Route = Val(medicine.routeCode)
                            .RemarkCode = Val(medicine.remarkCode)
                            .UOM = medicine.uomCode
                            .UserCode = userId
                            ' A blank MRP is stored as 0; any other text is assigned to Mrp as
                            ' given.
                            If String.IsNullOrEmpty(medicine.mrp) Then
                                .Mrp = 0
                            Else
                                .Mrp = medicine.mrp
                            End If


                            ' Both flags are true only when the text evaluates to 1 under Val; any
                            ' other value, including blank, gives False.
                            .Removed = IIf(Val(medicine.removed) = 1, True, False)
                            .Edited = IIf(Val(medicine.saved) = 1, True, False)
                            .ItemSlno = medicine.itemSlNo
                            ' A STAT line always gets a period and quantity of 1, whatever was
                            ' sent. Its status stays 1 only when the client sent 1; any other
                            ' value becomes 5. For example, a status of "" or "0" gives 5, and "1"
                            ' gives 1.
                            If .FrequencyDesc.ToUpper.Trim = "STAT" Then
                                Dim freqstats As Integer = IIf(medicine.status = "", 0, medicine.status)
                                If freqstats = 1 Then
                                    .Status = IIf(medicine.status = "", 0, medicine.status)
                                    .TotalQty = 1
                                    .Period = 1
                                Else
                                    .Status = 5
                                    .TotalQty = 1
                                    .Period = 1
                                End If
                            Else
                                ' For lines that are not STAT, a blank status becomes 0 and any
                                ' other text is assigned as given.
                                .Status = IIf(medicine.status = "", 0, medicine.status)
                            End If


                            ' Only status 1 copies a discontinue reason, with single quotes
                            ' stripped the same way as for the remove reason below.
                            If .Status = 1 Then
                                .DiscontinueReason = medicine.disContinuedReason.Replace("'", "")
                            End If
                            ' billed is compared with 1 directly, without Val.
                            .Billed = IIf(medicine.billed = 1, True, False)


                            ' Only a drugMarked value equal to 1 under Val marks the line "Y";
                            ' anything else, including blank, gives "N".
                            If Val(medicine.drugMarked) = 1 Then
                                .Drugmarked = "Y"
                            Else
                                .Drugmarked = "N"
                            End If
                            .pdcSlno = medicine.pdc_SlNo
                            .VSCCatagory = medicine.categoryAlias
                            .CategoryType = medicine.category
                            .RemoveRemarks = medicine.removeReason.Replace("'", "")
                            .opnkey = Val(medicine.opnKey)
                            .Docode = prescriptionAddListRequest.doCode
                            .Drslno = medicine.drSlNo
                            .ActMedRptReason = medicine.medicineRepeatReason
                            .AdmitDate = admitDate
                            ' Len of a missing session entry is 0, so MhCode becomes an empty
                            ' string rather than failing when "HoCode" was not stored.
                            If Len(HttpContext.Current.Session("HoCode")) > 0 Then
                                .MhCode = HttpContext.Current.Session("HoCode").ToString.Trim
                            Else
                                .MhCode = ""
                            End If
                            .CVSlno = prescriptionAddListRequest.cvSlNo
                            .TRSlno = prescriptionAddListRequest.trSlNo

                            ' Only the exact text "T" sets SavedAndEdited.
                            If medicine.saveAndEdited = "T" Then
                                .SavedAndEdited = True

                            Else
                                .SavedAndEdited = False
                            End If

                            ' An edited line keeps its original prescription date, parsed with a
                            ' seconds pattern. A new line gets the current time, formatted and
                            ' parsed back with the same pattern, so fractions of a second are
                            ' dropped.
                            If (.Edited = True) Then
                                Dim prescdate As String = medicine.prescriptionDate

                                genFun.ConvertToDate(prescdate, .PrescDate, "dd/MM/yyyy hh:mm:ss tt")
                            Else
                                genFun.ConvertToDate(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), .PrescDate, "dd/MM/yyyy hh:mm:ss tt")

                            End If

                        End With

                        Dim medName As String = medicine.medicineName
                        ' With active medicine prescriptions enabled, every line is sent as a
                        ' request, whatever the client chose.
                        If EnableActiveMedIPPresc = "Y" Then
                            medicine.sendRequest = True
                        End If

                        ' When sendRequest is true, every branch sets both IsSchedGeneration and
                        ' IsMedReqToPharmacy to "Y", whatever isConsumable or
                        ' ShowConsumableAttribute are. When it is false, both are set to "N".
                        If medicine.sendRequest Then
                            If medicine.isConsumable = "N" Or medicine.isConsumable = "" Then
                                ipPresMedDto.IsSchedGeneration = "Y"
                            Else
                                ipPresMedDto.IsSchedGeneration = "Y"
                            End If
                            ipPresMedDto.IsMedReqToPharmacy = "Y"
                            If medicine.isConsumable = "Y" And ShowConsumableAttribute Then
                                ipPresMedDto.IsSchedGeneration = "Y"
                                ipPresMedDto.IsMedReqToPharmacy = "Y"
                            End If
                        Else
                            ipPresMedDto.IsMedReqToPharmacy = "N"
                            ipPresMedDto.IsSchedGeneration = "N"
                        End If

                        ' Once-only lines must total exactly 1 under Val. This check is outside
                        ' the removed-line guard, so it applies to removed lines too. STAT lines
                        ' already have their quantity forced to 1 above, so they pass.
                        If medicine.onceOnly Then
                            ipPresMedDto.OnceOnly = "Y"
                            If Val(ipPresMedDto.TotalQty) <> 1 Then
                                prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Total quantity should be one for making once only drug.")
                                Throw New Exception(prescriptionAddListResponse.errorinfo.message)
                            End If
                        Else
                            ipPresMedDto.OnceOnly = "N"
                        End If

                        ipPresMedDto.UserCode = userId
                        ipPresMedDto.Scheme = medicine.scheme
                        Dim itemSlNo As Long = ipPresMedDto.SerialNo
                        freqList = medicine.frequencyList
                        ' When the client sent frequency times for a line that is neither removed
                        ' nor multi-frequency, each time under each frequency entry becomes one
                        ' Frequency item. For example, entries with 2 times and 1 time give 3
                        ' items, each with FreqId set to its entry's fmCode.
                        If freqList.Count > 0 And ipPresMedDto.Removed = False And medicine.multipleFrequency <> "true" Then
                            Dim fre As New Frequency
                            Dim counter As Integer = 0
                            For Each frequencyDto As MedicineFrequency In freqList
                                freqtimelst = frequencyDto.frequencyTimeDetails
                                If freqtimelst.Count > 0 Then
                                    For Each times As FrequencyTimeDetails In freqtimelst
                                        If Val(frequencyDto.itemSlNo) = 0 Then
                                            itemSlNo = 0
                                        End If
                                        fre = New Frequency

                                        fre.ItemCode = frequencyDto.itemCode
                                        fre.FreqId = frequencyDto.fmCode
                                        fre.FreqTime = times.frequencyTime
                                        fre.FMCode = frequencyDto.fmCode
                                        fre.FreqDesc = times.frequencyName
                                        counter = counter + 1
                                        ipPresMedDto.lstFreqList.Add(fre)
                                    Next
                                End If

                            Next

                            ' When the client's entries held no times at all, counter is still 0.
                            ' If drug scheduling is on, the times are then looked up on the
                            ' server, so the FreqId values here start at 0.
                            If ipPresMedDto.lstFreqList.Count <= 0 Then
                                If enableDrugSchedule = "Y" Then
                                    genFun.AddToLogFile("Set frequency time for " & ipPresMedDto.MedicineName & " FMCODE : " & medicine.fmCode, Nothing, "", "")

                                    If usrMobileNo = "true" Then

                                    Else
                                        Dim medbll As New MedicineBLL()
                                        Dim drugBll As New DrugBLL()
                                        Dim dtFreq As New DataTable

                                        dtFreq = medbll.GetFrequency(medicine.frequency, "N")
                                        ' The frequency description is resolved to an FM_CODE and
                                        ' split into time rows. If there is no frequency row, an
                                        ' empty table is used and nothing is added; a DBNull
                                        ' FM_CODE is passed on as an empty string.
                                        Dim dtResultTime As DataTable = If(dtFreq.Rows.Count > 0, drugBll.GetDosageTimeSplit(IIf(Not IsDBNull(dtFreq.Rows(0).Item("FM_CODE")), dtFreq.Rows(0).Item("FM_CODE"), "")), New DataTable())

                                        If dtResultTime.Rows.Count > 0 Then
                                            For Each freq As DataRow In dtResultTime.Rows
                                                Dim fre1 As New Frequency
                                                fre1.ItemCode = ipPresMedDto.MedicineCode
                                                fre1.FreqId = counter
                                                fre1.FreqTime = freq("FMN_TIME")
                                                fre1.FMCode = dtFreq.Rows(0).Item("FM_CODE")
                                                fre1.FreqDesc = freq("FMC_DESC") & ""
                                                counter = counter + 1

                                                ipPresMedDto.lstFreqList.Add(fre1)
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                        ElseIf ipPresMedDto.Removed = False And ipPresMedDto.Edited = False Then
                            ' Here the server lookup runs without the drug-schedule or usrMobileNo
                            ' gates, and FreqId starts at 1. For example, three time rows give the
                            ' ids 1, 2 and 3.
                            If medicine.multipleFrequency <> "true" Then  'only in non multi dosage
                                Dim medbll As New MedicineBLL()
                                Dim drugBll As New DrugBLL()
                                Dim dtFreq As New DataTable

                                dtFreq = medbll.GetFrequency(medicine.frequency, "N")
                                Dim dtResultTime As DataTable = If(dtFreq.Rows.Count > 0, drugBll.GetDosageTimeSplit(IIf(Not IsDBNull(dtFreq.Rows(0).Item("FM_CODE")), dtFreq.Rows(0).Item("FM_CODE"), "")), New DataTable())

                                If dtResultTime.Rows.Count > 0 Then
                                    Dim counter As Integer = 1
                                    For Each freq As DataRow In dtResultTime.Rows
                                        Dim fre1 As New Frequency
                                        fre1.ItemCode = ipPresMedDto.MedicineCode
                                        fre1.FreqId = counter
                                        fre1.FreqTime = freq("FMN_TIME")
                                        fre1.FMCode = dtFreq.Rows(0).Item("FM_CODE")
                                        fre1.FreqDesc = freq("FMC_DESC") & ""
                                        counter = counter + 1
                                        ipPresMedDto.lstFreqList.Add(fre1)
                                    Next
                                End If
                            End If
                        End If
                        ' A multi-frequency line moves its quantity into MultiDosageQty and clears
                        ' the single frequency code and description, so its schedule is carried
                        ' only by lstMultiDosage.
                        If medicine.multipleFrequency = "true" Then
                            ipPresMedDto.MultiDosageMark = "Y"
                            ipPresMedDto.MultiDosageQty = ipPresMedDto.TotalQty
                            ipPresMedDto.Frequency = 0
                            ipPresMedDto.FrequencyDesc = ""

                            If medicine.frequencyList.Count > 0 Then
                                Dim parentCode As String = "'"
                                Dim counter As Integer = 0

                                Dim drugBll As New DrugBLL
                                Dim dtFreq As DataTable
                                Dim mf As New MultiFrequency
                                For Each frequencyDto As MedicineFrequency In medicine.frequencyList
                                    Dim dosageItem As New MultiDosage
                                    ' Only the first time row of each fmCode is used as the dosage
                                    ' time. A code with no rows makes Rows(0) throw, and the catch
                                    ' block then reports an internal server error.
                                    dtFreq = drugBll.GetDosageTimeSplit(frequencyDto.fmCode)
                                    dosageItem.FreqTime = dtFreq.Rows(0).Item("FMN_TIME")

                                    dosageItem.Dose = 1
                                    dosageItem.ItemCode = frequencyDto.itemCode
                                    ' Every dosage item gets a dose of 1. The frequency code and
                                    ' the period are converted with CType, so both must be plain
                                    ' integer text.
                                    dosageItem.DosageCode = CType(frequencyDto.frequencyCode, Integer)

                                    dosageItem.OMNDays = CType(medicine.period, Integer)
                                    ' OMNSlNo is 1-based: it is counter+1 before the increment,
                                    ' and the times below use the incremented counter. So the
                                    ' second frequency entry gives OMNSlNo 2 to the dosage item
                                    ' and FreqId and OMNSlNo 2 to each of its times.
                                    dosageItem.OMNSlNo = counter + 1
                                    dosageItem.IMNSlno = 1
                                    dosageItem.PeriodType = medicine.periodType
                                    dosageItem.FMCode = frequencyDto.fmCode
                                    dosageItem.ExternalMedCode = 0

                                    ' Every pass overwrites parentCode with the same line-level
                                    ' multiDosage text, which becomes MultiDosageFreq after the
                                    ' loop.
                                    parentCode = medicine.multiDosage
                                    counter = counter + 1
                                    freqtimelst = frequencyDto.frequencyTimeDetails
                                    If freqtimelst.Count > 0 Then
                                        For Each times As FrequencyTimeDetails In freqtimelst
                                            mf = New MultiFrequency

                                            mf.ItemCode = frequencyDto.itemCode
                                            mf.FreqId = counter
                                            mf.FreqTime = times.frequencyTime
                                            mf.FMCode = frequencyDto.fmCode
                                            mf.OMNSlNo = counter
                                            mf.FreqDesc = frequencyDto.frequencyDescription
                                            dosageItem.lstMultiFreqList.Add(mf)
                                        Next
                                    End If

                                    ipPresMedDto.lstMultiDosage.Add(dosageItem)
                                Next

                                ipPresMedDto.MultiDosageFreq = parentCode
                            End If
                        End If

                        ' Every line, removed or not, goes into the list saved below, so removed
                        ' lines reach the save with Removed set to True.
                        ipPresMedDtoslist.Add(ipPresMedDto)
                    Next
                    ' The consultation header ties the whole save to this doctor, IP number and
                    ' patient. Its visit date is the current time, truncated to the second by the
                    ' same format-and-parse round trip used above.
                    consultDto.DoctorCode = prescriptionAddListRequest.doCode

                    consultDto.VisitSlNo = prescriptionAddListRequest.ipNo
                    consultDto.PatientNo = prescriptionAddListRequest.patientId


                    genFun.ConvertToDate(Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture), consultDto.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
                    consultDto.UserCode = userId
                    consultDto.IPOthrAdvice = prescriptionAddListRequest.otherAdvices
                    consultDto.CVSlno = prescriptionAddListRequest.cvSlNo
                    consultDto.TRSlno = prescriptionAddListRequest.trSlNo

                    ipPresDTO.Docode = prescriptionAddListRequest.doCode

                    ipPresDTO.VisitNo = prescriptionAddListRequest.ipNo
                    ipPresDTO.PatientNo = prescriptionAddListRequest.patientId
                    ipPresDTO.UserCode = userId

                    ' Whether the prescription is requested from the pharmacy follows the
                    ' hospital's EnableIpMedcRequest setting, not the lines' own flags.
                    ipPresDTO.RequestToPharmacy = enableRequestMedczn
                    ' The doctor's IP pharmacy is used when it is set. Otherwise the first
                    ' PharmacyCode returned by GetPharmacy is used. With no pharmacy at all, the
                    ' call logs and returns a failure directly, so nothing is saved and no
                    ' transaction log entry is written.
                    If doctorSettingsDto.IPPharmacy.Length > 0 Then
                        ipPresDTO.PharmacyCode = doctorSettingsDto.IPPharmacy
                    Else
                        Dim pharmacyBLL As New PharmacyBLL()
                        Dim dtPharmacy As New DataTable
                        dtPharmacy = pharmacyBLL.GetPharmacy()
                        If (Not IsNothing(dtPharmacy) AndAlso dtPharmacy.Rows.Count > 0) Then
                            ipPresDTO.PharmacyCode = dtPharmacy.Rows(0).Item("PharmacyCode")
                        Else
                            genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: Pharmacy not set. Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Nothing, "", "")
                            prescriptionAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                            prescriptionAddListResponse.errorinfo.message = "Pharmacy not set"
                            prescriptionAddListResponse.success = False
                            prescriptionAddListResponse.data = Nothing
                            Return prescriptionAddListResponse
                        End If
                    End If

                    ipPresDTO.RequestPriority = prescriptionAddListRequest.priority

                    ipPresDTO.MedicineList = ipPresMedDtoslist
                    ipPresDTO.MhCode = prescriptionAddListRequest.hospitalCode

                    ' A PrescriptionMode of "DISCHARGE", in any letter case, saves through the
                    ' discharge path; a null or any other mode uses the regular inpatient save. In
                    ' both paths the request is echoed back as data, whether or not the save
                    ' succeeds.
                    If Not (prescriptionAddListRequest Is Nothing) AndAlso Not (prescriptionAddListRequest.PrescriptionMode Is Nothing) AndAlso prescriptionAddListRequest.PrescriptionMode.ToUpper() = "DISCHARGE" Then
                        If (ipDisBll.SaveDischargePrescription(ipPresDTO, consultDto, Nothing, Nothing)) Then
                            prescriptionAddListResponse.data = prescriptionAddListRequest
                            prescriptionAddListResponse.success = True
                            prescriptionAddListResponse.errorinfo = Nothing
                        Else
                            prescriptionAddListResponse.data = prescriptionAddListRequest
                            prescriptionAddListResponse.success = False
                            prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        End If
                    Else
                        If (ipPresBll.Save(ipPresDTO, consultDto, "", 0, Nothing, "N")) Then
                            prescriptionAddListResponse.data = prescriptionAddListRequest
                            prescriptionAddListResponse.success = True
                            prescriptionAddListResponse.errorinfo = Nothing
                        Else
                            prescriptionAddListResponse.data = prescriptionAddListRequest
                            prescriptionAddListResponse.success = False
                            prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        End If
                    End If

                    ' The transaction log is written after either save, whatever its result, but
                    ' not after an authentication failure, a failed check, or the missing-pharmacy
                    ' exit.
                    Dim transactionLog As New MobappTransactionLog()
                    transactionLog.APINAME = "AddPrescription"
                    transactionLog.DO_CODE = prescriptionAddListRequest.doCode
                    transactionLog.MH_CODE = prescriptionAddListRequest.hospitalCode
                    transactionLog.SUBMODULE = "Prescription"
                    transactionLog.DESCRIPTION = "/v1/inpatient/prescription_add"
                    ' Every header except userToken, matched case-insensitively, is stored as a
                    ' JSON name-to-value object.
                    Dim strheader As String = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(key) Not String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(key) key, Function(key) request.Headers(key)))
                    transactionLog.headerData = strheader
                    MobileapptransactioLog(transactionLog)

                    Return prescriptionAddListResponse
                Else
                    ' On authentication failure, the response keeps the empty data object created
                    ' earlier, and success is not set here.
                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return prescriptionAddListResponse
                End If
            Catch ex As Exception
                ' A message stored before a validation throw is kept. Only when errorinfo or its
                ' message is missing does the generic internal error replace it. The exception and
                ' the raw URL are logged in every case.
                If IsNothing(prescriptionAddListResponse.errorinfo) OrElse IsNothing(prescriptionAddListResponse.errorinfo.message) Then
                    prescriptionAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                prescriptionAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                prescriptionAddListResponse.success = False
                prescriptionAddListResponse.data = Nothing
                genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' The Try paths all return on their own, so this line is reached only after the catch
            ' block has run.
            Return prescriptionAddListResponse
        End Function
#End Region

    End Class

End Namespace

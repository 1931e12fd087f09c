Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Drawing
Imports System.Web
Imports System.Security.Cryptography
Imports MCPG.CCA.V1
Imports System.Collections.Generic
Imports System.Globalization
Imports System

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Inpatient Prescription"

        ''' <summary>
        ''' Serves two authenticated inpatient lookups: a list of pharmacies and a patient's
        ''' prescription, the latter either as the current inpatient prescription or as the
        ''' discharge medicines. Both operations follow the same sequence. They read identity
        ''' headers from the WCF HTTP request, validate the token, check the required inputs, store
        ''' the hospital code in session, query the business layer, map the rows into the response,
        ''' and write a transaction log with the user token masked. A validation failure sets
        ''' errorinfo and then throws. The catch block keeps that message, clears data, sets success
        ''' to False and writes the exception to the log file. Authentication failure returns
        ''' straight away, with no log entry and success left at its default.
        ''' </summary>
        Public Function GetPharmacyList(ByVal pharmacyListRequest As PharmacyListRequest) As PharmacyListResponse Implements IEmrAPI.GetPharmacyList
            Dim pharmacyListResponse As New PharmacyListResponse
            Dim oSettings As New MobAppSettingsBLL()
            Dim oGen As New GenFunction
            Dim flg As Boolean = Nothing
            Dim dmSearch As New DataTable
            Try
                ' The headers come from the WCF HttpRequestMessageProperty, so the call must
                ' arrive over an HTTP binding. If that property is absent, the cast or header
                ' access fails and the catch block returns a generic internal server error.
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                Dim clientType As String = request.Headers("clientType")
                Dim deviceName As String = request.Headers("deviceName")
                Dim appversionName As String = request.Headers("appVersionName")
                Dim tokenValidityStatus As String = "I"
                ' A missing token or user id becomes an empty string before ValidateUserToken sees
                ' it, and a missing userType defaults to "D".
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' apiVersion and an empty data wrapper are set before authentication, so an
                ' authentication failure still returns the version with an empty, non-null data
                ' object.
                pharmacyListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                pharmacyListResponse.data = New PharmacyListWrap
                If ValidateUserToken(userToken, userId) Then
                    ' Setting errorinfo before throwing lets the catch block keep "Invalid
                    ' Hospital code", because its generic message is only used when no message is
                    ' already set.
                    If String.IsNullOrEmpty(pharmacyListRequest.hospitalCode) Then
                        pharmacyListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(pharmacyListResponse.errorinfo.message)
                    End If
                    If Not IsNothing(pharmacyListRequest.hospitalCode) Then
                        ' The code is stored under the session key "HoCode" before GetPharmacy
                        ' runs, and GetPharmacy receives no hospital argument.
                        HttpContext.Current.Session("HoCode") = pharmacyListRequest.hospitalCode
                    End If
                    Dim pharmacyBll As New PharmacyBLL()
                    dmSearch = pharmacyBll.GetPharmacy()
                    ' A Nothing result returns an internal server error directly, without
                    ' throwing, so success keeps its default and no transaction is logged.
                    If IsNothing(dmSearch) Then
                        pharmacyListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return pharmacyListResponse
                    Else
                        pharmacyListResponse.data.pharmacyList = New List(Of Pharmacy)
                        For Each dtRow As DataRow In dmSearch.Rows
                            ' Concatenating with "" turns a DBNull PharmacyName or PharmacyCode
                            ' into an empty string instead of failing the assignment.
                            pharmacyListResponse.data.pharmacyList.Add(New Pharmacy With {.description = dtRow("PharmacyName") & "", .pharmacyCode = dtRow("PharmacyCode") & ""})
                        Next
                    End If
                    pharmacyListResponse.success = True
                    pharmacyListResponse.errorinfo = Nothing
                    ' Only the successful path writes a transaction log. DO_CODE is blank because
                    ' this request carries no doctor code.
                    Dim mobAppLog As New MobappTransactionLog()
                    mobAppLog.APINAME = "GetPharmacyList"
                    mobAppLog.DO_CODE = ""
                    mobAppLog.MH_CODE = pharmacyListRequest.hospitalCode
                    mobAppLog.DESCRIPTION = "/v1/inpatient/pharmacy_list"
                    ' Every header is serialized to JSON, and the userToken value is replaced by
                    ' "***" whatever its key casing. For example, headers userId=42 and
                    ' usertoken=abc produce {"userId":"42","usertoken":"***"}.
                    Dim headerData As String = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(k))))
                    mobAppLog.headerData = headerData
                    MobileapptransactioLog(mobAppLog)
                    Return pharmacyListResponse
                Else
                    pharmacyListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return pharmacyListResponse
                End If

            Catch ex As Exception
                ' A validation error already stored in errorinfo survives here. Any other
                ' exception, such as a database failure, gets the generic internal server error.
                If IsNothing(pharmacyListResponse.errorinfo) OrElse IsNothing(pharmacyListResponse.errorinfo.message) Then
                    pharmacyListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                pharmacyListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                pharmacyListResponse.success = False
                pharmacyListResponse.data = Nothing
                oGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, because every path in the Try returns on its
            ' own.
            Return pharmacyListResponse

        End Function

        ''' <summary>
        ''' Returns one Prescription for an inpatient, built from either the discharge medicines or
        ''' the live inpatient prescription depending on PrescriptionMode. Both paths produce a
        ''' prescription table and a frequency table that FillDataForPrescriptionDetails combines
        ''' with the priority. The flow is the same as GetPharmacyList: read headers, authenticate,
        ''' validate, query, log.
        ''' </summary>
        Public Function GetPrescriptionList(ByVal prescriptionListRequest As PrescriptionListRequest) As PrescriptionListResponse Implements IEmrAPI.GetPrescriptionList

            Dim prescListResponse As New PrescriptionListResponse
            Dim oSettings As New MobAppSettingsBLL()
            Dim oGen As New GenFunction
            Dim flg As Boolean = Nothing
            Dim dtPresc As New DataTable
            Dim dtPrescriptions As New DataTable
            Dim dtPrescriptionFreq As New DataTable
            Dim dtPrescHistory As New DataTable
            Dim dtPrescResFromCommonMethod As New DataTable

            Try
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                ' Missing headers default exactly as in GetPharmacyList: token and user id become
                ' empty, and userType becomes "D".
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If

                prescListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                prescListResponse.data = New PrescriptionListWrap
                If ValidateUserToken(userToken, userId) Then
                    ' The checks run in the order doCode, ipNo, patientId, hospitalCode, and the
                    ' first empty value found determines the error message returned.
                    If String.IsNullOrEmpty(prescriptionListRequest.doCode) Then
                        prescListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(prescListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(prescriptionListRequest.ipNo) Then
                        prescListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP No")
                        Throw New Exception(prescListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(prescriptionListRequest.patientId) Then
                        prescListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(prescListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(prescriptionListRequest.hospitalCode) Then
                        prescListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(prescListResponse.errorinfo.message)
                    End If


                    If Not IsNothing(prescriptionListRequest.hospitalCode) Then
                        ' This method uses the session key "hoCode", spelled with a lower-case h.
                        HttpContext.Current.Session("hoCode") = prescriptionListRequest.hospitalCode
                    End If
                    Dim oHosSettings As New HospitalSettingsDto
                    Dim oSett As New SettingsBLL()
                    Dim oHos As New HospitalBLL()
                    Dim ipc As New IPConsultDto()
                    Dim ipcBll As New IPConsultBLL()
                    Dim IPPresc As New IPPrescriptionBLL()
                    Dim vsnOrder As Integer = 0
                    Dim strReqStyle As String = ""
                    Dim strActiveMed As String = "N"
                    Dim ActiveMedIPPresc As String = ""
                    Dim NotInUse As String = ""
                    Dim Priority As String = ""
                    Dim PharmacyCode As String = ""
                    oHosSettings = oSett.GetHospitalSettings()
                    ' The drug-schedule style flag becomes "Y" only when AutoDrugSChedule is "Y"
                    ' and EnableDrugSchedule is True. Because And does not short-circuit, both
                    ' settings are always read.
                    If (oHosSettings.AutoDrugSChedule = "Y") And (oHosSettings.EnableDrugSchedule = True) Then
                        strReqStyle = "Y"
                    Else
                        strReqStyle = "N"
                    End If
                    ' Active medicines are included only when EnableActiveMedIPPresc is exactly
                    ' "Y". Any other value, including Nothing, leaves strActiveMed as "N".
                    ActiveMedIPPresc = oHosSettings.EnableActiveMedIPPresc
                    If ActiveMedIPPresc = "Y" Then
                        strActiveMed = "Y"
                    End If
                    ' The consultation is loaded before the mode branch. Its OpnKey drives the
                    ' inpatient loaders, and its IPOthrAdvice becomes otherAdvices in both modes.
                    ' DateTime.MinValue is passed for both date arguments.
                    ipc = ipcBll.GetIPConsultation(prescriptionListRequest.ipNo, prescriptionListRequest.patientId, prescriptionListRequest.doCode, DateTime.MinValue, prescriptionListRequest.cvSlNo, prescriptionListRequest.trSlNo, DateTime.MinValue)
                    ' Appending "" turns a missing mode into "", which selects the inpatient path.
                    ' ToUpper makes the match case-insensitive, so "discharge" also selects this
                    ' branch.
                    If (prescriptionListRequest.PrescriptionMode & "").ToUpper = "DISCHARGE" Then
                        Dim dtDS As New DataTable
                        Dim DsBll As New DischargeSummaryBLL
                        Dim DS_SLNO As Long = 0
                        ' Only the first discharge summary row supplies DS_SLNO. With no rows, 0
                        ' is passed to GetDischargeMedicines.
                        dtDS = DsBll.GetDischargeSummary(prescriptionListRequest.ipNo, prescriptionListRequest.cvSlNo, prescriptionListRequest.trSlNo, prescriptionListRequest.doCode)
                        If dtDS.Rows.Count > 0 Then
                            DS_SLNO = dtDS.Rows(0)("DS_SLNO")
                        End If
                        Dim BllDis As New IPDischargeBLL()
                        dtPresc = BllDis.GetDischargeMedicines(prescriptionListRequest.ipNo, prescriptionListRequest.patientId, DS_SLNO, "E")
                        ' Each column added here is a string column that starts as DBNull in every
                        ' row. The loop below fills only Saved, Removed, Time, Status and Slno, so
                        ' the rest stay DBNull. Columns.Add throws if the loaded table already has
                        ' a column of the same name.
                        dtPresc.Columns.Add("Mod")
                        dtPresc.Columns.Add("Time")
                        dtPresc.Columns.Add("Status")
                        dtPresc.Columns.Add("MedicineDrugCode")
                        dtPresc.Columns.Add("ROA_CODE")
                        dtPresc.Columns.Add("DosageQty")
                        dtPresc.Columns.Add("TotalValue")
                        dtPresc.Columns.Add("Saved")
                        dtPresc.Columns.Add("Removed")
                        dtPresc.Columns.Add("Slno")
                        dtPresc.Columns.Add("MultiDosage")
                        dtPresc.Columns.Add("ActMedRptReason")
                        dtPresc.Columns.Add("PharmacyCode")
                        dtPresc.Columns.Add("SendRequest")
                        dtPresc.Columns.Add("ExternalMedicine")
                        dtPresc.Columns.Add("OnceOnly")
                        dtPresc.Columns.Add("Mark")
                        dtPresc.Columns.Add("ISCONSUMABLE")
                        dtPresc.Columns.Add("Favourite")
                        dtPresc.Columns.Add("catgalias")
                        dtPresc.Columns.Add("AutoTimeChange")
                        dtPresc.Columns.Add("changeqty")
                        dtPresc.Columns.Add("multidosageqty")
                        dtPresc.Columns.Add("DayNo")
                        dtPresc.Columns.Add("DayNoDesc")
                        dtPresc.Columns.Add("opn_key")
                        dtPresc.Columns.Add("SaveAndEditted")
                        dtPresc.Columns.Add("ControlledDrug")
                        dtPresc.Columns.Add("INTMEDSTATUS")
                        dtPresc.Columns.Add("IMC_STATUS")
                        dtPresc.Columns.Add("PrescEndDate")
                        dtPresc.Columns.Add("PrescStartDate")
                        dtPresc.Columns.Add("PrescType")
                        dtPresc.Columns.Add("IMD_PRESCENDDATE")
                        dtPresc.Columns.Add("IMD_PRESCSTARTDATE")
                        dtPresc.Columns.Add("RemoveReason")
                        dtPresc.Columns.Add("PDC_SLNO")
                        dtPresc.Columns.Add("DrugMarked")
                        dtPresc.Columns.Add("Scheme")
                        dtPresc.Columns.Add("BillQty")
                        dtPresc.Columns.Add("IMD_DISCONTINUEDDATE")
                        dtPresc.Columns.Add("IMC_DISCONTINUEDBY")
                        dtPresc.Columns.Add("IMC_DISCONTINUEDREASON")
                        dtPresc.Columns.Add("fmCode")

                        ' The FM_CODE column is the empty one just added as fmCode. The other
                        ' renames require ITEMCODE, REMARKCODE, MULTIFREQUENCY and REMARKS in the
                        ' loaded table; if any is missing, Columns returns Nothing and the rename
                        ' throws into the catch block.
                        dtPresc.Columns("fmCode").ColumnName = "FM_CODE"
                        dtPresc.Columns("ITEMCODE").ColumnName = "ItemCode"
                        dtPresc.Columns("REMARKCODE").ColumnName = "RMCode"
                        dtPresc.Columns("MULTIFREQUENCY").ColumnName = "MultipleFreq"
                        dtPresc.Columns("REMARKS").ColumnName = "Remarks"

                        ' In discharge mode the frequency table is built here from string columns,
                        ' one row per medicine. The inpatient branch replaces it with
                        ' LoadPrescriptionFrequency instead.
                        dtPrescriptionFreq.Columns.Add("ItemCode")
                        dtPrescriptionFreq.Columns.Add("FreqId")
                        dtPrescriptionFreq.Columns.Add("FreqTime")
                        dtPrescriptionFreq.Columns.Add("FreqName")
                        dtPrescriptionFreq.Columns.Add("FreqCode")
                        dtPrescriptionFreq.Columns.Add("FMNTime")
                        dtPrescriptionFreq.Columns.Add("AutoTimeChange")
                        dtPrescriptionFreq.Columns.Add("EditReq")
                        dtPrescriptionFreq.Columns.Add("qty")
                        dtPrescriptionFreq.Columns.Add("FreqDescription")
                        dtPrescriptionFreq.Columns.Add("PDC_SLNO")
                        dtPrescriptionFreq.Columns.Add("slno")
                        Dim Freq As Integer = 0
                        Dim Duration As Integer = 0
                        Dim qty As Double = 1
                        Dim ITNqty As Integer = 0
                        Dim Totalqty As Integer = 0
                        Dim itncode As Integer = 0
                        Dim slno As Integer = 1
                        For Each dr As DataRow In dtPresc.Rows
                            Freq = dr("Period")
                            Duration = dr("DURATION")
                            ' A QTY of 0 is treated as 1. IIf evaluates both branches and returns
                            ' an Object.
                            qty = IIf(dr("QTY") = 0, 1, dr("QTY"))
                            itncode = dr("ITN_QTY")
                            Totalqty = dr("Total_Qty")
                            Dim itemcode = dr("ItemCode")
                            ' Period and DURATION are scaled to hours by PeriodType. For example,
                            ' Period 2 and DURATION 5 with type "D" give Freq 48 and Duration 120,
                            ' and with type "W" give 336 and 840. "H" and any unlisted type keep
                            ' the raw values.
                            Select Case dr("PeriodType")
                                Case "H"
                                    Freq = Freq
                                    Duration = Duration
                                Case "D"
                                    Freq = (Freq * 24)
                                    Duration = (Duration * 24)
                                Case "W"
                                    Freq = (Freq * 24 * 7)
                                    Duration = Duration * 24 * 7
                                Case "M"
                                    Freq = (Freq * 24 * 30)
                                    Duration = (Duration * 24 * 30)
                            End Select
                            ' Because Saved is a string column, it stores "1" when DSC_ONLINEYESNO
                            ' is "Y" and "0" otherwise.
                            If (dr("DSC_ONLINEYESNO") = "Y") Then
                                dr("Saved") = 1
                            Else
                                dr("Saved") = 0
                            End If
                            dr("Removed") = 0
                            dr("UOMCODE") = dr("UOMCODE")
                            ' Time is the server's current clock in 12-hour invariant format, such
                            ' as "02:30 PM", not a time taken from the medicine row.
                            dr("Time") = Date.Now.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                            dr("Catagory") = dr("CATAGORY").ToString
                            dr("FM_CODE") = dr("FM_CODE")
                            dr("RMCode") = dr("RMCode")
                            dr("Status") = ""
                            dr("Slno") = slno
                            ' After this step MedDate and PrescDate hold the same value. An
                            ' existing MedDate takes priority; otherwise MedDate copies PrescDate,
                            ' which may itself be DBNull.
                            If Not IsDBNull(dr("MedDate")) Then
                                dr("PrescDate") = dr("MedDate")
                            Else
                                dr("MedDate") = dr("PrescDate")
                            End If

                            ' Each medicine gets exactly one frequency row, linked by ItemCode and
                            ' by the same slno. FreqCode copies FM_CODE, which is still DBNull
                            ' here, and qty repeats the zero-to-one substitution.
                            Dim drFreq As DataRow = dtPrescriptionFreq.NewRow
                            drFreq("ItemCode") = itemcode
                            drFreq("FreqId") = ""
                            drFreq("FreqTime") = Date.Now.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                            drFreq("FreqName") = ""
                            drFreq("FreqCode") = dr("FM_CODE")
                            drFreq("FMNTime") = ""
                            drFreq("AutoTimeChange") = ""
                            drFreq("qty") = IIf(dr("QTY") = 0, 1, dr("QTY"))
                            drFreq("EditReq") = ""
                            drFreq("FreqDescription") = ""
                            drFreq("PDC_SLNO") = ""
                            drFreq("slno") = slno
                            dtPrescriptionFreq.Rows.Add(drFreq)


                            ' slno numbers the rows from 1, so three medicines get Slno 1, 2 and 3
                            ' in both tables.
                            slno = slno + 1
                        Next
                        ' In discharge mode Priority and PharmacyCode are never set, so the
                        ' response carries empty strings for both.
                        dtPrescriptions = dtPresc
                    Else
                        ' The inpatient prescription is keyed by the consultation's OpnKey plus
                        ' the visit serial numbers, filtered by the active-medicine and
                        ' drug-schedule flags computed above.
                        dtPresc = IPPresc.LoadPrescription(ipc.OpnKey, prescriptionListRequest.ipNo, prescriptionListRequest.cvSlNo, prescriptionListRequest.trSlNo, prescriptionListRequest.voSlNo, strActiveMed, "N", "N", "", "", strReqStyle)
                        Dim maxVsnOrder As Integer = IPPresc.GetMax_VsnOrder(prescriptionListRequest.ipNo)
                        dtPrescriptionFreq = IPPresc.LoadPrescriptionFrequency(ipc.OpnKey, prescriptionListRequest.ipNo, strReqStyle)
                        ' With no rows, dtPrescriptions stays the empty table created at the start
                        ' of the method, and Priority and PharmacyCode remain empty strings.
                        If dtPresc.Rows.Count > 0 Then
                            ' Priority ends with the value set by the last row that decides it.
                            ' "H" gives High, and "L" or an empty value gives Low. Any other code
                            ' keeps the previous row's result, so rows "H" then "X" give High, and
                            ' rows "L" then "H" also give High.
                            For Each row As DataRow In dtPresc.Rows
                                If row("RequestPriority").ToString <> "" Then
                                    If row("RequestPriority").ToString = "H" Then
                                        Priority = "High"
                                    ElseIf row("RequestPriority").ToString = "L" Then
                                        Priority = "Low"
                                    End If
                                Else
                                    Priority = "Low"
                                End If
                            Next
                            ' The pharmacy code is taken from the first prescription row only.
                            PharmacyCode = dtPresc.Rows(0)("PharmacyCode").ToString
                            dtPrescriptions = dtPresc
                        End If
                    End If
                    ' dtPrescriptions is initialized to a table, so an empty result passes this
                    ' check and is handed on to FillDataForPrescriptionDetails as an empty table.
                    If IsNothing(dtPrescriptions) Then
                        prescListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return prescListResponse
                    Else
                        ' The single Prescription echoes the request identifiers and takes its
                        ' hide flags from hospital settings. Its detail list is produced by
                        ' FillDataForPrescriptionDetails from both tables and the computed
                        ' Priority.
                        prescListResponse.data.prescriptionList = New Prescription With {.doCode = prescriptionListRequest.doCode, .hospitalCode = prescriptionListRequest.hospitalCode, .ipNo = prescriptionListRequest.ipNo, .patientId = prescriptionListRequest.patientId, .otherAdvices = ipc.IPOthrAdvice, .pharmacyCode = PharmacyCode, .priority = Priority, .hideUOM = oHosSettings.HidePrescColumns, .hideDrugsOnceOnly = oHosSettings.IsOnceOnlyDrug, .prescriptionDetails = FillDataForPrescriptionDetails(dtPrescriptions, dtPrescriptionFreq, Priority)}
                    End If
                    prescListResponse.success = True
                    prescListResponse.errorinfo = Nothing
                    Dim mobAppLog As New MobappTransactionLog()

                    mobAppLog.APINAME = "GetPrescriptionList"
                    ' Unlike GetPharmacyList, the log records the doctor code, and the header JSON
                    ' masks userToken in the same way.
                    mobAppLog.DO_CODE = prescriptionListRequest.doCode
                    mobAppLog.MH_CODE = prescriptionListRequest.hospitalCode
                    mobAppLog.DESCRIPTION = "/v1/inpatient/prescription_list"
                    Dim headerData As String = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(k))))
                    mobAppLog.headerData = headerData
                    MobileapptransactioLog(mobAppLog)
                    Return prescListResponse
                Else
                    ' An authentication failure returns immediately with the version and an empty
                    ' data wrapper; no transaction is logged.
                    prescListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return prescListResponse
                End If

            Catch ex As Exception
                ' The validation messages set above survive here. Other failures, including
                ' missing columns or a null consultation, get the generic internal server error
                ' and are written to the log file.
                If IsNothing(prescListResponse.errorinfo) OrElse IsNothing(prescListResponse.errorinfo.message) Then
                    prescListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                prescListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                prescListResponse.success = False
                prescListResponse.data = Nothing
                oGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, because every path in the Try returns on its
            ' own.
            Return prescListResponse

        End Function


#End Region


    End Class
End Namespace

Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Web
Imports System.Web.Configuration
Imports System.Data
Imports System.Web.HttpContext
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mime.MediaTypeNames
Imports System.Xml.Serialization
Imports paytm
Imports com.Paytm
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports Razorpay.Api
Imports System.Workflow.Activities
Imports ActivityDomain = Cylaza.Sysatro.CAS.Domain.EMRAppBLL
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Namespace EmrAPI
    Partial Public Class EmrAPI : Implements IEmrAPI

        ''' <summary>
        ''' Builds one MedicineFrequency per frequency that has dose timings. In multi-frequency
        ''' mode each comma-separated token can add one entry. Otherwise fmCode adds at most one. A
        ''' frequency with no timing rows is left out, so the result may be an empty list but is
        ''' never Nothing.
        ''' </summary>
        Private Function FillFrequencyForPreviousMedicineList(ByVal freqdesc, ByVal firstDoseTime, ByVal ItemCode, ByVal nSlno, ByVal fmCode, ByVal multifrequency, ByVal multiDosageDesc) As List(Of MedicineFrequency)
            Dim drugBllObj As New DrugBLL
            Dim dtFMTimings As New DataTable
            Dim objGenFun As New GenFunction
            Dim arrmethods() As String = New String() {}
            Dim objActivityBLL As New EMRAppBLL
            Dim sfreq_code As String
            Dim dtFrequency As DataTable
            Dim frmString As String
            Dim qty As String
            Dim frequencyDetailsList As List(Of FrequencyTimeDetails)
            Dim dtFirstDoseTime As DataTable
            Dim frequencyBLL As FrequencyBLL
            Dim firstDoseTimeFormatted As String
            Dim firstDoseTimeConv As DateTime
            Dim objfrequencyTimeDetails As FrequencyTimeDetails
            Dim i As Int32
            Dim dr As DataRow
            ' All helpers and the result list are created fresh on each call, so nothing held in
            ' these locals carries over between calls. The multifrequency argument must not be
            ' Nothing, because ToString is called on it. GetPreviousMedicinesList always passes a
            ' string built with & "".
            Dim objFrequencyList As New List(Of MedicineFrequency)
            ' The flag is compared as text, ignoring case. Any value other than "true" takes the
            ' single fmCode path.
            If multifrequency.ToString().ToLower() = "true" Then
                ' Split here is the Visual Basic Strings function, so "OD,BD(1)" gives the tokens
                ' "OD" and "BD(1)". An empty description gives one empty token, and consecutive
                ' commas give empty tokens too. Each of these still goes through its own lookup.
                arrmethods = Split(multiDosageDesc, ",")
                ' Tokens are handled in order and independently of each other, so a token that
                ' yields no entry does not stop the tokens after it.
                For Each frms As String In arrmethods
                    ' These are reset on every token so a token with no frequency row cannot
                    ' inherit the code or quantity of the one before it.
                    frmString = ""
                    sfreq_code = ""
                    qty = ""
                    dtFrequency = New DataTable
                    ' Replace removes every occurrence, not only a trailing one. For example
                    ' "BD(1) 1D" becomes "BD" after both removals and the trim.
                    frmString = frms.Replace("(1)", "").ToString()
                    frmString = frmString.Replace("1D", "").Trim()
                    ' The lookup key is the cleaned and trimmed token, so " BD(1)" and "BD" query
                    ' the same description.
                    dtFrequency = objActivityBLL.GetFrequencyDetails(frmString)
                    ' With no matching row, sfreq_code stays "" and GetDosageTimeSplit is called
                    ' with "".
                    If (dtFrequency.Rows.Count > 0) Then
                        ' Only the first row of the lookup is read, and FM_CODE and QTY both come
                        ' from that row, so the code and quantity of an entry always belong
                        ' together.
                        sfreq_code = IIf(IsDBNull(dtFrequency.Rows(0)("FM_CODE").ToString()), "", dtFrequency.Rows(0)("FM_CODE").ToString())
                        qty = IIf(IsDBNull(dtFrequency.Rows(0)("QTY").ToString()), "", dtFrequency.Rows(0)("QTY").ToString())
                    End If
                    ' The timing rows decide whether this token yields an entry at all, and each
                    ' timing row becomes one dose slot further down.
                    dtFMTimings = drugBllObj.GetDosageTimeSplit(IIf(Not String.IsNullOrEmpty(sfreq_code), sfreq_code, ""))
                    If (dtFMTimings.Rows.Count > 0) Then
                        Dim objMedicineFrequency As New MedicineFrequency
                        frequencyDetailsList = New List(Of FrequencyTimeDetails)
                        dtFirstDoseTime = New DataTable
                        frequencyBLL = New FrequencyBLL
                        ' The first-dose time is looked up with the code found for this token, so
                        ' each entry in the multi path gets its own start time.
                        dtFirstDoseTime = frequencyBLL.GetFrequencyFirstDosetime(sfreq_code)
                        If dtFirstDoseTime.Rows.Count > 0 Then
                            If Not IsDBNull(dtFirstDoseTime.Rows(0)("FMN_TIME")) Then
                                ' The date is built with the invariant culture so "/" stays a
                                ' literal slash. The text is today's date plus the stored time,
                                ' such as "dd/MM/yyyy 08:00 PM", and must fit "dd/MM/yyyy hh:mm
                                ' tt".
                                objGenFun.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME"), firstDoseTimeConv, "dd/MM/yyyy hh:mm tt")
                                ' A scheduled time still ahead today is used. Once it has passed,
                                ' the first dose falls back to the current time.
                                If firstDoseTimeConv > DateTime.Now Then
                                    ' This keeps the stored FMN_TIME text as it is, not the parsed
                                    ' value. The output therefore carries whatever time format the
                                    ' table holds.
                                    firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME")
                                Else
                                    ' This uses the same pattern as the parse above, so both
                                    ' branches give "dd/MM/yyyy hh:mm tt".
                                    firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                                End If
                            Else
                                ' A null stored time also falls back to now.
                                firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                            End If
                        Else
                            ' No first-dose row also falls back to now.
                            firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                        End If
                        ' Fields with no source in these lookups get fixed values: the flags are
                        ' "N", pdcSlNo is "0" and the rest are "". The client therefore always
                        ' receives strings rather than missing values.
                        With objMedicineFrequency
                            .fmCode = sfreq_code
                            .autoTimeChange = "N"
                            ' In this path the quantity comes from the QTY column of the frequency
                            ' lookup.
                            .quantity = qty
                            .editRequired = "N"
                            ' An empty ItemCode stays "". GetPreviousMedicinesList passes ItemCode
                            ' & "", so by that route the value is never Nothing.
                            .itemCode = IIf(String.IsNullOrEmpty(ItemCode), "", ItemCode)
                            ' nSlno is copied as given. From GetPreviousMedicinesList it is the
                            ' ItemSlno column text.
                            .itemSlNo = nSlno
                            .pdcSlNo = "0"
                            ' The cleaned token, not the raw one, serves as both the description
                            ' and the alias.
                            .frequencyDescription = IIf(String.IsNullOrEmpty(frmString), "", frmString)
                            ' GetFrequencyCode receives the code from the lookup, or "" when the
                            ' token matched no frequency row.
                            .frequencyCode = GetFrequencyCode(IIf(String.IsNullOrEmpty(sfreq_code), "", sfreq_code))
                            ' The block above sets this value on every branch, so it is always
                            ' today's date followed by a time.
                            .firstDoseTime = firstDoseTimeFormatted
                            .favourites = ""
                            .durationType = ""
                            .drRank = ""
                            .duration = ""
                            .dosageCount = ""
                            .frequencyAlias = IIf(String.IsNullOrEmpty(frmString), "", frmString)
                            .oneTimeOnly = ""
                            objfrequencyTimeDetails = New FrequencyTimeDetails
                            ' Dose slots are numbered from 1 in the row order returned by
                            ' GetDosageTimeSplit.
                            i = 1
                            ' dr is declared at method scope, but the loop assigns it for every
                            ' row, so no row from an earlier token is read here.
                            For Each dr In dtFMTimings.Rows

                                ' A new detail object is made for each row, so each list element
                                ' is a distinct instance. Reusing one object would leave every
                                ' slot showing the last row.
                                Dim objfrequencyTimeDetail As New FrequencyTimeDetails
                                With objfrequencyTimeDetail
                                    .frequencySlNo = i
                                    ' Appending "" turns a DBNull column into an empty string
                                    ' instead of failing the assignment.
                                    .frequencyName = dr("FMC_DESC") & ""
                                    ' FMN_TIME fills both frequencyTime and fmnTime, so the two
                                    ' always carry the same text. For two timing rows, the slots
                                    ' are numbered 1 and 2 in row order.
                                    .frequencyTime = dr("FMN_TIME") & ""
                                    .fmnTime = dr("FMN_TIME") & ""
                                    objfrequencyTimeDetails = objfrequencyTimeDetail
                                    frequencyDetailsList.Add(objfrequencyTimeDetails)
                                    i = i + 1
                                End With
                            Next
                            ' The list is attached only after all rows are added. A fresh list is
                            ' made for every entry, so entries never share slots.
                            .frequencyTimeDetails = frequencyDetailsList
                        End With
                        ' An entry is added only when timings exist, so tokens with no timings
                        ' leave no gap or placeholder.
                        objFrequencyList.Add(objMedicineFrequency)
                    End If
                Next
            Else
                ' The single path uses the code supplied by the caller directly, without a lookup
                ' by description.
                dtFMTimings = drugBllObj.GetDosageTimeSplit(IIf(Not String.IsNullOrEmpty(fmCode), fmCode, ""))
                ' As in the multi path, no entry is added whenever GetDosageTimeSplit returns no
                ' rows, and the list then comes back empty.
                If (dtFMTimings.Rows.Count > 0) Then
                    Dim objMedicineFrequency As New MedicineFrequency
                    frequencyDetailsList = New List(Of FrequencyTimeDetails)
                    dtFirstDoseTime = New DataTable
                    frequencyBLL = New FrequencyBLL
                    ' The first-dose time is looked up by the same fmCode used for the timings. It
                    ' follows the same rule as the multi path: a stored time still ahead today is
                    ' kept as text, otherwise the current time is used.
                    dtFirstDoseTime = frequencyBLL.GetFrequencyFirstDosetime(fmCode)
                    If dtFirstDoseTime.Rows.Count > 0 Then
                        If Not IsDBNull(dtFirstDoseTime.Rows(0)("FMN_TIME")) Then
                            objGenFun.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME"), firstDoseTimeConv, "dd/MM/yyyy hh:mm tt")
                            If firstDoseTimeConv > DateTime.Now Then
                                firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME")
                            Else
                                firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                            End If
                        Else
                            firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                        End If
                    Else
                        firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                    End If
                    With objMedicineFrequency
                        ' fmCode is stored as passed. From GetPreviousMedicinesList it is the
                        ' row's FM_CODE text.
                        .fmCode = fmCode
                        .autoTimeChange = "N"
                        ' Here the quantity comes from a separate lookup by code, not from a
                        ' frequency row.
                        .quantity = objActivityBLL.GetFrequencyQuantity(IIf(String.IsNullOrEmpty(fmCode), "", fmCode))
                        .editRequired = "N"
                        .itemCode = IIf(String.IsNullOrEmpty(ItemCode), "", ItemCode)
                        .itemSlNo = nSlno
                        .pdcSlNo = "0"
                        ' The caller's description is used unchanged, with none of the "(1)" or
                        ' "1D" stripping done in the multi path.
                        .frequencyDescription = IIf(String.IsNullOrEmpty(freqdesc), "", freqdesc)
                        .frequencyCode = GetFrequencyCode(IIf(String.IsNullOrEmpty(fmCode), "", fmCode))
                        .firstDoseTime = firstDoseTimeFormatted
                        .favourites = ""
                        .durationType = ""
                        .drRank = ""
                        .duration = ""
                        .dosageCount = ""
                        .frequencyAlias = IIf(String.IsNullOrEmpty(freqdesc), "", freqdesc)
                        .oneTimeOnly = ""
                        objfrequencyTimeDetails = New FrequencyTimeDetails
                        i = 1
                        ' Dose slots are built exactly as in the multi path, one per timing row,
                        ' numbered from 1.
                        For Each dr In dtFMTimings.Rows

                            Dim objfrequencyTimeDetail As New FrequencyTimeDetails
                            With objfrequencyTimeDetail
                                .frequencySlNo = i
                                .frequencyName = dr("FMC_DESC") & ""
                                .frequencyTime = dr("FMN_TIME") & ""
                                .fmnTime = dr("FMN_TIME") & ""
                                objfrequencyTimeDetails = objfrequencyTimeDetail
                                frequencyDetailsList.Add(objfrequencyTimeDetails)
                                i = i + 1
                            End With
                        Next
                        .frequencyTimeDetails = frequencyDetailsList
                    End With
                    ' This path adds at most one entry, so the list holds zero or one item.
                    objFrequencyList.Add(objMedicineFrequency)
                End If
            End If
            Return objFrequencyList
        End Function

        ''' <summary>
        ''' The medicines prescribed to the patient before (on his other admissions; with
        ''' prescriptionType DISCHARGE only those on discharge summaries), latest first, in the
        ''' form of GetTemplateMedicineList, each with its dose times.
        ''' </summary>
        Public Function GetPreviousMedicinesList(ByVal previousMedicineListRequest As PreviousMedicineListRequest) As PreviousMedicineListResponse Implements IEmrAPI.GetPreviousMedicinesList
            ' The response is created before the Try, so the catch can write its error into the
            ' same instance that is returned.
            Dim previousMedicineListResponse As New PreviousMedicineListResponse
            Dim getApiVersion As New GenFunction
            Dim previousMedicineDt As New DataTable
            Dim prescriptionBLL As New PrescriptionBLL
            Try
                ' Headers are read from the raw HTTP request of the current WCF operation. A
                ' missing userToken or userId header yields Nothing, which the next lines turn
                ' into "" before validation.
                Dim httpRequest As System.ServiceModel.Channels.HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim authToken As String = httpRequest.Headers("userToken")
                Dim userId As String = httpRequest.Headers("userId")
                If IsNothing(authToken) Then authToken = ""
                If IsNothing(userId) Then userId = ""
                ' apiVersion is set before the token check, so authentication failures and
                ' validation errors both carry it.
                previousMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                ' data starts as an empty wrapper. The catch replaces it with Nothing, and the
                ' early return for a Nothing table leaves the wrapper without a list.
                previousMedicineListResponse.data = New PreviousMedicineListWrap
                ' Every later step depends on ValidateUserToken accepting the header pair. When it
                ' does not, the method returns at once with AuthenticationFailed and writes no
                ' transaction log.
                If ValidateUserToken(authToken, userId) = True Then
                    ' Each failed check stores its error first and then throws, so the catch sees
                    ' a message and keeps this specific error instead of the generic one. Only the
                    ' first failing field is reported, checked in the order doctor, hospital,
                    ' patient.
                    If String.IsNullOrEmpty(previousMedicineListRequest.doCode) Then
                        previousMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(previousMedicineListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(previousMedicineListRequest.hospitalCode) Then
                        previousMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(previousMedicineListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(previousMedicineListRequest.patientId) Then
                        previousMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(previousMedicineListResponse.errorinfo.message)
                    End If
                    ' The hospital code is written to session state before the lookup runs, so any
                    ' code that reads "HoCode" from the session during this request sees the
                    ' requested hospital.
                    HttpContext.Current.Session("HoCode") = previousMedicineListRequest.hospitalCode
                    ' Only patientId, ipNo and prescriptionType reach the query, while doCode is
                    ' only validated and logged. Appending "" turns a missing ipNo or
                    ' prescriptionType into an empty string.
                    previousMedicineDt = prescriptionBLL.GetPreviousMedicines(previousMedicineListRequest.patientId, previousMedicineListRequest.ipNo & "", previousMedicineListRequest.prescriptionType & "")
                    ' A Nothing table is reported without throwing. The method returns
                    ' InternalServerError directly, with success left unset, and the catch is not
                    ' involved.
                    If IsNothing(previousMedicineDt) Then
                        previousMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousMedicineListResponse
                    End If
                    ' The list is created before the loop, so a table with no rows gives a
                    ' successful response with an empty list rather than Nothing.
                    previousMedicineListResponse.data.previousMedicineList = New List(Of PrescriptionDetails)
                    For Each row As DataRow In previousMedicineDt.Rows
                        ' Each row is mapped column by column with & "", so DBNull becomes "".
                        ' Fields the query does not supply are fixed, with modType always "IP" and
                        ' saveAndEdited "F". The Frequency column is passed twice, as the
                        ' description and as the comma list, and MultipleFreq picks the path. For
                        ' example, "True" with "OD,BD(1)" looks up "OD" and "BD" separately, while
                        ' any other flag uses FM_CODE alone. Each row runs its own frequency,
                        ' timing and first-dose lookups.
                        previousMedicineListResponse.data.previousMedicineList.Add(
                            New PrescriptionDetails With {
                                .autoTimeChange = row.Item("AutoTimeChange") & "",
                                .billed = row.Item("Billed") & "",
                                .billQuantity = row.Item("BillQty") & "",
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
                                .drSlNo = row.Item("Dr_slno") & "",
                                .drugMarked = "",
                                .externalMedicine = row.Item("ExternalMedicine") & "",
                                .favourites = row.Item("Favourite") & "",
                                .fmCode = row.Item("FM_CODE") & "",
                                .frequency = row.Item("Frequency") & "",
                                .frequencyCode = row.Item("FrequencyCode") & "",
                                .genericCode = row.Item("GenericCode") & "",
                                .genericName = row.Item("GenericName") & "",
                                .imcStatus = row.Item("IMC_STATUS") & "",
                                .imd_PrescriptionEndDate = "",
                                .imd_prescriptionStartDate = "",
                                .intMedStatus = row.Item("INTMEDSTATUS") & "",
                                .isConsumable = row.Item("ISCONSUMABLE") & "",
                                .itemCode = row.Item("ItemCode") & "",
                                .itemSlNo = row.Item("ItemSlno") & "",
                                .mark = row.Item("Mark") & "",
                                .medicineDate = row.Item("MedDate") & "",
                                .medicineDrugCode = row.Item("MedicineDrugCode") & "",
                                .medicineName = row.Item("MedicineName") & "",
                                .medicineRepeatReason = "",
                                .modType = "IP",
                                .mrp = row.Item("MRP") & "",
                                .multiDosage = row.Item("MultiDosage") & "",
                                .multiDosageQuantity = row.Item("multidosageqty") & "",
                                .multipleFrequency = row.Item("MultipleFreq") & "",
                                .onceOnly = row.Item("OnceOnly") & "",
                                .opnKey = row.Item("opn_key") & "",
                                .pdc_SlNo = row.Item("PDC_SLNO") & "",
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
                                .status = row.Item("Status") & "",
                                .strength = row.Item("Strength") & "",
                                .time = row.Item("Time") & "",
                                .totalQuantity = row.Item("Total_Qty") & "",
                                .totalValue = row.Item("TotalValue") & "",
                                .uom = row.Item("UOM") & "",
                                .uomCode = row.Item("UOMCode") & "",
                                .frequencyList = FillFrequencyForPreviousMedicineList(row.Item("Frequency") & "", row.Item("Time") & "", row.Item("ItemCode") & "", row.Item("ItemSlno") & "",
                                                                                      row.Item("FM_CODE") & "", row.Item("MultipleFreq") & "", row.Item("Frequency") & "")
                                })
                    Next
                    ' success is set only after every row has been mapped, so an exception in any
                    ' row's mapping leaves the whole response failed.
                    previousMedicineListResponse.success = True
                    previousMedicineListResponse.errorinfo = Nothing

                    ' The log is written only on the success path. It runs inside the Try before
                    ' the return, so an exception while logging turns an already built response
                    ' into a failure with data set to Nothing.
                    Dim mobappTransactionLog As New MobappTransactionLog
                    mobappTransactionLog.APINAME = "GetPreviousMedicinesList"
                    mobappTransactionLog.DO_CODE = previousMedicineListRequest.doCode
                    mobappTransactionLog.MH_CODE = previousMedicineListRequest.hospitalCode
                    mobappTransactionLog.DESCRIPTION = "/v1/inpatient/previous_medicine_list"
                    ' Every request header is serialized to JSON with the userToken value replaced
                    ' by "***", matched without regard to case. All other headers, userId
                    ' included, are logged as received.
                    mobappTransactionLog.headerData = Newtonsoft.Json.JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequest.Headers(k))))
                    MobileapptransactioLog(mobappTransactionLog)
                    Return previousMedicineListResponse
                Else
                    ' data stays the empty wrapper here, and no transaction log is written.
                    previousMedicineListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return previousMedicineListResponse
                End If
            Catch ex As Exception
                ' A validation error set before the throw is kept. Any other exception, including
                ' one from the database or the row mapping, gets the generic internal server
                ' error.
                If IsNothing(previousMedicineListResponse.errorinfo) OrElse IsNothing(previousMedicineListResponse.errorinfo.message) Then
                    previousMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousMedicineListResponse.success = False
                ' On failure no partial list is returned, even if some rows were already mapped.
                previousMedicineListResponse.data = Nothing
                ' The log entry records the declaring type and method name, the exception message
                ' and the raw request URL.
                getApiVersion.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Every branch inside the Try returns on its own, so this line is reached only after
            ' the catch has run.
            Return previousMedicineListResponse
        End Function

    End Class


End Namespace

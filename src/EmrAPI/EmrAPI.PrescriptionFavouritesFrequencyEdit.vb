Imports System.IO
Imports System.Web.HttpContext
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Serialization
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json

Namespace EmrAPI

    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Provides two service operations: one saves a doctor's favourite medicine settings, and
        ''' one builds the list of dose times for a medicine's frequency. Both read the caller's
        ''' credentials from the HTTP headers of the current WCF operation and check them with
        ''' ValidateUserToken before doing anything else. Each required field is checked in turn,
        ''' and a failed check stores a specific error on the response and then throws, so that the
        ''' shared catch block keeps that message instead of a generic one. A request that succeeds
        ''' or fails after validation writes a transaction log entry built from every request header
        ''' except userToken. A rejected token returns only an authentication error and writes no
        ''' log entry.
        ''' </summary>
        Public Function AddRemovePrescriptionFavourites(prescriptionFavouritesAddRequestList As PrescriptionFavouritesAddRequestList) As PrescriptionFavouritesAddListResponse Implements IEmrAPI.AddRemovePrescriptionFavourites
            Dim returnData As New PrescriptionFavouritesAddListResponse
            Dim mobBLL As New MobAppSettingsBLL
            Dim GenFun As New GenFunction
            Dim success As Boolean = Nothing
            Dim dtfavouritesresult As New DataTable
            Try
                Dim msg As New ServiceMessages
                Dim xx = New HttpRequestMessageProperty()
                msg.request = xx
                ' The real request properties come from the incoming WCF message, so this must run
                ' inside a service call with an HTTP binding, where OperationContext.Current is
                ' set.
                xx = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken = xx.Headers("userToken")
                Dim userId = xx.Headers("userId")
                Dim userType = xx.Headers("userType")
                Dim ClientType = xx.Headers("clientType")
                Dim DeviceName = xx.Headers("deviceName")
                Dim AppVersionNo = xx.Headers("appVersionName")
                ' Missing headers become empty text before validation, so ValidateUserToken never
                ' gets Nothing. userType falls back to "D" when absent.
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                returnData.apiVersion = AssemblyInfo.GetVersionNumber
                Dim conType As String = "I"
                ' Only an accepted token reaches validation, saving and logging. A rejected token
                ' takes the Else branch and returns with apiVersion set and no data.
                If ValidateUserToken(userToken, userId) Then
                    Dim medicinebll As New MedicineBLL
                    Dim medicinedto As New MedicineDto
                    Dim medicinedtoList As New List(Of MedicineDto)
                    ' The checks run in this order and stop at the first empty field. For example,
                    ' a request with an empty medicineCode and an empty dosage reports only
                    ' "Invalid Medicine Code". remarks is not checked and may be absent.
                    If String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.doCode) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        ' Throwing after setting errorinfo sends control to the catch block. There
                        ' errorinfo already has a message, so the specific text is kept while
                        ' success and data are reset.
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.medicineCode) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Medicine Code")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.periodType) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Period Type")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.period) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Period")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.frequencyCode) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Frequency Code")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.remarksCode) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Remarks Code")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.dosage) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Dosage")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(prescriptionFavouritesAddRequestList.favourite) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Favourites")
                        Throw New Exception(returnData.errorinfo.message)
                    End If
                    ' The user id goes into the session before SaveFavouriteMedicine is called.
                    System.Web.HttpContext.Current.Session("UserCode") = userId
                    medicinedto.Favourites = prescriptionFavouritesAddRequestList.favourite
                    ' Each single quote in the text fields is doubled before the value is stored
                    ' on the dto, for example O'Neil becomes O''Neil.
                    medicinedto.MedicineCode = prescriptionFavouritesAddRequestList.medicineCode.Replace("'", "''")
                    ' Val reads the leading digits of the code, so "12" gives 12, "12x" gives 12,
                    ' and text with no leading digits gives 0.
                    medicinedto.FrequencyCode = Val(prescriptionFavouritesAddRequestList.frequencyCode.Replace("'", "''"))
                    medicinedto.PeriodType = prescriptionFavouritesAddRequestList.periodType.Replace("'", "''")
                    medicinedto.Period = prescriptionFavouritesAddRequestList.period.Replace("'", "''")
                    medicinedto.RemarksCode = prescriptionFavouritesAddRequestList.remarksCode.Replace("'", "''")
                    ' Appending empty text turns a missing remarks value into empty text before
                    ' Replace is called, because remarks is the one text field that validation
                    ' allows to be empty.
                    medicinedto.Remarks = (prescriptionFavouritesAddRequestList.remarks & "").Replace("'", "''")
                    medicinedto.Dosage = prescriptionFavouritesAddRequestList.dosage.Replace("'", "''")
                    medicinedto.UserCode = userId
                    medicinedto.DoctorCode = prescriptionFavouritesAddRequestList.doCode.Replace("'", "''")
                    medicinedto.ConsultType = conType
                    medicinedtoList.Add(medicinedto)
                    ' The save receives a list with exactly one dto, carrying the inpatient
                    ' consult type "I".
                    success = medicinebll.SaveFavouriteMedicine(medicinedtoList, False, conType)
                    If success = True Then
                        ' The request object is echoed back as data whether the save succeeds or
                        ' fails. Only success and errorinfo show the outcome.
                        returnData.data = prescriptionFavouritesAddRequestList
                        returnData.success = True
                        returnData.errorinfo = Nothing
                    Else
                        returnData.data = prescriptionFavouritesAddRequestList
                        returnData.success = False
                        returnData.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    End If
                    ' The log entry is written after both a successful and a failed save, but only
                    ' for requests that passed token and field validation.
                    Dim mobappTransobj As New MobappTransactionLog
                    mobappTransobj.APINAME = "AddRemovePrescriptionFavourites"
                    mobappTransobj.DO_CODE = prescriptionFavouritesAddRequestList.doCode
                    mobappTransobj.US_CODE = userId
                    mobappTransobj.MH_CODE = ""
                    mobappTransobj.DESCRIPTION = "/v1/inpatient/prescription_favourites_add_remove"
                    ' userToken is left out of the logged headers, and the name comparison ignores
                    ' case, so "USERTOKEN" is also dropped. Every other header is logged by name
                    ' with its value.
                    Dim headersObj = System.Linq.Enumerable.ToDictionary(Of String, String, String)(xx.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)), Function(k) k, Function(k) xx.Headers(k))
                    Dim serializedheaders = JsonConvert.SerializeObject(headersObj)
                    mobappTransobj.headerData = serializedheaders
                    Call MobileapptransactioLog(mobappTransobj)
                    Return returnData
                Else
                    returnData.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")

                    Return returnData
                End If
            Catch ex As Exception
                ' The catch block only replaces errorinfo when no specific message was set.
                ' Validation errors keep their text, and unexpected exceptions get the generic
                ' internal error.
                If IsNothing(returnData.errorinfo) OrElse IsNothing(returnData.errorinfo.message) Then returnData.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                returnData.apiVersion = AssemblyInfo.GetVersionNumber
                returnData.success = False
                returnData.data = Nothing
                ' The log line records the class and method names, the exception message and the
                ' raw request URL, and the exception object is passed along with it.
                GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' This is reached only after the catch block runs, because both branches of the Try
            ' return earlier.
            Return returnData
        End Function


        ''' <summary>
        ''' Returns one MedicineFrequency entry with a dose-time list for a medicine. Inpatient
        ''' requests get a single 08:00 AM slot. Other requests get one slot per stored dose time,
        ''' moved relative to the first dose time when the frequency allows automatic time change.
        ''' </summary>
        Public Function GetMedicineFrequencyEditingList(medicineFrequencyListRequest As MedicineFrequencyListRequest) As MedicineFrequencyListResponse Implements IEmrAPI.GetMedicineFrequencyEditingList
            Dim returnData As New MedicineFrequencyListResponse
            Dim mobBLL As New MobAppSettingsBLL
            Dim GenFun As New GenFunction
            Dim success As Boolean = Nothing
            Dim dtfavouritesresult As New DataTable
            Dim medicinebll As New MedicineBLL
            Dim dtfreqtimeintrvl As New DataTable
            Dim iPPrescriptionBLL As New IPPrescriptionBLL
            Try
                Dim msg As New ServiceMessages
                Dim xx = New HttpRequestMessageProperty()
                msg.request = xx
                xx = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken = xx.Headers("userToken")
                Dim userId = xx.Headers("userId")
                Dim userType = xx.Headers("userType")
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                returnData.apiVersion = AssemblyInfo.GetVersionNumber
                ' data is created before validation so that the success path can fill
                ' medicineFrequencyList. The catch block sets it back to Nothing on any failure.
                returnData.data = New MedicineFrequencyListWrap
                If ValidateUserToken(userToken, userId) Then
                    If String.IsNullOrEmpty(medicineFrequencyListRequest.itemCode) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Item Code")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(medicineFrequencyListRequest.itemSlNo) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid ItemSlNo")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(medicineFrequencyListRequest.frequency) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Frequency")
                        Throw New Exception(returnData.errorinfo.message)
                    ElseIf String.IsNullOrEmpty(medicineFrequencyListRequest.frequencyCode) Then
                        returnData.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Frequency Code")
                        Throw New Exception(returnData.errorinfo.message)
                    End If
                    ' A category of Nothing counts as equal to empty text in a Visual Basic string
                    ' comparison, so a missing category gives an empty conType rather than an
                    ' error.
                    Dim conType As String = IIf(medicineFrequencyListRequest.category <> "", medicineFrequencyListRequest.category, "")
                    Dim currenTimeTempresult As New Date

                    If (String.IsNullOrEmpty(medicineFrequencyListRequest.frequency) = False) Or conType = "I" Then
                        Dim dt As DataTable = New DataTable
                        Dim itemcode As String = medicineFrequencyListRequest.itemCode
                        Dim dtFreq As DataTable = New DataTable
                        Dim dosage As String = "N"

                        dt.Columns.Add("FreqSlNo")
                        dt.Columns.Add("FreqName")
                        dt.Columns.Add("FreqTime")
                        dt.Columns.Add("FmCode")
                        dt.Columns.Add("ItemCode")
                        dt.Columns.Add("ItemSlNo")
                        dt.Columns.Add("EditReq")
                        dt.Columns.Add("FMNTime")
                        dt.Columns.Add("qty")
                        dt.Columns.Add("AutoTimeChange")
                        dt.Columns.Add("FreqDescription")
                        dt.Columns.Add("MultiFreq")
                        ' For category "I" the table has one row, holding only the item code and a
                        ' fixed time of 08:00 AM. The other cells stay null and come out as empty
                        ' text in the response, so there is no frequency lookup.
                        If medicineFrequencyListRequest.category <> "" And medicineFrequencyListRequest.category = "I" Then
                            Dim ConsultType As String = IIf(medicineFrequencyListRequest.category <> "", medicineFrequencyListRequest.category, "")
                            If ConsultType <> "" Then
                                If ConsultType = "I" Then
                                    Dim dtinpat As DataTable = New DataTable
                                    dtinpat.Columns.Add("FreqSlNo")
                                    dtinpat.Columns.Add("FreqName")
                                    dtinpat.Columns.Add("FreqTime")
                                    dtinpat.Columns.Add("FmCode")
                                    dtinpat.Columns.Add("ItemCode")
                                    dtinpat.Columns.Add("ItemSlNo")
                                    dtinpat.Columns.Add("EditReq")
                                    dtinpat.Columns.Add("FMNTime")
                                    dtinpat.Columns.Add("qty")
                                    dtinpat.Columns.Add("AutoTimeChange")
                                    dtinpat.Columns.Add("FreqDescription")
                                    Dim dr = dtinpat.NewRow
                                    dr.Item("ItemCode") = medicineFrequencyListRequest.itemCode
                                    dr.Item("FreqTime") = "08:00 AM"
                                    dtinpat.Rows.Add(dr)
                                    dtfavouritesresult = dtinpat
                                End If
                            End If
                        Else
                            ' When the client sends any fmCode, the frequency is looked up by
                            ' frequencyCode. Otherwise it is looked up by the frequency text with
                            ' the flag "N".
                            If medicineFrequencyListRequest.fmCode <> "" Then
                                dtFreq = medicinebll.GetFrequencyByCode(medicineFrequencyListRequest.frequencyCode)
                            Else
                                dtFreq = medicinebll.GetFrequency(medicineFrequencyListRequest.frequency, "N")
                            End If
                            ' Only the first row of the frequency lookup is used, for FM_CODE,
                            ' DS_CODE, dosagecount, AUTOTIMECHANGE, QTY and DSC_DESC. When no row
                            ' is found, the result table stays empty.
                            If dtFreq.Rows.Count > 0 Then
                                Dim DrugBLL As New DrugBLL
                                Dim sno As Integer = 1
                                ' The dose-time split gives one row per dose with FMC_DESC and
                                ' FMN_TIME. The interval table read by DS_CODE gives a MinHour for
                                ' each position, and the loop indexes that table by count.
                                dtfreqtimeintrvl = DrugBLL.GetDosageTimeSplit(IIf(IsDBNull(dtFreq.Rows(0)("FM_CODE")) = False,
                                    dtFreq.Rows(0)("FM_CODE"), ""))
                                Dim dsFreq As New DataTable
                                Dim count As Integer = 0
                                dsFreq = iPPrescriptionBLL.GetFreqTimeIntrvl(dtFreq.Rows(0)("DS_CODE"))
                                dosage = IIf(IsDBNull(dtFreq.Rows(0)("dosagecount")), "N", dtFreq.Rows(0)("dosagecount"))
                                dt.Clear()
                                ' firstDoseTime is upper-cased so the text matches the upper-case
                                ' AM/PM form that the format strings here produce. A request
                                ' without firstDoseTime throws here, and the catch block reports
                                ' an internal error.
                                Dim firstDoseTime As String = medicineFrequencyListRequest.firstDoseTime.ToUpper()
                                If dtfreqtimeintrvl IsNot Nothing AndAlso dtfreqtimeintrvl.Rows.Count > 0 Then
                                    For Each mdr As DataRow In dtfreqtimeintrvl.Rows
                                        Dim dr As DataRow = dt.NewRow
                                        dr.Item("FreqSlNo") = sno
                                        dr.Item("FreqName") = mdr("FMC_DESC")
                                        ' With automatic time change "Y", each dose after the
                                        ' first is the previous dose time plus MinHour from the
                                        ' interval row at the same position. firstDoseTime is
                                        ' overwritten each time, so the intervals add up. For
                                        ' example, a first dose at 08:00 AM with MinHour 6 at
                                        ' position 1 and 6 at position 2 gives 08:00 AM, 02:00 PM
                                        ' and 08:00 PM.
                                        If dtFreq.Rows(0)("AUTOTIMECHANGE").ToString() = "Y" Then
                                            If sno > 1 Then
                                                ' The dose time is joined to today's date, parsed,
                                                ' moved forward by the interval hours and formatted
                                                ' back to hh:mm tt. A time that passes midnight
                                                ' therefore wraps, for example 10:00 PM plus 4 hours
                                                ' gives 02:00 AM.
                                                GenFun.ConvertToDate(Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " " + firstDoseTime, currenTimeTempresult, "dd/MM/yyyy hh:mm tt")
                                                ' There must be an interval row for each dose
                                                ' position after the first. If dsFreq has fewer rows
                                                ' than there are dose times, Rows(count) throws and
                                                ' the request fails with an internal error.
                                                currenTimeTempresult = currenTimeTempresult.AddHours(Val(dsFreq.Rows(count).Item("MinHour")))
                                                firstDoseTime = currenTimeTempresult.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture)
                                                dr.Item("FreqTime") = firstDoseTime
                                            Else
                                                dr.Item("FreqTime") = firstDoseTime
                                            End If
                                        Else
                                            ' Without automatic time change, each dose keeps its
                                            ' stored FMN_TIME and firstDoseTime is ignored.
                                            dr.Item("FreqTime") = mdr("FMN_TIME")
                                        End If

                                        dr.Item("FmCode") = dtFreq.Rows(0)("FM_CODE")
                                        dr.Item("ItemCode") = medicineFrequencyListRequest.itemCode
                                        dr.Item("ItemSlNo") = medicineFrequencyListRequest.itemSlNo
                                        dr.Item("EditReq") = "Y"
                                        ' FMNTime always keeps the stored time, even when FreqTime
                                        ' was recalculated, so the client gets both values.
                                        dr.Item("FMNTime") = mdr("FMN_TIME")
                                        dr.Item("qty") = dtFreq.Rows(0)("QTY")
                                        dr.Item("AutoTimeChange") = dtFreq.Rows(0)("AUTOTIMECHANGE")
                                        dr.Item("FreqDescription") = dtFreq.Rows(0)("DSC_DESC")
                                        dr.Item("MultiFreq") = "N"
                                        sno = sno + 1
                                        dt.Rows.Add(dr)
                                        count = count + 1
                                    Next
                                End If
                                ' The result table is replaced only when the loop added rows.
                                ' Otherwise it keeps the empty table it started with.
                                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                                    dtfavouritesresult = dt
                                End If
                            End If
                        End If
                    End If
                    If IsNothing(dtfavouritesresult) Then
                        returnData.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return returnData
                    End If
                    ' The response always holds exactly one MedicineFrequency. Its header fields
                    ' come from the first table row. An empty table throws at Rows(0), and the
                    ' catch block turns that into an internal server error.
                    returnData.data.medicineFrequencyList = New List(Of MedicineFrequency)
                    Dim medicineFrequency As New MedicineFrequency
                    Dim frequencyTimeDetailsList As New List(Of FrequencyTimeDetails)
                    With medicineFrequency

                        ' ToString turns a null cell into empty text before the value is assigned.
                        .fmCode = IIf(IsDBNull(dtfavouritesresult.Rows(0)("FmCode").ToString()), "", dtfavouritesresult.Rows(0)("FmCode").ToString())
                        .autoTimeChange = IIf(IsDBNull(dtfavouritesresult.Rows(0)("AutoTimeChange").ToString()), "", dtfavouritesresult.Rows(0)("AutoTimeChange").ToString())
                        .quantity = IIf(IsDBNull(dtfavouritesresult.Rows(0)("qty").ToString()), "", dtfavouritesresult.Rows(0)("qty").ToString())
                        .editRequired = IIf(IsDBNull(dtfavouritesresult.Rows(0)("EditReq").ToString()), "", dtfavouritesresult.Rows(0)("EditReq").ToString())
                        .itemCode = IIf(IsDBNull(dtfavouritesresult.Rows(0)("ItemCode").ToString()), "", dtfavouritesresult.Rows(0)("ItemCode").ToString())
                        .itemSlNo = IIf(IsDBNull(dtfavouritesresult.Rows(0)("ItemSlNo").ToString()), "", dtfavouritesresult.Rows(0)("ItemSlNo").ToString())
                        .pdcSlNo = ""
                        .frequencyDescription = IIf(IsDBNull(dtfavouritesresult.Rows(0)("FreqDescription").ToString()), "", dtfavouritesresult.Rows(0)("FreqDescription").ToString())
                        ' frequencyCode and firstDoseTime are echoed from the request, not read
                        ' from the table, so they stay as the client sent them even after times
                        ' are recalculated.
                        .frequencyCode = medicineFrequencyListRequest.frequencyCode
                        .firstDoseTime = medicineFrequencyListRequest.firstDoseTime
                        .favourites = ""
                        .durationType = ""
                        .drRank = ""
                        .duration = ""
                        .dosageCount = ""
                        ' frequencyAlias takes the same value as frequencyDescription.
                        .frequencyAlias = IIf(IsDBNull(dtfavouritesresult.Rows(0)("FreqDescription").ToString()), "", dtfavouritesresult.Rows(0)("FreqDescription").ToString())
                        .oneTimeOnly = ""
                        Dim frequencyTimeDetails As New FrequencyTimeDetails
                        ' One FrequencyTimeDetails entry is added per table row, in table order,
                        ' so slot numbering follows FreqSlNo as built above.
                        For Each dr As DataRow In dtfavouritesresult.Rows
                            Dim frequencyTimeDetailsOBJ As New FrequencyTimeDetails
                            frequencyTimeDetailsOBJ.frequencySlNo = dr("FreqSlNo") & ""
                            ' DataRow column lookup falls back to a case-insensitive match, so
                            ' "Freqname" finds the FreqName column.
                            frequencyTimeDetailsOBJ.frequencyName = dr("Freqname") & ""
                            frequencyTimeDetailsOBJ.frequencyTime = dr("FreqTime") & ""
                            frequencyTimeDetailsOBJ.fmnTime = dr("FMNTime") & ""
                            frequencyTimeDetails = frequencyTimeDetailsOBJ
                            frequencyTimeDetailsList.Add(frequencyTimeDetails)
                        Next
                        .frequencyTimeDetails = frequencyTimeDetailsList
                        returnData.data.medicineFrequencyList.Add(medicineFrequency)
                    End With

                    ' success is set only after the list is fully built. Any exception before this
                    ' point leaves the catch block's failure values in place.
                    returnData.success = True
                    returnData.errorinfo = Nothing
                    Dim mobappTransobj As New MobappTransactionLog
                    mobappTransobj.APINAME = "GetMedicineFrequencyEditingList"
                    ' This log entry has an empty doctor code and no user code, unlike the
                    ' favourites operation, which logs both.
                    mobappTransobj.DO_CODE = ""
                    mobappTransobj.MH_CODE = ""
                    mobappTransobj.DESCRIPTION = "/v1/inpatient/medicine_frequency_editing_list"
                    ' As in the favourites operation, every header except userToken, in any letter
                    ' case, is serialized to JSON for the log.
                    Dim headersObj = System.Linq.Enumerable.ToDictionary(Of String, String, String)(xx.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)), Function(k) k, Function(k) xx.Headers(k))
                    Dim serializedheaders = JsonConvert.SerializeObject(headersObj)
                    mobappTransobj.headerData = serializedheaders
                    Call MobileapptransactioLog(mobappTransobj)
                    Return returnData
                Else
                    returnData.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")

                    Return returnData
                End If
            Catch ex As Exception
                ' A validation error keeps its specific message here, and data is cleared, so a
                ' failed response never carries a partly built frequency list.
                If IsNothing(returnData.errorinfo) OrElse IsNothing(returnData.errorinfo.message) Then returnData.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                returnData.apiVersion = AssemblyInfo.GetVersionNumber
                returnData.success = False
                returnData.data = Nothing
                GenFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return returnData

        End Function

    End Class

End Namespace

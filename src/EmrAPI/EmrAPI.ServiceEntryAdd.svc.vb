Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Globalization
Imports System.Web
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain


Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI

    ''' <summary>
    ''' Splits a tax amount into two shares by percentage. The first share is taxAmount times
    ''' taxSplit over 100, rounded to 2 decimals, and the second is whatever is left. For example,
    ''' taxAmount "100" with taxSplit "40" gives 40 for "TaxCGST" and 60 for "TaxSGST". A split of
    ''' zero or less, or any other taxType, returns "0". taxAmount is a String that is converted
    ''' implicitly where it is used in arithmetic.
    ''' </summary>
    Public Function FillTaxGstRate(taxSplit As String, taxAmount As String, taxType As String) As String
        Dim RetVal As String = "0"
        Dim TaxSplit1Amont As Double
        Dim TaxSplit2Amont As Double
        Dim TaxSplit1 As Double = Convert.ToDouble(taxSplit)
        If TaxSplit1 > 0 Then
            TaxSplit1Amont = Math.Round(taxAmount * TaxSplit1 / 100, 2)
            ' The second share is taken as the remainder, not rounded on its own, so the two
            ' shares always add back up to taxAmount.
            TaxSplit2Amont = taxAmount - TaxSplit1Amont
            Select Case taxType
                Case "TaxCGST"
                    RetVal = TaxSplit1Amont.ToString()

                Case "TaxSGST"
                    RetVal = TaxSplit2Amont.ToString()

            End Select
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Adds service entries for an in-patient. It checks the caller's token headers, validates the
    ''' IP number and the entry type, and reads bed, patient and credit-limit data. It then builds
    ''' one ServiceEntryDto per item not yet validated and hands the batch to the equipment or
    ''' multiple-service insert. It writes a transaction log line for every authenticated request
    ''' that gets past input validation, whether or not the insert succeeds.
    ''' </summary>
    Public Function AddServiceEntry(ByVal serviceEntryAddListRequest As ServiceEntryAddListRequest) As ServiceEntryAddListResponse Implements IEmrAPI.AddServiceEntry
        Dim addListResponse As New ServiceEntryAddListResponse
        Dim mobAppSettings As New MobAppSettingsBLL()
        Dim genFunc As New GenFunction()
        Dim blnTaxOnNet As Boolean = False
        Dim dsGstData As New DataTable
        Dim dtOutLetCodeInfo As New DataTable
        Try
            ' Headers come from the raw HTTP request behind the WCF call. A missing userToken or
            ' userId becomes an empty string, and a missing userType defaults to "D".
            Dim request1 As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
            Dim userToken = request1.Headers("userToken")
            Dim userId = request1.Headers("userId")
            Dim userType = request1.Headers("userType")
            If IsNothing(userToken) Then
                userToken = ""
            End If
            If IsNothing(userId) Then
                userId = ""
            End If
            If IsNothing(userType) Then
                userType = "D"
            End If

            ' apiVersion is set before authentication, so even an authentication failure response
            ' carries it.
            addListResponse.apiVersion = AssemblyInfo.GetVersionNumber()

            ' On a failed token check, the Else branch returns at once with AuthenticationFailed,
            ' and no transaction log is written.
            If ValidateUserToken(userToken, userId) = True Then

                Dim serviceEntryBLLObj As New ServiceEntryBLL
                Dim serviceEntryListDetailsList As New List(Of ServiceEntryListDetails)
                Dim ipConsultBLLObj As New IPConsultBLL
                Dim ipNursingNotesBLLObj As New IPNursingNotesBLL
                Dim serviceEntry As ServiceEntryDto
                Dim serviceEntryList As New List(Of ServiceEntryDto)
                Dim pkgCount As Double = 0
                Dim returnValue As String = ""
                Dim dtEqPkgLimit As New DataTable
                Dim emrAppBLLObj As New EMRAppBLL
                Dim dtBedInfo As New DataTable
                Dim inPatientBLLObj As New InPatientBLL
                Dim nsPatientSearchBllobj As New NSPatientSearchBLL
                Dim inPatientVisitBLLObj As New InPatientVisitBLL
                Dim CreditLimitIPno As String = ""
                Dim creditDiscount As String = ""
                ' Each validation failure sets errorinfo before throwing. The Catch block keeps
                ' that specific message instead of replacing it with the generic one.
                If String.IsNullOrEmpty(serviceEntryAddListRequest.ipNo) Then
                    addListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP No.")
                    Throw New Exception(addListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(serviceEntryAddListRequest.entryType) Then
                    addListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Type.")
                    Throw New Exception(addListResponse.errorinfo.message)
                End If
                ' Only "Equipment" or "Multiple" pass this check. Every later branch treats
                ' anything that is not "Equipment" as "Multiple".
                If Not serviceEntryAddListRequest.entryType = "Equipment" And Not serviceEntryAddListRequest.entryType = "Multiple" Then
                    addListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Type")
                    Throw New Exception(addListResponse.errorinfo.message)
                End If

                ' If the request has no item list, the For Each below throws
                ' NullReferenceException, which ends in the generic internal server error.
                serviceEntryListDetailsList = serviceEntryAddListRequest.serviceEntryListDetails
                Dim mobappTranlog As MobappTransactionLog
                Dim headerData As String
                Dim MH_Code As String = ""
                Dim bedCode As String = ""
                Dim IPC_CURRCCODE As String = ""
                Dim SC_CODE As String = ""
                Dim INS_SLNO As String = ""
                ' The IP number has its apostrophes doubled before every lookup and before it is
                ' stored on each DTO. Only the first returned row is used. With no rows, every
                ' code stays an empty string.
                dtBedInfo = emrAppBLLObj.GetPatientBedInfoById(serviceEntryAddListRequest.ipNo.Replace("'", "''"))
                If dtBedInfo.Rows.Count > 0 Then
                    ' The value taken is each column's ToString text, and a DBNull column already
                    ' converts to an empty string.
                    MH_Code = IIf(IsDBNull(dtBedInfo.Rows(0)("MHCODE").ToString()), "", dtBedInfo.Rows(0)("MHCODE").ToString())
                    bedCode = IIf(IsDBNull(dtBedInfo.Rows(0)("BedCode").ToString()), "", dtBedInfo.Rows(0)("BedCode").ToString())
                    IPC_CURRCCODE = IIf(IsDBNull(dtBedInfo.Rows(0)("IPC_CURRCCODE").ToString()), "", dtBedInfo.Rows(0)("IPC_CURRCCODE").ToString())
                    SC_CODE = IIf(IsDBNull(dtBedInfo.Rows(0)("SC_CODE").ToString()), "", dtBedInfo.Rows(0)("SC_CODE").ToString())
                    INS_SLNO = IIf(IsDBNull(dtBedInfo.Rows(0)("INS_SLNO").ToString()), "", dtBedInfo.Rows(0)("INS_SLNO").ToString())

                End If
                ' The credit-limit patient number, read from the first patient row, decides below
                ' whether inserts are linked to a credit account.
                Dim dtPatientInfo As DataTable = inPatientBLLObj.GetInPatientInfo(serviceEntryAddListRequest.ipNo.Replace("'", "''"))
                If dtPatientInfo.Rows.Count > 0 Then
                    CreditLimitIPno = IIf(IsDBNull(dtPatientInfo.Rows(0)("PTC_CRLIMITPTNO").ToString()), "", dtPatientInfo.Rows(0)("PTC_CRLIMITPTNO").ToString())
                End If

                ' The discount balance is fetched even when CreditLimitIPno is empty. Its result
                ' is only compared against "0" at insert time.
                creditDiscount = nsPatientSearchBllobj.GetAvailableDIscountBalance(CreditLimitIPno)
                If serviceEntryAddListRequest.entryType = "Equipment" Then
                    For Each entryDetails In serviceEntryListDetailsList
                        serviceEntry = New ServiceEntryDto
                        serviceEntry.ScCode = SC_CODE
                        serviceEntry.ServiceSlno = entryDetails.serviceSlNo
                        serviceEntry.ProcedureCode = entryDetails.procedureCode
                        ' fromDate and toDate are parsed as day/month/year followed by 24-hour
                        ' time without seconds.
                        genFunc.ConvertToDate(entryDetails.fromDate, serviceEntry.ProcedureUsedFromDate, "dd/MM/yyyy H:mm")
                        genFunc.ConvertToDate(entryDetails.toDate, serviceEntry.ProcedureUsedToDate, "dd/MM/yyyy H:mm")
                        serviceEntry.ProcedureHour = entryDetails.hour
                        serviceEntry.ProcedureMinimumHour = entryDetails.minimumHour
                        serviceEntry.DoctorCode = entryDetails.doctorCode
                        serviceEntry.EquipCode = entryDetails.equipmentCode
                        ' Val reads the leading numeric part of the text and yields 0 when there
                        ' is none, so a non-numeric quantity becomes 0 rather than an error.
                        serviceEntry.ServiceQty = Val(entryDetails.quantity)
                        serviceEntry.ServiceRate = Convert.ToDouble(IIf(entryDetails.rate = "", 0.0, entryDetails.rate))
                        serviceEntry.ServiceDiscPersnt = Convert.ToDouble(IIf(entryDetails.discountAmount = "", 0.0, entryDetails.discountAmount))
                        Dim ddate As String = ""
                        Dim DateAndTime As DateTime = DateTime.Now
                        ' The current time is formatted and then parsed back with the same
                        ' invariant-culture pattern. This stores the service date to whole
                        ' seconds, with an AM/PM designator that does not depend on server
                        ' culture.
                        ddate = DateAndTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
                        genFunc.ConvertToDate(ddate, serviceEntry.ServiceDate, "dd/MM/yyyy hh:mm:ss tt")
                        serviceEntry.US_Code = userId
                        serviceEntry.BD_Code = bedCode
                        serviceEntry.RC_Code = IPC_CURRCCODE
                        serviceEntry.IP_No = serviceEntryAddListRequest.ipNo.Replace("'", "''")
                        ' The outlet code is looked up again for every item, even though the IP
                        ' number never changes within one request.
                        serviceEntry.OU_Code = ipNursingNotesBLLObj.GetOutLetCode(serviceEntryAddListRequest.ipNo.Replace("'", "''"))
                        serviceEntry.ServiceNo = entryDetails.serviceNo
                        ' "Y" marks the row as an equipment entry. The Multiple branch stores "N"
                        ' in the same field.
                        serviceEntry.Service_Equip = "Y"
                        serviceEntry.RECADDED = "NS_SERVICEENTRY"
                        serviceEntry.RPC_Scheme = entryDetails.patientInsured
                        If entryDetails.patientInsured = "Y" Then
                            serviceEntry.IsInsured = True
                        End If
                        serviceEntry.ServiceCancel = entryDetails.serviceStatus
                        serviceEntry.MultiHospitalCode = MH_Code
                        ' In Visual Basic, a Nothing string compares equal to "", so a missing
                        ' package is also treated as not part of a package.
                        If entryDetails.package = "" Then
                            serviceEntry.svc_package = "N"
                            serviceEntry.svc_pkcode = ""
                            serviceEntry.packageRate = ""
                        Else
                            serviceEntry.svc_package = "Y"
                            serviceEntry.svc_pkcode = entryDetails.package
                            serviceEntry.packageRate = entryDetails.packageRate
                        End If
                        ' Items the client already flagged as validated ("Y") are skipped. Any
                        ' other value, including none, is inserted.
                        If Not entryDetails.itemValidated = "Y" Then
                            serviceEntryList.Add(serviceEntry)
                        End If
                    Next
                    ' An empty batch skips the insert and leaves returnValue as "". That yields
                    ' the failure response even when every item was simply already validated.
                    If serviceEntryList.Count > 0 Then
                        ' The credit-limit number is passed only when one exists and the available
                        ' discount balance is not exactly "0". Otherwise an empty string is
                        ' passed.
                        If CreditLimitIPno <> "" AndAlso creditDiscount <> "0" Then
                            returnValue = serviceEntryBLLObj.InsertEquipServiceEntry(serviceEntryList, CreditLimitIPno)
                        Else
                            returnValue = serviceEntryBLLObj.InsertEquipServiceEntry(serviceEntryList, "")
                        End If

                    End If

                Else
                    Dim hospitalBLLObj As New HospitalBLL()

                    Dim dtTAxSetting As New DataTable
                    Dim IP_CoPayPercnt As String = ""
                    Dim taxOnMRP As String = ""
                    Dim taxOnNet As String = ""

                    ' Tax settings are per hospital, keyed by the MH code from the bed lookup. The
                    ' MHC_GST column drives the tax-split block below, and MHC_TAXONNET is copied
                    ' to every entry's taxon_net.
                    dtTAxSetting = hospitalBLLObj.GetTaxSettings(MH_Code)
                    If dtTAxSetting.Rows.Count > 0 Then
                        taxOnNet = IIf(IsDBNull(dtTAxSetting.Rows(0)("MHC_GST")), "", dtTAxSetting.Rows(0)("MHC_GST"))
                        taxOnMRP = IIf(IsDBNull(dtTAxSetting.Rows(0)("MHC_TAXONNET")), "", dtTAxSetting.Rows(0)("MHC_TAXONNET"))
                        IP_CoPayPercnt = IIf(IsDBNull(dtTAxSetting.Rows(0)("MHC_GSTIN")), "", dtTAxSetting.Rows(0)("MHC_GSTIN"))
                    End If

                    For Each entryDetails In serviceEntryListDetailsList
                        ' This value is passed to FormatNumber as the number of decimal places, so
                        ' the split amounts get 2 decimals.
                        Dim taxsplit1Amount As Decimal = 2
                        Dim taxsplit2Amount As Double = 0.0
                        Dim svcQty As Double = 0.0
                        Dim copayTaxPercent As Double = 0.0
                        Dim copayTaxAmount As Double = 0.0
                        Dim customerpaycopay As Double = 0.0
                        Dim CustomerPayTaxAmount As Double = 0.0
                        Dim svcTaxAmount As Double = 0.0
                        Dim svcTaxPer As Double = 0.0
                        Dim custTaxAmount As Double = 0.0
                        Dim roundVal As Double = 0.0

                        serviceEntry = New ServiceEntryDto
                        serviceEntry.ServiceSlno = entryDetails.serviceSlNo
                        serviceEntry.ProcedureCode = entryDetails.procedureCode
                        serviceEntry.DoctorCode = entryDetails.doctorCode
                        ' Unlike the equipment branch, unit, rate and discount have no
                        ' empty-string fallback. An empty or non-numeric value throws and fails
                        ' the whole request.
                        serviceEntry.ServiceQty = Convert.ToDouble(entryDetails.unit)
                        serviceEntry.ServiceRate = Convert.ToDouble(entryDetails.rate)
                        serviceEntry.ServiceDiscPersnt = Convert.ToDouble(entryDetails.discountAmount)
                        ' Concession, co-pay percentage and co-pay amount default to 0 when sent
                        ' empty.
                        serviceEntry.ServiceConcession = Convert.ToDouble(IIf(entryDetails.concession = "", "0", entryDetails.concession))
                        serviceEntry.IP_CoPayPercnt = Convert.ToDouble(IIf(entryDetails.copayPercentage = "", "0", entryDetails.copayPercentage))
                        serviceEntry.IP_coPayamt = Convert.ToDouble(IIf(entryDetails.copayAmount = "", "0", entryDetails.copayAmount))
                        serviceEntry.DA_Code = entryDetails.discountAuthorityCode
                        serviceEntry.DC_Code = entryDetails.discountCategoryCode
                        serviceEntry.ServiceCancel = entryDetails.serviceStatus

                        'conversion of date
                        Dim svcDate As String = ""
                        Dim currentDate As DateTime = DateTime.Now
                        svcDate = currentDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)

                        genFunc.ConvertToDate(svcDate, serviceEntry.ServiceDate, "dd/MM/yyyy hh:mm:ss tt")
                        serviceEntry.US_Code = userId
                        serviceEntry.BD_Code = bedCode
                        serviceEntry.RC_Code = IPC_CURRCCODE
                        serviceEntry.IP_No = serviceEntryAddListRequest.ipNo.Replace("'", "''")
                        serviceEntry.INS_Slno = INS_SLNO
                        serviceEntry.OU_Code = ipNursingNotesBLLObj.GetOutLetCode(serviceEntryAddListRequest.ipNo.Replace("'", "''"))
                        serviceEntry.ServiceNo = entryDetails.serviceNo
                        serviceEntry.Service_Equip = "N"
                        serviceEntry.RECADDED = "NS_SERVICEENTRY"
                        serviceEntry.RPC_Scheme = entryDetails.patientInsured
                        If entryDetails.patientInsured = "Y" Then
                            serviceEntry.IsInsured = True
                        End If
                        serviceEntry.MultiHospitalCode = MH_Code
                        ' A previous discount is carried only for status "A" rows that already
                        ' have a real serial number, that is, not "NIL".
                        If serviceEntry.ServiceCancel = "A" And Not serviceEntry.ServiceSlno = "NIL" Then
                            serviceEntry.PreviousDiscAmount = Convert.ToDouble(Val(entryDetails.previousDiscountAmount))
                        End If
                        serviceEntry.svn_taxcode = entryDetails.taxCode
                        serviceEntry.svc_taxPer = Val(entryDetails.taxPercentage)
                        serviceEntry.svc_tot_tax = Val(entryDetails.taxAmount)
                        serviceEntry.tot_taxch = entryDetails.patientPayTax
                        serviceEntry.tot_taxcr = entryDetails.customerPayTax
                        ' The tax-split fields are filled only when the hospital's GST setting is
                        ' "Y". Otherwise they are left at their DTO defaults.
                        If taxOnNet = "Y" Then
                            Dim strAmount As Integer
                            Dim strSubAmount As String
                            Dim strLen As Integer
                            ' The position of "." in the tax total's text gives the fraction
                            ' digits. This relies on the number converting to text with "." as the
                            ' decimal separator.
                            strAmount = InStr(serviceEntry.svc_tot_tax, ".")
                            strLen = serviceEntry.svc_tot_tax.ToString().Length - serviceEntry.svc_tot_tax.ToString().IndexOf(".") - 1
                            If strAmount > 0 Then
                                strSubAmount = Mid(serviceEntry.svc_tot_tax, strAmount + 1)
                                ' An odd fraction of two or three digits is nudged up by one in
                                ' its last place. For example, 12.35 becomes 12.36, which halves
                                ' evenly into 6.18 and 6.18. A single-digit fraction such as 12.5,
                                ' or an even one such as 12.34, is kept as it is.
                                If Len(strSubAmount) > 1 And Val(strSubAmount) Mod 2 <> 0 Then
                                    If strLen = 2 Then
                                        roundVal = Convert.ToDouble(serviceEntry.svc_tot_tax + 0.01)
                                    ElseIf strLen = 3 Then
                                        roundVal = Convert.ToDouble(serviceEntry.svc_tot_tax + 0.001)
                                    End If
                                Else
                                    roundVal = Convert.ToDouble(serviceEntry.svc_tot_tax)
                                End If
                                serviceEntry.svc_tot_tax = roundVal
                            Else
                                roundVal = Val(serviceEntry.svc_tot_tax)
                            End If
                            ' taxSplit is the percentage of the tax that goes to the first split.
                            ' The CGST and SGST amounts themselves are taken as sent by the
                            ' client.
                            svcTaxPer = Val(entryDetails.taxSplit)
                            svcTaxAmount = Val(entryDetails.taxCgst)
                            taxsplit2Amount = Val(entryDetails.taxSgst)
                            svcQty = Val(serviceEntry.tot_taxch)
                            customerpaycopay = Val(serviceEntry.tot_taxcr)
                            copayTaxPercent = svcQty * svcTaxPer / 100
                            copayTaxAmount = svcQty - copayTaxPercent
                            CustomerPayTaxAmount = customerpaycopay * svcTaxPer / 100
                            custTaxAmount = customerpaycopay - CustomerPayTaxAmount
                            ' Both split amounts are stored as text with 2 decimals, for example 9
                            ' becomes "9.00".
                            serviceEntry.SVN_TAXSPLIT1 = FormatNumber(svcTaxAmount, CInt(taxsplit1Amount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                            serviceEntry.SVN_TAXSPLIT2 = FormatNumber(taxsplit2Amount, CInt(taxsplit1Amount), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
                            ' The split rate is the split's share of the total tax rate. For
                            ' example, taxSplit 50 of taxPercentage 18 gives 9.
                            serviceEntry.SVN_TAXSPLITPER = svcTaxPer * serviceEntry.svc_taxPer / 100
                            ' Patient-paid tax is divided the same way as in FillTaxGstRate, as
                            ' the split share plus the remainder. For example, patientPayTax 36
                            ' with a split of 50 gives 18 and 18.
                            serviceEntry.SVN_TAXSPLIT1CH = copayTaxPercent
                            serviceEntry.SVN_TAXSPLIT2CH = copayTaxAmount
                            ' Customer-paid tax is split the same way, so a customerPayTax of 0
                            ' gives 0 for both shares.
                            serviceEntry.SVN_TAXSPLIT1CR = CustomerPayTaxAmount
                            serviceEntry.SVN_TAXSPLIT2CR = custTaxAmount
                        End If
                        ' taxon_net is set on every multiple-service entry, whether or not the GST
                        ' split ran.
                        serviceEntry.taxon_net = taxOnMRP
                        If entryDetails.package = "" Then
                            serviceEntry.svc_package = "N"
                            serviceEntry.svc_pkcode = ""
                            serviceEntry.packageRate = ""
                        Else
                            serviceEntry.svc_package = "Y"
                            serviceEntry.svc_pkcode = entryDetails.package
                            serviceEntry.packageRate = entryDetails.packageRate
                        End If
                        If Not entryDetails.itemValidated = "Y" Then
                            serviceEntryList.Add(serviceEntry)
                        End If
                    Next
                    If serviceEntryList.Count > 0 Then
                        ' The same credit-limit rule as in the equipment branch applies, but the
                        ' batch goes to the multiple-service insert.
                        If CreditLimitIPno <> "" AndAlso creditDiscount <> "0" Then
                            returnValue = serviceEntryBLLObj.InsertMultiServiceEntry(serviceEntryList, CreditLimitIPno)
                        Else
                            returnValue = serviceEntryBLLObj.InsertMultiServiceEntry(serviceEntryList, "")
                        End If

                    End If
                End If
                ' Only the exact string "True" from the insert counts as success. Both outcomes
                ' echo the original request back as data.
                If returnValue = "True" Then
                    addListResponse.data = serviceEntryAddListRequest
                    addListResponse.success = True
                    addListResponse.errorinfo = Nothing
                Else
                    addListResponse.data = serviceEntryAddListRequest
                    addListResponse.success = False
                    ' A failed insert is reported as an internal server error, yet it still falls
                    ' through to the transaction log below.
                    addListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If
                mobappTranlog = New MobappTransactionLog()
                mobappTranlog.APINAME = "AddServiceEntry"
                mobappTranlog.DO_CODE = ""
                mobappTranlog.MH_CODE = MH_Code
                mobappTranlog.DESCRIPTION = "/v1/inpatient/add_service_entry"
                ' All request headers except userToken, matched without regard to case, are
                ' serialized as a JSON object of name and value for the log.
                headerData = JsonConvert.SerializeObject(request1.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request1.Headers(k)))
                mobappTranlog.headerData = headerData
                ' The log is written here only. Requests rejected by validation or authentication
                ' never reach this call.
                MobileapptransactioLog(mobappTranlog)
                Return addListResponse
            Else
                addListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return addListResponse
            End If

        Catch ex As Exception
            ' Errors set by the input checks keep their message. Any other exception gets a
            ' generic internal server error.
            If IsNothing(addListResponse.errorinfo) OrElse IsNothing(addListResponse.errorinfo.message) Then
                addListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If
            addListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            addListResponse.success = False
            ' data is cleared on exceptions, unlike the normal failure path, which echoes the
            ' request.
            addListResponse.data = Nothing
            ' The log entry records the declaring type and method name, the exception message and
            ' the raw request URL.
            genFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        ' Only the exception path reaches this return, because both branches above return
        ' directly.
        Return addListResponse
    End Function
End Class
End Namespace

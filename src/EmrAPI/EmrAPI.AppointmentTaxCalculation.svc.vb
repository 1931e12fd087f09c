Imports System.IO
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain.Messaging
Imports Newtonsoft.Json

Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI

    ''' <summary>
    ''' Reads the userToken and userId headers and checks them with ValidateUserToken. It then
    ''' requires a hospital and a doctor code and picks the day from asOnDate. It counts that day's
    ''' visits by status and the day's appointments by confirm and cancel flags, and numbers the
    ''' non-cancelled appointments 1..n. It returns either the requested page or all search matches
    ''' as AppointmentList items, then writes a transaction log entry.
    ''' </summary>
    Public Function GetOPAppointmentList(opAppointmentListRequest As OPAppointmentListRequest) As OPAppointmentListResponse Implements IEmrAPI.GetOPAppointmentList
        Dim opAppointmentListResponse = New OPAppointmentListResponse()
        Dim mobAppSettingsBLL = New MobAppSettingsBLL()
        Dim GenFun As New GenFunction

        Dim isInActive As Boolean = Nothing
        ' Starts empty, so a day with no appointments, or a page past the end, returns an empty
        ' list with success set.
        Dim dtOutpatientList As New DataTable
        Try

            Dim headerMsg As HttpRequestMessageProperty
            ' The HTTP headers are read from the WCF request message properties, not from the
            ' request body.
            headerMsg = OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name)

            Dim TokenKey As String = headerMsg.Headers("userToken")
            Dim Userid As String = headerMsg.Headers("userId")
            Dim UserType As String = headerMsg.Headers("userType")

            ' Missing headers become empty strings, so ValidateUserToken never receives Nothing.
            If IsNothing(TokenKey) Then
                TokenKey = ""
            End If
            If IsNothing(Userid) Then
                Userid = ""
            End If
            ' apiVersion and an empty data wrapper are set before validation, so the
            ' authentication-failure reply still carries them.
            opAppointmentListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            opAppointmentListResponse.data = New AppointmentListWrap
            If ValidateUserToken(TokenKey, Userid) Then

                If String.IsNullOrEmpty(opAppointmentListRequest.hospitalCode) Then
                    ' errorinfo is set before the throw. The catch sees it is not Nothing, so it
                    ' keeps this specific message rather than the generic one.
                    opAppointmentListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                    Throw New Exception(opAppointmentListResponse.errorinfo.message)
                Else
                    If Not String.IsNullOrEmpty(opAppointmentListRequest.hospitalCode) Then
                        ' The hospital code goes into the session. DataAccess.GetConnectionString
                        ' reads the session's HoCode from there to choose the per-hospital
                        ' connection string for the later queries.
                        HttpContext.Current.Session("hoCode") = opAppointmentListRequest.hospitalCode
                    End If
                End If
                If String.IsNullOrEmpty(opAppointmentListRequest.doCode) Then
                    opAppointmentListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                    Throw New Exception(opAppointmentListResponse.errorinfo.message)
                End If

                Dim CurDate As DateTime

                Dim EMRAppblL = New EMRAppBLL
                Dim dtOutpatientListToday As New DataTable

                Dim dtTotalAppointments As New DataTable
                Dim dt11 As New DataTable
                Dim dt10 As New DataTable
                Dim bllOutPatient As New OutPatientBLL
                Dim Rcount As Integer = 0
                Dim VisitStatus As String = "N"


                ' Page index and size are kept as text, and the arithmetic further down converts
                ' them back to numbers.
                Dim PageIndex As String = opAppointmentListRequest.pageIndex
                Dim PageSize As String = opAppointmentListRequest.listCount
                Dim appointmentBLL As New AppointmentBLL
                Dim dtApp As New DataTable

                Dim dtTotalAppo As New DataTable

                ' An empty asOnDate means today. A value that does not parse as day/month/year
                ' also falls back to today rather than failing.
                If opAppointmentListRequest.asOnDate = "" Then
                    CurDate = Date.Today
                Else
                    If Not GenFun.ConvertToDate(opAppointmentListRequest.asOnDate, CurDate, "dd/MM/yyyy") Then
                        CurDate = Date.Today
                    End If
                End If
                ' The same date is passed as both from and to, so only visits on that one day are
                ' read.
                dtOutpatientListToday = bllOutPatient.GetOutPatientList(opAppointmentListRequest.doCode, CurDate, CurDate, "", "", "", "")

                If dtOutpatientListToday.Rows.Count > 0 Then
                    ' Statuses C and O count as consulted; V, A, P, B, S, R and Q count as
                    ' waiting. Any other status is counted only in the total. With no rows, the
                    ' three counts keep their defaults.
                    opAppointmentListResponse.data.consultedPatients = dtOutpatientListToday.Select(" VSC_STATUS in ('C','O') ", "").Count
                    opAppointmentListResponse.data.waitingOutPatients = dtOutpatientListToday.Select(" VSC_STATUS in ('V','A','P','B','S','R','Q') ", "").Count
                    opAppointmentListResponse.data.totalOutPatients = dtOutpatientListToday.Rows.Count
                End If

                dtTotalAppo = appointmentBLL.GetAppointmentDetails(opAppointmentListRequest.hospitalCode, opAppointmentListRequest.doCode, CurDate, CurDate)
                If dtTotalAppo.Rows.Count > 0 Then
                    ' Today's count includes only non-cancelled rows, and confirmed needs both Y
                    ' confirm and N cancel. A row whose cancel flag is NULL matches neither 'N'
                    ' nor 'Y', so it is counted nowhere.
                    opAppointmentListResponse.data.todayAppointments = dtTotalAppo.Select("[ApBk_AppCancel]='N'").Count()
                    opAppointmentListResponse.data.confirmedAppointments = dtTotalAppo.Select("[ApBk_AppConfirm]='Y' and [ApBk_AppCancel]='N'").Count()
                    opAppointmentListResponse.data.cancelledAppointments = dtTotalAppo.Select("[ApBk_AppCancel]='Y'").Count()
                    ' CopyToDataTable throws on an empty selection, hence the count check. With no
                    ' open appointments, dtApp stays empty and the list comes back empty.
                    If dtTotalAppo.Select("[ApBk_AppCancel]='N'").Count() > 0 Then
                        dtApp = dtTotalAppo.Select("[ApBk_AppCancel]='N'", "").CopyToDataTable()
                    End If
                End If

                If (dtApp.Rows.Count > 0) Then
                    ' Slno is each row's 1-based position in the order GetAppointmentDetails
                    ' returned it. The column is added without a type, which makes it text, so it
                    ' is read back with Convert.ToInt32.
                    dtApp.Columns.Add(("Slno"))
                    For Each dr As DataRow In dtApp.Rows
                        Rcount = Rcount + 1
                        dr("Slno") = Rcount
                    Next

                    ' With listCount 10 and pageIndex 2, rows with Slno 11 to 20 are kept. The
                    ' count check again avoids CopyToDataTable on an empty result.
                    If (From dtrow In dtApp.AsEnumerable() Where Convert.ToInt32(dtrow.Item("Slno")) > (PageSize * (PageIndex - 1)) And Convert.ToInt32(dtrow.Item("Slno")) <= (PageSize * PageIndex)).Count() > 0 Then
                        dtOutpatientList = (From dtrow In dtApp.AsEnumerable() Where Convert.ToInt32(dtrow.Item("Slno")) > (PageSize * (PageIndex - 1)) And Convert.ToInt32(dtrow.Item("Slno")) <= (PageSize * PageIndex)).CopyToDataTable
                    End If
                    ' A search term replaces the page entirely. Every open appointment is matched,
                    ' not just the current page, and the results are not paged.
                    If Not String.IsNullOrEmpty(opAppointmentListRequest.searchTerm) Then

                        ' Clone copies only the columns, so dt124 starts with the same schema and
                        ' no rows.
                        Dim dt124 As DataTable = dtApp.Clone()

                        ' Matching is case-insensitive through ToLower. Rows whose patient number
                        ' contains the term are added first.
                        For Each row As DataRow In (From row124 As DataRow In dtApp.Rows
                                                    Where CStr(row124("APBK_PTNO")).ToLower.Contains(opAppointmentListRequest.searchTerm.ToLower))

                            dt124.ImportRow(row)
                        Next

                        ' Rows whose name contains the term are added after that, but only if
                        ' their number did not already match, so no row is imported twice.
                        For Each row As DataRow In (From row124 As DataRow In dtApp.Rows
                                                    Where Not CStr(row124("APBK_PTNO")).ToLower.Contains(opAppointmentListRequest.searchTerm.ToLower) AndAlso CStr(row124("APBK_PTNAME")).ToLower.Contains(opAppointmentListRequest.searchTerm.ToLower))

                            dt124.ImportRow(row)
                        Next
                        dtOutpatientList = dt124
                    End If

                End If


                If IsNothing(dtOutpatientList) Then
                    opAppointmentListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return opAppointmentListResponse
                Else
                    opAppointmentListResponse.data.appointmentList = New List(Of AppointmentList)
                    If (dtOutpatientList.Rows.Count > 0) Then
                        For Each dr As DataRow In dtOutpatientList.Rows
                            ' Appending "" turns DBNull into an empty string. Age comes from
                            ' GetAge using Val of the year, month and day columns. The type is
                            ' "Revisit" when the row has a patient number and "New" when it is
                            ' empty or NULL.
                            opAppointmentListResponse.data.appointmentList.Add(New AppointmentList With {.patientId = dr("APBK_PTNO") & "",
                                                  .patientName = dr("APBK_PTNAME") & "",
                                                  .age = GetAge(Val(dr("YEARAGE")), Val(dr("MONTHAGE")), Val(dr("DAYAGE"))),
                                                  .gender = dr("SEX") & "",
                                                  .nationality = dr("NATIONALITY") & "",
                                                  .session = dr("CSC_DESC") & "",
                                                  .status = dr("VSC_STATUS") & "",
                                                  .cancelled = dr("ApBk_AppCancel") & "",
                                                  .token = dr("APBK_APPTOKEN") & "",
                                                  .type = IIf(IIf(IsDBNull(dr("ApBK_PtNo")), "", dr("ApBK_PtNo")) <> "", "Revisit", "New"),
                                                  .info = "",
                                                  .mobile = dr("APBK_PTMOBILE") & ""})

                        Next
                    End If


                    ' success is set only after the whole list has been built.
                    opAppointmentListResponse.success = True
                    opAppointmentListResponse.errorinfo = Nothing

                    Dim _MobappTransactionLog As New MobappTransactionLog()
                    _MobappTransactionLog.APINAME = "GetOPAppointmentList"
                    _MobappTransactionLog.DO_CODE = opAppointmentListRequest.doCode
                    _MobappTransactionLog.MH_CODE = opAppointmentListRequest.hospitalCode
                    _MobappTransactionLog.DESCRIPTION = "/v1/home/appointment_list"
                    ' Every request header except userToken (compared ignoring case) is serialized
                    ' as a JSON name-to-value map for the log.
                    Dim headersJson = JsonConvert.SerializeObject(headerMsg.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).
              ToDictionary(Function(k) k, Function(k) headerMsg.Headers(k)))
                    _MobappTransactionLog.headerData = headersJson
                    ' The log is written after the reply is complete. If logging throws, the catch
                    ' turns this reply into an internal-server-error reply with data Nothing.
                    MobileapptransactioLog(_MobappTransactionLog)

                    Return opAppointmentListResponse
                End If

            Else
                ' This path returns without throwing. Nothing reaches the log file, and data keeps
                ' the empty wrapper created earlier.
                opAppointmentListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return opAppointmentListResponse
            End If
        Catch ex As Exception

            ' An error already set by an input check is kept; only an unexpected exception gets
            ' the generic message.
            If (IsNothing(opAppointmentListResponse.errorinfo)) Then
                opAppointmentListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
            End If
            opAppointmentListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            opAppointmentListResponse.success = False
            opAppointmentListResponse.data = Nothing
            ' The log file entry records the method name, the exception message and the raw
            ' request URL.
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return opAppointmentListResponse
    End Function


    ''' <summary>
    ''' Checks the header token and requires a hospital, an IP number and schemeOrInsured. entryType
    ''' may be empty, but otherwise must be DailyVisit or Service. Amount, discount, copay and tax
    ''' percentages are taken from the request only where the user's menu privileges allow it. The
    ''' copay basis comes from the IP's insurance data. The method then works out discount, copay,
    ''' net, tax, the CGST/SGST split and the cash and credit share of tax, rounded to the
    ''' hospital's decimal places.
    ''' </summary>
    Public Function GetTaxCalculationDetails(taxCalculationRequest As TaxCalculationRequest) As TaxCalculationListResponse Implements IEmrAPI.GetTaxCalculationDetails
        Dim taxCalculationListResponse = New TaxCalculationListResponse()
        Dim mobAppSettingsBLL = New MobAppSettingsBLL()
        Dim GenFun As New GenFunction

        Dim isInActive As Boolean = Nothing
        Dim dtCoPayErrorList As New DataTable
        Dim dtUserPrivilages As New DataTable
        Dim menuBLL As New MenuBLL
        Try

            Dim headerMsg As HttpRequestMessageProperty
            headerMsg = OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name)

            Dim TokenKey As String = headerMsg.Headers("userToken")
            Dim Userid As String = headerMsg.Headers("userId")
            Dim UserType As String = headerMsg.Headers("userType")

            If IsNothing(TokenKey) Then
                TokenKey = ""
            End If
            If IsNothing(Userid) Then
                Userid = ""
            End If
            ' A missing userType header defaults to "D".
            If IsNothing(UserType) Then
                UserType = "D"
            End If
            taxCalculationListResponse.apiVersion = AssemblyInfo.GetVersionNumber()

            taxCalculationListResponse.data = New TaxDetails

            If ValidateUserToken(TokenKey, Userid) Then
                Dim EMRAppblL = New EMRAppBLL
                Dim dtIpVisitNo As New DataTable
                Dim strVtnno As String = ""
                Dim InPatientVisitBLL As New InPatientVisitBLL
                If String.IsNullOrEmpty(taxCalculationRequest.hospitalCode) Then
                    taxCalculationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                    Throw New Exception(taxCalculationListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(taxCalculationRequest.ipNo) Then
                    taxCalculationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                    Throw New Exception(taxCalculationListResponse.errorinfo.message)
                End If

                If String.IsNullOrEmpty(taxCalculationRequest.schemeOrInsured) Then
                    taxCalculationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Scheme Or Insured")
                    Throw New Exception(taxCalculationListResponse.errorinfo.message)
                End If

                ' An empty entryType passes this check and is handled by the Service branch below.
                If Not String.IsNullOrEmpty(taxCalculationRequest.entryType) Then

                    If Not (taxCalculationRequest.entryType = "DailyVisit" Or
                    taxCalculationRequest.entryType = "Service") Then
                        taxCalculationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Entry Type")
                        Throw New Exception(taxCalculationListResponse.errorinfo.message)
                    End If
                End If


                ' The rows returned are the user's menu privileges for this hospital. Their
                ' CMENU_UNIQUEID values decide which request figures are accepted.
                dtUserPrivilages = menuBLL.GetUserMenuData(taxCalculationRequest.hospitalCode, Userid, "", "NS", "S", "")
                Dim _ipissueToPatientsBLL As New IPIssuetoPatientsBLL
                Dim insureName As String = ""
                Dim coPayBaseOn As String = ""
                Dim dtInsureData As DataTable = _ipissueToPatientsBLL.GetIsuranceDataDetails(taxCalculationRequest.ipNo, "")
                If Not dtInsureData Is Nothing Then

                    ' The copay basis is read only when the insurance row has an insurance serial
                    ' or a scheme code. Otherwise it stays "" and the default branch below is
                    ' used.
                    If dtInsureData.Rows(0)("INS_SLNO").ToString <> "" Or dtInsureData.Rows(0)("SC_CODE").ToString <> "" Then


                        coPayBaseOn = dtInsureData.Rows(0)("IP_COPERBASEDON").ToString
                    End If
                End If

                Dim hospitalBLL As New HospitalBLL
                Dim dtTaxSettings As New DataTable
                Dim gst As String = ""
                Dim taxNet As String = ""
                Dim strTaxPercentage As String = ""
                Dim taxPercentage As Double = 0.0
                Dim taxCgst As Double = 0.0
                Dim taxSgst As Double = 0.0
                Dim taxSplitPercentage As Double = 0.0
                Dim discountAmount As Double = 0.0
                Dim totalTax As Double = 0.0
                Dim amount As Double = 0.0
                Dim copayAmount As Double = 0.0
                Dim copayPercentage As Double = 0.0
                Dim discountPercentage As Double = 0.0
                Dim netAmound As Double = 0.0
                Dim taxCredit As Double = 0.0
                Dim taxCash As Double = 0.0
                Dim noDecimalPoint As Int32

                Dim dtphacsetting As DataTable = (New PharmacyStoreBLL()).GetInventorySettingsForHospital()
                ' HON_DECIMAL is the number of decimal places used for all the tax rounding below.
                Dim decimalPoint As Integer = dtphacsetting.Rows(0)("HON_DECIMAL")

                noDecimalPoint = decimalPoint
                If Not String.IsNullOrEmpty(taxCalculationRequest.netAmount) Then
                    netAmound = Convert.ToDouble(taxCalculationRequest.netAmount)
                End If
                ' Any figure whose privilege row is missing stays 0 whatever the request sends.
                ' For example, a user without DAILYVISITDISC always gets a 0 discount. With no
                ' privilege rows at all, every result is 0.
                If dtUserPrivilages.Rows.Count > 0 Then
                    If (taxCalculationRequest.entryType = "DailyVisit") Then
                        For Each dr As DataRow In dtUserPrivilages.Select()
                            If IsDBNull(dr("CMENU_UNIQUEID")) Then Continue For
                            If dr("CMENU_UNIQUEID") = "DAILYVISITRATE" Then
                                If Not String.IsNullOrEmpty(taxCalculationRequest.amount) Then
                                    amount = Convert.ToDouble(taxCalculationRequest.amount)
                                End If
                            ElseIf dr("CMENU_UNIQUEID") = "DAILYVISITDISC" Then
                                If Not String.IsNullOrEmpty(taxCalculationRequest.discountPercentage) Then
                                    discountPercentage = Convert.ToDouble(taxCalculationRequest.discountPercentage)
                                End If
                            ElseIf dr("CMENU_UNIQUEID") = "DAILYVISITCOPAY" Then
                                If Not String.IsNullOrEmpty(taxCalculationRequest.copayPercentage) Then
                                    copayPercentage = Convert.ToDouble(taxCalculationRequest.copayPercentage)
                                End If
                            ElseIf dr("CMENU_UNIQUEID") = "TAXCHANGE" Then
                                If Not String.IsNullOrEmpty(taxCalculationRequest.taxPercentage) Then
                                    taxPercentage = Convert.ToDouble(taxCalculationRequest.taxPercentage)
                                End If
                            End If
                        Next
                    Else
                        ' entryType Service or empty uses the SERVICE* privileges. TAXCHANGE is
                        ' honoured in both branches.
                        For Each dr As DataRow In dtUserPrivilages.Select()
                            If Not IsDBNull(dr("CMENU_UNIQUEID")) Then
                                If dr("CMENU_UNIQUEID") = "SERVICERATE" Then
                                    If Not String.IsNullOrEmpty(taxCalculationRequest.amount) Then
                                        amount = Convert.ToDouble(taxCalculationRequest.amount)
                                    End If
                                ElseIf dr("CMENU_UNIQUEID") = "SERVICEDISC" Then
                                    If Not String.IsNullOrEmpty(taxCalculationRequest.discountPercentage) Then
                                        discountPercentage = Convert.ToDouble(taxCalculationRequest.discountPercentage)
                                    End If
                                ElseIf dr("CMENU_UNIQUEID") = "SERVICECOPAY" Then
                                    If Not String.IsNullOrEmpty(taxCalculationRequest.copayPercentage) Then
                                        copayPercentage = Convert.ToDouble(taxCalculationRequest.copayPercentage)
                                    End If
                                End If
                                If dr("CMENU_UNIQUEID") = "TAXCHANGE" Then
                                    If Not String.IsNullOrEmpty(taxCalculationRequest.taxPercentage) Then
                                        taxPercentage = Convert.ToDouble(taxCalculationRequest.taxPercentage)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                dtTaxSettings = hospitalBLL.GetTaxSettings(taxCalculationRequest.hospitalCode)
                If Not IsNothing(dtTaxSettings) Then
                    If dtTaxSettings.Rows.Count > 0 Then
                        ' The GST flag and the tax-on-net flag read NULL as "N".
                        gst = IIf(IsDBNull(dtTaxSettings.Rows(0)("MHC_GST")), "N", dtTaxSettings.Rows(0)("MHC_GST"))
                        taxNet = IIf(IsDBNull(dtTaxSettings.Rows(0)("MHC_TAXONNET")), "N", dtTaxSettings.Rows(0)("MHC_TAXONNET"))
                    End If
                End If

                ' G: discount and copay are both taken from the gross amount. For 1000 with a 10%
                ' discount and 20% copay, discount is 100, net is 900 and copay is 200.
                If coPayBaseOn.Trim = "G" Then
                    If discountPercentage > 0.0 Then
                        discountAmount = amount * discountPercentage / 100.0
                    End If
                    netAmound = amount - discountAmount
                    If copayPercentage > 0.0 Then
                        copayAmount = amount * copayPercentage / 100
                    End If
                ElseIf coPayBaseOn.Trim = "D" Then
                    If copayPercentage > 0 Then
                        copayAmount = amount * copayPercentage / 100
                    End If


                    netAmound = amount - copayAmount

                    If discountPercentage > 0.0 Then
                        discountAmount = netAmound * discountPercentage / 100.0
                    End If
                Else
                    ' Any other basis takes the discount from gross and the copay from the
                    ' discounted net. For 1000 at 10% and 20%, discount is 100, net is 900 and
                    ' copay is 180.
                    If discountPercentage > 0.0 Then
                        discountAmount = amount * (discountPercentage / 100.0)
                    End If
                    netAmound = amount - discountAmount
                    If copayPercentage > 0 Then
                        copayAmount = netAmound * (copayPercentage / 100.0)
                    End If


                End If

                Dim taxCode As String = ""
                Dim taxRate As Double = Val(taxNet)
                taxCode = taxCalculationRequest.taxCode
                strTaxPercentage = taxCalculationRequest.taxPercentage
                ' Tax is computed only when a TAXCHANGE privilege let a percentage through. It is
                ' charged on net when MHC_TAXONNET is "Y", otherwise on gross; 18% of a net of 900
                ' gives 162.
                If taxPercentage > 0 Then
                    If taxNet = "Y" Then
                        totalTax = taxPercentage * netAmound / 100
                    Else
                        totalTax = taxPercentage * amount / 100
                    End If
                    ' Val gives 0 for empty or non-numeric text, so no split means CGST and SGST
                    ' both stay 0. With 50%, CGST is 81 after rounding. SGST is the remainder, so
                    ' the two always add up to the unrounded total.
                    If Val(taxCalculationRequest.taxSplitPercentage) > 0 Then
                        taxSplitPercentage = Convert.ToDouble(taxCalculationRequest.taxSplitPercentage)
                        taxCgst = Math.Round(totalTax * taxSplitPercentage / 100, Convert.ToInt32(noDecimalPoint))
                        taxSgst = totalTax - taxCgst

                    End If
                End If

                ' The cash share of tax is the copay percentage of the total, and credit is the
                ' rest. 162 at 20% gives 32.4 cash and 129.6 credit. Credit is taken from the
                ' unrounded total, and Math.Round rounds half to even by default.
                taxCash = totalTax * copayPercentage / 100
                taxCash = Math.Round(taxCash, noDecimalPoint)
                taxCredit = totalTax - taxCash
                taxCredit = Math.Round(taxCredit, noDecimalPoint)
                totalTax = Math.Round(totalTax, noDecimalPoint)
                ' DailyVisit forces schemeOrInsured to "N", which changes the request object
                ' itself. As a result, the whole tax is cash and credit is 0.
                If taxCalculationRequest.entryType = "DailyVisit" Then
                    taxCalculationRequest.schemeOrInsured = "N"
                End If
                If taxCalculationRequest.schemeOrInsured = "N" Then
                    taxCash = totalTax
                    taxCredit = 0
                End If
                Dim taxDetails As New TaxDetails
                taxDetails.totalTax = totalTax
                ' The tax code and name are copied from the request unchanged; they are not looked
                ' up.
                taxDetails.taxCode = taxCalculationRequest.taxCode
                taxDetails.taxName = taxCalculationRequest.taxName
                taxDetails.taxCredit = taxCredit
                taxDetails.taxCash = taxCash
                taxDetails.taxPercentage = taxPercentage
                taxDetails.taxCgst = taxCgst
                taxDetails.taxSgst = taxSgst
                taxDetails.discountPercentage = discountPercentage
                taxDetails.discountAmount = discountAmount
                taxDetails.copayPercentage = copayPercentage
                taxDetails.copayAmount = copayAmount

                taxCalculationListResponse.data = taxDetails
                taxCalculationListResponse.success = True
                taxCalculationListResponse.errorinfo = Nothing

                Dim _MobappTransactionLog As New MobappTransactionLog()
                _MobappTransactionLog.APINAME = "GetTaxCalculationDetails"
                ' This entry has no doctor code, so an empty string is logged.
                _MobappTransactionLog.DO_CODE = ""
                _MobappTransactionLog.MH_CODE = taxCalculationRequest.hospitalCode
                _MobappTransactionLog.DESCRIPTION = "/v1/inpatient/tax_calc"
                Dim headersJson = JsonConvert.SerializeObject(headerMsg.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).
          ToDictionary(Function(k) k, Function(k) headerMsg.Headers(k)))
                _MobappTransactionLog.headerData = headersJson
                MobileapptransactioLog(_MobappTransactionLog)

                Return taxCalculationListResponse

            Else
                ' An authentication failure returns directly, without going through the catch or
                ' writing to the log file.
                taxCalculationListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return taxCalculationListResponse
            End If
        Catch ex As Exception

            ' A specific message set by an input check survives. An empty errorinfo, or one
            ' without a message, is replaced by the generic error.
            If IsNothing(taxCalculationListResponse.errorinfo) OrElse IsNothing(taxCalculationListResponse.errorinfo.message) Then
                taxCalculationListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            taxCalculationListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            taxCalculationListResponse.success = False
            taxCalculationListResponse.data = Nothing
            GenFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return taxCalculationListResponse
    End Function
End Class
End Namespace

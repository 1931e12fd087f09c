Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.RestAPI.Core
Imports Cylaza.Sysatro.RestAPI.PaymentResponse
Imports System.ServiceModel.Channels
Imports System.Web
Imports System.ServiceModel
Imports System.IO
Imports System.IO.Compression
Imports Cylaza.Sysatro.CAS.Core.SecurityHash

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Add Daily Visit Entry"

        ''' <summary>
        ''' Adds a new inpatient visit charge, or edits an existing one when visitSlNo is sent.
        ''' Control runs through the token check and required-field validation. It then looks up
        ''' hospital, bed and discount-limit data by ipNo, fills one InPatientVisitDto, optionally
        ''' runs a discount-limit check, reads tax settings, and calls insertIPVisit or
        ''' EditPatientVisit. A validation failure sets errorinfo and throws, so the Catch returns
        ''' that message with data Nothing. Only calls that reach the save write a transaction log
        ''' entry.
        ''' </summary>
        Public Function AddDailyVisitEntry(ByVal dailyVisitEntryList As DailyVisitEntryAddListRequest) As DailyVisitEntryListResponse Implements IEmrAPI.AddDailyVisitEntry
            Dim dailyVisitEntryResponse As New DailyVisitEntryListResponse
            Dim objMobAppSettingsBLL As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
            Dim functionobj As New GenFunction
            Dim blnTransactionRequired As Boolean = Nothing
            Dim previousNurseMedicineRequestDetails As New List(Of PreviousNurseMedicineRequestDetails)
            Try
                Dim request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim AUserToken As String = request.Headers("userToken")
                Dim AUserId As String = request.Headers("userId")
                Dim AUserType As String = request.Headers("userType")
                ' Missing headers become empty strings, so ValidateUserToken is always handed
                ' strings; userType falls back to "D".
                If IsNothing(AUserToken) Then AUserToken = ""
                If IsNothing(AUserId) Then AUserId = ""
                If IsNothing(AUserType) Then AUserType = "D"
                ' Set ahead of the token check so the authentication-failure response also reports
                ' the API version.
                dailyVisitEntryResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                If ValidateUserToken(AUserToken, AUserId) Then
                    Dim inpatientvisitdto As New Cylaza.Sysatro.CAS.Core.InPatientVisitDto
                    Dim inpatientvisitbll As New Cylaza.Sysatro.CAS.Domain.InPatientVisitBLL
                    Dim ObjEmrBLL As New Cylaza.Sysatro.CAS.Domain.EMRAppBLL
                    Dim objIPNursingNotesBLL As New Cylaza.Sysatro.CAS.Domain.IPNursingNotesBLL
                    Dim dtGetPatientDetailsForEMR As New DataTable
                    Dim dtGetBillingValue As New DataTable
                    Dim dtGetDiscLimit As New DataTable
                    Dim objinpatientbll As New Cylaza.Sysatro.CAS.Domain.InPatientBLL
                    Dim objPatientSearchBll As New Cylaza.Sysatro.CAS.Domain.NSPatientSearchBLL
                    Dim objInPatient As New Cylaza.Sysatro.CAS.Domain.InPatientVisitBLL
                    Dim strAvailSrdLimt As String = ""
                    Dim strActBedCode As String = ""
                    Dim strVisitEntryStatus As String
                    Dim discountAmount As Double

#Region "Add Daily Visit Entry"
                    ' Required fields are checked in the order ipNo, doctorCode, doctorName,
                    ' visitCode, visitName, visitRate, and the first empty or Nothing one picks
                    ' the message. Each failure sets errorinfo before throwing, and the Catch
                    ' keeps an errorinfo that already has a message. The caller therefore gets
                    ' InvalidInputParameters with that text, not the generic internal error.
                    If Not (String.IsNullOrEmpty(dailyVisitEntryList.ipNo)) Then
                        If Not (String.IsNullOrEmpty(dailyVisitEntryList.doctorCode)) Then
                            If Not (String.IsNullOrEmpty(dailyVisitEntryList.doctorName)) Then
                                If Not (String.IsNullOrEmpty(dailyVisitEntryList.visitCode)) Then
                                    If Not (String.IsNullOrEmpty(dailyVisitEntryList.visitName)) Then
                                        If Not (String.IsNullOrEmpty(dailyVisitEntryList.visitRate)) Then
                                            ' Val reads the leading number and gives 0 for empty
                                            ' or non-numeric text, so discount fields are demanded
                                            ' only when a positive percentage or amount is sent.
                                            ' Example: discountPercentage "5" with discountAmount
                                            ' "" still requires both authority fields and both
                                            ' category fields.
                                            If Val(dailyVisitEntryList.discountPercentage) > 0 Or Val(dailyVisitEntryList.discountAmount) > 0 Then
                                                ' Both the name and the code must be present, and
                                                ' authority is checked before category. And
                                                ' evaluates both sides, which is harmless because
                                                ' IsNullOrEmpty accepts Nothing.
                                                If Not (String.IsNullOrEmpty(dailyVisitEntryList.discountAuthority)) And Not (String.IsNullOrEmpty(dailyVisitEntryList.discountAuthorityCode)) Then
                                                    If Not (String.IsNullOrEmpty(dailyVisitEntryList.discountCategory)) And Not (String.IsNullOrEmpty(dailyVisitEntryList.discountCategoryCode)) Then
                                                    Else
                                                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Discount Category")
                                                        Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                                    End If
                                                Else
                                                    dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Discount Authority")
                                                    Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                                End If
                                            End If
                                        Else
                                            dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit Rate")
                                            Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                        End If
                                    Else
                                        ' visitCode and visitName share the message "Invalid Visit
                                        ' Type", and doctorCode and doctorName share "Invalid
                                        ' Doctor". The text alone does not say which of the pair
                                        ' was missing.
                                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit Type")
                                        Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                    End If
                                Else
                                    dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit Type")
                                    Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                End If
                            Else
                                dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor")
                                Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                            End If
                        Else
                            dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor")
                            Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                        End If
                    Else
                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                    End If
                    ' Only the value "Y" marks the visit as insured; Nothing or any other value
                    ' gives False.
                    If dailyVisitEntryList.scheme = "Y" Then
                        inpatientvisitdto.InsurStatus = True
                    Else
                        inpatientvisitdto.InsurStatus = False
                    End If
                    inpatientvisitdto.InsurSlNo = dailyVisitEntryList.insuranceSlNo
                    ' Edit or Insert is decided here and nowhere else. This status later selects
                    ' the discount-limit arguments and which save method runs.
                    If Not (String.IsNullOrEmpty(dailyVisitEntryList.visitSlNo)) Then
                        inpatientvisitdto.VisitEntryStatus = "Edit"
                    Else
                        inpatientvisitdto.VisitEntryStatus = "Insert"
                    End If
                    Dim AcitveMultiHospCode As String = ""
                    Dim BedCode As String = ""
                    ' Single quotes in ipNo are doubled before it reaches the data layer, as for
                    ' the other ipNo lookups here. Only the first returned row is read; with no
                    ' rows the hospital and bed codes stay "".
                    dtGetPatientDetailsForEMR = ObjEmrBLL.GetPatientBedInfoById(dailyVisitEntryList.ipNo.Replace("'", "''"))
                    If dtGetPatientDetailsForEMR.Rows.Count > 0 Then
                        ' IsDBNull is tested on the ToString result, which is a String, so the IIf
                        ' always takes the ToString value. A DBNull column still yields "" because
                        ' DBNull.ToString returns an empty string.
                        AcitveMultiHospCode = IIf(IsDBNull(dtGetPatientDetailsForEMR.Rows(0).Item("MHCODE").ToString), "", dtGetPatientDetailsForEMR.Rows(0).Item("MHCODE").ToString)
                        BedCode = IIf(IsDBNull(dtGetPatientDetailsForEMR.Rows(0).Item("BedCode").ToString), "", dtGetPatientDetailsForEMR.Rows(0).Item("BedCode").ToString)
                    End If

                    ' strActBedCode receives the PTC_CRLIMITPTNO column of the first billing row,
                    ' not the bed code. This value keys the discount-limit calls and is passed to
                    ' the save only when a limit applies.
                    dtGetBillingValue = objinpatientbll.GetInPatientInfo(dailyVisitEntryList.ipNo.Replace("'", "''"))
                    If dtGetBillingValue.Rows.Count > 0 Then
                        strActBedCode = IIf(IsDBNull(dtGetBillingValue.Rows(0).Item("PTC_CRLIMITPTNO").ToString), "", dtGetBillingValue.Rows(0).Item("PTC_CRLIMITPTNO").ToString)
                    End If

                    ' Queried even when strActBedCode is "". A result of "0" turns off both the
                    ' limit check below and passing strActBedCode to the save.
                    strAvailSrdLimt = objPatientSearchBll.GetAvailableDIscountBalance(strActBedCode)
                    inpatientvisitdto.InPatientNo = dailyVisitEntryList.ipNo
                    inpatientvisitdto.PatientCode = dailyVisitEntryList.patientId
                    inpatientvisitdto.OutletCode = objIPNursingNotesBLL.GetOutLetCode(dailyVisitEntryList.ipNo.Replace("'", "''"))
                    ' UserCode is the validated userId header, not a field from the request body.
                    inpatientvisitdto.UserCode = AUserId
                    inpatientvisitdto.BedCode = BedCode
                    inpatientvisitdto.VisitCode = dailyVisitEntryList.visitCode
                    inpatientvisitdto.DoctorCode = dailyVisitEntryList.doctorCode
                    inpatientvisitdto.VisitRate = Convert.ToDouble(dailyVisitEntryList.visitRate)
                    inpatientvisitdto.MultiHospitalCode = AcitveMultiHospCode
                    ' A missing package compares as "" in VB, which differs from "N", so it takes
                    ' the package branch with SVC_PACKAGE "Y" and packageCode as given. Both
                    ' branches clear PACKAGERATE and use visitRate as VSN_HOSRATE; they differ
                    ' only in the package flag and code.
                    If dailyVisitEntryList.package <> "N" Then
                        inpatientvisitdto.SVC_PACKAGE = "Y"
                        inpatientvisitdto.VSC_PKCODE = dailyVisitEntryList.packageCode
                        inpatientvisitdto.PACKAGERATE = ""
                        inpatientvisitdto.VSN_HOSRATE = Convert.ToDouble(dailyVisitEntryList.visitRate)
                    Else
                        inpatientvisitdto.SVC_PACKAGE = "N"
                        inpatientvisitdto.VSC_PKCODE = ""
                        inpatientvisitdto.PACKAGERATE = ""
                        inpatientvisitdto.VSN_HOSRATE = Convert.ToDouble(dailyVisitEntryList.visitRate)
                    End If
                    inpatientvisitdto.RpcSchem = dailyVisitEntryList.scheme
                    '--Discount
                    If Val(dailyVisitEntryList.discountAmount) > 0 Then
                        Dim strDiscountCheck As String = ""
                        inpatientvisitdto.DiscountPerecnt = Val(dailyVisitEntryList.discountPercentage)
                        inpatientvisitdto.DiscountAmount = Convert.ToDouble(dailyVisitEntryList.discountAmount)
                        inpatientvisitdto.Da_Code = dailyVisitEntryList.discountAuthorityCode
                        inpatientvisitdto.DC_Code = dailyVisitEntryList.discountCategoryCode
                        If Not strActBedCode = "" Then
                            If Not dailyVisitEntryList.discountAmount = "" Or Not dailyVisitEntryList.previousDiscountAmount = "" Then
                                ' The limit check runs only when a limit key was found and the
                                ' available balance is not the string "0".
                                If Not strAvailSrdLimt = "0" Then
                                    If inpatientvisitdto.VisitEntryStatus = "Insert" Then
                                        ' An insert passes 0 as the previous discount, while an
                                        ' edit passes previousDiscountAmount. The check therefore
                                        ' sees both the old and the new amount of the visit being
                                        ' changed.
                                        strDiscountCheck = objPatientSearchBll.PatientWiseDiscCheck(strActBedCode, 0, Val(dailyVisitEntryList.discountAmount))
                                    ElseIf inpatientvisitdto.VisitEntryStatus = "Edit" Then
                                        strDiscountCheck = objPatientSearchBll.PatientWiseDiscCheck(strActBedCode, Val(dailyVisitEntryList.previousDiscountAmount), Val(dailyVisitEntryList.discountAmount))
                                    End If
                                    discountAmount = CDbl(dailyVisitEntryList.discountAmount)
                                    If strDiscountCheck = "-1" Then
                                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Discount Limit has Already Reached for the Patient.")
                                        Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                    ElseIf strDiscountCheck = "-2" Then
                                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Discount Limit Date is less than Current Date.")
                                        Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                    ElseIf strDiscountCheck <> discountAmount Then
                                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Given Discount is not within the Limit, Maximum Discount Limit is:" & strDiscountCheck & ".")
                                        Throw New Exception(dailyVisitEntryResponse.errorinfo.message)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    If Not String.IsNullOrEmpty(dailyVisitEntryList.copayAmount) Then
                        inpatientvisitdto.CoPayPersent = Convert.ToDouble(dailyVisitEntryList.copayPercentage)
                        inpatientvisitdto.CoPayAmount = Convert.ToDouble(dailyVisitEntryList.copayAmount)
                    End If
                    inpatientvisitdto.VisitConsult = dailyVisitEntryList.consult
                    ' A Nothing visitDate compares equal to "" in VB, so a missing date falls back
                    ' to the current time. The client's date must match the 12-hour pattern
                    ' "dd/MM/yyyy hh:mm:ss tt". The current time is formatted with that same
                    ' pattern so both cases go through one conversion.
                    If dailyVisitEntryList.visitDate <> "" Then
                        functionobj.ConvertToDate(dailyVisitEntryList.visitDate, inpatientvisitdto.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
                    Else
                        functionobj.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"), inpatientvisitdto.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
                    End If
                    Dim strgst As String = ""
                    Dim strtaxonnet As String = ""
                    Dim taxprecent As String = ""
                    Dim objHospital As New Cylaza.Sysatro.CAS.Domain.HospitalBLL
                    Dim dtGStsetings As New DataTable
                    ' Tax settings come from the hospital found by the bed lookup. With no table
                    ' or no row, GSTMode and TaxOnNet stay ""; a DBNull column gives "N".
                    dtGStsetings = objHospital.GetTaxSettings(AcitveMultiHospCode)
                    If Not IsNothing(dtGStsetings) Then
                        If dtGStsetings.Rows.Count > 0 Then
                            strgst = IIf(IsDBNull(dtGStsetings.Rows(0).Item("MHC_GST")), "N", dtGStsetings.Rows(0).Item("MHC_GST"))
                            strtaxonnet = IIf(IsDBNull(dtGStsetings.Rows(0).Item("MHC_TAXONNET")), "N", dtGStsetings.Rows(0).Item("MHC_TAXONNET"))
                        End If
                    End If
                    Dim taxCode As String = ""
                    ' taxDetails must be present. Reading taxCode from a Nothing taxDetails throws
                    ' NullReferenceException, and the Catch returns the generic internal error.
                    taxCode = dailyVisitEntryList.taxDetails.taxCode
                    taxprecent = dailyVisitEntryList.taxDetails.taxPercentage
                    If Not String.IsNullOrEmpty(taxCode) Then
                        inpatientvisitdto.TaxCode = taxCode
                        ' TaxPer and TotTax both receive the percentage. Val turns empty or
                        ' non-numeric text into 0, so bad tax fields do not throw here, unlike the
                        ' rate and copay conversions.
                        inpatientvisitdto.TaxPer = Val(taxprecent)
                        inpatientvisitdto.TotTax = Val(taxprecent)
                        inpatientvisitdto.TotTaxCh = Val(dailyVisitEntryList.taxDetails.taxCash)
                        inpatientvisitdto.TotTaxCr = Val(dailyVisitEntryList.taxDetails.taxCredit)
                    End If
                    inpatientvisitdto.TaxOnNet = strtaxonnet
                    inpatientvisitdto.GSTMode = strgst
                    ' For an insert, the limit key goes to insertIPVisit only when a key exists,
                    ' discountAmount is non-empty and the balance is not "0"; every other
                    ' combination passes "". Example: with a key found, balance "0" and amount
                    ' "100", the visit is inserted with "" as the key.
                    If inpatientvisitdto.VisitEntryStatus = "Insert" Then
                        If Not strActBedCode = "" Then
                            If dailyVisitEntryList.discountAmount <> "" Then
                                If Not strAvailSrdLimt = "0" Then
                                    strVisitEntryStatus = inpatientvisitbll.insertIPVisit(inpatientvisitdto, AcitveMultiHospCode, strActBedCode)
                                Else
                                    strVisitEntryStatus = inpatientvisitbll.insertIPVisit(inpatientvisitdto, AcitveMultiHospCode, "")
                                End If
                            Else
                                strVisitEntryStatus = inpatientvisitbll.insertIPVisit(inpatientvisitdto, AcitveMultiHospCode, "")
                            End If
                        Else
                            strVisitEntryStatus = inpatientvisitbll.insertIPVisit(inpatientvisitdto, AcitveMultiHospCode, "")
                        End If
                    ElseIf inpatientvisitdto.VisitEntryStatus = "Edit" Then
                        ' The serial number is set only for edits, so EditPatientVisit knows which
                        ' visit to change. Edits ignore discountAmount when choosing the key: a
                        ' key and a balance other than "0" are enough.
                        inpatientvisitdto.VisitSlno = dailyVisitEntryList.visitSlNo
                        If Not strActBedCode = "" Then
                            If Not strAvailSrdLimt = "0" Then
                                strVisitEntryStatus = inpatientvisitbll.EditPatientVisit(inpatientvisitdto, strActBedCode)
                            Else
                                strVisitEntryStatus = inpatientvisitbll.EditPatientVisit(inpatientvisitdto, "")
                            End If
                        Else
                            strVisitEntryStatus = inpatientvisitbll.EditPatientVisit(inpatientvisitdto, "")
                        End If
                    Else
                        strVisitEntryStatus = "False"
                    End If
                    ' The save methods report success as the string "True"; anything else is
                    ' answered with error 500. Both outcomes echo the request in data and still
                    ' reach the transaction log, because this path does not throw.
                    If strVisitEntryStatus = "True" Then
                        dailyVisitEntryResponse.data = dailyVisitEntryList
                        dailyVisitEntryResponse.success = True
                        dailyVisitEntryResponse.errorinfo = Nothing
                    Else
                        dailyVisitEntryResponse.data = dailyVisitEntryList
                        dailyVisitEntryResponse.success = False
                        dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    End If
#End Region

                    ' Logged under the hospital code from the bed lookup, which is "" when that
                    ' lookup returned no row. DO_CODE is set to "" so MobileapptransactioLog can
                    ' trim it.
                    Dim mobileAppTransaction As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    mobileAppTransaction.APINAME = "AddDailyVisitEntry"
                    mobileAppTransaction.DO_CODE = ""
                    mobileAppTransaction.MH_CODE = AcitveMultiHospCode
                    mobileAppTransaction.SUBMODULE = "Daily Visit Entry"
                    mobileAppTransaction.DESCRIPTION = "/v1/inpatient/add_daily_visit_entry"
                    ' Every request header except userToken, matched without regard to case, is
                    ' serialized to JSON for the log. MobileapptransactioLog reads userId,
                    ' clientType, deviceName and appVersionName back out of it.
                    Dim headers = request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) request.Headers(v))
                    Dim jsonstr As String = JsonConvert.SerializeObject(headers)
                    mobileAppTransaction.headerData = jsonstr
                    ' The log insert runs inside the Try after the save has returned. If it
                    ' throws, the Catch replaces the response with the internal error and sets
                    ' data to Nothing.
                    MobileapptransactioLog(mobileAppTransaction)
                    Return dailyVisitEntryResponse
                Else
                    dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return dailyVisitEntryResponse
                End If
            Catch ex As Exception
                ' Errors set before a deliberate throw keep their message. Only unexpected
                ' exceptions, or an errorinfo without a message, become the generic internal
                ' server error.
                If IsNothing(dailyVisitEntryResponse.errorinfo) OrElse IsNothing(dailyVisitEntryResponse.errorinfo.message) Then
                    dailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                dailyVisitEntryResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                dailyVisitEntryResponse.success = False
                ' data is cleared on every exception, so the echoed request is returned only on
                ' the save path that completes without a throw.
                dailyVisitEntryResponse.data = Nothing
                ' The log line names the class and method through reflection and includes the
                ' request's raw URL, which needs HttpContext.Current to be available.
                functionobj.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return dailyVisitEntryResponse
        End Function

#End Region

#Region "CancelDailyVisitEntry"

        ''' <summary>
        ''' Cancels an existing visit entry identified by visitSlNo. After the token and input
        ''' checks, it loads the visit's stored details and derives hospital code, outlet, limit key
        ''' and available discount balance from the visit's inpatient number. For non-insurance
        ''' visits with a discount, it runs the limit check with the stored discount as the previous
        ''' amount and 0 as the new one before calling CancelPatientVisit. Error handling, the
        ''' "True" result string and the transaction log work as in AddDailyVisitEntry.
        ''' </summary>
        Public Function CancelDailyVisitEntry(cancelDailyVisitEntryRequest As CancelDailyVisitEntryRequest) As CancelDailyVisitEntryListResponse Implements IEmrAPI.CancelDailyVisitEntry
            Dim cancelDailyVisitEntryResponse As New CancelDailyVisitEntryListResponse
            Dim objMobAppSettingsBLL As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
            Dim functionobj As New GenFunction
            Dim blnTransactionRequired As Boolean = Nothing
            Dim previousNurseMedicineRequestDetails As New List(Of PreviousNurseMedicineRequestDetails)
            Try
                Dim request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim AUserToken As String = request.Headers("userToken")
                Dim AUserId As String = request.Headers("userId")
                Dim AUserType As String = request.Headers("userType")
                If IsNothing(AUserToken) Then AUserToken = ""
                If IsNothing(AUserId) Then AUserId = ""
                If IsNothing(AUserType) Then AUserType = "D"
                cancelDailyVisitEntryResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                If ValidateUserToken(AUserToken, AUserId) Then
                    Dim inpatientvisitdto As New Cylaza.Sysatro.CAS.Core.InPatientVisitDto
                    Dim inpatientvisitbll As New Cylaza.Sysatro.CAS.Domain.InPatientVisitBLL
                    Dim ObjEmrBLL As New Cylaza.Sysatro.CAS.Domain.EMRAppBLL
                    Dim objIPNursingNotesBLL As New Cylaza.Sysatro.CAS.Domain.IPNursingNotesBLL
                    Dim dtBedCode As New DataTable
                    Dim dtBill As New DataTable
                    Dim objPatient As New Cylaza.Sysatro.CAS.Domain.InPatientBLL
                    Dim objPatientSearchBll As New Cylaza.Sysatro.CAS.Domain.NSPatientSearchBLL
                    Dim objInPatient As New Cylaza.Sysatro.CAS.Domain.InPatientVisitBLL
                    Dim strActBedCode As String = ""
                    Dim strAvailSrdLimt As String = ""
                    Dim strMulthoscode_cvst As String
                    Dim objinpatientvisitbll As New Cylaza.Sysatro.CAS.Domain.InPatientVisitBLL
                    Dim objipbill As New Cylaza.Sysatro.CAS.Core.InPatientVisitDto

#Region "Cancel DailyVisitEntry"
                    ' cancelReason is checked before visitSlNo, so a request missing both reports
                    ' "Invalid Cancel Reason".
                    If Not (String.IsNullOrEmpty(cancelDailyVisitEntryRequest.cancelReason)) Then
                        If Not (String.IsNullOrEmpty(cancelDailyVisitEntryRequest.visitSlNo)) Then
                            strMulthoscode_cvst = ""
                            Dim strActBedCode_inr As String = ""
                            Dim strOutletCode As String = ""
                            Dim strname As String = ""
                            Dim strCancelPatientvisit As String
                            ' The quote-doubled serial number goes into a fresh DTO, and
                            ' getVisitDetails returns the DTO that replaces it. The inpatient
                            ' number, doctor, rate, discount, insurance and patient fields used
                            ' below come from that stored visit, not from the request.
                            objipbill.VisitSlno = cancelDailyVisitEntryRequest.visitSlNo.Replace("'", "''")
                            objipbill = objinpatientvisitbll.getVisitDetails(objipbill)
                            strOutletCode = objIPNursingNotesBLL.GetOutLetCode(objipbill.InPatientNo)
                            dtBedCode = ObjEmrBLL.GetPatientBedInfoById(objipbill.InPatientNo)
                            ' As in the add path, hospital code and bed code come from the first
                            ' row only and stay "" when no row is returned.
                            If dtBedCode.Rows.Count > 0 Then
                                strMulthoscode_cvst = IIf(IsDBNull(dtBedCode.Rows(0).Item("MHCODE").ToString), "", dtBedCode.Rows(0).Item("MHCODE").ToString)
                                strActBedCode_inr = IIf(IsDBNull(dtBedCode.Rows(0).Item("BedCode").ToString), "", dtBedCode.Rows(0).Item("BedCode").ToString)
                            End If

                            dtBill = objPatient.GetInPatientInfo(objipbill.InPatientNo)
                            If dtBill.Rows.Count > 0 Then
                                strActBedCode = IIf(IsDBNull(dtBill.Rows(0).Item("PTC_CRLIMITPTNO").ToString), "", dtBill.Rows(0).Item("PTC_CRLIMITPTNO").ToString)
                            End If

                            strAvailSrdLimt = objPatientSearchBll.GetAvailableDIscountBalance(strActBedCode)
                            ' The description for the cancel is the doctor name in brackets, two
                            ' spaces, then the rate; for doctor "ABC" and rate 250 it is "(ABC)
                            ' 250".
                            strname = "(" & objipbill.DoctorName & ")" & "  " & objipbill.VisitRate
                            ' The caller's user code and the visit's hospital code are stored in
                            ' the ASP.NET session before cancelling. This needs
                            ' HttpContext.Current and its session to exist; otherwise the access
                            ' throws and the call ends with the internal error.
                            HttpContext.Current.Session("UserCode") = AUserId
                            HttpContext.Current.Session("Hocode") = strMulthoscode_cvst
                            ' The limit check applies only to visits without an insurance serial
                            ' number (Nothing also counts as ""), with a limit key and a non-zero
                            ' stored discount. Every other visit is cancelled with "" as the key.
                            If objipbill.InsurSlNo = "" Then
                                Dim strDiscountCheck_cvst As String = ""
                                If Not strActBedCode = "" Then
                                    If Not objipbill.DiscountAmount = 0 Then
                                        ' Here a non-empty balance is enough, whereas the add path
                                        ' tests for a balance other than "0".
                                        If Not strAvailSrdLimt = "" Then
                                            ' The numeric result must equal 0 for the cancel to
                                            ' proceed, and only on that path does strActBedCode
                                            ' reach CancelPatientVisit. Example: for a stored
                                            ' discount of 200, a result of "0" cancels with the
                                            ' key, while "150" fails with "Maximum Discount Limit
                                            ' is:150.".
                                            strDiscountCheck_cvst = objPatientSearchBll.PatientWiseDiscCheck(strActBedCode, objipbill.DiscountAmount, 0)
                                            If strDiscountCheck_cvst = "-1" Then
                                                cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Discount Limit has Already Reached for the Patient.")
                                                Throw New Exception(cancelDailyVisitEntryResponse.errorinfo.message)
                                            ElseIf strDiscountCheck_cvst = "-2" Then
                                                cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Discount Limit Date is less than Current Date.")
                                                Throw New Exception(cancelDailyVisitEntryResponse.errorinfo.message)
                                            ElseIf strDiscountCheck_cvst <> 0 Then
                                                cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Given Discount is not within the Limit, Maximum Discount Limit is:" & strDiscountCheck_cvst & ".")
                                                Throw New Exception(cancelDailyVisitEntryResponse.errorinfo.message)
                                            Else

                                                ' Serial number, description and reason have single
                                                ' quotes doubled before the cancel call.
                                                strCancelPatientvisit = objinpatientvisitbll.CancelPatientVisit(strOutletCode, cancelDailyVisitEntryRequest.visitSlNo.Replace("'", "''"), objipbill.PatientCode, strname.Replace("'", "''"), cancelDailyVisitEntryRequest.cancelReason.Replace("'", "''"), strActBedCode)
                                            End If
                                        Else
                                            strCancelPatientvisit = objinpatientvisitbll.CancelPatientVisit(strOutletCode, cancelDailyVisitEntryRequest.visitSlNo.Replace("'", "''"), objipbill.PatientCode, strname.Replace("'", "''"), cancelDailyVisitEntryRequest.cancelReason.Replace("'", "''"), "")
                                        End If
                                    Else
                                        strCancelPatientvisit = objinpatientvisitbll.CancelPatientVisit(strOutletCode, cancelDailyVisitEntryRequest.visitSlNo.Replace("'", "''"), objipbill.PatientCode, strname.Replace("'", "''"), cancelDailyVisitEntryRequest.cancelReason.Replace("'", "''"), "")
                                    End If

                                Else
                                    strCancelPatientvisit = objinpatientvisitbll.CancelPatientVisit(strOutletCode, cancelDailyVisitEntryRequest.visitSlNo.Replace("'", "''"), objipbill.PatientCode, strname.Replace("'", "''"), cancelDailyVisitEntryRequest.cancelReason.Replace("'", "''"), "")

                                End If
                            Else
                                strCancelPatientvisit = objinpatientvisitbll.CancelPatientVisit(strOutletCode, cancelDailyVisitEntryRequest.visitSlNo.Replace("'", "''"), objipbill.PatientCode, strname.Replace("'", "''"), cancelDailyVisitEntryRequest.cancelReason.Replace("'", "''"), "")
                            End If
                            ' As with the add path, only the string "True" counts as success. A
                            ' failed cancel returns error 500 with the request echoed in data and
                            ' is still logged.
                            If strCancelPatientvisit = "True" Then
                                cancelDailyVisitEntryResponse.data = cancelDailyVisitEntryRequest
                                cancelDailyVisitEntryResponse.success = True
                                cancelDailyVisitEntryResponse.errorinfo = Nothing
                            Else
                                cancelDailyVisitEntryResponse.data = cancelDailyVisitEntryRequest
                                cancelDailyVisitEntryResponse.success = False
                                cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                            End If
                        Else
                            cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit SlNo")
                            Throw New Exception(cancelDailyVisitEntryResponse.errorinfo.message)
                        End If
                    Else
                        cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Cancel Reason")
                        Throw New Exception(cancelDailyVisitEntryResponse.errorinfo.message)
                    End If

#End Region
                    Dim mobileAppTransaction As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    mobileAppTransaction.APINAME = "CancelDailyVisitEntry"
                    mobileAppTransaction.DO_CODE = ""
                    ' On the only path that reaches here, strMulthoscode_cvst was set to "" before
                    ' the lookups. The log therefore always receives a string, which is "" when
                    ' the bed lookup found no row.
                    mobileAppTransaction.MH_CODE = strMulthoscode_cvst
                    mobileAppTransaction.SUBMODULE = "Daily Visit Entry"
                    mobileAppTransaction.DESCRIPTION = "/v1/inpatient/cancel_daily_visit_entry"
                    Dim headers = request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(v) request.Headers(v))
                    Dim jsonstr As String = JsonConvert.SerializeObject(headers)
                    mobileAppTransaction.headerData = jsonstr
                    ' As in the add path, a throw from the log insert turns the completed cancel
                    ' into an internal-error response with data Nothing.
                    MobileapptransactioLog(mobileAppTransaction)
                    Return cancelDailyVisitEntryResponse
                Else
                    cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return cancelDailyVisitEntryResponse
                End If
            Catch ex As Exception
                ' A message already set by a validation or limit failure is kept; anything else
                ' becomes the generic internal server error, and data is cleared.
                If IsNothing(cancelDailyVisitEntryResponse.errorinfo) OrElse IsNothing(cancelDailyVisitEntryResponse.errorinfo.message) Then
                    cancelDailyVisitEntryResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                cancelDailyVisitEntryResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                cancelDailyVisitEntryResponse.success = False
                cancelDailyVisitEntryResponse.data = Nothing
                functionobj.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return cancelDailyVisitEntryResponse
        End Function

#End Region

    End Class
End Namespace

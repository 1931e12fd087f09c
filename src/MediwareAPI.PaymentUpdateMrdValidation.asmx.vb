Imports System.Web
Imports System.Collections.Generic
Imports System.Web.Services
Imports System.Web.Script
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Services.WebService
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Common
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Reflection
Imports Newtonsoft
Imports System.Web.Script.Serialization
Imports System.Transactions
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.CompilerServices
Imports paytm
Imports Razorpay.Api
Imports System.Drawing.Printing

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Confirms a paid booking by building a receipt and an appointment update, then handing both
    ''' to PortalUserBLL.UpdateAppointmentStatus. The receipt has a master record plus up to three
    ''' detail lines: advance (AD), consultation (CN) and registration (RG). Fee codes and amounts
    ''' come first from portal settings, and are replaced by a per-patient fee calculation when
    ''' CallFrom is non-empty. The caller learns the outcome only through the returned
    ''' AppointmentInfo, because every exception is logged and turned into Success False with the
    ''' exception text.
    ''' </summary>
    Private Shared Function UpdateAppointment_Token(ByVal BookingSlno As String, ByVal HospitalCode As String, ByVal Amount As String, ByVal TransactionID As String, ByVal ResponseString As String, ByVal Status As String, Optional ByVal PatientMobile As String = "", Optional ByVal PatientEmail As String = "", Optional ByVal CallFrom As String = "", Optional ByVal RegistrationFee As Double = 0.0, Optional ByVal ConsutltationFee As Double = 0.0, Optional ByVal BookingFee As Double = 0.0) As AppointmentInfo
        ' _info is the single result object; the early returns, the success branch and the outer
        ' Catch all fill it.
        Dim _info As New AppointmentInfo
        Dim _Gen As New GenFunction
        Try
            Dim _Dto As New PortalAppointmnetDTO
            Dim _DoctorBLL As New PortalUserBLL
            Dim _dtPortalSettings As DataTable
            Dim cncode As String = ""
            Dim blcode As String = ""
            Dim advcode As String = ""
            Dim advfee As Double = 0.0
            Dim concode As String = ""
            Dim confee As String = 0.0
            Dim dtFees As New DataTable
            Dim regcode As String = ""
            Dim regfee As String = 0.0
            Dim Disperc As Double
            Dim disamount As Double = 0.0
            ' FNN is the net consultation amount written to the CN detail line. It starts as the
            ' settings fee and is reduced by any discount found in the fee calculation.
            Dim FNN As Decimal
            Try
                ' Only the first settings row is read. It supplies the OP counter code, the
                ' default portal user and the fallback fee codes and amounts used when no fee
                ' calculation overrides them.
                _dtPortalSettings = New PortalUserBLL().GetPortalSettings(HospitalCode.Trim())
                If (Not IsNothing(_dtPortalSettings)) AndAlso _dtPortalSettings.Rows.Count > 0 Then
                    If _dtPortalSettings.Rows.Count > 0 Then
                        cncode = _dtPortalSettings.Rows(0)("PSC_OPCNTRCODE")
                    End If
                    dtFees = New DataView(_dtPortalSettings).ToTable(True, "PSC_ADVCODE", "PSC_CONCODE", "PSC_REGCODE")
                    If Not IsDBNull(_dtPortalSettings.Rows(0)("PSC_ADVCODE")) Then
                        advcode = _dtPortalSettings.Rows(0)("PSC_ADVCODE")
                        ' Val parses the leading numeric part of the value, so text that does not
                        ' start with a number gives 0.
                        advfee = Val(_dtPortalSettings.Rows(0)("PSN_ADVFEE"))
                    End If
                    If Not IsDBNull(_dtPortalSettings.Rows(0)("PSC_CONCODE")) Then
                        concode = _dtPortalSettings.Rows(0)("PSC_CONCODE")
                        confee = Val(_dtPortalSettings.Rows(0)("PSN_CONFEE"))
                        FNN = Val(confee)
                    End If
                    If Not IsDBNull(_dtPortalSettings.Rows(0)("PSC_REGCODE")) Then
                        regcode = _dtPortalSettings.Rows(0)("PSC_REGCODE")
                        regfee = Val(_dtPortalSettings.Rows(0)("PSN_REGFEE"))
                    End If
                End If
                ' Settings must exist and name a default portal user. Otherwise the thrown message
                ' reaches the caller through the outer Catch.
                If (Not IsNothing(_dtPortalSettings)) Then
                    If _dtPortalSettings.Rows.Count > 0 Then
                        _Dto.UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        If _Dto.UserCode.Length = 0 Then
                            Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                        End If
                    Else
                        Throw New Exception("Portal Settings is not available.")
                    End If
                Else
                    Throw New Exception("Portal Settings is not available.")
                End If
                Dim _ds As DataTable
                ' The OP counter list maps the settings counter code to a billing code. If no
                ' counter matches, or its BL_CODE is null, blcode stays empty.
                _ds = New PortalUserBLL().GetOPCounters(HospitalCode.Trim())
                If (Not IsNothing(_ds) AndAlso _ds.Rows.Count > 0) Then
                    Dim drcount() As DataRow
                    drcount = _ds.Select("[CN_CODE]='" & cncode & "'")
                    If drcount.Count > 0 AndAlso Not IsDBNull(drcount(0)("BL_CODE")) Then
                        blcode = drcount(0)("BL_CODE")
                    End If
                End If
                Dim _ReceiptMastDto As New PortalReceiptMastDTO
                Dim _ReceiptDetlDto As List(Of PortalReceiptDetlDTO) = New List(Of PortalReceiptDetlDTO)()
                Dim _dtAppInfo As DataTable
                Dim patname As String = ""
                ' The booking must exist and must not already carry a receipt number (RPC_SLNO).
                ' Otherwise the method returns early with Success False and nothing is written.
                _dtAppInfo = New AppointmentBLL().GetAppointmentInfo(BookingSlno, HospitalCode.Trim, "", "S")
                If (Not IsNothing(_dtAppInfo)) Then
                    If _dtAppInfo.Rows.Count > 0 Then
                        If Not IsDBNull(_dtAppInfo.Rows(0)("RPC_SLNO")) Then
                            _info.Success = False
                            _info.ReturnMessage = "This Appointment is already confirmed."
                            Return _info
                        End If
                    Else
                        _info.Success = False
                        _info.ReturnMessage = "Unable to find the Appointment."
                        Return _info
                    End If
                Else
                    _info.Success = False
                    _info.ReturnMessage = "Unable to find the Appointment."
                    Return _info
                End If
                ' A non-empty CallFrom recalculates fees for the booked patient, doctor and
                ' appointment date. Each TYP row found (AD, CN, RN) replaces the settings code and
                ' fee of that type, and types with no row keep their settings values.
                If CallFrom <> "" Then
                    Dim _PatientDto As New PatientDto()
                    Dim _BLL As New PatientBLL()
                    Dim _Criteria As New Criteria()
                    Dim _AppFeeCalcDTO As New AppFeeCalcDTO()
                    ' A booking without a patient number searches on an empty PtNo. If no patient
                    ' is returned, an empty PatientDto is used so the fee calculation still runs
                    ' with the hospital code.
                    _Criteria.Add("PtNo", "=", If(Not IsDBNull(_dtAppInfo.Rows(0)("ApBk_PtNo")), _dtAppInfo.Rows(0)("ApBk_PtNo"), ""), "")
                    _PatientDto = _BLL.Retrieve(_Criteria).ElementAtOrDefault(0)
                    If IsNothing(_PatientDto) Then
                        _PatientDto = New PatientDto()
                    End If
                    _PatientDto.MultiHospitalCode = HospitalCode
                    _AppFeeCalcDTO.RequiredDate = CDate(If(Not IsDBNull(_dtAppInfo.Rows(0)("ApBk_AppDate")), _dtAppInfo.Rows(0)("ApBk_AppDate"), ""))
                    _AppFeeCalcDTO.Doctor = If(Not IsDBNull(_dtAppInfo.Rows(0)("ApBk_DoctorCode")), _dtAppInfo.Rows(0)("ApBk_DoctorCode"), "")
                    Dim dt As DataTable = New AppointmentBLL().GetFeesForPatient(_PatientDto, _AppFeeCalcDTO, "PATIENTPORTAL", "D")
                    If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                        For i = 0 To dt.Rows.Count - 1
                            If dt.Rows(i)("TYP") = ("AD") Then
                                If Not IsDBNull(dt.Rows(i)("PD_CODE")) Then
                                    advcode = dt.Rows(i)("PD_CODE")
                                    ' A positive BookingFee from the caller overrides the
                                    ' calculated advance fee; zero or less keeps the calculated
                                    ' one.
                                    If BookingFee > 0 Then
                                        advfee = BookingFee
                                    Else
                                        advfee = Val(dt.Rows(i)("FEE"))
                                    End If
                                Else
                                    advcode = ""
                                    advfee = 0.0
                                End If
                            End If
                            If dt.Rows(i)("TYP") = ("CN") Then
                                If Not IsDBNull(dt.Rows(i)("PD_CODE")) Then
                                    concode = dt.Rows(i)("PD_CODE")
                                    ' FeesColumn holds a base amount and a discount percent
                                    ' separated by a comma, and empty parts are read as 0. For
                                    ' example, FEE 500 with "500,10" gives a discount of
                                    ' 500*10/100 = 50, so FNN is 450, Disperc 10 and disamount 50.
                                    Dim value As String() = dt.Rows(i)("FeesColumn").Split(",")
                                    If value(0) = "" Then value(0) = "0"
                                    If value(1) = "" Then value(1) = "0"
                                    FNN = Val(dt.Rows(i)("FEE")) - Convert.ToDecimal(value(0)) * Convert.ToDecimal(value(1)) / 100
                                    Disperc = FormatNumber(value(1), 2)
                                    disamount = FormatNumber(Convert.ToDecimal(value(0)) * Convert.ToDecimal(value(1)) / 100, 2)
                                    ' A positive ConsutltationFee applies only when the discount
                                    ' percent is 0. In that case gross and net both become the
                                    ' caller's fee, and disamount is already 0 because it was
                                    ' computed with a 0 percent.
                                    If ConsutltationFee > 0 And Disperc = 0 Then
                                        confee = ConsutltationFee
                                        FNN = ConsutltationFee
                                    Else
                                        confee = Val(dt.Rows(i)("FEE"))
                                    End If
                                Else
                                    concode = ""
                                    confee = 0.0
                                End If
                            End If
                            If dt.Rows(i)("TYP") = ("RN") Then
                                If Not IsDBNull(dt.Rows(i)("PD_CODE")) Then
                                    regcode = dt.Rows(i)("PD_CODE")
                                    If RegistrationFee > 0 Then
                                        regfee = RegistrationFee
                                    Else
                                        regfee = Val(dt.Rows(i)("FEE"))
                                    End If
                                Else
                                    regcode = ""
                                    regfee = 0
                                End If
                            End If
                        Next
                    End If
                End If
                With _ReceiptMastDto
                    .Blcode = blcode
                    .CnCode = cncode
                    ' A blank patient number marks a new patient. That patient's name comes from
                    ' the booking, while an existing patient's name comes from the patient record.
                    .PtNo = If(Not IsDBNull(_dtAppInfo.Rows(0)("ApBk_PtNo")), _dtAppInfo.Rows(0)("ApBk_PtNo"), "")
                    .Sacode = _dtAppInfo.Rows(0)("ApBk_PtSalutationCode")
                    If (.PtNo.Trim().Length > 0) Then
                        Dim dt As DataTable = New PatientBLL().GetPatientById(.PtNo, "", "", "", "")
                        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 Then
                            .Ptname = dt.Rows(0)("PTC_PTNAME")
                            patname = .Ptname
                            ' Email and mobile from the patient record fill in only when the
                            ' caller passed blank values.
                            If (PatientEmail.Trim().Length = 0) Then PatientEmail = dt.Rows(0)("PTC_EMAIL").ToString().ToLower().Trim()
                            If (PatientMobile.Trim().Length = 0) Then PatientMobile = dt.Rows(0)("PTC_MOBILE").ToString().Trim()
                        End If
                    Else
                        Dim SalutaionDt As DataTable = New SalutationBLL().RetrieveAsDt()
                        Dim SaAlias As String = ""
                        If Not IsNothing(SalutaionDt) AndAlso SalutaionDt.Select("[SaCode]='" & .Sacode & "'").Count > 0 Then SaAlias = SalutaionDt.Select("[SaCode]='" & .Sacode & "'")(0)("SaAlias")
                        ' The salutation alias and one following space are stripped from the
                        ' booked name. For example, alias "Mr" and booked name "Mr A B" give "A
                        ' B".
                        .Ptname = _dtAppInfo.Rows(0)("ApBk_PtName").ToString().Replace(SaAlias & " ", "").ToString().Trim()
                        patname = .Ptname
                    End If
                    ' Gross is advance plus consultation, plus registration only for a new patient
                    ' or when fees were recalculated. With advance 100, consultation 500,
                    ' registration 50, an existing patient and an empty CallFrom, gross is 600.
                    ' The consultation discount is recorded separately in RPNDISAMT.
                    .RPMGROAMT = Val(advfee + confee + If(.PtNo.Trim().Length = 0 OrElse CallFrom <> "", Val(regfee), 0))
                    .RPNDISAMT = Val(disamount)
                    ' Net and card amounts are the paid Amount passed in, not a sum of the detail
                    ' lines.
                    .RPNNETAMT = Val(Amount)
                    .RPNCARD = Val(Amount)
                    .RpcCACR = "C"
                    .RpcEnt = "V"
                    .RpcType = "O"
                    .RPCPATIENT = "N"
                    .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                    .MultiHospitalCode = HospitalCode
                    .DO_CODE = _dtAppInfo.Rows(0)("ApBk_DoctorCode")
                    ' A detail line is added only when its fee code is non-empty. The AD, CN, RG
                    ' order here fixes their sequence numbers below.
                    If (advcode.Trim().Length > 0) Then
                        Dim _Dtorddetlmast As New PortalReceiptDetlDTO
                        With _Dtorddetlmast
                            .PD_CODE = advcode
                            .RPN_GROAMT = advfee
                            .RPN_NETAMT = advfee
                            .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                            .MultiHospitalCode = HospitalCode.Trim()
                            .DO_CODE = _dtAppInfo.Rows(0)("ApBk_DoctorCode")
                            .RPC_CACR = "C"
                            .RPC_CODE = "AD"
                        End With
                        _ReceiptDetlDto.Add(_Dtorddetlmast)
                    End If
                    If (concode.Trim().Length > 0) Then
                        Dim _Dtorddetlmast As New PortalReceiptDetlDTO
                        With _Dtorddetlmast
                            .PD_CODE = concode
                            .RPN_GROAMT = confee
                            .RPN_DISPER = Disperc
                            .RPN_DISAMT = disamount
                            ' The CN line keeps the undiscounted fee as gross, and the discount
                            ' percent, discount amount and net FNN separately.
                            .RPN_NETAMT = FNN
                            .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                            .MultiHospitalCode = HospitalCode.Trim()
                            .DO_CODE = _dtAppInfo.Rows(0)("ApBk_DoctorCode")
                            .RPC_CACR = "C"
                            .RPC_CODE = "CN"
                        End With
                        _ReceiptDetlDto.Add(_Dtorddetlmast)
                    End If
                    ' The registration line follows the same new-patient or recalculation rule as
                    ' the gross amount. For a recalculation it also needs a positive fee, and in
                    ' every case a non-empty code.
                    If ((.PtNo.Trim().Length = 0 OrElse (CallFrom <> "" AndAlso Val(regfee) > 0)) AndAlso regcode.Trim().Length > 0) Then
                        Dim _Dtorddetlmast As New PortalReceiptDetlDTO
                        With _Dtorddetlmast
                            .PD_CODE = regcode
                            .RPN_GROAMT = regfee
                            .RPN_NETAMT = regfee
                            .UserCode = _dtPortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")
                            .MultiHospitalCode = HospitalCode.Trim()
                            .DO_CODE = _dtAppInfo.Rows(0)("ApBk_DoctorCode")
                            .RPC_CACR = "C"
                            .RPC_CODE = "RG"
                        End With
                        _ReceiptDetlDto.Add(_Dtorddetlmast)
                    End If
                    ' Lines are numbered "001", "002", "003" in list order. When there is no
                    ' advance line, the consultation line becomes "001".
                    Dim Count As Integer = 1
                    For Each _DetlDto As PortalReceiptDetlDTO In _ReceiptDetlDto
                        _DetlDto.RPC_CNT = Count.ToString("000")
                        Count = Count + 1
                    Next
                    .LstDetlDto = _ReceiptDetlDto
                End With
                '\\Appointment Master
                Dim appmob As Object = If(IsDBNull(_dtAppInfo.Rows(0)("ApBk_PtMobile")), "", _dtAppInfo.Rows(0)("ApBk_PtMobile"))
                ' The appointment update carries the gateway transaction reference and the raw
                ' response string, along with the booking's date, token, doctor and contact
                ' details.
                With _Dto
                    .ADCCANCEL = "N"
                    .BkSlno = BookingSlno
                    .MultiHospitalCode = HospitalCode.ToString().Trim()
                    .RefNumber = TransactionID.Trim().ToString()
                    .ResponseString = ResponseString.Trim()
                    _Gen.ConvertToDate(_dtAppInfo.Rows(0)("ApBk_CAppDate"), .AppDate, "dd/MM/yyyy")
                    .tokenNo = _dtAppInfo.Rows(0)("ApBk_AppToken")
                    If Not IsDBNull(_dtAppInfo.Rows(0)("ApBk_AppFrom")) Then
                        .Fromdate = _dtAppInfo.Rows(0)("ApBk_AppFrom")
                    Else
                        ' A null appointment start time is sent as DateTime.MinValue.
                        .Fromdate = DateTime.MinValue
                    End If
                    ' Mobile falls back to the booking's own mobile only when neither the caller
                    ' nor the patient record supplied one.
                    If (PatientMobile.Length = 0) Then
                        .Mobile = appmob.ToString()
                    Else
                        .Mobile = PatientMobile
                    End If
                    .Email = PatientEmail
                    .PatientName = patname
                    .PatientNumber = If(Not IsDBNull(_dtAppInfo.Rows(0)("ApBk_PtNo")), _dtAppInfo.Rows(0)("ApBk_PtNo"), "")
                    .DoCode = _dtAppInfo.Rows(0)("ApBk_DoctorCode")
                    ' ADCCONSULTFEE is set to "Y" only for a positive consultation fee; otherwise
                    ' the DTO's own value is left unchanged.
                    If (confee > 0.0) Then .ADCCONSULTFEE = "Y"
                End With

                Dim _Refnumber As String = ""
                ' The listed spellings of success and failure become "S" and "F". Any other status
                ' text is passed on unchanged.
                If Status = "SUCCESS" Or Status = "Success" Or Status = "success" Or Status = "S" Or Status = "s" Then
                    Status = "S"
                ElseIf Status = "FAILURE" Or Status = "Failure" Or Status = "failure" Or Status = "F" Or Status = "f" Then
                    Status = "F"
                End If
                Dim result = New Object()
                ' The status update can return a Boolean or another object. A non-Boolean result
                ' counts as success, and its text becomes the message.
                result = New PortalUserBLL().UpdateAppointmentStatus(_Dto, _ReceiptMastDto, Status)

                If TypeOf result Is Boolean Then
                    If result = True Then
                        _info.Success = True
                        _info.ReturnMessage = "Appointment created successfully."
                        _info.AppointmentSerialId = BookingSlno
                    Else
                        _info.Success = False
                        _info.ReturnMessage = "Error on Creating Appointment."
                    End If
                Else
                    _info.Success = True
                    _info.ReturnMessage = result.ToString()
                    _info.AppointmentSerialId = BookingSlno
                End If
            Catch ex As Exception
                ' Rethrowing lets the outer Catch log the method name and request URL before
                ' turning the error into the returned message.
                Throw
            End Try
        Catch ex As Exception
            _Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _info.Success = False
            _info.ReturnMessage = ex.Message
        End Try
        Return _info
    End Function
    ''' <summary>
    ''' Web method that checks the caller's authorization and requires a non-blank MRD number. It
    ''' records the hospital code in the session, normalizes the MRD number and delegates to
    ''' ValidateMRD. Any failure is logged and returned as Success False with the exception text.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function PatientMRDValidation(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal MrdNumber As String, ByVal UserName As String) As AppointmentInfo
        Dim _Gen As New GenFunction
        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            If MrdNumber.Trim.Length = 0 Then
                Throw New Exception("MRD Number should not be Blank.")
            End If
            ' The "HoCode" session entry needs EnableSession on this method, and later calls in
            ' the same session can read it.
            HttpContext.Current.Session.Add("HoCode", HospitalCode)
            ' An MRD number whose trimmed length is exactly 10 is used as given. Any other length,
            ' such as "1234", is first passed through PatientBLL.PatientNumberConvert.
            If MrdNumber.Trim.Length <> 10 Then MrdNumber = New PatientBLL().PatientNumberConvert(MrdNumber)
            Return ValidateMRD(HospitalCode, MrdNumber)
        Catch ex As Exception
            _Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim _info As New AppointmentInfo
            _info.Success = False
            _info.ReturnMessage = ex.Message
            Return _info
        End Try
    End Function

    ''' <summary>
    ''' Web method that works like PatientMRDValidation but also needs a mobile number or date of
    ''' birth; either one is enough. It passes both, in the order mobile then date of birth, to
    ''' ValidateMRDWithDobORMobileNumber. The MRD number is converted before the mobile and date
    ''' check, so a missing mobile and date is reported only after conversion.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function MRDValidationWithDOBOrMobileNo(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal MrdNumber As String, ByVal Dob As String, ByVal Mobile As String, ByVal UserName As String) As AppointmentInfo
        Dim _Gen As New GenFunction
        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            If MrdNumber.Trim.Length = 0 Then
                Throw New Exception("MRD Number should be Mandatory.")
            End If
            HttpContext.Current.Session.Add("HoCode", HospitalCode)
            If MrdNumber.Trim.Length <> 10 Then MrdNumber = New PatientBLL().PatientNumberConvert(MrdNumber)
            If Mobile.Trim.Length = 0 AndAlso Dob.Trim.Length = 0 Then
                Throw New Exception("Mobile Number or DOB is Mandatory.")
            End If
            Return ValidateMRDWithDobORMobileNumber(HospitalCode, MrdNumber, Mobile, Dob)
        Catch ex As Exception
            ' Errors are logged with the method name and request URL, then returned as Success
            ' False with the exception text rather than raised as a SOAP fault.
            _Gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim _info As New AppointmentInfo
            _info.Success = False
            _info.ReturnMessage = ex.Message
            Return _info
        End Try
    End Function
End Class

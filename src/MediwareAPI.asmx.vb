' Serves a session-enabled ASMX web service for patient-portal appointment booking: doctor
' availability for a day, availability with applicable fees, creating an appointment, and finding
' a patient's MRD number. Each public method first checks the authorisation ID against the user
' name with CheckAuthorizationID. The booking methods then store the hospital code in
' Session("HoCode") before reading hospital settings. Those settings choose between time-slot
' helpers and token helpers. Exceptions are logged with the method name and raw URL, then returned
' as a result object with Success False and the message, so the caller never receives a SOAP
' fault. AppToken_DayView works out token availability by excluding hospital holidays, doctor
' leave sessions and blocked token ranges.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Web.Configuration
Imports System.Web.Script.Serialization
Imports paytm
Imports MCPG.CCA.Util
Imports Razorpay.Api

<System.Web.Services.WebService(Namespace:="http://tempuri.org/")>
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<ScriptService()>
Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' WebMethod(True) turns on session state for this call. The method needs it because it writes
    ''' Session("HoCode") below; without session state, HttpContext.Current.Session would be
    ''' Nothing.
    ''' </summary>
    <WebMethod(True)> _
    Public Function GetAppAvailability(AuthorisationID As String, BookingDate As String, HospitalCode As String, DoctorCode As String, UserName As String) As AppAvailability
        Dim G As New GenFunction
        Try

            ' A failed check throws, so the Catch block turns it into a failure result whose
            ' message is "Invalid Authorisation ID.".
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            Dim AppointmentBLL As New AppointmentBLL
            Dim HSD As New HospitalSettingsDto
            Dim SettingsBLL As New SettingsBLL
            ' The hospital code is written to the session before GetHospitalSettings is called,
            ' and every booking method keeps this order.
            System.Web.HttpContext.Current.Session("HoCode") = HospitalCode
            HSD = SettingsBLL.GetHospitalSettings

            'Code To Find Availability 
            If HSD.AppointmentMode = HospitalSettingsDto.AppointmentModes.AppontmentByTime Then

                ' Left(UserName.Trim, 2) passes the first two characters of the user name as the
                ' advance-booking source; for example, "PP123" becomes "PP", and a one-character
                ' name is passed whole. The token view uses this value to count portal
                ' appointments made from that source.
                Return AppDayView(BookingDate, HospitalCode, DoctorCode, Left(UserName.Trim, 2))

            Else

                Return AppToken_DayView(BookingDate, HospitalCode, DoctorCode, Left(UserName.Trim, 2))

            End If

        Catch ex As Exception
            ' Every exception, including the authorisation failure, ends here, is logged, and
            ' comes back as an AppAvailability with Success False and the exception text.
            G.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Dim APavail As New AppAvailability
            APavail.Success = False
            APavail.ReturnMessage = ex.Message
            Return APavail
        End Try
    End Function

    <WebMethod(True)> _
    Public Function GetAppAvailabilityWithFee(AuthorisationID As String, BookingDate As String, HospitalCode As String, PatientID As String, DoctorCode As String, UserName As String) As AppAvailability
        Dim G As New GenFunction
        Dim AppAvailObj As New AppAvailability
        Try

            ' This method reports the same authorisation failure as "Invalid Credentials." rather
            ' than "Invalid Authorisation ID.".
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Credentials.")
            End If

            Dim ApplicableFee As New ApplicableFees
            Dim AppointmentBLL As New AppointmentBLL
            Dim HSD As New HospitalSettingsDto
            Dim SettingsBLL As New SettingsBLL

            System.Web.HttpContext.Current.Session("HoCode") = HospitalCode

            HSD = SettingsBLL.GetHospitalSettings

            'Code To Find Availability 
            If HSD.AppointmentMode = HospitalSettingsDto.AppointmentModes.AppontmentByTime Then

                AppAvailObj = AppDayView(BookingDate, HospitalCode, DoctorCode, Left(UserName.Trim, 2))

            Else

                ' In token mode this variant calls AppToken_NextAvailableDayView, while
                ' GetAppAvailability calls AppToken_DayView.
                AppAvailObj = AppToken_NextAvailableDayView(BookingDate, HospitalCode, DoctorCode, Left(UserName.Trim, 2))

            End If

            'COdE TO Find Fee
            Dim PatientBLL As New PatientBLL
            Dim PatientDTO As New PatientDto
            Dim AppFeeCalcDTO As New AppFeeCalcDTO
            Dim Criteria As New Criteria

            ' Non-empty IDs whose trimmed length is not 10 go through PatientNumberConvert;
            ' appending "" turns a Nothing result into an empty string. Empty IDs are left alone,
            ' so the anonymous-patient branch below applies to them.
            If PatientID.Trim.Length <> 10 And PatientID.Trim.Length > 0 Then
                PatientID = New PatientBLL().PatientNumberConvert(PatientID) & ""
            End If

            Dim RequiredDate As DateTime
            ' The fee date falls back to today when the booking date is empty or not in exact
            ' dd/MM/yyyy form.
            If BookingDate = "" Then
                RequiredDate = Date.Today
            ElseIf Not G.ConvertToDate(BookingDate, RequiredDate, "dd/MM/yyyy") Then
                RequiredDate = Date.Today
            End If

            ' With an ID, the first record matching PtNo is used. Without one, a placeholder
            ' patient with an empty PtNo and today's renew date stands in, so fees are still
            ' calculated.
            If PatientID.Length > 0 Then
                Criteria.Add("PtNo", "=", PatientID)
                PatientDTO = PatientBLL.Retrieve(Criteria)(0)
            Else
                PatientDTO = New PatientDto
                PatientDTO.PtNo = ""
                PatientDTO.PtdRenewDate = Date.Today
            End If

            ' This covers a lookup whose first element is Nothing, giving it the same placeholder
            ' patient.
            If IsNothing(PatientDTO) = True Then
                PatientDTO = New PatientDto
                PatientDTO.PtNo = ""
                PatientDTO.PtdRenewDate = Date.Today 'ptNo = "" for Fee calculation and Session by Role
            End If

            PatientDTO.MultiHospitalCode = HospitalCode

            AppFeeCalcDTO.RequiredDate = RequiredDate
            AppFeeCalcDTO.Doctor = DoctorCode

            ' Fees are requested for the portal channel ("PATIENTPORTAL") with the "D" option, for
            ' the chosen doctor and date.
            Dim FeeFromDB As DataTable = New AppointmentBLL().GetFeesForPatient(PatientDTO, AppFeeCalcDTO, "PATIENTPORTAL", "D")
            'End Code To Find FEE
            If Not IsNothing(FeeFromDB) AndAlso FeeFromDB.Rows.Count > 0 Then
                For F = 0 To FeeFromDB.Rows.Count - 1
                    ' Rows are sorted by TYP: "RN" is the registration fee, "CN" is the
                    ' consultation fee, and any other type is the booking fee. If several rows
                    ' share a kind, the last row wins.
                    If FeeFromDB.Rows(F)("TYP").ToString = "RN" Then
                        ApplicableFee.RegistrationFee = FeeFromDB.Rows(F)("FEE").ToString
                    ElseIf FeeFromDB.Rows(F)("TYP").ToString = "CN" Then
                        ' FeesColumn holds two comma-separated numbers. Their product divided by
                        ' 100 is subtracted from FEE; for example, FEE 500 with "10,500" gives 500
                        ' - (10*500)/100 = 450. An empty part counts as 0, which removes the
                        ' discount.
                        Dim DiscountPercentage() As String = FeeFromDB.Rows(F)("FeesColumn").Split(",")
                        If DiscountPercentage(0) = "" Then
                            DiscountPercentage(0) = "0"
                        End If
                        If DiscountPercentage(1) = "" Then
                            DiscountPercentage(1) = "0"
                        End If
                        Dim fee As Decimal = FeeFromDB.Rows(F)("FEE") - (Convert.ToDecimal(DiscountPercentage(0)) * Convert.ToDecimal(DiscountPercentage(1))) / 100
                        ApplicableFee.ConsultationFee = fee.ToString
                    Else
                        ApplicableFee.BookingFee = FeeFromDB.Rows(F)("FEE").ToString
                    End If
                Next
            Else
                ' Finding no fee rows only sets a message and leaves Success as the availability
                ' call set it.
                AppAvailObj.ReturnMessage = "Could not find any fee for the patient"
            End If


            ' Exactly one ApplicableFees entry is added, even when no fee rows were found, in
            ' which case its fields are left unset.
            AppAvailObj.Fees.Add(ApplicableFee)
            Return AppAvailObj

        Catch ex As Exception
            G.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            AppAvailObj.Success = False
            AppAvailObj.ReturnMessage = ex.Message
            Return AppAvailObj
        End Try
    End Function

    <WebMethod(True)> _
    Public Function CreateAppointment(AuthorisationID As String, BookingDate As String, HospitalCode As String, DoctorCode As String, SessionCode As String, PatientID As String, SlotTime As String, Token As String, UserName As String, IsNewUser As String, PortalUserCode As String, PortalUserMemberSlno As String) As AppointmentInfo
        Dim G As New GenFunction
        Try

            ' The user name must be non-empty because it feeds both the authorisation check and
            ' the two-character source code passed to the save helpers.
            If UserName.Trim.Length = 0 Then
                Throw New Exception("Invalid User Name.")
            End If

            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            System.Web.HttpContext.Current.Session("HoCode") = HospitalCode

            ' Unlike the fee method, even an empty ID is sent through PatientNumberConvert here.
            If PatientID.Trim.Length <> 10 Then
                PatientID = New PatientBLL().PatientNumberConvert(PatientID) & ""
            End If

            Dim AppointmentBLL As New AppointmentBLL
            Dim dtAllowRegistration As DataTable
            Dim HSD As New HospitalSettingsDto
            Dim SettingsBLL As New SettingsBLL

            HSD = SettingsBLL.GetHospitalSettings

            ' PSC_ALLOWREGISTRATION comes from the portal parameters for the hospital. It stays
            ' "N" when there is no row or the column is DBNull.
            dtAllowRegistration = New PortalUserBLL().GetAppParameterforAPI(HospitalCode)
            Dim AllowRegistrationValue As String = "N"
            If Not IsNothing(dtAllowRegistration) AndAlso dtAllowRegistration.Rows.Count > 0 Then
                If Not IsDBNull(dtAllowRegistration.Rows(0)("PSC_ALLOWREGISTRATION")) Then
                    AllowRegistrationValue = dtAllowRegistration.Rows(0)("PSC_ALLOWREGISTRATION")
                End If
            End If

            ' Only the exact value "N" blocks a booking without a patient number; any other value
            ' lets a blank patient ID through.
            If AllowRegistrationValue = "N" AndAlso PatientID.Trim.Length = 0 Then
                Throw New Exception("Appointment Without Valid MRD Number Not Enabled.")
            End If
            'Code To Create Appointment From Here 

            If HSD.AppointmentMode = HospitalSettingsDto.AppointmentModes.AppontmentByTime Then

                ' Time mode passes SlotTime and Token to the save helper, while token mode passes
                ' neither.
                Return SaveAppointment_Time(BookingDate, HospitalCode, DoctorCode, SessionCode, PatientID, SlotTime, Token, Left(UserName.Trim, 2), IsNewUser, PortalUserCode, PortalUserMemberSlno)

            Else

                Return SaveAppointment_Token(BookingDate, HospitalCode, DoctorCode, SessionCode, PatientID, Left(UserName.Trim, 2), IsNewUser, PortalUserCode, PortalUserMemberSlno)
            End If

        Catch ex As Exception
            G.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            ' A second log entry records the URL on its own, after the combined exception entry.
            G.AddToLogFile("Url: " & HttpContext.Current.Request.RawUrl)
            Dim AppInfo As New AppointmentInfo
            AppInfo.Success = False
            AppInfo.ReturnMessage = ex.Message
            Return AppInfo
        End Try
    End Function


    <WebMethod(True)> _
    Public Function FindMRDNumber(AuthorisationID As String, UserName As String, Name As String, DateOfBirth As String, MobileNumber As String) As MRDInfo
        Dim G As New GenFunction

        Try
            ' Checks run in order: authorisation, name, date of birth, date format, mobile number.
            ' The first one that fails decides the returned message.
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            If Name.Trim.Length = 0 Then
                Throw New Exception("Name is Mandatory.")
            End If

            If DateOfBirth.Trim.Length = 0 Then
                Throw New Exception("Date Of Birth is Mandatory.")
            End If

            Dim dtDOB As DateTime
            ' The date of birth must parse in exact dd/MM/yyyy form, for example "05/03/1980".
            If G.ConvertToDate(DateOfBirth.Trim, dtDOB, "dd/MM/yyyy") = False Then
                Throw New Exception("Invalid Date of Birth")
            End If

            ' Only the trimmed length of the mobile number is checked: it must be exactly 10
            ' characters, and its characters are not checked.
            If MobileNumber.Trim.Length <> 10 Then
                Throw New Exception("Invalid Mobile Number.")
            End If

            ' The search receives the parsed date, while the name and mobile number are passed as
            ' received.
            Return ValidatePTWithNameDobMobile(Name, dtDOB, MobileNumber)

        Catch ex As Exception
            G.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Dim MRDInfo As New MRDInfo
            MRDInfo.Success = False
            MRDInfo.ReturnMessage = ex.Message
            Return MRDInfo
        End Try


    End Function

#Region "Private Methods"

    ''' <summary>
    ''' Builds, for one doctor and date, a list of that doctor's sessions at the hospital with how
    ''' many tokens the portal can still book in each. Failure results explain holidays, no
    ''' consultation, no sessions or no tokens.
    ''' </summary>
    Private Shared Function AppToken_DayView(BookingDate As String, HospitalCode As String, DoctorCode As String, AdvFrom As String) As AppAvailability
        Dim Sched As New ScheduleBLL
        Dim AppBll As New AppointmentBLL
        Dim G As New GenFunction
        Dim requireddate As DateTime
        Dim ExcludeAppClinic As Boolean
        Dim DocBll As New DoctorBLL
        Dim AppBlkbll As New AppBlockBLL
        Dim dtBlock As New DataTable
        Dim Total As Integer = 0
        Dim apptcount As Integer = 0
        Dim apiavail As New AppAvailability
        Try
            ' An empty or unparseable date becomes today, so the result may describe today rather
            ' than the requested day.
            If BookingDate = "" Then
                requireddate = Date.Today
            ElseIf G.ConvertToDate(BookingDate, requireddate, "dd/MM/yyyy") = False Then
                requireddate = Date.Today
            End If

            ' Leave, holidays and slot blocks are all loaded before any decision, and the block
            ' query covers only the single required date.
            Dim dtdoctorleave As DataTable = New AppointmentBLL().GetDoctorsLeaveFortheDay(DoctorCode, requireddate, HospitalCode.Trim)

            Dim dtholiday As DataTable = New AppointmentBLL().GetHospitalHolidays(HospitalCode.Trim)

            Dim strHolidayComnt As String = ""
            dtBlock = AppBlkbll.GetAppSlotBlockingForDoctor(HospitalCode, DoctorCode, requireddate, requireddate)

            Dim bIsHoliday As Boolean = False

            ' Each holiday date is formatted as dd/MM/yyyy and parsed back, which drops any time
            ' part, then compared exactly with the required date. The first match stops the loop
            ' and keeps its description.
            If Not IsNothing(dtholiday) AndAlso dtholiday.Rows.Count > 0 Then
                For Each dr As DataRow In dtholiday.Rows
                    Dim strDate As String = G.GetDateString(dr("HOD_DATE"), "dd/MM/yyyy")
                    Dim dOfficial As Date
                    G.ConvertToDate(strDate, dOfficial, "dd/MM/yyyy")
                    If Date.Compare(requireddate, dOfficial) = 0 Then
                        bIsHoliday = True
                        strHolidayComnt = If(Not IsDBNull(dr("HOC_DESC")), dr("HOC_DESC"), "")
                        Exit For
                    End If
                Next
            End If

            ' A holiday returns at once, so DoctorCode and BookingDate are not filled on this
            ' path.
            If bIsHoliday Then
                apiavail.Success = False
                apiavail.ReturnMessage = "Hospital Holiday-" & strHolidayComnt.Trim()
                Return apiavail
            Else
                ' Sessions are examined only when the doctor has a consultation on that date at
                ' this hospital.
                If DoctorHaveConsultation(DoctorCode, requireddate, HospitalCode) Then


                    Dim portalBll As New PortalUserBLL
                    Dim TTSessionWise As DataTable = portalBll.GetDoctorSessions(DoctorCode, HospitalCode)
                    ' The doctor's sessions are narrowed to rows whose SSC_MHCODE equals the
                    ' trimmed hospital code.
                    Dim drw() As DataRow = TTSessionWise.Select("[SSC_MHCODE]='" & HospitalCode.Trim & "'")
                    If Not IsNothing(drw) Then
                        If drw.Count > 0 Then
                            For Each SessionDr As DataRow In drw
                                ' A session with a leave row for this doctor is skipped. The flag
                                ' is cleared before Continue For, so the next session starts
                                ' unmarked.
                                If dtdoctorleave.Rows.Count > 0 Then
                                    Dim drsessionleave() As DataRow
                                    drsessionleave = dtdoctorleave.Select("[DO_CODE]='" & DoctorCode & "' AND [CS_CODE]='" & SessionDr("CS_CODE") & "'")
                                    If drsessionleave.Count > 0 Then
                                        ExcludeAppClinic = True
                                    End If
                                End If

                                If ExcludeAppClinic = True Then
                                    ExcludeAppClinic = False
                                    Continue For
                                Else
                                    ' This is the count of appointments already booked in the
                                    ' session on that date, from any source.
                                    apptcount = New PortalUserBLL().GetAppointmentCountForToken(SessionDr("CS_CODE"), requireddate, DoctorCode)
                                    Dim strfilterExpr As String = ""
                                    strfilterExpr = "[AB_DoctorCode]='" & DoctorCode & "' "
                                    strfilterExpr = strfilterExpr & "and [AB_SessionCode]='" & SessionDr("CS_CODE") & "'"

                                    ' Total is reset for each session. It sums each blocked range
                                    ' inclusively; for example, blocks 5–8 and 12–12 give 4 + 1 =
                                    ' 5 blocked tokens.
                                    Total = 0
                                    Dim drTalday() As DataRow = dtBlock.Select(strfilterExpr)
                                    If drTalday.Count > 0 Then
                                        For Each r As DataRow In drTalday
                                            Total = Total + Val(r("APN_TOTOKEN") & "") - Val(r("APN_FROMTOKEN") & "") + 1
                                        Next
                                    End If
                                    Dim TotalTokens As Object
                                    ' Session capacity is the session's Total column minus the
                                    ' blocked tokens, with DBNull treated as 0.
                                    TotalTokens = If(IsDBNull(SessionDr("Total")), 0, SessionDr("Total"))
                                    TotalTokens = TotalTokens - Total
                                    Dim InetTokens As Object
                                    ' The internet quota SSN_INETTOKEN is the most the portal may
                                    ' book; DBNull counts as 0, which makes the session
                                    ' unavailable.
                                    InetTokens = IIf(IsDBNull(SessionDr("SSN_INETTOKEN")), 0, SessionDr("SSN_INETTOKEN"))
                                    Dim AdvStep As Object
                                    AdvStep = IIf(IsDBNull(SessionDr("SSN_ADVSTEP")), 0, SessionDr("SSN_ADVSTEP"))
                                    Dim Start As Object
                                    Start = IIf(IsDBNull(SessionDr("SSN_INETSTART")), 0, SessionDr("SSN_INETSTART"))
                                    ' Only appointments made from the AdvFrom source count against
                                    ' the internet quota.
                                    Dim apptcount_1 As Integer = New PortalUserBLL().GetPortalAppointmentCount_Token(requireddate, SessionDr("CS_CODE"), HospitalCode, DoctorCode, AdvFrom)

                                    ' A session is listed only when it has both overall capacity
                                    ' and internet quota left, and it offers the smaller of the
                                    ' two. For example, capacity 40 - 5 blocked = 35 with 20
                                    ' booked leaves 15, and a quota of 10 with 4 portal bookings
                                    ' leaves 6, so 6 tokens are offered.
                                    If (apptcount < TotalTokens AndAlso InetTokens > apptcount_1) Then
                                        Dim tokentodisp = TotalTokens - apptcount
                                        Dim alowadvstep = InetTokens - apptcount_1
                                        If tokentodisp < alowadvstep Then
                                            alowadvstep = tokentodisp
                                        End If

                                        Dim NoOfToken = alowadvstep

                                        Dim objAvailTokens As New AvailableTokens
                                        objAvailTokens.SessionCode = SessionDr("CS_CODE")
                                        objAvailTokens.SessionName = SessionDr("CSC_DESC")
                                        objAvailTokens.NoOfTokens = NoOfToken
                                        apiavail.TokenList.Add(objAvailTokens)

                                    End If


                                End If

                            Next

                            ' Success means at least one session was listed.
                            If apiavail.TokenList.Count > 0 Then
                                apiavail.Success = True
                            Else
                                apiavail.Success = False
                                apiavail.ReturnMessage = " There is no Tokens available for the day."
                            End If
                        Else
                            ' This is the path when the doctor has no session rows for this
                            ' hospital.
                            apiavail.Success = False
                            apiavail.ReturnMessage = " Doctor doesn't have a Session to take appointment."
                        End If
                    End If

                Else
                    apiavail.Success = False
                    apiavail.ReturnMessage = " Doctor doesn't have consultation for the date."
                End If

            End If

            ' Every path that is not a holiday fills these fields, echoing the date actually used
            ' in dd/MM/yyyy form.
            apiavail.DoctorCode = DoctorCode
            apiavail.BookingDate = G.GetDateString(requireddate, "dd/MM/yyyy")

            Return apiavail
        Catch ex As Exception
            ' Unlike the public methods, the caller gets a fixed message here rather than the
            ' exception text, which goes only to the log.
            G.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            apiavail.Success = False
            apiavail.ReturnMessage = "Error occured while getting availability."
            Return apiavail
        End Try
    End Function



#End Region

End Class

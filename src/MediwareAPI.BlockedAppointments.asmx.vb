Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Web
Imports System.IO
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Lists every MultiHospitalBLL row whose Active is "Y"; no parameter narrows the list. Each
    ''' row becomes one HospitalList entry, so Success is True whenever at least one row comes back.
    ''' An empty table or a Nothing table throws, and the catch turns that into Success False with
    ''' "No Data found" or "Error in Fetching Hospitals" as ReturnMessage.
    ''' </summary>
    Private Shared Function HospitalList() As HospitalInfo
        Dim I As New GenFunction
        Dim PtExists As Boolean = False
        Dim HoInfo As New HospitalInfo
        Dim ErrString As String = ""
        Dim ListHospital As New List(Of HospitalList)
        Try
            Dim Cri As New Criteria
            Dim HoBll As Domain.MultiHospitalBLL
            Dim dtHoList As New DataTable
            Cri.Clear()
            Cri.Add("Active", "=", "Y", "")
            HoBll = New Domain.MultiHospitalBLL
            dtHoList = HoBll.RetrieveAsDt(Cri)
            If Not IsNothing(dtHoList) Then
                If dtHoList.Rows.Count > 0 Then
                    For Each dr As DataRow In dtHoList.Rows
                        ' Address is rebuilt for each row. Each non-null part gets a trailing ","
                        ' with no space between parts. For example, "12 Main St" and "Town" with
                        ' the other two parts null give "12 Main St,Town," before the trim below.
                        ' A row with all four parts null leaves "".
                        Dim Address As String = ""
                        Dim hospital As New HospitalList
                        With hospital
                            .HospitalCode = dr("MH_Code").ToString
                            .HospitalName = dr("MultiHospitalName").ToString
                            .HospitalShortCode = dr("MultiHospitalAlias").ToString
                            If Not IsDBNull(dr("MultiAddress1")) Then
                                Address = dr("MultiAddress1") & ","
                            End If
                            If Not IsDBNull(dr("MultiAddress2")) Then
                                Address = Address & dr("MultiAddress2") & ","
                            End If
                            If Not IsDBNull(dr("MultiAddress3")) Then
                                Address = Address & dr("MultiAddress3") & ","
                            End If
                            If Not IsDBNull(dr("MultiAddress4")) Then
                                Address = Address & dr("MultiAddress4") & ","
                            End If
                            ' Only trailing characters are removed, so commas or spaces inside or
                            ' between the parts stay as written.
                            Address = Address.TrimEnd(New Char() {" ", " ", ","}) 'trim the trailing comma and whitespace
                            .HospitalAddress = Address
                            ' Phone, email and web are left unset when their column is null,
                            ' rather than being set to "".
                            If Not IsDBNull(dr("MultiPhone")) Then
                                .HospitalPhone = dr("MultiPhone")
                            End If
                            If Not IsDBNull(dr("MultiEmail")) Then
                                .HospitalEmail = dr("MultiEmail")
                            End If

                            If Not IsDBNull(dr("MultiWeb")) Then
                                .HospitalWeb = dr("MultiWeb")
                            End If

                        End With
                        ListHospital.Add(hospital)
                    Next
                    If ListHospital.Count > 0 Then
                        PtExists = True
                        ErrString = "Success"
                    Else
                        PtExists = False
                        ErrString = "Failure"
                    End If
                Else
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Hospitals")
            End If
            HoInfo.Success = PtExists
            HoInfo.ReturnMessage = ErrString
            HoInfo.HospitalInfoList = ListHospital
            Return HoInfo
        Catch ex As Exception
            ' The deliberate throws above and any other failure end here. The method name, the
            ' message and the request's raw URL are logged, and the exception text becomes
            ' ReturnMessage, so clients see "No Data found" as the failure reason.
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            HoInfo.Success = False
            HoInfo.ReturnMessage = ex.Message
            Return HoInfo
        End Try
    End Function
    ''' <summary>
    ''' Reads SpecialityBLL rows with Active "Y" as the only criterion and maps SpCode, SpName and
    ''' SpShortName into SpecilaityData entries. It follows the HospitalList pattern: an empty or
    ''' Nothing table throws, and the catch returns Success False with that message. Here the
    ''' success reply is returned inside the rows branch.
    ''' </summary>
    Private Shared Function SpecialityInfo(ByVal HospitalCode As String) As SpecialityInfo
        Dim I As New GenFunction
        Dim PtExists As Boolean = False
        Dim ReturnList As New SpecialityInfo
        Dim ErrString As String = ""
        Dim ListSpecialityData As New List(Of SpecilaityData)
        Try
            Dim dtSpeciality As New DataTable
            Dim Cri As New Criteria
            Dim SpcBll As Domain.SpecialityBLL
            Cri.Clear()
            Cri.Add("Active", "=", "Y", "")
            SpcBll = New Domain.SpecialityBLL
            dtSpeciality = SpcBll.RetrieveAsDt(Cri)
            If Not IsNothing(dtSpeciality) Then
                If dtSpeciality.Rows.Count > 0 Then
                    For Each dr As DataRow In dtSpeciality.Rows
                        Dim Specialty As New SpecilaityData
                        With Specialty
                            .SpecialityCode = dr("SpCode")
                            .SpecialityName = dr("SpName")
                            .SpecialityShortCode = dr("SpShortName")
                        End With
                        ListSpecialityData.Add(Specialty)
                    Next
                    If ListSpecialityData.Count > 0 Then
                        PtExists = True
                        ErrString = "Success"
                    Else
                        PtExists = False
                        ErrString = "Failure"
                    End If
                    ReturnList.Success = PtExists
                    ReturnList.ReturnMessage = ErrString
                    ReturnList.SpecialityInfoList = ListSpecialityData
                    Return ReturnList
                Else
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Speciality")
            End If
        Catch ex As Exception
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ReturnList.Success = False
            ReturnList.ReturnMessage = ex.Message
            Return ReturnList
        End Try
    End Function
    ''' <summary>
    ''' The filtering by hospital, doctor and speciality code is left to GetDoctorListForAPI, so how
    ''' an empty code is treated depends on that method. Each returned row becomes one DoctorDetails
    ''' entry. An empty result is reported as "No Data found" through the catch.
    ''' </summary>
    Private Shared Function DoctorDetailsList(ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal SpecialtyCode As String) As DoctorInfo
        Dim I As New GenFunction
        Dim PtExists As Boolean = False
        Dim ReturnList As New DoctorInfo
        Dim ErrString As String = ""
        Dim ListDoctors As New List(Of DoctorDetails)
        Try
            Dim Dttable As New DataTable
            Dttable = New AppointmentBLL().GetDoctorListForAPI(HospitalCode, DoctorCode, SpecialtyCode)
            If Not IsNothing(Dttable) Then
                If Dttable.Rows.Count > 0 Then
                    For Each dr As DataRow In Dttable.Rows
                        Dim Doctor As New DoctorDetails
                        With Doctor
                            .DoctorCode = dr("DO_CODE")
                            .DoctorName = dr("DOC_NAME")
                            .DoctorShortName = dr("DOC_ALIAS")
                            ' A doctor whose speciality columns are null is still listed, with ""
                            ' as the speciality code and name.
                            .SpecialityCode = If(Not IsDBNull(dr("SP_CODE")), dr("SP_CODE"), "")
                            .SpecialityName = If(Not IsDBNull(dr("SPC_DESC")), dr("SPC_DESC"), "")
                        End With
                        ListDoctors.Add(Doctor)
                    Next
                    If ListDoctors.Count > 0 Then
                        PtExists = True
                        ErrString = "Success"
                    Else
                        PtExists = False
                        ErrString = "Failure"
                    End If
                    ReturnList.Success = PtExists
                    ReturnList.ReturnMessage = ErrString
                    ReturnList.DoctorInfoList = ListDoctors
                    Return ReturnList
                Else
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Doctors")
            End If
        Catch ex As Exception
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ReturnList.Success = False
            ReturnList.ReturnMessage = ex.Message
            Return ReturnList
        End Try
    End Function

#Region "BlockAppointment"

    ''' <summary>
    ''' WebMethod(True) turns on ASP.NET session for this method, which the Session("HoCode") write
    ''' below needs. The steps run in this order: user name check, hospital code into session,
    ''' patient id normalisation, authorisation check, registration setting, then the save.
    ''' </summary>
    <WebMethod(True)>
    Public Function CreateBlockedAppointment(ByVal AuthorisationID As String, ByVal BookingDate As String, ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal SessionCode As String, ByVal PatientID As String, ByVal SlotTime As String, ByVal Token As String, ByVal UserName As String, ByVal IsNewUser As String, ByVal PortalUserCode As String, ByVal PortalUserMemberSlno As String) As AppointmentInfo
        Dim I As New GenFunction
        Try
            If UserName.Trim.Length = 0 Then
                Throw New Exception("Invalid User Name.")
            End If
            HttpContext.Current.Session("HoCode") = HospitalCode
            ' Any id whose trimmed length is not exactly 10, including an empty one, goes through
            ' PatientNumberConvert. Appending "" turns a Nothing result into "". A 10-character id
            ' is used as given.
            If PatientID.Trim.Length <> 10 Then
                PatientID = New PatientBLL().PatientNumberConvert(PatientID) & ""
            End If
            Dim Validate As Boolean
            ' CheckAuthorizationID checks the id together with UserName. A False result becomes
            ' the thrown "Invalid Authorisation ID.", which the catch returns as ReturnMessage.
            Validate = CheckAuthorizationID(AuthorisationID, UserName)
            If Validate = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Dim MBL As New AppointmentBLL
            Dim dthospitalSettings As DataTable
            Dim Hospsettings As New HospitalSettingsDto
            Dim MBLsettings As New SettingsBLL
            Dim BLL As New Domain.PortalUserBLL
            ' PSC_ALLOWREGISTRATION starts at "N" and keeps it when the hospital has no parameter
            ' row or the column is null, so in those cases a patient id is required. Only the
            ' exact value "N" blocks an empty id; any other stored value lets it through.
            Dim PSC_ALLOWREGISTRATION As String = "N"
            dthospitalSettings = BLL.GetAppParameterforAPI(HospitalCode)
            If Not IsNothing(dthospitalSettings) Then
                If dthospitalSettings.Rows.Count > 0 Then
                    If Not IsDBNull(dthospitalSettings.Rows(0)("PSC_ALLOWREGISTRATION")) Then
                        PSC_ALLOWREGISTRATION = dthospitalSettings.Rows(0)("PSC_ALLOWREGISTRATION")
                    End If
                End If
            End If

            If PSC_ALLOWREGISTRATION = "N" AndAlso PatientID.Trim.Length = 0 Then
                Throw New Exception("Appointment Without Valid MRD Number Not Enabled")
            End If

            Hospsettings = MBLsettings.GetHospitalSettings()
            Dim AppInfo As New AppointmentInfo
            ' AppFrom is Left(UserName.Trim, 2), so "WEBPORTAL" gives "WE" and a one-character
            ' name is passed whole. The full UserName is passed as well for the cancel step.
            ' SaveBlockedAppointment_Token reports its own failures in the returned
            ' AppointmentInfo instead of throwing.
            AppInfo = SaveBlockedAppointment_Token(BookingDate, HospitalCode, DoctorCode, SessionCode, PatientID, SlotTime, Token, Left(UserName.Trim, 2), IsNewUser, PortalUserCode, PortalUserMemberSlno, UserName)
            Return AppInfo
        Catch ex As Exception
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim SavePaymentErrorInfo As New AppointmentInfo
            SavePaymentErrorInfo.Success = False
            SavePaymentErrorInfo.ReturnMessage = ex.Message

            Return SavePaymentErrorInfo
        End Try

    End Function
    ''' <summary>
    ''' Same flow as CreateBlockedAppointment, with two differences: authorisation is checked before
    ''' the session write, and an empty patient id stays empty instead of being converted.
    ''' PatientMobile and PatientEmail are passed on and, when not blank, replace the contact
    ''' details read from the patient record.
    ''' </summary>
    <WebMethod(True)>
    Public Function CreateBlockedAppointmentNew(ByVal AuthorisationID As String, ByVal BookingDate As String, ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal SessionCode As String, ByVal PatientID As String, ByVal SlotTime As String, ByVal Token As String, ByVal UserName As String, ByVal IsNewUser As String, ByVal PortalUserCode As String, ByVal PortalUserMemberSlno As String, ByVal PatientMobile As String, ByVal PatientEmail As String) As AppointmentInfo
        Dim I As New GenFunction
        Try
            If UserName.Trim.Length = 0 Then
                Throw New Exception("Invalid User Name.")
            End If
            Dim Validate As Boolean
            Validate = CheckAuthorizationID(AuthorisationID, UserName)
            If Validate = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            HttpContext.Current.Session("HoCode") = HospitalCode
            ' VB applies "=" before Not and Not before And, so this reads as "length is not 10 and
            ' length is above 0". An empty id and a 10-character id skip conversion, while a
            ' 6-character id is converted.
            If Not PatientID.Trim.Length = 10 And PatientID.Trim.Length > 0 Then
                PatientID = New PatientBLL().PatientNumberConvert(PatientID) & ""
            End If

            Dim MBL As New AppointmentBLL
            Dim dthospitalSettings As DataTable
            Dim Hospsettings As New HospitalSettingsDto
            Dim MBLsettings As New SettingsBLL
            Dim BLL As New Domain.PortalUserBLL
            Dim PSC_ALLOWREGISTRATION As String = "N"
            dthospitalSettings = BLL.GetAppParameterforAPI(HospitalCode)
            If Not IsNothing(dthospitalSettings) Then
                If dthospitalSettings.Rows.Count > 0 Then
                    If Not IsDBNull(dthospitalSettings.Rows(0)("PSC_ALLOWREGISTRATION")) Then
                        PSC_ALLOWREGISTRATION = dthospitalSettings.Rows(0)("PSC_ALLOWREGISTRATION")
                    End If
                End If
            End If
            If PSC_ALLOWREGISTRATION = "N" AndAlso PatientID.Trim.Length = 0 Then
                Throw New Exception("Appointment Without Valid MRD Number Not Enabled")
            End If
            Hospsettings = MBLsettings.GetHospitalSettings()
            Dim AppInfo As New AppointmentInfo
            AppInfo = SaveBlockedAppointment_Token(BookingDate, HospitalCode, DoctorCode, SessionCode, PatientID, SlotTime, Token, Left(UserName.Trim, 2), IsNewUser, PortalUserCode, PortalUserMemberSlno, UserName, PatientMobile, PatientEmail)
            Return AppInfo
        Catch ex As Exception
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim SavePaymentErrorInfo As New AppointmentInfo
            SavePaymentErrorInfo.Success = False
            SavePaymentErrorInfo.ReturnMessage = ex.Message
            Return SavePaymentErrorInfo
        End Try

    End Function
    ''' <summary>
    ''' Fills AppDto in this order: patient details, user code from portal settings, date and slot
    ''' or token depending on the hospital's appointment mode, then the fixed flags. It then creates
    ''' the appointment and calls CancelAppointment_slno on the new serial. Every failure is logged
    ''' and returned as Success False with the exception text, so callers receive a reply rather
    ''' than an exception.
    ''' </summary>
    Private Shared Function SaveBlockedAppointment_Token(ByVal BookingDate As String, ByVal HospitalCode As String, ByVal DoctorCode As String, ByVal SessionCode As String, ByVal PatientID As String, ByVal SlotTime As String, ByVal Token As String, ByVal AppFrom As String, ByVal IsNewUser As String, ByVal PortalUserCode As String, ByVal PortalUserMemberSlno As String, ByVal UserName As String, Optional ByVal PatientMobile As String = "", Optional ByVal PatientEmail As String = "") As AppointmentInfo
        Dim AppDto As New AppointmentDto()
        Dim I As New GenFunction()
        Dim AppointmentInfo As New AppointmentInfo
        Dim ViewSettingBll As New Domain.PortalUserBLL
        Try
            ' Only "N", in any case, means an existing patient looked up by PatientID. Any other
            ' IsNewUser value, including "", takes the portal-member path, which needs
            ' PortalUserCode and PortalUserMemberSlno to match a row.
            If IsNewUser.ToUpper = "N" Then
                If PatientID.Trim.Length > 0 Then
                    Dim dtPatient As DataTable
                    dtPatient = New Domain.PatientBLL().GetPatientById(PatientID.Trim, "", "", "", "")
                    If dtPatient.Rows.Count > 0 Then
                        AppDto.ApBk_PtNo = PatientID.ToString()
                        AppDto.ApBk_PtName = dtPatient.Rows(0)("PTC_PTNAME").ToString()
                        ' Mobile and email from the caller take priority over the record. Email is
                        ' lowercased either way, and the record's email is also trimmed.
                        If PatientMobile.Trim.Length > 0 Then
                            AppDto.ApBk_PtMobile = PatientMobile.Trim
                        Else
                            AppDto.ApBk_PtMobile = dtPatient.Rows(0)("PTC_MOBILE").ToString()
                        End If
                        If PatientEmail.Trim.Length > 0 Then
                            AppDto.ApBk_PtEmail = PatientEmail.Trim.ToLower
                        Else
                            AppDto.ApBk_PtEmail = dtPatient.Rows(0)("PTC_EMAIL").ToString().ToLower().Trim()
                        End If
                        AppDto.ApBk_PtPhone = dtPatient.Rows(0)("PTC_LOPHONE").ToString()
                        AppDto.ApBk_PtAddress = dtPatient.Rows(0)("PTC_LOADD1").ToString()
                        AppDto.ApBk_PtSalutationCode = dtPatient.Rows(0)("SalutationCode").ToString()
                    Else
                        Throw New Exception("Invalid Patient ID.")
                    End If
                Else
                    Throw New Exception("Invalid Patient ID.")
                End If
            Else
                Dim dtPortalPatients As DataTable
                ' PatientID is cleared, so ApBk_PtNo set further down is "" for a portal member,
                ' whatever id the caller sent.
                PatientID = ""
                Dim BLLPortalPt As New Domain.PortalUserBLL
                dtPortalPatients = BLLPortalPt.GetPortalPatientsData(PortalUserCode.ToString().Trim, PortalUserMemberSlno.Trim)
                If Not IsNothing(dtPortalPatients) Then
                    If dtPortalPatients.Rows.Count > 0 Then
                        AppDto.ApBk_PtName = dtPortalPatients.Rows(0)("PTC_NAME").ToString
                        AppDto.ApBk_PtMobile = dtPortalPatients.Rows(0)("PTC_MOBILE").ToString
                        AppDto.ApBk_PtPhone = dtPortalPatients.Rows(0)("PTC_LOPHONE").ToString
                        AppDto.ApBk_PtEmail = dtPortalPatients.Rows(0)("PTC_EMAIL").ToString
                        AppDto.ApBk_PtSalutationCode = If(IsDBNull(dtPortalPatients.Rows(0)("SA_CODE")), "", dtPortalPatients.Rows(0)("SA_CODE").ToString)
                        AppDto.ApBk_PtAddress = dtPortalPatients.Rows(0)("PTC_ADD1").ToString
                        ' The parse result is ignored. A birth date not in dd/MM/yyyy form leaves
                        ' AppBk_Dob at the minimum date, which is what ConvertToDate returns on a
                        ' mismatch.
                        I.ConvertToDate(dtPortalPatients.Rows(0)("PTD_DOB").ToString().Trim(), AppDto.AppBk_Dob, "dd/MM/yyyy")
                        AppDto.AppBk_Gender = dtPortalPatients.Rows(0)("PTC_SEX").ToString

                    Else
                        Throw New Exception("Invalid Member.")
                    End If
                Else
                    Throw New Exception("Invalid Member.")
                End If
            End If
            Dim dtPortalsettings As DataTable
            ' The first settings row's PSC_DEFPORTALUSCODE becomes the DTO's UserCode. Appending
            ' "" turns a null column into "", which the length check then rejects.
            dtPortalsettings = ViewSettingBll.GetPortalSettings("")
            If Not IsNothing(dtPortalsettings) Then
                If dtPortalsettings.Rows.Count > 0 Then
                    CType(AppDto, DTO).UserCode = dtPortalsettings.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                    If CType(AppDto, DTO).UserCode.Length = 0 Then
                        Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                    End If
                Else
                    Throw New Exception("Portal Settings is not available.")
                End If
            Else
                Throw New Exception("Portal Settings is not available.")
            End If
            Dim strDate As Date

            ' BookingDate must match dd/MM/yyyy exactly with invariant culture. A day or month
            ' without its leading zero fails and ends the call with "Invalid booking date.".
            If Not I.ConvertToDate(BookingDate, strDate, "dd/MM/yyyy") Then Throw New Exception("Invalid booking date.")
            AppDto.ApBk_AppDate = strDate
            Dim sets As New HospitalSettingsDto
            sets = New SettingsBLL().GetHospitalSettings()
            AppDto.ApBk_AppMode = sets.AppointmentMode
            Dim Date1 As Date
            Dim Date2 As Date
            ' In ClockTime mode, SessionCode fills ApBk_ScheduleSerial, and From and To are both
            ' parsed from the same text, so they are equal. SlotTime must be in "hh:mm tt" form,
            ' such as "09:30 AM"; any other form leaves both at the minimum date because the parse
            ' result is ignored. The caller's Token goes through Val, so "7" gives 7 and
            ' non-numeric text gives 0.
            If sets.AppointmentMode = HospitalSettingsDto.AppointmentModes.ClockTime Then
                AppDto.ApBk_ScheduleSerial = Trim(SessionCode)
                I.ConvertToTime(BookingDate & " " & SlotTime, Date1, "dd/MM/yyyy hh:mm tt")
                I.ConvertToTime(BookingDate & " " & SlotTime, Date2, "dd/MM/yyyy hh:mm tt")
                AppDto.ApBk_AppFrom = Date1
                AppDto.ApBk_AppTo = Date2
                AppDto.ApBk_AppToken = Val(Token)
            Else
                ' In the other modes, SessionCode fills ApBk_SessionCode and GenerateToken numbers
                ' the token for that date, doctor, session and hospital. The caller's Token and
                ' SlotTime are not used on this path.
                AppDto.ApBk_SessionCode = Trim(SessionCode)
                Dim nToken As Integer = ViewSettingBll.GenerateToken(strDate, DoctorCode.Trim(), SessionCode.Trim(), HospitalCode, "")
                AppDto.ApBk_AppToken = Val(nToken)
            End If
            AppDto.ApBk_AppHospitalCode = HospitalCode.ToString()
            AppDto.ApBk_AppArrivalMark = "N"
            AppDto.ApBk_AppCancel = "N"
            AppDto.ApBk_AppCancelRemark = ""
            ' For an existing patient this overwrites the number set earlier with the same id,
            ' trimmed. For a portal member it is "".
            AppDto.ApBk_PtNo = PatientID.ToString().Trim()
            AppDto.ApBk_DoctorCode = DoctorCode.ToString().Trim()
            AppDto.ApBk_LocalHospitalCode = HospitalCode.ToString()
            ' ApBk_AppUserCode takes the portal user's code, while the DTO's UserCode above holds
            ' the default user code from portal settings; these are two separate fields.
            AppDto.ApBk_AppUserCode = PortalUserCode
            AppDto.ApBk_AppStandBy = "N"
            AppDto.ApBk_AppFromModule = AppFrom
            AppDto.PortalUserCode = PortalUserCode
            AppDto.MemberSlno = PortalUserMemberSlno
            ' The inner Try only rethrows, so errors from Create or from the cancel call reach the
            ' outer catch and come back as Success False.
            Try
                Dim retApp As AppointmentDto
                retApp = New Domain.AppointmentBLL().Create(AppDto, False, False, Nothing, "", "N")
                ' A nonzero ApBk_SLNO counts as created, and zero raises "Error in Blocking new
                ' appointment.". CancelAppointment_slno then runs on that serial with
                ' HospitalCode, UserName and "N" before the reply is built from retApp. Its return
                ' value is not read, so only an exception from it changes the outcome.
                If retApp.ApBk_SLNO <> 0 Then
                    CancelAppointment_slno(retApp.ApBk_SLNO, HospitalCode, UserName, "N")

                    AppointmentInfo.BookingDate = I.GetDateString(retApp.ApBk_AppDate, "dd/MM/yyyy")
                    AppointmentInfo.DoctorCode = retApp.ApBk_DoctorCode
                    AppointmentInfo.PatientID = retApp.ApBk_PtNo
                    AppointmentInfo.PatientName = retApp.ApBk_PtName
                    AppointmentInfo.AppointmentSerialNumber = retApp.ApBk_SLNO
                    ' TokenNumber goes through Val, so in clock-time mode a caller token of
                    ' non-numeric text reports 0.
                    AppointmentInfo.TokenNumber = Val(retApp.ApBk_AppToken)
                    AppointmentInfo.Success = True
                    AppointmentInfo.ReturnMessage = "Appointment Blocked successfully."
                    Return AppointmentInfo
                Else
                    Throw New Exception("Error in Blocking new appointment.")
                End If
            Catch ex As Exception
                Throw
            End Try

        Catch ex As Exception
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            AppointmentInfo.Success = False
            AppointmentInfo.ReturnMessage = ex.Message
            Return AppointmentInfo
        End Try

    End Function
#End Region

    ''' <summary>
    ''' WebMethod() without True, so no session is enabled here. After the authorisation check, it
    ''' forwards the booking serial, hospital, amount, transaction id, response string and status to
    ''' UpdateAppointment_Token, with three empty strings and three zeros for its remaining
    ''' parameters, and returns that AppointmentInfo as is.
    ''' </summary>
    <WebMethod()>
    Public Function UpdateAppointment(ByVal AuthorisationID As String, ByVal BookingSlno As String, ByVal HospitalCode As String, ByVal Amount As String, ByVal TransactionID As String, ByVal ResponseString As String, ByVal Status As String, ByVal UserName As String) As AppointmentInfo
        Dim I As New GenFunction
        Try
            Dim Validate As Boolean
            Validate = CheckAuthorizationID(AuthorisationID, UserName)
            If Validate = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Dim MBL As New AppointmentBLL
            Dim Hospsettings As New HospitalSettingsDto
            Dim MBLsettings As New SettingsBLL
            Hospsettings = MBLsettings.GetHospitalSettings
            Dim AppInfo As New AppointmentInfo
            AppInfo = UpdateAppointment_Token(BookingSlno, HospitalCode, Amount, TransactionID, ResponseString, Status, "", "", "", 0, 0, 0)
            Return AppInfo
        Catch ex As Exception
            ' Any exception, including a failed authorisation, is logged with the request's raw
            ' URL and returned as Success False with its message.
            I.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim ConsultationErrorInfo As New AppointmentInfo
            ConsultationErrorInfo.Success = False
            ConsultationErrorInfo.ReturnMessage = ex.Message
            Return ConsultationErrorInfo
        End Try

    End Function
End Class

' Books portal appointments and answers authorised lookups of hospitals, specialities, doctors and
' appointment parameters for the MediwareAPI web service. Each public web method first checks the
' caller through CheckAuthorizationID and then hands off to a shared helper; any failure is logged
' with the method name and request URL and returned as Success = False with the exception text, so
' callers get a result object rather than a fault. The two save helpers run the same sequence:
' resolve the patient (an existing hospital patient or a portal member), read the default portal
' user code from portal settings, fill an AppointmentDto, pass it to AppointmentBLL.Create and map
' the stored result into an AppointmentInfo. They differ only in how the appointment is scheduled:
' a caller-supplied time slot and token, or a token generated server-side for a session.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Web.Script.Services
Imports System.Web.Services.WebService
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing
Imports MCXAPI
Imports System.Net.Mail


Imports com.awl.MerchantToolKit
Imports DotNetIntegrationKit

Imports System.Globalization
Imports System.ServiceModel.Channels

Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO.StringReader
Imports MCPG.CCA.Util

' Summary description for MediwareAPI
Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService


#Region "Save Appointment"

    ''' <summary>
    ''' Books a time-slot appointment. The steps run in a fixed order (patient or member, then
    ''' portal settings, then schedule fields, then Create), and any exception along the way ends in
    ''' the outer catch, so the caller always gets an AppointmentInfo whose Success and
    ''' ReturnMessage tell the outcome.
    ''' </summary>
    Private Shared Function SaveAppointment_Time(ByVal BookingDate As String, ByVal HospitalCode As String _
                               , ByVal DoctorCode As String, ByVal SessionCode As String, ByVal PatientID As String _
                               , ByVal SlotTime As String, ByVal Token As String, ByVal AppFrom As String _
                               , ByVal IsNewUser As String, ByVal PortalUserCode As String _
                               , ByVal PortalUserMemberSlno As String) As AppointmentInfo

        Dim ObjAppointmentDto As AppointmentDto = New AppointmentDto
        Dim GenFunc As GenFunction = New GenFunction

        Dim AppointmentDate As Date
        Dim AppFromdate As DateTime
        Dim AppTodate As DateTime

        Dim AppointmentDataInfo As AppointmentInfo = New AppointmentInfo
        Dim ObjPortalUserBLL As PortalUserBLL = New PortalUserBLL
        Dim dtPortalSettings As DataTable

        Try
            ' Upper-casing means "n" and "N" both take the existing-patient branch; any other
            ' value, including an empty string, is treated as a portal member booking.
            If IsNewUser.ToUpper = "N" Then
                ' A blank or whitespace-only ID is rejected before any database lookup, with the
                ' same message as an ID that matches no patient.
                If PatientID.Trim.Length > 0 Then
                    Dim dtPatient As DataTable = New PatientBLL().GetPatientById(PatientID.Trim, "", "", "", "")

                    ' Only the first returned row is used; extra rows are ignored.
                    If dtPatient.Rows.Count > 0 Then
                        ' This untrimmed value is replaced later by the trimmed PatientID, so only
                        ' the later assignment reaches Create.
                        ObjAppointmentDto.ApBk_PtNo = PatientID.ToString

                        ObjAppointmentDto.ApBk_PtName = dtPatient.Rows(0).Item("PTC_PTNAME").ToString
                        ObjAppointmentDto.ApBk_PtMobile = dtPatient.Rows(0).Item("PTC_MOBILE").ToString
                        ObjAppointmentDto.ApBk_PtPhone = dtPatient.Rows(0).Item("PTC_LOPHONE").ToString
                        ObjAppointmentDto.ApBk_PtEmail = dtPatient.Rows(0).Item("PTC_EMAIL").ToString
                        ObjAppointmentDto.ApBk_PtAddress = dtPatient.Rows(0).Item("PTC_LOADD1").ToString
                        ObjAppointmentDto.ApBk_PtSalutationCode = dtPatient.Rows(0).Item("SalutationCode").ToString

                    Else
                        Throw New Exception("Invalid Patient ID.")
                    End If
                Else
                    Throw New Exception("Invalid Patient ID.")
                End If

            Else
                ' Cleared so that ApBk_PtNo is written as an empty string further down; member
                ' bookings carry no hospital patient number.
                PatientID = ""
                Dim dtMember As DataTable = New PortalUserBLL().GetPortalPatientsData(PortalUserCode.ToString.Trim, PortalUserMemberSlno.Trim)

                If Not IsNothing(dtMember) Then
                    If dtMember.Rows.Count > 0 Then
                        ObjAppointmentDto.ApBk_PtName = dtMember.Rows(0).Item("PTC_NAME").ToString
                        ObjAppointmentDto.ApBk_PtMobile = dtMember.Rows(0).Item("PTC_MOBILE").ToString
                        ObjAppointmentDto.ApBk_PtPhone = dtMember.Rows(0).Item("PTC_LOPHONE").ToString
                        ObjAppointmentDto.ApBk_PtEmail = dtMember.Rows(0).Item("PTC_EMAIL").ToString
                        ' Only SA_CODE is checked for DBNull here; the other columns rely on
                        ' ToString, which yields an empty string for a DBNull value.
                        ObjAppointmentDto.ApBk_PtSalutationCode = If(IsDBNull(dtMember.Rows(0).Item("SA_CODE")), "", dtMember.Rows(0).Item("SA_CODE").ToString)
                        ObjAppointmentDto.ApBk_PtAddress = dtMember.Rows(0).Item("PTC_ADD1").ToString
                        ' Date of birth is read as text and parsed with the dd/MM/yyyy pattern
                        ' into AppBk_Dob; only member bookings set it.
                        GenFunc.ConvertToDate(dtMember.Rows(0).Item("PTD_DOB").ToString.Trim(), ObjAppointmentDto.AppBk_Dob, "dd/MM/yyyy")
                        ObjAppointmentDto.AppBk_Gender = dtMember.Rows(0).Item("PTC_SEX").ToString

                    Else
                        Throw New Exception("Invalid Member.")
                    End If
                Else
                    Throw New Exception("Invalid Member.")
                End If
                ' PortalUserCode is assigned only in this member branch, so for an existing
                ' patient the ApBk_AppUserCode copied from it below is whatever the DTO holds by
                ' default.
                ObjAppointmentDto.MemberSlno = PortalUserMemberSlno.Trim
                ObjAppointmentDto.PortalUserCode = PortalUserCode.Trim
            End If
            ' Settings are read on every booking, and only the first row is consulted.
            dtPortalSettings = ObjPortalUserBLL.GetPortalSettings("")

            If Not IsNothing(dtPortalSettings) Then
                If dtPortalSettings.Rows.Count > 0 Then
                    ' Concatenating with "" turns a DBNull column into an empty string, so a
                    ' missing default portal user code fails the length check and stops the
                    ' booking before anything is created.
                    ObjAppointmentDto.UserCode = dtPortalSettings.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""
                    If ObjAppointmentDto.UserCode.Length = 0 Then
                        Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                    End If
                Else
                    Throw New Exception("Portal Settings is not available.")
                End If
            Else
                Throw New Exception("Portal Settings is not available.")
            End If


            ' BookingDate is expected as dd/MM/yyyy; the same string is reused below to build the
            ' slot time.
            GenFunc.ConvertToDate(BookingDate, AppointmentDate, "dd/MM/yyyy")
            ObjAppointmentDto.ApBk_AppDate = AppointmentDate
            ' Time mode stores the session in ApBk_ScheduleSerial, whereas token mode stores it in
            ' ApBk_SessionCode.
            ObjAppointmentDto.ApBk_ScheduleSerial = Trim(SessionCode)
            ObjAppointmentDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.TimeIn
            ' Date and slot are joined with one space and parsed with a 12-hour pattern, so
            ' SlotTime is expected in a form such as "10:30 AM" for it to fit dd/MM/yyyy hh:mm tt.
            GenFunc.ConvertToTime(BookingDate & " " & SlotTime, AppFromdate, "dd/MM/yyyy hh:mm tt")
            ' The same string is parsed again, so AppFrom and AppTo hold the same instant; no slot
            ' length is added here.
            GenFunc.ConvertToTime(BookingDate & " " & SlotTime, AppTodate, "dd/MM/yyyy hh:mm tt")
            ObjAppointmentDto.ApBk_AppFrom = AppFromdate
            ObjAppointmentDto.ApBk_AppTo = AppTodate
            ' In time mode the token is taken from the caller as given, not generated.
            ObjAppointmentDto.ApBk_AppToken = Token
            ObjAppointmentDto.ApBk_AppHospitalCode = HospitalCode.ToString
            ' A new booking starts with arrival, cancellation and standby all set to "N".
            ObjAppointmentDto.ApBk_AppArrivalMark = "N"
            ObjAppointmentDto.ApBk_AppCancel = "N"
            ObjAppointmentDto.ApBk_AppCancelRemark = ""
            ObjAppointmentDto.ApBk_PtNo = PatientID.ToString.Trim
            ObjAppointmentDto.ApBk_DoctorCode = DoctorCode.ToString.Trim
            ObjAppointmentDto.ApBk_LocalHospitalCode = HospitalCode.ToString
            ObjAppointmentDto.ApBk_AppUserCode = ObjAppointmentDto.PortalUserCode
            ObjAppointmentDto.ApBk_AppStandBy = "N"
            ObjAppointmentDto.ApBk_AppFromModule = AppFrom
            Dim ObjResAppDto As AppointmentDto
            Try
                ' The meaning of the fixed Create arguments lives in AppointmentBLL; here a
                ' nonzero ApBk_SLNO on the returned DTO is the only test of success.
                ObjResAppDto = New AppointmentBLL().Create(ObjAppointmentDto, False, False, Nothing, "", "Y")
                If ObjResAppDto.ApBk_SLNO <> 0 Then

                    ' The response is built from the DTO returned by Create, except SlotTime,
                    ' which echoes the caller's input.
                    AppointmentDataInfo.BookingDate = GenFunc.GetDateString(ObjResAppDto.ApBk_AppDate, "dd/MM/yyyy")
                    AppointmentDataInfo.DoctorCode = ObjResAppDto.ApBk_DoctorCode
                    AppointmentDataInfo.PatientID = ObjResAppDto.ApBk_PtNo
                    AppointmentDataInfo.PatientName = ObjResAppDto.ApBk_PtName
                    AppointmentDataInfo.AppointmentSerialNumber = ObjResAppDto.ApBk_SLNO
                    AppointmentDataInfo.TokenNumber = ObjResAppDto.ApBk_AppToken
                    AppointmentDataInfo.SlotTime = SlotTime
                    AppointmentDataInfo.Success = True
                    AppointmentDataInfo.ReturnMessage = "Appointment created successfully."

                Else
                    Throw New Exception("Error in creating new appointment.")
                End If

            Catch ex As Exception
                ' The rethrow passes the exception unchanged to the outer catch, which logs it and
                ' turns it into the failure response.
                Throw
            End Try

        Catch ex As Exception
            ' The log entry carries the method name, exception message and raw request URL; the
            ' same message becomes ReturnMessage for the caller.
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            AppointmentDataInfo.Success = False
            AppointmentDataInfo.ReturnMessage = ex.Message
        End Try

        Return AppointmentDataInfo

    End Function

    ''' <summary>
    ''' Token-mode booking. Patient resolution, the portal settings check and the response mapping
    ''' match SaveAppointment_Time, but no slot time is taken and the token number is produced by
    ''' GenerateToken instead of being supplied.
    ''' </summary>
    Private Shared Function SaveAppointment_Token(ByVal BookingDate As String, ByVal HospitalCode As String _
                                   , ByVal DoctorCode As String, ByVal SessionCode As String, ByVal PatientID As String, ByVal AppFrom As String _
                               , ByVal IsNewUser As String, ByVal PortalUserCode As String _
                               , ByVal PortalUserMemberSlno As String) As AppointmentInfo

        Dim ObjAppointmentDto As AppointmentDto = New AppointmentDto
        Dim GenFunc As GenFunction = New GenFunction

        Dim AppointmentDate As Date
        Dim AppToken As Integer = 0
        Dim AppointmentDataInfo As AppointmentInfo = New AppointmentInfo
        Dim ObjPortalUserBLL As PortalUserBLL = New PortalUserBLL
        Dim dtPortalSettings As DataTable

        Try
            If IsNewUser.ToUpper = "N" Then
                If PatientID.Trim.Length > 0 Then
                    Dim dtPatient As DataTable = New PatientBLL().GetPatientById(PatientID.Trim, "", "", "", "")

                    If dtPatient.Rows.Count > 0 Then
                        ObjAppointmentDto.ApBk_PtNo = PatientID.ToString

                        ObjAppointmentDto.ApBk_PtName = dtPatient.Rows(0).Item("PTC_PTNAME").ToString
                        ObjAppointmentDto.ApBk_PtMobile = dtPatient.Rows(0).Item("PTC_MOBILE").ToString
                        ObjAppointmentDto.ApBk_PtPhone = dtPatient.Rows(0).Item("PTC_LOPHONE").ToString
                        ObjAppointmentDto.ApBk_PtEmail = dtPatient.Rows(0).Item("PTC_EMAIL").ToString
                        ObjAppointmentDto.ApBk_PtAddress = dtPatient.Rows(0).Item("PTC_LOADD1").ToString
                        ObjAppointmentDto.ApBk_PtSalutationCode = dtPatient.Rows(0).Item("SalutationCode").ToString
                    Else
                        Throw New Exception("Invalid Patient ID.")
                    End If
                Else
                    Throw New Exception("Invalid Patient ID.")
                End If
            Else
                PatientID = ""
                Dim dtMember As DataTable = New PortalUserBLL().GetPortalPatientsData(PortalUserCode.ToString.Trim, PortalUserMemberSlno.Trim)

                If Not IsNothing(dtMember) Then
                    If dtMember.Rows.Count > 0 Then
                        ObjAppointmentDto.ApBk_PtName = dtMember.Rows(0).Item("PTC_NAME").ToString
                        ObjAppointmentDto.ApBk_PtMobile = dtMember.Rows(0).Item("PTC_MOBILE").ToString
                        ObjAppointmentDto.ApBk_PtPhone = dtMember.Rows(0).Item("PTC_LOPHONE").ToString
                        ObjAppointmentDto.ApBk_PtEmail = dtMember.Rows(0).Item("PTC_EMAIL").ToString
                        ObjAppointmentDto.ApBk_PtSalutationCode = If(IsDBNull(dtMember.Rows(0).Item("SA_CODE")), "", dtMember.Rows(0).Item("SA_CODE").ToString)
                        ObjAppointmentDto.ApBk_PtAddress = dtMember.Rows(0).Item("PTC_ADD1").ToString
                        GenFunc.ConvertToDate(dtMember.Rows(0).Item("PTD_DOB").ToString.Trim(), ObjAppointmentDto.AppBk_Dob, "dd/MM/yyyy")
                        ObjAppointmentDto.AppBk_Gender = dtMember.Rows(0).Item("PTC_SEX").ToString
                    Else
                        Throw New Exception("Invalid Member.")
                    End If
                Else
                    Throw New Exception("Invalid Member.")
                End If
                ObjAppointmentDto.MemberSlno = PortalUserMemberSlno.Trim
                ObjAppointmentDto.PortalUserCode = PortalUserCode.Trim
            End If

            ' As in time mode, a missing settings row or an empty default portal user code aborts
            ' the booking with its own message.
            dtPortalSettings = ObjPortalUserBLL.GetPortalSettings("")

            If Not IsNothing(dtPortalSettings) Then
                If dtPortalSettings.Rows.Count > 0 Then
                    ObjAppointmentDto.UserCode = dtPortalSettings.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""
                    If ObjAppointmentDto.UserCode.Length = 0 Then
                        Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                    End If
                Else
                    Throw New Exception("Portal Settings is not available.")
                End If
            Else
                Throw New Exception("Portal Settings is not available.")
            End If


            GenFunc.ConvertToDate(BookingDate, AppointmentDate, "dd/MM/yyyy")
            ObjAppointmentDto.ApBk_AppDate = AppointmentDate
            ' Token mode writes the session to ApBk_SessionCode instead of ApBk_ScheduleSerial.
            ObjAppointmentDto.ApBk_SessionCode = Trim(SessionCode)
            ObjAppointmentDto.ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Token
            ' The token is generated from the date, the trimmed doctor and session codes and the
            ' hospital before Create is called, so the number is chosen before the booking row
            ' exists.
            AppToken = ObjPortalUserBLL.GenerateToken(AppointmentDate, DoctorCode.Trim, SessionCode.Trim, HospitalCode, "")
            ObjAppointmentDto.ApBk_AppToken = AppToken
            ObjAppointmentDto.ApBk_AppHospitalCode = HospitalCode.ToString
            ObjAppointmentDto.ApBk_AppArrivalMark = "N"
            ObjAppointmentDto.ApBk_AppCancel = "N"
            ObjAppointmentDto.ApBk_AppCancelRemark = ""
            ObjAppointmentDto.ApBk_PtNo = PatientID.ToString.Trim
            ObjAppointmentDto.ApBk_DoctorCode = DoctorCode.ToString.Trim
            ObjAppointmentDto.ApBk_LocalHospitalCode = HospitalCode.ToString
            ObjAppointmentDto.ApBk_AppUserCode = ObjAppointmentDto.PortalUserCode
            ObjAppointmentDto.ApBk_AppStandBy = "N"
            ObjAppointmentDto.ApBk_AppFromModule = AppFrom
            Dim ObjResAppDto As AppointmentDto
            Try
                ObjResAppDto = New AppointmentBLL().Create(ObjAppointmentDto, False, False, Nothing, "", "Y")
                If ObjResAppDto.ApBk_SLNO <> 0 Then

                    ' Without a slot, the caller identifies the booking by TokenNumber and
                    ' AppointmentSerialNumber from the returned DTO.
                    AppointmentDataInfo.BookingDate = GenFunc.GetDateString(ObjResAppDto.ApBk_AppDate, "dd/MM/yyyy")
                    AppointmentDataInfo.DoctorCode = ObjResAppDto.ApBk_DoctorCode
                    AppointmentDataInfo.PatientID = ObjResAppDto.ApBk_PtNo
                    AppointmentDataInfo.PatientName = ObjResAppDto.ApBk_PtName
                    AppointmentDataInfo.AppointmentSerialNumber = ObjResAppDto.ApBk_SLNO
                    AppointmentDataInfo.TokenNumber = ObjResAppDto.ApBk_AppToken
                    AppointmentDataInfo.Success = True
                    AppointmentDataInfo.ReturnMessage = "Appointment created successfully."

                Else
                    Throw New Exception("Error in creating new appointment.")
                End If

            Catch ex As Exception

                Throw
            End Try

        Catch ex As Exception
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

            AppointmentDataInfo.Success = False
            AppointmentDataInfo.ReturnMessage = ex.Message
        End Try

        Return AppointmentDataInfo

    End Function

    ''' <summary>
    ''' Reports whether a doctor consults on a given day: the three-letter weekday of dDate is
    ''' looked for in the DOC_NONCON column of the doctor's first settings row, and a match means no
    ''' consultation.
    ''' </summary>
    Private Shared Function DoctorHaveConsultation(ByVal sDoCode As String, ByVal dDate As DateTime, ByVal sHospital As String) As Boolean
        Dim sNonConsultationdays As String = ""
        Dim sToday As String = ""
        Dim dtDocShedule As New DataTable

        Dim AppointmentBlL_Obj As New AppointmentBLL
        Dim GenFunction_Obj As New GenFunction
        Try
            dtDocShedule = AppointmentBlL_Obj.GetDocTokenSettings(sDoCode, sHospital, "")

            ' The invariant culture makes "ddd" give English abbreviations whatever the server
            ' locale, upper-cased to match the stored list, for example "MON".
            sToday = dDate.ToString("ddd", CultureInfo.InvariantCulture).ToUpper
            ' A Nothing table leaves the list empty, so the doctor is treated as consulting; an
            ' empty table throws at Rows(0), and the catch returns False.
            If Not IsNothing(dtDocShedule) Then

                If Not IsDBNull(dtDocShedule.Rows(0)("DOC_NONCON")) Then
                    sNonConsultationdays = dtDocShedule.Rows(0)("DOC_NONCON").ToString.ToUpper
                Else
                    sNonConsultationdays = ""
                End If
            End If
            ' This is a plain substring search: with DOC_NONCON "SAT,SUN" and a Sunday, "SUN" is
            ' found at index 4 and the result is False; an empty list gives -1 and True.
            If sNonConsultationdays.IndexOf(sToday) >= 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            GenFunction_Obj.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Any error is reported as no consultation, not passed up.
            Return False
        End Try
    End Function
#End Region

#Region "Check User Authentication Based On AuthorizationID From Cylaza"

    ''' <summary>
    ''' Turns the result of AuthenticateUser into a yes or no by late-bound comparison: values of 0
    ''' or less give False, 1 or anything greater gives True. A Nothing result, or one that cannot
    ''' be compared with a number, raises an exception that is logged and also gives False.
    ''' </summary>
    Private Function CheckAuthorizationID(ByVal gAuthorizationID As String, ByVal UserName As String) As Boolean
        Dim GenFunc As GenFunction = New GenFunction
        Try
            Dim AuthenticationFlag As Object = New LabResultBLL().AuthenticateUser(UserName, gAuthorizationID)
            If IsNothing(AuthenticationFlag) Then
                Throw New Exception("Error In Fetching Data")
            ElseIf AuthenticationFlag <= 0 Then
                Return False
            ElseIf AuthenticationFlag = 1 Then
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

            Return False
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Rejected authorisation is thrown as an exception so that it leaves through the same catch as
    ''' lookup errors and comes back as a HospitalInfo with Success = False.
    ''' </summary>
    <WebMethod()>
    Public Function GetHospitalDetails(ByVal AuthorizationID As String, ByVal UserName As String) As HospitalInfo
        Dim GenFunc As GenFunction = New GenFunction
        Try

            If Not (CheckAuthorizationID(AuthorizationID, UserName)) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Return HospitalList()

        Catch ex As Exception
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim _HospitalInfo As New HospitalInfo
            _HospitalInfo.Success = False
            _HospitalInfo.ReturnMessage = ex.Message
            Return _HospitalInfo
        End Try
    End Function


    ''' <summary>
    ''' Same authorise-then-delegate pattern, limited to the given hospital code; failures come back
    ''' in a SpecialityInfo.
    ''' </summary>
    <WebMethod()>
    Public Function GetSpecialityDetails(ByVal AuthorizationID As String _
                                         , ByVal HospitalCode As String, ByVal UserName As String) As SpecialityInfo

        Dim GenFunc As GenFunction = New GenFunction
        Try
            If Not (CheckAuthorizationID(AuthorizationID, UserName)) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Return SpecialityInfo(HospitalCode)


        Catch ex As Exception
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim _SpecialityInfo As New SpecialityInfo
            _SpecialityInfo.Success = False
            _SpecialityInfo.ReturnMessage = ex.Message
            Return _SpecialityInfo
        End Try

    End Function

    ''' <summary>
    ''' Hospital, doctor and specialty codes are passed on unchanged to DoctorDetailsList after
    ''' authorisation; failures come back in a DoctorInfo.
    ''' </summary>
    <WebMethod()>
    Public Function GetDoctorDetails(ByVal AuthorizationID As String _
                                     , ByVal HospitalCode As String _
                                     , ByVal DoctorCode As String _
                           , ByVal SpecialtyCode As String, ByVal UserName As String) As DoctorInfo
        Dim GenFunc As GenFunction = New GenFunction
        Try

            If Not (CheckAuthorizationID(AuthorizationID, UserName)) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Return DoctorDetailsList(HospitalCode, DoctorCode, SpecialtyCode)

        Catch ex As Exception
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim _DoctorInfo As New DoctorInfo
            _DoctorInfo.Success = False
            _DoctorInfo.ReturnMessage = ex.Message
            Return _DoctorInfo
        End Try
    End Function

    ''' <summary>
    ''' Web-facing entry point for appointment parameters; it authorises the caller and then defers
    ''' to the shared one-argument overload below.
    ''' </summary>
    <WebMethod()>
    Public Function GetAppParameters(ByVal AuthorizationID As String _
                                     , ByVal HospitalCode As String, ByVal UserName As String) As PatientInfo
        Dim GenFunc As GenFunction = New GenFunction
        Try

            If Not (CheckAuthorizationID(AuthorizationID, UserName)) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' Overload resolution by argument count picks the private shared
            ' GetAppParameters(HospitalCode), so this is not a recursive call.
            Return GetAppParameters(HospitalCode)

        Catch ex As Exception
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim patientinfo As New PatientInfo
            patientinfo.Success = False
            patientinfo.ReturnMessage = ex.Message
            Return patientinfo
        End Try
    End Function
    ''' <summary>
    ''' Builds a PatientInfo from two lookups: the appointment type from the first row of
    ''' GetAppTypeForAPI, then grace period, fees and enable flags from the first row of the
    ''' hospital's parameter row. Columns that are DBNull leave their property at its default.
    ''' </summary>
    Private Shared Function GetAppParameters(ByVal HospitalCode As String) As PatientInfo
        Dim GenFunc As New GenFunction
        Dim patientinfo As New PatientInfo
        Dim Returnmessage As String = ""
        Dim Success As Boolean = False
        Try
            Dim dt As DataTable
            Dim dt2 As DataTable
            dt2 = New PortalUserBLL().GetAppTypeForAPI()
            ' There is no row check before Rows(0), so an empty appointment-type table throws here
            ' and the caller gets the error response before any parameters are read.
            patientinfo.AppointmentType = dt2.Rows(0).Item("AppType")
            dt = New PortalUserBLL().GetAppParameterforAPI(HospitalCode)

            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then

                    With patientinfo
                        ' A null or zero grace period becomes 1: a stored 0 gives 1, a stored 3
                        ' gives 3.
                        If IsDBNull(dt.Rows(0).Item("PSN_APPGRACEDAY")) OrElse dt.Rows(0).Item("PSN_APPGRACEDAY") = 0 Then
                            .GracePeriod = 1
                        Else
                            .GracePeriod = dt.Rows(0).Item("PSN_APPGRACEDAY")
                        End If

                        If Not IsDBNull(dt.Rows(0).Item("PSC_ALLOWREGISTRATION")) Then
                            ' Only an exact "Y" enables registration; "N", a lower-case "y" or any
                            ' other text gives False.
                            .NewPatientRegistrationEnabled = CBool(If(dt.Rows(0).Item("PSC_ALLOWREGISTRATION") = "Y", 1, 0))
                        End If

                        If Not IsDBNull(dt.Rows(0).Item("MHN_MAXFUTUREAPPOINTDAYS")) Then
                            .AdvanceBookingDays = dt.Rows(0).Item("MHN_MAXFUTUREAPPOINTDAYS")
                        End If
                        If Not IsDBNull(dt.Rows(0).Item("PSN_ADVFEE")) Then
                            ' Val reads the leading numeric part of the value, so "250.00" gives
                            ' 250 and text with no leading number gives 0.
                            .AdvanceBookingFees = Val(dt.Rows(0).Item("PSN_ADVFEE"))
                        End If
                        If Not IsDBNull(dt.Rows(0).Item("PSN_CONFEE")) Then
                            .ConsultationFees = Val(dt.Rows(0).Item("PSN_CONFEE"))
                        End If
                        If Not IsDBNull(dt.Rows(0).Item("PSN_REGFEE")) Then
                            .NewRegistrationFees = Val(dt.Rows(0).Item("PSN_REGFEE"))
                        End If
                        If Not IsDBNull(dt.Rows(0).Item("PSC_ADVCODE")) Then
                            ' These three flags have the opposite default from registration: only
                            ' "N" disables, and "Y", a blank or any other text gives True.
                            .AdvanceBookingEnabled = CBool(If(dt.Rows(0).Item("PSC_ADVCODE") = "N", 0, 1))
                        End If
                        If Not IsDBNull(dt.Rows(0).Item("PSC_CONCODE")) Then
                            .ConsultationEnabled = CBool(If(dt.Rows(0).Item("PSC_CONCODE") = "N", 0, 1))
                        End If
                        If Not IsDBNull(dt.Rows(0).Item("PSC_REGCODE")) Then
                            .RegistrationEnabled = CBool(If(dt.Rows(0).Item("PSC_REGCODE") = "N", 0, 1))
                        End If
                    End With

                    ' This branch is reached only with at least one row, so it sets Success to
                    ' True and ReturnMessage to "Success".
                    If dt.Rows.Count > 0 Then
                        Success = True
                        Returnmessage = "Success"
                    Else
                        Success = False
                        Returnmessage = "Failure"
                    End If
                    patientinfo.Success = Success
                    patientinfo.ReturnMessage = Returnmessage
                    Return patientinfo

                Else
                    ' An empty table and a Nothing table give different messages, which lets the
                    ' caller tell "no parameters set up for this hospital" apart from a failed
                    ' fetch.
                    Throw New Exception("No Data found")

                End If
            Else
                Throw New Exception("Error in Fetching Appointment Info")

            End If
        Catch ex As Exception
            ' Errors, including the two thrown just above, are logged and returned in the same
            ' PatientInfo with Success = False and the exception text.
            GenFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")

            patientinfo.Success = False
            patientinfo.ReturnMessage = ex.Message
            Return patientinfo
        End Try
    End Function

End Class

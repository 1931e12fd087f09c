Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports com.paytm.merchant.CheckSumServiceHelper
Imports System.Web
Imports System.Web.HttpContext
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace ChatbotAPI
Partial Public Class ChatbotAPI
    Implements IChatbotAPI


    ''' <summary>
    ''' Builds an AppointmentDto from an existing patient record (isnewuser "N") or from the
    ''' supplied name, gender and date of birth, then checks portal and mobile-app settings. It
    ''' either mails the request to the call center or asks
    ''' PortalUserBLL.GenerateCancelledAppointment to create a blocked booking. Every early exit
    ''' fills errorinfo with code 102, except 103 for an existing appointment and 112 for a
    ''' call-center hand-off, and sets success False. Only a nonzero ApBk_SLNO from the block call
    ''' yields success True. The returned data then carries the bookingId and token that a later
    ''' confirmation step works from.
    ''' </summary>
    Private Shared Function saveblockedappointment_token(ByVal bookingdate As String,
                                                   ByVal hospitalcode As String,
                                                   ByVal doctorcode As String,
                                                   ByVal sessioncode As String,
                                                   ByVal patientid As String,
                                                   ByVal slottime As String,
                                                   ByVal token As String,
                                                   ByVal appfrom As String,
                                                   ByVal isnewuser As String,
                                                   ByVal firstname As String,
                                                   ByVal lastname As String,
                                                   ByVal gender As String,
                                                   ByVal dob As String,
                                                   ByVal sAppToken As String,
                                                   ByVal sUserToken As String,
                                                   Optional ByVal patientmobile As String = "",
                                                   Optional ByVal patientemail As String = "",
                                                   Optional ByVal teleConsult As Boolean = False) As Appointment
        ' The DTO that collects every field passed to the blocking call. Its ApBk_AppDate is also
        ' written into errorlog by both catch blocks.
        Dim appointmentInfo As New AppointmentDto
        Dim genap As New GenFunction
        ' The response object. The code writes to errorinfo and data without creating them, so it
        ' relies on a new Appointment already holding both.
        Dim appointment As New Appointment
        Dim apptime As Date
        Dim serviceResult As New JSON_result
        Dim portalBL As New PortalUserBLL
        Dim sPO As String
        Dim sCreateddate As String = ""
        Try
            ' The comparison ignores case, so "n" also counts as an existing patient. Any other
            ' value, including an empty string, takes the new-user branch.
            If isnewuser.ToUpper() = "N" Then  'not a new user
                If patientid.Trim.Length > 0 Then
                    ' A patient id that finds no row returns error 102, exactly as a blank id
                    ' does.
                    Dim patientData As DataTable = (New PatientBLL).GetPatientById(patientid.Trim, "", "", "", "")
                    If patientData.Rows.Count > 0 Then
                        appointmentInfo.ApBk_PtNo = patientid.ToString()
                        appointmentInfo.ApBk_PtName = patientData.Rows(0)("PatientName").ToString()

                        ' A mobile number or email sent with the request overrides the stored
                        ' contact. The email is lower-cased either way, so a later comparison does
                        ' not depend on case.
                        If patientmobile.Trim().Length > 0 Then
                            appointmentInfo.ApBk_PtMobile = patientmobile.Trim()
                        Else
                            appointmentInfo.ApBk_PtMobile = patientData.Rows(0)("ptc_mobile").ToString()
                        End If
                        If patientemail.Trim().Length > 0 Then
                            appointmentInfo.ApBk_PtEmail = patientemail.Trim().ToLower()
                        Else
                            appointmentInfo.ApBk_PtEmail = patientData.Rows(0)("ptc_email").ToString().ToLower().Trim()
                        End If

                        appointmentInfo.ApBk_PtPhone = patientData.Rows(0)("ptc_lophone").ToString()
                        appointmentInfo.ApBk_PtAddress = patientData.Rows(0)("ptc_loadd1").ToString()
                        appointmentInfo.ApBk_PtSalutationCode = patientData.Rows(0)("salutationcode").ToString()
                    Else
                        appointment.errorinfo.message = "Invalid patient id."
                        appointment.errorinfo.code = 102
                        appointment.message = Nothing
                        appointment.apiVersion = AssemblyInfo.GetVersionNumber
                        appointment.success = False
                        appointment.data = Nothing
                        Return appointment
                    End If
                Else
                    'invalid patient id
                    appointment.errorinfo.message = "Invalid patient id."
                    appointment.errorinfo.code = 102
                    appointment.message = Nothing
                    appointment.apiVersion = AssemblyInfo.GetVersionNumber
                    appointment.success = False
                    appointment.data = Nothing
                    Return appointment
                End If

            Else
                'new user
                patientid = ""
                ' A new user has no patient number, so patientid is cleared. The later ApBk_PtNo
                ' assignment and the call-center mail then both carry an empty id.
                appointmentInfo.ApBk_PtName = firstname + " " + lastname
                appointmentInfo.ApBk_PtMobile = patientmobile
                appointmentInfo.ApBk_PtPhone = patientmobile
                appointmentInfo.ApBk_PtEmail = patientemail
                appointmentInfo.ApBk_PtSalutationCode = (portalBL).GetDefaultSaCode(hospitalcode)
                ' The date of birth must arrive as "yyyy/MM/dd". The parsed value is written
                ' straight into AppBk_Dob.
                genap.ConvertToDate(dob, appointmentInfo.AppBk_Dob, "yyyy/MM/dd")
                appointmentInfo.AppBk_Gender = gender
            End If

            Dim objData As DataTable = (portalBL).GetPortalSettings("")
            If Not IsNothing(objData) Then
                If objData.Rows.Count > 0 Then
                    ' Appending "" turns a DBNull column into an empty string. An unset default
                    ' portal user code then reaches the length check instead of throwing.
                    DirectCast(appointmentInfo, DTO).UserCode = objData.Rows(0)("psc_defportaluscode") & ""
                    If DirectCast(appointmentInfo, DTO).UserCode.Length = 0 Then
                        appointment.errorinfo.message = "Portal usercode is not updated in portal settings."
                        appointment.errorinfo.code = 102
                        appointment.apiVersion = AssemblyInfo.GetVersionNumber
                        appointment.success = False
                        appointment.data = Nothing
                        appointment.message = Nothing
                        Return appointment
                    End If

                    'checking payment is required or not
                    sPO = objData.Rows(0)("psc_payment").ToString

                Else


                    appointment.errorinfo.message = "Portal settings is not available."
                    appointment.errorinfo.code = 102
                    appointment.apiVersion = AssemblyInfo.GetVersionNumber
                    appointment.success = False
                    appointment.data = Nothing
                    appointment.message = Nothing
                    Return appointment

                End If
            Else

                appointment.errorinfo.message = "Portal settings is not available."
                appointment.errorinfo.code = 102
                appointment.apiVersion = AssemblyInfo.GetVersionNumber
                appointment.success = False
                appointment.data = Nothing
                appointment.message = Nothing
                Return appointment
            End If

            ' When these mobile-app settings enable email appointments, no booking is created at
            ' all. The request goes to the call-center mailbox and the caller gets code 112 with
            ' success False, so a client must treat 112 as a hand-off rather than a failure.
            Dim objDta As DataTable = portalBL.GetMobAppSettings("PatientApp")
            Dim sCallcentermail As String


            If Not IsNothing(objDta) AndAlso objDta.Rows.Count > 0 Then
                If objDta.Rows(0)("MSC_ENABLEEMAILAPPOINTMENT") = "Y" Then
                    sCallcentermail = objDta.Rows(0)("MSC_CALLCENTEREMAIL")
                    ' A False result from the mail helper, including one caused by a missing
                    ' doctor or hospital row, produces error 102 and no booking.
                    If Not SendApntSlipAsMail(sCallcentermail, appointmentInfo.ApBk_PtName, patientid, bookingdate, token, slottime, hospitalcode, doctorcode, appointmentInfo.ApBk_PtMobile) Then
                        appointment.errorinfo.message = "Appointment request could not be sent to call center."
                        appointment.errorinfo.code = 102
                        appointment.apiVersion = AssemblyInfo.GetVersionNumber
                        appointment.success = False
                        appointment.data = Nothing
                        appointment.message = Nothing
                        Return appointment
                    End If
                    appointment.errorinfo.message = "Appointment send to call center for booking"
                    appointment.errorinfo.code = 112
                    appointment.apiVersion = AssemblyInfo.GetVersionNumber
                    appointment.success = False
                    appointment.data = Nothing
                    appointment.message = Nothing
                    Return appointment


                End If
            End If


            ' ApBk_AppDate gets the requested day combined with the server's current time of day.
            ' bookingdate must therefore be "dd/MM/yyyy". apptime holds the same day at midnight
            ' and is used for the slot moment and token generation.
            Dim todDate As String = (New GenFunction).GetDateString(Date.Now, "hh:mm:ss tt")
            Dim bookdate As String = bookingdate & " " & todDate
            genap.ConvertToDate(bookdate, appointmentInfo.ApBk_AppDate, "dd/MM/yyyy hh:mm:ss tt")
            genap.ConvertToDate(bookingdate, apptime, "dd/MM/yyyy")
            Dim oHospitalSettingsDto As HospitalSettingsDto = (New SettingsBLL()).GetHospitalSettingsForApi()
            Dim sDateFormat As String = "dd/MM/yyyy hh:mm tt"
            ' The Date and the slot text are joined into a string, which is then converted back to
            ' a Date. For example, the booking day plus "10:30 AM" gives that day at 10:30. A slot
            ' string that cannot be parsed throws here, and the outer catch handles it.
            Dim sabc As Date = apptime & " " & slottime
            appointmentInfo.ApBk_AppMode = oHospitalSettingsDto.AppointmentMode

            ' AppointmentMode 0 is handled as a slot booking. The session code becomes the
            ' schedule serial, the caller's token becomes both serial number and appointment
            ' token, and AppFrom and AppTo both hold the single slot moment.
            If oHospitalSettingsDto.AppointmentMode = 0 Then

                appointmentInfo.ApBk_ScheduleSerial = Trim(sessioncode)
                ' Val reads the leading number of the token, so "12" gives 12, and text with no
                ' leading digits gives 0.
                appointmentInfo.ApnSerialNo = Val(token)
                appointmentInfo.ApBk_AppFrom = sabc
                appointmentInfo.ApBk_AppTo = sabc
                appointmentInfo.ApBk_AppToken = Val(token)
                appointment.data.serialNo = Trim(sessioncode)
                If sPO = "N" Then
                    appointment.data.onlinePaymentAvailable = False
                    appointment.data.onlinePaymentRequired = False
                ElseIf sPO = "Y" Then
                    appointment.data.onlinePaymentAvailable = True
                    appointment.data.onlinePaymentRequired = True
                End If
            Else


                ' In session mode only the session code is stored. The token comes from the
                ' request or, when blank, from GenerateToken for that date, doctor, session and
                ' hospital.
                appointmentInfo.ApBk_SessionCode = Trim(sessioncode)

                If token = "" Then
                    Dim tok As Integer = (portalBL).GenerateToken(apptime, doctorcode.Trim, sessioncode.Trim, hospitalcode, "")
                    appointmentInfo.ApBk_AppToken = Val(tok)
                Else
                    appointmentInfo.ApBk_AppToken = Val(token)
                End If

                appointment.data.serialNo = Trim(sessioncode)
                ' ApBk_AppFrom and ApBk_AppTo are not assigned in this branch before this point.
                ' Both session time fields are replaced with "" on success in any case.
                appointment.data.sessionStartTime = appointmentInfo.ApBk_AppFrom
                appointment.data.sessionEndTime = appointmentInfo.ApBk_AppTo
                If sPO = "N" Then
                    appointment.data.onlinePaymentAvailable = False
                    appointment.data.onlinePaymentRequired = False
                ElseIf sPO = "Y" Then
                    appointment.data.onlinePaymentAvailable = True
                    appointment.data.onlinePaymentRequired = True
                End If
            End If


            ' These fields are the same in both modes. The hospital code fills both the booking
            ' and the local hospital fields.
            appointmentInfo.ApBk_AppHospitalCode = hospitalcode.ToString()
            appointmentInfo.ApBk_AppArrivalMark = "N"
            ' The booking is created with its cancel flag set to "Y" and no arrival. The slot is
            ' held through GenerateCancelledAppointment rather than saved as a live appointment.
            appointmentInfo.ApBk_AppCancel = "Y"
            appointmentInfo.ApBk_AppCancelRemark = ""
            appointmentInfo.ApBk_PtNo = patientid.ToString().Trim()
            appointmentInfo.ApBk_DoctorCode = doctorcode.ToString().Trim()
            appointmentInfo.ApBk_LocalHospitalCode = hospitalcode.ToString()
            appointmentInfo.ApBk_AppUserCode = appointmentInfo.PortalUserCode
            appointmentInfo.ApBk_AppStandBy = "N"
            appointmentInfo.ApBk_AppFromModule = appfrom
            ' The optional teleConsult flag maps to "Y" or "N", so the stored field is never left
            ' empty.
            If teleConsult Then
                appointmentInfo.ApBk_Appteleconsultation = "Y"
            Else
                appointmentInfo.ApBk_Appteleconsultation = "N"
            End If

            ' The inner Try lets failures from the blocking call be matched by message text in the
            ' catch below. The outer catch only handles errors from the earlier steps.
            Try

                'Call method to block the appointment
                Dim blockResult As AppointmentDto = (New PortalUserBLL).GenerateCancelledAppointment(appointmentInfo, False)
                'check that the returned id is not 0
                If blockResult.ApBk_SLNO <> 0 Then
                    appointment.apiVersion = AssemblyInfo.GetVersionNumber

                    ' The booking date is returned in ISO "yyyy-MM-dd" form, whatever format the
                    ' request used.
                    appointment.data.appointmentDate = blockResult.ApBk_AppDate.ToString("yyyy-MM-dd")
                    appointment.data.doctorCode = blockResult.ApBk_DoctorCode
                    appointment.data.hospitalCode = blockResult.ApBk_LocalHospitalCode
                    appointment.data.session = ""
                    appointment.data.sessionCode = appointmentInfo.ApBk_SessionCode
                    appointment.data.sessionEndTime = ""
                    appointment.data.sessionStartTime = ""
                    appointment.data.memberId = blockResult.MemberSlno
                    appointment.data.memberName = blockResult.ApBk_PtName
                    appointment.data.bookingId = blockResult.ApBk_SLNO
                    ' The display id joins the serial and the token. For example, serial 4521 with
                    ' token 7 gives "4521-7".
                    appointment.data.bookingDisplayId = blockResult.ApBk_SLNO & "-" & appointmentInfo.ApBk_AppToken
                    appointment.data.timeSlot = slottime
                    ' slotNo and tokenNo both take the token the blocking call returned. This can
                    ' differ from the requested token when one was generated.
                    appointment.data.slotNo = Val(blockResult.ApBk_AppToken)
                    appointment.data.tokenNo = Val(blockResult.ApBk_AppToken)
                    appointment.success = True
                    appointment.message = "Appointment initiated successfully."
                    ' errorinfo is cleared on success. The catch below recreates it if the date
                    ' lookup that follows throws.
                    appointment.errorinfo = Nothing

                    'getting the current date
                    Dim objDt As DataTable = (New AppointmentBLL).GetSysDate(appointment.data.bookingId, appointment.data.hospitalCode)
                    If Not IsNothing(objDt) Then
                        If objDt.Rows.Count > 0 Then
                            ' ADD_DATE is read from the new booking's row, and only when the
                            ' lookup returns at least one row.
                            sCreateddate = objDt.Rows(0)("ADD_DATE").ToString
                        End If
                    End If

                    Return appointment

                Else
                    ' A zero serial means nothing was blocked. Unlike the other failures, this
                    ' path reports through message and leaves errorinfo as Nothing.
                    appointment.errorinfo = Nothing
                    appointment.apiVersion = AssemblyInfo.GetVersionNumber
                    appointment.success = False
                    appointment.data = Nothing
                    appointment.message = "Error in blocking new appointment."
                    Return appointment

                End If

            Catch ex As Exception
                genap.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo may already be Nothing here, because success clears it before
                ' GetSysDate runs. A fresh one is taken from a new Appointment.
                If appointment.errorinfo Is Nothing Then appointment.errorinfo = New Appointment().errorinfo
                ' Known exception messages from the business layer are turned into client codes.
                ' One message becomes 103 "Appointment already exist." and a missing salutation
                ' becomes 102. Every other failure is the generic 102.
                If ex.Message = "Something Went Wrong, Try again." Then
                    appointment.errorinfo.message = "Appointment already exist."
                    appointment.errorinfo.code = 103
                ElseIf ex.Message = "Salutation Can't be null" Then
                    appointment.errorinfo.message = "Salutation can't be null."
                    appointment.errorinfo.code = 102
                Else
                    appointment.errorinfo.code = 102
                    appointment.errorinfo.message = "Error in blocking new appointment."
                End If
                appointment.apiVersion = AssemblyInfo.GetVersionNumber
                appointment.success = False
                appointment.errorlog = appointmentInfo.ApBk_AppDate & "  saveblockedappointment_token" & ex.Message
                appointment.data = Nothing
                appointment.message = Nothing
                Return appointment
            End Try

        Catch ex As Exception
            ' This catch leaves errorinfo as it stood and writes only errorlog. A failure before
            ' any error was set can therefore come back with an empty errorinfo message.
            genap.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            appointment.apiVersion = AssemblyInfo.GetVersionNumber
            appointment.success = False
            appointment.data = Nothing
            appointment.errorlog = appointmentInfo.ApBk_AppDate & " saveblockedappointment_token" & ex.Message
            Return appointment
        End Try
    End Function

    ''' <summary>
    ''' Emails an HTML request slip to the call-center address. It looks up the hospital name and
    ''' the doctor's name and department from the first rows of HospitalBLL and DoctorBLL results.
    ''' It returns whether SendMail succeeded, and returns False after logging any exception.
    ''' </summary>
    Private Shared Function SendApntSlipAsMail(ByVal sCallcentermail As String,
                                          ByVal sPatientName As String,
                                          ByVal sPatientNo As String,
                                          ByVal appointmentDate As String,
                                          ByVal sToken As String,
                                          ByVal slottime As String,
                                          ByVal HoCode As String,
                                          ByVal sDoctor As String,
                                          ByVal sMobile As String) As Boolean
        Dim gn As New GenFunction
        Try
            Dim sFrom As String = ""
            Dim portalBL As New PortalUserBLL
            Dim ochos As New DataTable
            Dim odoc As New DataTable
            Dim objHBLL As New HospitalBLL
            Dim objDnt As New DoctorBLL
            Dim ocri As New Criteria
            ' Both lookups must return at least one row. An empty result makes Rows(0) throw, and
            ' the catch turns that into False.
            ochos = objHBLL.RetrieveAsDt(ocri, HoCode)
            odoc = objDnt.GetDoctorInfo(sDoctor)
            Dim bodyPatApnt As New System.Text.StringBuilder()
            bodyPatApnt.Append("Hi Call center,")
            ' The body is HTML, so line breaks are written as "<br/>" tags. The newlines that
            ' AppendLine adds only affect the source text.
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append("Patient " & sPatientName & "  has requested for appointment with Dr. " & odoc.Rows(0)("DOC_NAME") & ". Request information follows:")
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Patient number: " & sPatientNo)
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Patient name  : " & sPatientName)
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Mobile number: " & sMobile)
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Location: " & ochos.Rows(0)("HospitalName"))
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Department  : " & odoc.Rows(0)("Dpc_Desc"))
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Doctor : " & odoc.Rows(0)("DOC_NAME"))
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append(" Date & Time : " & appointmentDate & " " & slottime)
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.AppendLine("<br/>")
            bodyPatApnt.Append("Note: Appointment request is through Mobile App/Patient portal")
            ' The subject is fixed, and the two empty arguments are passed through to SendMail
            ' unchanged.
            Dim bSendAppointmentFlg As Boolean = gn.SendMail(sCallcentermail, "Appointment Request from Mobile App/Patient portal ", bodyPatApnt.ToString, "", "")
            If bSendAppointmentFlg = True Then
                Return True
            Else
                Return False
            End If
        Catch exe As Exception
            gn.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & exe.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " Exception Source : " & exe.Source, Nothing, "", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Completes a blocked booking. It authenticates the caller from request headers, normalises
    ''' transactionStatus, and hands the booking, payment and fee details to
    ''' UpdateAppointment_Token. Code 101 means authentication failed, 502 means the update reported
    ''' failure, and 500 means an exception.
    ''' </summary>
    Public Function ConfirmAppointment(ByVal confirmRequest As ConfirmRequest) As AppointmentConfirm Implements IChatbotAPI.ConfirmAppointment
        Dim appConfirms As New AppointmentConfirm
        'api parameters
        Dim deptData As New DepartmentData
        Dim userCode As Integer = 0
        ' varCnt counts how many of the four request fields are non-blank.
        Dim varCnt As Integer = 0
        Try


            ' Both tokens come from the raw HTTP headers of the WCF request. A missing header
            ' yields Nothing.
            Dim app_token As String = System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item(System.ServiceModel.Channels.HttpRequestMessageProperty.Name).Headers("app-token")
            Dim userToken As String = System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item(System.ServiceModel.Channels.HttpRequestMessageProperty.Name).Headers("userToken")

            If IsNothing(app_token) Then
                app_token = ""
            End If

            ' A blank or missing app-token is rejected before any database call.
            If app_token.Trim.Length <= 0 Then
                'authentication failed
                appConfirms.errorinfo.code = 101
                appConfirms.errorinfo.message = "authentication failed"
                appConfirms.apiVersion = AssemblyInfo.GetVersionNumber
                appConfirms.success = False
                appConfirms.data = Nothing
                Return appConfirms
            End If

            If app_token.Trim.Length >= 0 Then 'Allowing Empty Appication Code 
                ' AuthenticateUser checks the user token against the app token. Only a result of 1
                ' lets the request proceed, and any other value returns 101.
                userCode = New LabResultBLL().AuthenticateUser(userToken, app_token)

                If userCode = 1 Then

                    If confirmRequest.doctorCode Is Nothing Then
                    Else
                        If confirmRequest.doctorCode.Trim.Length = 0 Then
                        Else
                            varCnt = varCnt + 1
                        End If
                    End If

                    If confirmRequest.hospitalCode Is Nothing Then
                    Else
                        If confirmRequest.hospitalCode.Trim.Length = 0 Then
                        Else
                            varCnt = varCnt + 1
                        End If
                    End If

                    If confirmRequest.bookingId Is Nothing Then
                    Else
                        If confirmRequest.bookingId.Trim.Length = 0 Then
                        Else
                            varCnt = varCnt + 1
                        End If
                    End If

                    If confirmRequest.transactionStatus Is Nothing Then
                    Else
                        If confirmRequest.transactionStatus.Trim.Length = 0 Then
                        Else
                            ' A transaction status of "Y" becomes "S". Any other non-blank value
                            ' becomes "F". A null or blank status is passed on unchanged.
                            If confirmRequest.transactionStatus = "Y" Then
                                confirmRequest.transactionStatus = "S"
                            Else
                                confirmRequest.transactionStatus = "F"
                            End If

                            varCnt = varCnt + 1
                        End If
                    End If
                    'success and fail confirmation
                    appConfirms = UpdateAppointment_Token(confirmRequest.bookingId, confirmRequest.doctorCode, confirmRequest.hospitalCode, CStr(confirmRequest.collectedAmount), confirmRequest.transactionId, "", confirmRequest.transactionStatus, "", "", "HOSPFEE", confirmRequest.regFee, confirmRequest.consultFee, confirmRequest.bookingFee)
                    If appConfirms.success Then
                        'if success data return from confirm appointment
                        appConfirms.data.patientId = confirmRequest.patientId
                        appConfirms.errorinfo = Nothing
                    Else
                        'failed data return from confirm appointment
                        appConfirms.errorinfo.code = 502
                        appConfirms.errorinfo.message = "Transaction failed"
                    End If
                Else
                    appConfirms.errorinfo.code = 101
                    appConfirms.errorinfo.message = "authentication failed"
                    appConfirms.apiVersion = AssemblyInfo.GetVersionNumber
                    appConfirms.success = False
                    appConfirms.data = Nothing
                End If

            Else
                appConfirms.errorinfo.code = 101
                appConfirms.errorinfo.message = "authentication failed"
                appConfirms.apiVersion = AssemblyInfo.GetVersionNumber
                appConfirms.success = False
                appConfirms.data = Nothing
            End If
            Return appConfirms
        Catch ex As Exception
            ' errorinfo can be Nothing after a successful update, so a fresh one is taken from a
            ' new AppointmentConfirm before code 500 is set.
            If appConfirms.errorinfo Is Nothing Then appConfirms.errorinfo = New AppointmentConfirm().errorinfo
            appConfirms.errorinfo.code = 500
            appConfirms.errorinfo.message = "internal server error"
            appConfirms.apiVersion = AssemblyInfo.GetVersionNumber
            appConfirms.success = False
            appConfirms.data = Nothing
            Return appConfirms
        End Try


    End Function

    ''' <summary>
    ''' Serialises the confirm request to JSON with JavaScriptSerializer and writes it to the log
    ''' file together with the request URL. It returns False if serialising or logging throws.
    ''' </summary>
    Private Function logResponse(confirmRequest As ConfirmRequest) As Boolean

        Try
            Dim gn As New GenFunction
            Dim requestString As String
            Dim serializer As System.Web.Script.Serialization.JavaScriptSerializer = New System.Web.Script.Serialization.JavaScriptSerializer()
            ' The whole ConfirmRequest is serialised, so every public property, including the
            ' payment fields, ends up in the log text.
            requestString = serializer.Serialize(confirmRequest)
            'Storing the details in log file
            gn.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , API Response: " & requestString.ToString & " API Path : " & HttpContext.Current.Request.RawUrl, Nothing, "", "")
            Return True
        Catch

            Return False
        End Try

    End Function

End Class
End Namespace

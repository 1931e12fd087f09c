' Implements three chatbot web service operations: looking up a patient's record details, listing
' a doctor's sessions, and returning a doctor's tokens together with a fee breakdown. Each
' operation reads the "app-token" and "userToken" HTTP headers from the current WCF operation
' context, rejects a blank app token with code 101, and passes both headers to
' LabResultBLL.AuthenticateUser. Only a status of 1 lets the request continue. The business-layer
' classes return DataTables, which are copied row by row into the response DTO; each response sets
' success, apiVersion, errorinfo and data. Any exception is caught and turned into a code 500
' response.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Razorpay.Api
Imports System.Web


Namespace ChatbotAPI
    Partial Public Class ChatbotAPI
        Implements IChatbotAPI

        ''' <summary>
        ''' Requires at least two of mobile number, date of birth and MRD number before querying,
        ''' and copies the matching patient row into an MRDinfO. Failures come back as a DTO with an
        ''' error code, not as an exception: 101 for authentication, 102 for too few inputs or no
        ''' match, and 500 for anything thrown.
        ''' </summary>
        Public Function GetMRDNumberDetails(ByVal mrdRequest As MRDRequest) As MRDdto Implements IChatbotAPI.GetMRDNumberDetails
            Dim patDto As New PatientDto
            Dim mrdDto As New MRDdto
            Dim mrdinformation As New MRDinfO
            Dim authenticatedstatus As Integer = 0
            Dim validationstatus As Boolean = False
            Dim DOB As String
            Dim counter As Integer = 0
            Dim hospSettingsDto As New HospitalSettingsDto
            Dim settingBAL As New SettingsBLL
            Try
                ' The raw HTTP request property exposes the headers; a header that is absent reads
                ' as Nothing, so compareToken can reach AuthenticateUser as Nothing.
                Dim httpRequest = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim strAppToken As String = httpRequest.Headers("app-token")
                Dim compareToken As String = httpRequest.Headers("userToken")
                If IsNothing(strAppToken) Then
                    strAppToken = ""
                End If
                ' A missing or whitespace-only app token is rejected here, before any database
                ' call, and gets the same 101 response as a failed authentication.
                If strAppToken.Trim.Length <= 0 Then
                    mrdDto.errorinfo.code = 101
                    mrdDto.errorinfo.message = "Authentication Failed"
                    mrdDto.apiVersion = AssemblyInfo.GetVersionNumber
                    mrdDto.success = False
                    mrdDto.data = Nothing
                    Return mrdDto
                End If
                If strAppToken.Trim.Length >= 0 Then
                    Dim bal As New LabResultBLL
                    ' Any status other than 1 falls through to the 101 "Authentication Failed"
                    ' branch near the end of this block.
                    authenticatedstatus = bal.AuthenticateUser(compareToken, strAppToken)
                    If authenticatedstatus = 1 Then
                        ' The mobile number is tested without Trim, so a value of only spaces
                        ' still counts as supplied; the date of birth and MRD checks do trim.
                        If mrdRequest.mobNo Is Nothing Then

                        ElseIf mrdRequest.mobNo.Length = 0 Then

                        Else
                            counter = counter + 1
                        End If
                        If mrdRequest.dateOfBirth Is Nothing Then

                        ElseIf (mrdRequest.dateOfBirth.Trim.Length > 0) Then
                            counter = counter + 1
                        End If

                        If mrdRequest.MRDNo Is Nothing Then

                        ElseIf mrdRequest.MRDNo.Trim.Length > 0 Then
                            counter = counter + 1
                        End If
                        ' Non-empty MRD numbers whose trimmed length is not 10 go through
                        ' PatientNoConvert, and appending "" turns a Nothing result into an empty
                        ' string; a 10-character value is passed on as typed.
                        If mrdRequest.MRDNo IsNot Nothing AndAlso (mrdRequest.MRDNo.Trim.Length <> 10 And mrdRequest.MRDNo.Trim.Length > 0) Then
                            mrdRequest.MRDNo = (New PortalUserBLL).PatientNoConvert(mrdRequest.MRDNo) & ""
                        End If

                        ' Example: mobile plus date of birth gives counter 2 and the lookup runs;
                        ' an MRD number alone gives 1 and the request ends with code 102 without
                        ' querying.
                        If counter >= 2 Then
                            Dim date_dob As New Date
                            ' In VB a Nothing string equals "", so a missing date of birth also
                            ' takes the Else branch and DOB becomes empty.
                            If mrdRequest.dateOfBirth <> "" Then
                                ' The request date is parsed as year/month/day and re-emitted
                                ' day/month/year for the query; the "yyy" pattern prints at least
                                ' three year digits, so a four-digit year appears in full.
                                Call _genFun.ConvertToDate(mrdRequest.dateOfBirth, date_dob, "yyyy/MM/dd")
                                DOB = date_dob.ToString("dd/MM/yyy")
                            Else
                                DOB = ""
                            End If
                            ' Nothing inputs are passed as empty strings, so the lookup always
                            ' receives three string arguments.
                            Dim dt As DataTable = (New PortalUserBLL).GetMRDdetailsforAPI(DOB, If(mrdRequest.mobNo Is Nothing, "", mrdRequest.mobNo), If(mrdRequest.MRDNo Is Nothing, "", mrdRequest.MRDNo))
                            If dt Is Nothing Then
                                mrdDto.errorinfo.code = 102
                                mrdDto.errorinfo.message = "No Patient found"
                                mrdDto.success = False
                                mrdDto.data = Nothing
                                mrdDto.apiVersion = AssemblyInfo.GetVersionNumber
                                Return mrdDto
                            End If
                            ' Every row writes into the same mrdinformation instance, and data
                            ' points at that instance, so after the loop the response holds the
                            ' values of the last row.
                            If dt.Rows.Count > 0 Then
                                mrdDto.success = True
                                mrdDto.apiVersion = AssemblyInfo.GetVersionNumber
                                mrdDto.errorinfo.message = Nothing
                                For i As Integer = 0 To dt.Rows.Count - 1
                                    mrdinformation.mobNo = dt.Rows(i)("ptc_mobile").ToString.Trim
                                    Dim dtdata As DataTable
                                    ' The portal user id is found through the row's mobile number;
                                    ' the first match's pun_slno is used, and an empty string
                                    ' means no portal account matched.
                                    dtdata = (New PortalUserBLL).GetUserId(mrdinformation.mobNo)
                                    If dtdata.Rows.Count > 0 Then
                                        Dim userid As String = dtdata.Rows(0)("pun_slno").ToString.Trim
                                        mrdinformation.userId = userid
                                    Else
                                        mrdinformation.userId = ""
                                    End If
                                    mrdinformation.name = dt.Rows(i)("ptc_ptname").ToString.Trim
                                    mrdinformation.dateOfBirth = dt.Rows(i)("ptd_dob").ToString.Trim
                                    mrdinformation.MRDNo = dt.Rows(i)("PT_NO").ToString.Trim
                                    mrdinformation.gender = dt.Rows(i)("ptc_sex").ToString.Trim
                                    mrdinformation.saCode = dt.Rows(i)("SA_CODE").ToString.Trim
                                    mrdinformation.saDescription = dt.Rows(i)("sac_desc").ToString.Trim
                                    mrdinformation.saAlias = dt.Rows(i)("sac_alias").ToString.Trim
                                    mrdDto.data = mrdinformation
                                Next
                                ' errorinfo is cleared only on this success path; the failure
                                ' branches keep it so the code and message are returned.
                                mrdDto.errorinfo = Nothing
                            Else
                                mrdDto.apiVersion = AssemblyInfo.GetVersionNumber
                                mrdDto.errorinfo.code = 102
                                mrdDto.errorinfo.message = "No Patient found"
                                mrdDto.success = False
                                mrdDto.data = Nothing
                            End If


                        Else
                            mrdDto.apiVersion = AssemblyInfo.GetVersionNumber
                            mrdDto.errorinfo.code = 102
                            mrdDto.errorinfo.message = "No patient found"
                            mrdDto.success = False
                            mrdDto.data = Nothing
                        End If

                    Else
                        mrdDto.errorinfo.code = 101
                        mrdDto.errorinfo.message = "Authentication Failed"
                        mrdDto.success = False
                        mrdDto.data = Nothing
                    End If
                End If
                Return mrdDto
            Catch ex As Exception
                If mrdDto.errorinfo Is Nothing Then mrdDto.errorinfo = New MRDdto().errorinfo
                mrdDto.errorinfo.code = 500
                mrdDto.errorinfo.message = "Internal Server Error"
                mrdDto.apiVersion = AssemblyInfo.GetVersionNumber
                mrdDto.success = False
                mrdDto.data = Nothing
                Return mrdDto
            End Try
        End Function
        ''' <summary>
        ''' Returns the sessions for a doctor and hospital. Unlike the other two operations, it does
        ''' not check the request fields before calling GetDoctorSessions, and a failed
        ''' authentication returns code 102.
        ''' </summary>
        Function GetDoctorSessionList(ByVal DoctorSessionListRequest As DoctorSessionListRequest) As Session Implements IChatbotAPI.GetDoctorSessionList
            Dim hsession As New Session
            Dim sdata As New SessionData
            Dim flag As Integer = 0
            Try
                Dim httpRequest = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim strAppToken As String = httpRequest.Headers("app-token")
                Dim compareToken As String = httpRequest.Headers("userToken")
                If IsNothing(strAppToken) Then
                    strAppToken = ""
                End If
                ' A blank app token is rejected here with code 101, before any database work.
                If strAppToken.Trim.Length <= 0 Then
                    hsession.errorinfo.code = 101
                    hsession.errorinfo.message = "Authentication Failed"
                    hsession.apiVersion = AssemblyInfo.GetVersionNumber
                    hsession.success = False
                    hsession.data = Nothing
                    Return hsession
                End If
                If strAppToken.Trim.Length > 0 Then
                    Dim bal As New LabResultBLL
                    Dim authenticatedstatus = bal.AuthenticateUser(compareToken, strAppToken)
                    If authenticatedstatus = 1 Then
                        Dim mdo As New PortalUserBLL
                        ' A Nothing table is not treated as an error: the Else branch reports
                        ' success with whatever sessionList sdata was created with.
                        Dim dt As DataTable = mdo.GetDoctorSessions(DoctorSessionListRequest.doctorCode, DoctorSessionListRequest.hospitalCode)
                        If Not dt Is Nothing Then
                            hsession.success = True
                            hsession.apiVersion = AssemblyInfo.GetVersionNumber
                            hsession.message = ""
                            ' Session times are shown only when the app setting is exactly "1"; a
                            ' missing setting is treated as "0".
                            Dim ShowSessionTimeinChatbot As String = System.Configuration.ConfigurationManager.AppSettings("ShowSessionTimeinChatbot")
                            If (IsNothing(ShowSessionTimeinChatbot)) Then ShowSessionTimeinChatbot = "0"

                            For i As Integer = 0 To dt.Rows.Count - 1
                                Dim slist As New SessionList
                                ' Appending "" makes a DBNull column read as an empty string
                                ' before Trim.
                                slist.sessionCode = (dt.Rows(i)("CS_CODE") & "").Trim
                                ' And (not AndAlso) evaluates both tests; with times present and
                                ' the setting on, a description "Morning" with times 09:00 and
                                ' 12:00 becomes "Morning(09:00 - 12:00)".
                                If dt.Rows(i)("CSN_STIME").ToString <> "" And ShowSessionTimeinChatbot = "1" Then
                                    slist.sessionName = (dt.Rows(i)("CSC_DESC") & "").Trim & "(" & dt.Rows(i)("CSN_STIME").ToString & " - " & dt.Rows(i)("CSN_ETIME").ToString & ")"
                                Else
                                    slist.sessionName = (dt.Rows(i)("CSC_DESC") & "").Trim
                                End If

                                ' The doctor and hospital codes are echoed from the request into
                                ' every list entry, not read from the table.
                                slist.doctorCode = DoctorSessionListRequest.doctorCode
                                slist.hospitalCode = DoctorSessionListRequest.hospitalCode
                                sdata.sessionList.Add(slist)
                            Next

                            hsession.data.sessionList = sdata.sessionList
                            hsession.errorinfo = Nothing
                        Else
                            hsession.errorinfo = Nothing
                            hsession.message = ""
                            hsession.apiVersion = AssemblyInfo.GetVersionNumber
                            hsession.success = True
                            hsession.data.sessionList = sdata.sessionList
                        End If
                    Else
                        ' In this method an AuthenticateUser status other than 1 returns 102
                        ' "Invalid request", where the other two methods return 101.
                        hsession.errorinfo.code = 102
                        hsession.errorinfo.message = "Invalid request"
                        hsession.message = ""
                        hsession.apiVersion = AssemblyInfo.GetVersionNumber
                        hsession.success = False
                        hsession.data = Nothing
                    End If

                    Return hsession
                Else
                    hsession.errorinfo.code = 101
                    hsession.errorinfo.message = "Authentication Failed"
                    hsession.apiVersion = AssemblyInfo.GetVersionNumber
                    hsession.success = False
                    hsession.data = Nothing
                    Return hsession
                End If
            Catch ex As Exception
                ' Recreates errorinfo from a fresh Session when the success path has already set
                ' it to Nothing, so the 500 details can be written.
                If hsession.errorinfo Is Nothing Then hsession.errorinfo = New Session().errorinfo
                hsession.errorinfo.code = 500
                hsession.errorinfo.message = "Internal Server Error"
                hsession.apiVersion = AssemblyInfo.GetVersionNumber
                hsession.success = False
                hsession.data = Nothing
                Return hsession
            End Try
        End Function

        ''' <summary>
        ''' Builds the token list for a doctor, hospital and date, then adds registration,
        ''' consultation and booking fees for the patient.
        ''' </summary>
        Public Function GetDoctorTokens(ByVal timeslotrequest As TimeSlotRequest) As DoctorToken Implements IChatbotAPI.GetDoctorTokens
            Dim dtoDoctorToken As New DoctorToken
            Dim dtoDepartment As New DepartmentData
            Dim result As DoctorToken
            Dim authenticatedstatus As Integer = 0
            Dim validationstatus As Integer = 0

            Try
                Dim httpRequest = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim strAppToken As String = httpRequest.Headers("app-token")
                Dim compareToken As String = httpRequest.Headers("userToken")

                If IsNothing(strAppToken) Then
                    strAppToken = ""
                End If
                If strAppToken.Trim.Length <= 0 Then
                    dtoDoctorToken.errorinfo.code = 101
                    dtoDoctorToken.errorinfo.message = "authentication failed"
                    dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                    dtoDoctorToken.success = False
                    dtoDoctorToken.data = Nothing
                    result = dtoDoctorToken
                    Return result
                End If
                If strAppToken.Trim.Length >= 0 Then
                    Dim bal As New LabResultBLL
                    authenticatedstatus = bal.AuthenticateUser(compareToken, strAppToken)
                    If authenticatedstatus = 1 Then
                        ' All three of doctorCode, hospitalCode and appointmentDate must be
                        ' non-blank after trimming; validationstatus reaches 3 only then.
                        If timeslotrequest.doctorCode Is Nothing Then
                        ElseIf timeslotrequest.doctorCode.Trim.Length = 0 Then
                        Else
                            validationstatus = validationstatus + 1

                        End If
                        If timeslotrequest.hospitalCode Is Nothing Then
                        ElseIf timeslotrequest.hospitalCode.Trim.Length = 0 Then
                        Else
                            validationstatus = validationstatus + 1

                        End If
                        If timeslotrequest.appointmentDate Is Nothing Then
                        ElseIf timeslotrequest.appointmentDate.Trim.Length = 0 Then
                        Else
                            validationstatus = validationstatus + 1
                        End If
                        If validationstatus >= 3 Then
                            Dim amt As Decimal

                            Dim appFeeObj As New ApplicableFees
                            Dim appDal = New AppointmentBLL
                            Dim hsDto As New HospitalSettingsDto
                            Dim hsBal As New SettingsBLL
                            ' Token data is filled only when the hospital's AppointmentMode is 1;
                            ' in any other mode dtoDoctorToken stays the fresh object from the
                            ' start of the method.
                            hsDto = hsBal.GetHospitalSettingsForApi
                            If hsDto.AppointmentMode = 1 Then
                                dtoDoctorToken = apptoken_nextavailabledayview(timeslotrequest.appointmentDate, timeslotrequest.hospitalCode, timeslotrequest.doctorCode)
                            End If

                            ' Fees are worked out only when a token list exists and
                            ' bookingAvailable is True; otherwise every fee is set to zero below.
                            If Not IsNothing(dtoDoctorToken.data.tokenList) And dtoDoctorToken.data.bookingAvailable = True Then
                                Dim bll As New PatientBLL
                                Dim sPtDto As New PatientDto
                                Dim sFeeCalcDto As New AppFeeCalcDTO
                                Dim sCriteria As New Criteria
                                Dim dt_feesdetailsFees As DataTable
                                Dim patientNo As String = timeslotrequest.patientId
                                Dim appconsultationfees() As String
                                If patientNo Is Nothing Then patientNo = ""
                                ' Patient numbers that are non-empty and not 10 characters long
                                ' are converted, in the same way the MRD number is handled in
                                ' GetMRDNumberDetails.
                                If patientNo.Trim.Length <> 10 And patientNo.Trim.Length > 0 Then
                                    patientNo = (New PortalUserBLL).PatientNoConvert(patientNo) & ""   'Converting into 10 digit "0000000306"
                                End If
                                Dim date_requiredate As New Date
                                ' appointmentDate passed validation as non-blank; if it does not
                                ' parse as year/month/day, today's date is used for the fee
                                ' lookup.
                                If timeslotrequest.appointmentDate = "" Then
                                    date_requiredate = Date.Today
                                Else
                                    If Not _genFun.ConvertToDate(timeslotrequest.appointmentDate, date_requiredate, "yyyy/MM/dd") Then date_requiredate = Date.Today
                                End If

                                If patientNo.Length > 0 Then
                                    sCriteria.Add("PtNo", "=", patientNo, "")
                                    ' Only the first patient returned for the number is used.
                                    sPtDto = bll.Retrieve(sCriteria)(0)
                                Else
                                    sPtDto = New PatientDto
                                    sPtDto.PtNo = ""
                                    sPtDto.PtdRenewDate = Date.Today
                                End If

                                ' When no patient is found or none was given, a blank patient
                                ' whose renewal date is today is passed instead, so
                                ' GetFeesForPatient still gets an object.
                                If IsNothing(sPtDto) Then
                                    sPtDto = New PatientDto
                                    sPtDto.PtNo = ""
                                    sPtDto.PtdRenewDate = Date.Today
                                End If
                                sPtDto.MultiHospitalCode = timeslotrequest.hospitalCode
                                ' Next Function gets the fee and related info to a dataTable
                                sFeeCalcDto.RequiredDate = date_requiredate
                                sFeeCalcDto.Doctor = timeslotrequest.doctorCode
                                dt_feesdetailsFees = (New AppointmentBLL).GetFeesForPatient(sPtDto, sFeeCalcDto, "PATIENTPORTAL", "D")
                                If Not IsNothing(dt_feesdetailsFees) AndAlso dt_feesdetailsFees.Rows.Count > 0 Then
                                    For i As Integer = 0 To dt_feesdetailsFees.Rows.Count - 1
                                        ' Rows are classified by TYP: "RN" fills regFee, "CN"
                                        ' fills consultFee, and any other type fills bookingFee; a
                                        ' later row of the same type overwrites an earlier one.
                                        If dt_feesdetailsFees.Rows(i)("TYP").ToString = "RN" Then 'reg fee
                                            dtoDoctorToken.data.regFee = (dt_feesdetailsFees.Rows(i)("FEE").ToString)
                                        ElseIf dt_feesdetailsFees.Rows(i)("TYP").ToString = "CN" Then
                                            ' FeesColumn is a comma-separated list; blank first
                                            ' and second items are read as 0, and when it has
                                            ' eight items the eighth is read the same way.
                                            appconsultationfees = dt_feesdetailsFees.Rows(i)("FeesColumn").split(",")
                                            If appconsultationfees(0) = "" Then appconsultationfees(0) = "0"
                                            If appconsultationfees(1) = "" Then appconsultationfees(1) = "0"
                                            If appconsultationfees.Count() = 8 Then
                                                If appconsultationfees(7) = "" Then appconsultationfees(7) = "0"
                                                ' Example: FEE 500 with an eighth item of 50 gives
                                                ' 450; with the eighth item 0 and the first two
                                                ' items 500 and 10, it gives 500 - 500*10/100 = 450.
                                                If appconsultationfees(7) <> "0" Then 'this represents total discount value
                                                    amt = Val(dt_feesdetailsFees.Rows(i)("FEE")) - Convert.ToDecimal(appconsultationfees(7))
                                                Else
                                                    amt = dt_feesdetailsFees.Rows(i)("FEE") - ((Convert.ToDecimal(appconsultationfees(0)) * Convert.ToDecimal(appconsultationfees(1)) / 100))
                                                End If
                                            Else
                                                amt = dt_feesdetailsFees.Rows(i)("FEE") - ((Convert.ToDecimal(appconsultationfees(0)) * Convert.ToDecimal(appconsultationfees(1)) / 100))
                                            End If

                                            dtoDoctorToken.data.consultFee = amt.ToString
                                        Else
                                            dtoDoctorToken.data.bookingFee = (dt_feesdetailsFees.Rows(i)("FEE").ToString)
                                        End If
                                    Next
                                    ' The three fee fields are combined into sumFee only after
                                    ' every fee row has been read.
                                    dtoDoctorToken.data.sumFee = dtoDoctorToken.data.regFee + dtoDoctorToken.data.consultFee + dtoDoctorToken.data.bookingFee
                                Else
                                    ' When no fee rows come back, only a message is set and the
                                    ' fee fields keep the values they had from token lookup.
                                    dtoDoctorToken.message = "Could not find any fee for the patient"
                                End If
                                dtoDoctorToken.data.requestedDate = timeslotrequest.appointmentDate
                                dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                                ' availableDateList is cleared once fees are attached; the
                                ' zero-fee branch below leaves it as it was.
                                dtoDoctorToken.data.availableDateList = Nothing
                            Else
                                dtoDoctorToken.data.sumFee = 0
                                dtoDoctorToken.data.regFee = 0
                                dtoDoctorToken.data.consultFee = 0
                                dtoDoctorToken.data.bookingFee = 0
                                dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                                dtoDoctorToken.data.requestedDate = timeslotrequest.appointmentDate
                            End If
                            result = dtoDoctorToken
                            Return result
                        Else
                            ' Reached when any of the three request fields is blank; the code is
                            ' 102 and the message is lowercase, unlike the other methods.
                            dtoDoctorToken.errorinfo.code = 102
                            dtoDoctorToken.errorinfo.message = "invalid request"
                            dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                            dtoDoctorToken.success = False
                            dtoDoctorToken.data = Nothing
                        End If
                    Else
                        dtoDoctorToken.errorinfo.code = 101
                        dtoDoctorToken.errorinfo.message = "authentication failed"
                        dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                        dtoDoctorToken.success = False
                        dtoDoctorToken.data = Nothing
                    End If
                Else
                    dtoDoctorToken.errorinfo.code = 101
                    dtoDoctorToken.errorinfo.message = "authentication failed"
                    dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                    dtoDoctorToken.success = False
                    dtoDoctorToken.data = Nothing

                End If
                result = dtoDoctorToken
                Return result
            Catch ex As Exception
                ' Logs the method name, exception message, request URL and source before building
                ' the 500 response.
                _genFun.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
                ' errorinfo is replaced with a new ErrorInfo regardless of its current state, so
                ' the code and message assignments below always have an object to write to.
                dtoDoctorToken.errorinfo = New ErrorInfo

                dtoDoctorToken.errorinfo.code = 500
                dtoDoctorToken.errorinfo.message = "Internal server error"
                dtoDoctorToken.apiVersion = AssemblyInfo.GetVersionNumber
                dtoDoctorToken.success = False
                dtoDoctorToken.data = Nothing
                result = dtoDoctorToken
                Return result
            End Try
        End Function
    End Class
End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports CylazaFx40.Mediware.CAS.SqlDataLayer

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Handles a mobile request to record a nursing note. It authenticates the caller from HTTP
        ''' headers, checks the body fields one at a time, builds a nursing-note record and saves
        ''' it, then writes a transaction log entry. Every failure path returns the same response
        ''' object with success left false and errorinfo filled in, so callers never receive an
        ''' exception from this method.
        ''' </summary>
        Public Function AddNurseNote(nurseNote As NurseNote) As NurseNoteResponse Implements IEmrAPI.AddNurseNote

            Dim nurseNoteResponse As New NurseNoteResponse
            Dim mobAppSettingsBLL As New MobAppSettingsBLL
            Dim tokenCount As Integer
            Dim genFun As New GenFunction
            Dim isValiduserToken As Boolean = Nothing
            Dim dt As New DataTable

            Try
                ' Reads the raw HTTP request attached to the current WCF operation, because the
                ' caller's identity comes from custom headers rather than from the message body.
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim userToken As String = request.Headers.Item("userToken")
                Dim userId As String = request.Headers.Item("userId")
                Dim userType As String = request.Headers.Item("userType")
                Dim clientType As String = request.Headers.Item("clientType")
                Dim deviceName As String = request.Headers.Item("deviceName")
                Dim appVersionName As String = request.Headers.Item("appVersionName")

                ' Absent headers become empty strings so that ValidateUserToken can call Trim on
                ' them without a null reference; an empty token or user id then fails validation
                ' and yields "Authentication Failed".
                If IsNothing(userToken) Then
                    userToken = ""
                End If

                If IsNothing(userId) Then
                    userId = ""
                End If

                ' userType defaults to "D" when the header is missing; it is not passed on to any
                ' call below.
                If IsNothing(userType) Then
                    userType = "D"
                End If

                ' apiVersion is set before authentication so that even an "Authentication Failed"
                ' response reports the service version.
                nurseNoteResponse.apiVersion = AssemblyInfo.GetVersionNumber()

                ' ValidateUserToken returns False for an empty token or user id and for any lookup
                ' exception, so only a token confirmed by VerifyAppToken reaches the branch below.
                isValiduserToken = ValidateUserToken(userToken, userId)

                If isValiduserToken = True Then
                    ' Each validation step stores its specific error in errorinfo and then throws.
                    ' The catch block keeps an errorinfo that is already set, so the client sees
                    ' the first failing field (IP number, then patient, hospital, date, notes)
                    ' instead of a generic server error.
                    If String.IsNullOrEmpty(nurseNote.ipNo) Then
                        nurseNoteResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                        Throw New Exception(nurseNoteResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseNote.patientId) Then
                        nurseNoteResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(nurseNoteResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseNote.hospitalCode) Then
                        nurseNoteResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(nurseNoteResponse.errorinfo.message)
                    End If

                    Dim entDate As DateTime
                    ' notesDate must parse with the shared LONGDATETIMEFORMAT; a missing or
                    ' differently shaped value is rejected here, and the parsed value becomes the
                    ' record's EntryDate.
                    If genFun.ConvertToDate(nurseNote.notesDate, entDate, LONGDATETIMEFORMAT) = False Then
                        nurseNoteResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Entry Date")
                        Throw New Exception(nurseNoteResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseNote.notes) Then
                        nurseNoteResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Notes")
                        Throw New Exception(nurseNoteResponse.errorinfo.message)
                    End If

                    ' IPNursingNotesBLL is used twice: to derive the outlet code and to save the
                    ' record.
                    Dim inPatObj As New IPNursingNotesBLL
                    Dim IPNursingDto As New IPNursingNotesDto
                    With IPNursingDto
                        .MultiHospitalCode = nurseNote.hospitalCode
                        .NursingNote = nurseNote.notes
                        .IPNO = nurseNote.ipNo
                        ' The outlet code is looked up from the IP number rather than taken from
                        ' the request, so it always matches the admission.
                        .OuCode = inPatObj.GetOutLetCode(nurseNote.ipNo)
                        .PatNumber = nurseNote.patientId
                        .PlanOfAction = nurseNote.planOfAction
                        ' The boolean precautionAlert is stored as the single-character flag "Y"
                        ' or "N"; false and true map to "N" and "Y" respectively.
                        .PrecAlert = IIf(nurseNote.precautionAlert = True, "Y", "N")
                        .UserCode = userId
                        .EntryDate = entDate
                        .NursingNote = nurseNote.notes


                    End With
                    ' A False result from the save is reported as an internal server error but is
                    ' not thrown, so the transaction log below is still written for failed saves.
                    If inPatObj.SaveNursingNote(IPNursingDto, "", "") Then
                        nurseNoteResponse.data = nurseNote
                        nurseNoteResponse.success = True
                        nurseNoteResponse.errorinfo = Nothing
                    Else
                        nurseNoteResponse.data = nurseNote
                        nurseNoteResponse.success = False
                        nurseNoteResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")

                    End If

                    ' The transaction log is written only on the authenticated path, after the
                    ' save attempt. Validation failures throw past it and authentication failures
                    ' return before it, so neither is logged here.
                    Dim obj As New MobappTransactionLog
                    obj.APINAME = "AddNurseNote"
                    obj.DO_CODE = ""
                    obj.MH_CODE = nurseNote.hospitalCode
                    obj.DESCRIPTION = "/v1/inpatient/nursenote_add"
                    ' Serializes every request header into a JSON object keyed by header name. The
                    ' userToken header, matched without regard to case, is written as "***" so the
                    ' token value never reaches the log.
                    Dim json As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(h) h, Function(h) If(String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(h))))
                    obj.headerData = json
                    MobileapptransactioLog(obj)


                    Return nurseNoteResponse
                Else
                    ' A failed token check returns immediately with success left at its default
                    ' and no data, and without writing a log entry.
                    nurseNoteResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return nurseNoteResponse
                End If


            Catch ex As Exception
                ' errorinfo is only replaced when no validation step set it. Input errors
                ' therefore keep their specific message, and any other exception, such as one from
                ' the data layer, becomes "internal server error".
                If IsNothing(nurseNoteResponse.errorinfo) Then
                    nurseNoteResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If

                nurseNoteResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                nurseNoteResponse.success = False
                ' data is cleared on failure, so the client never gets its own note echoed back in
                ' an error response.
                nurseNoteResponse.data = Nothing
                ' Writes the declaring class name, method name, exception message and request URL
                ' to the log file. The exception object is passed along too.
                Call genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return nurseNoteResponse
        End Function

        ''' <summary>
        ''' Returns True only when both values are non-blank and VerifyAppToken accepts the token
        ''' for the "UserToken" kind under the shared application id. In a Boolean function, Return
        ''' Nothing yields False.
        ''' </summary>
        Private Function ValidateUserToken(UserToken As String, UserCode As String) As Boolean
            Dim gf As New GenFunction
            Try
                ' Or evaluates both sides, so a null argument would throw here. The catch below
                ' turns that into False, and the callers replace null headers with empty strings
                ' first.
                If UserToken.Trim.Length <= 0 Or UserCode.Trim.Length <= 0 Then Return Nothing
                Dim mobAppSettingsBLL As New MobAppSettingsBLL
                ' The application id sAppID is shared by every endpoint in this class, so a token
                ' is only valid for this application.
                Return mobAppSettingsBLL.VerifyAppToken(sAppID, UserToken, "UserToken", UserCode)
            Catch ex As Exception
                Call gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                ' Any exception during verification is logged and treated as a failed login rather
                ' than being passed to the caller.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Removes markup from a string and returns the original input unchanged if the regular
        ''' expression work throws.
        ''' </summary>
        Private Function StripHtmlTags(ByVal sHtml As String) As String
            Try
                Dim result As String = ""
                ' The pattern drops every angle-bracket tag. It also drops the two-character text
                ' backslash followed by n, because VB string literals keep the backslash, so the
                ' regex sees an escaped backslash and a literal n. For example, "<b>Hi</b>"
                ' becomes "Hi".
                result = System.Text.RegularExpressions.Regex.Replace(sHtml, "<[^>]*>|\\n", "")
                ' The non-breaking space entity becomes an ordinary space; other HTML entities are
                ' left as they are.
                result = System.Text.RegularExpressions.Regex.Replace(result, "&nbsp;", " ")

                Return result
            Catch ex As Exception
                Return sHtml
            End Try
        End Function

        ''' <summary>
        ''' Creates or updates an inpatient diet booking. It authenticates from headers, validates
        ''' the IP number, patient, hospital and booking date, and copies the request plus its diet
        ''' items into a booking record. It then updates when a booking serial number is supplied
        ''' and inserts otherwise, and logs the transaction.
        ''' </summary>
        Public Function AddDietBooking(DietBook As DietBooking) As DietBookingResponse Implements IEmrAPI.AddDietBooking
            Dim DietBookingResponse As New DietBookingResponse
            Dim mobAppSettingsBLL As New MobAppSettingsBLL
            Dim tokenCount As Integer
            Dim genFun As New GenFunction
            Dim isValiduserToken As Boolean = Nothing
            Dim dt As New DataTable

            Try
                ' As in AddNurseNote, identity comes from the userToken and userId headers of the
                ' raw HTTP request.
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim userToken As String = request.Headers.Item("userToken")
                Dim userId As String = request.Headers.Item("userId")
                Dim userType As String = request.Headers.Item("userType")
                Dim clientType As String = request.Headers.Item("clientType")
                Dim deviceName As String = request.Headers.Item("deviceName")
                Dim appVersionName As String = request.Headers.Item("appVersionName")

                If IsNothing(userToken) Then
                    userToken = ""
                End If

                If IsNothing(userId) Then
                    userId = ""
                End If

                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' apiVersion is stamped before authentication so that every response carries it.
                DietBookingResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                isValiduserToken = ValidateUserToken(userToken, userId)
                If isValiduserToken = True Then

                    If String.IsNullOrEmpty(DietBook.ipNo) Then
                        DietBookingResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                        Throw New Exception(DietBookingResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(DietBook.patientId) Then
                        DietBookingResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(DietBookingResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(DietBook.hospitalCode) Then
                        DietBookingResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(DietBookingResponse.errorinfo.message)
                    End If

                    Dim entDate As DateTime
                    ' BookedDate is validated against the day/month/four-digit-year format. The
                    ' parsed value is only used for this check; the record's date is parsed again
                    ' below.
                    If genFun.ConvertToDate(DietBook.BookedDate, entDate, "dd/MM/yyyy") = False Then
                        DietBookingResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Entry Date")
                        Throw New Exception(DietBookingResponse.errorinfo.message)
                    End If
                    ' The booking record is built in full before either database call, so a
                    ' malformed item list throws before anything is written.
                    Dim InPatDietobj As New InPatDietBookingBLL
                    Dim InPatDietbookDto As New InPatDietBookingDto
                    With InPatDietbookDto
                        .HospitalCode = DietBook.hospitalCode
                        .PatientNo = DietBook.patientId
                        .InPatNo = DietBook.ipNo
                        .DietBookSlNo = DietBook.DietBookSlNo
                        ' In VB, comparing Nothing with "" is True, so null and empty date strings
                        ' are both skipped and leave the record's date fields at their defaults.
                        ' The conversion result is ignored here, but BookedDate has already passed
                        ' the check above.
                        If DietBook.BookedDate <> "" Then genFun.ConvertToDate(DietBook.BookedDate, .BookedDate, "dd/MM/yyyy")
                        If DietBook.BookedToDate <> "" Then genFun.ConvertToDate(DietBook.BookedToDate, .BookedToDate, "dd/MM/yyyy")
                        ' The two audit timestamps use a 12-hour clock with an AM/PM designator,
                        ' unlike the date-only booking range above.
                        If DietBook.USEREDDATE <> "" Then genFun.ConvertToDate(DietBook.USEREDDATE, .USEREDDATE, "dd/MM/yyyy hh:mm:ss tt")
                        If DietBook.NSEDDATE <> "" Then genFun.ConvertToDate(DietBook.NSEDDATE, .NSEDDATE, "dd/MM/yyyy hh:mm:ss tt")
                        .OutLetCode = DietBook.OutLetCode
                        .Bedcode = DietBook.Bedcode
                        .UserCode = userId
                        .DietRemarks = DietBook.DietRemarks
                        .DietType = DietBook.DietType
                        .OutLetCode = DietBook.OutLetCode

                        With DietBook

                            ' Copies each requested item into a new DietItem in the same order. An
                            ' empty list adds nothing; a null DietList throws, and the catch
                            ' reports it as an internal server error.
                            For i As Integer = 0 To DietBook.DietList.Count - 1
                                Dim objDietitemDto As New DietItem
                                objDietitemDto.DietBookedToPerson = .DietList(i).DietBookedToPerson
                                objDietitemDto.ExtraFoodCode = .DietList(i).ExtraFoodCode
                                objDietitemDto.Qty = .DietList(i).Qty
                                objDietitemDto.SupplyTimeCode = .DietList(i).SupplyTimeCode
                                objDietitemDto.DietBookOrders = .DietList(i).DietBookOrders
                                objDietitemDto.DgCode = .DietList(i).DgCode
                                objDietitemDto.Chargeable = .DietList(i).Chargeable
                                objDietitemDto.AddDietToday = .DietList(i).AddDietToday
                                ' AddDietTodaymast is set if any item asks for today's diet and is
                                ' never reset to False within the loop. For example, items flagged
                                ' False, True, False leave it True.
                                If objDietitemDto.AddDietToday = True Then
                                    InPatDietbookDto.AddDietTodaymast = True
                                End If
                                objDietitemDto.ItemRemarks = .DietList(i).ItemRemarks
                                objDietitemDto.ListDbState = .DietList(i).ListDbState
                                InPatDietbookDto.DietList.Add(objDietitemDto)
                            Next

                        End With
                    End With

                    ' A non-empty DietBookSlNo means an existing booking and goes to
                    ' UpdateToDietBookingDetailTab. A null or empty serial makes the ElseIf call
                    ' InsertDietRequest instead. Either call returning False gives an internal
                    ' server error response that still echoes the request.
                    If DietBook.DietBookSlNo <> "" Then
                        If InPatDietobj.UpdateToDietBookingDetailTab(InPatDietbookDto) = True Then

                            DietBookingResponse.data = DietBook
                            DietBookingResponse.success = True
                            DietBookingResponse.errorinfo = Nothing
                        Else
                            DietBookingResponse.data = DietBook
                            DietBookingResponse.success = False
                            DietBookingResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        End If


                    ElseIf InPatDietobj.InsertDietRequest(InPatDietbookDto, "") = True Then
                        DietBookingResponse.data = DietBook
                        DietBookingResponse.success = True
                        DietBookingResponse.errorinfo = Nothing
                    Else
                        DietBookingResponse.data = DietBook
                        DietBookingResponse.success = False
                        DietBookingResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")

                    End If

                    ' Reached for both successful and failed saves, but never for thrown
                    ' validation errors, so the log records every save attempt.
                    Dim obj As New MobappTransactionLog
                    obj.APINAME = "AddDietBooking"
                    obj.DO_CODE = ""
                    obj.MH_CODE = DietBook.hospitalCode
                    obj.DESCRIPTION = "/v1/inpatient/dietbooking_add"
                    ' Header values are logged as JSON with the userToken value masked as "***".
                    Dim json As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(h) h, Function(h) If(String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(h))))
                    obj.headerData = json
                    MobileapptransactioLog(obj)
                    Return DietBookingResponse
                Else
                    ' Unauthenticated calls get only the error and version, with no data and no
                    ' log entry.
                    DietBookingResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return DietBookingResponse
                End If


            Catch ex As Exception
                ' With no errorinfo set, the exception came from outside the validation steps and
                ' is reported generically.
                If IsNothing(DietBookingResponse.errorinfo) Then
                    DietBookingResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                Else
                    ' When a validation step already set errorinfo, it is rebuilt from the
                    ' exception's text. The code is InvalidInputParameters when the stored message
                    ' is non-null and InternalServerError otherwise, so "Invalid Entry Date" stays
                    ' an input error.
                    DietBookingResponse.errorinfo = SetError(If(IsNothing(DietBookingResponse.errorinfo.message), ErrorNumber.InternalServerError, ErrorNumber.InvalidInputParameters), ex.Message)
                End If

                DietBookingResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                DietBookingResponse.success = False
                ' Unlike the other two endpoints, the failed request is echoed back in data so the
                ' client can see what was rejected.
                DietBookingResponse.data = DietBook
                Call genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return DietBookingResponse
        End Function

        ''' <summary>
        ''' Returns one page of progress notes for an inpatient admission along with a PAC result
        ''' link. The request is authenticated and validated, the notes are fetched as a DataTable,
        ''' and each row is mapped into a ProgressNote with nested doctor and creating-user objects.
        ''' The call is logged only after a successful mapping.
        ''' </summary>
        Public Function GetProgressNotes(progressNotesListRequest As ProgressNotesListRequest) As ProgressNotesListResponse Implements IEmrAPI.GetProgressNotes
            Dim progressNotesListResponse As New ProgressNotesListResponse
            Dim mobAppSettingsBLL As New MobAppSettingsBLL
            Dim tokenCount As Integer
            Dim genFun As New GenFunction
            Dim isValiduserToken As Boolean = Nothing
            Dim dt As New DataTable

            Try
                Dim request As System.ServiceModel.Channels.HttpRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim userToken As String = request.Headers.Item("userToken")
                Dim userId As String = request.Headers.Item("userId")
                Dim userType As String = request.Headers.Item("userType")
                Dim clientType As String = request.Headers.Item("clientType")
                Dim deviceName As String = request.Headers.Item("deviceName")
                Dim appVersionName As String = request.Headers.Item("appVersionName")

                If IsNothing(userToken) Then
                    userToken = ""
                End If

                If IsNothing(userId) Then
                    userId = ""
                End If

                If IsNothing(userType) Then
                    userType = "D"
                End If

                progressNotesListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                ' data is created up front so the PAC link and note list can be assigned without
                ' null checks. The catch block sets it back to Nothing.
                progressNotesListResponse.data = New ProgressNotesListWrap()
                isValiduserToken = ValidateUserToken(userToken, userId)
                ' Only a token that VerifyAppToken accepts gets past this check; anything else
                ' returns "Authentication Failed" with an empty data wrapper.
                If isValiduserToken = True Then

                    If String.IsNullOrEmpty(progressNotesListRequest.hospitalCode) Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                        Throw New Exception(progressNotesListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(progressNotesListRequest.patientId) Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(progressNotesListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(progressNotesListRequest.ipNo) Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                        Throw New Exception(progressNotesListResponse.errorinfo.message)
                    End If

                    ' doCode is required, but below it is used only as DO_CODE in the transaction
                    ' log, not in the query.
                    If String.IsNullOrEmpty(progressNotesListRequest.doCode) Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(progressNotesListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(progressNotesListRequest.noteType) Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Note Type")
                        Throw New Exception(progressNotesListResponse.errorinfo.message)
                    ElseIf Not (progressNotesListRequest.noteType = "AdmissionNotes" Or progressNotesListRequest.noteType = "ConsultationNotes" Or progressNotesListRequest.noteType = "ProgressNotes" Or progressNotesListRequest.noteType = "ALL") Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Note Type")
                        Throw New Exception(progressNotesListResponse.errorinfo.message)
                    End If

                    Dim emrAppBLL As New EMRAppBLL
                    ' The PAC request needs only the hospital code and patient id.
                    ' PACResultRequestResponseobj is never filled in.
                    Dim PACRequestObj As New PACResultRequest
                    Dim PACResultRequestResponseobj As New PACResultRequestResponse
                    'Construction of PAC Object
                    PACRequestObj.HO_Code = progressNotesListRequest.hospitalCode
                    PACRequestObj.PT_No = progressNotesListRequest.patientId

                    ' listCount, pageIndex and searchTerm go to the data layer without checks, so
                    ' paging and filtering depend entirely on EMRAppBLL.GetProgressNotes.
                    dt = emrAppBLL.GetProgressNotes(progressNotesListRequest.hospitalCode, progressNotesListRequest.ipNo, progressNotesListRequest.noteType, progressNotesListRequest.listCount, progressNotesListRequest.pageIndex, progressNotesListRequest.searchTerm)
                    ' The PAC link is resolved before the query result is checked, so
                    ' PACResultView runs even when the note query fails.
                    Dim pac As String = PACResultView(PACRequestObj)
                    ' A null table is reported as an internal server error and returned directly.
                    ' This path writes no transaction log.
                    If IsNothing(dt) Then
                        progressNotesListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return progressNotesListResponse
                    End If
                    ' An empty table still succeeds, giving a response with the PAC link and an
                    ' empty progressNotes list rather than a null one.
                    progressNotesListResponse.data.PACLink = pac
                    progressNotesListResponse.data.progressNotes = New List(Of ProgressNote)
                    ' Rows are mapped one-for-one in the order the data layer returns them, so any
                    ' sorting comes from the query.
                    For Each dr As DataRow In dt.Rows
                        ' Appending "" to each column turns DBNull into an empty string, so
                        ' missing database values become "" instead of failing the mapping.
                        ' notesDate is rendered as a four-digit year, dashes, a literal T, 24-hour
                        ' time with milliseconds, and the UTC offset such as +05:30.
                        progressNotesListResponse.data.progressNotes.Add(New ProgressNote With {
                            .ipNo = dr.Item("ip_no") & "",
                            .slNo = dr.Item("IRN_SLNO") & "",
                            .carePlan = dr.Item("IRC_CAREPLAN") & "",
                            .diet = dr.Item("IRC_DIET") & "",
                            .drainage = dr.Item("IRC_DRAINAGE") & "",
                            .dressing = dr.Item("IRC_DRESSING") & "",
                            .drainageVolume = dr.Item("IRN_DRAINAGEVOL") & "",
                            .posted = dr.Item("IRC_POSTED") & "",
                            .desired = dr.Item("IRC_DESIRED") & "",
                            .hospitalCode = dr.Item("IRC_MHCODE") & "",
                            .motion = dr.Item("IRC_MOTION") & "",
                            .notes = dr.Item("IRC_REMARKS") & "",
                            .notesType = dr.Item("IRC_NOTETYPE") & "",
                            .nutrition = dr.Item("IRC_NUTRITION") & "",
                            .pain = dr.Item("IRC_PAIN") & "",
                            .painScore = dr.Item("IRN_PAINSCORE") & "",
                            .patientId = dr.Item("PT_NO") & "",
                            .sleep = dr.Item("IRC_SLEEP") & "",
                            .urine = dr.Item("IRC_URINE") & "",
                            .notesDate = genFun.GetDateString(dr.Item("ENT_DATE"), "yyyy-MM-dd'T'HH:mm:ss.fffzzz"),
                            .doctorDetails = New Doctor With {
                                .doCode = dr.Item("DO_CODE") & "",
                                .doctorName = dr.Item("DOC_NAME") & "",
                                .qualification = dr.Item("DOC_QUAL") & ""
                                },
                            .createdUser = New User With {
                                .userCode = dr.Item("UserCode") & "",
                                .userName = dr.Item("UserName") & ""
                                }
                            })
                    Next
                    ' success is set only after every row has mapped. A missing column name throws
                    ' inside the loop and the whole page is discarded in the catch.
                    progressNotesListResponse.success = True
                    progressNotesListResponse.errorinfo = Nothing


                    ' The log records the requesting doctor code, unlike the two add endpoints,
                    ' which log an empty DO_CODE.
                    Dim obj As New MobappTransactionLog
                    obj.APINAME = "GetProgressNotes"
                    obj.DO_CODE = progressNotesListRequest.doCode
                    obj.MH_CODE = progressNotesListRequest.hospitalCode
                    obj.DESCRIPTION = "/v1/inpatient/progressnote_list"
                    Dim json As String = JsonConvert.SerializeObject(request.Headers.AllKeys.ToDictionary(Function(h) h, Function(h) If(String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase), "***", request.Headers(h))))
                    obj.headerData = json
                    MobileapptransactioLog(obj)

                    Return progressNotesListResponse
                Else
                    ' An authentication failure returns the data wrapper created earlier, with no
                    ' notes or PAC link set.
                    progressNotesListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return progressNotesListResponse
                End If


            Catch ex As Exception
                ' A validation error is kept only if it carries a message; otherwise the response
                ' falls back to "internal server error".
                If IsNothing(progressNotesListResponse.errorinfo) OrElse IsNothing(progressNotesListResponse.errorinfo.message) Then
                    progressNotesListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If

                progressNotesListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                progressNotesListResponse.success = False
                ' data is cleared on any exception, so a PAC link or partly built list never
                ' reaches the client alongside an error.
                progressNotesListResponse.data = Nothing
                Call genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return progressNotesListResponse
        End Function

    End Class


End Namespace

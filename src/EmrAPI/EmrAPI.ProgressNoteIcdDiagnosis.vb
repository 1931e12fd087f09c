Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.RestAPI.RestAPILib
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Activation
Imports paytm
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace EmrAPI

Partial Public Class EmrAPI
    Implements IEmrAPI
    ''' <summary>
    ''' Serves three authenticated inpatient EMR endpoints: saving a progress note, listing ICD
    ''' diagnosis codes and saving a set of diagnoses. Each method reads identity headers from the
    ''' incoming HTTP request, checks them with ValidateUserToken, validates the body, fills DTOs
    ''' for a business-layer call and then writes a transaction log. A validation failure records
    ''' errorinfo before throwing, so the shared catch keeps that message and substitutes a generic
    ''' internal error only when none was set. The constant is the date format both save methods
    ''' require: year/month/day, a literal T, then time with milliseconds and an offset such as
    ''' +05:30.
    ''' </summary>
    Private Const LONGDATETIMEFORMAT As String = "yyyy/MM/dd'T'HH:mm:ss.fffzzz"


    ''' <summary>
    ''' Saves one progress note for an admitted patient and returns the request echoed back with a
    ''' success flag. The cv_slno of the matching row in the doctor's inpatient list is stored with
    ''' the note; if no row matches, that serial stays empty and the note is still saved.
    ''' </summary>
    Public Function AddProgressNote(ByVal progressNote As ProgressNoteRequest) As ProgressNoteResponse Implements IEmrAPI.AddProgressNote
        Dim progressNotes As New ProgressNoteResponse
        Dim mobAppSettingsBLL As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL()
        Dim convertion As New GenFunction
        ' Nothing converts to False for a Boolean, so the flag starts out as not validated.
        Dim validateToken As Boolean = Nothing
        Dim dtPick As New DataTable

        Try

            ' Headers are read from the raw HTTP request behind the WCF message, so this cast
            ' depends on the operation being reached over an HTTP binding.
            Dim requestMessage As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim userToken As String = requestMessage.Headers("userToken")
            Dim userId As String = requestMessage.Headers("userId")
            Dim userType As String = requestMessage.Headers("userType")
            Dim clientType As String = requestMessage.Headers("clientType")
            Dim deviceName As String = requestMessage.Headers("deviceName")
            Dim appVersionName As String = requestMessage.Headers("appVersionName")

            ' Missing headers become empty strings so the token check always receives non-null
            ' values; a missing userType defaults to "D".
            If IsNothing(userToken) Then
                userToken = ""
            End If
            If IsNothing(userId) Then
                userId = ""
            End If
            If IsNothing(userType) Then
                userType = "D"
            End If
            ' Set before the token check so that even an authentication failure reports the API
            ' version.
            progressNotes.apiVersion = AssemblyInfo.GetVersionNumber()
            validateToken = ValidateUserToken(userToken, userId)
            If validateToken = True Then
                ' Each failed check stores its specific error before throwing; the catch block
                ' then sees errorinfo already set and keeps this message instead of the generic
                ' one.
                If String.IsNullOrEmpty(progressNote.ipNo) Then
                    progressNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                    Throw New Exception(progressNotes.errorinfo.message)
                End If
                If String.IsNullOrEmpty(progressNote.patientId) Then
                    progressNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                    Throw New Exception(progressNotes.errorinfo.message)
                End If
                If String.IsNullOrEmpty(progressNote.hospitalCode) Then
                    progressNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                    Throw New Exception(progressNotes.errorinfo.message)
                End If
                ' Stores the hospital code in the ASP.NET session under "hoCode", and below the
                ' caller's userId under "UserCode", so they are available for the rest of the
                ' session.
                If Not IsNothing(progressNote.hospitalCode) Then
                    HttpContext.Current.Session("hoCode") = progressNote.hospitalCode
                End If
                If String.IsNullOrEmpty(userId) = False Then
                    HttpContext.Current.Session("UserCode") = requestMessage.Headers("userId")
                End If
                Dim notesDate As DateTime
                ' notesDate must match LONGDATETIMEFORMAT exactly or the request is rejected; the
                ' parsed value later becomes the consult visit date, not the rounds timestamp of
                ' the note.
                If convertion.ConvertToDate(progressNote.notesDate, notesDate, LONGDATETIMEFORMAT) = False Then
                    progressNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Entry Date")
                    Throw New Exception(progressNotes.errorinfo.message)
                End If
                If String.IsNullOrEmpty(progressNote.notes) Then
                    progressNotes.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Notes")
                    Throw New Exception(progressNotes.errorinfo.message)
                End If

                Dim IpProgressNoteDto As New IPProgressNotesDto
                Dim IpprogressnoteBLL As New IpPatientRoundsBLL
                Dim consultDto As New IPConsultDto
                Dim consultBLL As New IPConsultBLL
                Dim SLNo As Integer = 0
                ' Val reads only a leading number and yields 0 for blank or non-numeric text, so a
                ' missing slNo reaches Save as 0.
                SLNo = Val(progressNote.slNo)
                Dim dtIPList As New DataTable
                Dim InPatientBLL As New InPatientBLL
                Dim settingBLL As New SettingsBLL
                Dim hospitalSettings As New HospitalSettingsDto
                Dim cvSlNo As String = ""
                Dim currentDate As Date = Date.Today()
                Dim toDate As DateTime
                ' Builds today's date at 23:59:59 as text and parses it back, giving an end-of-day
                ' upper bound for the inpatient list; the invariant culture keeps the dd/MM/yyyy
                ' text stable whatever the server locale is.
                Dim currentDateString As String = currentDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & "23:59:59"
                convertion.ConvertToDate(currentDateString, toDate, "dd/MM/yyyy HH:mm:ss")
                hospitalSettings = settingBLL.GetHospitalSettings()
                ' The doctor's inpatient list up to that bound, using the hospital's
                ' discharge-hours setting, is fetched here only to find the row for this IP number
                ' and patient.
                dtIPList = InPatientBLL.GetEMRInPatientList(progressNote.doCode, toDate, "", "REF", hospitalSettings.DichargeHours, "", "")
                ' Single quotes in the IP and patient numbers are doubled so they stay inside the
                ' quoted literals of the DataTable filter expression instead of ending them early.
                Dim drIPList() As DataRow = dtIPList.Select("IP_NO='" & progressNote.ipNo.Replace("'", "''") & "' AND PT_NO='" & progressNote.patientId.Replace("'", "''") & "'")
                If drIPList.Length > 0 Then
                    ' If several rows match, only the first row's cv_slno is used.
                    Dim dtBloodTrans As DataTable = drIPList.CopyToDataTable()
                    cvSlNo = dtBloodTrans.Rows(0).Item("cv_slno").ToString().Trim()
                End If
                With IpProgressNoteDto
                    ' Notes is already known to be non-empty; each optional field is concatenated
                    ' with "" so a missing value becomes empty text before its quotes are doubled.
                    .IRC_REMARKS = progressNote.notes.Replace("'", "''")
                    .CarePlan = (progressNote.carePlan & "").Replace("'", "''")
                    .IRC_DIET = (progressNote.diet & "").Replace("'", "''")
                    .IRC_DRAINAGE = (progressNote.drainage & "").Replace("'", "''")
                    .IRC_DRESSING = (progressNote.dressing & "").Replace("'", "''")
                    .IRC_MOTION = (progressNote.motion & "").Replace("'", "''")
                    .IRC_NUTRITION = (progressNote.nutrition & "").Replace("'", "''")
                    .IRC_PAIN = (progressNote.pain & "").Replace("'", "''")
                    .IRC_POSTED = (progressNote.posted & "").Replace("'", "''")
                    .IRC_DESIRED = (progressNote.desired & "").Replace("'", "''")
                    ' The note is credited to preparedBy when it is given; a blank or missing
                    ' preparedBy falls back to the request's doCode.
                    .IRC_ROUNDSDO_CODE = IIf((progressNote.preparedBy & "").Replace("'", "''") = "", progressNote.doCode.Replace("'", "''"), (progressNote.preparedBy & "").Replace("'", "''"))
                    .IRC_SLEEP = (progressNote.sleep & "").Replace("'", "''")
                    .IRC_URINE = (progressNote.urine & "").Replace("'", "''")
                    ' Both rounds timestamps come from the server clock at save time, not from
                    ' notesDate.
                    .IRD_ROUNDSDATE = DateTime.Now
                    .PrevVsdDate = DateTime.Now()
                    ' Val keeps only the leading numeric part, so "12.5 ml" becomes 12.5 and text
                    ' without leading digits becomes 0; the pain score is handled the same way.
                    .IRN_DRAINAGEVOL = Val((progressNote.drainageVolume & "").Replace("'", "''"))
                    .IRN_PAINSCORE = Val((progressNote.painScore & "").Replace("'", "''"))
                    .NotesType = (progressNote.notesType & "").Replace("'", "''")
                    .CV_SLNO = IIf(IsNothing(cvSlNo), "", cvSlNo)
                End With
                ' The consult DTO identifies the doctor, IP visit and patient and carries the
                ' parsed notesDate as its visit date.
                With consultDto
                    .DoctorCode = progressNote.doCode.Replace("'", "''")
                    .VisitSlNo = progressNote.ipNo.Replace("'", "''")
                    .PatientNo = progressNote.patientId.Replace("'", "''")
                    .VisitDate = notesDate
                End With

                ' Save reports its outcome as a Boolean; a False result still echoes the request
                ' back but marks it failed with an internal server error, and the transaction log
                ' below is written in both cases.
                Dim Sqlquery As Boolean = IpprogressnoteBLL.Save(IpProgressNoteDto, consultDto, SLNo, 0, "Y")
                If Sqlquery = True Then
                    progressNotes.data = progressNote
                    progressNotes.success = True
                    progressNotes.errorinfo = Nothing
                Else
                    progressNotes.data = progressNote
                    progressNotes.success = False
                    progressNotes.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If
                Dim headerData As String = ""
                ' All request headers except userToken, matched without regard to letter case, are
                ' copied into a dictionary and serialized to JSON for the log, so the token is
                ' kept out of the log entry.
                Dim headerDict As Dictionary(Of String, String) = requestMessage.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestMessage.Headers(k))

                Dim mobappLog As New MobappTransactionLog
                mobappLog.APINAME = "AddProgressNote"
                mobappLog.PUNSLONO = ""
                mobappLog.DO_CODE = ""
                mobappLog.MH_CODE = progressNote.hospitalCode
                mobappLog.DESCRIPTION = "/v1/inpatient/progressnote_add"
                headerData = JsonConvert.SerializeObject(headerDict)
                mobappLog.headerData = headerData
                ' The transaction log is written only after a save attempt; authentication
                ' failures and validation exceptions skip it.
                MobileapptransactioLog(mobappLog)
            Else
                ' Authentication failure ends without throwing, so no log-file entry is written
                ' and data is left as constructed.
                progressNotes.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            End If
        Catch ex As Exception
            ' The generic internal error is used only when nothing more specific was recorded
            ' before the exception; data is cleared so a failed call never echoes the request.
            If IsNothing(progressNotes.errorinfo) OrElse IsNothing(progressNotes.errorinfo.message) Then
                progressNotes.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If
            progressNotes.apiVersion = AssemblyInfo.GetVersionNumber()
            progressNotes.success = False
            progressNotes.data = Nothing
            ' The log-file entry records the declaring type, the method name, the exception
            ' message and the raw request URL.
            convertion.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return progressNotes
    End Function

    ''' <summary>
    ''' Returns a page of ICD descriptions for a doctor, visit and patient, optionally limited to
    ''' favourites and filtered by ICD name, code and version. Paging values, filters and entry mode
    ''' are passed to EMRAppBLL unchecked; only the visit, patient, doctor, OP/IP marker and
    ''' favourites flag must be non-empty.
    ''' </summary>
    Function GetIcdDescriptionList(ByVal icdDescriptionListRequest As IcdDescriptionListRequest) As IcdDescriptionListResponse Implements IEmrAPI.GetIcdDescriptionList
        Dim icdDescriptionListResponse As New IcdDescriptionListResponse
        Dim mobAppSettingsBLL As New MobAppSettingsBLL()
        Dim convertion As New GenFunction
        Dim validateToken As Boolean = Nothing
        Dim dtIcdDescriptionList As New DataTable
        Try
            Dim requestMessage As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

            Dim userToken As String = requestMessage.Headers("userToken")
            Dim userId As String = requestMessage.Headers("userId")
            Dim userType As String = requestMessage.Headers("userType")
            Dim clientType As String = requestMessage.Headers("clientType")
            Dim deviceName As String = requestMessage.Headers("deviceName")
            Dim appVersionName As String = requestMessage.Headers("appVersionName")
            Dim isFavourites As Boolean = False

            If IsNothing(userToken) Then
                userToken = ""
            End If

            If IsNothing(userId) Then
                userId = ""
            End If

            If IsNothing(userType) Then
                userType = "D"
            End If

            icdDescriptionListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            ' The data wrapper is created up front so the list can be attached later; the catch
            ' block replaces it with Nothing.
            icdDescriptionListResponse.data = New IcdDescriptionListWrap()
            validateToken = ValidateUserToken(userToken, userId)

            If validateToken = True Then
                If String.IsNullOrEmpty(icdDescriptionListRequest.ipNo) Then
                    icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit No")
                    Throw New Exception(icdDescriptionListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(icdDescriptionListRequest.patientId) Then
                    icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                    Throw New Exception(icdDescriptionListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(icdDescriptionListRequest.doCode) Then
                    icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                    Throw New Exception(icdDescriptionListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(icdDescriptionListRequest.opIP) Then
                    icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid OPIP")
                    Throw New Exception(icdDescriptionListResponse.errorinfo.message)
                End If
                ' favourites must be present, but only exactly "Y" turns the favourites filter on;
                ' "y", "N" or any other value lists all codes.
                If String.IsNullOrEmpty(icdDescriptionListRequest.favourites) Then
                    icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Favourites")
                    Throw New Exception(icdDescriptionListResponse.errorinfo.message)
                End If

                If icdDescriptionListRequest.favourites = "Y" Then
                    isFavourites = True
                Else
                    isFavourites = False
                End If

                Dim EMRAppBLL As New EMRAppBLL()
                ' The query result is a DataTable whose columns are mapped by name in the loop
                ' below.
                dtIcdDescriptionList = EMRAppBLL.GetIcdDescriptionList(icdDescriptionListRequest.doCode, icdDescriptionListRequest.ipNo, icdDescriptionListRequest.patientId, isFavourites, icdDescriptionListRequest.listCount, icdDescriptionListRequest.pageIndex, icdDescriptionListRequest.sIcdNameFilter, icdDescriptionListRequest.sIcdCodeFilter, icdDescriptionListRequest.version, icdDescriptionListRequest.opIP, icdDescriptionListRequest.entryMode)

                ' A Nothing table returns an internal error directly, without throwing, so neither
                ' the log file nor the transaction log gets an entry and success is never set.
                If IsNothing(dtIcdDescriptionList) Then

                    icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return icdDescriptionListResponse
                End If


                ' Each row becomes one IcdDescription; appending "" turns DBNull columns into
                ' empty strings, while a missing column throws and ends in the generic error.
                icdDescriptionListResponse.data.icdDescriptionList = New List(Of IcdDescription)
                For Each dtRow As DataRow In dtIcdDescriptionList.Rows
                    icdDescriptionListResponse.data.icdDescriptionList.Add(New IcdDescription With {.excluded = dtRow("ICDEXCLUDED") & "",
                                                                                                    .favourite = dtRow("FAVOURITE") & "",
                                                                                                    .code = dtRow("IC_CODE") & "",
                                                                                                    .description = dtRow("ICC_DESC") & "",
                                                                                                    .itemCode = dtRow("IT_CODE") & "",
                                                                                                    .remark = dtRow("ICC_REMARK") & "",
                                                                                                    .version = dtRow("ICC_VERSION") & ""})
                Next

                icdDescriptionListResponse.success = True
                icdDescriptionListResponse.errorinfo = Nothing

                Dim mobappLog As New MobappTransactionLog
                mobappLog.APINAME = "GetIcdDescriptionList"
                mobappLog.DO_CODE = icdDescriptionListRequest.doCode
                mobappLog.MH_CODE = ""
                mobappLog.DESCRIPTION = "/v1/inpatient/icd_list"

                Dim headerData As String = ""
                Dim headerDict As Dictionary(Of String, String) = requestMessage.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestMessage.Headers(k))

                headerData = JsonConvert.SerializeObject(headerDict)
                mobappLog.headerData = headerData

                MobileapptransactioLog(mobappLog)

                ' Every path inside Try returns or throws, so the Return after End Try is reached
                ' only from the catch block.
                Return icdDescriptionListResponse
            Else
                icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return icdDescriptionListResponse
            End If
        Catch ex As Exception
            If IsNothing(icdDescriptionListResponse.errorinfo) OrElse IsNothing(icdDescriptionListResponse.errorinfo.message) Then
                icdDescriptionListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If

            icdDescriptionListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            icdDescriptionListResponse.success = False
            icdDescriptionListResponse.data = Nothing

            convertion.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return icdDescriptionListResponse
    End Function

    ''' <summary>
    ''' Saves the ICD diagnoses chosen for an inpatient visit, together with optional free-text
    ''' other diagnosis, in one IpDiagnosisBLL.Save call. The request is rejected if the patient is
    ''' already discharged, if it holds neither a code nor other-diagnosis text, or if more than one
    ''' code is marked principal; on success the request is echoed back.
    ''' </summary>
    Function AddDiagnosis(ByVal icdDescriptionAddRequestList As IcdDescriptionAddListRequest) As IcdDescriptionAddListResponse Implements IEmrAPI.AddDiagnosis
        Dim diagnosisAddList As New IcdDescriptionAddListResponse
        Dim mobAppSettingsBLL As New MobAppSettingsBLL()
        Dim convertion As New GenFunction
        Dim validateToken As Boolean = Nothing
        Dim dtSave As New DataTable
        Try
            Dim requestMessage As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)

            Dim userToken As String = requestMessage.Headers("userToken")
            Dim userId As String = requestMessage.Headers("userId")
            Dim userType As String = requestMessage.Headers("userType")
            Dim clientType As String = requestMessage.Headers("clientType")
            Dim deviceName As String = requestMessage.Headers("deviceName")
            Dim appVersionName As String = requestMessage.Headers("appVersionName")

            If IsNothing(userToken) Then
                userToken = ""
            End If

            If IsNothing(userId) Then
                userId = ""
            End If

            If IsNothing(userType) Then
                userType = "D"
            End If

            diagnosisAddList.apiVersion = AssemblyInfo.GetVersionNumber()
            validateToken = ValidateUserToken(userToken, userId)
            If validateToken = True Then
                If String.IsNullOrEmpty(icdDescriptionAddRequestList.ipNo) Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If
                If String.IsNullOrEmpty(icdDescriptionAddRequestList.patientId) Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If
                If String.IsNullOrEmpty(icdDescriptionAddRequestList.hospitalCode) Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If
                If Not IsNothing(icdDescriptionAddRequestList.hospitalCode) Then
                    HttpContext.Current.Session("hoCode") = icdDescriptionAddRequestList.hospitalCode
                End If
                Dim visitDate As DateTime
                ' visitDate uses the same long format as progress notes and becomes the consult
                ' visit date.
                If convertion.ConvertToDate(icdDescriptionAddRequestList.visitDate, visitDate, LONGDATETIMEFORMAT) = False Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Admit Date")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If
                If String.IsNullOrEmpty(icdDescriptionAddRequestList.doCode) Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If

                Dim listDiagnosisDto As List(Of DiagnosisDto) = New List(Of DiagnosisDto)
                ' This list is never filled here, so Save always receives it empty.
                Dim DropDaignosisDto As List(Of DiagnosisDto) = New List(Of DiagnosisDto)
                Dim dischargeBLL As New IPDischargeBLL
                Dim myDiagBLL As New IpDiagnosisBLL
                Dim IPConsultDto As New IPConsultDto
                Dim consultBLL As New IPConsultBLL
                Dim isPrincipal As Integer = 0

                Dim listResponseDiagnosisAdd As New List(Of IcdDescriptionAddList)
                ' CheckDischarge returns an empty string for a patient who is still admitted; any
                ' other value blocks the save before any DTO is built.
                Dim discharge As String = dischargeBLL.CheckDischarge(icdDescriptionAddRequestList.ipNo)
                If discharge <> "" Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Patient Already Discharged")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If

                ' Either a non-empty code list or other-diagnosis text is enough. A Nothing string
                ' equals "" in VB, so missing other-diagnosis text counts as blank, and a missing
                ' code list throws on Count and ends in the generic error.
                If icdDescriptionAddRequestList.icdDescriptionAddList.Count = 0 And icdDescriptionAddRequestList.ipOtherDiagnosis = "" Then
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "No Diagnosis Found")
                    Throw New Exception(diagnosisAddList.errorinfo.message)
                End If

                listResponseDiagnosisAdd = icdDescriptionAddRequestList.icdDescriptionAddList
                For Each listRes As IcdDescriptionAddList In listResponseDiagnosisAdd
                    ' Each field read from an item is passed through Replace, so code, version,
                    ' type, level and catCode must all be present; a Nothing value throws and the
                    ' whole request fails with the generic error.
                    Dim diagnosisDto As New DiagnosisDto()

                    With diagnosisDto
                        .ICD_Code = listRes.code.Replace("'", "''")
                        .ICD_Version = listRes.version.Replace("'", "''")
                        .Type = listRes.type.Replace("'", "''")
                        .Level = listRes.level.Replace("'", "''")
                        .CatCode = listRes.catCode.Replace("'", "''")
                        .Do_Code = icdDescriptionAddRequestList.doCode.Replace("'", "''")
                        .UserCode = userId.Replace("'", "''")
                        .Removed = listRes.removed
                        ' isPrincipal counts level-1 items across the whole loop. With levels 1,
                        ' 2, 1 the count goes 1, 1, 2 and the third item throws "only one
                        ' diagnosis as Principal"; Save has not run yet, so nothing is stored.
                        If .Level = 1 Then
                            isPrincipal = isPrincipal + 1
                        End If
                        If isPrincipal > 1 Then
                            diagnosisAddList.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "You can choose only one diagnosis as Principal")
                            Throw New Exception(diagnosisAddList.errorinfo.message)
                        End If

                        ' Items are added in request order, and each removed flag is passed
                        ' through unchanged.
                        listDiagnosisDto.Add(diagnosisDto)
                    End With
                Next

                ' cvSlNo and trSlNo also go through Replace, so both must be present in the
                ' request.
                With IPConsultDto
                    .DoctorCode = icdDescriptionAddRequestList.doCode.Replace("'", "''")
                    .VisitSlNo = icdDescriptionAddRequestList.ipNo.Replace("'", "''")
                    .PatientNo = icdDescriptionAddRequestList.patientId.Replace("'", "''")
                    .VisitDate = visitDate
                    .CVSlno = icdDescriptionAddRequestList.cvSlNo.Replace("'", "''")
                    .TRSlno = icdDescriptionAddRequestList.trSlNo.Replace("'", "''")
                    .UserCode = userId
                    .IPOthrDiagnosis = (icdDescriptionAddRequestList.ipOtherDiagnosis & "").Replace("'", "''")
                End With

                ' All diagnoses and the consult header go to the business layer in one call; its
                ' Boolean result decides success, and the request is echoed back either way.
                Dim Sqlquery As Boolean = myDiagBLL.Save(listDiagnosisDto, IPConsultDto, DropDaignosisDto)
                If Sqlquery = True Then
                    diagnosisAddList.data = icdDescriptionAddRequestList
                    diagnosisAddList.success = True
                    diagnosisAddList.errorinfo = Nothing
                Else
                    diagnosisAddList.data = icdDescriptionAddRequestList
                    diagnosisAddList.success = False
                    diagnosisAddList.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If

                ' Unlike the other two methods, this log also records a submodule and the acting
                ' user code.
                Dim mobappLog As New MobappTransactionLog
                mobappLog.APINAME = "AddDiagnosis"
                mobappLog.SUBMODULE = "Diagnosis"
                mobappLog.DO_CODE = icdDescriptionAddRequestList.doCode
                mobappLog.US_CODE = userId
                mobappLog.MH_CODE = icdDescriptionAddRequestList.hospitalCode
                mobappLog.DESCRIPTION = "/v1/inpatient/diagnosis_add"

                Dim headerData As String = ""
                Dim headerDict As Dictionary(Of String, String) = requestMessage.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) requestMessage.Headers(k))

                headerData = JsonConvert.SerializeObject(headerDict)
                mobappLog.headerData = headerData

                MobileapptransactioLog(mobappLog)

                Return diagnosisAddList
            Else
                diagnosisAddList.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return diagnosisAddList
            End If
        Catch ex As Exception
            ' A specific validation message, such as the discharge or principal-count error,
            ' survives here; only a missing one is replaced by the generic internal error.
            If IsNothing(diagnosisAddList.errorinfo) OrElse IsNothing(diagnosisAddList.errorinfo.message) Then
                diagnosisAddList.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If

            diagnosisAddList.apiVersion = AssemblyInfo.GetVersionNumber()
            diagnosisAddList.success = False
            diagnosisAddList.data = Nothing

            convertion.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return diagnosisAddList
    End Function

End Class
End Namespace

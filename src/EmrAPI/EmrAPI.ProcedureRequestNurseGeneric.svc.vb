Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Web
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports Newtonsoft.Json

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "GetPreviousProcedureRequestDetailsList"
        ''' <summary>
        ''' Lists the detail lines previously recorded for a procedure request and returns them as
        ''' strings. Every outcome comes back in the response object rather than as a fault. Input
        ''' errors and unexpected exceptions go through the catch block, which logs them to file. A
        ''' null table from the data layer and a failed token check return early, so they are not
        ''' written to the log file.
        ''' </summary>
        Public Function GetPreviousProcedureRequestDetailsList(previousProcedureDetailsListRequest As PreviousProcedureDetailsListRequest) As PreviousProcedureDetailsListResponse Implements IEmrAPI.GetPreviousProcedureRequestDetailsList
            Dim previousProcedureDetailsListResponse As New PreviousProcedureDetailsListResponse
            Dim mobAppSettingsBll As New MobAppSettingsBLL()
            Dim gf As New Global.GenFunction()
            Dim checkPortalStatus As Boolean = False
            Dim dtPortalStatus As New DataTable
            Dim userID As String
            Try
                ' Reads the raw HTTP request headers from the current WCF operation context. The
                ' credentials come from these headers, not from the request body, and the same
                ' header object is serialized into the transaction log further down.
                Dim httpHeader = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim userToken As String = httpHeader.Headers("userToken")
                Dim userType As String = httpHeader.Headers("userType")
                userID = httpHeader.Headers("userId")
                ' Missing headers become empty strings so ValidateUserToken gets strings. An
                ' absent token or id is then simply rejected by validation.
                If (IsNothing(userToken)) Then userToken = ""
                If (IsNothing(userID)) Then userID = ""
                If (IsNothing(userType)) Then userType = "D"


                ' The version is stamped before validation so early returns still report it. The
                ' catch block stamps it again because the exception may be raised before this
                ' line.
                previousProcedureDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousProcedureDetailsListResponse.data = New PreviousProcedureDetailsListWrap()

                ' Everything inside this branch runs only for a token accepted for this user id.
                ' On rejection the response carries only the authentication error, and success is
                ' not assigned on that path.
                If (ValidateUserToken(userToken, userID) = True) Then

                    ' This is the only input check. An error is set and then thrown so the catch
                    ' block keeps this specific message rather than replacing it with the generic
                    ' one.
                    If (String.IsNullOrEmpty(previousProcedureDetailsListRequest.requestNo)) Then
                        previousProcedureDetailsListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Request No")
                        Throw New Exception(previousProcedureDetailsListResponse.errorinfo.message)
                    End If

                    Dim medicineRequestBll As New IPProcRequestBLL()
                    ' Single quotes are doubled before the value reaches the data layer. For
                    ' example O'Neil becomes O''Neil, which keeps the quote intact if the value is
                    ' placed inside a quoted SQL literal.
                    Dim dtprevious As DataTable = medicineRequestBll.GetAllDataByPatientNo(previousProcedureDetailsListRequest.requestNo.Replace("'", "''"))

                    ' A missing table is answered with a generic server error and returned
                    ' directly. This skips the catch block, so nothing is written to the log file.
                    If (IsNothing(dtprevious)) Then

                        previousProcedureDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousProcedureDetailsListResponse
                    End If
                    ' The list is created before the row check, so a request with no rows still
                    ' returns success with an empty list rather than a null list.
                    previousProcedureDetailsListResponse.data.previousProcedureDetailsList = New List(Of PreviousProcedureDetailsList)()
                    If (dtprevious.Rows.Count > 0) Then
                        For Each dataRow As DataRow In dtprevious.Rows
                            ' Each column is concatenated with an empty string, which turns DBNull
                            ' values into "" and numbers or dates into their text form. If a named
                            ' column is absent from the table, the indexer throws and the whole
                            ' call ends in the generic internal server error.
                            previousProcedureDetailsListResponse.data.previousProcedureDetailsList.Add(New PreviousProcedureDetailsList() With {
                                     .slNo = dataRow("Slno") & "",
                                     .amount = dataRow("Amount") & "",
                                     .bmcSlNo = dataRow("BMC_SLNO") & "",
                                     .edited = dataRow("Edited") & "",
                                     .pacMark = dataRow("PAC_MARK") & "",
                                     .pickBy = dataRow("PickBy") & "",
                                     .pickContainer = dataRow("PickContainer") & "",
                                     .pickContainerCode = dataRow("PickContainerCode") & "",
                                     .pickContainerColor = dataRow("PickContainerColor") & "",
                                     .pickDate = dataRow("PickDate") & "",
                                     .pickTime = dataRow("PickTime") & "",
                                     .pickTimeCode = dataRow("PickTimeCode") & "",
                                     .priority = dataRow("Priority") & "",
                                     .proced = dataRow("Proced") & "",
                                     .procedureCode = dataRow("ProcedureCode") & "",
                                     .procedureName = dataRow("ProcedureName") & "",
                                     .requestSlNo = dataRow("PR_SLNO") & "",
                                     .quantity = dataRow("Qty") & "",
                                     .remarks = dataRow("Remarks") & "",
                                     .removed = dataRow("Removed") & "",
                                     .reportType = dataRow("ReportType") & "",
                                     .saved = dataRow("Saved") & "",
                                     .unitAmount = dataRow("UnitAmount") & ""
                                     })
                        Next
                    End If
                    ' errorinfo is cleared explicitly so a successful response never carries an
                    ' error object alongside the data.
                    previousProcedureDetailsListResponse.success = True
                    previousProcedureDetailsListResponse.errorinfo = Nothing
                    Dim mobappTransactionLogDto As New MobappTransactionLog()
                    mobappTransactionLogDto.APINAME = "GetPreviousProcedureRequestDetailsList"
                    mobappTransactionLogDto.DO_CODE = ""
                    mobappTransactionLogDto.MH_CODE = ""
                    mobappTransactionLogDto.DESCRIPTION = "/v1/inpatient/previous_procedure_request_details_list"
                    ' The transaction log records every incoming header as a JSON object. The
                    ' userToken value is replaced with *** using a case-insensitive key match, so
                    ' "usertoken" is masked too.
                    Dim headerData As String = JsonConvert.SerializeObject(httpHeader.Headers.AllKeys.ToDictionary(Function(k) k, Function(v) If(String.Equals(v, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpHeader.Headers(v))))
                    mobappTransactionLogDto.headerData = headerData
                    MobileapptransactioLog(mobappTransactionLogDto)
                    Return previousProcedureDetailsListResponse
                Else
                    previousProcedureDetailsListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return previousProcedureDetailsListResponse
                End If
            Catch ex As Exception
                ' A message set before a validation throw is kept. Only exceptions with no
                ' prepared error, such as a missing column or a null request, get the generic
                ' text.
                If (IsNothing(previousProcedureDetailsListResponse.errorinfo) OrElse IsNothing(previousProcedureDetailsListResponse.errorinfo.message)) Then
                    previousProcedureDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousProcedureDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousProcedureDetailsListResponse.success = False
                ' Data is cleared so a failed call never returns a partially filled list.
                previousProcedureDetailsListResponse.data = Nothing
                gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return previousProcedureDetailsListResponse
        End Function

#End Region
#Region "AddProcedureRequest"
        ''' <summary>
        ''' Validates a batch of procedure lines for an in-patient admission and builds one header
        ''' DTO plus one DTO per line. It hands both to SaveProcedureRequest in a single call. Any
        ''' validation failure aborts the whole batch before anything is saved, so no line is saved
        ''' unless all lines pass.
        ''' </summary>
        Public Function AddProcedureRequest(procedureAddListRequest As ProcedureAddListRequest) As ProcedureAddListResponse Implements IEmrAPI.AddProcedureRequest
            Dim procedureAddListResponse As New ProcedureAddListResponse
            Dim mobAppSettingsBll As New MobAppSettingsBLL()
            Dim gf As New Global.GenFunction()
            Dim checkPortalStatus As Boolean = False
            Dim previousProcedureDetailsList As New List(Of PreviousProcedureDetailsList)
            Dim medicinerequest As ProcedureRequestDto = New ProcedureRequestDto()
            ' These ArrayLists act only as counters. One element is added per edited, removed or
            ' saved line, and their counts later set the header-level flags.
            Dim medicineEdit As ArrayList = New ArrayList()
            Dim medicineRemoved As ArrayList = New ArrayList()
            Dim medicineSaved As ArrayList = New ArrayList()
            Dim bMCMedicineRequestBLL As IPProcRequestBLL = New IPProcRequestBLL()
            Dim userId As String
            Dim nursingNotesBll As IPNursingNotesBLL = New IPNursingNotesBLL()
            Try
                Dim httpHeader = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim userToken As String = httpHeader.Headers("userToken")
                userId = httpHeader.Headers("userId")
                Dim userType As String = httpHeader.Headers("userType")
                Dim clientType As String = httpHeader.Headers("clientType")
                Dim deviceName As String = httpHeader.Headers("deviceName")
                Dim appVersion As String = httpHeader.Headers("appVersionName")
                If (IsNothing(userToken)) Then userToken = ""
                If (IsNothing(userId)) Then userId = ""
                If (IsNothing(userType)) Then userType = "D"
                procedureAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                ' Validation and saving happen only after the token check passes. On failure only
                ' the authentication error is returned.
                If (ValidateUserToken(userToken, userId) = True) Then
                    Dim inPatientBll As InPatientBLL = New InPatientBLL()
                    Dim isSuccess As Boolean
                    Dim strProcedureNumber As String = ""

                    ' Header fields are checked in a fixed order and the first failure wins. For
                    ' example, a request missing both doctor code and IP number reports only
                    ' "Invalid Doctor Code".
                    If (String.IsNullOrEmpty(procedureAddListRequest.doCode)) Then
                        procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New Exception(procedureAddListResponse.errorinfo.message)
                    End If
                    If (String.IsNullOrEmpty(procedureAddListRequest.outletCode)) Then
                        procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Outlet code")
                        Throw New Exception(procedureAddListResponse.errorinfo.message)
                    End If
                    ' An empty list is rejected here. If the list itself is null, Count throws and
                    ' the caller gets the generic internal server error instead of this message.
                    If (procedureAddListRequest.previousProcedureDetailsList.Count = 0) Then
                        procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "No Procedures Added.")
                        Throw New Exception(procedureAddListResponse.errorinfo.message)
                    End If
                    If (String.IsNullOrEmpty(procedureAddListRequest.patientId)) Then
                        procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(procedureAddListResponse.errorinfo.message)
                    End If

                    If (String.IsNullOrEmpty(procedureAddListRequest.ipNo)) Then
                        procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP No.")
                        Throw New Exception(procedureAddListResponse.errorinfo.message)
                    End If

                    ' The header DTO takes the lab code from the client's outletCode. The OuCode
                    ' further down is looked up from the admission instead, so the two can differ.
                    medicinerequest.DoctorCode = procedureAddListRequest.doCode
                    medicinerequest.IpNo = procedureAddListRequest.ipNo
                    medicinerequest.CancelReason = procedureAddListRequest.cancelReason
                    medicinerequest.PatientNo = procedureAddListRequest.patientId
                    medicinerequest.LabCode = procedureAddListRequest.outletCode

                    ' Bed code comes from the first row of the admission's bed lookup. When the
                    ' lookup yields nothing, an empty bed code is stored instead of failing the
                    ' request.
                    Dim dt_bed As DataTable = inPatientBll.GetPatientBedInfoById(procedureAddListRequest.ipNo.Replace("'", "''"), "")
                    If Not dt_bed Is Nothing AndAlso dt_bed.Rows.Count > 0 Then
                        medicinerequest.BedCode = dt_bed.Rows(0)("BedCode")
                    Else
                        medicinerequest.BedCode = ""
                    End If


                    medicinerequest.IpNo = procedureAddListRequest.ipNo
                    ' The outlet code for the admission is fetched by IP number with quotes
                    ' doubled, the same escaping used for the bed lookup.
                    medicinerequest.OuCode = nursingNotesBll.GetOutLetCode(procedureAddListRequest.ipNo.Replace("'", "''"))
                    medicinerequest.UserCode = userId
                    medicinerequest.MultiHospitalCode = procedureAddListRequest.hospitalCode
                    previousProcedureDetailsList = procedureAddListRequest.previousProcedureDetailsList

                    Dim procedureRequestDto As New List(Of ProcedureRequestDto)
                    ' Each line is fully validated before its DTO is built. A failure on the third
                    ' line, for example, discards the two already-built DTOs because the exception
                    ' leaves the method before saving.
                    For Each previousProcedureDetails As PreviousProcedureDetailsList In previousProcedureDetailsList

                        Dim proceduitem As New ProcedureRequestDto
                        Dim procedureName As String = previousProcedureDetails.procedureName
                        If (String.IsNullOrEmpty(previousProcedureDetails.procedureCode)) Then
                            procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Procedure Code.")
                            Throw New Exception(procedureAddListResponse.errorinfo.message)
                        End If
                        ' Only lines whose proced value is exactly "L" must carry pickup
                        ' container, pickup person, date and time. Other procedure kinds may leave
                        ' these blank.
                        If (previousProcedureDetails.proced = "L") Then


                            If (String.IsNullOrEmpty(previousProcedureDetails.pickContainerCode)) Then
                                procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Pickup Container Name cannot be blank for procedure " & procedureName & "")
                                Throw New Exception(procedureAddListResponse.errorinfo.message)
                            End If
                            If (String.IsNullOrEmpty(previousProcedureDetails.pickBy)) Then
                                procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Pickup by name cannot be blank for procedure " & procedureName & "")
                                Throw New Exception(procedureAddListResponse.errorinfo.message)
                            End If
                            If (String.IsNullOrEmpty(previousProcedureDetails.pickDate)) Then
                                procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Procedure date cannot be blank for procedure " & procedureName & "")
                                Throw New Exception(procedureAddListResponse.errorinfo.message)
                            End If
                            If (String.IsNullOrEmpty(previousProcedureDetails.pickTime)) Then
                                procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Pick up  time cannot be blank for procedure " & procedureName & "")
                                Throw New Exception(procedureAddListResponse.errorinfo.message)
                            End If

                        End If


                        ' Quantity is required for every line regardless of type. It is checked
                        ' first for presence and then for a positive numeric value.
                        If (String.IsNullOrEmpty(previousProcedureDetails.quantity)) Then
                            procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Please enter quantity of " & procedureName & "")
                            Throw New Exception(procedureAddListResponse.errorinfo.message)
                        End If
                        ' Val reads leading digits and stops at the first non-numeric character.
                        ' "abc" gives 0 and is rejected, while "2 units" gives 2 and passes. The
                        ' original string, not the parsed number, is what gets stored in Qty.
                        If (Val(previousProcedureDetails.quantity) <= 0) Then
                            procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Quantity cannot be zero for the procedure " & procedureName & "")
                            Throw New Exception(procedureAddListResponse.errorinfo.message)
                        End If

                        proceduitem.ProcCode = previousProcedureDetails.procedureCode
                        proceduitem.Priority = previousProcedureDetails.priority
                        Dim strPPCCode As String = previousProcedureDetails.pickContainerCode
                        ' Only the first four characters of the container code are stored, so
                        ' "ABCD-Red" becomes "ABCD". A non-empty code must therefore be at least
                        ' four characters long. A null code compares equal to "" in Visual Basic
                        ' and is skipped.
                        If (strPPCCode <> "") Then
                            proceduitem.PPCCode = strPPCCode.Substring(0, 4)
                        End If
                        proceduitem.PicupTimeCode = previousProcedureDetails.pickTimeCode
                            ' slNo must parse as a whole number. An empty or non-numeric value
                            ' throws here and the batch fails with the generic server error.
                            proceduitem.ItemSlno = CLng(previousProcedureDetails.slNo)
                            ' A pickup date is parsed only when present. CDate uses the server's
                            ' current culture, so the client's date format has to match it.
                            If (Not String.IsNullOrEmpty(previousProcedureDetails.pickDate)) Then proceduitem.PicupDate = CDate(previousProcedureDetails.pickDate)
                            proceduitem.Qty = previousProcedureDetails.quantity
                            proceduitem.PickUpBy = previousProcedureDetails.pickBy
                            ' A null unit amount converts to 0, while an empty or non-numeric
                            ' string throws and ends the request with the generic error.
                            proceduitem.UnitAmount = Convert.ToSingle(previousProcedureDetails.unitAmount)
                            ' Edited and removed are true only when the value is numerically 1.
                            ' Saved is true for any non-zero value, so "2" marks a line as saved
                            ' but not as edited or removed.
                            proceduitem.IsEdited = IIf(Val(previousProcedureDetails.edited) = 1, True, False)
                            proceduitem.IsRemoved = IIf(Val(previousProcedureDetails.removed) = 1, True, False)
                            proceduitem.IsSaved = IIf(Val(previousProcedureDetails.saved) = 0, False, True)
                            proceduitem.Remarks = previousProcedureDetails.remarks
                            proceduitem.PatientNo = procedureAddListRequest.patientId
                        ' Removing any line requires a cancellation reason on the request header.
                        ' A null reason also fails this test because Visual Basic treats Nothing
                        ' as equal to "".
                        If proceduitem.IsRemoved = True And procedureAddListRequest.cancelReason = "" Then
                            procedureAddListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Enter Reason for Cancellation")
                            Throw New Exception(procedureAddListResponse.errorinfo.message)
                        End If
                        ' This is overwritten on each iteration, so after the loop it holds the
                        ' request number of the last line. That value becomes the header's
                        ' ProcedureNo.
                        strProcedureNumber = previousProcedureDetails.requestSlNo
                        If proceduitem.IsEdited Or proceduitem.IsRemoved Then
                            proceduitem.ProcedureNo = previousProcedureDetails.requestSlNo
                        Else
                            proceduitem.ProcedureNo = previousProcedureDetails.requestSlNo
                        End If
                        ' Each flagged line adds one entry to its counter. The counters are turned
                        ' into the header flags only after all lines pass validation.
                        If (proceduitem.IsEdited = True) Then
                            medicineEdit.Add(1)
                        End If
                        If (proceduitem.IsRemoved = True) Then
                            medicineRemoved.Add(1)
                        End If
                        If (proceduitem.IsSaved = True) Then
                            medicineSaved.Add(1)
                        End If
                        proceduitem.UserCode = userId
                        proceduitem.LabType = previousProcedureDetails.reportType
                        proceduitem.LabRequestSend = False
                        procedureRequestDto.Add(proceduitem)
                    Next
                    ' The header is marked edited or removed if at least one line is. For example,
                    ' one removed line among five marks the whole request as removed.
                    If medicineEdit.Count > 0 Then
                        medicinerequest.IsEdited = True
                    Else
                        medicinerequest.IsEdited = False
                    End If
                    If medicineRemoved.Count > 0 Then
                        medicinerequest.IsRemoved = True
                    Else
                        medicinerequest.IsRemoved = False
                    End If
                    ' IsSaved is assigned only when some line is saved. Otherwise the header keeps
                    ' whatever value the DTO was constructed with.
                    If medicineSaved.Count > 0 Then
                        medicinerequest.IsSaved = True
                    End If

                    medicinerequest.ProcedureNo = strProcedureNumber
                    ' The header and all line DTOs are passed together, with the three trailing
                    ' arguments given as empty strings. Only a Boolean comes back, so no detail
                    ' about a failed save reaches the client.
                    isSuccess = bMCMedicineRequestBLL.SaveProcedureRequest(medicinerequest, procedureRequestDto, "", "", "")
                    If (isSuccess) Then
                        ' The request is echoed back as the response data on both outcomes,
                        ' letting the client see exactly what was submitted.
                        procedureAddListResponse.data = procedureAddListRequest
                        procedureAddListResponse.success = True
                        procedureAddListResponse.errorinfo = Nothing
                    Else
                        procedureAddListResponse.data = procedureAddListRequest
                        procedureAddListResponse.success = False
                        procedureAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    End If
                    ' The transaction log is written after the save whether it succeeded or
                    ' failed. It records the doctor code and the same token-masked header dump
                    ' used by the other endpoints.
                    Dim mobappTransactionLogDto As New MobappTransactionLog()
                    mobappTransactionLogDto.APINAME = "AddProcedureRequest"
                    mobappTransactionLogDto.DO_CODE = procedureAddListRequest.doCode
                    mobappTransactionLogDto.MH_CODE = ""
                    mobappTransactionLogDto.SUBMODULE = "Procedure Request"
                    mobappTransactionLogDto.DESCRIPTION = "/v1/inpatient/add_procedure_request"
                    Dim headerData As String = JsonConvert.SerializeObject(httpHeader.Headers.AllKeys.ToDictionary(Function(k) k, Function(v) If(String.Equals(v, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpHeader.Headers(v))))
                    mobappTransactionLogDto.headerData = headerData
                    MobileapptransactioLog(mobappTransactionLogDto)
                    Return procedureAddListResponse
                Else
                    ' Authentication failure returns before any data-layer object is used, so
                    ' nothing is looked up or saved.
                    procedureAddListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return procedureAddListResponse
                End If
            Catch ex As Exception
                ' Validation errors prepared before the throw survive here. Parse failures from
                ' CLng, CDate or Convert.ToSingle, and a Substring on a short container code,
                ' arrive without a prepared error and get the generic message.
                If (IsNothing(procedureAddListResponse.errorinfo) OrElse IsNothing(procedureAddListResponse.errorinfo.message)) Then
                    procedureAddListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                procedureAddListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                procedureAddListResponse.success = False
                procedureAddListResponse.data = Nothing
                gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return procedureAddListResponse
        End Function
#End Region
#Region "GetNurseGenericList"

        ''' <summary>
        ''' Searches the generics available at a pharmacy and returns one window of the results. The
        ''' window is cut out in memory by numbering every row in sequence rather than by limiting
        ''' the query.
        ''' </summary>
        Public Function GetNurseGenericList(nurseGenericListRequest As NurseGenericListRequest) As NurseGenericListResponse Implements IEmrAPI.GetNurseGenericList
            Dim nurseGenericListResponse As New NurseGenericListResponse
            Dim mobAppSettingsBll As New MobAppSettingsBLL()
            Dim gf As New Global.GenFunction()
            Dim checkPortalStatus As Boolean = False
            Dim dtMedicinesearch, dt_medicineSearchResults As New DataTable
            Try
                Dim httpHeader = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim userToken As String = httpHeader.Headers("userToken")
                Dim userId As String = httpHeader.Headers("userId")
                Dim userType As String = httpHeader.Headers("userType")
                If (IsNothing(userToken)) Then userToken = ""
                If (IsNothing(userId)) Then userId = ""
                If (IsNothing(userType)) Then userType = "D"


                nurseGenericListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                nurseGenericListResponse.data = New NurseGenericListWrap()

                If (ValidateUserToken(userToken, userId) = True) Then


                    ' The pharmacy code is required. The search term is optional and is turned
                    ' into "" when null.
                    If (String.IsNullOrEmpty(nurseGenericListRequest.pharmacyCode)) Then
                        nurseGenericListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Pharmacy Code")
                        Throw New Exception(nurseGenericListResponse.errorinfo.message)
                    End If


                    ' recordNo gives each row a 1-based sequence number in the order the data
                    ' layer returned them, and paging relies on that number.
                    Dim recordNo As Integer = 0


                    Dim medicineRequestBLL As New IPMedicineRequestBLL()

                    ' Both arguments have single quotes doubled. The search term is concatenated
                    ' with "" first so a null term becomes an empty string instead of throwing on
                    ' Replace.
                    dtMedicinesearch = medicineRequestBLL.GetGenericsforNS(nurseGenericListRequest.pharmacyCode.Replace("'", "''"), (nurseGenericListRequest.searchTerm & "").Replace("'", "''"))
                    If (dtMedicinesearch.Rows.Count > 0) Then
                        ' An untyped column is added to hold the sequence number. The row
                        ' comparisons below depend on Visual Basic converting these values to
                        ' numbers when compared with integers.
                        dtMedicinesearch.Columns.Add("Slno")
                        For Each dataRow As DataRow In dtMedicinesearch.Rows
                            recordNo = recordNo + 1
                            dataRow("Slno") = recordNo
                        Next
                        ' Numbering starts at 1, so any non-empty result has at least one row with
                        ' Slno at or below 10. This count is therefore non-zero whenever the table
                        ' has rows.
                        Dim rowCount As Integer = (From row As DataRow In dtMedicinesearch Where row("Slno") <= 10).Count()
                        If rowCount > 0 Then
                            ' pageIndex is treated as a 1-based starting row number, not a page
                            ' number. With pageIndex 11 and listCount 10, rows numbered 11 through
                            ' 20 are returned. A pageIndex of 0 with listCount 10 yields rows 1 to
                            ' 9.
                            Dim pageRows As IEnumerable(Of DataRow) = (From row As DataRow In dtMedicinesearch Where row("Slno") >= nurseGenericListRequest.pageIndex And row("Slno") < (nurseGenericListRequest.pageIndex + nurseGenericListRequest.listCount))
                            ' CopyToDataTable throws on an empty sequence, so it runs only when
                            ' rows matched. When none match, the result stays as the empty table
                            ' created at declaration.
                            If pageRows.Any() Then dt_medicineSearchResults = pageRows.CopyToDataTable
                        End If
                    End If

                    ' The result table is created in the declaration and only replaced by a copied
                    ' table, so an empty search reaches the loop below as an empty table.
                    If (IsNothing(dt_medicineSearchResults)) Then
                        nurseGenericListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return nurseGenericListResponse
                    End If
                    ' The list is always created here, so a search with no matches returns success
                    ' with an empty list.
                    nurseGenericListResponse.data.nurseGenericList = New List(Of NurseGenericList)()
                    If (dt_medicineSearchResults.Rows.Count > 0) Then
                        For Each dataRow As DataRow In dt_medicineSearchResults.Rows
                            ' Only the code and description columns are returned. The added Slno
                            ' column and any other columns from the data layer are dropped.
                            nurseGenericListResponse.data.nurseGenericList.Add(New NurseGenericList() With {
                                     .genericCode = dataRow("cm_code") & "",
                                     .genericName = dataRow("CMC_DESC") & ""
                                     })
                        Next
                    End If
                    ' Success is reported even when the requested window is past the end of the
                    ' results, for example pageIndex 50 on a 20-row result.
                    nurseGenericListResponse.success = True
                    nurseGenericListResponse.errorinfo = Nothing
                    Dim mobappTransactionLogDto As New MobappTransactionLog()
                    mobappTransactionLogDto.APINAME = "GetNurseGenericList"
                    mobappTransactionLogDto.DO_CODE = ""
                    mobappTransactionLogDto.MH_CODE = ""
                    mobappTransactionLogDto.DESCRIPTION = "/v1/inpatient/nurse_generic_list"
                    ' The same header dump used by the other endpoints is built here, with the
                    ' userToken value masked.
                    Dim headerData As String = JsonConvert.SerializeObject(httpHeader.Headers.AllKeys.ToDictionary(Function(k) k, Function(v) If(String.Equals(v, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpHeader.Headers(v))))
                    mobappTransactionLogDto.headerData = headerData
                    MobileapptransactioLog(mobappTransactionLogDto)
                    Return nurseGenericListResponse
                Else
                    nurseGenericListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return nurseGenericListResponse
                End If
            Catch ex As Exception
                ' A null request object makes the pharmacy-code check throw before any error is
                ' prepared, so the caller gets the generic message.
                If (IsNothing(nurseGenericListResponse.errorinfo) OrElse IsNothing(nurseGenericListResponse.errorinfo.message)) Then
                    nurseGenericListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                nurseGenericListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                nurseGenericListResponse.success = False
                nurseGenericListResponse.data = Nothing
                gf.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return nurseGenericListResponse
        End Function
#End Region
    End Class
End Namespace

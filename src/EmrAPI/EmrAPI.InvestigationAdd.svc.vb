Option Strict Off
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Service.DataContracts
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web
Imports System.Web.Script.Services

Imports System.ServiceModel.Activation
Imports Newtonsoft.Json

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Handles one request to save inpatient investigation orders. It checks the caller's
        ''' token, validates the request, fills in insurance data from the admission record, builds
        ''' one DTO per requested item, and saves them with a shared consult header. Every failure
        ''' becomes a response with success False rather than an exception.
        ''' </summary>
        Public Function AddInvestigation(investigationAddListRequest As InvestigationAddListRequest) As InvestigationAddListResponse Implements IEmrAPI.AddInvestigation
            Dim getInvestigationListResponse As New InvestigationAddListResponse
            Dim objSettingsBll As New MobAppSettingsBLL()
            Dim objGenFn As New GenFunction
            Dim visitDate As DateTime
            Dim futureDate As DateTime
            Dim requestDate As DateTime
            Dim invency As Boolean = False
            Dim dt As New DataTable
            Dim fndt As New DataTable
            Dim adt As New DataTable
            Try
                ' Credentials come from HTTP headers rather than the request body, so a call not
                ' carried over HTTP has no httpRequest property; the resulting exception ends in
                ' the catch block.
                Dim httpRequestProperty As HttpRequestMessageProperty = OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim userToken As String = httpRequestProperty.Headers("userToken")
                Dim userId As String = httpRequestProperty.Headers("userId")
                Dim userType As String = httpRequestProperty.Headers("userType")
                Dim clientType As String = httpRequestProperty.Headers("clientType")
                Dim deviceName As String = httpRequestProperty.Headers("deviceName")
                Dim appVersionName As String = httpRequestProperty.Headers("appVersionName")

                ' Missing token and user id are turned into empty strings so that
                ' ValidateUserToken and the later Replace calls never receive Nothing; a missing
                ' userType defaults to "D".
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                getInvestigationListResponse.apiVersion = AssemblyInfo.GetVersionNumber

                If (ValidateUserToken(userToken, userId)) Then
                    Dim objHospSettingsBll As New SettingsBLL()
                    Dim hospitalSettings As New HospitalSettingsDto

                    Dim myList As List(Of IpInvestigationDTO) = New List(Of IpInvestigationDTO)
                    Dim invstBl As New IPInvestigationBLL
                    Dim bll As New InvestigationBLL
                    Dim ipcon As New IPConsultDto
                    Dim inv As InvestigationList
                    Dim intlist As New List(Of InvestigationList)
                    Dim ipcon1 As New IPConsultBLL
                    ' Each validation failure stores the specific message in errorinfo before
                    ' throwing. The catch block keeps an existing message and only substitutes the
                    ' generic internal server error when none was set.
                    If String.IsNullOrEmpty(investigationAddListRequest.hospitalCode) Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Hospital")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    Else
                        If Not IsNothing(investigationAddListRequest.hospitalCode) Then
                            ' The hospital code is put into the ASP.NET session before any
                            ' data-layer call, so code that reads "hoCode" from the session sees
                            ' this request's hospital.
                            HttpContext.Current.Session("hoCode") = investigationAddListRequest.hospitalCode
                        End If
                    End If
                    If String.IsNullOrEmpty(investigationAddListRequest.doCode) Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Doctor code")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(investigationAddListRequest.patientId) Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Patient ID")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(investigationAddListRequest.ipNo) Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid IP No.")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(investigationAddListRequest.visitDate) Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Visit Date")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    End If
                    ' VB's And evaluates both sides, and string = "" is also true for Nothing. A
                    ' request is rejected only when it has no list items and no free-text other
                    ' investigation.
                    If (investigationAddListRequest.investigationList.Count = 0 And investigationAddListRequest.ipOtherInvestigation = "") Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "No Procedures Selected.")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    End If
                    ' Admission details for the IP number supply the insurance serial, scheme code
                    ' and bed code; only the first row is read.
                    adt = ipcon1.Get_IPAdmissDetails(investigationAddListRequest.ipNo)
                    Dim ins As InsuranceDto = New InsuranceDto()
                    Dim insbl As InsuranceBLL = New InsuranceBLL()
                    Dim scheme As String = ""
                    Dim risno As String = ""
                    If Not (adt Is Nothing) AndAlso adt.Rows.Count > 0 Then
                        Dim row As DataRow
                        row = adt.Rows(0)
                        If Not (IsDBNull(row("INS_SLNO"))) Then
                            ' An insurance serial on the admission overwrites whatever insuranceNo
                            ' the client sent. This overwritten value is what each item, the
                            ' consult header and the echoed response data carry.
                            investigationAddListRequest.insuranceNo = row("INS_SLNO")
                        End If
                        If Not (IsDBNull(row("SC_CODE"))) Then
                            scheme = row("SC_CODE")
                        End If
                        If Not (IsDBNull(row("RC_CODE"))) Then
                            If Not (investigationAddListRequest.insuranceNo = "") AndAlso scheme <> "" Then
                                risno = row("RC_CODE")
                            End If
                        End If
                    End If
                    intlist = investigationAddListRequest.investigationList

                    For Each inv In intlist
                        Dim invst As New IpInvestigationDTO

                        ' Doubling single quotes is the SQL string-literal escape, applied to
                        ' every text field copied into the DTOs. Any of these inputs being Nothing
                        ' makes Replace throw, which surfaces as the generic internal error.
                        invst.ProcedureCode = inv.procedureCode.Replace("'", "''")
                        invst.ProcedureName = inv.procedureName.Replace("'", "''")
                        invst.Remarks = inv.remarks.Replace("'", "''")
                        invst.OutletCode = inv.outletCode.Replace("'", "''")
                        invst.ApprovalReq = inv.approvalRequired.Replace("'", "''")
                        invst.InsuranceSlno = investigationAddListRequest.insuranceNo.Replace("'", "''")
                        invst.Schemecode = scheme.Replace("'", "''")
                        invst.RoomCode = inv.roomCode.Replace("'", "''")

                        ' Only scheme "I" marks an item as insurance-covered; any other value,
                        ' including "N" or empty, gives "N".
                        If inv.scheme = "I" Then
                            invst.InsuranceCoverd = "Y"
                        Else
                            invst.InsuranceCoverd = "N"
                        End If
                        invst.ItemEditted = inv.itemEdited

                        If invst.ItemEditted Then
                            ' For an edited item the visit date comes from requestedDate in
                            ' 12-hour format with AM/PM; the ConvertToDate result is not checked
                            ' here. Unedited items are stamped with the server's current time.
                            objGenFn.ConvertToDate(inv.requestedDate, invst.VisitDate, "dd/MM/yyyy hh:mm:ss tt")
                        Else
                            invst.VisitDate = DateTime.Now
                        End If

                        invst.Removed = inv.removed
                        Dim b As Integer
                        ' CBool on the rate string accepts True/False or numeric text, so "0"
                        ' gives b = 0 and "450" gives b = 1. Text that is neither throws an
                        ' InvalidCastException into the catch block.
                        If (Not CBool(inv.rate) OrElse (Val(inv.rate) = 0)) Then
                            b = 0
                        Else
                            b = 1
                        End If
                        ' CStr of a Boolean is "True" or "False", never empty, so the condition is
                        ' True for either value of b. Rate is therefore always set from
                        ' Val(inv.rate) once this line is reached.
                        If CInt(String.IsNullOrEmpty(CStr(b <> 0))) <= 0 Then
                            invst.Rate = Val(inv.rate)
                        End If

                        ' For non-insurance items the submitted rate is compared with the stored
                        ' PDN_RATE for the procedure and hospital. For example, a rate of "450"
                        ' against a stored 500 gives DocRateEdited "Y". When no row is found the
                        ' rate counts as unedited.
                        If inv.scheme = "N" Then

                            fndt = bll.CheckNNullPdCode(inv.procedureCode.Replace("'", "''"), investigationAddListRequest.hospitalCode)
                            If (fndt.Rows.Count > 0) Then
                                If Val(inv.rate) <> Val(fndt.Rows(0)("PDN_RATE")) Then
                                    invst.DocRateEdited = "Y"
                                Else
                                    invst.DocRateEdited = "N"
                                End If
                            Else
                                invst.DocRateEdited = "N"
                            End If
                        End If
                        invst.UserCode = userId.Replace("'", "''")
                        invst.Serialno = inv.itemSlNo.Replace("'", "''")
                        invst.CVSlno = investigationAddListRequest.cvSlNo.Replace("'", "''")
                        invst.TRSlno = investigationAddListRequest.trSlNo.Replace("'", "''")
                        invst.PRSlno = inv.prSlNo.Replace("'", "''")
                        ' The future request date uses a date-only format. The requested date is
                        ' parsed only when a future date is present and must carry a 12-hour time
                        ' with AM/PM. Either parse failure rejects the whole request. Without a
                        ' future date, both fields are cleared.
                        If Not (String.IsNullOrEmpty(inv.futureRequestDate)) Then

                            Dim futureDateText As String = inv.futureRequestDate
                            If Not objGenFn.ConvertToDate(futureDateText, futureDate, "dd/MM/yyyy") Then
                                getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Future Date.")
                                Throw New Exception(getInvestigationListResponse.errorinfo.message)
                            End If
                            invst.FutureReqDate = futureDate
                            If Not (String.IsNullOrEmpty(inv.requestedDate)) Then
                                Dim requestDateText As String = inv.requestedDate
                                If Not objGenFn.ConvertToDate(requestDateText, requestDate, "dd/MM/yyyy hh:mm:ss tt") Then
                                    invst.Requesteddate = Nothing
                                    getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Request Date.")
                                    Throw New Exception(getInvestigationListResponse.errorinfo.message)
                                End If
                                invst.Requesteddate = requestDate
                            End If
                        Else
                            invst.FutureReqDate = Nothing
                            invst.Requesteddate = Nothing

                        End If
                        invst.ProcdPriority = inv.procedurePriority.Replace("'", "''")

                        ' A checklist row is attached only when all five radiology fields are
                        ' non-empty; one blank field counts as no checklist. That case is rejected
                        ' only for items flagged checkListMandatory "Y". A Nothing
                        ' radiologyCheckList would throw here.
                        If Not (String.IsNullOrEmpty(inv.radiologyCheckList.plain) Or String.IsNullOrEmpty(inv.radiologyCheckList.ivContrast) Or String.IsNullOrEmpty(inv.radiologyCheckList.rectalContrast) Or String.IsNullOrEmpty(inv.radiologyCheckList.oralContrast) Or String.IsNullOrEmpty(inv.radiologyCheckList.mannitol)) Then

                            Dim radcheck As New List(Of RadChecklist)

                            Dim rel As New RadChecklist
                            With rel

                                .Plain = inv.radiologyCheckList.plain.Replace("'", "''")
                                .IVContrast = inv.radiologyCheckList.ivContrast.Replace("'", "''")
                                .RectalContrast = inv.radiologyCheckList.rectalContrast.Replace("'", "''")
                                .OralContrast = inv.radiologyCheckList.oralContrast.Replace("'", "''")
                                .Mannitol = inv.radiologyCheckList.mannitol.Replace("'", "''")
                                .ProcCode = inv.procedureCode.Replace("'", "''")
                                ' The checklist is keyed by procedure code and item serial number,
                                ' so it can be matched back to its investigation line.
                                .RCOrder = inv.itemSlNo.Replace("'", "''")


                            End With

                            invst.RadChecklist.Add(rel)


                        Else

                            If inv.checkListMandatory = "Y" Then

                                getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Please enter Radiology checklist for the Item.")
                                Throw New Exception(getInvestigationListResponse.errorinfo.message)

                            End If

                        End If
                        myList.Add(invst)


                    Next

                    ' The visit date is parsed only after all items are built, so item-level
                    ' errors such as an invalid future date are reported before an unparseable
                    ' visit date.
                    If Not (objGenFn.ConvertToDate(investigationAddListRequest.visitDate, visitDate, LONGDATETIMEFORMAT)) Then
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.Custom, "Invalid Visit Date")
                        Throw New Exception(getInvestigationListResponse.errorinfo.message)
                    End If
                    ' The consult header carries the visit-level data shared by every item in
                    ' myList. UserCode uses the raw userId, while the item DTOs use the
                    ' quote-escaped form.
                    With ipcon
                        .CurrentDateTime = DateTime.Now
                        .DoctorCode = investigationAddListRequest.doCode.Replace("'", "''")
                        .VisitSlNo = investigationAddListRequest.ipNo.Replace("'", "''")
                        .PatientNo = investigationAddListRequest.patientId.Replace("'", "''")
                        .VisitDate = visitDate
                        .CVSlno = investigationAddListRequest.cvSlNo.Replace("'", "''")
                        .TRSlno = investigationAddListRequest.trSlNo.Replace("'", "''")
                        .UserCode = userId
                        .InsuranceNo = investigationAddListRequest.insuranceNo.Replace("'", "''")
                        .IPOthrInvestigation = investigationAddListRequest.ipOtherInvestigation.Replace("'", "''")

                    End With
                    ' Bed code is taken from the same admission row read earlier; without an
                    ' admission row it is left at its default.
                    If Not (adt Is Nothing) AndAlso adt.Rows.Count > 0 Then
                        ipcon.BedCode = adt.Rows(0)("BD_CODE")
                    End If
                    ' Hospital settings are fetched at save time, and their EnableInvgstRequest
                    ' flag is passed to Save along with fixed empty strings, 0 and Nothing for the
                    ' remaining parameters.
                    hospitalSettings = objHospSettingsBll.GetHospitalSettings()
                    ' Both outcomes echo the request back as data, including the insuranceNo
                    ' overwritten from the admission. A False from Save is reported as an internal
                    ' server error without throwing, so the transaction log below is still
                    ' written.
                    If invstBl.Save(myList, ipcon, hospitalSettings.EnableInvgstRequest, "", "", 0, Nothing) Then

                        getInvestigationListResponse.data = investigationAddListRequest
                        getInvestigationListResponse.success = True
                        getInvestigationListResponse.errorinfo = Nothing
                    Else
                        getInvestigationListResponse.data = investigationAddListRequest
                        getInvestigationListResponse.success = False
                        getInvestigationListResponse.errorinfo = SetError(ResponseErrors.InternalServerError, "internal server error")

                    End If

                    ' A transaction log entry is written only on this path, after a save attempt.
                    ' Validation failures and authentication failures skip it. SUBMODULE is
                    ' assigned twice, so the entry records "Investigation".
                    Dim trnsaction As New MobappTransactionLog
                    trnsaction.APINAME = "AddInvestigation"
                    trnsaction.SUBMODULE = "Diagnosis"
                    trnsaction.DO_CODE = investigationAddListRequest.doCode
                    trnsaction.US_CODE = userId
                    trnsaction.MH_CODE = investigationAddListRequest.hospitalCode
                    trnsaction.SUBMODULE = "Investigation"
                    trnsaction.DESCRIPTION = "/v1/inpatient/investigation_add"
                    ' All request headers are recorded, with the userToken value replaced by
                    ' asterisks. The key match ignores case, so any casing of the header name is
                    ' masked.
                    Dim allHeaders As Dictionary(Of String, String) = httpRequestProperty.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "****", httpRequestProperty.Headers(k)))
                    Dim headerData As String = Newtonsoft.Json.JsonConvert.SerializeObject(allHeaders)
                    trnsaction.headerData = headerData
                    MobileapptransactioLog(trnsaction)

                    Return getInvestigationListResponse

                Else
                    ' On authentication failure, success and data are left at their defaults and
                    ' nothing is logged.
                    getInvestigationListResponse.errorinfo = SetError(ResponseErrors.AuthenticationError, "Authentication Failed")
                    Return getInvestigationListResponse
                End If
            Catch ex As Exception
                ' The message set before a validation throw is preserved. The generic message is
                ' used only for unexpected exceptions such as null fields or casting errors.
                If IsNothing(getInvestigationListResponse.errorinfo) OrElse IsNothing(getInvestigationListResponse.errorinfo.message) Then
                    getInvestigationListResponse.errorinfo = SetError(ResponseErrors.InternalServerError, "Internal server error")
                End If
                getInvestigationListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                getInvestigationListResponse.success = False
                getInvestigationListResponse.data = Nothing
                ' The exception is written to the log file along with the raw request URL, and the
                ' caller receives only errorinfo with data cleared.
                objGenFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only from the catch block, since both branches inside the Try return
            ' directly.
            Return getInvestigationListResponse
        End Function

    End Class
End Namespace

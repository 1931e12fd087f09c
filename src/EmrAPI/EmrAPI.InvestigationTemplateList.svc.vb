' Returns the item list of an inpatient investigation template to a mobile client. It reads the
' caller's identity from HTTP headers, checks the token and the required request fields, then
' reads the admission record to decide whether scheme pricing applies. Template rows from the
' business layer are priced and flagged one by one and copied, without repeats, into a working
' DataTable with fixed defaults. That table is then mapped into Investigation objects, with a
' quantity lookup for each item. Validation failures throw into the single catch, which turns any
' exception into a failed response, and a successful call is logged with the token header masked.
#Region " Imports "
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.RestAPI.Objects
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core.CasGlobalConst.ReceiptPayments
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core.MediwareCasEnums
Imports System.IO
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports Cylaza.Sysatro.CAS.Core.CasGlobalConst
Imports CylazaFx40.Mediware.CAS.Domain
Imports CylaZaFx30.Mediware.CAS.Core

Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels
#End Region

Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI

    ''' <summary>
    ''' Returns normally on success and on authentication failure, and by way of the catch block for
    ''' every exception, so callers always receive a response object rather than a fault.
    ''' </summary>
    Public Function GetInvestigationTemplateList(ByVal investigationTemplateListRequest As InvestigationTemplateListRequest) As InvestigationListResponse Implements IEmrAPI.GetInvestigationTemplateList
        Dim investigationListResponse As New InvestigationListResponse
        Dim oMobAppSettingsBLL As New MobAppSettingsBLL()
        Dim oGenFunction As New GenFunction
        Dim _isDataFormateValid As Boolean = False
        Dim oTable As New DataTable
        Try
            ' The raw WCF HTTP request property supplies the headers read here, and all of them
            ' are serialized again for the transaction log at the end.
            Dim currentRequest As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties.Item(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)

            Dim userToken As String = currentRequest.Headers("userToken")
            ' The userId header becomes clientId, which is passed to token validation and later
            ' stored as each item's UserCode.
            Dim clientId As String = currentRequest.Headers("userId")
            Dim userType As String = currentRequest.Headers("userType")
            Dim clientType As String = currentRequest.Headers("clientType")
            Dim deviceName As String = currentRequest.Headers("deviceName")
            Dim versionName As String = currentRequest.Headers("appVersionName")
            Dim logColumns As String = "I"

            Dim oBLL As New EMRAppBLL

            ' Missing headers are replaced with empty strings, so ValidateUserToken never receives
            ' Nothing for the token or the client id; a missing userType defaults to "D".
            If IsNothing(userToken) Then userToken = ""
            If IsNothing(clientId) Then clientId = ""
            If IsNothing(userType) Then userType = "D"
            ' apiVersion is set before any check, so authentication failures and validation errors
            ' also carry it.
            investigationListResponse.apiVersion = AssemblyInfo.GetVersionNumber
            investigationListResponse.data = New InvestigationListWrap
            ' If the token check fails, the method returns "Authentication Failed." without
            ' throwing, so the catch block is skipped and data stays as the empty wrap created
            ' above.
            If (ValidateUserToken(userToken, clientId)) Then
                ' Each required-field check stores a specific error and then throws with the same
                ' message. The catch keeps that error because its message is not Nothing. The
                ' first empty field wins: with both ipNo and patientId empty, the caller sees
                ' "Invalid Visit No".
                If String.IsNullOrEmpty(investigationTemplateListRequest.ipNo) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit No")
                    Throw New Exception(investigationListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(investigationTemplateListRequest.patientId) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                    Throw New Exception(investigationListResponse.errorinfo.message)
                End If
                If String.IsNullOrEmpty(investigationTemplateListRequest.doCode) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                    Throw New Exception(investigationListResponse.errorinfo.message)
                End If

                If String.IsNullOrEmpty(investigationTemplateListRequest.hospitalCode) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                    Throw New Exception(investigationListResponse.errorinfo.message)
                End If

                If String.IsNullOrEmpty(investigationTemplateListRequest.templateCode) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Template Code")
                    Throw New Exception(investigationListResponse.errorinfo.message)
                End If

                If Not IsNothing(investigationTemplateListRequest.hospitalCode) Then
                    ' The hospital code is written to session state under two differently cased
                    ' keys before any business object is used.
                    System.Web.HttpContext.Current.Session("hoCode") = investigationTemplateListRequest.hospitalCode
                    System.Web.HttpContext.Current.Session("HoCode") = investigationTemplateListRequest.hospitalCode
                End If
                Dim ooSettings As SettingsBLL = New SettingsBLL
                Dim _isDoctorSettingsExists As Boolean
                Dim sEnableRateEditing As String = "N"
                ' The doctor's EnableProcRateEditing flag becomes "Y" or "N", and that same string
                ' is copied into rateEdit on every returned item.
                _isDoctorSettingsExists = ooSettings.GetDoctorSettings(investigationTemplateListRequest.doCode).EnableProcRateEditing

                If _isDoctorSettingsExists Then
                    sEnableRateEditing = "Y"
                Else
                    sEnableRateEditing = "N"
                End If
                Dim consultDate As Date = Date.Now
                Dim oIPInvestigationBLL As New IPInvestigationBLL
                Dim opConsultDto As IPConsultDto = New IPConsultDto
                Dim opConsult As IPConsultBLL = New IPConsultBLL
                Dim oDiagnosisBLL As New IpDiagnosisBLL
                Dim _itemSerialNumber As Integer = 0
                Dim ooInsuranceBLL As New InsuranceBLL
                Dim ooinsurance As New InsuranceDto
                Dim schemeCode As String = ""
                Dim receiptFreePayCode As String = ""
                Dim bedCode As String = ""
                Dim IPinvestigationTem As New DataTable
                Dim refundscode As String = ""
                Dim isDataFormateValid As Boolean = False
                Dim oInvstBLL As New IPInvestigationBLL
                Dim sShowSecondaryDesc As String = "N"
                Dim dtAdmissDetails As DataTable
                ' The consultation is looked up with the current time and the request's cvSlNo and
                ' trSlNo; only its IPOthrInvestigation is used, when the response is filled in at
                ' the end.
                opConsultDto = opConsult.GetIPConsultation(investigationTemplateListRequest.ipNo, investigationTemplateListRequest.patientId, _
                                                              investigationTemplateListRequest.doCode, _
                                                               consultDate, investigationTemplateListRequest.cvSlNo, investigationTemplateListRequest.trSlNo, Date.MinValue)
                ' Column names here must match the keys read in the mapping loop below.
                ' DataColumnCollection lookups fall back to case-insensitive matching, so reads
                ' such as "FutureDate" and "PRslno" still find FUTUREDATE and PRSlno.
                oTable.Columns.Add("PdCode")
                oTable.Columns.Add("Description")
                oTable.Columns.Add("CPT")
                oTable.Columns.Add("Rate")
                oTable.Columns.Add("ReqDate")
                oTable.Columns.Add("Remarks")
                oTable.Columns.Add("Scheme")
                oTable.Columns.Add("ApprovalRequired")
                oTable.Columns.Add("OutletCode")
                oTable.Columns.Add("ApprovalStatus")
                oTable.Columns.Add("Billed")
                oTable.Columns.Add("Status")
                oTable.Columns.Add("ItemSlno")
                oTable.Columns.Add("PROCNAME")
                oTable.Columns.Add("LabStatus")
                oTable.Columns.Add("FUTUREDATE")
                oTable.Columns.Add("IsFutureRequest")
                oTable.Columns.Add("RequestedDate")
                oTable.Columns.Add("PRSlno")
                oTable.Columns.Add("PROCD_PRIORITY")
                oTable.Columns.Add("UserCode")
                oTable.Columns.Add("IpNo")
                oTable.Columns.Add("DocName")
                oTable.Columns.Add("Group")
                oTable.Columns.Add("Type")
                oTable.Columns.Add("Priority")
                oTable.Columns.Add("REPORTTYPE")
                oTable.Columns.Add("Plain")
                oTable.Columns.Add("IVContrast")
                oTable.Columns.Add("RectalContrast")
                oTable.Columns.Add("OralContrast")
                oTable.Columns.Add("Mannitol")
                oTable.Columns.Add("pgc_OrderChecklist")
                oTable.Columns.Add("pgc_checklistmandat")

                sShowSecondaryDesc = ooSettings.GetDoctorSettings(investigationTemplateListRequest.doCode).ShowSecondaryDesc

                ' Only the first admission row is read. When no row comes back, schemeCode stays
                ' empty and isDataFormateValid stays False, so every item takes the non-scheme
                ' pricing branch.
                dtAdmissDetails = opConsult.Get_IPAdmissDetails(investigationTemplateListRequest.ipNo)
                If Not dtAdmissDetails Is Nothing AndAlso dtAdmissDetails.Rows.Count > 0 Then
                    Dim _drAdmissDetails As DataRow = dtAdmissDetails.Rows(0)
                    ' A non-null INS_SLNO marks the admission as insured. That changes how covered
                    ' items are flagged below and loads the insurance record for that serial.
                    If Not IsDBNull(_drAdmissDetails.Item("INS_SLNO")) Then
                        isDataFormateValid = True
                        ooinsurance = ooInsuranceBLL.GetInsurancesByInsSlNo(CType(_drAdmissDetails.Item("INS_SLNO"), String))
                    Else
                        isDataFormateValid = False
                    End If
                    ' SC_CODE drives the pricing branch, and RC_CODE is passed on to the template
                    ' query. Null columns leave their empty-string defaults.
                    If Not IsDBNull(_drAdmissDetails.Item("SC_CODE")) Then
                        schemeCode = _drAdmissDetails.Item("SC_CODE")
                    End If
                    If Not IsDBNull(_drAdmissDetails.Item("RC_CODE")) Then
                        receiptFreePayCode = _drAdmissDetails.Item("RC_CODE")
                    End If
                    If Not IsDBNull(_drAdmissDetails.Item("BD_CODE")) Then
                        bedCode = _drAdmissDetails.Item("BD_CODE")
                    End If
                End If

                ' The template items are requested as procedures for the doctor, scheme, receipt
                ' code, insurance flag, template and hospital. The returned rows must contain
                ' PDCode, Description, CPT, OutletCode, PROCNAME, PDNRATE, ProcRate and the
                ' checklist columns. Under a scheme they must also contain iprate, ipApproved and
                ' IpSchemeCovered.
                IPinvestigationTem = oInvstBLL.GetTemplateItems(InvestigationDto.InvestigationType.Procedure, investigationTemplateListRequest.doCode, True, schemeCode, receiptFreePayCode, isDataFormateValid, investigationTemplateListRequest.templateCode, investigationTemplateListRequest.hospitalCode)

                ' A null or empty template result skips the loop, so the response succeeds with an
                ' empty investigationList rather than an error.
                If (Not IPinvestigationTem Is Nothing) AndAlso (IPinvestigationTem.Rows.Count > 0) Then
                    ' Four columns are added to the returned table to hold the computed values of
                    ' each row. If the query already returned a column with one of these names,
                    ' Add throws and the request ends as an internal server error.
                    IPinvestigationTem.Columns.Add(New DataColumn("SchemeCode"))
                    IPinvestigationTem.Columns.Add(New DataColumn("ApprovalRequired"))
                    IPinvestigationTem.Columns.Add(New DataColumn("Scheme"))
                    IPinvestigationTem.Columns.Add(New DataColumn("Rate"))
                    For i As Integer = 0 To IPinvestigationTem.Rows.Count - 1

                        ' Every row added to oTable has Billed 'N', so this filter keeps only the
                        ' first row for each PDCode. For template rows P1, P2, P1, oTable ends up
                        ' with P1 and P2.
                        If (oTable.Select("PDCode='" & IPinvestigationTem.Rows(i).Item("PDCode") & "' and Billed='N' ").Count = 0) Then
                            Dim _drIPInvesTem As DataRow = IPinvestigationTem.Rows(i)

                            ' With a scheme, the rate is iprate if present, else PDNRATE, else
                            ' ProcRate. For example, iprate null and PDNRATE 150 give Rate 150.
                            If schemeCode.Length > 0 Then
                                If Not IsDBNull(_drIPInvesTem.Item("iprate")) Then
                                    _drIPInvesTem.Item("Rate") = _drIPInvesTem.Item("iprate")
                                ElseIf Not IsDBNull(_drIPInvesTem.Item("PDNRATE")) Then
                                    _drIPInvesTem.Item("Rate") = _drIPInvesTem.Item("PDNRATE")
                                Else
                                    _drIPInvesTem.Item("Rate") = _drIPInvesTem.Item("ProcRate")
                                End If
                                ' A missing ipApproved is treated as no approval needed.
                                If Not IsDBNull(_drIPInvesTem.Item("ipApproved")) Then
                                    _drIPInvesTem.Item("ApprovalRequired") = _drIPInvesTem.Item("ipApproved")
                                Else
                                    _drIPInvesTem.Item("ApprovalRequired") = "N"
                                End If
                                ' Coverage depends only on IpSchemeCovered being non-null, not on
                                ' its value. Covered items are flagged "I" when the admission has
                                ' an insurance serial and "Y" otherwise; uncovered items are
                                ' flagged "N" either way.
                                If isDataFormateValid Then
                                    If Not IsDBNull(_drIPInvesTem.Item("IpSchemeCovered")) Then
                                        _drIPInvesTem.Item("Scheme") = "I"
                                    Else
                                        _drIPInvesTem.Item("Scheme") = "N"
                                    End If
                                Else
                                    If Not IsDBNull(_drIPInvesTem.Item("IpSchemeCovered")) Then
                                        _drIPInvesTem.Item("Scheme") = "Y"
                                    Else
                                        _drIPInvesTem.Item("Scheme") = "N"
                                    End If
                                End If
                                _drIPInvesTem.Item("SchemeCode") = schemeCode
                            Else

                                ' Without a scheme, iprate is never consulted: the rate is
                                ' PDNRATE, falling back to ProcRate, and approval and scheme are
                                ' both "N".
                                If Not IsDBNull(_drIPInvesTem.Item("PDNRATE")) Then
                                    _drIPInvesTem.Item("Rate") = _drIPInvesTem.Item("PDNRATE")
                                Else
                                    _drIPInvesTem.Item("Rate") = _drIPInvesTem.Item("ProcRate")
                                End If
                                _drIPInvesTem.Item("ApprovalRequired") = "N"
                                _drIPInvesTem.Item("Scheme") = "N"
                                _drIPInvesTem.Item("SchemeCode") = ""
                            End If
                            Dim dr As DataRow
                            ' Each new row starts as an unbilled "New" request with empty dates,
                            ' routine priority "L" and "false" stored as text for IsFutureRequest.
                            dr = oTable.NewRow
                            dr("PdCode") = IPinvestigationTem.Rows(i).Item("PDCode")
                            dr("Description") = IPinvestigationTem.Rows(i).Item("Description")
                            dr("ReqDate") = ""
                            dr("Remarks") = ""
                            dr("CPT") = IPinvestigationTem.Rows(i).Item("CPT")
                            dr("Rate") = IPinvestigationTem.Rows(i).Item("Rate")

                            dr("Scheme") = IPinvestigationTem.Rows(i).Item("Scheme")
                            dr("ApprovalRequired") = IPinvestigationTem.Rows(i).Item("ApprovalRequired")
                            dr("OutletCode") = IPinvestigationTem.Rows(i).Item("OutletCode")
                            dr("ApprovalStatus") = ""
                            dr("Billed") = "N"
                            dr("Status") = "New"
                            dr("PROCNAME") = IPinvestigationTem.Rows(i).Item("PROCNAME")
                            dr("FUTUREDATE") = ""
                            dr("IsFutureRequest") = "false"
                            dr("RequestedDate") = ""
                            dr("PRslno") = ""
                            dr("PROCD_PRIORITY") = "L"
                            ' _itemSerialNumber is never changed in this method, so each row gets
                            ' ItemSlno 1.
                            dr("ItemSlno") = _itemSerialNumber + 1
                            dr("UserCode") = clientId
                            dr("IpNo") = investigationTemplateListRequest.ipNo
                            dr("DocName") = ""
                            dr("REPORTTYPE") = ""
                            dr("Group") = ""
                            dr("Type") = ""
                            dr("Priority") = ""
                            dr("LabStatus") = ""
                            dr("Plain") = ""
                            dr("IVContrast") = ""
                            dr("RectalContrast") = ""
                            dr("OralContrast") = ""
                            dr("Mannitol") = ""
                            dr("pgc_OrderChecklist") = IPinvestigationTem.Rows(i).Item("pgc_OrderChecklist")
                            dr("pgc_checklistmandat") = IPinvestigationTem.Rows(i).Item("pgc_checklistmandat")

                            ' Rows in the Added state are already visible to the Select filter
                            ' above, so the duplicate check sees this row on later iterations.
                            oTable.Rows.Add(dr)
                            oTable.AcceptChanges()
                        Else

                        End If

                    Next
                End If


                If IsNothing(oTable) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return investigationListResponse
                End If

                ' A fresh list replaces whatever the wrap held, so the response holds only items
                ' built from oTable.
                investigationListResponse.data.investigationList = New List(Of Investigation)

                ' Each value is concatenated with "" because VB's & treats DBNull as an empty
                ' string, so null columns become "" instead of throwing. GetProcedureQuantity is
                ' called once per item, using its PdCode and the template code.
                For Each tr As DataRow In oTable.Rows
                    With investigationListResponse.data.investigationList
                        .Add(New Investigation With {
                    .pdCode = tr("PdCode") & "",
                    .description = tr("Description") & "",
                    .cpt = tr("CPT") & "",
                    .rate = tr("Rate") & "",
                    .docName = tr("DocName") & "",
                    .reqDate = tr("ReqDate") & "",
                    .remarks = tr("Remarks") & "",
                    .scheme = tr("Scheme") & "",
                    .approvalRequired = tr("ApprovalRequired") & "",
                    .outletCode = tr("OutletCode") & "",
                    .approvalStatus = tr("ApprovalStatus") & "",
                    .billed = tr("Billed") & "",
                    .group = tr("Group") & "",
                    .type = tr("Type") & "",
                    .priority = tr("Priority") & "",
                    .itemSlNo = tr("ItemSlno") & "",
                    .procName = tr("PROCNAME") & "",
                    .labStatus = tr("LabStatus") & "",
                    .ipNo = tr("IpNo") & "",
                    .isFutureRequest = tr("IsFutureRequest") & "",
                    .futureDate = tr("FutureDate") & "",
                    .requestedDate = tr("RequestedDate") & "",
                    .prSlNo = tr("PRSlno") & "",
                    .procd_priority = tr("PROCD_PRIORITY") & "",
                    .reportType = tr("REPORTTYPE") & "",
                    .orderCheckList = tr("pgc_OrderChecklist") & "",
                    .checkListMandatory = tr("pgc_checklistmandat") & "",
                    .rateEdit = sEnableRateEditing,
                    .quantity = oBLL.GetProcedureQuantity(tr("PdCode"), investigationTemplateListRequest.templateCode),
                    .radiologyCheckList = New RadiologyCheckList With {
                    .plain = tr("Plain") & "",
                    .ivContrast = tr("IVContrast") & "",
                    .rectalContrast = tr("RectalContrast") & "",
                    .oralContrast = tr("OralContrast") & "",
                    .mannitol = tr("Mannitol") & ""
                        }
                        })
                    End With

                Next
                ' If the consultation lookup returned Nothing, this line throws after the list is
                ' built, and the catch then discards the list as an internal server error.
                investigationListResponse.data.otherInvestigation = opConsultDto.IPOthrInvestigation
                investigationListResponse.success = True
                ' The error is cleared explicitly so a successful response carries no errorinfo.
                investigationListResponse.errorinfo = Nothing

                'log user transaction for investigationtemplate
                Dim oApptransLogDto As New MobappTransactionLog()
                oApptransLogDto.APINAME = "GetInvestigationTemplateList"
                oApptransLogDto.DO_CODE = investigationTemplateListRequest.doCode
                oApptransLogDto.MH_CODE = investigationTemplateListRequest.hospitalCode
                oApptransLogDto.DESCRIPTION = "/v1/inpatient/investigation_template_list"
                ' Every request header is serialized into a JSON object, with the userToken value
                ' replaced by "***". The key match ignores case.
                Dim header As String = JsonConvert.SerializeObject(currentRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", currentRequest.Headers(k))))
                oApptransLogDto.headerData = header
                ' Logging runs before the return, so an exception here also ends in the catch and
                ' marks the whole request as failed.
                MobileapptransactioLog(oApptransLogDto)

                Return investigationListResponse
            Else
                ' A failed token check returns this error with the empty data wrap created
                ' earlier.
                investigationListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return investigationListResponse
            End If

        Catch ex As Exception
            ' An error already stored by a validation check is kept; anything else, such as a
            ' database exception, is reported generically.
            If IsNothing(investigationListResponse.errorinfo) OrElse IsNothing(investigationListResponse.errorinfo.message) Then
                investigationListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            investigationListResponse.apiVersion = AssemblyInfo.GetVersionNumber
            investigationListResponse.success = False
            ' data is cleared so a partly built list is never returned with a failure.
            investigationListResponse.data = Nothing
            ' The log entry records the class and method names, the exception message and the raw
            ' request URL from the current HttpContext.
            oGenFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try

        ' Reached only after the catch block, since every other path returns inside the Try.
        Return investigationListResponse
    End Function
End Class
End Namespace

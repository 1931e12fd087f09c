Imports ProjBase
Imports ProjClass
Imports System.IO
Imports System.Data
Imports System.Web
Imports System.Web.HttpContext
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Reflection
Imports System.Drawing.Image
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Newtonsoft.Json


Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Module 2 - 26 Procedure List API"
        ''' <summary>
        ''' Returns the procedures a doctor can order for an inpatient, filtered by investigation
        ''' type, with one effective rate per row. After the token check, the request is validated
        ''' field by field. The doctor's settings decide the rateEdit flag and the search mode, and
        ''' the admission record for the IP number can replace the request's scheme and room codes.
        ''' IPInvestigationBLL.GetItems returns a DataTable whose PROCRATE column is rewritten in
        ''' each row before the row is copied into a Procedure. Success is written to the mobile
        ''' transaction log; failures throw into one catch block that builds the error response and
        ''' logs the exception.
        ''' </summary>
        Public Function GetProceduresList(ByVal procedureListRequest As ProcedureListRequest) As ProcedureListResponse Implements IEmrAPI.GetProceduresList
            Dim procedureListResponse As New ProcedureListResponse()
            Dim chkAlwaysSearch As String
            Dim AlwaysSearch As Boolean
            Dim mobAppSettingsBLL As New MobAppSettingsBLL()
            Dim genFunction As New GenFunction()
            Dim isValid As New Boolean
            Dim dtprocedure As New DataTable
            Try
                Dim intab As String = "I"
                Dim clientRequestMessageProperty As HttpRequestMessageProperty
                ' Header reads need the HTTP request of the current WCF operation. The property is
                ' also kept for the header dump in the logging step.
                clientRequestMessageProperty = CType(System.ServiceModel.OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
                Dim ContextUserToken As String
                Dim ContextUserId As String
                Dim ContextUserType As String
                Dim clientType As String
                Dim deviceName As String
                Dim appVersion As String
                ContextUserToken = clientRequestMessageProperty.Headers("userToken")
                ContextUserId = clientRequestMessageProperty.Headers("userId")
                ContextUserType = clientRequestMessageProperty.Headers("userType")
                clientType = clientRequestMessageProperty.Headers("clientType")
                deviceName = clientRequestMessageProperty.Headers("deviceName")
                appVersion = clientRequestMessageProperty.Headers("appVersionName")
                ' Missing user headers become empty strings and a missing userType becomes "D", so
                ' ValidateUserToken is not handed Nothing.
                If IsNothing(ContextUserToken) Then ContextUserToken = ""
                If IsNothing(ContextUserId) Then ContextUserId = ""
                If IsNothing(ContextUserType) Then ContextUserType = "D"
                ' Set before authentication, so the authentication-failure response still carries
                ' the version and an empty data wrapper.
                procedureListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                procedureListResponse.data = New ProcedureListWrap()
                isValid = ValidateUserToken(ContextUserToken, ContextUserId)
                ' When the token check fails, this whole block is skipped and execution falls
                ' through to the authentication error below.
                If isValid Then
                    ' Each failed check stores its error on the response and throws; the catch
                    ' block keeps that error because its message is set.
                    If (String.IsNullOrEmpty(procedureListRequest.hospitalCode)) Then
                        procedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital")
                        Throw New Exception(procedureListResponse.errorinfo.message)
                    Else
                        ' The hospital code goes into the ASP.NET session under "hoCode" as soon
                        ' as it is present. This happens before the doctor code and type are
                        ' checked, so it stays set even when a later check fails.
                        HttpContext.Current.Session("hoCode") = procedureListRequest.hospitalCode
                    End If
                    If (String.IsNullOrEmpty(procedureListRequest.doCode)) Then
                        procedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(procedureListResponse.errorinfo.message)
                    End If
                    Dim setBLL As New SettingsBLL
                    chkAlwaysSearch = "N"
                    ' EnableProcRateEditing from the doctor's settings becomes "Y" or "N" in
                    ' chkAlwaysSearch, which is sent as rateEdit on every procedure in the list.
                    AlwaysSearch = setBLL.GetDoctorSettings(procedureListRequest.doCode).EnableProcRateEditing

                    If (AlwaysSearch = True) Then
                        chkAlwaysSearch = "Y"
                    Else
                        chkAlwaysSearch = "N"
                    End If

                    If (String.IsNullOrEmpty(procedureListRequest.investigationType)) Then
                        procedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Investigation Type")
                        Throw New Exception(procedureListResponse.errorinfo.message)
                    Else
                        ' Six type values are accepted. Anything else fails with the same Invalid
                        ' Investigation Type message as an empty value.
                        If Not (procedureListRequest.investigationType = "Laboratory" Or procedureListRequest.investigationType = "Radiology" Or procedureListRequest.investigationType = "InvestigativeProcedure" Or procedureListRequest.investigationType = "TreatmentProcedure" Or procedureListRequest.investigationType = "ALL" Or procedureListRequest.investigationType = "Template") Then
                            procedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Investigation Type")
                            Throw New Exception(procedureListResponse.errorinfo.message)
                        End If
                    End If
                    ' The accepted value "ALL" is rewritten to "All" before the enum parse below,
                    ' which matches member names case-sensitively.
                    If (procedureListRequest.investigationType = "ALL") Then procedureListRequest.investigationType = "All"
                    Dim emrBll As New EMRAppBLL()
                    Dim settingsBLL As New SettingsBLL()
                    Dim IPBll As New IPInvestigationBLL()
                    Dim doctorSettinsgsDTO As New DoctorSettingsDto
                    Dim ipbiilBll As New IPConsultBLL()

                    ' These settings supply AnyWhereSearch, which decides the search-mode argument
                    ' of GetItems.
                    doctorSettinsgsDTO = settingsBLL.GetDoctorSettings(procedureListRequest.doCode)
                    ' ipNo is not checked above. Its admission row, when found, supplies the
                    ' scheme and room codes.
                    Dim ipdetailOBJ As DataTable = ipbiilBll.Get_IPAdmissDetails(procedureListRequest.ipNo)

                    ' Only the first admission row is read. A non-null SC_CODE or RC_CODE
                    ' overwrites the request's schemeCode or roomCode; with no row, or with null
                    ' columns, the caller's values are used unchanged.
                    If ipdetailOBJ IsNot Nothing AndAlso ipdetailOBJ.Rows.Count > 0 Then
                        Dim drR = ipdetailOBJ.Rows(0)
                        If Not IsDBNull(drR("SC_CODE")) Then
                            procedureListRequest.schemeCode = CType(drR("SC_CODE"), String)
                        End If
                        If Not IsDBNull(drR("RC_CODE")) Then
                            procedureListRequest.roomCode = CType(drR("RC_CODE"), String)
                        End If

                    End If

                    ' Enum.Parse turns the type name into its enum member; for example,
                    ' "Radiology" becomes InvestigationDto.InvestigationType.Radiology. The value
                    ' then passes through CInt on its way into the typed variable.
                    Dim investigationtype As InvestigationDto.InvestigationType = CInt([Enum].Parse(GetType(InvestigationDto.InvestigationType), procedureListRequest.investigationType))

                    ' The hospital code is trimmed before the call. The search-mode argument is
                    ' "S" when the doctor's AnyWhereSearch is False and "" otherwise; the
                    ' remaining literals are fixed for this endpoint.
                    dtprocedure = IPBll.GetItems(investigationtype, procedureListRequest.doCode,
                            procedureListRequest.favourites, procedureListRequest.schemeCode, procedureListRequest.roomCode,
                            procedureListRequest.insured, procedureListRequest.searchTerm, procedureListRequest.hospitalCode.ToString().Trim, If(doctorSettinsgsDTO.AnyWhereSearch = False, "S", ""), "I", False)

                    ' A Nothing table returns an internal error directly, bypassing the catch
                    ' block, so neither the transaction log nor the log file is written.
                    If (IsNothing(dtprocedure)) Then
                        procedureListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return procedureListResponse
                    Else
                        procedureListResponse.data.procedureList = New List(Of Procedure)
                        ' PROCRATE is made writable so the loop can overwrite it in each row.
                        dtprocedure.Columns("PROCRATE").ReadOnly = False
                        For Each row As DataRow In dtprocedure.Rows
                            ' The effective rate prefers iprate, then PDNRATE, then the existing
                            ' PROCRATE, each stored as text. For example, a null iprate with a
                            ' PDNRATE of 450 gives PROCRATE "450"; when both are null, PROCRATE
                            ' keeps its own value.
                            If Not (IsDBNull(row("iprate"))) Then
                                row("PROCRATE") = row("iprate").ToString
                            Else
                                If Not (IsDBNull(row("PDNRATE"))) Then
                                    row("PROCRATE") = row("PDNRATE").ToString
                                Else
                                    row("PROCRATE") = row("PROCRATE").ToString
                                End If
                            End If

                            ' Each column is concatenated with "", so database nulls become empty
                            ' strings. procedureRate carries the rate chosen above, while ipRate
                            ' and pdnRate still report their raw column values.
                            procedureListResponse.data.procedureList.Add(New Procedure() With {
                            .approvalRequired = (row("APPROVALREQUIRED") & ""),
                            .checkListMandatory = (row("PGC_CHECKLISTMANDAT") & ""),
                            .clinicalProcCode = (row("CLINICALPROCCODE") & ""),
                            .coCode = (row("COCODE") & ""),
                            .couCode = (row("COUCODE") & ""),
                            .cpt = (row("CPT") & ""),
                            .defSelect = (row("DEFSELECT") & ""),
                            .description = (row("DESCRIPTION") & ""),
                            .drRank = (row("DRRANK") & ""),
                            .duration = (row("DURATION") & ""),
                            .favourite = (row("FAVOURITE") & ""),
                            .ipApproved = (row("IPAPPROVED") & ""),
                            .ipRate = (row("IPRATE") & ""),
                            .ipSchemeCovered = (row("IPSCHEMECOVERED") & ""),
                            .orderCheckList = (row("PGC_ORDERCHECKLIST") & ""),
                            .outlet = (row("OUTLET") & ""),
                            .outletCode = (row("OUTLETCODE") & ""),
                            .pdCode = (row("PDCODE") & ""),
                            .pdnRate = (row("PDNRATE") & ""),
                            .procedureAlias = (row("ALIAS") & ""),
                            .procedureRate = (row("PROCRATE") & ""),
                            .procName = (row("PROCNAME") & ""),
                            .rate = (row("RATE") & ""),
                            .roomCode = (row("RCCODE") & ""),
                            .reportType = (row("REPORTTYPE") & ""),
                            .scheme = (row("SCHEME") & ""),
                            .schemeCode = (row("SCHEMECODE") & ""),
                            .template = (row("TEMPLATE") & ""),
                            .rateEdit = chkAlwaysSearch
                })
                        Next
                    End If
                    ' The list is created even when GetItems returns no rows, so an empty result
                    ' still reports success with an empty list.
                    procedureListResponse.success = True
                    procedureListResponse.errorinfo = Nothing

                    Dim mobileapplogObj As New MobappTransactionLog()

                    mobileapplogObj.APINAME = "GetProceduresList"
                    mobileapplogObj.DO_CODE = ""

                    ' The log row records the hospital code in MH_CODE and the route text in
                    ' DESCRIPTION; DO_CODE is left empty.
                    mobileapplogObj.MH_CODE = procedureListRequest.hospitalCode
                    mobileapplogObj.DESCRIPTION = "/v1/inpatient/procedure_list"
                    ' Headers are serialised to JSON with only the userToken value (matched
                    ' case-insensitively) replaced by "***". Every other header value is logged as
                    ' received.
                    Dim jsondata = JsonConvert.SerializeObject(clientRequestMessageProperty.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(v) If(String.Equals(v, "userToken", StringComparison.OrdinalIgnoreCase), "***", clientRequestMessageProperty.Headers(v))))
                    mobileapplogObj.headerData = jsondata
                    ' An exception thrown while logging sends the call to the catch block, which
                    ' marks the response as failed and clears the data.
                    MobileapptransactioLog(mobileapplogObj)

                    Return procedureListResponse
                End If
                ' Reached only when the token check fails, since the valid branch either returns
                ' or throws.
                procedureListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return procedureListResponse

            Catch ex As Exception
                ' A validation error set before the throw is kept. Any other exception, such as a
                ' failed enum parse or a database error, becomes a generic internal server error.
                If IsNothing(procedureListResponse.errorinfo) OrElse IsNothing(procedureListResponse.errorinfo.message) Then
                    procedureListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                procedureListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                procedureListResponse.success = False
                ' Data is cleared so that no partial procedure list is returned with a failure.
                procedureListResponse.data = Nothing

                ' The log-file entry records the method and class names, the exception message and
                ' the raw request URL, and passes the exception object itself.
                genFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only from the catch block, as every path in the Try returns or throws.
            Return procedureListResponse

        End Function
#End Region


    End Class
End Namespace

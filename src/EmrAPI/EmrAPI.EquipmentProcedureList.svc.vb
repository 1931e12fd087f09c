Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.IO
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.Cas
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports Cylaza.Sysatro.Laboratory.Domain
Imports Cylaza.Sysatro.Utilities
Imports Cylaza.Sysatro.CAS.Core
Imports System.Net.Configuration
Imports System.IO.Compression
Imports System.Web

Namespace EmrAPI
    Partial Public Class EmrAPI : Implements IEmrAPI

        ''' <summary>
        ''' Serves the procedure picker for an inpatient. It authenticates the caller from request
        ''' headers and requires hospitalCode, ipNo and a type of "Equipment" or "Multiple". It uses
        ''' the patient's bed record to get scCode and curCcode, then fetches one page of matching
        ''' procedures and maps each row into the response. It writes a transaction log on success.
        ''' Each validation failure stores its own errorinfo before throwing, so the Catch block
        ''' keeps that specific message instead of the generic one.
        ''' </summary>
        Public Function GetMultipleOrEquipmentProcedureList(ByVal multipleOrEquipmentProcedureListRequest As MultipleOrEquipmentProcedureListRequest) As MultipleOrEquipmentProcedureListResponse Implements IEmrAPI.GetMultipleOrEquipmentProcedureList
            Dim multipleOrEquipmentProcedureListResponse As New MultipleOrEquipmentProcedureListResponse
            Dim mobAppSettingBLL As New MobAppSettingsBLL
            Dim gen As New GenFunction
            Dim auth As Boolean = Nothing
            Dim result As New DataTable
            Dim resultPat As New DataTable
            Try
                Dim webReq As HttpRequestMessageProperty = Nothing
                ' The HTTP request property from the current WCF operation context gives access to
                ' the raw headers that carry the caller's credentials.
                webReq = OperationContext.Current.IncomingMessageProperties.Item("httpRequest")

                Dim userToken As String = ""
                Dim userId As String = ""
                Dim userType As String = ""
                ' The Headers indexer yields Nothing for an absent header, so the next lines
                ' replace missing values with defaults.
                userToken = webReq.Headers("userToken")
                userId = webReq.Headers("userId")
                userType = webReq.Headers("userType")

                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                ' apiVersion and the empty data wrapper are set before authentication, so even an
                ' authentication-failure response carries the version and a non-null data object.
                multipleOrEquipmentProcedureListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                multipleOrEquipmentProcedureListResponse.data = New MultipleOrEquipmentProcedureListWrap

                ' All lookups sit behind the token check; on failure the response returns with
                ' AuthenticationFailed and success is never set to True.
                If ValidateUserToken(userToken, userId) Then
                    Dim serviceEntryBLL As New ServiceEntryBLL
                    Dim emrAppBLL As New EMRAppBLL
                    Dim scCode As String = ""
                    Dim curCcode As String = ""
                    ' Every check below sets errorinfo and then throws. The Catch block sees a
                    ' non-null message, keeps it, and only adds success = False and data =
                    ' Nothing.
                    If String.IsNullOrEmpty(multipleOrEquipmentProcedureListRequest.hospitalCode) Then
                        multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(multipleOrEquipmentProcedureListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(multipleOrEquipmentProcedureListRequest.ipNo) Then
                        multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No.")
                        Throw New Exception(multipleOrEquipmentProcedureListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(multipleOrEquipmentProcedureListRequest.type) Then
                        multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Type")
                        Throw New Exception(multipleOrEquipmentProcedureListResponse.errorinfo.message)
                    End If
                    ' Only the two exact strings pass. Any other value, such as "Single", stops
                    ' here even though it is non-empty.
                    If multipleOrEquipmentProcedureListRequest.type <> "Equipment" And multipleOrEquipmentProcedureListRequest.type <> "Multiple" Then
                        multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Type")
                        Throw New Exception(multipleOrEquipmentProcedureListResponse.errorinfo.message)
                    End If
                    ' Single quotes in ipNo are doubled before the lookup. When no bed row is
                    ' found, scCode and curCcode stay "" and are still passed to the list queries
                    ' below.
                    resultPat = emrAppBLL.GetPatientBedInfoById(multipleOrEquipmentProcedureListRequest.ipNo.Replace("'", "''"))
                    If resultPat.Rows.Count > 0 Then
                        ' Only the first bed row is read, and it supplies the scheme and currency
                        ' codes for the whole page of results.
                        scCode = IIf(IsDBNull(resultPat.Rows(0)("SC_CODE").ToString), "", resultPat.Rows(0)("SC_CODE").ToString)
                        curCcode = IIf(IsDBNull(resultPat.Rows(0)("IPC_CURRCCODE").ToString), "", resultPat.Rows(0)("IPC_CURRCCODE").ToString)
                    End If
                    ' searchTerm, listCount and pageIndex go to the data layer unchanged, so
                    ' paging and filtering are decided there; the fifth argument is always an
                    ' empty string here.
                    If multipleOrEquipmentProcedureListRequest.type = "Equipment" Then
                        result = emrAppBLL.GetEquipmentProcedureListByProDesc(multipleOrEquipmentProcedureListRequest.searchTerm, scCode, curCcode, multipleOrEquipmentProcedureListRequest.hospitalCode, "", multipleOrEquipmentProcedureListRequest.listCount, multipleOrEquipmentProcedureListRequest.pageIndex)
                    Else
                        result = emrAppBLL.GetMultipleProcedureListByProDesc(multipleOrEquipmentProcedureListRequest.searchTerm, scCode, curCcode, multipleOrEquipmentProcedureListRequest.hospitalCode, "", multipleOrEquipmentProcedureListRequest.listCount, multipleOrEquipmentProcedureListRequest.pageIndex)
                    End If
                    ' A Nothing table returns at once without throwing. success is never set to
                    ' True, and data keeps the empty wrapper created above.
                    If IsNothing(result) Then
                        multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return multipleOrEquipmentProcedureListResponse
                    End If
                    ' The list is created before the row check, so a search with no matches
                    ' returns an empty list rather than a null one.
                    multipleOrEquipmentProcedureListResponse.data.multipleOrEquipmentProcedureList = New List(Of MultipleOrEquipmentProcedureList)
                    If result.Rows.Count > 0 Then

                        ' Each field uses row(...) & "", which turns a DBNull column into an empty
                        ' string instead of failing the conversion.
                        For Each row As DataRow In result.Rows
                            ' Equipment rows fill equipment, hour, minimum hour and outlet code,
                            ' and leave every tax, discount, CPT and scheme field blank. Multiple
                            ' rows do the opposite.
                            If multipleOrEquipmentProcedureListRequest.type = "Equipment" Then
                                multipleOrEquipmentProcedureListResponse.data.multipleOrEquipmentProcedureList.Add(New MultipleOrEquipmentProcedureList With {
                                .categoryCode = row("CATEGCODE") & "",
                                .cptCode = "",
                                .discountAuthority = "",
                                .discountAuthorityCode = "",
                                .discountCategory = "",
                                .discountCategoryCode = "",
                                .equipment = row("EQUIPMENT") & "",
                                .hour = row("PDC_HOUR") & "",
                                .insured = row("INSURED") & "",
                                .minimumHour = row("PDC_MINHOUR") & "",
                                .outletCode = row("OU_CODE") & "",
                                .procedureAlias = row("PROALIAS") & "",
                                .procedureCategory = "",
                                .procedureCode = row("PROCODE") & "",
                                .procedureDescription = row("PRODESC") & "",
                                .procedureRate = row("PRORATE") & "",
                                .rateEdit = row("PDC_RATEDIT") & "",
                                .taxCode = "",
                                .taxDescription = "",
                                .taxMrpPercentage = "",
                                .taxPercentage = "",
                                .taxSplitter = "",
                                .copayPercentage = "",
                                .discountPercentage = "",
                                .schemeRate = ""
                            })
                            Else
                                ' Each Multiple row makes three FillProcedureSchemeRate calls, and
                                ' each call re-reads the patient's bed info. A page of 20 rows
                                ' therefore runs 60 bed lookups plus the rate, discount and copay
                                ' queries.
                                multipleOrEquipmentProcedureListResponse.data.multipleOrEquipmentProcedureList.Add(New MultipleOrEquipmentProcedureList With {
                                .categoryCode = row("CATEGCODE") & "",
                                .cptCode = row("CPTCODE") & "",
                                .discountAuthority = row("DISAUTHORITY") & "",
                                .discountAuthorityCode = row("DA_CODE") & "",
                                .discountCategory = row("DISCATEGORY") & "",
                                .discountCategoryCode = row("DC_CODE") & "",
                                .equipment = "",
                                .hour = "",
                                .insured = row("INSURED") & "",
                                .minimumHour = "",
                                .outletCode = "",
                                .procedureAlias = row("PROALIAS") & "",
                                .procedureCategory = row("PCC_DESC") & "",
                                .procedureCode = row("PROCODE") & "",
                                .procedureDescription = row("PRODESC") & "",
                                .procedureRate = row("PRORATE") & "",
                                .rateEdit = row("PDC_RATEDIT") & "",
                                .taxCode = row("TX_CODE") & "",
                                .taxDescription = row("TXC_DESC") & "",
                                .taxMrpPercentage = row("TXN_MRPPER") & "",
                                .taxPercentage = row("TXN_SALPER") & "",
                                .taxSplitter = row("TAXSPLITPER") & "",
                                .copayPercentage = FillProcedureSchemeRate(multipleOrEquipmentProcedureListRequest.ipNo, multipleOrEquipmentProcedureListRequest.hospitalCode, (row("PROCODE") & ""), "copayPercentage"),
                                .discountPercentage = FillProcedureSchemeRate(multipleOrEquipmentProcedureListRequest.ipNo, multipleOrEquipmentProcedureListRequest.hospitalCode, (row("PROCODE") & ""), "discountPercentage"),
                                .schemeRate = FillProcedureSchemeRate(multipleOrEquipmentProcedureListRequest.ipNo, multipleOrEquipmentProcedureListRequest.hospitalCode, (row("PROCODE") & ""), "schemeRate")
                            })
                            End If

                        Next
                    End If
                    ' success becomes True only on this path. errorinfo is cleared so a successful
                    ' response carries no error object.
                    multipleOrEquipmentProcedureListResponse.success = True
                    multipleOrEquipmentProcedureListResponse.errorinfo = Nothing
                    ' The log records the API name, the hospital code and the route string.
                    ' DO_CODE is always empty for this endpoint.
                    Dim log As New MobappTransactionLog()
                    log.APINAME = "GetMultipleOrEquipmentProcedureList"
                    log.DO_CODE = ""
                    log.MH_CODE = multipleOrEquipmentProcedureListRequest.hospitalCode
                    log.DESCRIPTION = "/v1/inpatient/multiple_or_equipment_procedure_list"
                    ' Builds a map of every request header for the log. The userToken value is
                    ' masked as "***" with a case-insensitive key match, so a header sent as
                    ' "USERTOKEN: abc" is logged as "***". All other headers are logged verbatim.
                    Dim obj = webReq.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", webReq.Headers(k)))
                    Dim jsonString1 As String = JsonConvert.SerializeObject(obj)
                    log.headerData = jsonString1
                    ' Logging runs after success is set. If it throws, the Catch block turns the
                    ' response into a failure with the generic InternalServerError, because
                    ' errorinfo was cleared just above.
                    MobileapptransactioLog(log)

                    Return multipleOrEquipmentProcedureListResponse
                Else
                    multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return multipleOrEquipmentProcedureListResponse
                End If

            Catch ex As Exception
                ' Keeps an error already recorded by the validation checks; only a missing
                ' errorinfo or message is replaced with the generic internal error. The log entry
                ' combines the class and method names, the exception message and the raw request
                ' URL.
                If IsNothing(multipleOrEquipmentProcedureListResponse.errorinfo) OrElse IsNothing(multipleOrEquipmentProcedureListResponse.errorinfo.message) Then multipleOrEquipmentProcedureListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                multipleOrEquipmentProcedureListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                multipleOrEquipmentProcedureListResponse.success = False
                multipleOrEquipmentProcedureListResponse.data = Nothing
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            ' Every path inside the Try returns on its own, so this line is reached only after the
            ' Catch block has run.
            Return multipleOrEquipmentProcedureListResponse
        End Function

        ''' <summary>
        ''' Returns a single per-procedure value chosen by showType: "schemeRate",
        ''' "discountPercentage" or "copayPercentage". The scheme and currency codes are looked up
        ''' again from the patient's bed info on every call. Any other showType returns an empty
        ''' string.
        ''' </summary>
        Public Function FillProcedureSchemeRate(ByVal ipNo As String, ByVal hospitalCode As String, ByVal procedureCode As String, ByVal showType As String) As String
            Dim scCode As String = ""
            Dim curCcode As String = ""
            Dim result As New DataTable
            Dim resultPat As New DataTable
            Dim insuranceResult As New DataTable
            Dim schemeCopay As String = ""
            Dim gen As New GenFunction
            Dim InPatientVisitBLL As New InPatientVisitBLL
            Dim ServiceEntryBLL As New ServiceEntryBLL
            Dim InPatientBLL As New InPatientBLL
            Dim emrAppBLL As New EMRAppBLL
            Dim copayServiceEntryBLL As New ServiceEntryBLL
            Dim resultData As String = ""
            ' As in the list method, a missing bed row leaves scCode and curCcode empty, and the
            ' scheme queries still run with those blanks.
            resultPat = emrAppBLL.GetPatientBedInfoById(ipNo.Replace("'", "''"))
            If resultPat.Rows.Count > 0 Then
                curCcode = IIf(IsDBNull(resultPat.Rows(0)("IPC_CURRCCODE").ToString), "", resultPat.Rows(0)("IPC_CURRCCODE").ToString)
                scCode = IIf(IsDBNull(resultPat.Rows(0)("SC_CODE").ToString), "", resultPat.Rows(0)("SC_CODE").ToString)
            End If
            Select Case showType
                Case "schemeRate"
                    ' Val keeps only the leading numeric part of the returned value, and the
                    ' Double is then stored as text. For example, "12.50" becomes "12.5", and a
                    ' non-numeric or empty value becomes "0".
                    resultData = Val(ServiceEntryBLL.getProcSchemeRate(scCode, "I", curCcode, procedureCode, hospitalCode))
                Case "discountPercentage"
                    ' Discounts get the same Val normalisation as the scheme rate, so a missing
                    ' discount is returned as "0", not "".
                    resultData = Val(ServiceEntryBLL.getProcSchemeDiscount(scCode, "I", curCcode, procedureCode, hospitalCode))
                Case "copayPercentage"
                    ' The patient's own insurance scheme is checked first. The insurance number
                    ' for ipNo and scCode is resolved, and then CoPayPrsnt is read from the first
                    ' scheme row.
                    insuranceResult = InPatientBLL.InsuranceScheme(ipNo, InPatientBLL.getInPatientInsurNo(ipNo, scCode))
                    If insuranceResult.Rows.Count > 0 Then
                        schemeCopay = insuranceResult.Rows(0)("CoPayPrsnt").ToString()
                    End If
                    ' When the insurance scheme gives no copay, the service-level copay for this
                    ' procedure under the scheme is used instead. Both tests check for an empty
                    ' string, so any non-empty insurance value is kept.
                    If schemeCopay.Length <= 0 Or String.IsNullOrEmpty(schemeCopay) = True Then
                        Dim result_copay As New DataTable
                        result_copay = copayServiceEntryBLL.GetSchemeServiceCopay(hospitalCode, scCode, procedureCode, curCcode)
                        If result_copay.Rows.Count > 0 Then
                            schemeCopay = result_copay.Rows(0)("SCN_COPAYPER").ToString()
                        End If
                    End If
                    ' Unlike the other two cases, the copay does not pass through Val. It is
                    ' returned as stored text, and it is "" when neither source has a row.
                    resultData = schemeCopay
            End Select

            Return resultData

        End Function

        ''' <summary>
        ''' Returns equipment code and name pairs for a hospital, filtered by searchTerm. It uses
        ''' the same header reading, token check, error handling and transaction logging as the
        ''' procedure list method. Only hospitalCode is validated, and no patient lookup is
        ''' involved.
        ''' </summary>
        Public Function GetEquipmentList(ByVal equipmentListRequest As EquipmentListRequest) As EquipmentListResponse Implements IEmrAPI.GetEquipmentList
            Dim equipmentListResponse As New EquipmentListResponse
            Dim mobAppSettingBLL As New MobAppSettingsBLL
            Dim gen As New GenFunction
            Dim auth As Boolean = Nothing
            Dim result As New DataTable
            Try
                Dim webReq As HttpRequestMessageProperty = Nothing
                webReq = OperationContext.Current.IncomingMessageProperties.Item("httpRequest")

                Dim userToken As String = ""
                Dim userId As String = ""
                Dim userType As String = ""
                userToken = webReq.Headers("userToken")
                userId = webReq.Headers("userId")
                userType = webReq.Headers("userType")

                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"
                equipmentListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                equipmentListResponse.data = New EquipmentListWrap

                If ValidateUserToken(userToken, userId) Then
                    Dim serviceEntryBLL As New ServiceEntryBLL
                    ' hospitalCode is the only required field. searchTerm is passed on as
                    ' received, whether it is empty or absent.
                    If String.IsNullOrEmpty(equipmentListRequest.hospitalCode) Then
                        equipmentListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(equipmentListResponse.errorinfo.message)
                    End If
                    ' Single quotes are doubled in the hospital code before the query; searchTerm
                    ' is forwarded without that change.
                    result = serviceEntryBLL.GetEquipmentlist(equipmentListRequest.searchTerm, equipmentListRequest.hospitalCode.Replace("'", "''"))
                    If IsNothing(result) Then
                        equipmentListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return equipmentListResponse
                    End If
                    ' As in the procedure list, an empty match still yields an empty list rather
                    ' than a null one.
                    equipmentListResponse.data.equipmentList = New List(Of EquipmentList)
                    If result.Rows.Count > 0 Then

                        For Each row As DataRow In result.Rows
                            ' Each row becomes one code and name pair, and & "" turns a null
                            ' EQ_CODE or EQ_NAME into an empty string.
                            equipmentListResponse.data.equipmentList.Add(New EquipmentList With {
                                .equipmentCode = row("EQ_CODE") & "",
                                .equipmentName = row("EQ_NAME") & ""
                            })
                        Next
                    End If

                    ' success is set only after the list is fully built, so a failure while
                    ' mapping rows is reported through the Catch block instead.
                    equipmentListResponse.success = True
                    equipmentListResponse.errorinfo = Nothing
                    Dim log As New MobappTransactionLog()
                    log.APINAME = "GetEquipmentList"
                    log.DO_CODE = ""
                    log.MH_CODE = equipmentListRequest.hospitalCode
                    log.DESCRIPTION = "/v1/inpatient/equipment_list"
                    ' The same header snapshot as in the procedure list, with the userToken value
                    ' masked before it is serialised to JSON for the log.
                    Dim obj = webReq.Headers.AllKeys.ToDictionary(Of String, String)(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", webReq.Headers(k)))
                    Dim jsonString1 As String = JsonConvert.SerializeObject(obj)
                    log.headerData = jsonString1
                    MobileapptransactioLog(log)

                    Return equipmentListResponse
                Else
                    equipmentListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return equipmentListResponse
                End If

            Catch ex As Exception
                ' A validation message set before the throw is kept; any other exception gets the
                ' generic internal error, and data is cleared.
                If IsNothing(equipmentListResponse.errorinfo) OrElse IsNothing(equipmentListResponse.errorinfo.message) Then equipmentListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                equipmentListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                equipmentListResponse.success = False
                equipmentListResponse.data = Nothing
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            ' As above, this return runs only after the Catch block, because every path in the Try
            ' returns directly.
            Return equipmentListResponse
        End Function


    End Class


End Namespace

Imports System.Data
Imports System.ServiceModel
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Reflection
Imports System.ServiceModel.Channels
Imports MCPG.CCA.Util
Imports System.Web
Imports System.Security.Cryptography
Imports System.IO
Imports Newtonsoft

Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI

    ''' <summary>
    ''' GetVisitTypeList.
    ''' </summary>
    ''' <param name="visitTypeListRequest">visitTypeListRequest</param>
    ''' <returns>VisitTypeListResponse</returns>
    Public Function GetVisitTypeList(visitTypeListRequest As VisitTypeListRequest) As VisitTypeListResponse Implements IEmrAPI.GetVisitTypeList
        Dim response As New VisitTypeListResponse
        Dim errorLogDetails As String
        Dim appSettingsBll As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
        Dim functions As New GenFunction
        Dim transactionLog As Boolean = Nothing
        Dim hospitalDt As New DataTable()
        Dim gstDt As New DataTable()
        Try
            ''Get the header values from request'''''''
            Dim oHTTPRequest As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            ' Missing headers come back as Nothing. Token and user id are turned into empty
            ' strings so ValidateUserToken never gets Nothing, and the user type falls back to
            ' "D".
            Dim strToken As String = oHTTPRequest.Headers("userToken")
            Dim userId As String = oHTTPRequest.Headers("userId")
            Dim usertype As String = oHTTPRequest.Headers("userType")
            If IsNothing(strToken) Then
                strToken = ""
            End If
            If IsNothing(userId) Then
                userId = ""
            End If
            If IsNothing(usertype) Then
                usertype = "D"
            End If

            ' apiVersion is set before any check so it is present even when authentication fails.
            ' The catch block sets it again because it cannot tell how far the try got.
            response.apiVersion = AssemblyInfo.GetVersionNumber

            ' The wrapper is created before validation. An authentication failure returns it
            ' empty, while an exception replaces it with Nothing.
            response.data = New VisitTypeListWrap()
            ' ValidateUserToken gates all work. When it returns False the reply carries
            ' AuthenticationFailed, and no lookup or transaction log takes place.
            If ValidateUserToken(strToken, userId) = True Then
                Dim inpatientVisitBll As New InPatientVisitBLL
                Dim whereClause As String = ""
                Dim hospitalBll As New HospitalBLL
                Dim taxMode As String = ""
                Dim taxOnNet As String = ""
                ''''''Validate hospital code'''''''
                If String.IsNullOrEmpty(visitTypeListRequest.hospitalCode) Then
                    ' errorinfo is set before throwing so the catch block keeps this specific
                    ' message. That block only substitutes the generic internal error when
                    ' errorinfo or its message is Nothing.
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                    Throw New Exception(response.errorinfo.message)
                End If
                ' The search term is matched as a substring of the visit description, with single
                ' quotes doubled and the text upper-cased. For example, "dr's" becomes the clause
                ' VISITYPE.VSC_DESC like '%DR''S%'. An empty or missing term leaves the clause as
                ' "", and that is passed to GetVisitTypeAsDt.
                If Not String.IsNullOrEmpty(visitTypeListRequest.searchTerm) Then
                    whereClause = "VISITYPE.VSC_DESC like " + "'%" + visitTypeListRequest.searchTerm.Replace("'", "''").ToUpper() + "%'"
                Else
                    whereClause = ""
                End If

                hospitalDt = inpatientVisitBll.GetVisitTypeAsDt(whereClause)
                ' Tax settings are read for the requested hospital code, with quotes doubled the
                ' same way, and only the first returned row is used.
                gstDt = hospitalBll.GetTaxSettings(visitTypeListRequest.hospitalCode.Replace("'", "''"))
                ' If no settings row exists, taxMode and taxOnNet keep their empty-string starting
                ' values.
                If gstDt.Rows.Count > 0 Then
                    taxMode = IIf(IsDBNull(gstDt.Rows(0)("MHC_GST").ToString()), "", gstDt.Rows(0)("MHC_GST").ToString())
                    ' A DBNull MHC_TAXONNET is reported as "N".
                    taxOnNet = IIf(IsDBNull(gstDt.Rows(0)("MHC_TAXONNET")), "N", gstDt.Rows(0)("MHC_TAXONNET"))
                End If

                ' A Nothing table is answered as an internal server error and returned directly.
                ' This skips both the catch block and the transaction log, and success is left
                ' unset.
                If IsNothing(hospitalDt) Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return response
                Else
                    ' The list is created before the row check, so a search with no hits succeeds
                    ' with an empty list rather than Nothing.
                    response.data.visitTypeList = New List(Of VisitTypeList)
                    If hospitalDt.Rows.Count > 0 Then
                        For Each row As DataRow In hospitalDt.Rows
                            ' taxMode and taxOnNet are copied inside the loop. They only reach the
                            ' response when at least one visit type row exists; with zero rows the
                            ' wrapper keeps whatever values it starts with.
                            response.data.taxMode = taxMode
                            response.data.taxOnNet = taxOnNet
                            ' Appending "" to each column value turns DBNull into an empty string
                            ' before Convert.ToString, so absent values serialize as "" instead of
                            ' raising an error.
                            response.data.visitTypeList.Add(New VisitTypeList() With {
                               .visitCode = Convert.ToString(row("VS_CODE") & ""),
                               .visitName = Convert.ToString(row("VSC_DESC") & ""),
                               .visitAlias = Convert.ToString(row("VSC_ALIAS") & "")
                           })
                        Next
                    End If
                    ' Success is marked and errorinfo cleared only after every row has been
                    ' mapped.
                    response.success = True
                    response.errorinfo = Nothing
                    ' Each transaction log entry records the API name, the hospital code and the
                    ' route, with the doctor code left blank.
                    Dim log As New MobappTransactionLog
                    log.APINAME = "GetVisitTypeList"
                    log.DO_CODE = ""
                    log.MH_CODE = visitTypeListRequest.hospitalCode
                    log.DESCRIPTION = "/v1/inpatient/visit_type_list"
                    ' All request headers except userToken (compared case-insensitively) are
                    ' serialized as a JSON object of name to value, so the token is not written to
                    ' the log. For example, headers userId and userType produce
                    ' {"userId":"...","userType":"..."}.
                    Dim headerJSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(oHTTPRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) oHTTPRequest.Headers(k)))
                    log.headerData = headerJSON
                    ' Logging runs before the return. If it throws, the catch block turns the
                    ' already built response into a failure and discards its data.
                    MobileapptransactioLog(log)
                    Return response
                End If
            Else
                response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return response
            End If
        Catch ex As Exception
            ' A specific error placed on the response before a throw, such as the invalid hospital
            ' code, is kept. Only a missing error or message is replaced by the generic one.
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber
            response.success = False
            ' Any exception clears data, so callers get either a complete list or none at all.
            response.data = Nothing

            ' The log text is assembled from the declaring class and method names via reflection,
            ' the exception message and the raw request URL from the current HttpContext.
            errorLogDetails = "Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name
            functions.AddToLogFile(errorLogDetails, ex, "", "")
        End Try
        ' This line is reached only after the catch block, because every path inside the try
        ' returns earlier.
        Return response
    End Function

    ''' <summary>
    ''' GetPreviousDailyVisitEntryList.
    ''' </summary>
    ''' <param name="previousDailyVisitEntryListRequest">previousDailyVisitEntryListRequest</param>
    ''' <returns>PreviousDailyVisitEntryListResponse</returns>
    Public Function GetPreviousDailyVisitEntryList(previousDailyVisitEntryListRequest As PreviousDailyVisitEntryListRequest) As PreviousDailyVisitEntryListResponse Implements IEmrAPI.GetPreviousDailyVisitEntryList
        Dim response As New PreviousDailyVisitEntryListResponse
        Dim errorLogDetails As String
        Dim appSettingsBll As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
        Dim functions As New GenFunction
        Dim transactionLog As Boolean = Nothing
        Dim dt As New DataTable()
        Try
            ''Get the header values from request'''''''
            Dim oHTTPRequest As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim strToken As String = oHTTPRequest.Headers("userToken")
            Dim userId As String = oHTTPRequest.Headers("userId")
            Dim usertype As String = oHTTPRequest.Headers("userType")
            If IsNothing(strToken) Then
                strToken = ""
            End If
            If IsNothing(userId) Then
                userId = ""
            End If
            If IsNothing(usertype) Then
                usertype = "D"
            End If

            response.apiVersion = AssemblyInfo.GetVersionNumber

            response.data = New PreviousDailyVisitEntryListWrap()
            ' The same token gate applies here: without a valid token no visit lookup runs.
            If ValidateUserToken(strToken, userId) = True Then
                Dim inpatientVisitBll As New InPatientVisitBLL
                Dim patientVisitDto As New InPatientVisitDto()
                ' slNo numbers the rows 1, 2, 3 in the order GetPatientVisitList returns them. It
                ' is computed here and is not read from any column.
                Dim slNo As Integer = 1

                ' An empty ipNo is rejected with InvalidInputParameters. It takes the
                ' throw-into-catch route, so the caller receives that message with data set to
                ' Nothing.
                If String.IsNullOrEmpty(previousDailyVisitEntryListRequest.ipNo) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                    Throw New Exception(response.errorinfo.message)
                End If

                ' The inpatient number has its quotes doubled before the lookup, in the same way
                ' as the hospital code and search term above.
                dt = inpatientVisitBll.GetPatientVisitList(previousDailyVisitEntryListRequest.ipNo.Replace("'", "''"))
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    patientVisitDto.VisitSlno = IIf(IsDBNull(dt.Rows(0)("VISITSLNO").ToString()), "", dt.Rows(0)("VISITSLNO").ToString())
                    patientVisitDto = inpatientVisitBll.getVisitDetails(patientVisitDto)
                End If

                If IsNothing(dt) Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return response
                Else
                    ' The list exists even with zero rows, so an inpatient with no visits gets an
                    ' empty list and success True.
                    response.data.dailyVisitEntryList = New List(Of DailyVisitEntryList)
                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            ' Each row becomes one entry. previousDiscountAmount is filled from
                            ' the same DISCOUNTAMT column as discountAmount, so both hold the
                            ' stored discount as read. VISITDATE goes through CDate and is
                            ' formatted as day-month-year with a 12-hour clock and AM/PM. A DBNull
                            ' date turns into "", which CDate cannot convert, so such a row sends
                            ' the whole request into the catch block. taxDetails makes one extra
                            ' lookup per row through FillDataTaxDetails.
                            response.data.dailyVisitEntryList.Add(New DailyVisitEntryList() With {
                               .visitCode = Convert.ToString(row("VISITCODE") & ""),
                               .visitName = Convert.ToString(row("VISITDESC") & ""),
                               .visitAlias = Convert.ToString(row("VISITALIAS") & ""),
                               .doctorCode = Convert.ToString(row("DOCCODE") & ""),
                               .doctorName = Convert.ToString(row("DOCNAME") & ""),
                               .patientId = Convert.ToString(row("PATIENTCODE") & ""),
                                .slNo = slNo,
                               .ipNo = Convert.ToString(row("INPATIENTNO") & ""),
                               .visitDate = functions.GetDateString(CDate(row("VISITDATE") & ""), "dd-MM-yyyy hh:mm:ss tt"),
                               .visitRate = Convert.ToString(row("VISITRATE") & ""),
                               .discountPercentage = Convert.ToString(row("DISCOUNTPRSNT") & ""),
                               .discountAmount = Convert.ToString(row("DISCOUNTAMT") & ""),
                               .previousDiscountAmount = Convert.ToString(row("DISCOUNTAMT") & ""),
                               .copayAmount = Convert.ToString(row("COPAYAMT") & ""),
                               .copayPercentage = Convert.ToString(row("COPAYPERSNT") & ""),
                               .netAmount = Convert.ToString(row("NETAMOUNT") & ""),
                               .taxAmount = Convert.ToString(row("TAXAMOUNT") & ""),
                                .visitSlNo = Convert.ToString(row("VISITSLNO") & ""),
                                .visitCancel = Convert.ToString(row("VISITCANCEL") & ""),
                                .consult = Convert.ToString(row("CONSULT") & ""),
                                .insuranceSlNo = Convert.ToString(row("INSURNSSLNO") & ""),
                                .scheme = Convert.ToString(row("RPCSCHEME") & ""),
                                .package = Convert.ToString(row("SVC_PACKAGE") & ""),
                                .packageCode = Convert.ToString(row("VSC_PKCODE") & ""),
                                .discountAuthority = Convert.ToString(row("AUTHORITY") & ""),
                                .discountAuthorityCode = Convert.ToString(row("AUTHORITY1") & ""),
                                .discountCategory = Convert.ToString(row("CATEGORY") & ""),
                                .discountCategoryCode = Convert.ToString(row("DC_CODE") & ""),
                                .userName = Convert.ToString(row("USERNAME") & ""),
                                .taxDetails = FillDataTaxDetails(row("VISITSLNO") & "")
                              })
                            ' The counter advances only after an entry is added, so numbering has
                            ' no gaps.
                            slNo = slNo + 1
                        Next
                    End If
                    response.success = True
                    response.errorinfo = Nothing
                    Dim log As New MobappTransactionLog
                    log.APINAME = "GetPreviousDailyVisitEntryList"
                    log.DO_CODE = ""
                    ' For this route both the doctor code and the hospital code are logged blank.
                    log.MH_CODE = ""
                    log.DESCRIPTION = "/v1/inpatient/previous_daily_visit_entry_list"
                    Dim headerJSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(oHTTPRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) oHTTPRequest.Headers(k)))
                    log.headerData = headerJSON
                    MobileapptransactioLog(log)
                    Return response
                End If
            Else
                response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return response
            End If
        Catch ex As Exception
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber
            response.success = False
            response.data = Nothing

            errorLogDetails = "Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name
            functions.AddToLogFile(errorLogDetails, ex, "", "")
        End Try
        Return response
    End Function
    ''' <summary>
    ''' Builds a TaxDetails for one visit by setting only the visit serial number on a fresh DTO and
    ''' passing it to getVisitDetails. The total, code, name, credit, cash and percentage tax values
    ''' are then copied out. GetPreviousDailyVisitEntryList calls it once per row, so N visits cost
    ''' N detail lookups. It has no error handling of its own, so a failure here surfaces in the
    ''' caller's catch block and fails the entire list.
    ''' </summary>
    Private Function FillDataTaxDetails(ByVal visitSlNo As String) As TaxDetails
        Dim visitTaxDetails As New TaxDetails
        Dim inpatientVisitBll As New InPatientVisitBLL()
        Dim patientVisitDto As New InPatientVisitDto()
        patientVisitDto.VisitSlno = visitSlNo
        ' The DTO is replaced by the object getVisitDetails returns, and the fields below are read
        ' from that returned object.
        patientVisitDto = inpatientVisitBll.getVisitDetails(patientVisitDto)

        visitTaxDetails.totalTax = patientVisitDto.TotTax
        visitTaxDetails.taxCode = patientVisitDto.TaxCode
        visitTaxDetails.taxName = patientVisitDto.TaxDesc
        visitTaxDetails.taxCredit = patientVisitDto.TotTaxCr
        visitTaxDetails.taxCash = patientVisitDto.TotTaxCh
        visitTaxDetails.taxPercentage = patientVisitDto.TaxPer

        Return visitTaxDetails
    End Function
    ''' <summary>
    ''' GetTaxHeadList.
    ''' </summary>
    ''' <param name="taxHeadListRequest">taxHeadListRequest</param>
    ''' <returns>TaxHeadListResponse</returns>
    Public Function GetTaxHeadList(taxHeadListRequest As TaxHeadListRequest) As TaxHeadListResponse Implements IEmrAPI.GetTaxHeadList
        Dim response As New TaxHeadListResponse
        Dim errorLogDetails As String
        Dim appSettingsBll As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
        Dim functions As New GenFunction
        Dim transactionLog As Boolean = Nothing
        Dim dt As New DataTable()
        Try
            ''Get the header values from request'''''''
            Dim oHTTPRequest As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim strToken As String = oHTTPRequest.Headers("userToken")
            Dim userId As String = oHTTPRequest.Headers("userId")
            Dim usertype As String = oHTTPRequest.Headers("userType")
            If IsNothing(strToken) Then
                strToken = ""
            End If
            If IsNothing(userId) Then
                userId = ""
            End If
            If IsNothing(usertype) Then
                usertype = "D"
            End If

            response.apiVersion = AssemblyInfo.GetVersionNumber

            response.data = New TaxHeadListWrap()
            ' When validation fails, GetTaxes is not called and the reply carries
            ' AuthenticationFailed.
            If ValidateUserToken(strToken, userId) = True Then
                Dim hospitalBll As New HospitalBLL()
                ' searchTerm may be Nothing. Only a non-null term has its quotes doubled; Nothing
                ' is passed to GetTaxes unchanged, whereas GetVisitTypeList turns a missing term
                ' into "".
                Dim taxSearchTerm As String = taxHeadListRequest.searchTerm
                If Not IsNothing(taxSearchTerm) Then
                    taxSearchTerm = taxSearchTerm.Replace("'", "''")
                End If
                ' GetTaxes receives the bare term rather than a prepared where clause, and its
                ' result drives the Nothing check below.
                dt = hospitalBll.GetTaxes(taxSearchTerm)

                ' As in the other list methods, a Nothing table returns an internal server error
                ' immediately, without logging and without setting success.
                If IsNothing(dt) Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return response
                Else
                    response.data.taxHeadList = New List(Of TaxHeadList)
                    If dt.Rows.Count > 0 Then
                        For Each row As DataRow In dt.Rows
                            ' Every tax head is returned as strings: cess, MRP, purchase and sale
                            ' percentages, the free-quantity tax value, alias, code and name.
                            ' DBNull columns become "" through the appended empty string.
                            response.data.taxHeadList.Add(New TaxHeadList() With {
                               .taxCessPercentage = Convert.ToString(row("TXN_CESSPER") & ""),
                               .freeQuantityTax = Convert.ToString(row("TXC_FREEQTYTAX") & ""),
                               .taxMrpPercentage = Convert.ToString(row("TXN_MRPPER") & ""),
                               .taxPurPercentage = Convert.ToString(row("TXN_PURPER") & ""),
                               .taxSalePercentage = Convert.ToString(row("TXN_SALPER") & ""),
                               .taxAlias = Convert.ToString(row("TXC_ALIAS") & ""),
                               .taxCode = Convert.ToString(row("TX_CODE") & ""),
                               .taxName = Convert.ToString(row("TXC_DESC") & "")
                              })
                        Next
                    End If
                    ' Success is set only once all tax rows are mapped, just before the
                    ' transaction log is written.
                    response.success = True
                    response.errorinfo = Nothing
                    Dim log As New MobappTransactionLog
                    log.APINAME = "GetTaxHeadList"
                    log.DO_CODE = ""
                    ' Both the doctor and hospital codes are logged blank for the tax head route.
                    log.MH_CODE = ""
                    log.DESCRIPTION = "/v1/inpatient/tax_head_list"
                    ' The header JSON leaves out userToken here as well, so the log entry carries
                    ' the other headers only.
                    Dim headerJSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(oHTTPRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) oHTTPRequest.Headers(k)))
                    log.headerData = headerJSON
                    MobileapptransactioLog(log)
                    Return response
                End If
            Else
                response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return response
            End If
        Catch ex As Exception
            ' An error message set earlier on the response is preserved, and the generic internal
            ' error fills the gap otherwise.
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber
            response.success = False
            ' Clearing data on failure matches the other two list methods, so a failed call never
            ' returns a partly filled tax head list.
            response.data = Nothing

            errorLogDetails = "Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name
            functions.AddToLogFile(errorLogDetails, ex, "", "")
        End Try
        ' Only the catch path reaches this return, since the try block returns on each of its
        ' branches.
        Return response
    End Function
End Class
End Namespace

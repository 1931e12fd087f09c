' Three service operations return inpatient medicine data: a filtered medicine list for a
' pharmacy, the earlier medicine requests for an inpatient number, and the lines of one such
' request. Each follows the same path. It reads userToken and userId from the HTTP headers and
' checks them with ValidateUserToken. It then validates the request fields, fetches a DataTable
' from IPMedicineRequestBLL, copies each row into a response object and writes a transaction log
' entry whose header dump masks userToken. Input errors set errorinfo and then throw, so the
' shared catch block keeps that message while setting success to False and data to Nothing. The
' medicine list also writes hospital and outlet codes into the ASP.NET session, and every catch
' block reads the request URL, so these calls rely on HttpContext.Current being available.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Drawing
Imports Razorpay.Api
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Pharmacy"
        ''' <summary>
        ''' Builds the medicine list for a pharmacy and inpatient from pharmacyCode, hospitalCode
        ''' and ipNo, which must all be non-empty. The outlet found for ipNo decides whether
        ''' zero-stock items are blocked, and looseStatus decides which rows of the BLL result are
        ''' returned.
        ''' </summary>
        Public Function GetNurseMedicineList(ByVal nurseMedicineListRequest As NurseMedicineListRequest) As NurseMedicineListResponse Implements IEmrAPI.GetNurseMedicineList
            ' Created before Try so that the catch block and the final Return fill and return the
            ' same object.
            Dim nurseMedicineListResponse As New NurseMedicineListResponse
            Dim mobAppSettingsBLL As New MobAppSettingsBLL()
            ' Only the catch block uses this, to write the exception to the log file.
            Dim genFun As New GenFunction()
            Dim flagDo As Boolean = False
            Dim dtMedicineList As New DataTable
            ' Starts empty and stays empty unless filtered rows are copied in, so no matching rows
            ' give an empty list rather than an error.
            Dim dtMedicineListWithoutDuplicates As New DataTable

            Try
                ' The HTTP request comes from the WCF incoming message properties. The same
                ' headers are serialised into the transaction log on success.
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim strAdminUserToken As String = httpRequest.Headers("userToken")
                Dim strAdminUserId As String = httpRequest.Headers("userId")
                Dim strAdminUserType As String = httpRequest.Headers("userType")
                ' Missing token and id headers become empty strings, so ValidateUserToken never
                ' receives Nothing for them.
                If IsNothing(strAdminUserToken) Then
                    strAdminUserToken = ""
                End If
                If IsNothing(strAdminUserId) Then
                    strAdminUserId = ""
                End If
                If IsNothing(strAdminUserType) Then
                    strAdminUserType = "D"
                End If

                'error and warning message
                nurseMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                'end
                nurseMedicineListResponse.data = New NurseMedicineListWrap()

                ' A failed check returns at once with AuthenticationFailed. On that path success
                ' is not set, data keeps the empty wrap, and no transaction log entry is written.
                If ValidateUserToken(strAdminUserToken, strAdminUserId) Then
                    If String.IsNullOrEmpty(nurseMedicineListRequest.pharmacyCode) Then
                        ' errorinfo is set before the throw so the catch block keeps this specific
                        ' message, because it substitutes the generic one only when errorinfo or
                        ' its message is Nothing.
                        nurseMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Pharmacy Code")
                        Throw New Exception(nurseMedicineListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(nurseMedicineListRequest.hospitalCode) Then
                        nurseMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(nurseMedicineListResponse.errorinfo.message)
                    End If

                    If Not String.IsNullOrEmpty(nurseMedicineListRequest.hospitalCode) Then
                        ' Single quotes are doubled before storing, so ab'c becomes ab''c. The
                        ' same doubling is applied to the request strings passed to the BLL below.
                        HttpContext.Current.Session("HoCode") = nurseMedicineListRequest.hospitalCode.Replace("'", "''")
                    End If


                    ' This check comes after HoCode has been written to session, so a request that
                    ' fails here still leaves the hospital code in session.
                    If String.IsNullOrEmpty(nurseMedicineListRequest.ipNo) Then
                        nurseMedicineListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(nurseMedicineListResponse.errorinfo.message)
                    End If

                    ' Counts the rows of the raw BLL result, starting from 1.
                    Dim slno As Integer = 0
                    Dim pageIndex = nurseMedicineListRequest.pageIndex
                    Dim listCount = nurseMedicineListRequest.listCount
                    Dim ipMedicineRequestBLL As New IPMedicineRequestBLL()
                    Dim ipNursingNotesBL As New IPNursingNotesBLL
                    Dim ipNursingNotesDto As New NurseStationDto
                    Dim nursestationBLL As New NurseStationBLL
                    Dim blockstock As String = ""
                    ' A looseStatus of Y selects loose rows in the filter below. With blocking on,
                    ' it also turns the block flag from Y into B.
                    Dim loose As String = nurseMedicineListRequest.looseStatus
                    ' The outlet code for the inpatient goes into session first. When no outlet
                    ' code comes back, ipNursingNotesDto stays the new instance created above, and
                    ' its BLOCKZEROSTOCKMEDICINE value is used as is.
                    HttpContext.Current.Session("OutletCode") = ipNursingNotesBL.GetOutLetCode(nurseMedicineListRequest.ipNo.Replace("'", "''"))
                    If HttpContext.Current.Session("OutletCode") <> Nothing Then
                        ipNursingNotesDto = nursestationBLL.GetNurseParam(HttpContext.Current.Session("OutletCode").ToString())
                    End If
                    ' With blocking on and looseStatus Y the flag is B; with blocking on and any
                    ' other looseStatus it is Y; with blocking off it stays an empty string. For
                    ' example, blocking on with looseStatus N gives Y.
                    If ipNursingNotesDto.BLOCKZEROSTOCKMEDICINE = True And loose = "Y" Then
                        blockstock = "B"
                    ElseIf ipNursingNotesDto.BLOCKZEROSTOCKMEDICINE = True Then
                        blockstock = "Y"
                    End If
                    ' genericCode and schemeCode must not be Nothing. Replace is called on each,
                    ' and a Nothing value ends the call in the catch block. A missing searchTerm
                    ' counts as empty.
                    dtMedicineList = ipMedicineRequestBLL.GetMedicineList(nurseMedicineListRequest.pharmacyCode.Replace("'", "''"),
                                                           (nurseMedicineListRequest.searchTerm & "").Replace("'", "''"),
                                                           nurseMedicineListRequest.genericCode.Replace("'", "''"),
                                                           True, blockstock, nurseMedicineListRequest.schemeCode.Replace("'", "''"))

                    ' Numbering and filtering run only when the BLL returned rows. Otherwise
                    ' dtMedicineListWithoutDuplicates keeps the empty table declared at the top.
                    If dtMedicineList.Rows.Count > 0 Then

                        ' The new column is filled in table order, so the first row gets 1 and the
                        ' second gets 2. CopyToDataTable below carries the column and its numbers
                        ' into the filtered copy.
                        dtMedicineList.Columns.Add("Slno")
                        For Each row_loopVariable As DataRow In dtMedicineList.Rows
                            Dim row As DataRow = row_loopVariable
                            slno = slno + 1
                            row("Slno") = slno
                        Next

                        ' The filter reads the fifth column by position, not by name. With
                        ' looseStatus Y it keeps rows whose value there is Y; otherwise it keeps
                        ' rows with N or B. For example, values Y, N, B with looseStatus N keep
                        ' the second and third rows. Count is checked first because
                        ' CopyToDataTable throws on an empty sequence.
                        If dtMedicineList.AsEnumerable().Where(Function(x) (IIf(loose = "Y", CBool(x(4) = "Y"), CBool(x(4) = "N" OrElse x(4) = "B")))).Count() > 0 Then
                            dtMedicineListWithoutDuplicates = dtMedicineList.AsEnumerable().Where(Function(x) (IIf(loose = "Y", CBool(x(4) = "Y"), CBool(x(4) = "N" OrElse x(4) = "B")))).CopyToDataTable()
                        End If

                    End If

                    ' Returning here skips the transaction log, leaves success unset and keeps the
                    ' empty data wrap.
                    If IsNothing(dtMedicineListWithoutDuplicates) Then
                        nurseMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return nurseMedicineListResponse
                    End If

                    ' The list is created even when no rows pass the filter, so callers get an
                    ' empty list rather than Nothing.
                    nurseMedicineListResponse.data.nurseMedicineList = New List(Of NurseMedicineList)()
                    If dtMedicineListWithoutDuplicates.Rows.Count > 0 Then
                        For Each row_loopVariable As DataRow In dtMedicineListWithoutDuplicates.Rows
                            Dim row As DataRow = row_loopVariable
                            ' Each value is joined with an empty string, which turns DBNull into
                            ' an empty string and sends every field as text. A column name missing
                            ' from the filtered table throws and ends in the catch block with the
                            ' generic error.
                            nurseMedicineListResponse.data.nurseMedicineList.Add(New NurseMedicineList With {
                                                                       .amount = row("AMOUNT") & "",
                                                                       .breakable = row("ITC_BREAKABLE") & "",
                                                                       .breakQuantity = row("ITN_BREAKQTY") & "",
                                                                       .mcCode = row("MC_CODE") & "",
                                                                       .genericCode = row("CM_CODE") & "",
                                                                       .genericName = row("CMC_DESC") & "",
                                                                       .loose = row("LOOSE") & "",
                                                                       .medicineCode = row("IT_CODE") & "",
                                                                       .medicineName = row("ITC_DESC") & "",
                                                                       .mrpType = row("ITC_MRPTYPE") & "",
                                                                       .pack = row("ITN_PACK") & "",
                                                                       .pharmacyCode = row("OU_CODE") & "",
                                                                       .strip = row("ITN_STRIP") & "",
                                                                       .stock = row("STOCK") & "",
                                                                       .unitAmount = row("ITN_MRP") & "",
                                                                       .doubleVerification = row("CMC_DOUBLEVERIFICATION") & ""
                                       })
                        Next
                    End If

                    'error and warning message
                    nurseMedicineListResponse.success = True
                    nurseMedicineListResponse.errorinfo = Nothing

                    ' The log entry is written only on the success path. MH_CODE takes the
                    ' hospital code from the request, while DO_CODE is left empty.
                    Dim transactionLog As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog()
                    transactionLog.APINAME = "GetNurseMedicineList"
                    transactionLog.DO_CODE = ""
                    transactionLog.MH_CODE = nurseMedicineListRequest.hospitalCode
                    transactionLog.DESCRIPTION = "/v1/inpatient/nurse_medicine_list"
                    ' All request headers are serialised to JSON, with userToken matched
                    ' case-insensitively and its value replaced by three asterisks. The keys come
                    ' from AllKeys, which lists each header name once, so ToDictionary meets no
                    ' duplicate key.
                    Dim headerJson As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.ToDictionary(Function(key) key, Function(key) If(String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequest.Headers(key))))
                    transactionLog.headerData = headerJson
                    ' If writing the log throws, the catch block turns the filled response into a
                    ' failure. It uses the generic error, because errorinfo is Nothing at this
                    ' point.
                    MobileapptransactioLog(transactionLog)
                    Return nurseMedicineListResponse
                Else
                    'error and warning message
                    nurseMedicineListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    'end
                    Return nurseMedicineListResponse
                End If
            Catch ex As Exception
                ' Validation errors arrive here with errorinfo already set and keep their message.
                ' Any other exception, such as a Nothing request object or a missing column, gets
                ' the generic internal server error.
                If IsNothing(nurseMedicineListResponse.errorinfo) OrElse IsNothing(nurseMedicineListResponse.errorinfo.message) Then
                    nurseMedicineListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                nurseMedicineListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                nurseMedicineListResponse.success = False
                ' data is dropped on every caught failure, unlike the authentication failure,
                ' which returns the empty wrap.
                nurseMedicineListResponse.data = Nothing
                ' The log line records the declaring type, method name, exception message and raw
                ' request URL. Reading RawUrl needs HttpContext.Current, as do the session writes
                ' above.
                genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, since every path inside Try ends in its own
            ' Return.
            Return nurseMedicineListResponse
        End Function

        ''' <summary>
        ''' Lists the earlier medicine requests for one inpatient number, one entry per row from
        ''' GetMedReqMasterDetailsByIpNo, with each row's own Slno passed through. ipNo is the only
        ''' field checked and the only input passed on.
        ''' </summary>
        Public Function GetPreviousNurseMedicineRequestList(ByVal previousNurseMedicineListRequest As PreviousNurseMedicineListRequest) As PreviousNurseMedicineListResponse Implements IEmrAPI.GetPreviousNurseMedicineRequestList
            Dim previousNurseMedicineRequestListResponse As New PreviousNurseMedicineListResponse()
            Dim mobAppSettingsBLL As New MobAppSettingsBLL()
            Dim genFun As New GenFunction()
            Dim flagDo As Boolean = False
            Dim dtPreviousNurseMedicineRequestList As New DataTable
            Try
                ' Header handling matches GetNurseMedicineList, with a missing token or id turned
                ' into an empty string before ValidateUserToken.
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim strAdminUserToken As String = httpRequest.Headers("userToken")
                Dim strAdminUserId As String = httpRequest.Headers("userId")
                Dim strAdminUserType As String = httpRequest.Headers("userType")
                If IsNothing(strAdminUserToken) Then
                    strAdminUserToken = ""
                End If
                If IsNothing(strAdminUserId) Then
                    strAdminUserId = ""
                End If
                If IsNothing(strAdminUserType) Then
                    strAdminUserType = "D"
                End If

                'error and warning message
                previousNurseMedicineRequestListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                'end
                previousNurseMedicineRequestListResponse.data = New PreviousNurseMedicineRequestListWrap()

                If ValidateUserToken(strAdminUserToken, strAdminUserId) Then
                    ' A Nothing or empty ipNo sets InvalidInputParameters and throws, so the
                    ' response goes out with that message, success False and data Nothing.
                    If String.IsNullOrEmpty(previousNurseMedicineListRequest.ipNo) Then
                        previousNurseMedicineRequestListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(previousNurseMedicineRequestListResponse.errorinfo.message)
                    End If
                    Dim ipMedicineRequestBLL As New IPMedicineRequestBLL()
                    ' Single quotes in ipNo are doubled before it reaches the BLL.
                    dtPreviousNurseMedicineRequestList = ipMedicineRequestBLL.GetMedReqMasterDetailsByIpNo(previousNurseMedicineListRequest.ipNo.Replace("'", "''"))

                    ' A Nothing table returns directly with errorinfo set. success is not set,
                    ' data keeps the empty wrap, and nothing is written to the log file or the
                    ' transaction log.
                    If IsNothing(dtPreviousNurseMedicineRequestList) Then
                        previousNurseMedicineRequestListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousNurseMedicineRequestListResponse
                    End If

                    ' An empty table gives an empty list rather than Nothing.
                    previousNurseMedicineRequestListResponse.data.previousNurseMedicineRequestList = New List(Of PreviousNurseMedicineRequestList)()
                    If dtPreviousNurseMedicineRequestList.Rows.Count > 0 Then
                        For Each row_loopVariable As DataRow In dtPreviousNurseMedicineRequestList.Rows
                            Dim row As DataRow = row_loopVariable
                            ' Values are copied as text, with DBNull becoming an empty string
                            ' through the & operator. cancelled is read from the DRC_CANCEL
                            ' column, and a missing column name throws into the catch block.
                            previousNurseMedicineRequestListResponse.data.previousNurseMedicineRequestList.Add(New PreviousNurseMedicineRequestList With {
                                                                       .slNo = row("Slno") & "",
                                                                       .requestNo = row("ReqNo") & "",
                                                                       .doctorCode = row("DoctorCode") & "",
                                                                       .doctorName = row("DoctorName") & "",
                                                                       .requestDate = row("RequestDate") & "",
                                                                       .paymentMode = row("PaymentMode") & "",
                                                                       .dischargeAdvice = row("DisAdvice") & "",
                                                                       .pharmacyCode = row("PharmacyCode") & "",
                                                                       .pharmacyName = row("PharmacyName") & "",
                                                                       .billed = row("billed") & "",
                                                                       .cancelled = row("DRC_CANCEL") & "",
                                                                       .priority = row("Priority") & ""
                                       })
                        Next
                    End If

                    'error and warning message
                    previousNurseMedicineRequestListResponse.success = True
                    previousNurseMedicineRequestListResponse.errorinfo = Nothing

                    'Save User Action in MobileapptransactionLog
                    Dim transactionLog As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog()
                    ' This entry is written only on success, with empty DO_CODE and MH_CODE
                    ' because the request carries no hospital code.
                    transactionLog.APINAME = "GetPreviousNurseMedicineRequestList"
                    transactionLog.DO_CODE = ""
                    transactionLog.MH_CODE = ""
                    transactionLog.DESCRIPTION = "/v1/inpatient/previous_nurse_medicine_request_list"
                    ' userToken is masked the same way as in GetNurseMedicineList before the
                    ' headers are stored.
                    Dim headerJson As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.ToDictionary(Function(key) key, Function(key) If(String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequest.Headers(key))))
                    transactionLog.headerData = headerJson
                    MobileapptransactioLog(transactionLog)
                    Return previousNurseMedicineRequestListResponse
                Else
                    'error and warning message
                    previousNurseMedicineRequestListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    'end
                    Return previousNurseMedicineRequestListResponse
                End If
            Catch ex As Exception
                ' A message set by the ipNo check is kept here; any other exception gets the
                ' generic internal server error.
                If IsNothing(previousNurseMedicineRequestListResponse.errorinfo) OrElse IsNothing(previousNurseMedicineRequestListResponse.errorinfo.message) Then
                    previousNurseMedicineRequestListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousNurseMedicineRequestListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousNurseMedicineRequestListResponse.success = False
                previousNurseMedicineRequestListResponse.data = Nothing
                genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, since every path inside Try returns.
            Return previousNurseMedicineRequestListResponse
        End Function

        ''' <summary>
        ''' Returns the lines of one earlier medicine request, keeping only lines whose Canceled
        ''' value is N. requestNo is the only field checked and the only input passed to the BLL.
        ''' </summary>
        Public Function GetPreviousNurseMedicineRequestDetailsList(ByVal previousNurseMedicineDetailsListRequest As PreviousNurseMedicineDetailsListRequest) As PreviousNurseMedicineDetailsListResponse Implements IEmrAPI.GetPreviousNurseMedicineRequestDetailsList
            Dim previousNurseMedicineDetailsListResponse As New PreviousNurseMedicineDetailsListResponse()
            Dim mobAppSettingsBLL As New MobAppSettingsBLL()
            Dim genFun As New GenFunction()
            Dim flagDo As Boolean = False
            Dim dtPreviousNurseMedicineRequestDetailsList As New DataTable
            Try
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim strAdminUserToken As String = httpRequest.Headers("userToken")
                Dim strAdminUserId As String = httpRequest.Headers("userId")
                Dim strAdminUserType As String = httpRequest.Headers("userType")
                If IsNothing(strAdminUserToken) Then
                    strAdminUserToken = ""
                End If
                If IsNothing(strAdminUserId) Then
                    strAdminUserId = ""
                End If
                If IsNothing(strAdminUserType) Then
                    strAdminUserType = "D"
                End If

                'error and warning message
                previousNurseMedicineDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                'end
                previousNurseMedicineDetailsListResponse.data = New PreviousNurseMedicineRequestDetailsListWrap()

                If ValidateUserToken(strAdminUserToken, strAdminUserId) Then
                    ' A plain empty check on requestNo, where Nothing also counts as empty.
                    If String.IsNullOrEmpty(previousNurseMedicineDetailsListRequest.requestNo) Then
                        previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Request No")
                        Throw New Exception(previousNurseMedicineDetailsListResponse.errorinfo.message)
                    End If
                    Dim ipMedicineRequestBLL As New IPMedicineRequestBLL()
                    ' Single quotes in requestNo are doubled. If GetAllDataFromDetails returns
                    ' Nothing, reading Rows below throws and the call ends in the catch block with
                    ' the generic error.
                    dtPreviousNurseMedicineRequestDetailsList = ipMedicineRequestBLL.GetAllDataFromDetails(previousNurseMedicineDetailsListRequest.requestNo.Replace("'", "''"))

                    If dtPreviousNurseMedicineRequestDetailsList.Rows.Count > 0 Then
                        ' Select keeps rows whose Canceled value is N. For example, lines marked
                        ' N, Y, N leave two rows, with their SLNO values unchanged.
                        Dim activeRows As DataRow() = dtPreviousNurseMedicineRequestDetailsList.Select("Canceled='N'")
                        ' CopyToDataTable throws when given no rows, so it runs only when at least
                        ' one line matched.
                        If activeRows.Length > 0 Then
                            dtPreviousNurseMedicineRequestDetailsList = activeRows.CopyToDataTable()
                        Else
                            ' Clone copies the columns but no rows, so when every line is
                            ' cancelled the mapping below sees an empty table and returns an empty
                            ' list.
                            dtPreviousNurseMedicineRequestDetailsList = dtPreviousNurseMedicineRequestDetailsList.Clone()
                        End If
                    End If

                    ' Returning here skips the transaction log, leaves success unset and keeps the
                    ' empty data wrap.
                    If IsNothing(dtPreviousNurseMedicineRequestDetailsList) Then
                        previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousNurseMedicineDetailsListResponse
                    End If

                    previousNurseMedicineDetailsListResponse.data.previousNurseMedicineRequestDetails = New List(Of PreviousNurseMedicineRequestDetails)()
                    If dtPreviousNurseMedicineRequestDetailsList.Rows.Count > 0 Then
                        For Each row_loopVariable As DataRow In dtPreviousNurseMedicineRequestDetailsList.Rows
                            Dim row As DataRow = row_loopVariable
                            ' Every column is copied as text, with DBNull becoming an empty
                            ' string. Because the table was filtered first, only lines with
                            ' Canceled N reach the response.
                            previousNurseMedicineDetailsListResponse.data.previousNurseMedicineRequestDetails.Add(New PreviousNurseMedicineRequestDetails With {
                                                               .amount = row("AMOUNT") & "",
                                                               .billNo = row("BILLNO") & "",
                                                               .breakable = row("BREAKABLE") & "",
                                                               .breakQuantity = row("BREAKQTY") & "",
                                                               .cancelled = row("CANCELED") & "",
                                                               .cancelledLoose = row("DRN_CANCELLOOSE") & "",
                                                               .cancelQuantity = row("DRN_CANCELQTY") & "",
                                                               .edited = row("EDITED") & "",
                                                               .genericCode = row("GENERICCODE") & "",
                                                               .genericName = row("GENERIC") & "",
                                                               .loose = row("LOOSE") & "",
                                                               .medicineCode = row("MEDICINECODE") & "",
                                                               .medicineName = row("MEDICINE") & "",
                                                               .mrpType = row("MRPTYPE") & "",
                                                               .pack = row("PACK") & "",
                                                               .pharmacyCode = row("PHARMACYCODE") & "",
                                                               .pharmacyName = row("PHARMACYNAME") & "",
                                                               .quantity = row("QTY") & "",
                                                               .removed = row("REMOVED") & "",
                                                               .saleLoose = row("SALELOOSE") & "",
                                                               .saleQuantity = row("SALEQTY") & "",
                                                               .saved = row("SAVED") & "",
                                                               .slNo = row("SLNO") & "",
                                                               .strip = row("STRIP") & "",
                                                               .unitAmount = row("UNITAMOUNT") & ""
                                       })
                        Next
                    End If

                    'error and warning message
                    previousNurseMedicineDetailsListResponse.success = True
                    previousNurseMedicineDetailsListResponse.errorinfo = Nothing

                    'Save User Action in MobileapptransactionLog
                    Dim transactionLog As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog()
                    ' Written only on success, with empty DO_CODE and MH_CODE because the request
                    ' carries only a request number.
                    transactionLog.APINAME = "GetPreviousNurseMedicineRequestDetailsList"
                    transactionLog.DO_CODE = ""
                    transactionLog.MH_CODE = ""
                    transactionLog.DESCRIPTION = "/v1/inpatient/previous_nurse_medicine_request_details_list"
                    ' userToken is masked before the headers are serialised, as in the other two
                    ' operations.
                    Dim headerJson As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.ToDictionary(Function(key) key, Function(key) If(String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequest.Headers(key))))
                    transactionLog.headerData = headerJson
                    MobileapptransactioLog(transactionLog)
                    Return previousNurseMedicineDetailsListResponse
                Else
                    'error and warning message
                    previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    'end
                    Return previousNurseMedicineDetailsListResponse
                End If
            Catch ex As Exception
                ' A message set by the requestNo check is kept; any other exception, including a
                ' Nothing table from the BLL, gets the generic internal server error.
                If IsNothing(previousNurseMedicineDetailsListResponse.errorinfo) OrElse IsNothing(previousNurseMedicineDetailsListResponse.errorinfo.message) Then
                    previousNurseMedicineDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousNurseMedicineDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousNurseMedicineDetailsListResponse.success = False
                previousNurseMedicineDetailsListResponse.data = Nothing
                genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, since every path inside Try returns.
            Return previousNurseMedicineDetailsListResponse
        End Function
#End Region


    End Class




End Namespace

' Serves two token-checked operations: a paged customer list for a hospital and a password check
' of a doctor code against a discharge summary number. Both read userToken and userId from the
' incoming WCF HTTP request headers and pass them to ValidateUserToken before any work is done. A
' successful customer list also writes a transaction log entry: its request headers, minus
' userToken, are serialized to JSON and handed to MobileapptransactioLog, which parses them back,
' fills client and app fields and inserts the record through PortalUserBLL. Exceptions are caught
' and turned into a response with success False and an errorinfo, and are written to the log file
' through GenFunction.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Web
Imports System.Web.Configuration
Imports Newtonsoft.Json
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Newtonsoft


Namespace EmrAPI

    Partial Public Class EmrAPI
        Implements IEmrAPI
        Public Function customerList(ByVal customerListRequest As customerListRequest) As customerListResponse Implements IEmrAPI.customerList
            Dim customerListResponse As New customerListResponse
            Dim indentList As List(Of subStoreData)
            Dim wardlist As New MobAppSettingsBLL
            Dim objGenFun As New GenFunction
            Dim success As Boolean = Nothing
            Dim indentdt As New DataTable
            Dim subStorelistDt As New DataTable
            Dim objBllReg As New RegistrationBLL
            Dim enctrslno As String = ""
            Dim objBllbilling As New BillingBLL
            Try
                '' token Auth ''
                Dim request As ServiceModel.Channels.HttpRequestMessageProperty = DirectCast(ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), ServiceModel.Channels.HttpRequestMessageProperty)

                ' Header lookups return Nothing when a header is absent, so userToken and userId
                ' are forced to empty strings before they reach ValidateUserToken.
                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim usertype As String = request.Headers("userType")
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If

                ' apiVersion and an empty data wrapper are set before validation, so even an
                ' authentication failure returns the version and a non-null data object.
                customerListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                customerListResponse.data = New customerListWrap

                If ValidateUserToken(userToken, userId) = True Then
                    ' errorinfo is set before throwing so the catch block keeps this specific
                    ' message instead of replacing it with the generic internal server error.
                    If String.IsNullOrEmpty(customerListRequest.hospitalCode) Then
                        customerListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital Code")
                        Throw New Exception("Invalid hospital")
                    End If


                    ' A Nothing table is reported as an internal server error and returned at
                    ' once, with success left unset and no transaction log entry.
                    indentdt = New PortalUserBLL().GetInsuranceList(customerListRequest.searchTerm, customerListRequest.hospitalCode, customerListRequest.listCount, customerListRequest.pageIndex)
                    If IsNothing(indentdt) Then
                        customerListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return customerListResponse
                    End If
                    If indentdt.Rows.Count > 0 Then
                        For Each row1 As DataRow In indentdt.Rows
                            Dim customerdata As New customerdata
                            With customerdata
                                ' DBNull values become empty strings; other values come back from
                                ' IIf as Object and are converted to the property's type on
                                ' assignment.
                                .cuCode = IIf(IsDBNull(row1("CU_CODE")), "", row1("CU_CODE"))

                                .cuDesc = IIf(IsDBNull(row1("CUC_NAME")), "", row1("CUC_NAME"))

                            End With
                            customerListResponse.data.customerList.Add(customerdata)
                        Next
                    End If
                    customerListResponse.PageIndex = customerListRequest.pageIndex
                    ' ListCount is the number of rows in the returned table, so a page holding 10
                    ' rows reports 10.
                    customerListResponse.ListCount = indentdt.Rows.Count
                    customerListResponse.success = True

                    customerListResponse.errorinfo = Nothing

                    ' DO_CODE is set to an empty string rather than left as Nothing because
                    ' MobileapptransactioLog calls Trim on it.
                    Dim _mobtrans As New MobappTransactionLog
                    _mobtrans.APINAME = "customerList"
                    _mobtrans.DO_CODE = ""
                    _mobtrans.MH_CODE = customerListRequest.hospitalCode
                    _mobtrans.DESCRIPTION = "/v1/inpatient/customerList"
                    ' Every header name except userToken, compared without regard to case, goes
                    ' into a name-to-value dictionary, so the token is never stored in the log.
                    Dim headerData As String = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))

                    _mobtrans.headerData = headerData
                    ' An exception raised while logging lands in the catch below, which turns this
                    ' already-built list into a failed response with data set to Nothing.
                    MobileapptransactioLog(_mobtrans)

                    Return customerListResponse
                Else
                    customerListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return customerListResponse
                End If
            Catch ex As Exception
                ' Keeps an error already set before the throw, such as the invalid hospital code,
                ' and otherwise uses the generic internal server error.
                If IsNothing(customerListResponse.errorinfo) Then
                    customerListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If
                customerListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                '''''Internal server error 
                customerListResponse.success = False
                ' Data is cleared so that a list left half-filled by a failure is not returned.
                customerListResponse.data = Nothing
                objGenFun.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, because every other path returns earlier.
            Return customerListResponse
        End Function
        Public Function ValidateSign(ByVal validateSignRequest As validateSignRequest) As validateSignResponse Implements IEmrAPI.ValidateSign
            Dim signResponse As New validateSignResponse
            Dim success As Boolean = Nothing
            Dim objGenFun As New GenFunction
            Dim dtADR As New DataTable
            Dim objBllDischarge As New DischargeSummaryBLL
            Try
                Dim request As ServiceModel.Channels.HttpRequestMessageProperty = DirectCast(ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), ServiceModel.Channels.HttpRequestMessageProperty)

                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim usertype As String = request.Headers("userType")
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(usertype) Then
                    ' A missing userType defaults to "D".
                    usertype = "D"
                End If

                signResponse.apiVersion = AssemblyInfo.GetVersionNumber
                If (ValidateUserToken(userToken, userId) = True) Then


                    ' In Visual Basic, Nothing = "" is True, so a missing doCode is rejected as
                    ' well as an empty one; the same applies to dsSlno below.
                    If (validateSignRequest.doCode = "") Then
                        signResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(signResponse.errorinfo.message)
                    End If

                    If (validateSignRequest.dsSlno = "") Then
                        signResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid DSSLNO")
                        Throw New Exception(signResponse.errorinfo.message)

                    End If
                    ' The doctor code, password and discharge summary number are checked together.
                    ' A wrong password is not treated as an error: success is False, errorinfo is
                    ' Nothing and message is "Invalid Password", so callers must read success and
                    ' message.
                    If (objBllDischarge.ValidateUpdateDocPassword(validateSignRequest.doCode, validateSignRequest.password, validateSignRequest.dsSlno)) Then
                        signResponse.message = "Success"
                        signResponse.success = True
                        signResponse.errorinfo = Nothing
                    Else
                        signResponse.message = "Invalid Password"
                        signResponse.success = False
                        signResponse.errorinfo = Nothing

                    End If
                    Return signResponse

                Else

                    signResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return signResponse
                End If
            Catch ex As Exception
                ' Keeps the validation message thrown above. If there is no errorinfo, or it has
                ' no message, the generic internal server error is used instead.
                If IsNothing(signResponse.errorinfo) OrElse IsNothing(signResponse.errorinfo.message) Then
                    signResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                signResponse.apiVersion = AssemblyInfo.GetVersionNumber
                signResponse.success = False
                objGenFun.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End Try
            Return signResponse
        End Function
        ''' <summary>
        ''' Completes a transaction log record from its JSON header snapshot, then inserts it.
        ''' Callers must set headerData, DO_CODE, MH_CODE, PUNSLONO and SUBMODULE to non-Nothing
        ''' values first.
        ''' </summary>
        Public Function MobileapptransactioLog(ByVal _mobtrans As MobappTransactionLog) As String
            Dim obgenfun As New GenFunction
            ' headerData must hold a JSON object with string values. A Nothing or empty string
            ' deserializes to Nothing, and the dictionary copy on the next line would then throw.
            Dim headerDic As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(_mobtrans.headerData)
            ' The dictionary is rebuilt with a case-insensitive comparer so the header lookups
            ' below match whatever casing the client sent. A missing key gives an empty
            ' string.
            Dim headers As Dictionary(Of String, String) = New Dictionary(Of String, String)(headerDic, StringComparer.OrdinalIgnoreCase)
            ' MODULENAME and AppID are fixed values for this API, whatever the caller set.
            _mobtrans.MODULENAME = "EA"
            _mobtrans.AppID = "EMRApp"
            _mobtrans.US_CODE = If(headers.ContainsKey("userId"), headers("userId"), "")
            ' CLIENTOS is taken from the clientType header and AppVersion from appVersionName, so
            ' the log column names differ from the header names.
            _mobtrans.CLIENTOS = If(headers.ContainsKey("clientType"), headers("clientType"), "")
            _mobtrans.DeviceName = If(headers.ContainsKey("deviceName"), headers("deviceName"), "")
            _mobtrans.AppVersion = If(headers.ContainsKey("appVersionName"), headers("appVersionName"), "")


            ' Both IIf branches are evaluated before one is chosen, so Trim runs even when the
            ' value is blank, and a Nothing field throws here. The result is always the trimmed
            ' value: " H01 " becomes "H01" and "   " becomes "".
            _mobtrans.DO_CODE = IIf(_mobtrans.DO_CODE.Trim() = "", "", _mobtrans.DO_CODE.Trim())
            _mobtrans.MH_CODE = IIf(_mobtrans.MH_CODE.Trim() = "", "", _mobtrans.MH_CODE.Trim())

            _mobtrans.PUNSLONO = IIf(_mobtrans.PUNSLONO.Trim() = "", "", _mobtrans.PUNSLONO.Trim())
            _mobtrans.SUBMODULE = IIf(_mobtrans.SUBMODULE.Trim() = "", "", _mobtrans.SUBMODULE.Trim())
            ' The completed record is passed to PortalUserBLL.InsertTransactionLog, which returns
            ' a MobappTransactionLog.
            Dim objresult As MobappTransactionLog = New PortalUserBLL().InsertTransactionLog(_mobtrans)
        End Function


    End Class

End Namespace

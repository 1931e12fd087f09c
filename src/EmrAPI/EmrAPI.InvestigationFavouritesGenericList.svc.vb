Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Newtonsoft.Json
Imports System.Data
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Web.Configuration
Imports System.Web.HttpContext
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Drawing.Imaging
Imports System.Web
Imports Microsoft.VisualBasic
Imports Cylaza.Sysatro.CAS.SqlDataLayer.BaseSqlManager
Imports Cylaza.Sysatro.CAS.Domain.UtilBLL
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core.HospitalSettingsId
Imports Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
Imports System.ServiceModel.Channels

Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI


    ''' <summary>
    ''' Handles one request to add or remove a procedure from a doctor's investigation favourites.
    ''' It reads the credentials from the HTTP headers, checks the request fields, calls
    ''' InvestigationBLL.AddRemoveFavourites and writes a transaction log entry. It returns the
    ''' request itself as data, whether the update succeeds or fails.
    ''' </summary>
    Public Function AddRemoveInvestigationFavourites(investigationFavouritesAddRequestList As InvestigationFavouritesAddRequestList) As InvestigationFavouritesAddListResponse Implements IEmrAPI.AddRemoveInvestigationFavourites

 
        Dim response As New InvestigationFavouritesAddListResponse
        Dim MobileAppBll As New MobAppSettingsBLL
        Dim objFn As New GenFunction
        Dim ValidToken As Boolean = Nothing
        Dim dt As New DataTable
        Try
            ' Credentials come from the HTTP request headers, not from the request body; the other
            ' headers are read here and used only in the transaction log.
            Dim headers = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim userToken As String = headers.Headers("userToken")
            Dim userId As String = headers.Headers("userId")
            Dim userType As String = headers.Headers("userType")
            Dim clientType As String = headers.Headers("clientType")
            Dim deviceName As String = headers.Headers("deviceName")
            Dim appVersionName As String = headers.Headers("appVersionName")


            ' A missing token or user id becomes an empty string, and a missing user type becomes
            ' "D".
            If IsNothing(userToken) = True Then
                userToken = ""

            End If
            If IsNothing(userId) = True Then
                userId = ""
            End If
            If IsNothing(userType) = True Then
                userType = "D"
            End If
            ' The version is set before the token check, so an authentication failure still
            ' carries it.
            response.apiVersion = AssemblyInfo.GetVersionNumber()

            ' The fixed client type "I" is sent to AddRemoveFavourites on every call.
            Dim appClientType As String = "I"
            Dim acodestring As String = ""
            Dim actype As String = ""
            ValidToken = ValidateUserToken(userToken, userId)
            If ValidToken = True Then
                Dim settingsbll As New SettingsBLL
                Dim hsDto As New HospitalSettingsDto
                Dim PracticeBll As New InvestigationBLL

                ' Each validation failure stores its error before throwing, so the catch block
                ' sees a message already set and keeps the invalid-input code instead of replacing
                ' it with an internal server error.
                If string.IsNullOrEmpty(investigationFavouritesAddRequestList.hospitalCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital")
                    Throw New Exception(response.errorinfo.message)
                End If

                If Not IsNothing(investigationFavouritesAddRequestList.hospitalCode) Then
                    ' Single quotes are doubled, the form used inside SQL string literals, before
                    ' the hospital code goes into session under "HoCode".
                    HttpContext.Current.Session("HoCode") = investigationFavouritesAddRequestList.hospitalCode.Replace("'", "''")
                End If

                If string.IsNullOrEmpty(investigationFavouritesAddRequestList.doCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                    Throw New Exception(response.errorinfo.message)
                End If
                If string.IsNullOrEmpty(investigationFavouritesAddRequestList.pdCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Procedure Code")
                    Throw New Exception(response.errorinfo.message)
                End If
                If string.IsNullOrEmpty(investigationFavouritesAddRequestList.template) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Template .")
                    Throw New Exception(response.errorinfo.message)
                End If
                If string.IsNullOrEmpty(investigationFavouritesAddRequestList.favourite) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Favourites .")
                    Throw New Exception(response.errorinfo.message)
                Else


                    ' The text field is converted to a Boolean here: a value read as True sends
                    ' "0" and any other Boolean value sends "1". Text that VB cannot read as a
                    ' Boolean throws, and because no error is set yet it ends as an internal
                    ' server error.
                    If investigationFavouritesAddRequestList.favourite = True Then
                        acodestring = "0"


                    Else
                        acodestring = "1"

                    End If
                    ' When template is true, the escaped procedure code is also sent as the type
                    ' argument; otherwise an empty type is sent.
                    If investigationFavouritesAddRequestList.template = True Then
                        actype = investigationFavouritesAddRequestList.pdCode.Replace("'", "''")
                    Else
                        actype = ""
                    End If
                    ' The procedure and doctor codes are escaped the same way as the hospital code
                    ' before being passed on.
                    Dim istatus As Boolean = PracticeBll.AddRemoveFavourites(investigationFavouritesAddRequestList.pdCode.Replace("'", "''"), investigationFavouritesAddRequestList.doCode.Replace("'", "''"), acodestring, appClientType, actype)
                    If istatus = True Then
                        response.data = investigationFavouritesAddRequestList
                        response.success = True
                        response.errorinfo = Nothing
                    Else
                        ' On failure the request is still echoed back as data, but success is
                        ' False and the error is internal server error.
                        response.data = investigationFavouritesAddRequestList
                        response.success = False
                        response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    End If
                    'ActivityLog
                    Dim objTransactionLog As New MobappTransactionLog
                    objTransactionLog.APINAME = "AddRemoveInvestigationFavourites"
                    objTransactionLog.DO_CODE = investigationFavouritesAddRequestList.doCode
                    objTransactionLog.MH_CODE = investigationFavouritesAddRequestList.hospitalCode
                    objTransactionLog.DESCRIPTION = "/v1/inpatient/investigation_favourites_add_remove"
                    ' The header log maps each header name to its value as JSON, with the
                    ' userToken value (any letter case) replaced by "***".
                    Dim header = JsonConvert.SerializeObject(headers.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", headers.Headers(k))))
                    objTransactionLog.headerData = header
                    ' The log is written for both outcomes of the update, but not for validation
                    ' failures, authentication failures or exceptions.
                    MobileapptransactioLog(objTransactionLog)
                    Return response
                End If
            Else
                ' An authentication failure returns at once, with no transaction log and no file
                ' log.
                response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return response
            End If

        Catch ex As Exception
            ' Only a missing error or message is replaced by the internal server error, so
            ' validation messages survive.
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber()

            response.success = False
            ' Data is cleared, so no request echo is returned together with an error.
            response.data = Nothing
            ' The file log records the class name, method name, exception message and raw request
            ' URL.
            objFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        ' Reached only after the catch block, since every path inside the Try returns earlier.
        Return response
    End Function


    ''' <summary>
    ''' Returns one page of generic medicine names for a doctor and patient. The source depends on
    ''' the externalGenerics and templateGenerics flags, and the result fills one of three lists in
    ''' the response.
    ''' </summary>
    Public Function GetGenericList(genericListRequest As GenericListRequest) As GenericListResponse Implements IEmrAPI.GetGenericList
        Dim response As New GenericListResponse
        Dim MobileAppBll As New MobAppSettingsBLL
        Dim objFn As New GenFunction
        Dim ValidToken As Boolean = Nothing
        Dim dt As New DataTable
        Dim dt_filtered As New DataTable
        Try
            Dim headers = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty)
            Dim userToken As String = headers.Headers("userToken")
            Dim userId As String = headers.Headers("userId")

            Dim userType As String = headers.Headers("userType")
            Dim deviceName As String = headers.Headers("deviceName")
            Dim appVersionName As String = headers.Headers("appVersionName")
            Dim clientType As String = headers.Headers("clientType")
            If IsNothing(userToken) = True Then
                userToken = ""
            End If
            If IsNothing(userId) = True Then
                userId = ""
            End If
            If IsNothing(userType) = True Then
                userType = "D"
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber()

            ' The data wrapper is created before the token check, but the catch block sets it back
            ' to Nothing on any exception.
            response.data = New GenericListWrap

            ValidToken = ValidateUserToken(userToken, userId)
            If ValidToken = True Then

                If string.IsNullOrEmpty(genericListRequest.patientId) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                    Throw New Exception(response.errorinfo.message)
                End If

                If string.IsNullOrEmpty(genericListRequest.doCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                    Throw New Exception(response.errorinfo.message)
                End If

                If string.IsNullOrEmpty(genericListRequest.hospitalCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                    Throw New Exception(response.errorinfo.message)
                End If

                If Not IsNothing(genericListRequest.hospitalCode) Then
                    ' Unlike the favourites call, this stores the hospital code unescaped, under
                    ' the key "hoCode".
                    HttpContext.Current.Session("hoCode") = genericListRequest.hospitalCode
                End If


                Dim nCount As Integer = 0
                Dim MedicineBll As New MedicineBLL
                Dim settingsbll As New SettingsBLL
                Dim docsettingsDto As New DoctorSettingsDto
                Dim bLoadDeptWisePrcdAndMedc As Boolean = False
                Dim gnringwisetemp As Boolean = False
                Dim HosptlsettingsDto As New HospitalSettingsDto
                Dim bpharmacywisemed As Boolean = False
                Dim acennoarr As Integer = genericListRequest.pageIndex
                Dim rowsperpagearr As Integer = genericListRequest.listCount
                Dim aEcode As String = ""
                Dim aicode As String = ""
                ' The doctor's department-wise setting and the hospital's pharmacy-wise setting
                ' are read only for the default branch's GetGenericItems call.
                docsettingsDto = settingsbll.GetDoctorSettings(genericListRequest.doCode)
                bLoadDeptWisePrcdAndMedc = docsettingsDto.LoadDeptWisePrcdAndMedc
                HosptlsettingsDto = settingsbll.GetHospitalSettings()
                bpharmacywisemed = HosptlsettingsDto.Pharmacywisemedicine
                ' External-only loads from GetExternalMedicineItems with "GENERIC", "O" and empty
                ' codes. Template-only loads from GetGenericWithSortOrder. Both true is rejected.
                ' Neither loads from GetGenericItems, which also receives the pharmacy code.
                If genericListRequest.externalGenerics = True And genericListRequest.templateGenerics = False Then
                    dt = MedicineBll.GetExternalMedicineItems("GENERIC", genericListRequest.doCode, genericListRequest.favourites, "O", genericListRequest.searchTerm, False, genericListRequest.allergyDisplay, genericListRequest.patientId, aEcode, aicode)
                ElseIf genericListRequest.templateGenerics = True And genericListRequest.externalGenerics = False Then
                    dt = MedicineBll.GetGenericWithSortOrder(genericListRequest.doCode, genericListRequest.favourites, genericListRequest.searchTerm, genericListRequest.allergyDisplay, genericListRequest.patientId)
                ElseIf genericListRequest.templateGenerics = True And genericListRequest.externalGenerics = True Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Either External Generic or Template Generic Must be True.")
                    Throw New Exception(response.errorinfo.message)
                Else
                    dt = MedicineBll.GetGenericItems(genericListRequest.doCode, genericListRequest.favourites, genericListRequest.searchTerm, genericListRequest.allergyDisplay, genericListRequest.patientId, bpharmacywisemed, genericListRequest.pharmacyCode, bLoadDeptWisePrcdAndMedc, "N")
                End If
                If dt.Rows.Count > 0 Then
                    ' The new column has no type set, so it holds text; rows are numbered 1 to n
                    ' in the order the data layer returned them.
                    dt.Columns.Add("Slno")
                    For Each rw As DataRow In dt.Rows
                        nCount = nCount + 1
                        rw("Slno") = nCount
                    Next

                    ' Selects the rows of the requested page, converting the text serial number to
                    ' a number for each comparison. For pageIndex 2 and listCount 10 this covers
                    ' serial numbers 11 to 20.
                    Dim results = From row In dt Where row.Field(Of String)("Slno") > (genericListRequest.pageIndex - 1) * genericListRequest.listCount AndAlso row.Field(Of String)("Slno") <= (genericListRequest.pageIndex) * genericListRequest.listCount


                    ' If the page has no rows, dt_filtered stays an empty table with no columns
                    ' and the response succeeds with an empty list. This covers a page past the
                    ' end, a pageIndex of 0 or less, or a listCount of 0.
                    If results.Count() > 0 Then
                        ' Copies every row from serial number 1 up to the end of the requested
                        ' page, so in the example above rows 1 to 20 are returned.
                        dt_filtered = (From myRow As DataRow In dt Where myRow.Field(Of String)("Slno") <= (genericListRequest.pageIndex) * genericListRequest.listCount).CopyToDataTable


                    End If
                End If
                If IsNothing(dt_filtered) = True Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return response
                End If
                ' The same flag test as the loading step decides which one of the three lists is
                ' filled; the other two stay unset.
                If genericListRequest.externalGenerics = True And genericListRequest.templateGenerics = False Then
                    response.data.genericListExternal = New List(Of ExternalGenerics)
                    For Each rw As DataRow In dt_filtered.Rows
                        ' External generics take their code from EMC_GEN_CODE. Appending "" turns
                        ' DBNull into an empty string.
                        response.data.genericListExternal.Add(New ExternalGenerics With {.description = rw("GENERICNAME") & "", .code = rw("EMC_GEN_CODE") & ""})
                    Next
                ElseIf genericListRequest.templateGenerics = True And genericListRequest.externalGenerics = False Then
                    response.data.genericListTemplate = New List(Of TemplateGenerics)
                    For Each rw As DataRow In dt_filtered.Rows
                        ' Only template generics carry a sort order. A column missing from the
                        ' loaded table throws and ends as an internal server error.
                        response.data.genericListTemplate.Add(New TemplateGenerics With {.description = rw("GENERICNAME") & "", .code = rw("GENERICCODE") & "", .genericAlias = rw("GENERICALIAS") & "", .favourites = rw("FAVOURITES") & "", .sortOrder = rw("SORTORDER") & ""})

                    Next
                Else
                    response.data.genericList = New List(Of Generics)
                    For Each rw As DataRow In dt_filtered.Rows
                        response.data.genericList.Add(New Generics With {.description = rw("GENERICNAME") & "", .code = rw("GENERICCODE") & "", .genericAlias = rw("GENERICALIAS") & "", .favourites = rw("FAVOURITES") & ""})
                    Next
                End If


                ' Success is logged with the same masked-header JSON as the favourites call.
                response.success = True
                response.errorinfo = Nothing
                'ActivityLog
                Dim objTransactionLog As New MobappTransactionLog
                objTransactionLog.APINAME = "GetGenericList"
                objTransactionLog.DO_CODE = genericListRequest.doCode
                objTransactionLog.MH_CODE = genericListRequest.hospitalCode
                objTransactionLog.DESCRIPTION = "/v1/inpatient/generic_list"
                Dim header = JsonConvert.SerializeObject(headers.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", headers.Headers(k))))
                objTransactionLog.headerData = header
                MobileapptransactioLog(objTransactionLog)
                Return response

            Else
                ' Returns without a transaction log; success is never set on this path.
                response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return response
            End If
        Catch ex As Exception
            ' A validation message set before the throw is kept; any other failure becomes an
            ' internal server error.
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber()

            response.success = False
            ' Data is cleared, so a partly filled list is never returned with an error.
            response.data = Nothing
            objFn.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        ' Reached only after the catch block, since the Try's paths all return earlier.
        Return response
    End Function
End Class
End Namespace

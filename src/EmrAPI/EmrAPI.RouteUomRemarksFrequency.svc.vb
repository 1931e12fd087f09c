' Serves four lookup lists (routes, units of measure, remarks and frequencies) as operations of
' the partial EmrAPI service class. Each operation follows the same path. It reads identity
' headers from the incoming WCF HTTP request and checks the token with ValidateUserToken. It then
' loads the full search result into a DataTable, numbers its rows, keeps one page by those
' numbers, maps the page into response objects and writes a transaction log entry. The methods
' share no fields; only GetFrequencyList also writes to session state. Any exception inside a
' method's Try block lands in its catch, which keeps an error already chosen, marks the response
' failed, clears its data and writes the log file.
Imports System.ServiceModel.Web
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.IO
Imports System.ServiceModel.Activation
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.BlobStorage
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Utility
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Web.Hosting
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.ClientSideContracts
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.BullMQ
Imports Cylaza.Sysatro.Admin.SA.Core
Imports System.Web.Script.Serialization
Imports Cylaza.Sysatro.Admin.SA.Domain
Imports System.Security.Policy

Namespace EmrAPI
    Partial Public Class EmrAPI : Implements IEmrAPI
        ''' <summary>
        ''' Returns one page of route entries matching searchTerm, with pageIndex counted from 1. A
        ''' page past the end gives an empty routeList with success True. A failed token check
        ''' returns errorinfo and leaves data as the empty wrapper made before the check.
        ''' </summary>
        Public Function GetRouteList(routeListRequest As RouteListRequest) As RouteListResponse Implements IEmrAPI.GetRouteList
            Dim routeListResponse As RouteListResponse = New RouteListResponse
            Dim emrBLL As MobAppSettingsBLL = New MobAppSettingsBLL()
            Dim genFunc As GenFunction = New GenFunction()
            Dim flag As Boolean = Nothing
            Dim dtsearchTerm As New DataTable
            Dim dtRoute As New DataTable
            Dim requestType As String
            Dim clientType As String
            Dim userId As String
            Dim userToken As String
            Dim userType As String
            Try
                ' Headers are read from the WCF HTTP request property of the current call.
                ' userToken and userId feed ValidateUserToken, and every header is read again from
                ' this same object for the transaction log below.
                Dim ohttpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                userToken = ohttpRequest.Headers("userToken")
                userId = ohttpRequest.Headers("userId")
                userType = ohttpRequest.Headers("userType")
                clientType = ohttpRequest.Headers("clientType")
                Dim deviceName = ohttpRequest.Headers("deviceName")
                Dim appVersionName = ohttpRequest.Headers("appVersionName")
                requestType = "I"
                ' Missing headers become empty strings, so ValidateUserToken always receives
                ' non-null arguments; a missing userType falls back to D.
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' apiVersion and an empty data wrapper are set before authentication, so the
                ' authentication-failure response carries both.
                routeListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                routeListResponse.data = new RouteListWrap
                Dim authFlag = ValidateUserToken(userToken, userId)
                If authFlag = True Then
                    Dim patientBll As MedicineBLL = New MedicineBLL()
                    Dim sno As Integer = 0
                    ' Worked example: pageIndex 3 and listCount 20 give records 40 and endrecords
                    ' 60, so rows numbered 41 to 60 are returned.
                    Dim pageIndex = routeListRequest.pageIndex
                    Dim listCount = routeListRequest.listCount
                    Dim records = (pageIndex - 1) * listCount
                    Dim endrecords = ((pageIndex - 1) * listCount) + listCount
                    ' The whole result for searchTerm comes back in one table; GetRoute takes no
                    ' paging arguments, so the page is cut out in memory below.
                    dtsearchTerm = patientBll.GetRoute(routeListRequest.searchTerm)

                    If dtsearchTerm.Rows.Count > 0 Then
                        ' Slno is added without a type, so the numbers are stored as strings.
                        ' Comparing them with the Integer bounds converts them back, so the test
                        ' is numeric and 10 counts as greater than 9.
                        dtsearchTerm.Columns.Add("Slno")
                        ' Numbering follows the row order the query returned, starting at 1.
                        For Each dr As DataRow In dtsearchTerm.Rows

                            sno = sno + 1
                            dr("Slno") = sno


                        Next
                        ' CopyToDataTable throws when its source has no rows, so the page is first
                        ' checked for at least one row. If the page is empty, dtRoute stays the
                        ' empty table created at the top.
                        If dtsearchTerm.AsEnumerable().Where(Function(p)
                                                                 Return (p.Field(Of String)("Slno") > records _
                                                                         And p.Field(Of String)("Slno") <= endrecords)
                                                             End Function).Count() > 0 Then


                            dtRoute = (From a In dtsearchTerm
                                       Where a.Field(Of String)("Slno") > records _
                                                     And a.Field(Of String)("Slno") <= endrecords).CopyToDataTable()

                        End If
                    End If

                    If IsNothing(dtRoute) Then
                        routeListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return routeListResponse
                    End If
                    ' For an empty page dtRoute has no rows and no columns, so the loop adds
                    ' nothing and the client gets an empty list rather than an error.
                    routeListResponse.data.routeList = New List(Of Route)
                    For Each dr As DataRow In dtRoute.Rows
                        ' Concatenating with an empty string turns DBNull column values into empty
                        ' strings. A column missing from the result makes dr.Item throw, which
                        ' ends in the catch below.
                        routeListResponse.data.routeList.Add(New Route() With {
                            .description = dr.Item("MR_DESC") & "",
                            .code = dr.Item("MR_CODE") & "",
                            .routeAlias = dr.Item("MR_ALIAS") & ""
                            })

                    Next
                    ' Only this success path writes a transaction log entry; authentication
                    ' failures and exceptions do not reach it.
                    routeListResponse.success = True
                    routeListResponse.errorinfo = Nothing
                    Dim MobileapptransactioLogobj As MobappTransactionLog = New MobappTransactionLog
                    MobileapptransactioLogobj.APINAME = "GetRouteList"
                    MobileapptransactioLogobj.DO_CODE = ""
                    MobileapptransactioLogobj.MH_CODE = ""
                    ' No doctor or hospital code takes part in this query, so both log codes stay
                    ' blank.
                    MobileapptransactioLogobj.DESCRIPTION = "/v1/inpatient/route_list"
                    ' Every request header is logged under its own name, with the userToken value
                    ' masked. Repeated headers come back as one comma-joined value, so the keys
                    ' stay unique for ToDictionary.
                    Dim apiHeader As String = JsonConvert.SerializeObject(
                            ohttpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", ohttpRequest.Headers(k))))
                    MobileapptransactioLogobj.headerData = apiHeader
                    ' Logging runs before the return, so an exception while logging sends control
                    ' to the catch and the list already built is dropped.
                    MobileapptransactioLog(MobileapptransactioLogobj)
                    Return routeListResponse
                Else
                    ' success is not set on this path, and data keeps the empty wrapper assigned
                    ' before the token check.
                    routeListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return routeListResponse
                End If
            Catch ex As Exception

                ' An error chosen before the throw is kept, such as the input checks in
                ' GetFrequencyList. Without one, a generic internal server error is reported.
                If IsNothing(routeListResponse.errorinfo) OrElse IsNothing(routeListResponse.errorinfo.message) Then
                    routeListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                routeListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                routeListResponse.success = False
                ' data is cleared so that a partly filled list never reaches the client together
                ' with an error.
                routeListResponse.data = Nothing
                ' The log line holds the class name, this method's name, the exception message and
                ' the raw request URL, and also passes the exception object itself.
                genFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return routeListResponse

        End Function

        ''' <summary>
        ''' Same header, token, paging and logging flow as GetRouteList, but it queries
        ''' MedicineBLL.GetUOM and maps each row to a Uom, which also carries an autoCalculate
        ''' value.
        ''' </summary>
        Public Function GetUOMList(uomListRequest As UomListRequest) As UomListResponse Implements IEmrAPI.GetUOMList
            Dim uomListResponse As UomListResponse = New UomListResponse
            Dim emrBLL As MobAppSettingsBLL = New MobAppSettingsBLL()
            Dim genFunc As GenFunction = New GenFunction()
            Dim flag As Boolean = Nothing
            Dim dtsearchTerm As New DataTable
            Dim dtUom As New DataTable
            Dim requestType As String
            Dim clientType As String
            Dim userId As String
            Dim userToken As String
            Dim userType As String
            Try
                Dim ohttpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                userToken = ohttpRequest.Headers("userToken")
                userId = ohttpRequest.Headers("userId")
                userType = ohttpRequest.Headers("userType")
                clientType = ohttpRequest.Headers("clientType")
                Dim deviceName = ohttpRequest.Headers("deviceName")
                Dim appVersionName = ohttpRequest.Headers("appVersionName")
                requestType = "I"
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                uomListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                uomListResponse.data = New UomListWrap
                ' The token check is the only gate; userType and clientType are read above but
                ' take no part in this decision.
                Dim authFlag = ValidateUserToken(userToken, userId)
                If authFlag = True Then
                    Dim patientBll As MedicineBLL = New MedicineBLL()
                    Dim sno As Integer = 0
                    Dim pageIndex = uomListRequest.pageIndex
                    Dim listCount = uomListRequest.listCount
                    ' Edge case: pageIndex 1 with listCount 0 gives records 0 and endrecords 0. No
                    ' row number is above 0 and at most 0, so the response holds an empty list
                    ' with success True.
                    Dim records = (pageIndex - 1) * listCount
                    Dim endrecords = ((pageIndex - 1) * listCount) + listCount
                    dtsearchTerm = patientBll.GetUOM(uomListRequest.searchTerm)

                    If dtsearchTerm.Rows.Count > 0 Then
                        ' Row numbers are strings here as well; the range checks below compare
                        ' them with the Integer bounds numerically.
                        dtsearchTerm.Columns.Add("Slno")
                        For Each dr As DataRow In dtsearchTerm.Rows

                            sno = sno + 1
                            dr("Slno") = sno


                        Next
                        ' The row count is checked first because CopyToDataTable cannot copy an
                        ' empty sequence.
                        If dtsearchTerm.AsEnumerable().Where(Function(p)
                                                                 Return (p.Field(Of String)("Slno") > records _
                                                                         And p.Field(Of String)("Slno") <= endrecords)
                                                             End Function).Count() > 0 Then


                            dtUom = (From a In dtsearchTerm
                                     Where a.Field(Of String)("Slno") > records _
                                                   And a.Field(Of String)("Slno") <= endrecords).CopyToDataTable()

                        End If
                    End If

                    If IsNothing(dtUom) Then
                        uomListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return uomListResponse
                    End If
                    ' An empty page leaves dtUom as the empty table made at the top, so uomList
                    ' comes back empty.
                    uomListResponse.data.uomList = New List(Of Uom)
                    For Each dr As DataRow In dtUom.Rows
                        ' Every field is passed on as text, including autoCalculate, which keeps
                        ' the UN_AUTOCALCULATE value in string form; DBNull becomes an empty
                        ' string.
                        uomListResponse.data.uomList.Add(New Uom() With {
                            .description = dr.Item("UNC_DESC") & "",
                            .code = dr.Item("UN_CODE") & "",
                            .uomAlias = dr.Item("UNC_ALIAS") & "",
                            .autoCalculate = dr.Item("UN_AUTOCALCULATE") & ""
                            })

                    Next
                    uomListResponse.success = True
                    uomListResponse.errorinfo = Nothing
                    Dim MobileapptransactioLogobj As MobappTransactionLog = New MobappTransactionLog
                    MobileapptransactioLogobj.APINAME = "GetUOMList"
                    MobileapptransactioLogobj.DO_CODE = ""
                    MobileapptransactioLogobj.MH_CODE = ""
                    ' Same masked header dump as in GetRouteList; this entry is tagged with the
                    ' UOM path and blank doctor and hospital codes.
                    MobileapptransactioLogobj.DESCRIPTION = "/v1/inpatient/uom_list"
                    Dim apiHeader As String = JsonConvert.SerializeObject(
        ohttpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", ohttpRequest.Headers(k))))
                    MobileapptransactioLogobj.headerData = apiHeader
                    MobileapptransactioLog(MobileapptransactioLogobj)
                    Return uomListResponse
                Else
                    uomListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return uomListResponse
                End If
            Catch ex As Exception

                ' For this method the catch is reached only by an exception, so errorinfo is
                ' normally still Nothing and the generic message is used.
                If IsNothing(uomListResponse.errorinfo) OrElse IsNothing(uomListResponse.errorinfo.message) Then
                    uomListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                uomListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                uomListResponse.success = False
                uomListResponse.data = Nothing
                genFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return uomListResponse

        End Function

        ''' <summary>
        ''' Same flow as GetRouteList. It queries MedicineBLL.GetRemarks with searchTerm and a fixed
        ''' second argument, and maps each row to a Remarks entry.
        ''' </summary>
        Public Function GetRemarksList(remarksListRequest As RemarksListRequest) As RemarksListResponse Implements IEmrAPI.GetRemarksList
            Dim remarksListResponse As RemarksListResponse = New RemarksListResponse
            Dim emrBLL As MobAppSettingsBLL = New MobAppSettingsBLL()
            Dim genFunc As GenFunction = New GenFunction()
            Dim flag As Boolean = Nothing
            Dim dtsearchTerm As New DataTable
            Dim dtremarks As New DataTable
            Dim requestType As String
            Dim clientType As String
            Dim userId As String
            Dim userToken As String
            Dim userType As String
            Try
                Dim ohttpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                userToken = ohttpRequest.Headers("userToken")
                userId = ohttpRequest.Headers("userId")
                userType = ohttpRequest.Headers("userType")
                clientType = ohttpRequest.Headers("clientType")
                Dim deviceName = ohttpRequest.Headers("deviceName")
                Dim appVersionName = ohttpRequest.Headers("appVersionName")
                requestType = "I"
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                remarksListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                remarksListResponse.data = New RemarksListWrap
                Dim authFlag = ValidateUserToken(userToken, userId)
                If authFlag = True Then
                    Dim patientBll As MedicineBLL = New MedicineBLL()
                    Dim sno As Integer = 0
                    Dim pageIndex = remarksListRequest.pageIndex
                    Dim listCount = remarksListRequest.listCount
                    Dim records = (pageIndex - 1) * listCount
                    Dim endrecords = ((pageIndex - 1) * listCount) + listCount
                    ' The second GetRemarks argument is N on every call; the request cannot change
                    ' it.
                    Dim remarksSearch As String = "N"
                    dtsearchTerm = patientBll.GetRemarks(remarksListRequest.searchTerm, remarksSearch)

                    ' When the search finds nothing, the numbering and paging steps are skipped
                    ' and dtremarks stays empty.
                    If dtsearchTerm.Rows.Count > 0 Then
                        dtsearchTerm.Columns.Add("Slno")
                        For Each dr As DataRow In dtsearchTerm.Rows

                            sno = sno + 1
                            dr("Slno") = sno


                        Next
                        ' Worked example: 25 matching rows with pageIndex 3 and listCount 10 give
                        ' bounds 20 and 30. Only rows 21 to 25 exist in that range, so a short
                        ' last page of five entries is returned.
                        If dtsearchTerm.AsEnumerable().Where(Function(p)
                                                                 Return (p.Field(Of String)("Slno") > records _
                                                                         And p.Field(Of String)("Slno") <= endrecords)
                                                             End Function).Count() > 0 Then


                            dtremarks = (From a In dtsearchTerm
                                         Where a.Field(Of String)("Slno") > records _
                                                       And a.Field(Of String)("Slno") <= endrecords).CopyToDataTable()

                        End If
                    End If

                    If IsNothing(dtremarks) Then
                        remarksListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return remarksListResponse
                    End If
                    remarksListResponse.data.remarksList = New List(Of Remarks)
                    ' Each entry takes description, code and alias from the RMC_DESC, RM_CODE and
                    ' RMC_ALIAS columns; DBNull becomes an empty string.
                    For Each dr As DataRow In dtremarks.Rows
                        remarksListResponse.data.remarksList.Add(New Remarks() With {
                            .description = dr.Item("RMC_DESC") & "",
                            .code = dr.Item("RM_CODE") & "",
                            .remarksAlias = dr.Item("RMC_ALIAS") & ""
                            })

                    Next

                    remarksListResponse.success = True
                    remarksListResponse.errorinfo = Nothing
                    Dim MobileapptransactioLogobj As MobappTransactionLog = New MobappTransactionLog
                    MobileapptransactioLogobj.APINAME = "GetRemarksList"
                    MobileapptransactioLogobj.DO_CODE = ""
                    MobileapptransactioLogobj.MH_CODE = ""
                    ' The DESCRIPTION value is the route path recorded for this operation in the
                    ' transaction log.
                    MobileapptransactioLogobj.DESCRIPTION = "/v1/inpatient/remarks_list"
                    Dim apiHeader As String = JsonConvert.SerializeObject(
    ohttpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", ohttpRequest.Headers(k))))
                    MobileapptransactioLogobj.headerData = apiHeader
                    ' A failure while logging sends control to the catch, so the client receives
                    ' an error and no list.
                    MobileapptransactioLog(MobileapptransactioLogobj)
                    Return remarksListResponse
                Else
                    remarksListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return remarksListResponse
                End If
            Catch ex As Exception

                ' The catch resets apiVersion, clears data and writes the log file, the same as
                ' the other three operations.
                If IsNothing(remarksListResponse.errorinfo) OrElse IsNothing(remarksListResponse.errorinfo.message) Then
                    remarksListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                remarksListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                remarksListResponse.success = False
                remarksListResponse.data = Nothing
                genFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return remarksListResponse

        End Function

        ''' <summary>
        ''' Returns one page of frequencies. Unlike the other lists it requires doCode and
        ''' hospitalCode, queries FrequencyBLL, passes favourites and requestType to the query, and
        ''' logs both codes.
        ''' </summary>
        Public Function GetFrequencyList(frequencyListRequest As FrequencyListRequest) As FrequencyListResponse Implements IEmrAPI.GetFrequencyList
            Dim frequencyListResponse As FrequencyListResponse = New FrequencyListResponse
            Dim emrBLL As MobAppSettingsBLL = New MobAppSettingsBLL()
            Dim genFunc As GenFunction = New GenFunction()
            Dim flag As Boolean = Nothing
            Dim dtsearchTerm As New DataTable
            Dim dtfrequencyList As New DataTable
            Dim requestType As String
            Dim clientType As String
            Dim userId As String
            Dim userToken As String
            Dim userType As String
            Try
                Dim ohttpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                userToken = ohttpRequest.Headers("userToken")
                userId = ohttpRequest.Headers("userId")
                userType = ohttpRequest.Headers("userType")
                clientType = ohttpRequest.Headers("clientType")
                Dim deviceName = ohttpRequest.Headers("deviceName")
                Dim appVersionName = ohttpRequest.Headers("appVersionName")
                requestType = "I"
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                frequencyListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                frequencyListResponse.data = New FrequencyListWrap
                ' The token is checked before the doctor and hospital codes, so a caller with a
                ' bad token gets Authentication Failed even when the codes are also missing.
                Dim authFlag = ValidateUserToken(userToken, userId)
                If authFlag = True Then
                    Dim patientBll As FrequencyBLL = New FrequencyBLL()
                    Dim sno As Integer = 0
                    Dim pageIndex = frequencyListRequest.pageIndex
                    Dim listCount = frequencyListRequest.listCount
                    Dim records = (pageIndex - 1) * listCount
                    Dim endrecords = ((pageIndex - 1) * listCount) + listCount
                    Dim frequencySearch As String = "N"

                    ' Each failed input check sets errorinfo and then throws. The catch keeps that
                    ' message, marks the response failed, clears data and writes the log file
                    ' entry.
                    If IsNothing(frequencyListRequest.doCode) OrElse String.IsNullOrEmpty(frequencyListRequest.doCode) Then
                        frequencyListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(frequencyListResponse.errorinfo.message)
                    End If
                    If IsNothing(frequencyListRequest.hospitalCode) OrElse String.IsNullOrEmpty(frequencyListRequest.hospitalCode) Then
                        frequencyListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(frequencyListResponse.errorinfo.message)
                    End If
                    If Not IsNothing(frequencyListRequest.hospitalCode) Then
                        ' The hospital code is written to session state under HOCODE before the
                        ' frequency query; GetFrequencies does not receive it as an argument.
                        HttpContext.Current.Session("HOCODE") = frequencyListRequest.hospitalCode
                    End If
                    ' favourites and searchTerm come straight from the request, and the last
                    ' argument is always N.
                    dtsearchTerm = patientBll.GetFrequencies(frequencyListRequest.doCode, frequencyListRequest.favourites,
                                                             frequencyListRequest.searchTerm, requestType, "N")

                    ' The paging below matches the other three lists: rows are numbered from 1 and
                    ' kept when their number falls in the requested range.
                    If dtsearchTerm.Rows.Count > 0 Then
                        dtsearchTerm.Columns.Add("Slno")
                        For Each dr As DataRow In dtsearchTerm.Rows

                            sno = sno + 1
                            dr("Slno") = sno


                        Next
                        ' The empty-page check guards CopyToDataTable; without it an out-of-range
                        ' pageIndex would reach the catch instead of returning an empty list.
                        If dtsearchTerm.AsEnumerable().Where(Function(p)
                                                                 Return (p.Field(Of String)("Slno") > records _
                                                                         And p.Field(Of String)("Slno") <= endrecords)
                                                             End Function).Count() > 0 Then


                            dtfrequencyList = (From a In dtsearchTerm
                                               Where a.Field(Of String)("Slno") > records _
                                                             And a.Field(Of String)("Slno") <= endrecords).CopyToDataTable()

                        End If
                    End If

                    ' From here an empty page maps to an empty frequencyList with success True.
                    If IsNothing(dtfrequencyList) Then
                        frequencyListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return frequencyListResponse
                    End If
                    frequencyListResponse.data.frequencyList = New List(Of Frequencies)
                    For Each dr As DataRow In dtfrequencyList.Rows
                        ' Thirteen fields come from the query row, so each of those columns must
                        ' exist in the result or dr.Item throws into the catch. pdcSlNo,
                        ' editRequired, itemSlNo and itemCode are always set to empty strings
                        ' here.
                        frequencyListResponse.data.frequencyList.Add(New Frequencies() With {
                            .frequencyDescription = dr.Item("DSC_DESC") & "",
                            .frequencyCode = dr.Item("DS_CODE") & "",
                            .frequencyAlias = dr.Item("DSC_ALIAS") & "",
                            .autoTimeChange = dr.Item("AUTOTIMECHANGE") & "",
                            .dosageCount = dr.Item("DOSAGECOUNT") & "",
                            .drRank = dr.Item("DRRANK") & "",
                            .duration = dr.Item("DURATION") & "",
                            .durationType = dr.Item("DURTYPE") & "",
                            .favourites = dr.Item("FAVOURITE") & "",
                            .firstDoseTime = dr.Item("FIRSTDOSETIME") & "",
                            .fmCode = dr.Item("FM_CODE") & "",
                            .oneTimeOnly = dr.Item("DSC_ONETIMEONLY") & "",
                            .quantity = dr.Item("QTY") & "",
                            .pdcSlNo = "",
                             .editRequired = "",
                                               .itemSlNo = "",
                                               .itemCode = ""})

                    Next
                    frequencyListResponse.success = True
                    frequencyListResponse.errorinfo = Nothing
                    Dim MobileapptransactioLogobj As MobappTransactionLog = New MobappTransactionLog
                    MobileapptransactioLogobj.APINAME = "GetFrequencyList"
                    ' Both codes were checked as non-empty above, so this log entry always records
                    ' a doctor and a hospital, unlike the other three lists.
                    MobileapptransactioLogobj.DO_CODE = frequencyListRequest.doCode
                    MobileapptransactioLogobj.MH_CODE = frequencyListRequest.hospitalCode
                    MobileapptransactioLogobj.DESCRIPTION = "/v1/inpatient/frequency_list"
                    Dim apiHeader As String = JsonConvert.SerializeObject(
    ohttpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", ohttpRequest.Headers(k))))
                    MobileapptransactioLogobj.headerData = apiHeader
                    ' Logging comes before the return; an exception here ends in the catch with
                    ' data cleared.
                    MobileapptransactioLog(MobileapptransactioLogobj)
                    Return frequencyListResponse
                Else
                    frequencyListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return frequencyListResponse
                End If
            Catch ex As Exception

                ' Validation failures arrive here with errorinfo already set, so Invalid Doctor
                ' code or Invalid Hospital code reaches the client instead of the generic message.
                If IsNothing(frequencyListResponse.errorinfo) OrElse IsNothing(frequencyListResponse.errorinfo.message) Then
                    frequencyListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                frequencyListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                frequencyListResponse.success = False
                frequencyListResponse.data = Nothing
                genFunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return frequencyListResponse

        End Function

    End Class
End Namespace

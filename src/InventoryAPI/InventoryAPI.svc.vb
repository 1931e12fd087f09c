' Serves one operation that lists GRN asset items for a hospital and date range. CheckUserExist
' checks the caller's appToken and userToken headers, and the request fields are validated.
' InventoryAPIBLL then supplies a DataTable whose rows are mapped into ItemDetails inside a
' ResponseData. Validation failures record a specific code in errorinfo and then throw, so the
' single catch can mark failure, drop the data and log while keeping that message.
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace InventoryAPI
    ''' <summary>
    ''' ASP.NET compatibility is required so HttpContext.Current exists during calls; the catch
    ''' blocks read its request URL when logging.
    ''' </summary>
    <System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
    Public Class InventoryAPI
        Implements IInventoryAPI


        ''' <summary>
        ''' Used only for date parsing; logging uses a separate local GenFunction.
        ''' </summary>
        Private _genFun As GenFunction

        Sub New()
            _genFun = New GenFunction
        End Sub
        Function getGRNAssetItemsList(requestBody As RequestBody) As ResponseData Implements IInventoryAPI.getGRNAssetItemsList
            Dim response As New ResponseData
            Dim mobAppSettingBLL As New MobAppSettingsBLL()

            Dim genFun As GenFunction = New GenFunction()
            Dim _success As Boolean = Nothing
            Dim tableData As New DataTable
            Dim inventoryAPIBLL As New InventoryAPIBLL
            Try
                Dim requestProperty As ServiceModel.Channels.HttpRequestMessageProperty = Nothing
                ' Headers come from the incoming httpRequest message property; a missing header
                ' passes Nothing on to validation, and any failure here ends in the catch with
                ' code 500.
                requestProperty = System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest")
                Dim appToken As String = requestProperty.Headers("appToken")
                Dim userToken As String = requestProperty.Headers("userToken")
                ' Set before authentication so both success and failure responses carry the
                ' version.
                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.data = New ItemListWrap
                ' A failed check returns directly, bypassing the catch, so success stays False and
                ' data remains the empty wrap rather than Nothing.
                If CheckUserExist(userToken, appToken) Then
                    Dim dtFrom As DateTime
                    Dim dtTo As DateTime


                    ' Each check stores code 107 with its message before throwing; the catch finds
                    ' a message already set and keeps it instead of the generic 500.
                    If (String.IsNullOrEmpty(requestBody.fromDate)) Then
                        response.errorinfo = SetError(107, "Invalid From Date.")
                        Throw New System.Exception(response.errorinfo.message)
                    End If
                    If (String.IsNullOrEmpty(requestBody.toDate)) Then
                        response.errorinfo = SetError(107, "Invalid To Date.")
                        Throw New System.Exception(response.errorinfo.message)
                    End If
                    If (String.IsNullOrEmpty(requestBody.hospitalCode)) Then
                        response.errorinfo = SetError(107, "Invalid Hospital Code.")
                        Throw New System.Exception(response.errorinfo.message)
                    End If
                    ' Parsing with the day-first pattern only validates the text; the raw strings,
                    ' not dtFrom and dtTo, go to the query.
                    If Not _genFun.ConvertToDate(requestBody.fromDate, dtFrom, "dd/MM/yyyy") Then
                        response.errorinfo = SetError(107, "Invalid From Date.")
                        Throw New System.Exception(response.errorinfo.message)
                    End If
                    If Not _genFun.ConvertToDate(requestBody.toDate, dtTo, "dd/MM/yyyy") Then
                        response.errorinfo = SetError(107, "Invalid To Date.")
                        Throw New System.Exception(response.errorinfo.message)

                    End If

                    tableData = inventoryAPIBLL.GetGRNAssetItemsList(requestBody.fromDate, requestBody.toDate, requestBody.hospitalCode)

                    ' A missing table returns code 500 without throwing, so this path is not
                    ' logged.
                    If IsNothing(tableData) Then
                        response.errorinfo = SetError(500, "internal server error")
                        Return response
                    End If
                    ' A fresh list means a table with no rows still returns success with an empty
                    ' itemList.
                    response.data.itemList = New List(Of ItemDetails)()
                    If tableData.Rows.Count > 0 Then
                        For Each dr As DataRow In tableData.Rows
                            ' Appending an empty string turns DBNull cells into empty strings and
                            ' other values into text; a missing column throws and ends as code
                            ' 500.
                            response.data.itemList.Add(New ItemDetails With {
                                                          .billDate = dr("PUD_BILLDATE") & "",
                                                          .category = dr("MCC_DESC") & "",
                                                          .categoryCode = dr("MC_CODE") & "",
                                                          .itemCode = dr("IT_CODE") & "",
                                                          .itemName = dr("ITC_DESC") & "",
                                                          .quantity = dr("PDN_QTY") & "",
                                                          .rate = dr("PDN_RATE") & "",
                                                          .taxAmount = dr("PDN_TAXAMT") & "",
                                                          .taxCode = dr("TX_CODE") & "",
                                                          .taxName = dr("TXC_DESC") & "",
                                                          .totalAmount = dr("PUN_AMOUNT") & ""
                                                        })
                        Next
                    End If

                    response.success = True
                    ' A successful response carries no error object at all, rather than the
                    ' default empty one.
                    response.errorinfo = Nothing

                    Return response
                Else
                    response.errorinfo = SetError(101, "Authentication Failed.")
                    Return response

                End If
            Catch ex As Exception
                If IsNothing(response.errorinfo) OrElse String.IsNullOrEmpty(response.errorinfo.message) Then
                    response.errorinfo = SetError(500, "Internal server error")
                End If
                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.success = False
                ' Data is cleared on every exception, including validation failures.
                response.data = Nothing
                genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            End Try
            Return response
        End Function

        ''' <summary>
        ''' The integer goes into ErrorInfo's String property, so 107 becomes "107" in the response.
        ''' </summary>
        Private Function SetError(ByVal code As Integer, ByVal message As String) As ErrorInfo
            Dim errorData As New ErrorInfo
            errorData.code = code
            errorData.message = message
            Return errorData
        End Function
        ''' <summary>
        ''' Only a ValidateUser result of 1 counts as valid. Any other value gives False, and so
        ''' does an exception, which is logged first, so the caller answers 101 rather than 500.
        ''' </summary>
        Private Function CheckUserExist(ByVal userToken As String, ByVal appToken As String) As Boolean
            Dim _genFun As New GenFunction
            Dim inventoryAPIBLL As New InventoryAPIBLL
            Try
                Dim valid As Integer = inventoryAPIBLL.ValidateUser(userToken, appToken)
                If IsNothing(valid) Then
                    Throw New System.Exception("Invalid User")
                Else
                    If valid = 1 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
                Return False
            End Try
        End Function
    End Class
    ''' <summary>
    ''' All three fields are required, and both dates must match the dd/MM/yyyy pattern checked in
    ''' getGRNAssetItemsList.
    ''' </summary>
    Public Class RequestBody
        Public Property fromDate As String
        Public Property toDate As String
        Public Property hospitalCode As String

    End Class
    ''' <summary>
    ''' Defaults make an untouched response report failure, with empty data and error objects
    ''' already present.
    ''' </summary>
    Public Class ResponseData
        Public Property success As Boolean = False
        Public Property message As String = ""
        Public Property apiVersion As String = ""
        Public Property data As New ItemListWrap
        Public Property errorinfo As New ErrorInfo
    End Class
    Public Class ItemListWrap
        Public Property itemList As New List(Of ItemDetails)
    End Class
    ''' <summary>
    ''' Each field is text filled from one query column, so numbers and dates reach the client as
    ''' strings.
    ''' </summary>
    Public Class ItemDetails
        Public Property itemCode As String '    "A001",
        Public Property itemName As String '    "Paracetomol 800 mg",
        Public Property categoryCode As String '    "BILL_001",
        Public Property category As String '    "CONSULTATION",
        Public Property quantity As String '    "1000",
        Public Property rate As String '    "23",
        Public Property taxCode As String '    "OGST_001",
        Public Property taxName As String '    "GST 5%",
        Public Property taxAmount As String '    "115",
        Public Property billDate As String '    "06/11/2019",
        Public Property totalAmount As String '   "2531"
    End Class

    Public Class ErrorInfo
        Public Property code As String
        ''' <summary>
        ''' $ - Property doesn't allowed Null Value so really need to send empty value instead of null
        ''' </summary>
        Public Property message As String = ""
    End Class
End Namespace

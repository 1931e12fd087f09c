Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.Web
Imports System.ServiceModel.Activation
Imports System.IO
Imports Newtonsoft.Json
Imports System.Security.Cryptography

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Builds one row of visit pricing for a doctor's inpatient visit. The row holds the tax
        ''' code and rates, then either package availability or the doctor's own visit charge with
        ''' discount and co-pay. Working values are collected in a local DataTable and then mapped
        ''' into a single DoctorTaxDetails item.
        ''' </summary>
        Public Function GetTaxDetailsForDoctor(ByVal doctorTaxDetailsRequest As DoctorTaxDetailsRequest) As DoctorTaxDetailsListResponse Implements IEmrAPI.GetTaxDetailsForDoctor
            Dim response As New DoctorTaxDetailsListResponse
            Dim mobileAppSetting As New MobAppSettingsBLL
            Dim genFun As New GenFunction
            Dim success = False
            Dim dataresult As New DataTable

            Try
                ' The key "httpRequest" is the value of HttpRequestMessageProperty.Name, and all
                ' three identity headers are read in this one declaration.
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), HttpRequestMessageProperty), userToken As String = httpRequest.Headers("userToken"), userId As String = httpRequest.Headers("userId"), userType As String = httpRequest.Headers("userType")
                ' Missing headers become "" so the token check never receives Nothing. A missing
                ' userType defaults to "D".
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"

                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.data = New DoctorTaxDetailsListWrap
                ' An authentication failure returns immediately with no data filled in and no log
                ' entry.
                If Not ValidateUserToken(userToken, userId) Then
                    response.errorinfo = (SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed."))
                    Return response

                Else
                    Dim objInpatientclass As New EMRAppBLL
                    Dim dtInpatient As New DataTable
                    Dim dtCheckDoc As New DataTable
                    Dim dtPatDetails As New DataTable
                    Dim pkCode As String = ""
                    Dim objIpVisit As New InPatientVisitBLL
                    Dim dtTaxDetail As New DataTable
                    Dim objTaxDetail As New InPatientVisitBLL
                    Dim PatId As String = ""
                    Dim objSer1 As New ServiceEntryBLL
                    ' Hospital code, doctor code, visit code and IP number are all required. The
                    ' first one that is missing sets errorinfo and throws, and the catch block
                    ' keeps that message.
                    If String.IsNullOrEmpty(doctorTaxDetailsRequest.hospitalCode) Then
                        response.errorinfo = (SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code"))
                        Throw New Exception(response.errorinfo.message)

                    End If
                    If String.IsNullOrEmpty(doctorTaxDetailsRequest.doctorCode) Then
                        response.errorinfo = (SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code"))
                        Throw New Exception(response.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(doctorTaxDetailsRequest.visitCode) Then
                        response.errorinfo = (SetError(ErrorNumber.InvalidInputParameters, "Invalid Visit Code"))
                        Throw New Exception(response.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(doctorTaxDetailsRequest.ipNo) Then
                        response.errorinfo = (SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No"))
                        Throw New Exception(response.errorinfo.message)
                    End If

                    ' The hospital code, with its single quotes doubled, is stored in the HTTP
                    ' session under "hoCode" before the BLL calls that follow.
                    HttpContext.Current.Session("hoCode") = doctorTaxDetailsRequest.hospitalCode.Replace("'", "''")
                    ' The 18 columns are added without a type, so they default to String. Numbers
                    ' assigned later, such as 0, are stored as the text "0". Only one row is ever
                    ' built.
                    dtInpatient.Columns.Add("VisitCharge")
                    dtInpatient.Columns.Add("DiscountPersent")
                    dtInpatient.Columns.Add("DiscountAmount")
                    dtInpatient.Columns.Add("CoPayPersent")
                    dtInpatient.Columns.Add("CoPayAmount")
                    dtInpatient.Columns.Add("DaCode")
                    dtInpatient.Columns.Add("DisAuthorty")
                    dtInpatient.Columns.Add("DcCode")
                    dtInpatient.Columns.Add("DisCategory")
                    dtInpatient.Columns.Add("pkApplicable")
                    dtInpatient.Columns.Add("pkCode")
                    dtInpatient.Columns.Add("balanceQty")
                    dtInpatient.Columns.Add("rate")
                    dtInpatient.Columns.Add("SchemeVisitFee")
                    dtInpatient.Columns.Add("TX_CODE")
                    dtInpatient.Columns.Add("TXC_DESC")
                    dtInpatient.Columns.Add("TXN_SALPER")
                    dtInpatient.Columns.Add("VSN_TAXSPLITPER")
                    Dim DRAdd As DataRow
                    DRAdd = dtInpatient.NewRow()

                    ' The tax lookup is keyed by doctor and visit code, and only its first row is
                    ' read. When there is no row, or a column is DBNull, the tax columns become
                    ' empty strings.
                    dtTaxDetail = objTaxDetail.GetTaxDetailsForDoctor(doctorTaxDetailsRequest.doctorCode.Replace("'", "''"), doctorTaxDetailsRequest.visitCode.Replace("'", "''"))
                    If Not IsNothing(dtTaxDetail) AndAlso dtTaxDetail.Rows.Count > 0 Then
                        DRAdd("TX_CODE") = IIf(IsDBNull(dtTaxDetail.Rows(0)("VSC_TAXCODE")), "", dtTaxDetail.Rows(0)("VSC_TAXCODE"))
                        DRAdd("TXC_DESC") = IIf(IsDBNull(dtTaxDetail.Rows(0)("TXC_DESC")), "", dtTaxDetail.Rows(0)("TXC_DESC"))
                        DRAdd("TXN_SALPER") = IIf(IsDBNull(dtTaxDetail.Rows(0)("TXN_SALPER")), "", dtTaxDetail.Rows(0)("TXN_SALPER"))
                        DRAdd("VSN_TAXSPLITPER") = IIf(IsDBNull(dtTaxDetail.Rows(0)("VSN_TAXSPLITPER")), "", dtTaxDetail.Rows(0)("VSN_TAXSPLITPER"))
                    Else
                        DRAdd("TX_CODE") = ""
                        DRAdd("TXC_DESC") = ""
                        DRAdd("TXN_SALPER") = ""
                        DRAdd("VSN_TAXSPLITPER") = ""
                    End If

                    Dim addresult As String = ""

                    ' The admission is looked up by IP number. PK_CODE from its first row is held
                    ' in PatId and is later written to pkCode when a package applies. When no row
                    ' comes back, PatId stays "" and the package columns are set to "N" or blank.
                    dtPatDetails = objInpatientclass.GetPatientBedInfoById(doctorTaxDetailsRequest.ipNo.Replace("'", "''"))
                    If dtPatDetails.Rows.Count > 0 Then
                        PatId = IIf(IsDBNull(dtPatDetails.Rows(0)("PK_CODE").ToString()), "", dtPatDetails.Rows(0)("PK_CODE").ToString())
                    End If
                    If PatId <> "" Then
                        ' Package availability comes back as a dash-separated string read by
                        ' position: flag, balance quantity, rate. For example, "Y-3-500" gives
                        ' pkApplicable "Y", balanceQty "3", rate and VisitCharge "500", and pkCode
                        ' set to PatId. "0-0-0" gives pkApplicable "N" and an empty pkCode.
                        addresult = objSer1.GetPackageItemAvail("R", PatId, doctorTaxDetailsRequest.ipNo.Replace("'", "''"), doctorTaxDetailsRequest.visitCode.Replace("'", "''"), "1", "0")
                        If addresult <> "" Then
                            Dim result As String() = addresult.Split("-")
                            If (result.Length > 0) Then

                                If (result.Length >= 1) Then
                                    DRAdd("pkApplicable") = result(0)
                                    If result(0) = "0" Then
                                        DRAdd("pkApplicable") = "N"
                                        DRAdd("pkCode") = ""
                                    End If
                                Else
                                    DRAdd("pkApplicable") = "N"
                                    DRAdd("pkCode") = ""
                                End If
                                If (result.Length >= 2) Then
                                    DRAdd("balanceQty") = result(1)
                                Else
                                    DRAdd("balanceQty") = ""
                                End If
                                ' With fewer than three parts there is no rate. For example, "Y-2"
                                ' gives balanceQty "2", rate "" and VisitCharge "0".
                                If (result.Length >= 3) Then
                                    DRAdd("rate") = result(2)
                                    DRAdd("VisitCharge") = result(2)
                                Else
                                    DRAdd("rate") = ""
                                    DRAdd("VisitCharge") = 0
                                End If
                                ' pkCode takes the admission's package code for every flag except
                                ' "N", and this runs after the rate has been parsed.
                                If DRAdd("pkApplicable") <> "N" Then
                                    DRAdd("pkCode") = PatId
                                End If
                            Else
                                DRAdd("pkCode") = ""
                                DRAdd("pkApplicable") = "N"
                                DRAdd("balanceQty ") = ""
                                DRAdd("rate") = ""
                            End If
                        Else
                            DRAdd("pkCode") = ""
                            DRAdd("pkApplicable") = "N"
                            DRAdd("balanceQty") = ""
                            DRAdd("rate") = ""

                        End If
                        ' SchemeVisitFee starts as "N" on this path; the doctor visit-charge
                        ' lookup below may overwrite it.
                        DRAdd("SchemeVisitFee") = "N"
                    Else
                        DRAdd("pkCode") = ""
                        DRAdd("pkApplicable") = "N"
                        DRAdd("balanceQty") = ""
                        DRAdd("rate") = ""
                        DRAdd("SchemeVisitFee") = "N"
                    End If

                    ' Any flag other than "Y", including "N" or a first token such as "1", falls
                    ' back to the doctor's own visit charge. With "Y", discount and co-pay are
                    ' forced to "0" and the package rate stays as the visit charge.
                    If DRAdd("pkApplicable") <> "Y" Then
                        dtCheckDoc = objTaxDetail.DocVisitCharge(doctorTaxDetailsRequest.doctorCode.Replace("'", "''"), doctorTaxDetailsRequest.ipNo.Replace("'", "''"), doctorTaxDetailsRequest.visitCode.Replace("'", "''"))
                        ' If the visit-charge lookup returns no rows, the discount, co-pay,
                        ' authority and category columns remain unset and appear as "" in the
                        ' response. VisitCharge then keeps whatever the package step left.
                        If dtCheckDoc.Rows.Count <> 0 Then

                            ' Blank VisitCharge, DiscountAmount and CoPayAmount values become "0".
                            ' CoPayPersent becomes "0" when it is either blank or already "0".
                            If Not dtCheckDoc.Rows(0)("VisitCharge") = "" Then
                                DRAdd("VisitCharge") = dtCheckDoc.Rows(0)("VisitCharge")
                            Else
                                DRAdd("VisitCharge") = "0"
                            End If
                            If Not dtCheckDoc.Rows(0)("DiscountPersent") = "0" Then
                                DRAdd("DiscountPersent") = dtCheckDoc.Rows(0)("DiscountPersent")
                            Else
                                DRAdd("DiscountPersent") = "0"
                            End If

                            If Not dtCheckDoc.Rows(0)("DiscountAmount") = "" Then
                                DRAdd("DiscountAmount") = dtCheckDoc.Rows(0)("DiscountAmount")
                            Else
                                DRAdd("DiscountAmount") = "0"
                            End If

                            If Not dtCheckDoc.Rows(0)("CoPayPersent") = "" AndAlso Not dtCheckDoc.Rows(0)("CoPayPersent") = "0" Then
                                DRAdd("CoPayPersent") = dtCheckDoc.Rows(0)("CoPayPersent")
                            Else
                                DRAdd("CoPayPersent") = "0"
                            End If
                            If Not dtCheckDoc.Rows(0)("CoPayAmount") = "" Then
                                DRAdd("CoPayAmount") = dtCheckDoc.Rows(0)("CoPayAmount")
                            Else
                                DRAdd("CoPayAmount") = "0"
                            End If
                            ' DBNull authority and category codes and descriptions become "", and
                            ' other values are copied as text.
                            If Not IsDBNull(dtCheckDoc.Rows(0)("DaCode")) Then
                                DRAdd("DaCode") = dtCheckDoc.Rows(0)("DaCode").ToString()
                            Else

                                DRAdd("DaCode") = ""
                            End If

                            If Not IsDBNull(dtCheckDoc.Rows(0)("DisAuthorty")) Then
                                DRAdd("DisAuthorty") = dtCheckDoc.Rows(0)("DisAuthorty").ToString()
                            Else
                                DRAdd("DisAuthorty") = ""
                            End If

                            If Not IsDBNull(dtCheckDoc.Rows(0)("DcCode")) Then
                                DRAdd("DcCode") = dtCheckDoc.Rows(0)("DcCode").ToString()
                            Else
                                DRAdd("DcCode") = ""
                            End If

                            If Not IsDBNull(dtCheckDoc.Rows(0)("DisCategory")) Then
                                DRAdd("DisCategory") = dtCheckDoc.Rows(0)("DisCategory").ToString()
                            Else
                                DRAdd("DisCategory") = ""
                            End If
                            ' Once the doctor's visit charge is used, the package columns are
                            ' cleared. This keeps the row from mixing package and visit-charge
                            ' pricing.
                            DRAdd("pkCode") = ""
                            DRAdd("pkApplicable") = "N"
                            DRAdd("balanceQty") = ""
                            DRAdd("rate") = ""
                            ' SchemeVisitFee comes from the visit-charge lookup and defaults to
                            ' "N" when it is DBNull.
                            If Not IsDBNull(dtCheckDoc.Rows(0)("SchemeVisitFee")) Then
                                DRAdd("SchemeVisitFee") = dtCheckDoc.Rows(0)("SchemeVisitFee").ToString()
                            Else
                                DRAdd("SchemeVisitFee") = "N"
                            End If

                        End If
                    Else
                        DRAdd("DiscountPersent") = "0"
                        DRAdd("DiscountAmount") = "0"
                        DRAdd("CoPayPersent") = "0"
                        DRAdd("CoPayAmount") = "0"
                    End If
                    ' dtInpatient always holds exactly this one row, so dataresult is assigned and
                    ' the response list ends up with one item.
                    dtInpatient.Rows.Add(DRAdd)
                    dtInpatient.AcceptChanges()
                    If dtInpatient.Rows.Count > 0 Then
                        dataresult = dtInpatient
                    End If

                    If IsNothing(dataresult) Then
                        response.errorinfo = (SetError(ErrorNumber.InternalServerError, "internal server error"))
                        Return response
                    End If

                    ' Eleven of the row's columns are mapped into the response item. Appending ""
                    ' turns DBNull or unset columns into empty strings.
                    response.data.doctorTaxDetails = New List(Of DoctorTaxDetails)
                    If dataresult.Rows.Count > 0 Then

                        For Each dtrow As DataRow In dataresult.Rows
                            With response.data.doctorTaxDetails
                                .Add(New DoctorTaxDetails() With {
                                    .visitRate = CStr(dtrow("VisitCharge") & ""),
                                     .taxSplitPercentage = CStr((dtrow("VSN_TAXSPLITPER") & "")),
                                     .taxSalePercentage = CStr(dtrow("TXN_SALPER") & ""),
                                     .taxCode = CStr(dtrow("TX_CODE") & ""),
                                     .taxName = CStr(dtrow("TXC_DESC") & ""),
                                     .copayPercentage = CStr(dtrow("CoPayPersent") & ""),
                                     .discountPercentage = CStr(dtrow("DiscountPersent") & ""),
                                     .discountAuthority = CStr(dtrow("DisAuthorty") & ""),
                                     .discountAuthorityCode = CStr(dtrow("DaCode") & ""),
                                     .discountCategory = CStr(dtrow("DisCategory") & ""),
                                     .discountCategoryCode = CStr(dtrow("DcCode") & "")
                                     })
                            End With
                        Next
                    End If
                    response.success = True
                    response.errorinfo = (Nothing)

                    Dim objMobAPPTransLog As New MobappTransactionLog()
                    objMobAPPTransLog.APINAME = "GetTaxDetailsForDoctor"
                    objMobAPPTransLog.DO_CODE = doctorTaxDetailsRequest.doctorCode
                    objMobAPPTransLog.MH_CODE = doctorTaxDetailsRequest.hospitalCode
                    objMobAPPTransLog.DESCRIPTION = "/v1/inpatient/doctor_tax_details_list"
                    ' Unlike the doctor-info endpoint, this log leaves out the userToken header
                    ' entirely rather than masking it. For example, headers userId, userToken and
                    ' userType are logged as {"userId":…,"userType":…}.
                    Dim headerData As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) httpRequest.Headers(k)))
                    objMobAPPTransLog.headerData = headerData
                    MobileapptransactioLog(objMobAPPTransLog)

                    Return response

                End If
            Catch ex As Exception
                ' An errorinfo set by a validation check survives. Otherwise the generic message
                ' is used, and the response is reset to failure with no data.
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then response.errorinfo = (SetError(ErrorNumber.InternalServerError, "Internal server error."))
                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.success = False
                response.data = Nothing
                genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            Return response
        End Function

        ''' <summary>
        ''' Lists discount authorities or discount categories, optionally filtered by a text term.
        ''' discountType selects which BLL query runs. Both result sets are read through the same
        ''' AuthCode and AuthDesc columns into code and description pairs.
        ''' </summary>
        Public Function GetDiscountAuthorityCategoryList(ByVal discountAuthorityCategoryListRequest As DiscountAuthorityCategoryListRequest) As DiscountAuthorityCategoryListResponse Implements IEmrAPI.GetDiscountAuthorityCategoryList
            Dim response As New DiscountAuthorityCategoryListResponse
            Dim mobileAppSetting As New MobAppSettingsBLL
            Dim genFun As New GenFunction
            Dim success = False
            Dim dataresult As New DataTable
            Try
                Dim httpRequest As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties.Item("httpRequest"), HttpRequestMessageProperty), userToken As String = httpRequest.Headers("userToken"), userId As String = httpRequest.Headers("userId"), userType As String = httpRequest.Headers("userType")

                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"


                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.data = New DiscountAuthorityCategoryListWrap
                If Not ValidateUserToken(userToken, userId) Then
                    response.errorinfo = (SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed."))
                    Return response

                Else
                    ' discountType must be exactly "Authority" or "Category". Anything else,
                    ' including an empty value, is rejected with InvalidInputParameters before any
                    ' query runs.
                    If String.IsNullOrEmpty(discountAuthorityCategoryListRequest.discountType) Then
                        response.errorinfo = (SetError(ErrorNumber.InvalidInputParameters, "Invalid Discount Type."))
                        Throw New Exception(response.errorinfo.message)
                    End If
                    If Not String.IsNullOrEmpty(discountAuthorityCategoryListRequest.discountType) Then
                        If Not (discountAuthorityCategoryListRequest.discountType = "Authority" Or
                        discountAuthorityCategoryListRequest.discountType = "Category") Then
                            response.errorinfo = (SetError(ErrorNumber.InvalidInputParameters, "Invalid Discount Type "))
                            Throw New Exception(response.errorinfo.message)
                        End If
                    End If
                    Dim objServiceBLL As New ServiceEntryBLL
                    Dim searchterm As String
                    ' The search term becomes a LIKE condition: it is uppercased, its quotes are
                    ' doubled and it is wrapped in %. For example, "o'neil" becomes
                    ' DISCOUNTAUTHORITY.DAC_DESC like '%O''NEIL%'. An empty term passes "" as the
                    ' condition.
                    If discountAuthorityCategoryListRequest.discountType = "Authority" Then
                        If Not String.IsNullOrEmpty(discountAuthorityCategoryListRequest.searchTerm) Then
                            searchterm = "DISCOUNTAUTHORITY.DAC_DESC like '%" & discountAuthorityCategoryListRequest.searchTerm.ToUpper().Replace("'", "''") & "%'"
                        Else
                            searchterm = ""
                        End If
                        dataresult = objServiceBLL.GetDiscountAuthlist(searchterm)
                    Else
                        ' The category filter follows the same rule on DCC_DESC; for example,
                        ' "cash" becomes " DCC_DESC like '%CASH%'".
                        If Not String.IsNullOrEmpty(discountAuthorityCategoryListRequest.searchTerm) Then
                            searchterm = " DCC_DESC like '%" & discountAuthorityCategoryListRequest.searchTerm.ToUpper().Replace("'", "''") & "%'"
                        Else
                            searchterm = ""
                        End If
                        dataresult = objServiceBLL.GetDiscountCategList(searchterm)

                    End If

                    ' A Nothing result is reported as InternalServerError and returned without
                    ' throwing, so no log entry is written.
                    If IsNothing(dataresult) Then
                        response.errorinfo = (SetError(ErrorNumber.InternalServerError, "internal server error"))
                        Return response
                    End If

                    ' An empty result still counts as success and returns an empty list rather
                    ' than Nothing.
                    response.data.discountAuthorityCategoryList = New List(Of DiscountAuthorityCategoryList)
                    If dataresult.Rows.Count > 0 Then

                        For Each dtrow As DataRow In dataresult.Rows
                            With response.data.discountAuthorityCategoryList
                                .Add(New DiscountAuthorityCategoryList() With {
                                     .code = CStr(dtrow("AuthCode") & ""),
                                     .description = CStr(dtrow("AuthDesc") & "")
                                     })
                            End With
                        Next
                    End If
                    response.success = True
                    response.errorinfo = (Nothing)

                    Dim objMobAPPTransLog As New MobappTransactionLog()
                    objMobAPPTransLog.APINAME = "GetDiscountAuthorityCategoryList"
                    ' The request carries no doctor or hospital code, so both are logged as empty
                    ' strings.
                    objMobAPPTransLog.DO_CODE = ""
                    objMobAPPTransLog.MH_CODE = ""
                    objMobAPPTransLog.DESCRIPTION = "/v1/inpatient/discount_authority_category_list"
                    Dim headerData As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) httpRequest.Headers(k)))
                    objMobAPPTransLog.headerData = headerData
                    MobileapptransactioLog(objMobAPPTransLog)

                    Return response

                End If
            Catch ex As Exception
                ' A validation message set before the throw is kept. The response is then marked
                ' as failed with no data, and the exception is written to the file log.
                If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then response.errorinfo = (SetError(ErrorNumber.InternalServerError, "Internal server error."))
                response.apiVersion = AssemblyInfo.GetVersionNumber
                response.success = False
                response.data = Nothing
                genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            Return response
        End Function


    End Class
End Namespace

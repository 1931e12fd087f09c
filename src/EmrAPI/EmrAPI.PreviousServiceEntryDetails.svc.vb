Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Net.Mail
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core.CommonConstants
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Drawing.Bitmap
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain.DiagnosisCommon
Imports System.Data.Common
Imports System.Math
Imports System.data.SqlClient
Imports Razorpay.Api
Imports System.Web
Imports System.ServiceModel.Channels

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Returns the service lines already saved under one inpatient service entry. It first
        ''' reads the caller's identity from HTTP headers and checks the token. It then loads either
        ''' equipment rows or multiple-service rows into an intermediate DataTable and maps each row
        ''' to a ServiceEntryListDetails item. A successful call is written to the mobile app
        ''' transaction log. Every error path hands back the same response object with errorinfo set
        ''' and success left False.
        ''' </summary>
        Public Function GetPreviousServiceEntryDetailsList(previousServiceEntryDetailsListRequest As PreviousServiceEntryDetailsListRequest) As PreviousServiceEntryDetailsListResponse Implements IEmrAPI.GetPreviousServiceEntryDetailsList
            ' The single response object is filled in step by step; the catch block reuses it, so
            ' any errorinfo set before a Throw is still there when the exception is handled.
            Dim previousServiceEntryDetailsListResponse As New PreviousServiceEntryDetailsListResponse
            Dim patInfo As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
            Dim gen As New GenFunction
            Dim isConsultDocSlnoAvail As Boolean = False
            ' Holds the final table that is mapped to the response; it starts as an empty
            ' DataTable and is replaced by dtPreSvAll only when that table has at least one row.
            Dim restaurantListDetail As New DataTable
            Dim objServiceEntryBLL As Cylaza.Sysatro.CAS.Domain.ServiceEntryBLL
            Dim objMobileAppLog As Cylaza.Sysatro.CAS.Core.MobappTransactionLog
            Dim hrequest As HttpRequestMessageProperty
            Dim userToken As String
            Dim userId As String
            Dim userType As String
            Dim iRateDecDigit As Decimal
            Dim strHdrString As String
            Try
                ' The caller's identity comes from HTTP request headers, not from the request
                ' body, so this relies on the WCF message carrying the httpRequest property that
                ' HTTP bindings attach.
                hrequest = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                userToken = hrequest.Headers.Item("userToken")
                userId = hrequest.Headers.Item("userId")
                userType = hrequest.Headers.Item("userType")
                ' Missing headers are turned into empty strings, so ValidateUserToken always
                ' receives non-null values; a missing userType defaults to "D".
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If
                ' The version is stamped and the data wrapper is created before validation, so a
                ' failed authentication still returns apiVersion and a non-null data object.
                previousServiceEntryDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousServiceEntryDetailsListResponse.data = New PreviousServiceEntryDetailsListWrap
                ' All data access happens only after the token and user id pass validation;
                ' otherwise the Else branch returns AuthenticationFailed and success keeps its
                ' default value.
                If ValidateUserToken(userToken, userId) Then
                    objServiceEntryBLL = New Cylaza.Sysatro.CAS.Domain.ServiceEntryBLL
                    ' The number of decimal places used for every formatted money value comes from
                    ' HON_DECIMAL in the first row of the hospital inventory settings; an empty
                    ' settings table makes Rows(0) throw, which ends in the generic internal
                    ' error.
                    iRateDecDigit = (New PharmacyStoreBLL()).GetInventorySettingsForHospital().Rows(0)("HON_DECIMAL")
                    Dim obj As New Cylaza.Sysatro.CAS.Core.ServiceEntryDto
                    Dim objNurseBLL As New Cylaza.Sysatro.CAS.Domain.IPNursingNotesBLL
                    ' Each input check sets a specific errorinfo before throwing; the catch block
                    ' keeps any errorinfo that already has a message, so the caller sees
                    ' InvalidInputParameters and the exact reason rather than a generic failure.
                    If String.IsNullOrEmpty(previousServiceEntryDetailsListRequest.serviceSlNo) Then
                        previousServiceEntryDetailsListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Service SlNo")
                        Throw New Exception(previousServiceEntryDetailsListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(previousServiceEntryDetailsListRequest.ipNo) Then
                        previousServiceEntryDetailsListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP No")
                        Throw New Exception(previousServiceEntryDetailsListResponse.errorinfo.message)
                    End If
                    Dim objConsultBll As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL()
                    Dim svcqry As ServiceEntryDto = New Cylaza.Sysatro.CAS.Core.ServiceEntryDto()
                    Dim objEmrAppBll As New Cylaza.Sysatro.CAS.Domain.EMRAppBLL
                    ' Single quotes are doubled before the serial number reaches the data layer;
                    ' ipNo gets the same treatment at every call that passes it on.
                    svcqry.ServiceSlno = previousServiceEntryDetailsListRequest.serviceSlNo.Replace("'", "''")
                    Dim svQryBll As New Cylaza.Sysatro.CAS.Domain.ServiceEntryBLL
                    Dim svqryDtAll As New DataTable
                    Dim dtSvPatAdmind As New DataTable
                    Dim dtPreSvAll As New DataTable
                    Dim strEntryType As String = ""
                    ' The patient's service type decides which query and column layout are used:
                    ' "Y" selects the equipment branch, and any other value, including empty,
                    ' selects the multiple-service branch. The matching label is echoed back as
                    ' entryType.
                    Dim strEntryMode As String = objEmrAppBll.GetServiceTypeOfPatient(previousServiceEntryDetailsListRequest.ipNo.Replace("'", "''"), previousServiceEntryDetailsListRequest.serviceSlNo.Replace("'", "''"))
                    If strEntryMode = "Y" Then
                        strEntryType = "Equipment"
                    Else
                        strEntryType = "Multiple"
                    End If
                    If strEntryMode <> "Y" Then
                        ' Two-pass lookup, first pass: query by the requested serial number only
                        ' to learn the service header values (ServiceNo, IpNo, FinYear) of the
                        ' entry it belongs to.
                        svqryDtAll = svQryBll.GetInfoOnMultiServiceEntry(svcqry, "N", "")
                        If svqryDtAll.Rows.Count > 0 Then
                            ' Each header field falls back to an empty string when the column is
                            ' DBNull; if no row matched at all, these fields keep whatever the new
                            ' ServiceEntryDto held.
                            svcqry.ServiceNo = IIf(Not IsDBNull(svqryDtAll.Rows(0).Item("ServiceNo")), svqryDtAll.Rows(0).Item("ServiceNo"), "")
                            svcqry.IP_No = If(Not IsDBNull(svqryDtAll.Rows(0).Item("IpNo")), svqryDtAll.Rows(0).Item("IpNo"), "")
                            svcqry.Service_FinYear = If(Not IsDBNull(svqryDtAll.Rows(0).Item("FinYear")), svqryDtAll.Rows(0).Item("FinYear"), "")
                        End If
                        ' The serial number is cleared so the second query matches on the header
                        ' values found above and returns every line of that service entry, not
                        ' just the one serial.
                        svcqry.ServiceSlno = ""
                        ' The first result is disposed before the variable is reused for the full
                        ' result set.
                        svqryDtAll.Dispose()
                        svqryDtAll = svQryBll.GetInfoOnMultiServiceEntry(svcqry, "N")
                        ' Admission details are loaded once; their IPD_VERIFIEDUPTO value is
                        ' compared with each row's service date below to set ItemValidated.
                        dtSvPatAdmind = objConsultBll.Get_IPAdmissDetails(previousServiceEntryDetailsListRequest.ipNo.Replace("'", "''"))
                        If svqryDtAll.Rows.Count > 0 Then
                            ' Columns are added by name only, so each one is a String column.
                            ' Numbers and dates assigned below are stored as text, and this is why
                            ' formatted values keep their exact decimal places.
                            dtPreSvAll.Columns.Add("Slno")
                            dtPreSvAll.Columns.Add("ItemSlno")
                            dtPreSvAll.Columns.Add("ServiceNo")
                            dtPreSvAll.Columns.Add("ServiceSlno")
                            dtPreSvAll.Columns.Add("Procedure")
                            dtPreSvAll.Columns.Add("ProcedureCode")
                            dtPreSvAll.Columns.Add("Doctor")
                            dtPreSvAll.Columns.Add("DoctorCode")
                            dtPreSvAll.Columns.Add("Unit")
                            dtPreSvAll.Columns.Add("preQty")
                            dtPreSvAll.Columns.Add("Rate")
                            dtPreSvAll.Columns.Add("Discount")
                            dtPreSvAll.Columns.Add("Concession")
                            dtPreSvAll.Columns.Add("Amount")
                            dtPreSvAll.Columns.Add("Insured")
                            dtPreSvAll.Columns.Add("pk")
                            dtPreSvAll.Columns.Add("pkRate")
                            dtPreSvAll.Columns.Add("Copay")
                            dtPreSvAll.Columns.Add("Co%")
                            dtPreSvAll.Columns.Add("authority")
                            dtPreSvAll.Columns.Add("authorityCode")
                            dtPreSvAll.Columns.Add("category")
                            dtPreSvAll.Columns.Add("categCode")
                            dtPreSvAll.Columns.Add("ServiceCancel")
                            dtPreSvAll.Columns.Add("PrevDiscAmount")
                            dtPreSvAll.Columns.Add("ItemValidated")
                            dtPreSvAll.Columns.Add("ProcRateEdit")
                            dtPreSvAll.Columns.Add("TaxDesc")
                            dtPreSvAll.Columns.Add("TaxPerValue")
                            dtPreSvAll.Columns.Add("TaxPerAmount")
                            dtPreSvAll.Columns.Add("PatPayTax")
                            dtPreSvAll.Columns.Add("CusPayTax")
                            dtPreSvAll.Columns.Add("TaxCode")
                            dtPreSvAll.Columns.Add("TaxSplit")
                            Dim dread As DataTableReader = svqryDtAll.CreateDataReader()
                            Dim I As Integer = 1
                            ' Running totals across all rows: net amount after discount, total
                            ' tax, and copay. Each is accumulated inside the loop.
                            Dim dSvAmount As Double = 0.0
                            Dim dDiscAllAmount As Double = 0.0
                            Dim dSGCGAmount As Double = 0.0
                            Dim dSvTaxSplit As Double = 0.0
                            Dim dSvTaxPer As Double = 0.0
                            Dim dSvSplitTaxPer As Double = 0.0
                            Dim dCopayAmount As Double = 0.0
                            While dread.Read()
                                Dim dr As DataRow = dtPreSvAll.NewRow()
                                dr.Item("Slno") = I
                                dr.Item("ItemSlno") = I
                                dr.Item("ServiceNo") = dread.Item("ServiceNo")
                                dr.Item("ServiceSlno") = dread.Item("ServSlno")
                                dr.Item("Procedure") = dread.Item("ProDesc")
                                dr.Item("ProcedureCode") = dread.Item("ProCode")
                                dr.Item("Doctor") = dread.Item("DoctorName")
                                dr.Item("DoctorCode") = dread.Item("DocCode")
                                dr.Item("Unit") = dread.Item("Unit")
                                ' FormatNumber with GroupDigits set to TriState.False gives a
                                ' fixed number of decimals without thousands separators. For
                                ' example, 1500.5 with 2 digits becomes "1500.50".
                                dr.Item("Rate") = FormatNumber(dread.Item("Rate"), iRateDecDigit, , , TriState.False)
                                ' The Discount column takes the discount percentage (DisPer),
                                ' while Concession and PrevDiscAmount below take the discount
                                ' amount (DisAmt).
                                dr.Item("Discount") = dread.Item("DisPer")
                                ' Gross line value is units times rate. For example, Unit 2 and
                                ' Rate 150 give 300; with DisAmt 30, Amount becomes "270.00" at 2
                                ' decimals.
                                dSvAmount = Convert.ToDouble(dread.Item("Unit")) * Convert.ToDouble(dread.Item("Rate"))
                                dr.Item("Concession") = FormatNumber(dread.Item("DisAmt"), iRateDecDigit, , , TriState.False)
                                dr.Item("PrevDiscAmount") = FormatNumber(dread.Item("DisAmt"), iRateDecDigit, , , TriState.False)
                                dr.Item("Amount") = FormatNumber(dSvAmount - Val(dread.Item("DisAmt")), iRateDecDigit, , , TriState.False)
                                dDiscAllAmount = dDiscAllAmount + dSvAmount - Convert.ToDouble(dread.Item("DisAmt"))
                                ' TaxSplit expresses the split tax percentage as a share of the
                                ' total tax percentage. For example, TAXSPLITPER 9 with SVN_TAXPER
                                ' 18 gives (9 * 100) / 18 = 50. A zero or negative split
                                ' percentage gives 0.
                                dSvSplitTaxPer = Convert.ToDouble(dread.Item("TAXSPLITPER"))
                                dSvTaxPer = Convert.ToDouble(dread.Item("SVN_TAXPER"))
                                If dSvSplitTaxPer <> 0 Then
                                    If dSvSplitTaxPer > 0 Then
                                        dSvTaxSplit = (dSvSplitTaxPer * 100) / dSvTaxPer
                                    Else
                                        dSvTaxSplit = 0.0
                                    End If
                                Else
                                    dSvTaxSplit = 0.0
                                End If
                                ' TaxSplit is later passed, together with the formatted
                                ' TaxPerAmount, to FillTaxGstRate to produce the SGST and CGST
                                ' figures for the response.
                                dr.Item("TaxSplit") = dSvTaxSplit
                                ' Copay and total tax are summed from the raw columns, before any
                                ' formatting.
                                dCopayAmount = dCopayAmount + Convert.ToDouble(dread.Item("CoPayAmt"))
                                dSGCGAmount = dSGCGAmount + Convert.ToDouble(dread.Item("SVN_TOTTAX"))
                                dr.Item("Insured") = dread.Item("RPCInsur")
                                dr.Item("pk") = dread.Item("PKCODE")
                                ' Package rows, meaning those with a non-null, non-empty PKCODE,
                                ' carry their raw Rate and Unit as pkRate and preQty. Other rows
                                ' get empty strings, so both package fields arrive empty in the
                                ' response.
                                If Not IsDBNull(dread.Item("PKCODE")) Then
                                    If dread.Item("PKCODE") <> "" Then
                                        dr.Item("pkRate") = dread.Item("Rate")
                                        dr.Item("preQty") = dread.Item("Unit")
                                    Else
                                        dr.Item("pkRate") = ""
                                        dr.Item("preQty") = ""
                                    End If
                                Else
                                    dr.Item("pkRate") = ""
                                    dr.Item("preQty") = ""
                                End If
                                ' Copay columns are set only when RPCInsur is not DBNull. "Y"
                                ' copies the formatted copay percentage and amount, and any other
                                ' value writes a formatted zero. A DBNull flag leaves both columns
                                ' DBNull, which the later & "" mapping turns into empty strings.
                                If Not IsDBNull(dread.Item("RPCInsur")) Then
                                    If dread.Item("RPCInsur") = "Y" Then
                                        dr.Item("Co%") = FormatNumber(dread.Item("COPAYPER"), iRateDecDigit, , , TriState.False)
                                        dr.Item("Copay") = FormatNumber(dread.Item("CoPayAmt"), iRateDecDigit, , , TriState.False)
                                    Else
                                        dr.Item("Co%") = FormatNumber(0, iRateDecDigit, , , TriState.False)
                                        dr.Item("Copay") = FormatNumber(0, iRateDecDigit, , , TriState.False)
                                    End If
                                End If
                                dr.Item("authority") = dread.Item("authority")
                                dr.Item("authorityCode") = dread.Item("DaCode")
                                dr.Item("category") = dread.Item("DisCategory")
                                dr.Item("categCode") = dread.Item("DcCode")
                                dr.Item("ServiceCancel") = dread.Item("ServiceCancel")
                                dr.Item("ProcRateEdit") = dread.Item("PDC_RATEDIT")
                                dr.Item("TaxDesc") = dread.Item("TXC_DESC")
                                dr.Item("TaxPerValue") = dread.Item("SVN_TAXPER")
                                ' The tax amount is formatted to the hospital's decimal setting,
                                ' while the tax percentage and the patient and customer tax shares
                                ' are copied unformatted.
                                dr.Item("TaxPerAmount") = FormatNumber(dread.Item("SVN_TOTTAX"), iRateDecDigit, , , TriState.False)
                                dr.Item("PatPayTax") = dread.Item("SVN_TOTTAXCH")
                                dr.Item("CusPayTax") = dread.Item("SVN_TOTTAXCR")
                                dr.Item("TaxCode") = dread.Item("SVC_TAXCODE")


                                ' The nursing-station parameters are looked up from the outlet
                                ' code for this IP number; the result depends only on ipNo, so
                                ' every row sees the same BlockBillAfterverify setting.
                                Dim ns As New NurseStationDto
                                Dim objNurseStationBll As New NurseStationBLL()
                                ns = objNurseStationBll.GetNurseParam(objNurseBLL.GetOutLetCode(previousServiceEntryDetailsListRequest.ipNo.Replace("'", "''")))
                                ' Only when the block-after-verify setting is on is a row marked
                                ' "Y": it needs admission details, a non-null service date and a
                                ' non-null verified-up-to date. Every other combination gives "N".
                                If ns.BlockBillAfterverify = True Then
                                    If dtSvPatAdmind IsNot Nothing AndAlso dtSvPatAdmind.Rows.Count > 0 And Not IsDBNull(dread.Item("ServDate")) Then
                                        If Not IsDBNull(dtSvPatAdmind.Rows(0).Item("IPD_VERIFIEDUPTO")) Then
                                            Dim dt As Date = dread.Item("ServDate")
                                            Dim dt1 As Date = dtSvPatAdmind.Rows(0).Item("IPD_VERIFIEDUPTO")
                                            ' The comparison uses full date-time values, so a
                                            ' service later on the same calendar day than the
                                            ' verified-up-to time still gets "N". A service at or
                                            ' before that moment gets "Y".
                                            If dt <= dt1 Then
                                                dr.Item("ItemValidated") = "Y"
                                            Else
                                                dr.Item("ItemValidated") = "N"
                                            End If
                                        Else
                                            dr.Item("ItemValidated") = "N"
                                        End If
                                    Else
                                        dr.Item("ItemValidated") = "N"
                                    End If
                                Else
                                    dr.Item("ItemValidated") = "N"
                                End If
                                ' The row is added only after every column is set, so a conversion
                                ' failure in any field stops the loop and ends in the catch block
                                ' with no partial response data.
                                dtPreSvAll.Rows.Add(dr)
                                I = I + 1
                            End While
                        End If
                    Else
                        ' The equipment branch loads admission details first, then repeats the
                        ' two-pass lookup through the equipment query.
                        dtSvPatAdmind = objConsultBll.Get_IPAdmissDetails(previousServiceEntryDetailsListRequest.ipNo.Replace("'", "''"))
                        svqryDtAll = svQryBll.GetInfoOnEquipServiceEntry(svcqry, "N")
                        If svqryDtAll.Rows.Count > 0 Then
                        ' The header values are taken from the first matching row. Here IpNo and
                        ' FinYear are assigned directly without a DBNull fallback, unlike the
                        ' multiple-service branch.
                        svcqry.ServiceNo = IIf(Not IsDBNull(svqryDtAll.Rows(0).Item("ServiceNo")), svqryDtAll.Rows(0).Item("ServiceNo"), "")
                        ' The serial number is cleared only when a row was found; if none matched,
                        ' the second call runs with the original serial number and the same
                        ' criteria as the first.
                        svcqry.ServiceSlno = ""
                        svcqry.IP_No = svqryDtAll.Rows(0).Item("IpNo")
                        svcqry.Service_FinYear = svqryDtAll.Rows(0).Item("FinYear")
                        End If
                        svqryDtAll.Dispose()
                        svqryDtAll = svQryBll.GetInfoOnEquipServiceEntry(svcqry, "N")
                        If svqryDtAll.Rows.Count > 0 Then
                            ' Equipment rows use their own column layout, with ServiceId instead
                            ' of ServiceNo and ItemVerified instead of ItemValidated. The mapping
                            ' below must read these exact names.
                            dtPreSvAll.Columns.Add("Slno")
                            dtPreSvAll.Columns.Add("ServiceId")
                            dtPreSvAll.Columns.Add("ServiceSlno")
                            dtPreSvAll.Columns.Add("ItemSlno")
                            dtPreSvAll.Columns.Add("Procedure")
                            dtPreSvAll.Columns.Add("ProcedureCode")
                            dtPreSvAll.Columns.Add("FromDate")
                            dtPreSvAll.Columns.Add("ToDate")
                            dtPreSvAll.Columns.Add("Qty")
                            dtPreSvAll.Columns.Add("preQty")
                            dtPreSvAll.Columns.Add("Doctor")
                            dtPreSvAll.Columns.Add("DoctorCode")
                            dtPreSvAll.Columns.Add("Equipment")
                            dtPreSvAll.Columns.Add("Equipcode")
                            dtPreSvAll.Columns.Add("Hrly")
                            dtPreSvAll.Columns.Add("MinHr")
                            dtPreSvAll.Columns.Add("HrlyRate")
                            dtPreSvAll.Columns.Add("HrlyRateDisc")
                            dtPreSvAll.Columns.Add("Insured")
                            dtPreSvAll.Columns.Add("pk")
                            dtPreSvAll.Columns.Add("pkRate")
                            dtPreSvAll.Columns.Add("PatInsured")
                            dtPreSvAll.Columns.Add("Cancel")
                            dtPreSvAll.Columns.Add("ItemVerified")
                            Dim dread As DataTableReader = svqryDtAll.CreateDataReader()
                            Dim I As Integer = 1
                            Dim dSvFromDt As New Date
                            Dim dSvToDt As New Date
                            While dread.Read()
                                Dim dr As DataRow = dtPreSvAll.NewRow()
                                dr.Item("Slno") = I
                                ' ServiceId holds the service number; it is mapped to serviceNo in
                                ' the response.
                                dr.Item("ServiceId") = dread.Item("ServiceNo")
                                dr.Item("ServiceSlno") = dread.Item("ServiceSlno")
                                dr.Item("ItemSlno") = I
                                dr.Item("Procedure") = dread.Item("ProcedureDesc")
                                dr.Item("ProcedureCode") = dread.Item("ProcedureCode")
                                ' Dates and times are copied as stored and become text in the
                                ' String columns, so their format follows the default conversion
                                ' of the values read.
                                dr.Item("FromDate") = dread.Item("FromDate")
                                dr.Item("ToDate") = dread.Item("ToDate")
                                dr.Item("Qty") = dread.Item("Qty")
                                dr.Item("Doctor") = dread.Item("DoctorName")
                                dr.Item("DoctorCode") = dread.Item("DoctorCode")
                                dr.Item("Equipment") = dread.Item("Equipment")
                                dr.Item("Equipcode") = dread.Item("Equipcode")
                                dr.Item("Hrly") = dread.Item("Hrly")
                                dr.Item("MinHr") = dread.Item("MinHr")
                                dr.Item("HrlyRate") = dread.Item("HrlyRate")
                                dr.Item("HrlyRateDisc") = dread.Item("HrlyRateDisc")
                                dr.Item("Insured") = dread.Item("RPCInsured")
                                dr.Item("pk") = dread.Item("PKCODE")
                                If Not IsDBNull(dread.Item("PKCODE")) Then
                                    If dread.Item("PKCODE") <> "" Then
                                        ' For equipment package rows, the hourly rate serves as
                                        ' the package rate and Qty as the previous quantity;
                                        ' non-package rows get empty strings, as in the other
                                        ' branch.
                                        dr.Item("pkRate") = dread.Item("HrlyRate")
                                        dr.Item("preQty") = dread.Item("Qty")
                                    Else
                                        dr.Item("pkRate") = ""
                                        dr.Item("preQty") = ""
                                    End If
                                Else
                                    dr.Item("pkRate") = ""
                                    dr.Item("preQty") = ""
                                End If
                                ' Insured and PatInsured are both filled from RPCInsured, so the
                                ' response carries the same value in insured and patientInsured.
                                dr.Item("PatInsured") = dread.Item("RPCInsured")
                                ' ServiceStatus is stored under Cancel and reaches the response as
                                ' serviceStatus.
                                dr.Item("Cancel") = dread.Item("ServiceStatus")
                                Dim ns As New NurseStationDto
                                Dim objNurseStationBll As New NurseStationBLL()
                                ' This is the same outlet-based nursing-station lookup as in the
                                ' multiple-service branch; the resulting flag decides whether
                                ' ItemVerified can ever be "Y".
                                ns = objNurseStationBll.GetNurseParam(objNurseBLL.GetOutLetCode(previousServiceEntryDetailsListRequest.ipNo.Replace("'", "''")))
                                If ns.BlockBillAfterverify = True Then
                                    ' The equipment query supplies the service date as SVD_DATE
                                    ' rather than ServDate; otherwise the verification rule is the
                                    ' same as in the other branch.
                                    If dtSvPatAdmind IsNot Nothing AndAlso dtSvPatAdmind.Rows.Count > 0 And Not IsDBNull(dread.Item("SVD_DATE")) Then
                                        If Not IsDBNull(dtSvPatAdmind.Rows(0).Item("IPD_VERIFIEDUPTO")) Then
                                            Dim dt As Date = dread.Item("SVD_DATE")
                                            Dim dt1 As Date = dtSvPatAdmind.Rows(0).Item("IPD_VERIFIEDUPTO")
                                            If dt <= dt1 Then
                                                dr.Item("ItemVerified") = "Y"
                                            Else
                                                dr.Item("ItemVerified") = "N"
                                            End If
                                        Else
                                            dr.Item("ItemVerified") = "N"
                                        End If
                                    Else
                                        dr.Item("ItemVerified") = "N"
                                    End If
                                Else
                                    dr.Item("ItemVerified") = "N"
                                End If
                                ' The row is appended, and the running number advances so Slno and
                                ' ItemSlno stay consecutive from 1.
                                dtPreSvAll.Rows.Add(dr)
                                I = I + 1
                            End While
                        End If
                    End If
                    ' With no rows, restaurantListDetail stays the empty table created at the
                    ' start, so the mapping below produces an empty list.
                    If dtPreSvAll.Rows.Count > 0 Then
                        restaurantListDetail = dtPreSvAll
                    End If
                    If IsNothing(restaurantListDetail) Then
                        previousServiceEntryDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousServiceEntryDetailsListResponse
                    Else
                        ' The list is created even when there are no rows, so a successful
                        ' response carries an empty list. ipNo and entryType are set only inside
                        ' the loop, so with no rows they stay unset.
                        previousServiceEntryDetailsListResponse.data.serviceEntryListDetails = New List(Of ServiceEntryListDetails)
                        If restaurantListDetail.Rows.Count > 0 Then
                            For Each row As DataRow In restaurantListDetail.Rows
                                ' The branch must match the one that built the table, because each
                                ' layout has columns the other lacks and reading a missing column
                                ' throws.
                                If strEntryMode <> "Y" Then
                                    ' Multiple-service mapping. Each value goes through & "" so
                                    ' that DBNull becomes an empty string, equipment-only fields
                                    ' are sent as empty strings, and SGST and CGST are derived by
                                    ' FillTaxGstRate from the tax split and tax amount strings.
                                    previousServiceEntryDetailsListResponse.data.serviceEntryListDetails.Add(New ServiceEntryListDetails() With {
                                                                                            .amount = row.Item("Amount") & "",
                                                                                            .discountAuthority = row.Item("authority") & "",
                                                                                            .discountAuthorityCode = row.Item("authorityCode") & "",
                                                                                            .discountCategory = row.Item("category") & "",
                                                                                            .discountCategoryCode = row.Item("categCode") & "",
                                                                                            .concession = row.Item("Concession") & "",
                                                                                            .copayAmount = row.Item("Copay") & "",
                                                                                            .copayPercentage = row.Item("Co%") & "",
                                                                                            .customerPayTax = row.Item("CusPayTax") & "",
                                                                                            .discountAmount = row.Item("Discount") & "",
                                                                                            .doctorCode = row.Item("DoctorCode") & "",
                                                                                            .doctorName = row.Item("Doctor") & "",
                                                                                            .insured = row.Item("Insured") & "",
                                                                                            .itemSlNo = row.Item("ItemSlno") & "",
                                                                                            .itemValidated = row.Item("ItemValidated") & "",
                                                                                            .package = row.Item("pk") & "",
                                                                                            .packageRate = row.Item("pkRate") & "",
                                                                                            .patientPayTax = row.Item("PatPayTax") & "",
                                                                                            .previousDiscountAmount = row.Item("PrevDiscAmount") & "",
                                                                                            .previousQuantity = row.Item("preQty") & "",
                                                                                            .procedureCode = row.Item("ProcedureCode") & "",
                                                                                            .procedureDescription = row.Item("Procedure") & "",
                                                                                            .rate = row.Item("Rate") & "",
                                                                                            .rateEdit = row.Item("ProcRateEdit") & "",
                                                                                            .serviceStatus = row.Item("ServiceCancel") & "",
                                                                                            .serviceNo = row.Item("ServiceNo") & "",
                                                                                            .serviceSlNo = row.Item("ServiceSlno") & "",
                                                                                            .slNo = row.Item("Slno") & "",
                                                                                            .taxCode = row.Item("TaxCode") & "",
                                                                                            .taxName = row.Item("TaxDesc") & "",
                                                                                            .taxPercentage = row.Item("TaxPerValue") & "",
                                                                                            .taxAmount = row.Item("TaxPerAmount") & "",
                                                                                            .taxSplit = row.Item("TaxSplit") & "",
                                                                                            .unit = row.Item("Unit") & "",
                                                                                            .fromDate = "",
                                                                                            .toDate = "",
                                                                                            .quantity = "",
                                                                                            .equipment = "",
                                                                                            .equipmentCode = "",
                                                                                            .hour = "",
                                                                                            .minimumHour = "",
                                                                                            .hourlyRate = "",
                                                                                            .hourlyRateDiscount = "",
                                                                                            .patientInsured = "",
                                                                                            .taxSgst = FillTaxGstRate(row.Item("TaxSplit") & "", row.Item("TaxPerAmount") & "", "TaxSGST"),
                                                                                            .taxCgst = FillTaxGstRate(row.Item("TaxSplit") & "", row.Item("TaxPerAmount") & "", "TaxCGST")})
                                    ' ipNo and entryType are reassigned on every row with the same
                                    ' values; they take the request's IP number and the label
                                    ' chosen from the service type.
                                    previousServiceEntryDetailsListResponse.data.ipNo = previousServiceEntryDetailsListRequest.ipNo
                                    previousServiceEntryDetailsListResponse.data.entryType = strEntryType
                                Else
                                    ' Equipment mapping: billing and tax fields are sent empty,
                                    ' and itemValidated takes the ItemVerified column. Dates,
                                    ' quantity, equipment and hourly fields come from the
                                    ' equipment layout.
                                    previousServiceEntryDetailsListResponse.data.serviceEntryListDetails.Add(New ServiceEntryListDetails() With {
                                                                                           .amount = "",
                                                                                           .discountAuthority = "",
                                                                                           .discountAuthorityCode = "",
                                                                                           .discountCategory = "",
                                                                                           .discountCategoryCode = "",
                                                                                           .concession = "",
                                                                                           .copayAmount = "",
                                                                                           .copayPercentage = "",
                                                                                           .customerPayTax = "",
                                                                                           .discountAmount = "",
                                                                                           .doctorCode = row.Item("DoctorCode") & "",
                                                                                           .doctorName = row.Item("Doctor") & "",
                                                                                           .insured = row.Item("Insured") & "",
                                                                                           .itemSlNo = row.Item("ItemSlno") & "",
                                                                                           .itemValidated = row.Item("ItemVerified") & "",
                                                                                           .package = row.Item("pk") & "",
                                                                                           .packageRate = row.Item("pkRate") & "",
                                                                                           .patientPayTax = "",
                                                                                           .previousDiscountAmount = "",
                                                                                           .previousQuantity = row.Item("preQty") & "",
                                                                                           .procedureCode = row.Item("ProcedureCode") & "",
                                                                                           .procedureDescription = row.Item("Procedure") & "",
                                                                                           .rate = "",
                                                                                           .rateEdit = "",
                                                                                           .serviceStatus = row.Item("Cancel") & "",
                                                                                           .serviceNo = row.Item("ServiceId") & "",
                                                                                           .serviceSlNo = row.Item("ServiceSlno") & "",
                                                                                           .slNo = row.Item("Slno") & "",
                                                                                           .taxCode = "",
                                                                                           .taxName = "",
                                                                                           .taxPercentage = "",
                                                                                           .taxAmount = "",
                                                                                           .taxSplit = "",
                                                                                           .unit = "",
                                                                                           .fromDate = row.Item("FromDate") & "",
                                                                                           .toDate = row.Item("ToDate") & "",
                                                                                           .quantity = row.Item("Qty") & "",
                                                                                           .equipment = row.Item("Equipment") & "",
                                                                                           .equipmentCode = row.Item("Equipcode") & "",
                                                                                           .hour = row.Item("Hrly") & "",
                                                                                           .minimumHour = row.Item("MinHr") & "",
                                                                                           .hourlyRate = row.Item("HrlyRate") & "",
                                                                                           .hourlyRateDiscount = row.Item("HrlyRateDisc") & "",
                                                                                           .patientInsured = row.Item("PatInsured") & "",
                                                                                           .taxSgst = "",
                                                                                           .taxCgst = ""})
                                    previousServiceEntryDetailsListResponse.data.ipNo = previousServiceEntryDetailsListRequest.ipNo
                                    previousServiceEntryDetailsListResponse.data.entryType = strEntryType
                                End If
                            Next
                        End If
                    End If
                    ' Success is set only after mapping finishes; errorinfo is cleared so a
                    ' successful response carries no error object.
                    previousServiceEntryDetailsListResponse.success = True
                    previousServiceEntryDetailsListResponse.errorinfo = Nothing
                    ' Only successful calls reach this logging step; the API name and route
                    ' description identify the endpoint in the transaction log.
                    objMobileAppLog = New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    objMobileAppLog.APINAME = "GetPreviousServiceEntryDetailsList"
                    objMobileAppLog.DO_CODE = ""
                    objMobileAppLog.MH_CODE = ""
                    objMobileAppLog.DESCRIPTION = "/v1/inpatient/previous_service_entry_details_list"
                    ' All request headers except userToken, matched case-insensitively, are
                    ' serialized as a JSON object of name to value, so the token itself is not
                    ' written to the log.
                    strHdrString = JsonConvert.SerializeObject(hrequest.Headers.AllKeys.Where(Function(hdr) Not String.Equals(hdr, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(hdr) hdr, Function(hdr) hrequest.Headers(hdr)))
                    With objMobileAppLog
                        .headerData = strHdrString
                    End With
                    ' Logging runs before the return; an exception here falls into the catch block
                    ' and turns the response into a failure.
                    MobileapptransactioLog(objMobileAppLog)
                    Return previousServiceEntryDetailsListResponse
                Else
                    ' When authentication fails, success is left unset and data remains the empty
                    ' wrapper created earlier.
                    previousServiceEntryDetailsListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return previousServiceEntryDetailsListResponse
                End If
            Catch ex As Exception
                ' A specific error set before a Throw, such as the input checks, is kept; any
                ' other exception gets the generic InternalServerError.
                If IsNothing(previousServiceEntryDetailsListResponse.errorinfo) OrElse IsNothing(previousServiceEntryDetailsListResponse.errorinfo.message) Then

                    previousServiceEntryDetailsListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousServiceEntryDetailsListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                previousServiceEntryDetailsListResponse.success = False
                ' On failure the data is dropped entirely, so callers get no partial list;
                ' apiVersion is set again so every error response still carries it.
                previousServiceEntryDetailsListResponse.data = Nothing
                ' The log line is built from the declaring type and method name through
                ' reflection, plus the exception message and the raw request URL, and the
                ' exception object is passed along.
                gen.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " " + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' This is reached only after the catch block, because every path through the Try
            ' returns on its own.
            Return previousServiceEntryDetailsListResponse
        End Function
    End Class
End Namespace

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Web
Imports System.Data.SqlTypes
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection.MethodBase
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports Newtonsoft.Json
Imports System.ServiceModel.Web
Imports System.Net
Imports System.Security.Cryptography
Imports paytm
Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web.Security.AntiXss.AntiXssEncoder
Imports Cylaza.Sysatro.CAS.Domain.NumberToEnglish

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region " EnumVar Get Methods "
        ''' <summary>
        ''' Returns the service entries already recorded against an inpatient admission, as either
        ''' equipment rows or non-equipment rows, for a caller whose token checks out. Request
        ''' headers supply the user token and id, and ValidateUserToken gates everything else. The
        ''' input checks then build a ServiceEntryDto from the IP number, the outlet code looked up
        ''' for it, and an equipment flag. ServiceEntryBLL.ListAllServiceEntry returns a DataTable
        ''' whose rows are copied column by column into ServiceEntryList items as strings. Success
        ''' is written to the mobile transaction log with credentials masked; validation failures
        ''' throw, so the shared catch block builds the failure response.
        ''' </summary>
        Public Function GetPreviousServiceEntryList(ByVal previousServiceEntryListRequest As PreviousServiceEntryListRequest) As PreviousServiceEntryListResponse Implements IEmrAPI.GetPreviousServiceEntryList
            Dim previousServiceEntryListResponse = New PreviousServiceEntryListResponse()
            Dim mobappSettings As New MobAppSettingsBLL()
            Dim common As New GenFunction()
            Dim result As Boolean = False
            Dim dtServiceEntry As New DataTable()
            Try
                ' Takes the raw HTTP request of the current WCF operation. The anonymous wrapper
                ' keeps it reachable for the header dump in the logging step, so this has to run
                ' inside a service call, where OperationContext.Current is set.
                Dim obj = New With {.request = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)}
                Dim _userToken As String = obj.request.Headers("userToken")
                Dim _userId As String = obj.request.Headers("userId")
                Dim _userType As String = obj.request.Headers("userType")
                ' Absent headers become empty strings, so ValidateUserToken receives non-null
                ' values; a missing userType defaults to "D".
                If IsNothing(_userToken) Then
                    _userToken = ""
                End If
                If IsNothing(_userId) Then
                    _userId = ""
                End If
                If IsNothing(_userType) Then
                    _userType = "D"
                End If
                ' The version and an empty data wrapper are set before authentication, so the
                ' authentication-failure response still carries both.
                previousServiceEntryListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                previousServiceEntryListResponse.data = New PreviousServiceEntryListWrap
                ' Every later step, including the input checks, runs only when the token matches
                ' the user id. Otherwise the Else branch returns an authentication error without
                ' writing the transaction log.
                If ValidateUserToken(_userToken, _userId) Then

                    Dim bll As New ServiceEntryBLL
                    Dim serviceEntry As New ServiceEntryDto
                    Dim bll1 As New IPNursingNotesBLL

                    ' The three checks run in order and the first failure wins. Each stores its
                    ' error on the response and throws its message, and the catch block keeps that
                    ' error because its message is set.
                    If String.IsNullOrEmpty(previousServiceEntryListRequest.ipNo) Then
                        previousServiceEntryListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP No")
                        Throw New Exception(previousServiceEntryListResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(previousServiceEntryListRequest.type) Then
                        previousServiceEntryListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Type")
                        Throw New Exception(previousServiceEntryListResponse.errorinfo.message)
                    End If

                    ' Only the two type values are accepted. Any other value fails with the same
                    ' Invalid Type message used for an empty type, so the caller cannot tell the
                    ' two cases apart.
                    If Not (previousServiceEntryListRequest.type = "Equipment" Or previousServiceEntryListRequest.type = "Multiple") Then
                        previousServiceEntryListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Type")
                        Throw New Exception(previousServiceEntryListResponse.errorinfo.message)
                    End If

                    ' Each single quote in the IP number is doubled, so "12'3" is stored as
                    ' "12''3". The same doubled text is passed to the outlet lookup.
                    serviceEntry.IP_No = previousServiceEntryListRequest.ipNo.Replace("'", "''")
                    ' The outlet code comes from the IP number through the nursing-notes layer,
                    ' not from the request.
                    serviceEntry.OU_Code = bll1.GetOutLetCode(previousServiceEntryListRequest.ipNo.Replace("'", "''"))
                    ' Equipment maps to Service_Equip "Y" and Multiple to "N". The same type test
                    ' later decides which columns are copied.
                    If previousServiceEntryListRequest.type = "Equipment" Then
                        serviceEntry.Service_Equip = "Y"
                    Else
                        serviceEntry.Service_Equip = "N"
                    End If

                    ' The four literal arguments are fixed for this endpoint; only the DTO fields
                    ' set above vary with the request.
                    dtServiceEntry = bll.ListAllServiceEntry(serviceEntry, "", "N", "", "")

                    ' A Nothing table is reported as an internal error and returned directly,
                    ' skipping the catch block. No log-file entry is written and success is not
                    ' set on this path.
                    If IsNothing(dtServiceEntry) Then
                        previousServiceEntryListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return previousServiceEntryListResponse
                    Else
                        ' The list is created before the row check, so a query with no rows still
                        ' returns success with an empty list rather than a missing one.
                        previousServiceEntryListResponse.data.serviceEntryList = New List(Of ServiceEntryList)

                        If Not dtServiceEntry.Rows.Count <= 0 Then
                            For Each row As DataRow In dtServiceEntry.Rows
                                ' Equipment rows also copy EQUIPMENT and EQUIPCODE. Each value is
                                ' concatenated with "", so a database null becomes an empty string
                                ' and numbers and dates become text; for example, a SERVAMT of
                                ' 250.5 is sent as "250.5".
                                If previousServiceEntryListRequest.type = "Equipment" Then
                                    previousServiceEntryListResponse.data.serviceEntryList.Add(New ServiceEntryList() With {
                                                                                 .doctorCode = row("DOCCODE") & "",
                                                                                 .doctorName = row("DOCNAME") & "",
                                                                                 .equipment = row("EQUIPMENT") & "",
                                                                                 .equipmentCode = row("EQUIPCODE") & "",
                                                                                 .financialYear = row("FINYEAR") & "",
                                                                                 .ipNo = row("IPNO") & "",
                                                                                 .outletCode = row("OUCODE") & "",
                                                                                 .outletName = row("OUTLETNAME") & "",
                                                                                 .patientId = row("PATIENTNO") & "",
                                                                                 .patientName = row("PATIENTNAME") & "",
                                                                                 .presentOutlet = row("PTPRESENTOUTLET") & "",
                                                                                 .procedureCode = row("PROCCODE") & "",
                                                                                 .procedureDescription = row("PRODESC") & "",
                                                                                 .scheme = row("SCHEME") & "",
                                                                                 .amount = row("SERVAMT") & "",
                                                                                 .serviceDate = row("SERVICEDATE") & "",
                                                                                 .discountAmount = row("SVN_DISAMT") & "",
                                                                                 .serviceNo = row("SERVICENO") & "",
                                                                                 .quantity = row("SERVQTY") & "",
                                                                                 .rate = row("SERVRATE") & "",
                                                                                 .serviceSlNo = row("SERVCSLNO") & "",
                                                                                 .serviceStatus = row("SERVCSTATUS") & "",
                                                                                 .slNo = row("ROWSLNO") & "",
                                                                                 .totalTax = row("TOTTAX") & "",
                                                                                 .userName = row("USERNAME") & ""
                                                                                    })
                                Else
                                    ' Multiple rows leave equipment and equipmentCode empty and
                                    ' never read the EQUIPMENT or EQUIPCODE columns, so the table
                                    ' returned for "N" need not contain them. All other fields
                                    ' match the equipment branch.
                                    previousServiceEntryListResponse.data.serviceEntryList.Add(New ServiceEntryList() With {
                                                                                 .doctorCode = row("DOCCODE") & "",
                                                                                 .doctorName = row("DOCNAME") & "",
                                                                                 .equipment = "",
                                                                                 .equipmentCode = "",
                                                                                 .financialYear = row("FINYEAR") & "",
                                                                                 .ipNo = row("IPNO") & "",
                                                                                 .outletCode = row("OUCODE") & "",
                                                                                 .outletName = row("OUTLETNAME") & "",
                                                                                 .patientId = row("PATIENTNO") & "",
                                                                                 .patientName = row("PATIENTNAME") & "",
                                                                                 .presentOutlet = row("PTPRESENTOUTLET") & "",
                                                                                 .procedureCode = row("PROCCODE") & "",
                                                                                 .procedureDescription = row("PRODESC") & "",
                                                                                 .scheme = row("SCHEME") & "",
                                                                                 .amount = row("SERVAMT") & "",
                                                                                 .serviceDate = row("SERVICEDATE") & "",
                                                                                 .discountAmount = row("SVN_DISAMT") & "",
                                                                                 .serviceNo = row("SERVICENO") & "",
                                                                                 .quantity = row("SERVQTY") & "",
                                                                                 .rate = row("SERVRATE") & "",
                                                                                 .serviceSlNo = row("SERVCSLNO") & "",
                                                                                 .serviceStatus = row("SERVCSTATUS") & "",
                                                                                 .slNo = row("ROWSLNO") & "",
                                                                                 .totalTax = row("TOTTAX") & "",
                                                                                 .userName = row("USERNAME") & ""
                                                                                    })

                                End If

                            Next
                        End If
                        ' Once errorinfo is cleared here, only an exception in the logging steps
                        ' below can put an error back, through the catch block.
                        previousServiceEntryListResponse.success = True
                        previousServiceEntryListResponse.errorinfo = Nothing

                        ' DO_CODE and MH_CODE are left empty for this endpoint, and DESCRIPTION
                        ' holds the route text that identifies the call in the log.
                        Dim mobappTransactionLog As New MobappTransactionLog()
                        mobappTransactionLog.APINAME = "GetPreviousServiceEntryList"
                        mobappTransactionLog.DO_CODE = ""
                        mobappTransactionLog.MH_CODE = ""
                        mobappTransactionLog.DESCRIPTION = "/v1/inpatient/previous_service_entry_list"
                        ' Every request header is serialised to JSON, with the userToken and
                        ' Authorization values (matched case-insensitively) replaced by "***". For
                        ' example: {"userId":"42","userToken":"***"}.
                        Dim headerJSON As String =
                                            JsonConvert.SerializeObject(obj.request.Headers.AllKeys.ToDictionary(Function(k) k,
                                                                    Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "Authorization", StringComparison.OrdinalIgnoreCase), "***", obj.request.Headers(k))))
                        mobappTransactionLog.headerData = headerJSON
                        ' If MobileapptransactioLog throws, the catch block turns this already
                        ' successful response into a failure and clears its data.
                        MobileapptransactioLog(mobappTransactionLog)
                        Return previousServiceEntryListResponse
                    End If
                Else
                    ' The message is the same whether the token was wrong or the headers were
                    ' missing.
                    previousServiceEntryListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return previousServiceEntryListResponse
                End If
            Catch ex As Exception
                ' A validation error set before the throw is kept. Anything else, such as a
                ' database exception, is reported as a generic internal server error without the
                ' exception text.
                If IsNothing(previousServiceEntryListResponse.errorinfo) OrElse IsNothing(previousServiceEntryListResponse.errorinfo.message) Then
                    previousServiceEntryListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                previousServiceEntryListResponse.apiVersion = AssemblyInfo.GetVersionNumber
                previousServiceEntryListResponse.success = False
                ' Data is cleared on every path that reaches here, so a list partly built before
                ' the exception is not returned.
                previousServiceEntryListResponse.data = Nothing
                ' The log entry records the method and class names, the exception message and the
                ' raw request URL, and passes the exception itself. It reads HttpContext.Current,
                ' which must be non-null for this line not to throw.
                common.AddToLogFile("Method : " + GetCurrentMethod().DeclaringType.Name + " : " + GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached only after the catch block, since each path through the Try returns on its
            ' own.
            Return previousServiceEntryListResponse
        End Function
#End Region

    End Class

End Namespace

' Serves an inpatient investigation list over a WCF REST endpoint by reading credentials from the
' HTTP request headers, validating them, and checking that the required request fields are
' present. It then looks up the inpatient consultation for the given admission, patient and
' doctor, and loads that consultation's saved investigations. Each data row is turned into an
' Investigation whose values are all strings, with the doctor's rate-edit setting copied onto
' every item. A successful call writes a transaction log entry. Any exception is handled in one
' catch block, which keeps a specific error if one was set, clears the data and writes to the log
' file.
Imports System.Data.OleDb
Imports System.Linq
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Exception
Imports Cylaza.Sysatro.CAS.Domain
Imports Newtonsoft.Json
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.Common
Imports System.Web.Services
Imports System.Collections.Generic
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Web.UI.WebControls
Imports Razorpay.Api
Imports paytm
Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI


        ''' <summary>
        ''' Returns normally on success and on failed authentication. Validation and processing
        ''' errors are thrown and become a failed response in the catch block.
        ''' </summary>
        Public Function GetInvestigationList(ByVal investigationListRequest As InvestigationListRequest) As InvestigationListResponse Implements IEmrAPI.GetInvestigationList

            Dim investigationListResponse As New InvestigationListResponse

            Dim mobAppSettings As New MobAppSettingsBLL
            Dim genFun = New GenFunction()
            ' Starts as an empty table, so a consultation without a positive key gives a
            ' successful response with an empty investigation list, not an error.
            Dim ipInvestigationList As New DataTable
            Try
                ' Credentials come from the HTTP headers of the current WCF operation, not from
                ' the request body.
                Dim restRequest = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim userToken As String = restRequest.Headers("userToken")
                Dim userId As String = restRequest.Headers("userId")
                Dim userType As String = restRequest.Headers("userType")
                Dim viewType As String = "I"

                ' Missing headers default to empty strings, so token validation receives strings
                ' rather than Nothing; an absent userType falls back to "D".
                If IsNothing(userToken) Then userToken = ""
                If IsNothing(userId) Then userId = ""
                If IsNothing(userType) Then userType = "D"

                ' Set before the authentication check so that error responses also carry the API
                ' version.
                investigationListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                ' Created up front so the list and the other-investigation fields can be assigned
                ' to it later.
                investigationListResponse.data = New InvestigationListWrap

                If ValidateUserToken(userToken, userId) = True Then

                    'Validation
                    If String.IsNullOrEmpty(investigationListRequest.ipNo) Then
                        ' Each check sets errorinfo before throwing. The catch block keeps any
                        ' errorinfo that already has a message, so the client sees "Invalid Ip No"
                        ' and not the generic internal server error.
                        investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New System.Exception(investigationListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(investigationListRequest.patientId) Then
                        investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New System.Exception(investigationListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(investigationListRequest.doCode) Then
                        investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New System.Exception(investigationListResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(investigationListRequest.hospitalCode) Then
                        investigationListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New System.Exception(investigationListResponse.errorinfo.message)
                    End If
                    ' The validation above has already rejected an empty hospitalCode, so both
                    ' blocks run whenever execution reaches this point. The code is stored in the
                    ' session under two key casings.
                    If Not IsNothing(investigationListRequest.hospitalCode) Then
                        HttpContext.Current.Session("hoCode") = investigationListRequest.hospitalCode
                    End If
                    If Not String.IsNullOrEmpty(investigationListRequest.hospitalCode) Then
                        HttpContext.Current.Session("hoCode") = investigationListRequest.hospitalCode
                        HttpContext.Current.Session("HOCODE") = investigationListRequest.hospitalCode
                    End If
                    Dim roomUpdateRateSettings As String = "N"

                    Dim objSettingsBLL As New SettingsBLL
                    ' The boolean setting becomes "Y" or "N" and is copied into every item's
                    ' rateEdit field.
                    Dim EnableProcRateEdit As Boolean = objSettingsBLL.GetDoctorSettings(investigationListRequest.doCode).EnableProcRateEditing
                    If EnableProcRateEdit = True Then
                        roomUpdateRateSettings = "Y"
                    Else
                        roomUpdateRateSettings = "N"
                    End If

                    Dim LoadDate As DateTime = DateTime.Now
                    Dim obj As New IPInvestigationBLL
                    Dim objIPConsultDto As New IPConsultDto
                    Dim IpConsultBLL As New IPConsultBLL
                    ' cvSlNo and trSlNo are passed through without validation, and the current
                    ' time is used as the load date.
                    objIPConsultDto = IpConsultBLL.GetIPConsultation(investigationListRequest.ipNo, investigationListRequest.patientId, investigationListRequest.doCode, LoadDate, investigationListRequest.cvSlNo, investigationListRequest.trSlNo)
                    'Geting Latest Investigations  (iopinv)
                    If objIPConsultDto.OpnKey > 0 Then
                        ' Investigations are loaded only for a positive consultation key.
                        ' Arguments that are left out fall back to the defaults of
                        ' LoadInvestigations.
                        ipInvestigationList = obj.LoadInvestigations(objIPConsultDto.OpnKey, , Nothing, Nothing, Nothing, investigationListRequest.doCode)
                        ' A column added with a DefaultValue fills rows that already exist, so
                        ' every loaded row reads "Saved" in Status.
                        Dim c As New DataColumn()
                        c.ColumnName = "Status"
                        c.DefaultValue = "Saved"
                        ipInvestigationList.Columns.Add(c)
                    End If

                    If IsNothing(ipInvestigationList) Then
                        investigationListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return investigationListResponse
                    End If

                    investigationListResponse.data.investigationList = New List(Of Investigation)

                    For Each dtRow As DataRow In ipInvestigationList.Rows
                        ' Appending "" converts each value to a string and turns DBNull into "".
                        ' For example, a null Rate becomes "" and a rate of 150.5 becomes "150.5".
                        ' If a named column is missing, the lookup throws and the response becomes
                        ' the generic internal error. quantity is always sent empty.
                        investigationListResponse.data.investigationList.Add(New Investigation() With
                                                                  {.pdCode = dtRow("PdCode") & "",
                                                               .description = dtRow("Description") & "",
                                                               .cpt = dtRow("CPT") & "",
                                                               .rate = dtRow("Rate") & "",
                                                               .docName = dtRow("DocName") & "",
                                                               .reqDate = dtRow("ReqDate") & "",
                                                               .remarks = dtRow("Remarks") & "",
                                                               .scheme = dtRow("Scheme") & "",
                                                               .approvalRequired = dtRow("ApprovalRequired") & "",
                                                               .outletCode = dtRow("OutletCode") & "",
                                                               .approvalStatus = dtRow("ApprovalStatus") & "",
                                                               .billed = dtRow("Billed") & "",
                                                               .group = dtRow("Group") & "",
                                                               .type = dtRow("Type") & "",
                                                               .priority = dtRow("Priority") & "",
                                                               .itemSlNo = dtRow("ItemSlno") & "",
                                                               .procName = dtRow("PROCNAME") & "",
                                                               .labStatus = dtRow("LabStatus") & "",
                                                               .ipNo = dtRow("IpNo") & "",
                                                               .isFutureRequest = dtRow("IsFutureRequest") & "",
                                                               .futureDate = dtRow("FutureDate") & "",
                                                               .requestedDate = dtRow("RequestedDate") & "",
                                                               .prSlNo = dtRow("PRSlno") & "",
                                                               .procd_priority = dtRow("PROCD_PRIORITY") & "",
                                                               .reportType = dtRow("REPORTTYPE") & "",
                                                               .orderCheckList = dtRow("pgc_OrderChecklist") & "",
                                                               .checkListMandatory = dtRow("pgc_checklistmandat") & "",
                                                               .rateEdit = roomUpdateRateSettings,
                                                                                                  .quantity = "",
                                                               .radiologyCheckList = New RadiologyCheckList() With
                                                               {.plain = dtRow("plain") & "",
                                                                .ivContrast = dtRow("IvContrast") & "",
                                                                .rectalContrast = dtRow("RectalContrast") & "",
                                                                .oralContrast = dtRow("OralContrast") & "",
                                                                .mannitol = dtRow("Mannitol") & ""}
                                                            })
                    Next

                    ' Taken directly from the consultation DTO, whether or not any investigation
                    ' rows were loaded.
                    investigationListResponse.data.otherInvestigation = objIPConsultDto.IPOthrInvestigation

                    ' errorinfo is cleared so a successful response has no error object.
                    investigationListResponse.success = True
                    investigationListResponse.errorinfo = Nothing

                    'Mobile Transaction log
                    Dim objLog As New MobappTransactionLog
                    ' The log records which API ran, for which doctor and hospital, under a fixed
                    ' route description.
                    objLog.APINAME = "GetInvestigationList"
                    objLog.DO_CODE = investigationListRequest.doCode
                    objLog.MH_CODE = investigationListRequest.hospitalCode
                    objLog.DESCRIPTION = "/v1/inpatient/investigation_list"
                    Dim headerinfo As String
                    ' Request headers other than credential headers are stored as one JSON object
                    ' mapping each header name to its value.
                    Dim excludedHeaders As String() = {"userToken", "Authorization", "Cookie"}
                    ' The excluded names are matched case-insensitively, so "usertoken" or
                    ' "COOKIE" are dropped too. For example, headers userId=12, userToken=abc and
                    ' Accept=application/json are serialized as
                    ' {"userId":"12","Accept":"application/json"}. The keys come from AllKeys, so
                    ' each one is unique and ToDictionary does not fail on duplicates.
                    headerinfo = JsonConvert.SerializeObject(restRequest.Headers.AllKeys.Where(Function(x) Not excludedHeaders.Contains(x, StringComparer.OrdinalIgnoreCase)).ToDictionary(Function(x) x, Function(x) restRequest.Headers(x)))
                    objLog.headerData = headerinfo
                    ' Logging runs before the return. If it throws, the catch block turns the
                    ' response into a failure even though the data was already built.
                    MobileapptransactioLog(objLog)


                    Return investigationListResponse
                Else
                    ' An authentication failure returns directly, so success is never set to True,
                    ' no transaction log entry is written, and no log file entry is made.
                    investigationListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return investigationListResponse
                End If
            Catch ex As Exception
                ' A message set by a validation step survives. Only unexpected exceptions get the
                ' generic internal server error.
                If IsNothing(investigationListResponse.errorinfo) OrElse IsNothing(investigationListResponse.errorinfo.message) Then
                    investigationListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                investigationListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                investigationListResponse.success = False
                ' Data is dropped so that a partly built investigation list is never returned with
                ' a failure.
                investigationListResponse.data = Nothing
                ' The log entry records the declaring class, method name, exception message and
                ' the raw request URL.
                genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " &
                                     MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl &
                                     " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try

            ' Reached only after the catch block, because every path through the try block returns
            ' earlier.
            Return investigationListResponse

        End Function

    End Class
End Namespace

Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.ServiceModel.Channels

Namespace EmrAPI
Partial Public Class EmrAPI : Implements IEmrAPI
    ''' <summary>
    ''' Returns the patient's lab results grouped by calendar day of collection, with one LabResults
    ''' entry for each distinct BMD_COLL value and a print preview link on each entry. Failures come
    ''' back through errorinfo and are not thrown to the caller.
    ''' </summary>
    Public Function GetEMRLabResult(eMRLabResult As EMRLabResult) As EMRLabResultResponse Implements IEmrAPI.GetEMRLabResult
        Dim labResultResponse As New EMRLabResultResponse
        Dim angData As New MobAppSettingsBLL
        Dim gnfunc As New GenFunction
        Dim isValid As Boolean = Nothing
        Dim ldtLabresults As New DataTable
        Dim ldtMobUser As New DataTable
        Dim mnu As New MenuBLL
        Try
            Dim objInfo As New ObjectInfo
            ' The raw HTTP request is taken from the WCF message properties so the custom headers
            ' can be read. The same object supplies the headers written to the transaction log at
            ' the end.
            objInfo.request = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim auth As String = objInfo.request.Headers("userToken")
            Dim userid As String = objInfo.request.Headers("userId")
            Dim usertype As String = objInfo.request.Headers("userType")
            Dim clienttype As String = objInfo.request.Headers("clientType")
            ' An absent token or user ID header becomes an empty string before validation. An
            ' absent userType becomes "D".
            If IsNothing(auth) Then
                auth = ""
            End If
            If IsNothing(userid) Then
                userid = ""
            End If
            If IsNothing(usertype) Then
                usertype = "D"
            End If
            labResultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            ' Only a passing token check reaches the lookup. Otherwise the Else branch returns an
            ' authentication error.
            If ValidateUserToken(auth, userid) Then

                Dim labResultBl = New LabResultBLL
            ' A missing patient ID sets an invalid-input error and then throws. The catch block
            ' finds the message already set and keeps it instead of the generic error.
            If String.IsNullOrEmpty(eMRLabResult.PatientID) Then
                labResultResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid PatientID")
                Throw New Exception(labResultResponse.errorinfo.message)
            End If
                Dim dateFrom As Date
            ' Each date is parsed only when it is supplied, using the dd/MM/yyyy pattern. An
            ' omitted date leaves its variable at the Date default, Date.MinValue, and that is
            ' what GetLabResults receives.
            If Not String.IsNullOrEmpty(eMRLabResult.DateFrom) Then
                    gnfunc.ConvertToDate(eMRLabResult.DateFrom, dateFrom, "dd/MM/yyyy")
            End If
                Dim dateTo As Date
            If Not String.IsNullOrEmpty(eMRLabResult.DateTo) Then
                gnfunc.ConvertToDate(eMRLabResult.DateTo, dateTo, "dd/MM/yyyy")
            End If

            ' Only the patient ID and the two dates come from the request. The remaining filters
            ' are passed as fixed empty, "N" and zero values.
            ldtLabresults = labResultBl.GetLabResults(eMRLabResult.PatientID, dateFrom, dateTo, "", "", "", "", "", "N", 0, "", 0, "")

            ' The EMRApp settings supply the host prefix for the print link. Rows(0) is read
            ' without a row-count check, so an empty settings table throws here and the call ends
            ' with the generic internal server error.
            Dim dtWebSetting As DataTable = New PortalUserBLL().GetMobAppSettings("EMRApp")
            Dim passProtected As String = dtWebSetting.Rows(0)("MSC_PASSPROTECTED").ToString()
            Dim hostIPAddress As String = dtWebSetting.Rows(0)("MSC_HOSTIPADDRESS").ToString()

            ' A Nothing table jumps to CreateDoctorDone, past the catch block. The response goes
            ' out with this error and without success being set.
            If IsNothing(ldtLabresults) Then
                labResultResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    GoTo CreateDoctorDone
                End If

                ''to check distinct dates
                Dim labresults1 As LabResults = New LabResults
                ' These first objects are replaced on each pass of the day loop below, so only the
                ' per-day instances reach the response.
                labresults1.ProcedureData = New List(Of Procedure_Data)
                Dim procedureData0 As Procedure_Data = New Procedure_Data
                procedureData0.TestType = New List(Of TestType)
                Dim testType1 = New TestType
                testType1.Tests = New List(Of Test)


                labResultResponse.data.labResults = New List(Of LabResults)
                ' Field(Of Date) reads BMD_COLL as a non-nullable Date, so a row with a null
                ' collection date throws and the call ends in the catch block. Distinct compares
                ' full date-and-time values, not just the day.
                Dim distinctDates = (From s In ldtLabresults.AsEnumerable() Select (s.Field(Of Date)("BMD_COLL"))).Distinct()

                For Each distinctcoldate As DateTime In distinctDates
                    Dim strfilter As String
                    Dim mcolldate As DateTime = Convert.ToDateTime(distinctcoldate)
                    Dim curDate As Date = mcolldate.Date
                    ' The filter keeps rows from midnight of the collection day up to, but not
                    ' including, midnight of the next day. For example, a collection at 14:30
                    ' selects every row collected on that same day, whatever its time.
                    strfilter = "BMD_COLL >= #" & curDate.ToString("MM/dd/yyyy") & " 00:00:00#" + " AND BMD_COLL < #" & curDate.AddDays(1).ToString("MM/dd/yyyy") & " 00:00:00#"
                    Dim ldtRow1 As DataRow() = ldtLabresults.Select(strfilter)
                    ' Each day gets its own Procedure_Data holding a single TestType, and its own
                    ' code lists for the print link.
                    procedureData0 = New Procedure_Data
                    procedureData0.TestType = New List(Of TestType)
                    testType1 = New TestType
                    testType1.Tests = New List(Of Test)
                    Dim pdCodes As String = ""
                    Dim bmcSlNos As String = ""

                    For Each row As DataRow In ldtRow1
                        Dim test1 As Test = New Test
                        test1.Name = row("PDC_DESC")
                        ' Null text columns are turned into empty strings, so these test fields in
                        ' the response are never null.
                        If IsDBNull(row("TSC_RESULT")) Then
                            test1.Result = ""
                        Else
                            test1.Result = row("TSC_RESULT")
                        End If
                        If IsDBNull(row("TSC_NORMAL")) Then
                            test1.NormalValue = ""
                        Else
                            test1.NormalValue = row("TSC_NORMAL")
                        End If
                        If IsDBNull(row("TESTREMARKS")) Then
                            test1.Remarks = ""
                        Else
                            test1.Remarks = row("TESTREMARKS")
                        End If
                        If IsDBNull(row("TSC_ADVICE")) Then
                            test1.Advice = ""
                        Else
                            test1.Advice = row("TSC_ADVICE")
                        End If

                        ' ABNORMAL is checked before PANIC, so a result flagged both ways is
                        ' reported as ABNORMAL. When neither flag is "Y", the warning is empty.
                        If (row("TSC_ABNORMAL") = "Y") Then
                            test1.WarningType = "ABNORMAL"
                        ElseIf (row("TSC_PANIC") = "Y") Then
                            test1.WarningType = "PANIC"
                        Else
                            test1.WarningType = ""
                        End If

                        ' In the same way, PROVISIONAL wins over RESTRICTED when both TSC_CHECKED
                        ' and TSC_RESULTHIDE are "Y".
                        If (row("TSC_CHECKED") = "Y") Then
                            test1.ResultType = "PROVISIONAL"
                        ElseIf (row("TSC_RESULTHIDE") = "Y") Then
                            test1.ResultType = "RESTRICTED"
                        Else
                            test1.ResultType = ""
                        End If

                        If IsDBNull(row("TSC_UNITS")) Then
                            test1.Unit = ""
                        Else
                            test1.Unit = row("TSC_UNITS")
                        End If

                        testType1.Tests.Add(test1)
                        ' The group and procedure names are overwritten on every row, so the day's
                        ' entry carries the names from the last row selected for that day.
                        testType1.Name = row("TESTMAINGROUPDESC")
                        procedureData0.Name = row("PGC_DESC")
                        ' Each code and serial is added with a comma after it, so PD_CODE values A
                        ' and B give "A,B,". The trailing comma is trimmed when the link is built.
                        pdCodes = pdCodes + row("PD_CODE").ToString() + ","
                        bmcSlNos = bmcSlNos + row("BMC_SLNO").ToString() + ","
                    Next
                    procedureData0.TestType.Add(testType1)

                    labresults1 = New LabResults
                    labresults1.ProcedureData = New List(Of Procedure_Data)
                    labresults1.ProcedureData.Add(procedureData0)
                    ' The print link reuses the request's raw DateFrom and DateTo strings as Fdate
                    ' and Tdate and puts the collection day in dd/MM/yyyy as VisitDate. It ends
                    ' with a Session value that GetHMACSHA256 computes from the patient ID.
                    labresults1.PrintURL = hostIPAddress + "EMR/PrintPreview.aspx?Page=LAB&PT_NO=" & eMRLabResult.PatientID & "&DoCode=&VisitNo=&VisitDate=" & curDate.ToString("dd/MM/yyyy") & "&Tdate=" & eMRLabResult.DateTo & "&Fdate=" & eMRLabResult.DateFrom & "&pdcode=" & pdCodes.TrimEnd(","c) & "&Bmcslno=" & bmcSlNos.TrimEnd(","c) & "&ViewType=G&Order=&Popup=Y" & "&Session=" & gnfunc.GetHMACSHA256(eMRLabResult.PatientID, "ElAPISession", True)
                    ' result_Date is the collection day with its time at midnight, taken from
                    ' curDate.
                    labresults1.result_Date = curDate

                    labResultResponse.data.labResults.Add(labresults1)

                Next

                    ' Reaching this point means validation passed and every day was built, so the
                    ' error info is cleared and the response is marked successful.
                    labResultResponse.success = True
                labResultResponse.errorinfo = Nothing



                ' Only successful calls are written to the transaction log. DO_CODE and MH_CODE
                ' are left empty here.
                Dim log As New MobappTransactionLog()
                log.APINAME = "GetEMRLabResult"
                log.DO_CODE = ""
                log.MH_CODE = ""
                log.DESCRIPTION = "/v1/inpatient/EMRLabResult"
                ' The userToken header is left out of the logged headers rather than masked, and
                ' its name is matched without regard to case. Every other header is stored as
                ' JSON.
                Dim strlogdata As String = JsonConvert.SerializeObject(
                    objInfo.request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Of String, String)(Function(k) k, Function(k) objInfo.request.Headers(k)))
                log.headerData = strlogdata
                MobileapptransactioLog(log)
                Return labResultResponse
            Else
                ' A failed token check returns the authentication error directly, without
                ' throwing, and nothing is logged.
                labResultResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return labResultResponse
            End If
        Catch ex As Exception
            ' An error already set by validation keeps its message, and any other exception is
            ' reported as a generic internal server error. In both cases the data is cleared and
            ' the failure goes to the log file.
            If IsNothing(labResultResponse.errorinfo) OrElse IsNothing(labResultResponse.errorinfo.message) Then
                labResultResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            labResultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            labResultResponse.success = False
            labResultResponse.data = Nothing
            gnfunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try

' This label is reached from the GoTo for a Nothing result table and after the catch block has
' run. The successful and authentication-failure paths return earlier.
CreateDoctorDone:
        Return labResultResponse
    End Function
    ''' <summary>
    ''' Returns links to the web lab result pages instead of the results themselves: a detail view,
    ''' a tabular view and a tree view, all built by FillLabResultURL from the same lookup.
    ''' </summary>
    Public Function GetEMRLabResultWeb(eMRLabResultWeb As EMRWebLabResult) As EMRLabResultWebResponse Implements IEmrAPI.GetEMRLabResultWeb
        Dim labResultResponse As New EMRLabResultWebResponse
        Dim angData As New MobAppSettingsBLL
        Dim gnfunc As New GenFunction
        Dim isValid As Boolean = Nothing
        Dim ldtLabresults As New DataTable
        Dim ldtMobUser As New DataTable
        Dim mnu As New MenuBLL
        Try
            Dim objResponse As New ObjectInfo
            objResponse.request = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim auth As String = objResponse.request.Headers("userToken")
            Dim userid As String = objResponse.request.Headers("userId")
            Dim usertype As String = objResponse.request.Headers("userType")
            Dim clienttype As String = objResponse.request.Headers("clientType")
            Dim deviceName As String = objResponse.request.Headers("deviceName")
            Dim appVersionName As String = objResponse.request.Headers("appVersionName")
            If IsNothing(auth) Then
                auth = ""
            End If
            If IsNothing(userid) Then
                userid = ""
            End If
            If IsNothing(usertype) Then
                usertype = "D"
            End If
            labResultResponse.apiVersion = AssemblyInfo.GetVersionNumber()

            If ValidateUserToken(auth, userid) Then

                ' As in GetEMRLabResult, a missing patient ID sets an invalid-input error and
                ' throws, and the catch block keeps that message.
                If String.IsNullOrEmpty(eMRLabResultWeb.PatientID) Then
                    labResultResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid PatientID")
                    Throw New Exception(labResultResponse.errorinfo.message)
                End If
                Dim dateFrom As Date
                ' Omitted dates stay at Date.MinValue, and supplied ones are parsed as dd/MM/yyyy.
                If Not String.IsNullOrEmpty(eMRLabResultWeb.DateFrom) Then
                    gnfunc.ConvertToDate(eMRLabResultWeb.DateFrom, dateFrom, "dd/MM/yyyy")
                End If
                Dim dateTo As Date
                If Not String.IsNullOrEmpty(eMRLabResultWeb.DateTo) Then
                    gnfunc.ConvertToDate(eMRLabResultWeb.DateTo, dateTo, "dd/MM/yyyy")
                End If

                Dim labResultBl = New LabResultBLL
                ' The table is used for the Nothing check and is passed to FillLabResultURL, which
                ' walks its rows for codes. The links themselves carry the request's raw date
                ' strings.
                ldtLabresults = labResultBl.GetLabResults(eMRLabResultWeb.PatientID, dateFrom, dateTo, "", "", "", "", "", "N", 0, "", 0, "")

                ' A Nothing table returns at once with an internal server error, with no links and
                ' no log entry.
                If IsNothing(ldtLabresults) Then
                    labResultResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return labResultResponse
                End If

                ' printUrl is always empty here. The flag pairs pick the pages: IsLabResult True
                ' gives LabResults.aspx; otherwise IsTreeView chooses LabResultTreeView.aspx over
                ' TabularLabResult.aspx.
                labResultResponse.data.printUrl = ""
                labResultResponse.data.labResultUrl = FillLabResultURL(eMRLabResultWeb, ldtLabresults, False, False, True)
                labResultResponse.data.tabularViewUrl = FillLabResultURL(eMRLabResultWeb, ldtLabresults, False, False, False)
                labResultResponse.data.treeViewUrl = FillLabResultURL(eMRLabResultWeb, ldtLabresults, False, True, False)
                labResultResponse.success = True
            ' As in GetEMRLabResult, the log entry is written only on success and leaves userToken
            ' out of the headers.
            Dim log As New MobappTransactionLog()
            log.APINAME = "GetEMRLabResultWeb"
            log.DO_CODE = ""
            log.MH_CODE = ""
            log.DESCRIPTION = "/v1/inpatient/EMRLabResultWeb"
            Dim strlogdata As String = JsonConvert.SerializeObject(
                objResponse.request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Of String, String)(Function(k) k, Function(k) objResponse.request.Headers(k)))
            log.headerData = strlogdata
            MobileapptransactioLog(log)

        End If
        Catch ex As Exception
            ' A message set by the patient ID check is kept, and otherwise the generic internal
            ' server error is set. The data is then cleared and the exception is logged.
            If IsNothing(labResultResponse.errorinfo.message) Then
                labResultResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            labResultResponse.apiVersion = AssemblyInfo.GetVersionNumber()
            labResultResponse.success = False
            labResultResponse.data = Nothing
            gnfunc.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return labResultResponse
    End Function
    ''' <summary>
    ''' Builds one page link from the request and the EMRApp host setting. IsLabResult picks the lab
    ''' result pages, where IsPrint then chooses between the view and the print preview; otherwise
    ''' IsTreeView chooses between the tree and tabular views. Each link ends with the same Session
    ''' value derived from the patient ID.
    ''' </summary>
    Private Function FillLabResultURL(emrLabResultWeb As EMRWebLabResult, dt As DataTable, IsPrint As Boolean, Optional IsTreeView As Boolean = False, Optional IsLabResult As Boolean = False) As String
        Dim labResultURL As String = ""
        Dim gnFunc As New GenFunction
        Dim DocNumber As String = ""
        Dim Widthper As String = ""
        Dim Dept As String = ""
        Dim LineType As String = ""
        Dim Slno As String = ""
        Dim BatchNo As String = ""
        Dim CVSLNO As String = ""
        Dim PdCode As String = ""
        Dim BMCSlNo As String = ""
        Dim passProtected As String
        Dim hostIPAddress As String

        ' The settings table is read again on every call, so GetEMRLabResultWeb reads it three
        ' times. An empty table throws at Rows(0).
        Dim dtWebSetting As DataTable = New PortalUserBLL().GetMobAppSettings("EMRApp")
        passProtected = dtWebSetting.Rows(0)("MSC_PASSPROTECTED").ToString()
        hostIPAddress = dtWebSetting.Rows(0)("MSC_HOSTIPADDRESS").ToString()

        ' The PD_CODE and BMC_SLNO of each row are gathered into lists, each value followed by a
        ' comma.
        If dt.Rows.Count > 0 Then
            For Each ldgRow As DataRow In dt.Rows
                PdCode = PdCode + ldgRow("PD_CODE") + ","
                BMCSlNo = BMCSlNo + ldgRow("BMC_SLNO") + ","
            Next
        End If
        ' The view link sets ViewType to D and Cmodule to WI and leaves CVSLNO and TRSLNo empty.
        If IsLabResult Then
            If IsPrint = False Then
                labResultURL = hostIPAddress + "EMR/LabResults.aspx?"
                labResultURL += "Page=LabResultView"
                labResultURL += "&Pt_No=" & emrLabResultWeb.PatientID
                labResultURL += "&IpNo=" & emrLabResultWeb.IpNo
                labResultURL += "&HoCode=" & emrLabResultWeb.HoCode
                labResultURL += "&DoCode=" & emrLabResultWeb.DoCode
                labResultURL += "&Tdate=" & emrLabResultWeb.DateTo
                labResultURL += "&Fdate=" & emrLabResultWeb.DateFrom
                labResultURL += "&ViewType=" & "D"
                labResultURL += "&CVSLNO="
                labResultURL += "&TRSLNo="
                labResultURL += "&Cmodule=WI"
                labResultURL += "&Session=" & gnFunc.GetHMACSHA256(emrLabResultWeb.PatientID, "ElAPISession", True)
            ElseIf IsPrint Then
                '******************************Print******************
                Dim BMCSlNoprint As String = ""
                If dt.Rows.Count > 0 Then
                    For Each ldgRow As DataRow In dt.Rows
                        PdCode = PdCode + ldgRow("PD_CODE") + ","
                        BMCSlNo = BMCSlNo + ldgRow("BMC_SLNO") + ","
                    Next
                End If
                ' The print preview link asks for a popup PDF print with ViewType G and leaves the
                ' visit fields empty.
                labResultURL = hostIPAddress + "EMR/PrintPreview.aspx?"
                labResultURL += "Page=LABPrintPreview"
                labResultURL += "&Pt_No=" & emrLabResultWeb.PatientID
                labResultURL += "&IpNo=" & emrLabResultWeb.IpNo
                labResultURL += "&VisitDate="
                labResultURL += "&VisitNo="
                labResultURL += "&ViewType=" & "G"
                labResultURL += "&Order="
                labResultURL += "&Popup=" & "Y"
                labResultURL += "&Pdfprint=" & "Y"
                labResultURL += "&Tdate=" & emrLabResultWeb.DateTo
                labResultURL += "&Fdate=" & emrLabResultWeb.DateFrom
                labResultURL += "&HoCode=" & emrLabResultWeb.HoCode
                labResultURL += "&DoCode=" & emrLabResultWeb.DoCode
                labResultURL += "&Session=" & gnFunc.GetHMACSHA256(emrLabResultWeb.PatientID, "ElAPISession", True)
            End If
        Else
            ' The tree and tabular links differ only in the page. Both send the patient ID as both
            ' Pt_No and PtNo and leave VisitNo and ViewType empty.
            If IsTreeView Then
                labResultURL = hostIPAddress + "/EMR/LabResultTreeView.aspx?"
                labResultURL += "Page=LabResultView"
                labResultURL += "&Pt_No=" & emrLabResultWeb.PatientID
                labResultURL += "&PtNo=" & emrLabResultWeb.PatientID
                labResultURL += "&HoCode=" & emrLabResultWeb.HoCode
                labResultURL += "&DoCode=" & emrLabResultWeb.DoCode
                labResultURL += "&Tdate=" & emrLabResultWeb.DateTo
                labResultURL += "&Fdate=" & emrLabResultWeb.DateFrom
                labResultURL += "&VisitNo="
                labResultURL += "&Popup=Y"
                labResultURL += "&ViewType="
                labResultURL += "&Session=" & gnFunc.GetHMACSHA256(emrLabResultWeb.PatientID, "ElAPISession", True)
            Else
                labResultURL = hostIPAddress + "/EMR/TabularLabResult.aspx?"
                labResultURL += "Page=LabResultView"
                labResultURL += "&Pt_No=" & emrLabResultWeb.PatientID
                labResultURL += "&PtNo=" & emrLabResultWeb.PatientID
                labResultURL += "&HoCode=" & emrLabResultWeb.HoCode
                labResultURL += "&DoCode=" & emrLabResultWeb.DoCode
                labResultURL += "&Tdate=" & emrLabResultWeb.DateTo
                labResultURL += "&Fdate=" & emrLabResultWeb.DateFrom
                labResultURL += "&VisitNo="
                labResultURL += "&Popup=Y"
                labResultURL += "&ViewType="
                labResultURL += "&Session=" & gnFunc.GetHMACSHA256(emrLabResultWeb.PatientID, "ElAPISession", True)
            End If
        End If
        ' One branch always assigns the link, so the result always starts with the host prefix
        ' from the settings.
        Return labResultURL
    End Function
End Class
End Namespace

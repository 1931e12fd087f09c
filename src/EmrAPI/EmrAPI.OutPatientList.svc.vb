#Region "Imports..."
Imports System.Data
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Net.Mail
Imports System.UriTemplate
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Math
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports Newtonsoft.Json

Imports Razorpay.Api

Imports System.Security


Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Security.Cryptography
Imports DotNetIntegrationKit
#End Region

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Objects"

        ''' <summary>
        ''' Serves one doctor's outpatient queue for a single day, split into waiting or consulted
        ''' patients and optionally narrowed by session, patient id, name or a free search term. It
        ''' checks the header token first, then the request fields, then loads, filters and maps
        ''' rows into either waitingOutPatientList or consultedOutPatientList, leaving the other
        ''' list empty. Each validation failure stores its error before throwing, so the catch block
        ''' returns that specific message instead of the generic one.
        ''' </summary>
        Public Function GetOutPatientList(ByVal outPatientListRequest As OutPatientListRequest) As OutPatientListResponse Implements IEmrAPI.GetOutPatientList
            Dim dv As New OutPatientListResponse
            Dim moBo As New MobAppSettingsBLL
            Dim gen As New GenFunction
            Dim IsValidDate As Boolean = False
            Dim outPatientListTable As New DataTable
            Try

                ' The caller's identity travels in HTTP headers, not in the request body. A
                ' missing userToken or userId header becomes an empty string, so ValidateUserToken
                ' never receives Nothing.
                Dim request As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                Dim usrToken As String = request.Headers("userToken")
                Dim usrId As String = request.Headers("userId")
                Dim usertype As String = request.Headers("userType")
                If IsNothing(usrToken) Then
                    usrToken = ""
                End If
                If IsNothing(usrId) Then
                    usrId = ""
                End If
                ' The version and an empty data wrapper are set before the token check, so an
                ' authentication failure still returns apiVersion with an empty data object.
                dv.apiVersion = AssemblyInfo.GetVersionNumber()
                dv.data = New OutPatientListWrap

                ' All further work runs only when the token and user id pair validates. Otherwise
                ' the Else branch returns an AuthenticationFailed error without raising an
                ' exception and without writing a transaction log entry.
                If ValidateUserToken(usrToken, usrId) = True Then
                    If (String.IsNullOrEmpty(outPatientListRequest.hospitalCode)) Then
                        dv.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid hospital")
                        Throw New Exception(dv.errorinfo.message)
                    Else
                        If Not String.IsNullOrEmpty(outPatientListRequest.hospitalCode) Then
                            ' The hospital code is kept in session state under hoCode for later
                            ' code in the same session. It is not passed to the outpatient query
                            ' below, which selects by doctor and date only.
                            System.Web.HttpContext.Current.Session("hoCode") = outPatientListRequest.hospitalCode
                        End If
                    End If
                    ' doCode and showType are both required. Each check sets errorinfo before
                    ' throwing, so the caller receives the field-specific message rather than the
                    ' generic internal error.
                    If (String.IsNullOrEmpty(outPatientListRequest.doCode)) Then
                        dv.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New Exception(dv.errorinfo.message)
                    End If

                    If (String.IsNullOrEmpty(outPatientListRequest.showType)) Then
                        dv.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Show Type")
                        Throw New Exception(dv.errorinfo.message)
                    End If
                    If Not String.IsNullOrEmpty(outPatientListRequest.showType) Then
                        ' Only the exact lower-case values waiting and consulted pass. The
                        ' comparison is case-sensitive, so Waiting or CONSULTED is rejected with
                        ' the same Invalid Show Type error.
                        If Not (outPatientListRequest.showType = "waiting" Or outPatientListRequest.showType = "consulted") Then
                            dv.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Show Type")
                            Throw New Exception(dv.errorinfo.message)
                        End If
                    End If

                    Dim emrBll As New EMRAppBLL
                    Dim activeTable As New DataTable
                    Dim waitingTable As New DataTable
                    Dim consultedTable As New DataTable
                    Dim outPatientBLL As New OutPatientBLL
                    Dim slNo As Integer = 0
                    Dim isVisitID As String = "N"
                    Dim pageIndex = outPatientListRequest.pageIndex
                    Dim listCount = outPatientListRequest.listCount
                    Dim appdtl As New AppointmentBLL
                    Dim dttable As New DataTable
                    Dim fromDate As DateTime
                    ' In VB a Nothing string compares equal to "", so an absent asOnDate and an
                    ' empty one both fall back to today. A value not in dd/MM/yyyy form also falls
                    ' back to today rather than failing the request.
                    If outPatientListRequest.asOnDate = "" Then
                        fromDate = DateTime.Today
                    ElseIf gen.ConvertToDate(outPatientListRequest.asOnDate, fromDate, "dd/MM/yyyy") = False Then
                        fromDate = DateTime.Today
                    End If
                    Dim PDonly As String = "API"
                    ' fromDate is passed as both the start and the end of the range, so the query
                    ' covers exactly one day for the requested doctor.
                    outPatientListTable = outPatientBLL.GetOutPatientList(outPatientListRequest.doCode, fromDate, fromDate, "", PDonly, "", "")
                    ' When the query returns no rows, all filtering is skipped and activeTable
                    ' stays an empty table. The response then carries two empty lists with success
                    ' set to True.
                    If outPatientListTable.Rows.Count > 0 Then
                        ' Rows are split by VSC_STATUS: the seven codes V, A, P, B, S, R and Q
                        ' count as waiting, and C and O count as consulted. A row with any other
                        ' status lands in neither table. The counts are taken first because
                        ' CopyToDataTable throws on an empty row set.
                        Dim lcount As Integer = outPatientListTable.Select(" VSC_STATUS in ('V','A','P','B','S','R','Q') ").Count
                        Dim rcount As Integer = outPatientListTable.Select(" VSC_STATUS in ('C','O') ").Count
                        If lcount > 0 Then
                            waitingTable = outPatientListTable.Select(" VSC_STATUS in ('V','A','P','B','S','R','Q') ").CopyToDataTable
                        End If
                        If rcount > 0 Then
                            consultedTable = outPatientListTable.Select(" VSC_STATUS in ('C','O') ").CopyToDataTable
                        End If
                        If Not String.IsNullOrEmpty(outPatientListRequest.showType) Then
                            If outPatientListRequest.showType = "waiting" Then
                                If waitingTable.Rows.Count > 0 Then
                                    ' Serial numbers are assigned across the whole waiting table
                                    ' before any filter runs, so filtered rows keep their original
                                    ' positions. For example, if five rows are waiting and the
                                    ' filters keep the second and fifth, those two rows carry Slno
                                    ' 2 and 5.
                                    waitingTable.Columns.Add("Slno")
                                    For Each dr As DataRow In waitingTable.Rows
                                        slNo = slNo + 1
                                        dr("Slno") = slNo
                                    Next
                                    ' The session filter ignores case. Appending "" turns a
                                    ' missing sessionCode into an empty string, and every string
                                    ' contains "", so no session means every row is kept. If no
                                    ' row matches, activeTable stays an empty table and the later
                                    ' filters find nothing.
                                    Dim datatbl = From result In waitingTable
                                                  Where result.Field(Of String)("CSC_DESC").ToUpper.Contains((outPatientListRequest.sessionCode & "").ToUpper)
                                    If datatbl.Count > 0 Then
                                        activeTable = datatbl.CopyToDataTable
                                    End If
                                    ' Each optional filter below copies the matching rows of the
                                    ' current activeTable into a fresh clone of the waiting
                                    ' schema. patientId, patientName and searchTerm therefore
                                    ' combine as an AND when several are given, and all matching
                                    ' ignores case.
                                    If Not String.IsNullOrEmpty(outPatientListRequest.patientId) Then
                                        Dim viewNewTable As DataTable = waitingTable.Clone()
                                        For Each dr1 As DataRow In
                                                (From dr As DataRow In activeTable.Rows
                                                    Where CType(dr("PT_NO"), String).ToLower.Contains(outPatientListRequest.patientId.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        activeTable = viewNewTable
                                    End If

                                    If Not String.IsNullOrEmpty(outPatientListRequest.patientName) Then
                                        Dim viewNewTable As DataTable = waitingTable.Clone()
                                        For Each dr1 As DataRow In
                                                (From dr As DataRow In activeTable.Rows
                                                    Where CType(dr("PATIENTNAME"), String).ToLower.Contains(outPatientListRequest.patientName.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        activeTable = viewNewTable
                                    End If
                                    ' The search term is matched on the name first and then on
                                    ' PT_NO, skipping rows already taken by name, so no row is
                                    ' imported twice and name matches come first. For example, a
                                    ' search for 12 against a row whose name lacks 12 but whose
                                    ' PT_NO contains it adds that row in the second pass.
                                    If Not String.IsNullOrEmpty(outPatientListRequest.searchTerm) Then
                                        Dim viewNewTable As DataTable = waitingTable.Clone()
                                        For Each dr1 As DataRow In
                                                (From dr As DataRow In activeTable.Rows
                                                    Where CType(dr("PATIENTNAME"), String).ToLower.Contains(outPatientListRequest.searchTerm.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        For Each dr1 As DataRow In
                                               (From dr As DataRow In activeTable.Rows
                                                   Where CType(dr("PT_NO"), String).ToLower.Contains(outPatientListRequest.searchTerm.ToLower) AndAlso Not CType(dr("PATIENTNAME"), String).ToLower.Contains(outPatientListRequest.searchTerm.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        activeTable = viewNewTable
                                    End If
                                End If
                            Else
                                ' The consulted branch mirrors the waiting branch step for step,
                                ' starting from consultedTable instead. Any change to one branch's
                                ' filters or numbering needs the same change in the other.
                                If consultedTable.Rows.Count > 0 Then
                                    consultedTable.Columns.Add("Slno")
                                    For Each dr As DataRow In consultedTable.Rows
                                        slNo = slNo + 1
                                        dr("Slno") = slNo
                                    Next
                                    Dim datatbl = From result In consultedTable
                                                  Where result.Field(Of String)("CSC_DESC").ToUpper.Contains((outPatientListRequest.sessionCode & "").ToUpper)
                                    If datatbl.Count > 0 Then
                                        activeTable = datatbl.CopyToDataTable
                                    End If
                                    If Not String.IsNullOrEmpty(outPatientListRequest.patientId) Then
                                        Dim viewNewTable As DataTable = consultedTable.Clone()
                                        For Each dr1 As DataRow In
                                                (From dr As DataRow In activeTable.Rows
                                                    Where CType(dr("PT_NO"), String).ToLower.Contains(outPatientListRequest.patientId.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        activeTable = viewNewTable
                                    End If

                                    If Not String.IsNullOrEmpty(outPatientListRequest.patientName) Then
                                        Dim viewNewTable As DataTable = consultedTable.Clone()
                                        For Each dr1 As DataRow In
                                                (From dr As DataRow In activeTable.Rows
                                                    Where CType(dr("PATIENTNAME"), String).ToLower.Contains(outPatientListRequest.patientName.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        activeTable = viewNewTable
                                    End If
                                    If Not String.IsNullOrEmpty(outPatientListRequest.searchTerm) Then
                                        Dim viewNewTable As DataTable = consultedTable.Clone()
                                        For Each dr1 As DataRow In
                                                (From dr As DataRow In activeTable.Rows
                                                    Where CType(dr("PATIENTNAME"), String).ToLower.Contains(outPatientListRequest.searchTerm.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        For Each dr1 As DataRow In
                                               (From dr As DataRow In activeTable.Rows
                                                   Where CType(dr("PT_NO"), String).ToLower.Contains(outPatientListRequest.searchTerm.ToLower) AndAlso Not CType(dr("PATIENTNAME"), String).ToLower.Contains(outPatientListRequest.searchTerm.ToLower)).ToList
                                            viewNewTable.ImportRow(dr1)
                                        Next
                                        activeTable = viewNewTable
                                    End If
                                End If
                            End If
                        End If

                    End If
                    If IsNothing(activeTable) Then
                        dv.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return dv
                    End If
                    ' Both lists are created even when empty, so the client always receives
                    ' arrays. Only the list that matches showType is filled.
                    dv.data.waitingOutPatientList = New List(Of OutPatientList)
                    dv.data.consultedOutPatientList = New List(Of OutPatientList)

                    If outPatientListRequest.showType = "waiting" Then
                        If activeTable.Rows.Count > 0 Then
                            For Each dr As DataRow In activeTable.Rows
                                ' patientName joins the salutation alias, stripped of its dots, to
                                ' the name with one dot; an alias of Mr. therefore gives Mr
                                ' followed by a dot and the name. Columns concatenated with ""
                                ' turn database nulls into empty strings, while columns passed to
                                ' CStr alone must hold values. Age comes from the three age
                                ' columns read through Val, which takes the leading number of each
                                ' value's text.
                                dv.data.waitingOutPatientList.Add(New OutPatientList With {
                                 .patientId = (CStr(dr("PT_NO"))),
                                 .visitId = (CStr(dr("VSC_SLNO"))),
                                 .patientName = CStr(dr("SAC_ALIAS").ToString().Replace(".", "") & "." & dr("PATIENTNAME")),
                                 .age = GetAge(CInt(Val(dr("YEARAGE"))), CInt(Val(dr("MONTHAGE"))), CInt(Val(dr("DAYAGE")))),
                                 .gender = (CStr(dr("PTC_SEX"))),
                                 .nationality = CStr(dr("NATIONALITY") & ""),
                                 .patientType = CStr(dr("PATIENTTYPE")),
                                 .arrivalTime = CStr(dr("VISIT") & ""),
                                 .session = (CStr(dr("CSC_DESC"))),
                                 .status = CStr(dr("VSC_STATUS") & ""),
                                 .token = CStr(dr("VSN_TOKEN")),
                                 .triage = CStr(dr("VSC_TRIAGE") & ""),
                                 .info = "",
                                 .contacts = CStr(dr("PTC_MOBILE") & ""),
                                 .consultationTime = ""
                                 })
                            Next
                        End If

                    Else
                        If activeTable.Rows.Count > 0 Then
                            For Each dr As DataRow In activeTable.Rows
                                ' Consulted rows map the same fields as waiting rows. The one
                                ' difference is consultationTime, taken here from CONSULTSTARTTIME
                                ' and left empty for waiting rows.
                                dv.data.consultedOutPatientList.Add(New OutPatientList With {
                                 .patientId = (CStr(dr("PT_NO"))),
                                 .visitId = (CStr(dr("VSC_SLNO"))),
                                 .patientName = CStr(dr("SAC_ALIAS").ToString().Replace(".", "") & "." & dr("PATIENTNAME")),
                                 .age = GetAge(CInt(Val(dr("YEARAGE"))), CInt(Val(dr("MONTHAGE"))), CInt(Val(dr("DAYAGE")))),
                                 .gender = (CStr(dr("PTC_SEX"))),
                                 .nationality = CStr(dr("NATIONALITY") & ""),
                                 .patientType = CStr(dr("PATIENTTYPE")),
                                 .arrivalTime = CStr(dr("VISIT") & ""),
                                 .session = (CStr(dr("CSC_DESC"))),
                                 .status = CStr(dr("VSC_STATUS") & ""),
                                 .token = CStr(dr("VSN_TOKEN")),
                                 .triage = CStr(dr("VSC_TRIAGE") & ""),
                                 .info = "",
                                 .contacts = CStr(dr("PTC_MOBILE") & ""),
                                 .consultationTime = CStr(dr("CONSULTSTARTTIME") & "")
                                 })
                            Next
                        End If
                    End If

                    ' success is set to True, and errorinfo is cleared, only on this path.
                    ' Authentication failures and the Nothing-table early return leave success as
                    ' the response object's initial value.
                    dv.success = True
                    dv.errorinfo = Nothing
                    'Log web api transactions
                    Dim trans As New MobappTransactionLog
                    trans.APINAME = "GetOutPatientList"
                    trans.DO_CODE = outPatientListRequest.doCode
                    trans.MH_CODE = outPatientListRequest.hospitalCode
                    trans.DESCRIPTION = "/v1/home/outpatient_list"
                    ' The request headers are logged as a JSON object keyed by header name.
                    ' userToken is left out in any letter case, so the token itself never reaches
                    ' the transaction log. Logging happens only after a successful build of the
                    ' list.
                    Dim jsonString As String = JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) request.Headers(k)))
                    trans.headerData = jsonString
                    MobileapptransactioLog(trans)
                    Return dv
                Else
                    dv.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                    Return dv
                End If
            Catch ex As Exception
                ' An errorinfo already set by a validation check is kept. Any other failure,
                ' including exceptions from the database calls or from CStr on a null column, is
                ' reported as a generic internal server error.
                If IsNothing(dv.errorinfo) Then
                    dv.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If
                dv.apiVersion = AssemblyInfo.GetVersionNumber()
                dv.success = False
                dv.data = Nothing
                ' The log line records the declaring type, the method name, the exception message
                ' and the raw request URL, with the exception object passed along for detail.
                gen.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return dv
        End Function


#End Region

    End Class

End Namespace

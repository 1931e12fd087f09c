Imports System.IO
Imports System.Web
Imports Cylaza
Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports CCA.Util
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI
    ''' <summary>
    ''' Reads the caller's identity from the request's HTTP headers and checks the token before
    ''' anything else. It then loads the special-care rows for one IP number and doctor code and
    ''' copies them into an intermediate table. Each row of that table becomes a SpecialCare in the
    ''' response. Any exception lands in the catch block, which sets success to False and data to
    ''' Nothing. A failed token check returns with only errorinfo and apiVersion set and success
    ''' left at its default.
    ''' </summary>
    Public Function GetSpecialCareList(ByVal specialCareListRequest As SpecialCareListRequest) As SpecialCareListResponse Implements IEmrAPI.GetSpecialCareList
        Dim response = New SpecialCareListResponse()
        Dim settingsBll = New MobAppSettingsBLL()
        Dim genFunction = New GenFunction()
        Dim success As Boolean = False
        Dim dt As DataTable = New DataTable()
        Try
            Dim req = New ReportRequestFunctions()
            ' Header lookups give Nothing when a header is absent, which is why the following
            ' checks replace missing values with defaults.
            req.httpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim userTokenId = req.httpRequest.Headers("userToken")
            Dim userId = req.httpRequest.Headers("userId")
            Dim userType = req.httpRequest.Headers("userType")
            Dim clType As String = "I"
            ' A missing token or user id becomes an empty string, so ValidateUserToken always
            ' receives strings. A missing userType becomes "D".
            If (IsNothing(userTokenId)) Then
                userTokenId = ""
            End If
            If (IsNothing(userId)) Then
                userId = ""
            End If
            If (IsNothing(userType)) Then
                userType = "D"
            End If
            ' apiVersion and the empty data wrapper are set before validation, so even an
            ' authentication failure carries the version. The wrapper must exist before
            ' specialCareList is assigned to it further down.
            response.apiVersion = AssemblyInfo.GetVersionNumber()
            response.data = New SpecialCareListWrap()
            If ValidateUserToken(userTokenId, userId) Then
                ' Each input failure records a specific errorinfo and then throws. The catch block
                ' keeps that errorinfo because its message is not Nothing, so the client sees
                ' "Invalid Doctor Code" rather than the generic internal error.
                If String.IsNullOrEmpty(specialCareListRequest.doCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                    Throw New Exception(response.errorinfo.message)
                End If
                If String.IsNullOrEmpty(specialCareListRequest.ipNo) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                    Throw New Exception(response.errorinfo.message)
                End If
                Dim SiSecId As Integer = 0
                Dim dtSpcList As DataTable = New DataTable
                Dim dtAllSpclist As DataTable = New DataTable
                Dim objSplInstBLL As New Domain.SpecialCareInstructionsBLL
                Dim newSplCareInst As New Core.SpecialCareInstructionsDto
                newSplCareInst.IpNo = specialCareListRequest.ipNo
                newSplCareInst.DoCode = specialCareListRequest.doCode

                ' Loads the stored special-care rows for this patient admission and doctor. The
                ' rows come back in source column names (ScnCode, SccDesc, SccRemark, NMARK,
                ' MarkDate, NURREMARK), which the loop below renames.
                dtAllSpclist = objSplInstBLL.GetSpecialCareRequest(newSplCareInst)

                ' Columns added by name alone are String columns. Every value written into this
                ' table is therefore held as text, including the integer Slno.
                dtSpcList.Columns.Add("Slno")
                dtSpcList.Columns.Add("SccSlno")
                dtSpcList.Columns.Add("ScCode")
                dtSpcList.Columns.Add("SCItemDesc")
                dtSpcList.Columns.Add("SCItemSelRemark")
                dtSpcList.Columns.Add("IsSaved")
                dtSpcList.Columns.Add("Cancel")
                dtSpcList.Columns.Add("NurseMark")
                dtSpcList.Columns.Add("MarkDate")
                dtSpcList.Columns.Add("NurseRemarks")

                ' With no source rows, dt stays the empty table created at the top. The mapping
                ' loop then adds nothing, and the client receives an empty list with success True.
                If dtAllSpclist.Rows.Count > 0 Then
                    For Each row As DataRow In dtAllSpclist.Rows
                        Dim dr As DataRow = dtSpcList.NewRow
                        ' Slno is a 1-based running position in result order, not a stored key.
                        ' Three returned rows get 1, 2 and 3.
                        SiSecId = SiSecId + 1
                        dr("Slno") = SiSecId
                        dr("SccSlno") = row("SccSlno")
                        dr("ScCode") = row("ScnCode")
                        dr("SCItemDesc") = row("SccDesc")
                        ' Database nulls in the optional columns become empty strings. The client
                        ' then always receives a string for remarks, nurse mark, mark date and
                        ' nurse remarks.
                        If Not IsDBNull(row("SccRemark")) Then
                            dr("SCItemSelRemark") = row("SccRemark")
                        Else
                            dr("SCItemSelRemark") = ""
                        End If
                        If Not IsDBNull(row("NMARK")) Then
                            ' A non-null NMARK of "Y" becomes "Yes" and any other value, such as
                            ' "N", becomes "No". A null becomes "", so the client can tell an
                            ' unmarked item apart from one marked "No".
                            dr("NurseMark") = IIf(row("NMARK").ToString() = "Y", "Yes", "No")
                        Else
                            dr("NurseMark") = ""
                        End If
                        If Not IsDBNull(row("MarkDate")) Then
                            dr("MarkDate") = row("MarkDate")
                        Else
                            dr("MarkDate") = ""
                        End If
                        If Not IsDBNull(row("NURREMARK")) Then
                            dr("NurseRemarks") = row("NURREMARK")
                        Else
                            dr("NurseRemarks") = ""
                        End If
                        ' Every item read back from the store is reported as saved "Y" with a
                        ' blank cancel flag. AddSpecialCareList reads saved "Y" into IsSaved and
                        ' cancel "C" into Cancel. A client that echoes an item with cancel set to
                        ' "C" therefore sends a saved cancellation, which is kept rather than
                        ' dropped.
                        dr("IsSaved") = "Y"
                        dr("Cancel") = ""
                        dtSpcList.Rows.Add(dr)
                    Next
                    dt = dtSpcList
                End If
                If IsNothing(dt) Then
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    Return response
                End If
                ' Concatenating each cell with "" turns it into a String for the SpecialCare
                ' properties.
                response.data.specialCareList = New List(Of SpecialCare)()
                For Each dtrow As DataRow In dt.Rows
                    response.data.specialCareList.Add(
                        New SpecialCare() With {
                        .code = dtrow("ScCode") & "", .description = dtrow("SCItemDesc") & "", .slNo = dtrow("Slno") & "", .scSlNo = dtrow("SccSlno") & "", .saved = dtrow("IsSaved") & "",
                        .given = dtrow("NurseMark") & "", .givenTime = dtrow("MarkDate") & "", .cancel = dtrow("Cancel") & "", .remarks = dtrow("SCItemSelRemark") & "", .nurseRemarks = dtrow("NurseRemarks") & ""
                        })
                Next
                ' errorinfo is cleared so a successful response carries no error object.
                response.success = True
                response.errorinfo = Nothing
                Dim mobiletransaction As MobappTransactionLog = New MobappTransactionLog
                mobiletransaction.APINAME = "GetSpecialCareList"
                mobiletransaction.DO_CODE = specialCareListRequest.doCode
                mobiletransaction.MH_CODE = ""
                mobiletransaction.DESCRIPTION = "/v1/inpatient/special_care_list"
                ' Every request header is serialised to JSON for the transaction log. The
                ' userToken value, matched case-insensitively, is replaced by "***" while its key
                ' is kept, so a header set {userToken, userId} is logged as
                ' {"userToken":"***","userId":"..."}.
                Dim json1 = JsonConvert.SerializeObject(req.httpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", req.httpRequest.Headers(k))))
                mobiletransaction.headerData = json1
                ' The transaction log is written only on the successful, authenticated path.
                ' Validation errors throw before reaching it.
                MobileapptransactioLog(mobiletransaction)
                Return response
            End If
            ' Reached only when token validation fails. success stays at its default and data
            ' keeps the empty wrapper.
            response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
            Return response
        Catch ex As Exception
            ' A specific errorinfo set before the throw is preserved. Only unexpected exceptions
            ' get the generic internal server error.
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber()
            response.success = False
            response.data = Nothing
            ' The log line names the declaring type and method through reflection and adds the raw
            ' URL of the current HttpContext request.
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return response
    End Function


    ''' <summary>
    ''' Validates the request and turns each SpecialCare into a SpecialCareInstructionsDto stamped
    ''' with the patient, hospital, doctor and calling user. Items that are cancelled but were never
    ''' saved are dropped. The remaining list is then either updated or inserted as a whole,
    ''' depending on whether any rows already exist for the patient and doctor. Save success and
    ''' save failure both echo the request back and write a transaction log. Only validation errors
    ''' and exceptions go through the catch block.
    ''' </summary>
    Public Function AddSpecialCareList(ByVal specialCareAddListRequest As SpecialCareAddListRequest) As SpecialCareAddListResponse Implements IEmrAPI.AddSpecialCareList

        Dim response = New SpecialCareAddListResponse()
        Dim settingsBll = New MobAppSettingsBLL()
        Dim genFunction = New GenFunction()
        Dim success As Boolean = False
        Dim dt As DataTable = New DataTable()

        Try
            Dim req = New ReportRequestFunctions()
            req.httpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
            Dim userTokenId = req.httpRequest.Headers("userToken")
            Dim userId = req.httpRequest.Headers("userId")
            Dim userType = req.httpRequest.Headers("userType")
            Dim clientType = req.httpRequest.Headers("clientType")
            Dim deviceName = req.httpRequest.Headers("deviceName")
            Dim appVersionName = req.httpRequest.Headers("appVersionName")
            If (IsNothing(userTokenId)) Then
                userTokenId = ""
            End If
            If (IsNothing(userId)) Then
                userId = ""
            End If
            If (IsNothing(userType)) Then
                userType = "D"
            End If

            response.apiVersion = AssemblyInfo.GetVersionNumber()
            If ValidateUserToken(userTokenId, userId) Then
                Dim spBLL As SpecialCareInstructionsBLL = New SpecialCareInstructionsBLL()
                Dim spDTO As SpecialCareInstructionsDto
                Dim spTranBLL As SpecialCareInstructionsBLL
                Dim spTranDTO As SpecialCareInstructionsDto
                Dim lstSpCareInst As List(Of SpecialCareInstructionsDto) = New List(Of SpecialCareInstructionsDto)
                Dim scList As List(Of SpecialCare) = New List(Of SpecialCare)()
                Dim dtSpcire As DataTable = New DataTable

                spTranBLL = New SpecialCareInstructionsBLL
                spTranDTO = New SpecialCareInstructionsDto
                ' Checks run in this order: IP number, doctor code, hospital code, list. Only the
                ' first failure is reported.
                If String.IsNullOrEmpty(specialCareAddListRequest.ipNo) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid IP number")
                    Throw New Exception(response.errorinfo.message)
                End If
                If String.IsNullOrEmpty(specialCareAddListRequest.doCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                    Throw New Exception(response.errorinfo.message)
                End If
                If String.IsNullOrEmpty(specialCareAddListRequest.hospitalCode) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                    Throw New Exception(response.errorinfo.message)
                End If
                ' A null list is rejected, but an empty list passes. An empty list produces an
                ' empty lstSpCareInst that is still handed to the update or insert call.
                If IsNothing(specialCareAddListRequest.specialCareList) Then
                    response.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Special Care List")
                    Throw New Exception(response.errorinfo.message)
                End If
                scList = specialCareAddListRequest.specialCareList
                For Each specialcare As SpecialCare In scList
                    spDTO = New SpecialCareInstructionsDto
                    spDTO.SccSlNo = specialcare.scSlNo
                    spDTO.ScnCode = specialcare.code
                    spDTO.SccRemark = specialcare.remarks
                    ' Only an exact "C" sets Cancel and only an exact "Y" sets IsSaved. Any other
                    ' value leaves the DTO's own default.
                    If (specialcare.cancel = "C") Then
                        spDTO.Cancel = True
                    End If
                    If (specialcare.saved = "Y") Then
                        spDTO.IsSaved = True
                    End If
                    spDTO.IpNo = specialCareAddListRequest.ipNo
                    spDTO.MultiHospitalCode = specialCareAddListRequest.hospitalCode
                    spDTO.DoCode = specialCareAddListRequest.doCode
                    ' UserCode comes from the userId header, not from the request body.
                    spDTO.UserCode = userId
                    ' Skips an item that is marked cancelled while IsSaved is False, since it has
                    ' nothing to undo in the store. With cancel "C" and saved "", the item is
                    ' dropped. With cancel "C" and saved "Y", it is kept so the cancellation can
                    ' be stored.
                    If (spDTO.Cancel = True And spDTO.IsSaved = False) Then
                        Continue For
                    Else
                        lstSpCareInst.Add(spDTO)
                    End If
                Next
                spTranDTO.IpNo = specialCareAddListRequest.ipNo
                spTranDTO.DoCode = specialCareAddListRequest.doCode
                ' Looks up existing rows by IP number and doctor code only. If even one row
                ' exists, the whole list goes through UpdateSpecialCareRequest; otherwise it goes
                ' through InsertSpecialCareRequest. The choice is made once per patient and
                ' doctor, not per item.
                dtSpcire = spTranBLL.GetSpecialCareRequest(spTranDTO)
                Dim saveSuccess As Boolean
                If (dtSpcire.Rows.Count > 0) Then
                    saveSuccess = spBLL.UpdateSpecialCareRequest(lstSpCareInst)
                Else
                    saveSuccess = spBLL.InsertSpecialCareRequest(lstSpCareInst)
                End If
                ' A failed save does not throw. It sets success False with an internal server
                ' error and still echoes the request, so the transaction log below is written in
                ' both outcomes.
                If saveSuccess Then
                    response.data = specialCareAddListRequest
                    response.success = True
                    response.errorinfo = Nothing
                Else
                    response.data = specialCareAddListRequest
                    response.success = False
                    response.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                End If
                ' Unlike the list read, this log entry records the hospital code and a submodule
                ' name.
                Dim mobiletransaction As MobappTransactionLog = New MobappTransactionLog
                mobiletransaction.APINAME = "AddSpecialCareList"
                mobiletransaction.DO_CODE = specialCareAddListRequest.doCode
                mobiletransaction.MH_CODE = specialCareAddListRequest.hospitalCode
                mobiletransaction.SUBMODULE = "Special Care Request"
                mobiletransaction.DESCRIPTION = "/v1/inpatient/special_care_add_list"
                Dim json1 = JsonConvert.SerializeObject(req.httpRequest.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", req.httpRequest.Headers(k))))
                mobiletransaction.headerData = json1
                MobileapptransactioLog(mobiletransaction)
                Return response
            End If
            ' Reached only when token validation fails. success stays at its default and data is
            ' not set.
            response.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
            Return response
        Catch ex As Exception
            ' Keeps a validation errorinfo that was set before the throw. Otherwise it substitutes
            ' the generic error, then clears data and marks the call failed.
            If IsNothing(response.errorinfo) OrElse IsNothing(response.errorinfo.message) Then
                response.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
            End If
            response.apiVersion = AssemblyInfo.GetVersionNumber()
            response.success = False
            response.data = Nothing
            genFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        End Try
        Return response
    End Function
End Class
End Namespace

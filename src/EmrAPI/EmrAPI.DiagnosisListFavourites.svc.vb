Imports System.ServiceModel.Channels
Imports System.Web

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "EMR SECTION"

        Public Function GetDiagnosisList(ByVal diagnosisListRequest As DiagnosisListRequest) As DiagnosisListResponse Implements IEmrAPI.GetDiagnosisList
            Dim listResponse As New DiagnosisListResponse()
            Dim mobAppSettings As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL()
            Dim generalFunctions As New GenFunction()
            Dim FeedbackDisplayed As Boolean = False
            Dim dt As New DataTable()
            Dim dtSelectedICD As New DataTable

            Try


                ' Authentication headers are read from the HTTP request behind the current WCF
                ' call, not from the request body, so the body object carries only the diagnosis
                ' lookup keys.
                Dim request As HttpRequestMessageProperty = CType(ServiceModel.OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)

                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                Dim clientType As String = request.Headers("clientType")
                Dim deviceName As String = request.Headers("deviceName")
                Dim appVersionName As String = request.Headers("appVersionName")
                Dim authentication As Boolean = False

                ' A missing header becomes an empty string so ValidateUserToken never receives
                ' Nothing, and a missing userType falls back to D.
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If

                ' apiVersion and an empty DiagnosisListWrap are set before authentication, so both
                ' are present even on the Authentication Failed reply returned at the end of the
                ' Try block.
                listResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                listResponse.data = New DiagnosisListWrap()

                If ValidateUserToken(userToken, userId) Then
                    ' Each required-field check fills errorinfo before throwing. The catch block
                    ' only replaces errorinfo when it has no message, so the client receives this
                    ' exact text with success False and data Nothing.
                    If String.IsNullOrEmpty(diagnosisListRequest.ipNo) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisListRequest.patientId) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisListRequest.doCode) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisListRequest.hospitalCode) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If Not IsNothing(diagnosisListRequest.hospitalCode) Then
                        ' The hospital code is stored in the ASP.NET session under hoCode for the
                        ' rest of this request. This needs HttpContext.Current to have a session;
                        ' if it is missing, the call throws and the catch block handles it.
                        HttpContext.Current.Session("hoCode") = diagnosisListRequest.hospitalCode
                    End If
                    Dim admitDate As New Date
                    If String.IsNullOrEmpty(diagnosisListRequest.admitDate) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Admit Date")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    ' A non-empty admitDate that ConvertToDate cannot read in LONGDATETIMEFORMAT
                    ' is rejected with the same message as a missing one. The parsed value is what
                    ' the consultation lookup below receives.
                    If Not generalFunctions.ConvertToDate(diagnosisListRequest.admitDate, admitDate, LONGDATETIMEFORMAT) Then
                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Admit Date")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If


                    Dim ipDiagnosisBLL As New Cylaza.Sysatro.CAS.Domain.IpDiagnosisBLL()
                    Dim ipCon As New Cylaza.Sysatro.CAS.Core.IPConsultDto()

                    Dim ipConbll As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL()
                    Dim consultationDiag As Integer = 0
                    Dim ipdiagSc As Integer = 0

                    ' The consultation is located from IP number, patient, doctor, parsed admit
                    ' date and the cvSlNo/trSlNo pair. Its OpnKey is the key that every diagnosis
                    ' row below is filtered on.
                    ipCon = ipConbll.GetIPConsultation(diagnosisListRequest.ipNo, diagnosisListRequest.patientId, diagnosisListRequest.doCode, admitDate, diagnosisListRequest.cvSlNo, diagnosisListRequest.trSlNo, Date.MinValue)
                    ' When no consultation is found (OpnKey 0 or less), no diagnoses are loaded
                    ' and dtSelectedICD stays the empty table created at the top. The method then
                    ' succeeds with an empty diagnosis list.
                    If ipCon.OpnKey > 0 Then
                        dt = ipDiagnosisBLL.LoadDiagnosis(diagnosisListRequest.patientId, ipCon.OpnKey, Nothing, diagnosisListRequest.doCode, "", "")

                        If dt.Rows.Count > 0 Then
                            ' Slno and Removed are output-only columns added to the loaded table.
                            ' The Diagnosis mapping below reads them, so they must exist before
                            ' the copy is made.
                            dt.Columns.Add("Slno")
                            dt.Columns.Add("Removed")
                            Dim dr As DataRow

                            Dim dRows As DataRow()

                            ' DataTable.Select returns the rows of dt itself, sorted by ICD_LEVEL
                            ' ascending. The numbering in the loop is therefore written into dt
                            ' and is visible to the second Select.
                            dRows = dt.Select("OPN_KEY=" & ipCon.OpnKey, "ICD_LEVEL asc")

                            ' Slno counts rows in ICD level order and Removed starts as "False" on
                            ' each row. For example, three rows with ICD_LEVEL 2, 1, 1 are visited
                            ' as 1, 1, 2 and receive Slno 1, 2, 3, while ipdiagSc ends at 2, the
                            ' number of level-1 rows.
                            For Each dr In dRows
                                consultationDiag = consultationDiag + 1
                                dr("Slno") = consultationDiag
                                dr("Removed") = "False"
                                If dr("ICD_LEVEL") = 1 Then
                                    ipdiagSc = ipdiagSc + 1
                                End If

                            Next
                            ' The same filter and sort are run again and the rows, now carrying
                            ' Slno and Removed, are copied into a separate table. This keeps the
                            ' output order identical to the numbering order.
                            dtSelectedICD = dt.Select("OPN_KEY=" & ipCon.OpnKey, "ICD_LEVEL asc").CopyToDataTable()
                        End If
                    End If
                    If IsNothing(dtSelectedICD) Then
                        listResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return listResponse
                    End If
                    listResponse.data.diagnosisList = New List(Of Diagnosis)

                    ' Every field is converted to a string by concatenating with an empty string,
                    ' so a DBNull column value becomes an empty string instead of raising an
                    ' error.
                    For Each row As DataRow In dtSelectedICD.Rows
                        listResponse.data.diagnosisList.Add(New Diagnosis() With
                            {
                                .patientId = row("PT_NO") & "",
                                .ipNo = row("VSC_SLNO") & "",
                                .doCode = row("DO_CODE") & "",
                                .doctorName = row("DOCTORNAME") & "",
                                .visitDate = row("VSD_DATE") & "",
                                .type = row("ICD_TYPE") & "",
                                .code = row("ICD_CODE") & "",
                                .level = row("ICD_LEVEL") & "",
                                .description = row("ICD_DESC") & "",
                                .excluded = row("ICDEXCLUDED") & "",
                                .favourite = row("FAVOURITE") & "",
                                .version = row("ICC_VERSION") & "",
                                .catCode = row("DGCAT_CODE") & "",
                                .slNo = row("Slno") & "",
                                .removed = row("Removed") & ""
                            })
                    Next
                    ' otherDiagnosis comes from the consultation record rather than from the
                    ' diagnosis table. It is filled even when the table produced no rows.
                    listResponse.data.otherDiagnosis = ipCon.IPOthrDiagnosis
                    listResponse.success = True
                    listResponse.errorinfo = Nothing


                    ' A transaction log entry is written only on this successful path. The
                    ' authentication-failure and exception paths do not write one; exceptions go
                    ' to the log file in the catch block instead.
                    Dim mobAppLogdtoAPI As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    mobAppLogdtoAPI.APINAME = "GetDiagnosisList"
                    mobAppLogdtoAPI.SUBMODULE = "Diagnosis"
                    mobAppLogdtoAPI.DO_CODE = diagnosisListRequest.doCode
                    mobAppLogdtoAPI.MH_CODE = diagnosisListRequest.hospitalCode
                    mobAppLogdtoAPI.DESCRIPTION = "/v1/inpatient/diagnosis_list"
                    ' All request headers except userToken, matched case-insensitively, are
                    ' serialised to a JSON object of name/value pairs and stored with the log
                    ' entry.
                    Dim hData = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(h) Not String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(h) h, Function(h) request.Headers(h)))
                    mobAppLogdtoAPI.headerData = hData
                    MobileapptransactioLog(mobAppLogdtoAPI)
                    Return listResponse
                End If
                listResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return listResponse

            Catch ex As Exception
                ' The generic internal-server-error text is used only when no validation message
                ' was set before the exception. Data is cleared so a failed reply never carries a
                ' partial list.
                If IsNothing(listResponse.errorinfo) OrElse IsNothing(listResponse.errorinfo.message) Then

                    listResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                listResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                listResponse.success = False
                listResponse.data = Nothing
                ' The log line records the declaring type, method name, exception message and the
                ' raw request URL, together with the exception object itself.
                generalFunctions.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End Try
            Return listResponse
        End Function

        ''' <summary>
        ''' Returns diagnoses from the patient's other consultations with the same doctor, excluding
        ''' the consultation identified in the request. It uses the same header handling, validation
        ''' pattern and Diagnosis mapping as GetDiagnosisList, but does not require an admit date.
        ''' </summary>
        Public Function GetPreviousDiagnosisList(ByVal diagnosisListRequest As DiagnosisListRequest) As DiagnosisListResponse Implements IEmrAPI.GetPreviousDiagnosisList
            Dim listResponse As New DiagnosisListResponse()
            Dim mobAppSettings As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL()
            Dim generalFunctions As New GenFunction()
            Dim FeedbackDisplayed As Boolean = False
            Dim dtHospitalList As New DataTable()
            Dim dtSelectedICD As DataTable = New DataTable()
            Dim dtPreviousICD As DataTable = New DataTable()
            Try


                Dim request As HttpRequestMessageProperty = CType(ServiceModel.OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)

                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                Dim clientType As String = request.Headers("clientType")
                Dim deviceName As String = request.Headers("deviceName")
                Dim appVersionName As String = request.Headers("appVersionName")
                Dim authentication As Boolean = False

                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If

                listResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                listResponse.data = New DiagnosisListWrap()

                If ValidateUserToken(userToken, userId) Then
                    If String.IsNullOrEmpty(diagnosisListRequest.ipNo) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisListRequest.patientId) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient ID")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisListRequest.doCode) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisListRequest.hospitalCode) Then

                        listResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(listResponse.errorinfo.message)
                    End If
                    If Not IsNothing(diagnosisListRequest.hospitalCode) Then
                        HttpContext.Current.Session("hoCode") = diagnosisListRequest.hospitalCode
                    End If

                    Dim ipDiagnosisBLL As New Cylaza.Sysatro.CAS.Domain.IpDiagnosisBLL()
                    Dim ipCon As New Cylaza.Sysatro.CAS.Core.IPConsultDto()

                    Dim ipConbll As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL()
                    Dim consultationDiag As Integer = 0
                    Dim ipdiagSc As Integer = 0
                    ' dtAdmitDate is never assigned, so the consultation lookup below receives the
                    ' default Date value instead of a parsed admit date.
                    Dim dtAdmitDate As New Date

                    ipCon = ipConbll.GetIPConsultation(diagnosisListRequest.ipNo, diagnosisListRequest.patientId, diagnosisListRequest.doCode, dtAdmitDate, diagnosisListRequest.cvSlNo, diagnosisListRequest.trSlNo, Date.MinValue)

                    ' The load is called with consultation key 0 instead of the current
                    ' consultation's key. Rows belonging to the current consultation are removed
                    ' afterwards by the OPN_KEY<> filter, which uses the OpnKey found above.
                    dtPreviousICD = ipDiagnosisBLL.LoadDiagnosis(diagnosisListRequest.patientId, 0, Nothing, diagnosisListRequest.doCode, "", "")
                    If dtPreviousICD.Rows.Count > 0 Then
                        dtPreviousICD.Columns.Add("Slno")
                        dtPreviousICD.Columns.Add("Removed")
                        Dim dr As DataRow

                        Dim dRows As DataRow()
                        consultationDiag = 0
                        ' Here Slno numbers the other-consultation rows from the most recent visit
                        ' date downwards, not by ICD level as in GetDiagnosisList.
                        dRows = dtPreviousICD.Select("OPN_KEY<>" & ipCon.OpnKey, "VSD_DATE desc")
                        For Each dr In dRows
                            consultationDiag = consultationDiag + 1
                            dr("Slno") = consultationDiag
                            dr("Removed") = "False"
                        Next
                        ' CopyToDataTable throws on an empty row sequence, so the copy is made
                        ' only when at least one row from another consultation exists. Otherwise
                        ' dtSelectedICD stays empty and the reply succeeds with an empty list.
                        If dRows.Length > 0 Then
                            ' The copy is ordered by consultation key, then ICD level, then visit
                            ' date, which differs from the numbering order, so Slno values need
                            ' not ascend down the list. For example, row X (OPN_KEY 7, older
                            ' visit) and row Y (OPN_KEY 5, newer visit) are numbered Y=1 and X=2
                            ' but listed X then Y.
                            dtSelectedICD = dtPreviousICD.Select("OPN_KEY<>" & ipCon.OpnKey, "OPN_KEY desc,ICD_LEVEL asc,VSD_DATE desc").CopyToDataTable()
                        End If
                    End If
                    If IsNothing(dtSelectedICD) Then
                        listResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return listResponse
                    End If
                    listResponse.data.diagnosisList = New List(Of Diagnosis)

                    For Each row As DataRow In dtSelectedICD.Rows
                        listResponse.data.diagnosisList.Add(New Diagnosis() With
                            {
                                .patientId = row("PT_NO") & "",
                                .ipNo = row("VSC_SLNO") & "",
                                .doCode = row("DO_CODE") & "",
                                .doctorName = row("DOCTORNAME") & "",
                                .visitDate = row("VSD_DATE") & "",
                                .type = row("ICD_TYPE") & "",
                                .code = row("ICD_CODE") & "",
                                .level = row("ICD_LEVEL") & "",
                                .description = row("ICD_DESC") & "",
                                .excluded = row("ICDEXCLUDED") & "",
                                .favourite = row("FAVOURITE") & "",
                                .version = row("ICC_VERSION") & "",
                                .catCode = row("DGCAT_CODE") & "",
                                .slNo = row("Slno") & "",
                                .removed = row("Removed") & ""
                            })
                    Next
                    ' otherDiagnosis still comes from the consultation identified in the request,
                    ' not from the previous consultations listed above.
                    listResponse.data.otherDiagnosis = ipCon.IPOthrDiagnosis
                    listResponse.success = True
                    listResponse.errorinfo = Nothing


                    Dim mobAppLogdtoAPI As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    mobAppLogdtoAPI.APINAME = "GetPreviousDiagnosisList"
                    mobAppLogdtoAPI.DO_CODE = diagnosisListRequest.doCode
                    mobAppLogdtoAPI.MH_CODE = diagnosisListRequest.hospitalCode
                    mobAppLogdtoAPI.DESCRIPTION = "/v1/inpatient/previous_diagnosis_list"
                    Dim hData = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(h) Not String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(h) h, Function(h) request.Headers(h)))
                    mobAppLogdtoAPI.headerData = hData
                    MobileapptransactioLog(mobAppLogdtoAPI)
                    Return listResponse
                End If
                listResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return listResponse

            Catch ex As Exception
                ' Failures follow the same rule as GetDiagnosisList: a validation message set
                ' before the throw is kept, otherwise the generic internal-server-error text is
                ' used.
                If IsNothing(listResponse.errorinfo) OrElse IsNothing(listResponse.errorinfo.message) Then

                    listResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                listResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                listResponse.success = False
                listResponse.data = Nothing
                generalFunctions.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End Try
            Return listResponse
        End Function

        ''' <summary>
        ''' Sets the favourite flag of one ICD code and version for a doctor by wrapping a single
        ''' DiagnosisDto in a list for SaveFavourite. The reply echoes the request object back as
        ''' its data.
        ''' </summary>
        Public Function AddRemoveDiagnosisFavourites(ByVal diagnosisFavouritesAddRequestList As DiagnosisFavouritesAddRequestList) As DiagnosisFavouritesAddResponse Implements IEmrAPI.AddRemoveDiagnosisFavourites
            Dim favouritesResponse As New DiagnosisFavouritesAddResponse()
            Dim mobAppSettings As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL()
            Dim generalFunctions As New GenFunction()
            Dim FeedbackDisplayed As Boolean = False
            Dim dtSelectedICD As New DataTable()
            Try

                Dim request As HttpRequestMessageProperty = CType(ServiceModel.OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)

                Dim userToken As String = request.Headers("userToken")
                Dim userId As String = request.Headers("userId")
                Dim userType As String = request.Headers("userType")
                Dim clientType As String = request.Headers("clientType")
                Dim deviceName As String = request.Headers("deviceName")
                Dim appVersionName As String = request.Headers("appVersionName")

                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If

                ' apiVersion is set before authentication so every reply, including a failed one,
                ' reports it.
                favouritesResponse.apiVersion = AssemblyInfo.GetVersionNumber()

                If ValidateUserToken(userToken, userId) Then



                    Dim dtBLL As New Cylaza.Sysatro.CAS.Domain.DiagnosisBLL
                    Dim login As Cylaza.Sysatro.CAS.Core.DiagnosisDto
                    Dim lDtoAPI As New List(Of Cylaza.Sysatro.CAS.Core.DiagnosisDto)
                    login = New Cylaza.Sysatro.CAS.Core.DiagnosisDto
                    ' Doctor code, ICD code, version and favourite are all required. As in the
                    ' list methods, each failed check sets errorinfo and throws so the catch block
                    ' returns that message.
                    If String.IsNullOrEmpty(diagnosisFavouritesAddRequestList.doCode) Then

                        favouritesResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor Code")
                        Throw New Exception(favouritesResponse.errorinfo.message)
                    End If

                    If String.IsNullOrEmpty(diagnosisFavouritesAddRequestList.code) Then

                        favouritesResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Code")
                        Throw New Exception(favouritesResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisFavouritesAddRequestList.version) Then

                        favouritesResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Version")
                        Throw New Exception(favouritesResponse.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(diagnosisFavouritesAddRequestList.favourite) Then

                        favouritesResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Favourites")
                        Throw New Exception(favouritesResponse.errorinfo.message)
                    End If
                    ' Single quotes are doubled in the doctor code, ICD code and version, so O'X
                    ' is stored in the DTO as O''X. The favourite value is passed through
                    ' unchanged.
                    login.Do_Code = diagnosisFavouritesAddRequestList.doCode.Replace("'", "''")
                    login.ICD_Code = diagnosisFavouritesAddRequestList.code.Replace("'", "''")
                    login.ICD_Version = diagnosisFavouritesAddRequestList.version.Replace("'", "''")
                    login.Favourite = diagnosisFavouritesAddRequestList.favourite
                    lDtoAPI.Add(login)
                    ' A False result from SaveFavourite does not throw. The reply still echoes the
                    ' request, reports success False with an internal-server-error message, and
                    ' the transaction log below is written in both cases.
                    If dtBLL.SaveFavourite(lDtoAPI) Then
                        favouritesResponse.data = diagnosisFavouritesAddRequestList
                        favouritesResponse.success = True
                        favouritesResponse.errorinfo = Nothing
                    Else
                        favouritesResponse.data = diagnosisFavouritesAddRequestList
                        favouritesResponse.success = False
                        favouritesResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                    End If

                    Dim mobAppLogdtoAPI As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    mobAppLogdtoAPI.APINAME = "AddRemoveDiagnosisFavourites"
                    mobAppLogdtoAPI.SUBMODULE = "Diagnosis"
                    mobAppLogdtoAPI.DO_CODE = diagnosisFavouritesAddRequestList.doCode
                    ' Unlike the two list methods, this entry records the userId header as US_CODE
                    ' and writes an empty hospital code.
                    mobAppLogdtoAPI.US_CODE = userId
                    mobAppLogdtoAPI.MH_CODE = ""
                    mobAppLogdtoAPI.DESCRIPTION = "/v1/inpatient/diagnosis_favourites_add_remove"
                    Dim hData = Newtonsoft.Json.JsonConvert.SerializeObject(request.Headers.AllKeys.Where(Function(h) Not String.Equals(h, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(h) h, Function(h) request.Headers(h)))
                    mobAppLogdtoAPI.headerData = hData
                    MobileapptransactioLog(mobAppLogdtoAPI)
                    Return favouritesResponse
                End If
                favouritesResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed")
                Return favouritesResponse

            Catch ex As Exception
                ' data is cleared on exception, so the request echo is returned only when the code
                ' reached the SaveFavourite step.
                If IsNothing(favouritesResponse.errorinfo) OrElse IsNothing(favouritesResponse.errorinfo.message) Then

                    favouritesResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error")
                End If
                favouritesResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                favouritesResponse.success = False
                favouritesResponse.data = Nothing
                generalFunctions.AddToLogFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End Try
            Return favouritesResponse
        End Function

#End Region

    End Class
End Namespace

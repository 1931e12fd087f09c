' Provides a WCF service for reading pending lab procedures for an analyzer, writing analyzer
' results back, recording radiology study status, and registering patients with billed studies.
' Each public operation first builds a response envelope with apiVersion, success, errorinfo and
' data. It then calls AuthenticateRequest, which reads the AuthUser and AuthKey HTTP headers and
' checks them through CheckUserExist, and after that validates its input and calls business-layer
' classes. A failed check stores an ErrorInfo from SetError (101 for authentication, 107 for
' input) and throws. Each operation's catch keeps that code, turns anything else into 500, sets
' success False, logs through GenFunction.AddToLogFile and returns the envelope. The class
' requires ASP.NET compatibility mode because the operations use HttpContext.Current for logging
' and session state.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.Web.Script.Serialization

Namespace LabResultAPI
    ' NOTE: You can use the "Rename" command on the "Refactor" menu to change the class name "LabResultAPI" in code, svc and config file together.
    ' NOTE: In order to launch WCF Test Client for testing this service, please select LabResultAPI.svc or LabResultAPI.svc.vb at the Solution Explorer and start debugging.
    <System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
    Public Class LabResultAPI
        Implements ILabResultAPI

        ''' <summary>
        ''' Returns the procedures for one analyzer, selected either by sample id or by a start
        ''' date. facilityId and analyzerId are required, and at least one of sampleId and dateFrom
        ''' must be given. On success errorinfo is cleared and data holds one Procedures entry per
        ''' row the business layer returns.
        ''' </summary>
        Public Function getLabProcedures(ByVal procedureListRequest As ProcedureListRequest) As ProcedureList Implements ILabResultAPI.getLabProcedures
            Dim res As New ProcedureList
            Dim lrbl As New Cylaza.Sysatro.CAS.Domain.LabResultApiBLL
            Dim gen As New GenFunction
            Dim dt As New DataTable

            ' Stays at the DateTime default unless dateFrom parses, so a request with only a
            ' sample id passes that default to GetProcedureList.
            Dim dt1 As DateTime
            Try
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.data = New ProcedureListWrap
                ' AuthenticateRequest always returns an ErrorInfo built by SetError, so errorinfo
                ' is not Nothing past this point. A successful check leaves code 0, which the
                ' catch treats as no specific error recorded.
                res.errorinfo = AuthenticateRequest()

                If res.errorinfo.code = "101" Then
                    res.errorinfo = SetError(101, "Authentication Failed. Invalid Credentials")
                    Throw New System.Exception("Authentication Failed. Invalid Credentials")
                End If

                If String.IsNullOrEmpty(procedureListRequest.facilityId) Then
                    res.errorinfo = SetError(107, "Invalid Facility Id")
                    Throw New System.Exception("Invalid Facility Id")
                End If

                ' Checked after the facility id and before the analyzer id, so a request missing
                ' facility and everything else reports the facility message first.
                If String.IsNullOrEmpty(procedureListRequest.sampleId) And String.IsNullOrEmpty(procedureListRequest.dateFrom) Then
                    res.errorinfo = SetError(107, "Please Provide Either Sample Id Or Date From to Proceed !.")
                    Throw New System.Exception("Invalid Sample Id")
                End If
                If String.IsNullOrEmpty(procedureListRequest.analyzerId) Then
                    res.errorinfo = SetError(107, "Invalid Analyzer Id")
                    Throw New System.Exception("Invalid Analyzer Id")
                End If
                ' dateFrom is parsed whenever present, including when sampleId is also set, so a
                ' malformed date rejects the request in either case. The expected text is day
                ' first with a 12-hour clock and AM/PM.
                If Not String.IsNullOrEmpty(procedureListRequest.dateFrom) Then
                    If gen.ConvertToDate(procedureListRequest.dateFrom, dt1, "dd/MM/yyyy hh:mm:ss tt") = False Then
                        res.errorinfo = SetError(107, "Invalid Date From")
                        Throw New System.Exception("Invalid Date From")
                    End If
                End If
                ' sampleId takes priority. If both values are supplied, the sample-id branch runs
                ' and the parsed date is still passed along. Only when sampleId is empty is the
                ' query made with an empty sample id and the date.
                If Not String.IsNullOrEmpty(procedureListRequest.sampleId) Then
                    dt = lrbl.GetProcedureList(procedureListRequest.analyzerId, procedureListRequest.sampleId, procedureListRequest.facilityId, dt1)
                ElseIf Not String.IsNullOrEmpty(procedureListRequest.dateFrom) AndAlso String.IsNullOrEmpty(procedureListRequest.sampleId) Then
                    dt = lrbl.GetProcedureList(procedureListRequest.analyzerId, "", procedureListRequest.facilityId, dt1)
                End If

                ' dt starts as an empty table, so this fires only when GetProcedureList itself
                ' returns Nothing. The response then carries a 500 error and an empty data
                ' wrapper, and it returns without going through the catch or the log.
                If IsNothing(dt) Then
                    res.errorinfo = SetError(500, "Internal Server Error")
                    Return res
                End If

                For Each dr As DataRow In dt.Rows
                    Dim pro As New Procedures

                    With pro
                        ' The columns from here through SMC_DATE are read without a DBNull check.
                        ' A null in any of them fails the conversion and ends in the catch as a
                        ' 500.
                        .testCode = dr("EPC_PDCODE")
                        .sendFlag = Trim(dr("EPC_SEND"))

                        .billSerial = dr("BMC_SLNO")
                        .billItemSerial = dr("BMC_CNT")

                        ' SMC_DATE is formatted with the same day-first, 12-hour pattern that
                        ' dateFrom is parsed with, so both use one text format.
                        .sampleDate = gen.GetDateString(dr("SMC_DATE"), "dd/MM/yyyy hh:mm:ss tt")

                        ' Each optional column from here on falls back to an empty string, or to 0
                        ' for the three age parts, so these fields are never null in the response.
                        If Not IsDBNull(dr("EPC_SMCODE")) Then
                            .sampleTypeCode = dr("EPC_SMCODE")
                        Else
                            .sampleTypeCode = ""
                        End If

                        If Not IsDBNull(dr("PT_NO")) Then
                            .patientId = dr("PT_NO")
                        Else
                            .patientId = ""
                        End If

                        If Not IsDBNull(dr("PTC_NAME")) Then
                            .patientName = dr("PTC_NAME")
                        Else
                            .patientName = ""
                        End If

                        If Not IsDBNull(dr("PTC_SEX")) Then
                            .gender = dr("PTC_SEX")
                        Else
                            .gender = ""
                        End If

                        If Not IsDBNull(dr("PTN_YEARAGE")) Then
                            .yearAge = dr("PTN_YEARAGE")
                        Else
                            .yearAge = 0
                        End If
                        If Not IsDBNull(dr("PTN_MONTHAGE")) Then
                            .monthAge = dr("PTN_MONTHAGE")
                        Else
                            .monthAge = 0
                        End If
                        If Not IsDBNull(dr("PTN_DAYAGE")) Then
                            .dayAge = dr("PTN_DAYAGE")
                        Else
                            .dayAge = 0
                        End If

                        If Not IsDBNull(dr("DOB")) Then
                            .dateOfBirth = dr("DOB")
                        Else
                            .dateOfBirth = ""
                        End If

                        If Not IsDBNull(dr("SMC_SLNO")) Then
                            .sampleId = dr("SMC_SLNO")
                        Else
                            .sampleId = ""
                        End If
                        If Not IsDBNull(dr("DOC_NAME")) Then
                            .doctorName = dr("DOC_NAME")
                        Else
                            .doctorName = ""
                        End If
                    End With

                    ' Rows are appended in the order the table returns them. An empty table gives
                    ' success with an empty list.
                    res.data.labProcedureList.Add(pro)
                Next
                res.success = True
                res.errorinfo = Nothing
                Return res

            Catch ex As Exception
                ' Validation failures set errorinfo before throwing, and the catch keeps that
                ' value. It substitutes 500 when only the passed authentication (code 0) was set.
                If IsNothing(res.errorinfo) OrElse res.errorinfo.code = 0 Then
                    res.errorinfo = SetError(500, "Internal Server Error")
                End If
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                res.data = Nothing
                ' The log entry combines the class and method names, the exception message and the
                ' request's raw URL, read through HttpContext.Current.
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return res
            End Try
        End Function
        ''' <summary>
        ''' Reads the AuthUser and AuthKey headers from the current WCF HTTP request and returns an
        ''' ErrorInfo. It gives code 0 with an empty message when CheckUserExist accepts the pair,
        ''' otherwise 101. Any failure while reading the headers, such as a message with no
        ''' httpRequest property, is logged and also reported as 101, so callers only need to test
        ''' for 101.
        ''' </summary>
        Private Function AuthenticateRequest() As ErrorInfo
            Try
                Dim headerAuthkey As String = DirectCast(DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("AuthKey"), String)
                Dim headerUsername As String = DirectCast(DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("AuthUser"), String)

                ' A header that is absent comes back as Nothing, so missing and empty values are
                ' treated alike and rejected without a database lookup.
                If String.IsNullOrEmpty(headerUsername) Or String.IsNullOrEmpty(headerAuthkey) Then
                    Return SetError(101, "Authentication Failed. Invalid Credentials")
                Else
                    If CheckUserExist(headerUsername, headerAuthkey) Then
                        Return SetError(0, "")
                    Else
                        Return SetError(101, "Authentication Failed")
                    End If
                End If
            Catch ex As Exception
                Dim gen As New GenFunction
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return SetError(101, "Authentication Failed")
            End Try
        End Function
        ''' <summary>
        ''' Builds a new ErrorInfo on each call, so responses never share an instance and callers
        ''' can overwrite res.errorinfo freely.
        ''' </summary>
        Private Function SetError(ByVal code As Integer, ByVal message As String) As ErrorInfo
            Dim errOb As New ErrorInfo
            errOb.code = code
            errOb.message = message
            Return errOb
        End Function

        ''' <summary>
        ''' Asks LabResultApiBLL.ValidateUser about the user name and key and accepts only a result
        ''' that converts to exactly 1. A result of 0 or any other number returns False, and so does
        ''' a lookup or conversion failure, which is also logged.
        ''' </summary>
        Private Function CheckUserExist(ByVal UserName As String, ByVal AuthorizationID As String) As Boolean
            Dim gen As New GenFunction
            Dim lrbl As New Cylaza.Sysatro.CAS.Domain.LabResultApiBLL
            Try
                Dim dataExist = CInt(lrbl.ValidateUser(UserName, AuthorizationID))
                If IsNothing(dataExist) Then
                    Throw New Exception("Invalid User")
                End If
                If dataExist = 1 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As System.Exception
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Writes each analyzer result in the request to the lab records and returns the same
        ''' result list with updateStatus and testCode filled in. The request is rejected up front
        ''' for a missing facility, sample or analyzer id, or when analyzerId maps to no analyzer
        ''' code. After that, problems with a single result do not stop the loop.
        ''' </summary>
        Public Function updateLabResults(ByVal UpdateResultRequest As UpdateResultRequest) As UpdateResultResponse Implements ILabResultAPI.updateLabResults
            Dim res As New UpdateResultResponse
            Dim gen As New GenFunction
            Dim lrbl As New Cylaza.Sysatro.CAS.Domain.LabResultApiBLL
            Try
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.errorinfo = AuthenticateRequest()

                If res.errorinfo.code = "101" Then
                    res.errorinfo = SetError(101, "Authentication Failed. Invalid Credentials")
                    Throw New System.Exception("Authentication Failed. Invalid Credentials")
                End If

                If String.IsNullOrEmpty(UpdateResultRequest.facilityId) Then
                    res.errorinfo = SetError(107, "Invalid Facility Id")
                    Throw New System.Exception("Invalid Facility Id")
                End If

                If String.IsNullOrEmpty(UpdateResultRequest.sampleId) Then
                    res.errorinfo = SetError(107, "Invalid Sample Number")
                    Throw New System.Exception("Invalid Sample Id")
                End If
                If String.IsNullOrEmpty(UpdateResultRequest.analyzerId) Then
                    res.errorinfo = SetError(107, "Invalid Analyzer Id")
                    Throw New System.Exception("Invalid Analyzer Id")
                End If

                ' The analyzer code, not the request's analyzerId, is what UpdateLabResult stores
                ' as EquipmentID, while the bill lookups below still use analyzerId.
                Dim analyzercode As String = lrbl.GetAnalyzerCode(UpdateResultRequest.analyzerId)
                If String.IsNullOrEmpty(analyzercode) Then
                    res.errorinfo = SetError(107, "Invalid Analyzer Id")
                    Throw New System.Exception("Invalid Analyzer Id")
                End If
                Dim dt As DataTable
                ' Each TestResult is changed in place and the same list is returned as data, so
                ' the response mirrors the request with bill serials, updateStatus and testCode
                ' rewritten. A Nothing results list throws here and becomes a 500.
                For Each reslt As Cylaza.Sysatro.RestAPI.LabResultAPI.TestResult In UpdateResultRequest.results
                    dt = New DataTable()
                    Dim actprocodecode As String = ""
                    ' When a bill row is found, its BMC_SLNO, BMC_CNT and PD_CODE replace the
                    ' caller's bill serials and supply the procedure code. When no row exists, the
                    ' caller-supplied serials are used with an empty procedure code.
                    dt = lrbl.GetItemBillDetails(UpdateResultRequest.analyzerId, UpdateResultRequest.sampleId, UpdateResultRequest.facilityId, reslt.testCode)
                    If dt.Rows.Count > 0 Then
                        reslt.billSerial = IIf(Not IsDBNull(dt.Rows(0).Item("BMC_SLNO")), dt.Rows(0).Item("BMC_SLNO"), "")
                        reslt.billItemSerial = IIf(Not IsDBNull(dt.Rows(0).Item("BMC_CNT")), dt.Rows(0).Item("BMC_CNT"), "")
                        actprocodecode = IIf(Not IsDBNull(dt.Rows(0).Item("PD_CODE")), dt.Rows(0).Item("PD_CODE"), "")
                    End If
                    ' GetProcedureCode returns two codes joined by '|'. The first is sent as the
                    ' sub-test code and the second as the main test code.
                    Dim inscode As String = lrbl.GetProcedureCode(UpdateResultRequest.sampleId, reslt.billSerial, reslt.billItemSerial, actprocodecode)
                    ' A missing code only records a 107 message and moves on. Later results are
                    ' still processed, success is still True, and errorinfo keeps the message of
                    ' the last result that failed this lookup.
                    If String.IsNullOrEmpty(inscode) Then
                        res.errorinfo = SetError(107, "SampleId : - " & UpdateResultRequest.sampleId & " with BillSerial :- " & reslt.billSerial & " and Bill Item Serial :- " & reslt.billItemSerial & " Sample not found")
                    Else
                        ' Example: inscode "H12|H10" gives newval(0) "H12" and newval(1) "H10",
                        ' and testCode becomes "H12|H10". A value without '|' makes newval(1)
                        ' throw, and the whole request ends in the catch.
                        Dim newval As String() = inscode.Split("|"c)
                        ' The port is fixed at "1" and SerialNo is empty for every result.
                        ' updateStatus is False when the write fails, because UpdateLabResult
                        ' catches its own exceptions.
                        reslt.updateStatus = UpdateLabResult(analyzercode, "1", UpdateResultRequest.sampleId, newval(0), reslt.resultCharacter, reslt.resultNumeric, "", reslt.billSerial, newval(1))
                        reslt.testCode = newval(0) & "|" & newval(1)
                    End If
                Next

                ' data is set only here on success; the catch replaces it with Nothing. A request
                ' that fails after some results were written therefore returns none of their
                ' statuses.
                res.data = UpdateResultRequest.results
                res.success = True

                Return res
            Catch ex As Exception
                ' Keeps a 101 or 107 that was set before the throw, including a 107 left by a
                ' failed procedure-code lookup earlier in the loop. Only Nothing or code 0 becomes
                ' 500.
                If IsNothing(res.errorinfo) OrElse res.errorinfo.code = 0 Then
                    res.errorinfo = SetError(500, "Internal Server Error")
                End If
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                res.data = Nothing
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return res
            End Try
        End Function


        ''' <summary>
        ''' Copies the arguments onto a LabResultUpdation object, passes it to
        ''' LabResultBLL.UpdateLabResultFromInterface and returns that call's Boolean. Exceptions
        ''' are logged and turned into False, so one failing result cannot stop updateLabResults
        ''' from processing the rest.
        ''' </summary>
        Private Function UpdateLabResult(ByVal EquipmentID As String, ByVal PortNo As String, ByVal SampleNo As String, ByVal SubTestCode As String, ByVal CharacterResult As String, ByVal NumericResult As Double, ByVal SerialNo As String, ByVal BillNo As String, ByVal MainTestCode As String) As Boolean
            Dim gen As New GenFunction
            Dim lr As New Cylaza.Sysatro.CAS.Core.LabResultUpdation

            Try
                With lr
                    .EquipmentID = EquipmentID
                    .PortNo = PortNo
                    .SampleNo = SampleNo
                    .SubTestCode = SubTestCode
                    .CharacterResult = CharacterResult
                    .NumericResult = NumericResult
                    .SerialNo = SerialNo
                    .BillNo = BillNo
                    .MainTestCode = MainTestCode
                End With

                Dim dr = New Cylaza.Sysatro.CAS.Domain.LabResultBLL().UpdateLabResultFromInterface(lr)
                Return dr
            Catch ex As Exception
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Records a radiology study status for a patient. patientId and a parseable completedTime
        ''' are required, while status and accessionNo go to the business layer without checks.
        ''' data.studyStatus carries UpdateStudyStatus's Boolean, so success True can come with
        ''' studyStatus False.
        ''' </summary>
        Public Function updateStudyStatus(ByVal studyStatusRequest As StudyStatusRequest) As StudyStatusResponse Implements ILabResultAPI.updateStudyStatus
            Dim res As New StudyStatusResponse
            Dim lrbl As New Cylaza.Sysatro.CAS.Domain.LabResultApiBLL
            Dim gen As New GenFunction
            Dim dt As New DataTable
            Dim lis As Boolean = False
            Try
                Dim radstdstat As New RadilogyResultStatus
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.errorinfo = AuthenticateRequest()

                If res.errorinfo.code = "101" Then
                    res.errorinfo = SetError(101, "Authentication Failed. Invalid Credentials")
                    Throw New System.Exception("Authentication Failed. Invalid Credentials")
                End If

                If String.IsNullOrEmpty(studyStatusRequest.patientId) Then
                    res.errorinfo = SetError(107, "Invalid Patient Id")
                    Throw New System.Exception("Invalid Patient Id")
                End If

                Dim tdate As New DateTime
                ' completedTime uses the same day-first, 12-hour AM/PM pattern as dateFrom in
                ' getLabProcedures.
                If gen.ConvertToDate(studyStatusRequest.completedTime, tdate, "dd/MM/yyyy hh:mm:ss tt") = False Then
                    res.errorinfo = SetError(107, "Invalid Completed Time")
                    Throw New System.Exception("Invalid Completed Time")
                End If

                lis = lrbl.UpdateStudyStatus(studyStatusRequest.patientId, studyStatusRequest.status, tdate, studyStatusRequest.accessionNo)
                radstdstat.studyStatus = lis
                res.data = radstdstat
                res.success = True
                ' Clearing errorinfo drops the code-0 result of authentication, matching the other
                ' operations' success responses.
                res.errorinfo = Nothing
                Return res

            Catch ex As Exception
                If IsNothing(res.errorinfo) OrElse res.errorinfo.code = 0 Then
                    res.errorinfo = SetError(500, "Internal Server Error")
                End If
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                res.data = Nothing
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return res
            End Try
        End Function

        ''' <summary>
        ''' Registers a radiology patient when the patient id is not already on file, then creates
        ''' one zero-amount bill with an item per requested study. It returns the bill's order id
        ''' and the studies with their accession numbers. All input checks, including every study's
        ''' procedure name and the hospital, salutation and default lookups, run before the patient
        ''' or the bill is saved.
        ''' </summary>
        Public Function RISPatientDetails(ByVal _RISPatientDetails As RISPatientDetails) As RISResponse Implements ILabResultAPI.RISPatientDetails
            Dim res As New RISResponse
            Dim lrbl As New Cylaza.Sysatro.CAS.Domain.LabResultApiBLL
            Dim gen As New GenFunction
            Dim dt As New DataTable
            Dim patbll As New Cylaza.Sysatro.CAS.Domain.RegistrationBLL
            Dim pat As New Cylaza.Sysatro.CAS.Core.PatientDto
            Try
                Dim radstdstat As New RadilogyResultStatus
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.errorinfo = AuthenticateRequest()

                If res.errorinfo.code = "101" Then
                    res.errorinfo = SetError(101, "Authentication Failed. Invalid Credentials")
                    Throw New System.Exception("Authentication Failed. Invalid Credentials")
                End If

                If String.IsNullOrEmpty(_RISPatientDetails.hospitalCode) Then
                    res.errorinfo = SetError(107, "Invalid Hospital code")
                    Throw New System.Exception("Invalid Hospital code")
                End If
                ' Session is available because the class requires ASP.NET compatibility mode. The
                ' hospital code is stored before the remaining checks, so it is set for the
                ' business-layer calls that follow in this request, even if the request is later
                ' rejected.
                HttpContext.Current.Session.Item("hoCode") = _RISPatientDetails.hospitalCode

                If String.IsNullOrEmpty(_RISPatientDetails.patientId) Then
                    res.errorinfo = SetError(107, "Invalid Patient Id")
                    Throw New System.Exception("Invalid Patient Id")
                Else
                    ' Ids shorter than 10 characters go through PatientBLL.PatientNumberConvert.
                    ' For example, a 6-character id is converted, while a 10-character one is used
                    ' as is. The converted id is what the existence check, registration and bill
                    ' use.
                    If _RISPatientDetails.patientId.Length < 10 Then
                        Dim pbll As New Cylaza.Sysatro.CAS.Domain.PatientBLL
                        _RISPatientDetails.patientId = pbll.PatientNumberConvert(_RISPatientDetails.patientId)

                    End If
                End If

                If String.IsNullOrEmpty(_RISPatientDetails.patientName) Then
                    res.errorinfo = SetError(107, "Invalid Patient Name")
                    Throw New System.Exception("Invalid Patient Name")
                End If


                ' Every study is checked before any is billed. A Nothing studies list throws here
                ' and becomes a 500.
                For Each Studobj As studies In _RISPatientDetails.studies
                    If String.IsNullOrEmpty(Studobj.procedure) Then
                        res.errorinfo = SetError(107, "Invalid Procedure Name")
                        Throw New System.Exception("Invalid Procedure Name")
                    End If
                Next


                Dim mh As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim mhbll As New Cylaza.Sysatro.CAS.Domain.HospitalBLL
                Dim crit As New Cylaza.Sysatro.CAS.Core.Criteria

                ' Retrieve is called with an empty Criteria and the first hospital returned is
                ' taken. The request's trimmed hospitalCode must equal its HospitalCode, and an
                ' empty result leaves mh as Nothing, which throws and becomes a 500.
                mh = mhbll.Retrieve(crit).ElementAtOrDefault(0)

                If _RISPatientDetails.hospitalCode.Trim() <> mh.HospitalCode Then
                    res.errorinfo = SetError(107, "Invalid Hospital code")
                    Throw New System.Exception("Invalid Hospital code")
                End If
                Dim usrpbl As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
                Dim saa As String = ""
                ' The default salutation is put on the bill as sa_Code, while the patient record
                ' is saved with an empty SalutationCode.
                saa = usrpbl.GetDefaultSaCode(_RISPatientDetails.hospitalCode)
                If saa.Trim = "" Then
                    res.errorinfo = SetError(107, "Salutation Not Found")
                    Throw New System.Exception("Salutation Not Found")
                End If
                Dim billbll As New Cylaza.Sysatro.CAS.Domain.BillingBLL
                Dim dt1 As New DataTable
                Dim defdoctocode As String = ""
                Dim defusercode As String = ""
                dt1 = billbll.GetDefaultDoctor(_RISPatientDetails.hospitalCode)
                ' When no row comes back, no error is raised and the default doctor and user codes
                ' stay empty. When a row exists, both columns must be non-empty.
                If dt1.Rows.Count > 0 Then
                    If dt1.Rows(0)("MHC_BILL_DEFDOCODE").ToString = "" Then
                        res.errorinfo = SetError(107, "Default Doctor Not Found")
                        Throw New System.Exception("Default Doctor Not Found")
                    Else
                        defdoctocode = dt1.Rows(0)("MHC_BILL_DEFDOCODE").ToString
                    End If
                    If dt1.Rows(0)("MHC_LP_DEFUSCODE").ToString = "" Then
                        res.errorinfo = SetError(107, "Default User Not Found")
                        Throw New System.Exception("Default User Not Found")
                    Else
                        defusercode = dt1.Rows(0)("MHC_LP_DEFUSCODE").ToString
                    End If
                End If

                Dim ounit As String = ""
                Dim radobj As New Cylaza.Sysatro.CAS.Domain.RadiologyBLL
                ' The radiology outlet code is reused as the bill's OuCode, CounterCode and
                ' Cn_Code, and as each item's OuCode.
                ounit = radobj.GetRadiooutlet(_RISPatientDetails.hospitalCode)

                pat.PtFullName = _RISPatientDetails.patientName.Trim()
                pat.PtFirstName = _RISPatientDetails.patientName.Trim()
                pat.SalutationCode = ""
                ' dob uses a date-only, day-first pattern. The parse result is not checked, so an
                ' unparseable dob does not reject the request.
                If Trim(_RISPatientDetails.dob) <> "" Then
                    gen.ConvertToDate(_RISPatientDetails.dob.Trim(), pat.PtDOB, "dd/MM/yyyy")
                End If
                ' Val reads the leading number and ignores what follows. For example, "34" and "34
                ' Y" both give 34, and an empty age gives 0.
                pat.YearAge = Val(_RISPatientDetails.age)

                ' VB compares Nothing as equal to "", so an empty or Nothing gender becomes "O" on
                ' both the patient and the request, and the bill's Ptc_Sex below matches the saved
                ' patient.
                If _RISPatientDetails.gender <> "" Then
                    pat.PtGender = _RISPatientDetails.gender
                Else
                    pat.PtGender = "O"
                    _RISPatientDetails.gender = "O"
                End If


                ' Nationality is taken from the first row of the registration details and left
                ' unset when there are no rows.
                Dim newdt = New Cylaza.Sysatro.CAS.Domain.RegistrationBLL().GetPatientRegistrationDetails()
                If newdt.Rows.Count > 0 Then
                    pat.PtNationality = newdt.Rows(0).Item("OPC_NATION").ToString()
                End If
                pat.mhcode = _RISPatientDetails.hospitalCode
                pat.RefClinicMRNNo = _RISPatientDetails.patientId

                Dim finptno As String = ""
                Dim ipb As New Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
                Dim ptnoval As New Object
                ' An empty result from findValidPtno means the id is not on file, so the patient
                ' is saved under the request id. Otherwise the request id itself is used as the
                ' patient number.
                finptno = ipb.findValidPtno(_RISPatientDetails.patientId)
                If finptno = "" Then
                    ptnoval = patbll.SaveERPatient(pat, _RISPatientDetails.patientId) 'to save patient details
                Else
                    ptnoval = _RISPatientDetails.patientId
                End If

                Dim studlist As New List(Of studies)
                Dim retval As String = ""
                ' Billing happens only when the patient number is a non-empty String. Otherwise no
                ' bill is made, retval stays empty, and the order-id Split below throws, so the
                ' request ends as a 500.
                If TypeOf ptnoval Is String AndAlso ptnoval.ToString().Trim().Length > 0 Then
                    Dim bill As New Cylaza.Sysatro.CAS.Core.BillingDto
                    Dim billitem As Cylaza.Sysatro.CAS.Core.BillingDto
                    Dim billitemlist As New List(Of Cylaza.Sysatro.CAS.Core.BillingDto)
                    Dim Bdate As DateTime = DateTime.Now
                    Dim slno As Integer = 0

                    ' Items are numbered from 1 in request order. BMCCNT puts "00" in front of
                    ' that number, so item 1 is "001" and item 12 is "0012".
                    For Each Studobj As studies In _RISPatientDetails.studies
                        billitem = New Cylaza.Sysatro.CAS.Core.BillingDto
                        slno = slno + 1
                        Dim Pdcode As String = ""
                        ' Apostrophes are removed from procedure and modality before the lookup,
                        ' and appending "" turns a Nothing modality into an empty string. If no
                        ' valid procedure is found, procedureCode is left unset and the item is
                        ' still added.
                        Pdcode = billbll.GetValidProcedure(Studobj.procedure.Replace("'", ""), _RISPatientDetails.hospitalCode, (Studobj.modality & "").Replace("'", ""), ounit, defusercode)
                        If Pdcode <> "" Then
                            billitem.procedureCode = Pdcode
                        End If
                        billitem.ProSlNo = slno
                        billitem.BillNo = ""
                        billitem.BillDate = Bdate
                        billitem.BMCCNT = "00" & slno
                        ' Every item has zero amounts and quantity 1, and shares the bill's date,
                        ' type "C", doctor, user, outlet and hospital.
                        billitem.NetAmount = 0
                        billitem.actualRate = 0
                        billitem.DiscAmount = 0
                        billitem.DiscPerc = 0
                        billitem.Do_Code = defdoctocode
                        billitem.UserCode = defusercode
                        billitem.quantity = 1
                        billitem.OuCode = ounit
                        billitem.billType = "C"
                        billitem.MH_Code = _RISPatientDetails.hospitalCode
                        billitem.IsEdited = False
                        billitem.IsRemoved = False
                        billitem.IsSaved = True
                        billitem.prRemark = ""
                        billitem.BDC_PRODESC = Studobj.procedure.Replace("'", "")
                        ' An empty or Nothing accessionNo gets a generated one: the current time
                        ' as yyyyMMddHHmmss followed by a random number from 1 to 1499, padded to
                        ' four digits. For example, a random 37 gives the 14 time digits plus
                        ' "0037".
                        If Studobj.accessionNo = "" Then
                            billitem.AccessionNo = DateTime.Now.ToString("yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture) & New Random().[Next](1, 1500).ToString().PadLeft(4, "0"c)
                        Else
                            billitem.AccessionNo = Studobj.accessionNo.Replace("'", "")
                        End If
                        ' The response list echoes each study with the accession number actually
                        ' billed, which is how a caller receives any generated value.
                        Dim st As New studies
                        st.accessionNo = billitem.AccessionNo
                        st.procedure = Studobj.procedure
                        st.modality = Studobj.modality
                        studlist.Add(st)
                        billitemlist.Add(billitem)
                    Next
                    bill.OuCode = ounit
                    bill.MultiHospitalCode = _RISPatientDetails.hospitalCode
                    bill.MH_Code = _RISPatientDetails.hospitalCode
                    bill.CounterCode = ounit
                    bill.BillDate = Bdate
                    bill.BillNo = ""
                    bill.Cn_Code = ounit
                    bill.billType = "C"
                    bill.billMode = "O"
                    bill.PatientNo = ptnoval.ToString().Trim()
                    bill.sa_Code = saa
                    bill.PatientName = _RISPatientDetails.patientName.ToUpper()
                    bill.DoctorCode = defdoctocode
                    bill.Do_Code = defdoctocode
                    bill.Ptn_YearAge = Val(_RISPatientDetails.age)
                    bill.Ptn_MonthAge = 0
                    bill.Ptn_DayAge = 0
                    bill.remarks = ""
                    bill.Ptc_Sex = _RISPatientDetails.gender
                    bill.UserCode = defusercode
                    bill.MLC = "N"c

                    ' SaveBilling receives the bill header and all items in one call. Its return
                    ' value is split on '|' below to get the order id.
                    retval = billbll.SaveBilling(bill, billitemlist, Nothing, "", "", "", "", "", "", "")
                End If

                res.success = True
                res.errorinfo = Nothing
                ' The order id is the second '|'-separated part of SaveBilling's return.
                res.orderId = retval.Split("|"c)(1)
                res.studies = studlist
                Return res
            Catch ex As Exception
                ' studies is assigned only after orderId succeeds, so a failed request returns no
                ' studies. This catch does not touch orderId or studies.
                If IsNothing(res.errorinfo) OrElse res.errorinfo.code = 0 Then
                    res.errorinfo = SetError(500, "Internal Server Error")
                End If
                res.apiVersion = AssemblyInfo.GetVersionNumber()
                res.success = False
                gen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
                Return res
            End Try
        End Function

    End Class
End Namespace

Imports Newtonsoft.Json
Imports System.IO
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Net.Mime.MediaTypeNames
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Configuration
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.Globalization

Namespace EMRConnectAPI
    ''' <summary>
    ''' Every public operation follows the same path. It reads the app-token and userToken request
    ''' headers and authenticates the pair. It then checks the payload field by field, returning on
    ''' the first failure, and compares the hospital code with the first stored hospital record.
    ''' Finally it maps the payload onto domain DTOs and calls one save method. Responses use
    ''' errorCode "0" for success, "1" for validation or save failure, "101" for authentication and
    ''' "10" for missing outlet or pharmacy setup. The attribute requires ASP.NET compatibility
    ''' mode, which HttpContext.Current, Session and Server.MapPath below depend on.
    ''' </summary>
    <AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)>
    Public Class EMRConnectAPI
        Implements IEMRConnectAPI
        ''' <summary>
        ''' One instance serves every operation on this service object. It parses dd/MM/yyyy text
        ''' into dates, formats dates for error messages and writes exception logs.
        ''' UpdateClinicalSummaryFile and CheckUserExist create their own GenFunction in addition.
        ''' </summary>
        Dim _genFun As New GenFunction
        ''' <summary>
        ''' The lock is Shared, so one lock object covers every service instance in the process.
        ''' Concurrent Get_patData_K7 calls therefore read, compare and rewrite the K7interval.txt
        ''' timestamp one at a time. Without it, two callers arriving together could both see the
        ''' interval as elapsed and both be served.
        ''' </summary>
        Private Shared ReadOnly _k7IntervalLock As New Object

        ''' <summary>
        ''' Creates a patient when PatientID is blank and edits an existing one when it is filled
        ''' in. Checks run in a fixed order: token, patient ID, first name, gender, DOB text, DOB
        ''' format, hospital code, duplicate search. The first failure returns at once, so a request
        ''' with several problems only reports the earliest one. On success the response PatientID
        ''' is the number returned by CreatePatientAPI.
        ''' </summary>
        Public Function GeneratePatient(_PatientDetails As PatientDetails) As GeneratePatientResponse Implements IEMRConnectAPI.GeneratePatient
            Dim result2 As New GeneratePatientResponse
            Dim _patientDto As New Cylaza.Sysatro.CAS.Core.PatientDto
            Dim _dtUs As New System.Data.DataTable
            Dim appToken As String
            Dim userToken As String
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                ' An absent header comes back as Nothing. appToken is turned into an empty string
                ' just below so that Trim cannot throw. userToken is passed on exactly as read.
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                ' A missing or whitespace-only app-token is rejected with "101" before any
                ' database call is made.
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    ' AuthenticateUser's result is held as Object and compared with 0. Only a zero
                    ' result counts as failure, so any other value lets the request continue to
                    ' the payload checks.
                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If
                'Validate Api Token end here

                Dim regBLL As New Cylaza.Sysatro.CAS.Domain.RegistrationBLL

                ''''''code here for Validate PatientID start
                If _PatientDetails.PatientID.Trim <> "" Then
                    ' A supplied PatientID must resolve through findValidPtno. An empty result
                    ' ends the request with "Invalid Patient ID" and echoes the given ID back. A
                    ' blank PatientID skips this lookup because it means a new registration.
                    Dim _ipAdmn As New Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
                    Dim ptno As String = ""
                    ptno = _ipAdmn.findValidPtno(_PatientDetails.PatientID)
                    If ptno = "" Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Invalid Patient ID"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _PatientDetails.PatientID
                        Return result2
                    End If
                End If
                ''''''code here for Validate PatientID end

                If _PatientDetails.FirstName.Trim = "" Then
                    ' Each blank check trims first, so a value made only of spaces is rejected
                    ' here rather than further down.
                    result2.errorCode = "1"
                    result2.errorMessage = "First Name cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                If _PatientDetails.Gender.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Gender cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If

                If _PatientDetails.DOB.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "DOB cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If

                ' ConvertToDate accepts only the day-first dd/MM/yyyy pattern, and its Boolean
                ' result decides pass or fail. A month-first value with a day above 12, or
                ' ISO-style text, fails here. On success the code relies on PtDOB holding the
                ' parsed date, because that value feeds the duplicate search and the age split
                ' below.
                If Not _genFun.ConvertToDate(_PatientDetails.DOB, _patientDto.PtDOB, "dd/MM/yyyy") Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid DOB"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If

                ' The hospital code must be present before the stored hospital is looked up, so a
                ' blank code reports "cannot be blank" rather than "Invalid".
                If _PatientDetails.HospitalCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Hospital Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                ' Retrieve is called with an empty Criteria and only element 0 is used. The
                ' request is therefore compared with whichever hospital record comes back first.
                ' An empty result throws, and the request ends in the generic "Failed" response
                ' from the catch block.
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                ' The incoming code is trimmed before the comparison but the stored code is not.
                ' Any difference returns "Invalid Hospital Code" without a PatientID.
                If _PatientDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital end
                _patientDto.sProvider = "KK"

                ' A new patient is checked for duplicates on the parsed DOB and the mobile number,
                ' with empty provider and ID arguments. Any match returns errorCode "1" together
                ' with the PT_NO of the first matching row. The caller can then reuse that number
                ' instead of registering the same person twice.
                If _PatientDetails.PatientID.Trim = "" Then
                    _dtUs = regBLL.CheckDuplicatePatientAPI(_patientDto.PtDOB, _PatientDetails.Mobile, "", "")
                    If _dtUs.Rows.Count > 0 Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Patient Already Registered"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _dtUs.Rows(0).Item("PT_NO").ToString
                        Return result2
                    End If
                Else
                    ' An edit runs the same search, narrowed by the fixed provider value set just
                    ' above and by the supplied PatientID. No row means the patient was not
                    ' registered under that provider, and the edit is refused before any data is
                    ' written.
                    _dtUs = regBLL.CheckDuplicatePatientAPI(_patientDto.PtDOB, _PatientDetails.Mobile, _patientDto.sProvider, _PatientDetails.PatientID)
                    If _dtUs.Rows.Count = 0 Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Can't Edit,Patient Not Registered with Lorrimex"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _PatientDetails.PatientID
                        Return result2
                    End If
                End If


                ' PtNo carries the incoming PatientID. It is blank for a new patient and holds the
                ' existing number for an edit, so CreatePatientAPI receives both cases through the
                ' same DTO.
                _patientDto.PtNo = _PatientDetails.PatientID
                _patientDto.mhcode = _PatientDetails.HospitalCode
                _patientDto.HospitalCode = _PatientDetails.HospitalCode
                _patientDto.PtServiceNo = _PatientDetails.ServiceNo
                ' Names and address lines lose single quotes and are upper-cased, so "o'brien"
                ' becomes "OBRIEN". Email loses quotes but keeps its case. A Nothing value in any
                ' of these fields throws, and the request ends in the generic failure response.
                _patientDto.PtFullName = _PatientDetails.FullName.Replace("'", "").ToUpper
                _patientDto.PtFirstName = _PatientDetails.FirstName.Replace("'", "").ToUpper
                _patientDto.PtMiddleName = _PatientDetails.MiddleName.Replace("'", "").ToUpper
                _patientDto.PtLastName = _PatientDetails.LastName.Replace("'", "").ToUpper
                _patientDto.PatientType = _PatientDetails.PatientType

                ' An empty PatientType is stored as "GENERAL". Any other value is stored as sent.
                If _patientDto.PatientType = "" Then
                    _patientDto.PatientType = "GENERAL"
                End If

                ' Gender keeps only its first letter after upper-casing, so "female" becomes "F"
                ' and "male" becomes "M". A value starting with "U" is stored as "O".
                _patientDto.PtGender = Left(_PatientDetails.Gender.ToUpper, 1)
                If _patientDto.PtGender = "U" Then
                    _patientDto.PtGender = "O"
                End If
                Dim dblage As Double
                Dim dtSpan As System.TimeSpan
                ' Age is split from the whole-day count using 365-day years and 30-day months. For
                ' example, 800 days gives 2 years (730 days), leaving 70 days. Those 70 give 2
                ' months (60 days), leaving 10 days. The three parts are approximations, not
                ' calendar differences.
                dtSpan = System.DateTime.Today() - _patientDto.PtDOB
                dblage = dtSpan.Days
                _patientDto.YearAge = Int(dblage / 365)
                dblage = dblage Mod 365
                _patientDto.MonthAge = Int(dblage / 30)
                dblage = dblage Mod 30
                _patientDto.DayAge = dblage

                ' The remaining fields are copied straight across with no validation. Only the
                ' free-text address fields have quotes stripped.
                _patientDto.SalutationCode = _PatientDetails.Salutation
                _patientDto.PtAddress1 = _PatientDetails.Address1.Replace("'", "").ToUpper
                _patientDto.PtAddress2 = _PatientDetails.Address2.Replace("'", "").ToUpper
                _patientDto.PtAddress3 = _PatientDetails.Address3.Replace("'", "").ToUpper
                _patientDto.PtAddress4 = _PatientDetails.Address4.Replace("'", "").ToUpper
                _patientDto.PtPhone = _PatientDetails.LocalPhone
                _patientDto.PrPhone = _PatientDetails.PermanentPhone
                _patientDto.PtNationality = _PatientDetails.Nationality
                _patientDto.PtNationalityCode = _PatientDetails.NationalityCode
                _patientDto.PtEmail = _PatientDetails.Email.Replace("'", "")
                _patientDto.PtMobile = _PatientDetails.Mobile
                _patientDto.PtFax = _PatientDetails.Fax
                _patientDto.PtRegionCode = _PatientDetails.Region
                _patientDto.PtReligion = _PatientDetails.Religion
                _patientDto.PtLanguage = _PatientDetails.Language
                _patientDto.Occupation = _PatientDetails.Occupation
                _patientDto.PrAdd2 = _PatientDetails.PrAdd2.Replace("'", "").ToUpper
                _patientDto.Organisation = _PatientDetails.Organisation
                _patientDto.MartalStatus = _PatientDetails.MaritalStatus
                _patientDto.NextOfKin = _PatientDetails.NextOfKin
                _patientDto.KinRelation = _PatientDetails.KinRelation
                _patientDto.PrAdd1 = _PatientDetails.PrAdd1.Replace("'", "").ToUpper
                _patientDto.PrAdd3 = _PatientDetails.PrAdd3.Replace("'", "").ToUpper
                _patientDto.Foreigner = _PatientDetails.Foreigner
                _patientDto.CountryCode = _PatientDetails.CountryCode
                _patientDto.BloodGorup = _PatientDetails.BloodGorup
                _patientDto.CivilCardNo = _PatientDetails.NationalID
                _patientDto.SchemeCode = _PatientDetails.SchemeCode
                _patientDto.PtPinCode = _PatientDetails.PinCode
                _patientDto.ptmlc = _PatientDetails.MLC
                _patientDto.SourceInfoCode = _PatientDetails.SourceInfo
                _patientDto.PtcInsurance = _PatientDetails.Insurance
                _patientDto.PtcInsuranceCompany = _PatientDetails.InsuranceCompany
                _patientDto.DO_CODE = _PatientDetails.DoctorCode

                ' CreatePatientAPI handles both the insert and the edit and returns the patient
                ' number. A non-blank number means success and is returned as PatientID. An empty
                ' string maps to "Failed" with no ID.
                Dim patntId As String = regBLL.CreatePatientAPI(_patientDto)

                If patntId.ToString.Trim.Length > 0 Then
                    result2.errorCode = "0"
                    result2.errorMessage = "Success"
                    result2.PatientID = patntId
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Failed"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                End If

                Return result2
            Catch ex As Exception
                ' Any exception is logged with the method name, the exception message and the raw
                ' request URL. This includes a field missing from the payload. The caller only
                ' sees errorCode "1" with a blank PatientID.
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                result2.PatientID = ""
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Turns a list of procedure lines into one service request attached to an existing visit.
        ''' Unlike GeneratePatient, the patient ID is always validated. The doctor must exist, and a
        ''' visit for that patient and doctor on the given date must exist. Every line is checked
        ''' inside the loop before the single save call, so one bad line rejects the whole request
        ''' and nothing is stored. The service number assigned by the save comes back in ServiceNo.
        ''' </summary>
        Public Function GenerateServiceRequest(_ProcedureDetails As ServiceDetails) As GenerateServiceResponse Implements IEMRConnectAPI.GenerateServiceRequest
            Dim _ProcSaveBLL As New IPProcRequestBLL
            Dim _procReq As New Cylaza.Sysatro.CAS.Core.ProcedureRequestDto
            Dim _procedureRequestDto As System.Collections.Generic.List(Of Cylaza.Sysatro.CAS.Core.ProcedureRequestDto) = New Generic.List(Of Cylaza.Sysatro.CAS.Core.ProcedureRequestDto)
            Dim _erData As New Cylaza.Sysatro.CAS.Domain.ERDataBLL
            Dim result2 As New GenerateServiceResponse
            Dim _status As Boolean
            Dim appToken As String
            Dim userToken As String
            Dim _ipAdmissionBLL As New Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
            Dim ptno As String = ""
            Dim _billingBasedBLL As New Cylaza.Sysatro.CAS.Domain.BillingBLL
            Dim _oPConsultBLL As New Cylaza.Sysatro.CAS.Domain.OpConsultBLL
            Dim _opconsult As New Cylaza.Sysatro.CAS.Core.OpConsultDto
            Dim admDocName As String = ""
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If
                'Validate Api Token end here

                ''''''code here for Validate PatientID start
                ptno = _ipAdmissionBLL.findValidPtno(_ProcedureDetails.PatientID)
                ' findValidPtno runs on every call here, so a blank PatientID fails with "Invalid
                ' Patient ID" instead of being treated as new.
                If ptno = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Patient ID"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ProcedureDetails.PatientID
                    Return result2
                End If
                ''''''code here for Validate PatientID end

                If _ProcedureDetails.HospitalCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Hospital Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                If _ProcedureDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital end

                'validate doctorcode start
                Dim _doctorBLL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
                Dim _docinfo As New System.Data.DataTable
                ' GetDoctorInfo must return at least one row, or the request ends with "Doctor Not
                ' found". The Doc_Name of the first row is kept only to build the "Visit Not
                ' found" message further down.
                _docinfo = _doctorBLL.GetDoctorInfo(_ProcedureDetails.DoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ProcedureDetails.PatientID
                    Return result2
                End If
                admDocName = _docinfo.Rows(0).Item("Doc_Name").ToString
                'validate doctorcode end

                _procReq.DoctorCode = _ProcedureDetails.DoctorCode
                _procReq.IpNo = _ProcedureDetails.InpatientNo
                _procReq.PatientNo = _ProcedureDetails.PatientID

                _procReq.LabCode = _ProcedureDetails.LabCode

                _procReq.MultiHospitalCode = _ProcedureDetails.HospitalCode

                Dim visitdate As Date
                ' A blank or unparsable VisitDate falls back to today instead of failing. A
                ' malformed date therefore usually shows up as "Visit Not found" for today's date.
                If Not _genFun.ConvertToDate(_ProcedureDetails.VisitDate, visitdate, "dd/MM/yyyy") Then
                    visitdate = Date.Today
                End If
                Dim _dt As New Data.DataTable
                ' The first visit row for this patient, doctor and date supplies VSC_SLNO. If the
                ' patient has several visits with that doctor on the same day, the request is
                ' attached to whichever row comes first.
                _dt = _oPConsultBLL.GetVisitByDate(_ProcedureDetails.PatientID, _ProcedureDetails.DoctorCode, visitdate)
                If _dt.Rows.Count > 0 Then
                    _procReq.VISIT_SLNO = _dt.Rows(0).Item("VSC_SLNO").ToString
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Visit Not found for Dr." & admDocName & " , date " & _genFun.GetDateString(visitdate, "dd/MM/yyyy")
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ProcedureDetails.PatientID

                    Return result2
                End If

                Dim ClinicalOutlet As String
                ' The clinical outlet comes from stored configuration, not from the request. When
                ' it is empty the call fails with errorCode "10" and a blank PatientID, before any
                ' line is examined.
                ClinicalOutlet = _erData.GetClinicalOutlet
                If ClinicalOutlet <> "" Then
                    _procReq.OuCode = ClinicalOutlet
                Else
                    result2.errorCode = "10"
                    result2.errorMessage = "Outlet Code Missing"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = ""
                    Return result2
                End If
                ' _slNo numbers the lines from 1 in request order and is stored as ItemSlno. The
                ' third line in the list gets ItemSlno 3, whatever its procedure code.
                Dim _slNo As Integer
                _slNo = 0
                For Each _ServiceDetailsList As ServiceDetailsList In _ProcedureDetails.ServiceDetailsList
                    Dim _procedureRequest As New Cylaza.Sysatro.CAS.Core.ProcedureRequestDto
                    _slNo = _slNo + 1
                    ' Each procedure code is checked against billing before any other field of the
                    ' line is read. The failing code is returned in ProcedureCode so the caller
                    ' can tell which line was rejected.
                    If Not _billingBasedBLL.CheckValidProcedure(_ServiceDetailsList.ProcedureCode) Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Procedure Not Found"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _ProcedureDetails.PatientID
                        result2.ProcedureCode = _ServiceDetailsList.ProcedureCode
                        Return result2
                    End If

                    _procedureRequest.ProcCode = _ServiceDetailsList.ProcedureCode
                    ' Val reads the leading number of the quantity text. "2" gives 2, "3 units"
                    ' gives 3, and "abc" or an empty string gives 0.
                    _procedureRequest.Qty = Val(_ServiceDetailsList.Quantity)
                    _procedureRequest.Priority = _ServiceDetailsList.Priority
                    _procedureRequest.ItemSlno = _slNo
                    ' Each of the three flags becomes True only for the text "Y". Anything else,
                    ' including a blank, gives False.
                    _procedureRequest.IsSaved = IIf(_ServiceDetailsList.IsSaved = "Y", True, False)
                    _procedureRequest.IsRemoved = IIf(_ServiceDetailsList.IsRemoved = "Y", True, False)
                    _procedureRequest.IsEdited = IIf(_ServiceDetailsList.IsEdited = "Y", True, False)

                    ' A removed line must have a non-blank cancel reason. Trim and Replace are
                    ' called on CancelReason for every line, so the field has to be present even
                    ' on lines that are not removed.
                    If _procedureRequest.IsRemoved = True And _ServiceDetailsList.CancelReason.Trim = "" Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Cancel Reason cannot be blank"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _ProcedureDetails.PatientID
                        result2.ProcedureCode = _ServiceDetailsList.ProcedureCode
                        Return result2
                    End If
                    _procedureRequest.CancelReason = _ServiceDetailsList.CancelReason.Replace("'", "")

                    _procedureRequest.PatientNo = _ProcedureDetails.PatientID
                    ' The request-level ServiceNo is copied onto every line as ProcedureNo, and
                    ' the patient ID is repeated on each line as well.
                    _procedureRequest.ProcedureNo = _ProcedureDetails.ServiceNo

                    _procedureRequestDto.Add(_procedureRequest)
                Next
                Dim _serviceNo As String = ""
                ' _procReq is the header (doctor, IP number, patient, lab, hospital, visit,
                ' outlet) and the list holds the lines. "CA" is passed as a fixed argument.
                ' _serviceNo is filled with the assigned number and is echoed on both the success
                ' and the failure response.
                _status = _ProcSaveBLL.SaveProcedureRequest(_procReq, _procedureRequestDto, "CA", _serviceNo, "")

                If _status Then
                    result2.errorCode = "0"
                    result2.errorMessage = "Success"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ProcedureDetails.PatientID
                    result2.ServiceNo = _serviceNo
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Failed"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ProcedureDetails.PatientID
                    result2.ServiceNo = _serviceNo
                End If
                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                result2.PatientID = ""
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Records an admission request, type "A", from one doctor to another for today or a later
        ''' date. The order of checks is: blank checks on patient, both doctor codes and hospital;
        ''' the hospital match; existence of both doctors; date format and range; a duplicate
        ''' search. A single ReferenceDto is then saved. PatientID is copied into the DTO before any
        ''' check, so the catch block can still echo it.
        ''' </summary>
        Public Function GenerateAdmissionRequest(_AdmissionDetails As AdmissionDetails) As GenerateAdmissionResponse Implements IEMRConnectAPI.GenerateAdmissionRequest
            Dim result2 As New GenerateAdmissionResponse
            Dim _referenceBLL As New Cylaza.Sysatro.CAS.Domain.ReferenceBLL
            Dim _referenceDtoList As Generic.List(Of Cylaza.Sysatro.CAS.Core.ReferenceDto) = New Generic.List(Of Cylaza.Sysatro.CAS.Core.ReferenceDto)
            Dim _referenceDto As New Cylaza.Sysatro.CAS.Core.ReferenceDto
            Dim message As String = ""
            Dim appToken As String
            Dim userToken As String
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If
                'Validate Api Token end here

                _referenceDto.PtNo = _AdmissionDetails.PatientID

                ' A blank PatientID fails immediately. Unlike the other request methods, the ID is
                ' not looked up with findValidPtno here.
                If _AdmissionDetails.PatientID.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Patient ID cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = ""
                    Return result2
                End If

                _referenceDto.ReqByDoctorCode = _AdmissionDetails.ReqByDoctorCode
                If _referenceDto.ReqByDoctorCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request by Doctor Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                ' RequestIpNo is optional and copied without any check.
                _referenceDto.VisitRequestIpNo = _AdmissionDetails.RequestIpNo
                _referenceDto.ReqToDoctorCode = _AdmissionDetails.ReqToDoctorCode
                If _referenceDto.ReqToDoctorCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request To Doctor Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                If _AdmissionDetails.HospitalCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Hospital Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                If _AdmissionDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital end

                'validate doctorcode start
                Dim _doctorBLL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
                Dim _docinfo As New System.Data.DataTable
                ' The two doctor codes are looked up one after the other. _docinfo is cleared and
                ' then replaced by the second lookup, so each failure names the doctor it
                ' concerns.
                _docinfo = _doctorBLL.GetDoctorInfo(_AdmissionDetails.ReqByDoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request By Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                _docinfo.Clear()
                'validate doctorcode end

                'validate doctorcode start
                _docinfo = _doctorBLL.GetDoctorInfo(_AdmissionDetails.ReqToDoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request To Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                'validate doctorcode end
                _referenceDto.RemarksBy = _AdmissionDetails.Remarks.Replace("'", "")
                ' ReqToDate must parse as dd/MM/yyyy. Unlike the visit dates in other methods,
                ' there is no fallback to today.
                If Not _genFun.ConvertToDate(_AdmissionDetails.ReqToDate, _referenceDto.VisiReqToDate, "dd/MM/yyyy") Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Request To Date"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                ' Only dates before today are rejected, because the test is Date.Today greater
                ' than the requested date. A request for today or any later day passes, while
                ' yesterday fails. Both values are date-only, so the time of day plays no part.
                If Date.Today > _referenceDto.VisiReqToDate Then

                    result2.errorCode = "1"
                    result2.errorMessage = "Request date cannot be less than current date"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                Dim _dtub As New System.Data.DataTable
                ' A row already matching patient, type "A", requesting doctor, target doctor,
                ' hospital and date means the same request exists. Changing the date or the target
                ' doctor makes it a new request.
                _dtub = _referenceBLL.CheckDuplicateReference(_AdmissionDetails.PatientID, "A", _AdmissionDetails.ReqByDoctorCode, _AdmissionDetails.ReqToDoctorCode, _AdmissionDetails.HospitalCode, _referenceDto.VisiReqToDate)
                If _dtub.Rows.Count > 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Already Requested for the date"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _AdmissionDetails.PatientID
                    Return result2
                End If
                ' VisitslNo is passed through unchecked. VisiReqByDate records today and
                ' RequestType is always "R".
                _referenceDto.VisitslNo = _AdmissionDetails.VisitslNo
                _referenceDto.VisiReqByDate = Date.Today
                _referenceDto.VisitType = "A"
                _referenceDto.RequestType = "R"
                ' EmergencyPatient is True only for "Y".
                _referenceDto.EmergencyPatient = IIf(_AdmissionDetails.EmergencyPatient = "Y", True, False)
                _referenceDto.RequestToHospital = _AdmissionDetails.HospitalCode
                _referenceDto.MultiHospitalCode = _AdmissionDetails.HospitalCode
                _referenceDtoList.Add(_referenceDto)
                ' Save receives a list holding this one DTO, the hospital code and Nothing as the
                ' fourth argument. message is passed in, but its content is not returned to the
                ' caller.
                If _referenceBLL.Save(_referenceDtoList, message, _referenceDto.MultiHospitalCode, Nothing, "") Then
                    result2.errorCode = "0"
                    result2.errorMessage = "Success"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _referenceDto.PtNo
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Failed"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _referenceDto.PtNo
                End If
                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                ' The catch block echoes PtNo from the DTO. That field already holds the incoming
                ' PatientID unless the failure happened before the first assignment.
                result2.PatientID = _referenceDto.PtNo
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Follows the same flow as GenerateAdmissionRequest but records a visit reference, type
        ''' "V". Here the request date is checked before the doctor lookups. The duplicate search
        ''' uses type "V", so an admission request and a reference for the same doctors and date do
        ''' not block each other.
        ''' </summary>
        Public Function GenerateReferenceRequest(_ReferenceDetails As ReferenceDetails) As GenerateReferenceResponse Implements IEMRConnectAPI.GenerateReferenceRequest
            Dim result2 As New GenerateReferenceResponse
            Dim _referenceBLL As New Cylaza.Sysatro.CAS.Domain.ReferenceBLL
            Dim _referenceDtoList As Generic.List(Of Cylaza.Sysatro.CAS.Core.ReferenceDto) = New Generic.List(Of Cylaza.Sysatro.CAS.Core.ReferenceDto)
            Dim _referenceDto As New Cylaza.Sysatro.CAS.Core.ReferenceDto
            Dim message As String = ""
            Dim appToken As String
            Dim userToken As String
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If
                'Validate Api Token end here

                _referenceDto.PtNo = _ReferenceDetails.PatientID

                If _ReferenceDetails.PatientID.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Patient ID cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = ""
                    Return result2
                End If

                _referenceDto.ReqByDoctorCode = _ReferenceDetails.ReqByDoctorCode
                If _referenceDto.ReqByDoctorCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request by Doctor Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID
                    Return result2
                End If

                ' RequestIpNo is optional here too and is stored without validation.
                _referenceDto.VisitRequestIpNo = _ReferenceDetails.RequestIpNo

                _referenceDto.ReqToDoctorCode = _ReferenceDetails.ReqToDoctorCode
                If _referenceDto.ReqToDoctorCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request To Doctor Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID
                    Return result2
                End If
                If _ReferenceDetails.HospitalCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Hospital Code cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                If _ReferenceDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital end
                _referenceDto.RemarksBy = _ReferenceDetails.Remarks.Replace("'", "")
                ' The date is checked before the doctor lookups in this method, so a bad date is
                ' reported even when a doctor code is also unknown.
                If Not _genFun.ConvertToDate(_ReferenceDetails.ReqToDate, _referenceDto.VisiReqToDate, "dd/MM/yyyy") Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Request To Date"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID
                    Return result2
                End If
                ' As in the admission flow, today and later dates pass and any earlier date is
                ' refused.
                If Date.Today > _referenceDto.VisiReqToDate Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request date cannot be less than current date"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID
                    Return result2
                End If

                'validate doctorcode start
                Dim _doctorBLL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
                Dim _docinfo As New System.Data.DataTable
                _docinfo = _doctorBLL.GetDoctorInfo(_ReferenceDetails.ReqByDoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request By Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID
                    Return result2
                End If
                _docinfo.Clear()
                'validate doctorcode end

                'validate doctorcode start
                _docinfo = _doctorBLL.GetDoctorInfo(_ReferenceDetails.ReqToDoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Request To Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID

                    Return result2
                End If
                'validate doctorcode end

                Dim _dtub As New System.Data.DataTable
                ' Duplicate key as for admissions: patient, requesting doctor, target doctor,
                ' hospital and date, here with type "V".
                _dtub = _referenceBLL.CheckDuplicateReference(_ReferenceDetails.PatientID, "V", _ReferenceDetails.ReqByDoctorCode, _ReferenceDetails.ReqToDoctorCode, _ReferenceDetails.HospitalCode, _referenceDto.VisiReqToDate)
                If _dtub.Rows.Count > 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Already Requested for the date"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ReferenceDetails.PatientID

                    Return result2
                End If
                _referenceDto.VisitslNo = _ReferenceDetails.VisitslNo
                _referenceDto.VisiReqByDate = Date.Today
                ' VisitType "V" is the only field set differently from GenerateAdmissionRequest;
                ' the other fixed values match.
                _referenceDto.VisitType = "V"
                _referenceDto.RequestType = "R"
                _referenceDto.EmergencyPatient = IIf(_ReferenceDetails.EmergencyPatient = "Y", True, False)
                _referenceDto.RequestToHospital = _ReferenceDetails.HospitalCode

                _referenceDto.MultiHospitalCode = _ReferenceDetails.HospitalCode
                _referenceDtoList.Add(_referenceDto)
                If _referenceBLL.Save(_referenceDtoList, message, _referenceDto.MultiHospitalCode, Nothing, "") Then
                    result2.errorCode = "0"
                    result2.errorMessage = "Success"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _referenceDto.PtNo
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Failed"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _referenceDto.PtNo
                End If
                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                result2.PatientID = _referenceDto.PtNo
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Builds a medicine request for an existing visit. The header DTO carries patient, doctor,
        ''' visit serial, hospital, pharmacy and outlet. Each item DTO repeats patient, doctor,
        ''' pharmacy, outlet, hospital and request number, so every saved row is complete on its
        ''' own. All items are checked before SaveMedicineRequest runs, and the request number it
        ''' returns is the success signal.
        ''' </summary>
        Public Function GenerateDrugRequest(_DrugDetails As DrugDetails) As GenerateDrugResponse Implements IEMRConnectAPI.GenerateDrugRequest
            Dim result2 As New GenerateDrugResponse
            Dim _ipAdmissionBLL As New Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
            Dim ptno As String = ""
            Dim _ipMedicineRequestBLL As New Cylaza.Sysatro.CAS.Domain.IPMedicineRequestBLL


            Dim _ipMedicineRequest As System.Collections.Generic.List(Of Cylaza.Sysatro.CAS.Core.IPMedicineRequestDto) = New Generic.List(Of Cylaza.Sysatro.CAS.Core.IPMedicineRequestDto)

            Dim _iPMedicineRequestDto As New Cylaza.Sysatro.CAS.Core.IPMedicineRequestDto
            Dim appToken As String
            Dim userToken As String

            Dim _erData As New Cylaza.Sysatro.CAS.Domain.ERDataBLL
            Dim _medicineBLL As New Cylaza.Sysatro.CAS.Domain.MedicineBLL

            Dim _oPConsultBLL As New Cylaza.Sysatro.CAS.Domain.OpConsultBLL
            Dim _opconsult As New Cylaza.Sysatro.CAS.Core.OpConsultDto
            Dim admDocName As String = ""
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If

                ''''''code here for Validate PatientID start
                ptno = _ipAdmissionBLL.findValidPtno(_DrugDetails.PatientID)
                ' findValidPtno must find the patient, so a blank PatientID fails here as well.
                If ptno = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Patient ID"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID
                    Return result2
                End If
                ''''''code here for Validate PatientID end

                If _DrugDetails.DoctorCode.Trim = "" Then
                    ' The doctor code is checked for blank separately from its lookup further
                    ' down. The blank case therefore gets its own message.
                    result2.errorCode = "1"
                    result2.errorMessage = "Doctor Code Cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID
                    Return result2
                End If

                If _DrugDetails.HospitalCode.Trim = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Hospital Code Cannot be blank"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID
                    Return result2
                End If

                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                If _DrugDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital end


                _iPMedicineRequestDto.PatientNo = _DrugDetails.PatientID
                _iPMedicineRequestDto.DoCode = _DrugDetails.DoctorCode
                Dim _doctorBLL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
                Dim _docinfo As New System.Data.DataTable
                ' The doctor must exist. Its Doc_Name is used only in the "Visit Not found"
                ' message.
                _docinfo = _doctorBLL.GetDoctorInfo(_DrugDetails.DoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID
                    Return result2
                End If
                admDocName = _docinfo.Rows(0).Item("Doc_Name").ToString
                Dim visitdate As Date
                ' A blank or badly formatted VisitDate falls back to today, as in
                ' GenerateServiceRequest.
                If Not _genFun.ConvertToDate(_DrugDetails.VisitDate, visitdate, "dd/MM/yyyy") Then
                    visitdate = Date.Today
                End If
                Dim _dt As New Data.DataTable
                ' The first matching visit's VSC_SLNO goes onto the header only; the item DTOs do
                ' not carry it.
                _dt = _oPConsultBLL.GetVisitByDate(_DrugDetails.PatientID, _DrugDetails.DoctorCode, visitdate)
                If _dt.Rows.Count > 0 Then
                    _iPMedicineRequestDto.VSC_SLNO = _dt.Rows(0).Item("VSC_SLNO").ToString
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Visit Not found for Dr." & admDocName & " , date " & _genFun.GetDateString(visitdate, "dd/MM/yyyy")
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID

                    Return result2
                End If

                _iPMedicineRequestDto.MultiHospitalCode = _DrugDetails.HospitalCode
                Dim PharmacyCode As String
                ' The pharmacy is looked up from configuration by doctor and hospital. An empty
                ' result fails with errorCode "10" before the outlet is checked, so a request
                ' missing both reports only the pharmacy.
                PharmacyCode = _erData.GetClinicalPharmacy(_DrugDetails.DoctorCode, _DrugDetails.HospitalCode)
                If PharmacyCode <> "" Then
                    _iPMedicineRequestDto.PhCode = PharmacyCode
                Else
                    result2.errorCode = "10"
                    result2.errorMessage = "Pharmacy Code Missing"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = ""
                    Return result2
                End If
                Dim clinicalOutlet As String
                clinicalOutlet = _erData.GetClinicalOutlet
                If clinicalOutlet <> "" Then
                    _iPMedicineRequestDto.OUCode = clinicalOutlet
                Else
                    result2.errorCode = "10"
                    result2.errorMessage = "Outlet Code Missing"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = ""
                    Return result2
                End If
                ' SaveOrder numbers the items from 1 in request order.
                Dim _slNo As Integer
                _slNo = 0
                For Each _drugDetailsList As DrugDetailsList In _DrugDetails.DrugDetailsList
                    Dim _iPMedReqItem As New Cylaza.Sysatro.CAS.Core.IPMedicineRequestDto
                    _slNo = _slNo + 1
                    _iPMedReqItem.MedicineCode = _drugDetailsList.ItemCode
                    ' MedicineCode is assigned before the check, but a failed check returns at
                    ' once with the failing code in ItemCode. No later item is examined.
                    If Not _medicineBLL.CheckValidMedicine(_drugDetailsList.ItemCode) Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Medicine Not Found"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _DrugDetails.PatientID
                        result2.ItemCode = _drugDetailsList.ItemCode

                        Return result2
                    End If
                    ' Val reads a leading number from the quantity text: "5" gives 5, "2 tabs"
                    ' gives 2, and non-numeric text gives 0.
                    _iPMedReqItem.Qty = Val(_drugDetailsList.Quantity)
                    _iPMedReqItem.PriorityStat = _drugDetailsList.Priority
                    _iPMedReqItem.SaveOrder = _slNo
                    _iPMedReqItem.IsSaved = IIf(_drugDetailsList.IsSaved = "Y", True, False)
                    _iPMedReqItem.IsRemoved = IIf(_drugDetailsList.IsRemoved = "Y", True, False)
                    _iPMedReqItem.IsEdited = IIf(_drugDetailsList.IsEdited = "Y", True, False)
                    ' A removed item must carry a cancel reason. CancelReason is trimmed and has
                    ' quotes stripped on every item, so it has to be present even when the item is
                    ' not removed.
                    If _iPMedReqItem.IsRemoved = True And _drugDetailsList.CancelReason.Trim = "" Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Cancel Reason cannot be blank"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _DrugDetails.PatientID
                        result2.ItemCode = _drugDetailsList.ItemCode
                        Return result2
                    End If
                    _iPMedReqItem.CancelReason = _drugDetailsList.CancelReason.Replace("'", "")
                    _iPMedReqItem.PatientNo = _DrugDetails.PatientID
                    ' RequestNo from the request is copied to each item, alongside the pharmacy
                    ' and outlet resolved above.
                    _iPMedReqItem.ReqNo = _DrugDetails.RequestNo
                    _iPMedReqItem.PhCode = PharmacyCode
                    _iPMedReqItem.DoCode = _DrugDetails.DoctorCode
                    _iPMedReqItem.MultiHospitalCode = _DrugDetails.HospitalCode

                    _iPMedReqItem.OUCode = clinicalOutlet
                    _ipMedicineRequest.Add(_iPMedReqItem)
                Next
                Dim ReqNo As String = ""

                ' "CA" is passed as a fixed argument together with the hospital code. A non-blank
                ' returned number means success and is returned as RequestNo. A blank number means
                ' failure, and RequestNo stays unset.
                ReqNo = _ipMedicineRequestBLL.SaveMedicineRequest(_iPMedicineRequestDto, _ipMedicineRequest, "CA", _DrugDetails.HospitalCode)

                If ReqNo.Trim <> "" Then
                    result2.errorCode = "0"
                    result2.errorMessage = "Success"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID
                    result2.RequestNo = ReqNo
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Failed"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _DrugDetails.PatientID

                End If
                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                ' This catch block echoes the incoming PatientID directly from the request rather
                ' than from a DTO.
                result2.PatientID = _DrugDetails.PatientID
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Saves free-text clinical summary entries against the patient's visit with a given
        ''' doctor. Each DescriptionList entry becomes an EMRItemDto of type Summary. The
        ''' OpConsultDto carries hospital, doctor, patient, visit serial and visit date. The doctor
        ''' is checked before the hospital, and there is no separate blank check on the hospital
        ''' code. A blank code is therefore caught only by the comparison with the stored code.
        ''' </summary>
        Public Function UpdateClinicalSummary(_ClinicalDetails As ClinicalDetails) As GenerateClinicalResponse Implements IEMRConnectAPI.UpdateClinicalSummary
            Dim result2 As New GenerateClinicalResponse
            Dim _ipAdmissionBLL As New Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
            Dim ptno As String = ""
            Dim _emrItemBLL As New Cylaza.Sysatro.CAS.Domain.EMRItemBLL

            Dim _OpConsultDto As New Cylaza.Sysatro.CAS.Core.OpConsultDto
            Dim _OpConsultBLL As New Cylaza.Sysatro.CAS.Domain.OpConsultBLL

            Dim _emrItemDtoList As List(Of Cylaza.Sysatro.CAS.Core.EMRItemDto) = New List(Of Cylaza.Sysatro.CAS.Core.EMRItemDto)
            Dim admDocName As String = ""
            Dim appToken As String
            Dim userToken As String
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If

                ''''''code here for Validate PatientID start
                ptno = _ipAdmissionBLL.findValidPtno(_ClinicalDetails.PatientID)
                ' The patient must resolve through findValidPtno before anything else is checked.
                If ptno = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Patient ID"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalDetails.PatientID

                    Return result2
                End If
                ''''''code here for Validate PatientID end

                'validate doctorcode start
                Dim _doctorBLL As New Cylaza.Sysatro.CAS.Domain.DoctorBLL
                Dim _docinfo As New System.Data.DataTable
                _docinfo = _doctorBLL.GetDoctorInfo(_ClinicalDetails.DoctorCode)
                If _docinfo.Rows.Count = 0 Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Doctor Not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalDetails.PatientID
                    Return result2
                End If
                ' The doctor's name is kept only for the "Visit Not found" message.
                admDocName = _docinfo.Rows(0).Item("Doc_Name").ToString
                'validate doctorcode end

                _OpConsultDto.MultiHospitalCode = _ClinicalDetails.HospitalCode

                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                If _ClinicalDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    Return result2
                End If
                'validate hospital end

                For Each _DescriptionList As DescriptionList In _ClinicalDetails.DescriptionList

                    ' Description and Remarks are copied as sent, without the quote stripping used
                    ' in the other methods. An empty DescriptionList still reaches Save with no
                    ' items.
                    Dim emrItemDto As New Cylaza.Sysatro.CAS.Core.EMRItemDto
                    emrItemDto.Description = _DescriptionList.Description
                    emrItemDto.Remarks = _DescriptionList.Remarks
                    emrItemDto.ItemType = Cylaza.Sysatro.CAS.Core.EMRItemDto.EMRItemType.Summary
                    _emrItemDtoList.Add(emrItemDto)
                Next


                _OpConsultDto.DoctorCode = _ClinicalDetails.DoctorCode
                _OpConsultDto.PatientNo = _ClinicalDetails.PatientID
                ' The hospital code is written into the ASP.NET session under "HoCode" before the
                ' save. Nothing in this method reads it back. Session access works only because
                ' the class requires ASP.NET compatibility mode.
                HttpContext.Current.Session("HoCode") = _ClinicalDetails.HospitalCode

                Dim visitdate As Date
                ' An unparsable VisitDate falls back to today. The resulting date both selects the
                ' visit and is stored as VisitDate on the DTO.
                If Not _genFun.ConvertToDate(_ClinicalDetails.VisitDate, visitdate, "dd/MM/yyyy") Then
                    visitdate = Date.Today
                End If
                Dim _dt As New Data.DataTable
                _dt = _OpConsultBLL.GetVisitByDate(_ClinicalDetails.PatientID, _ClinicalDetails.DoctorCode, visitdate)
                If _dt.Rows.Count > 0 Then
                    _OpConsultDto.VisitSlNo = _dt.Rows(0).Item("VSC_SLNO").ToString
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Visit Not found for Dr." & admDocName & " , date " & _genFun.GetDateString(visitdate, "dd/MM/yyyy")
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalDetails.PatientID

                    Return result2
                End If

                _OpConsultDto.VisitDate = visitdate
                _OpConsultDto.FollowUpVisit = ""
                ' FollowUpVisit is set to blank and Save is called with 1 as its third argument. A
                ' False result gives "Failed" with the patient ID echoed.
                If _emrItemBLL.Save(_emrItemDtoList, _OpConsultDto, 1) Then
                    result2.errorCode = "0"
                    result2.errorMessage = "Success"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalDetails.PatientID
                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Failed"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalDetails.PatientID
                    Return result2
                End If

                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                result2.PatientID = _ClinicalDetails.PatientID
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Stores a base64-encoded PDF for a patient. It decodes the data into a local temp folder,
        ''' uploads the file by FTP into a folder per patient and category, deletes the temp copy,
        ''' and records the upload through PatientFileBLL. The FTP location and credentials come
        ''' from the patient's scanned-file path record when one exists, otherwise from hospital
        ''' settings. DocumentDate falls back to today when it does not parse.
        ''' </summary>
        Public Function UpdateClinicalSummaryFile(_ClinicalFile As ClinicalFile) As GenerateClinicalResponse Implements IEMRConnectAPI.UpdateClinicalSummaryFile
            Dim result2 As New GenerateClinicalResponse
            Dim _ipAdmissionBLL As New Cylaza.Sysatro.CAS.Domain.IPAdmissionBLL
            Dim ptno As String = ""

            Dim appToken As String
            Dim userToken As String
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                If appToken.Trim.Length <= 0 Then
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.errorCode = "101"
                    result2.errorMessage = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.errorCode = "101"
                        result2.errorMessage = "Authentication Failed"
                        Return result2
                    End If
                End If

                ''''''code here for Validate PatientID start
                ptno = _ipAdmissionBLL.findValidPtno(_ClinicalFile.PatientID)
                ' The patient must exist before any file work starts.
                If ptno = "" Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Patient ID"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalFile.PatientID
                    Return result2
                End If
                ''''''code here for Validate PatientID end

                HttpContext.Current.Session("HoCode") = _ClinicalFile.HospitalCode

                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                ' The hospital check comes after the session write. A rejected code has therefore
                ' already been placed in the session.
                If _ClinicalFile.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.errorCode = "1"
                    result2.errorMessage = "Invalid Hospital Code"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalFile.PatientID
                    Return result2
                End If
                'validate hospital end


                Dim visitdate As Date
                If Not _genFun.ConvertToDate(_ClinicalFile.DocumentDate, visitdate, "dd/MM/yyyy") Then
                    visitdate = Date.Today
                End If
                Dim filename As String = ""

                ' Base64Data must be non-empty. An empty string goes to the "Base64Data not found"
                ' branch at the end without touching the file system.
                If _ClinicalFile.Base64Data.Length > 0 Then
                    ' A blank FileName defaults to "ClinicalSummary_" followed by the patient ID.
                    ' filename keeps the name without an extension for the FTP copy, while
                    ' FileName gets ".pdf" appended, so "Report" is written locally as
                    ' "Report.pdf".
                    If _ClinicalFile.FileName.Trim = "" Then
                        _ClinicalFile.FileName = "ClinicalSummary_" & _ClinicalFile.PatientID
                    End If
                    filename = _ClinicalFile.FileName
                    _ClinicalFile.FileName = _ClinicalFile.FileName & ".pdf"
                    ' The temp folder is one level above the folder mapped for ".", then
                    ' Documents\Temp. GetFullPath collapses the "..", giving an absolute path that
                    ' ends with a separator.
                    Dim tempFolder As String = IO.Path.GetFullPath(HttpContext.Current.Server.MapPath(".") + "\..\Documents\Temp\")
                    Dim scanFilePath As String = IO.Path.GetFullPath(IO.Path.Combine(tempFolder, _ClinicalFile.FileName))
                    ' The combined path is resolved, and its directory must equal the temp folder,
                    ' ignoring case and trailing separators. A name such as "..\x" or "sub\x"
                    ' resolves somewhere else and is refused with "Invalid File Name" before
                    ' anything is written. A rooted name also fails, because Path.Combine returns
                    ' it unchanged.
                    If Not String.Equals(IO.Path.GetDirectoryName(scanFilePath).TrimEnd(IO.Path.DirectorySeparatorChar), tempFolder.TrimEnd(IO.Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                        result2.errorCode = "1"
                        result2.errorMessage = "Invalid File Name"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _ClinicalFile.PatientID
                        Return result2
                    End If
                    ' Convert.FromBase64String throws a FormatException on malformed input, which
                    ' ends in the generic "Failed" response. WriteAllBytes replaces any existing
                    ' temp file of the same name.
                    IO.File.WriteAllBytes(scanFilePath, Convert.FromBase64String(_ClinicalFile.Base64Data))


                    Dim patientFileBLL As New Cylaza.Sysatro.CAS.Domain.PatientFileBLL
                    Dim patientFileDto As New Cylaza.Sysatro.CAS.Core.PatientFileDto
                    Dim _genFunc As New GenFunction
                    Dim _SettingsBLL As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
                    Dim _hospSettings As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
                    ' Hospital settings are loaded up front because they supply the FTP location
                    ' whenever the patient has no usable scanned-file path.
                    _hospSettings = _SettingsBLL.GetHospitalSettings()


                    Dim _scanDt As New Data.DataTable
                    Dim ftpPath As String = ""
                    Dim FtpUserName As String = ""
                    Dim FtpPassword As String = ""
                    ' The first scanned-path row supplies path, user name, password and path ID,
                    ' with DBNull read as empty or 0. When there is no row, or the row's path is
                    ' empty, all three FTP values are taken from hospital settings. The path and
                    ' credentials therefore always come from the same source.
                    _scanDt = patientFileBLL.GetScannedFilePath(_ClinicalFile.PatientID)
                    If _scanDt.Rows.Count > 0 Then
                        ftpPath = IIf(IsDBNull(_scanDt.Rows(0).Item("SFC_FTPPATH")), "", _scanDt.Rows(0).Item("SFC_FTPPATH"))
                        FtpUserName = IIf(IsDBNull(_scanDt.Rows(0).Item("SFC_FTPPATHUSNAME")), "", _scanDt.Rows(0).Item("SFC_FTPPATHUSNAME"))
                        FtpPassword = IIf(IsDBNull(_scanDt.Rows(0).Item("SFC_FTPPATHPWD")), "", _scanDt.Rows(0).Item("SFC_FTPPATHPWD"))
                        patientFileDto.ftpFilePathID = IIf(IsDBNull(_scanDt.Rows(0).Item("SFN_PATHID")), 0, _scanDt.Rows(0).Item("SFN_PATHID"))
                    Else
                        ftpPath = _hospSettings.FtpImagePath
                        FtpUserName = _hospSettings.FtpUserName
                        FtpPassword = _hospSettings.FtpPassword
                    End If
                    If (ftpPath = "") Then
                        ftpPath = _hospSettings.FtpImagePath
                        FtpUserName = _hospSettings.FtpUserName
                        FtpPassword = _hospSettings.FtpPassword
                    End If
                    ' The PatientFileFolder app setting controls the prefix. If it is absent the
                    ' prefix is "PatientDocs/". If it is present but empty there is no prefix.
                    ' Otherwise the prefix is the value with "/" appended, so "Docs" gives
                    ' "Docs/".
                    Dim HospImageFolder As String = System.Configuration.ConfigurationManager.AppSettings("PatientFileFolder")

                    If IsNothing(HospImageFolder) Then
                        HospImageFolder = "PatientDocs/"
                    ElseIf String.IsNullOrEmpty(HospImageFolder) Then
                        HospImageFolder = ""
                    Else
                        HospImageFolder = HospImageFolder & "/"
                    End If

                    Dim _PhyFileBLL As New Cylaza.Sysatro.CAS.Domain.PhyFileBLL
                    Dim _PhyFileDt As New Data.DataTable
                    Dim Name As String

                    Dim slNo As Long
                    Name = ""
                    slNo = 0
                    ' The first category row returned for these fixed arguments supplies the
                    ' folder Name and SlNo. No row ends the request with "Invalid Physical File
                    ' Category", which is also logged.
                    _PhyFileDt = _PhyFileBLL.GetPhyFileCategory("Y", "", 0, False, False, "C")
                    If _PhyFileDt.Rows.Count > 0 Then
                        Name = _PhyFileDt.Rows(0).Item("Name").ToString
                        slNo = Val(_PhyFileDt.Rows(0).Item("SlNo").ToString)
                    Else
                        result2.errorCode = "1"
                        result2.errorMessage = "Invalid Physical File Category"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _ClinicalFile.PatientID
                        _genFunc.AddToLogFile("UpdateClinicalSummaryFile: Invalid Physical File Category", Nothing, "", "")
                        Return result2
                    End If
                    ' The remote folder is the prefix, then the patient ID, then the category
                    ' name, each followed by "/". It is created before the upload is attempted.
                    Dim ftpFolder As String = HospImageFolder & _ClinicalFile.PatientID & "/" & Name & "/"
                    If _genFunc.FtpCreateFolder(ftpPath, FtpUserName, FtpPassword, ftpFolder) Then
                        ' The remote name drops "+", "@", "%" and the pair ">?". It then gets an
                        ' underscore, a 14-digit ddMMyyyyhhmmss stamp and ".pdf", so "Scan+1"
                        ' becomes "Scan1_" followed by the stamp. The stamp keeps repeated uploads
                        ' under the same name apart.
                        filename = filename.Replace("+", "").Replace("@", "").Replace("%", "").Replace(">?", "") & "_" & Date.Now.ToString("ddMMyyyyhhmmss") & ".pdf"
                        _genFunc.FtpUploadFile(scanFilePath, ftpPath & "/" & ftpFolder & "/" & filename, FtpUserName, FtpPassword)
                        ' The local temp copy is removed straight after the upload call, before
                        ' the database record is written.
                        IO.File.Delete(scanFilePath)
                        patientFileDto.IpNo = ""
                        patientFileDto.DocCode = ""
                        patientFileDto.DocumentDate = visitdate
                        patientFileDto.PtNo = _ClinicalFile.PatientID
                        patientFileDto.PatientDescription = _ClinicalFile.Description
                        ' PatientFileName records the caller's name with ".pdf", while ftpFileName
                        ' records the stamped name actually used on the server. Lookups of the
                        ' stored file need ftpFileName.
                        patientFileDto.PatientFileName = _ClinicalFile.FileName
                        patientFileDto.PatientFileType = "Document"
                        ' PatientFileSize is the base64 text length divided by 1024 and rounded.
                        ' For example, 5000 characters gives 4.88, which is stored as 5. The
                        ' figure is measured on the encoded text, not on the decoded bytes.
                        patientFileDto.PatientFileSize = Val(Math.Round(Val(_ClinicalFile.Base64Data.Length) / 1024, 0).ToString())
                        patientFileDto.UserCode = ""
                        patientFileDto.VisitSlno = ""
                        patientFileDto.physlno = slNo
                        patientFileDto.ftpFileName = filename


                        ' A failed Save is reported as "Error" and logged. The file stays on the
                        ' FTP server in that case, since the upload has already happened.
                        If patientFileBLL.Save(patientFileDto) Then
                            result2.errorCode = "0"
                            result2.errorMessage = "Success"
                            result2.apiVersion = AssemblyInfo.GetVersionNumber
                            result2.PatientID = _ClinicalFile.PatientID
                        Else
                            result2.errorCode = "1"
                            result2.errorMessage = "Error"
                            result2.apiVersion = AssemblyInfo.GetVersionNumber
                            result2.PatientID = _ClinicalFile.PatientID
                            _genFunc.AddToLogFile("UpdateClinicalSummaryFile: Failed to save patient files", Nothing, "", "")
                        End If
                    Else
                        result2.errorCode = "1"
                        result2.errorMessage = "Failed to Create Folder"
                        result2.apiVersion = AssemblyInfo.GetVersionNumber
                        result2.PatientID = _ClinicalFile.PatientID
                        _genFunc.AddToLogFile("UpdateClinicalSummaryFile: Failed to Create Folder", Nothing, "", "")
                        ' When the folder cannot be created, the temp file is deleted before
                        ' returning, so nothing is left behind locally.
                        IO.File.Delete(scanFilePath)
                        Return result2
                    End If

                Else
                    result2.errorCode = "1"
                    result2.errorMessage = "Base64Data not found"
                    result2.apiVersion = AssemblyInfo.GetVersionNumber
                    result2.PatientID = _ClinicalFile.PatientID
                    _genFun.AddToLogFile("UpdateClinicalSummaryFile: Base64Data not found", Nothing, "", "")
                    Return result2
                End If


                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.errorCode = "1"
                result2.errorMessage = "Failed"
                result2.apiVersion = AssemblyInfo.GetVersionNumber
                result2.PatientID = _ClinicalFile.PatientID
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Lists sales invoices and refunds for a dd/MM/yyyy date range and a hospital. Unlike the
        ''' other operations, it reports through status ("success" or "Failed") and message instead
        ''' of error codes. Sales rows come first in result_data, followed by refund rows. A range
        ''' with no bills still succeeds and returns an empty list.
        ''' </summary>
        Public Function GenerateInvoiceReport(_InvoiceDetails As InvoiceDetails) As GenerateInvoiceResponse Implements IEMRConnectAPI.GenerateInvoiceReport
            Dim result2 As New GenerateInvoiceResponse
            Dim _regBLL As New Cylaza.Sysatro.CAS.Domain.RegistrationBLL

            Dim _invoiceResultList As List(Of InvoiceResult) = New List(Of InvoiceResult)
            Dim appToken As String
            Dim userToken As String
            Try
                'Validate Api Token start here
                appToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("app-token")
                userToken = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty).Headers("userToken")
                If IsNothing(appToken) Then
                    appToken = ""
                End If
                ' An authentication failure uses the status and message fields of this response
                ' type; no error code is set.
                If appToken.Trim.Length <= 0 Then
                    result2.status = "Failed"
                    result2.message = "Authentication Failed"
                    Return result2
                End If
                If appToken.Trim.Length > 0 Then
                    Dim _labResultBLL As New Cylaza.Sysatro.CAS.Domain.LabResultBLL
                    Dim res As Object

                    res = _labResultBLL.AuthenticateUser(userToken, appToken)

                    If res = 0 Then
                        result2.status = "Failed"
                        result2.message = "Authentication Failed"
                        Return result2
                    End If
                End If
                'Validate Api Token end here

                If _InvoiceDetails.FromDate.Trim = "" Then
                    result2.status = "Failed"
                    result2.message = "From Date cannot be blank"
                    Return result2
                End If
                If _InvoiceDetails.ToDate.Trim = "" Then
                    result2.status = "Failed"
                    result2.message = "To Date Code cannot be blank"
                    Return result2
                End If
                If _InvoiceDetails.HospitalCode.Trim = "" Then
                    result2.status = "Failed"
                    result2.message = "Hospital Code cannot be blank"
                    Return result2
                End If
                'validate hospital start
                Dim _hospdto As New Cylaza.Sysatro.CAS.Core.HospitalDto
                Dim _hospBLL As New HospitalBLL
                Dim _criteria As New Criteria
                _hospdto = _hospBLL.Retrieve(_criteria)(0)

                If _InvoiceDetails.HospitalCode.Trim <> _hospdto.HospitalCode Then
                    result2.status = "Failed"
                    result2.message = "Invalid Hospital Code"
                    Return result2
                End If
                'validate hospital end
                Dim goget As String
                goget = ""
                Dim icount As Integer
                icount = 0


                Dim _df As New Data.DataTable


                Dim _fromdt As Date
                ' Both dates must parse as dd/MM/yyyy. The order of the two dates is not checked
                ' here.
                If Not _genFun.ConvertToDate(_InvoiceDetails.FromDate, _fromdt, "dd/MM/yyyy") Then
                    result2.status = "Failed"
                    result2.message = "Invalid From date"
                    Return result2
                End If
                Dim _todt As Date

                If Not _genFun.ConvertToDate(_InvoiceDetails.ToDate, _todt, "dd/MM/yyyy") Then
                    result2.status = "Failed"
                    result2.message = "Invalid To date"
                    Return result2
                End If

                Dim _billingBasedBLL As New Cylaza.Sysatro.CAS.Domain.BillingBLL
                ' Sales are fetched for the range and hospital, with a fixed source literal and
                ' the flag "N".
                _df = _billingBasedBLL.GetSalesInvoce(_fromdt, _todt, _InvoiceDetails.HospitalCode, "LORRIMEX", "N")
                If _df.Rows.Count > 0 Then
                    For Each _SRow As DataRow In _df.Rows
                        Dim _invoiceResult As New InvoiceResult
                        ' created_at is the time this report was built, not the bill time. It is
                        ' formatted with the invariant culture as dd/MM/yyyy hh:mm:ss followed by
                        ' AM or PM.
                        _invoiceResult.created_at = Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                        _invoiceResult.uhid = _SRow.Item("pt_no").ToString
                        _invoiceResult.khid = ""
                        _invoiceResult.patient_name = _SRow.Item("ptc_ptname").ToString

                        _invoiceResult.bill_no = _SRow.Item("billno").ToString

                        Dim billdate As Date
                        ' A DBNull billdate leaves billdate at Date's default value, the minimum
                        ' date, and bill_date and visit_date then show that value.
                        If Not IsDBNull(_SRow.Item("billdate")) Then
                            billdate = CDate(_SRow.Item("billdate"))
                        End If


                        _invoiceResult.bill_date = billdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)

                        _invoiceResult.visit_id = _SRow.Item("visitNo").ToString
                        ' visit_date is taken from the bill date, not from a visit record.
                        _invoiceResult.visit_date = billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                        ' Only TYPE "IP" is reported as IP. Every other value, including a blank,
                        ' is reported as OP.
                        If _SRow.Item("TYPE").ToString = "IP" Then
                            _invoiceResult.visit_status = "IP"
                        Else
                            _invoiceResult.visit_status = "OP"
                        End If

                        _invoiceResult.doctor_name = _SRow.Item("DOC_NAME").ToString
                        _invoiceResult.dept_name = _SRow.Item("spc_desc").ToString
                        _invoiceResult.service_name = _SRow.Item("PCC_DESC").ToString
                        ' gross_amount is GROSSAMT plus TAXAMT, and net_amount subtracts DISCOUNT
                        ' from that total. For example, GROSSAMT 100, TAXAMT 18 and DISCOUNT 10
                        ' give gross 118 and net 108. A DBNull column becomes an empty string and
                        ' then 0 through Val.
                        _invoiceResult.gross_amount = Val(_SRow.Item("GROSSAMT").ToString) + Val(_SRow.Item("TAXAMT").ToString)
                        _invoiceResult.net_amount = Val(_SRow.Item("GROSSAMT").ToString) + Val(_SRow.Item("TAXAMT").ToString) - Val(_SRow.Item("DISCOUNT").ToString)
                        _invoiceResult.refund = "0"

                        _invoiceResultList.Add(_invoiceResult)

                    Next
                End If
                ' Refunds are fetched for the same range, hospital and source literal, without the
                ' extra flag used for sales.
                _df = _billingBasedBLL.GetSalesInvoceRefund(_fromdt, _todt, _InvoiceDetails.HospitalCode, "LORRIMEX")
                If _df.Rows.Count > 0 Then
                    For Each _SRow As DataRow In _df.Rows
                        Dim _invoiceResult As New InvoiceResult
                        _invoiceResult.created_at = Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
                        _invoiceResult.uhid = _SRow.Item("pt_no").ToString
                        _invoiceResult.khid = ""
                        _invoiceResult.patient_name = _SRow.Item("ptc_ptname").ToString

                        _invoiceResult.bill_no = _SRow.Item("billno").ToString

                        Dim billdate As Date
                        If Not IsDBNull(_SRow.Item("billdate")) Then
                            billdate = CDate(_SRow.Item("billdate"))
                        End If


                        _invoiceResult.bill_date = billdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)

                        _invoiceResult.visit_id = _SRow.Item("visitNo").ToString
                        _invoiceResult.visit_date = billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                        If _SRow.Item("TYPE").ToString = "IP" Then
                            _invoiceResult.visit_status = "IP"
                        Else
                            _invoiceResult.visit_status = "OP"
                        End If

                        _invoiceResult.doctor_name = _SRow.Item("DOC_NAME").ToString
                        _invoiceResult.dept_name = _SRow.Item("spc_desc").ToString
                        _invoiceResult.service_name = _SRow.Item("PCC_DESC").ToString
                        _invoiceResult.gross_amount = Val(_SRow.Item("GROSSAMT").ToString) + Val(_SRow.Item("TAXAMT").ToString)
                        ' Refund rows report net 0 and put GROSSAMT plus TAXAMT into refund,
                        ' ignoring any discount. For example, GROSSAMT 100 and TAXAMT 18 give a
                        ' refund of 118.
                        _invoiceResult.net_amount = 0
                        _invoiceResult.refund = Val(_SRow.Item("GROSSAMT").ToString) + Val(_SRow.Item("TAXAMT").ToString)
                        _invoiceResultList.Add(_invoiceResult)

                    Next
                End If
                ' status is set only after both queries have been mapped. An exception in either
                ' loop gives "Failed" and drops any rows already built.
                result2.status = "success"

                result2.result_data = _invoiceResultList
                result2.message = "Financial Report Sent Successfully"
                Return result2
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                result2.status = "Failed"
                result2.message = "Failed"
                Return result2
            End Try
        End Function

        ''' <summary>
        ''' Returns patient records for K7, authenticated by the X-APIKey header against the fixed
        ''' user token "K7USER". RegNo picks the mode: "0" and "1" select batches by status, and any
        ''' other value selects one patient. When K7Interval_Turn is "0", calls are throttled by a
        ''' timestamp kept in K7interval.txt; otherwise every call runs the query. Each returned row
        ''' is marked through Update_patdata_K7 using its HHN_SLNO.
        ''' </summary>
        Public Function Get_patData_K7(PropId As String, RegNo As String) As K7ResponseData Implements IEMRConnectAPI.Get_patData_K7
            Dim response As New K7ResponseData()
            Try
                Dim request As HttpRequestMessageProperty = CType(OperationContext.Current.IncomingMessageProperties("httpRequest"), HttpRequestMessageProperty)
                ' The header may be absent, in which case Nothing is passed on and CheckUserExist
                ' decides the outcome.
                Dim APIKey As String = request.Headers("X-APIKey")
                Dim userToken As String = "K7USER"
                If CheckUserExist(userToken, APIKey) Then
                    Dim _dt As New DataTable
                    Dim _regBLL As New Cylaza.Sysatro.CAS.Domain.RegistrationBLL
                    ' When K7Interval_Turn is "0", throttling is on. K7Interval is then the
                    ' minimum gap in minutes between served calls and is compared as a number. The
                    ' interval file is first seeded with the minimum date, in the same pattern the
                    ' reader parses. The first throttled call therefore always finds the interval
                    ' elapsed.
                    Dim t As String = ConfigurationManager.AppSettings("K7Interval_Turn")
                    Dim K7Interval As String = ConfigurationManager.AppSettings("K7Interval")
                    '' Define the file path
                    Dim filePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "K7interval.txt")

                    '' Check if the file exists
                    If Not File.Exists(filePath) Then
                        '' Create the file if it doesn't exist and write initial content
                        File.WriteAllText(filePath, DateTime.MinValue.ToString("dd'/'MM'/'yyyy HH:mm:ss", CultureInfo.InvariantCulture))
                    End If
                    Dim RegNo1 As String

                    Dim condition1 As String
                    Dim condition2 As String
                    Dim condition3 As String


                    ' For RegNo "0", condition1 limits the first part to rows with
                    ' HHC_CRMUPDSTATUS 'N', no acknowledgement message and a visit date of today.
                    ' The other two fragments require only status 'N'.
                    If RegNo = "0" Then
                        RegNo1 = RegNo
                        condition1 = " AND hlhie.HHC_CRMUPDSTATUS = 'N'  AND (hlhie.HHC_ACKMSG is null)  AND TRUNC(visitdetl.VSD_DATE) = TRUNC(SYSDATE) "
                        condition2 = " AND hlhie.HHC_CRMUPDSTATUS = 'N' "
                        condition3 = "  AND hlhie.HHC_CRMUPDSTATUS = 'N' "

                    ElseIf RegNo = "1" Then
                        ' For RegNo "1" the status filter is dropped, and each part uses its own
                        ' filter. The first part takes rows with no acknowledgement and a visit
                        ' today. The second takes rows acknowledged 'A' whose admission status and
                        ' discharge date are both null. The third takes rows acknowledged 'D' with
                        ' HHD_DATE today.
                        RegNo1 = RegNo
                        condition1 = "   AND (hlhie.HHC_ACKMSG is null)  AND TRUNC(visitdetl.VSD_DATE) = TRUNC(SYSDATE) "
                        condition2 = "  AND (hlhie.HHC_ACKMSG ='A') AND ipadmiss.IPC_STATUS is null AND ipadmiss.IPD_DISC is null     "
                        condition3 = "  AND (hlhie.HHC_ACKMSG = 'D' and TRUNC(hlhie.HHD_DATE) =  TRUNC(SYSDATE) )  "
                    Else
                        ' Any other RegNo is treated as a patient number and padded to 10
                        ' characters with leading zeros, so "12345" becomes "0000012345". A value
                        ' already 10 characters long is kept as is, and PadLeft leaves longer
                        ' values unchanged.
                        If RegNo.Length = 10 Then
                            RegNo = RegNo
                        Else
                            RegNo = RegNo.PadLeft(10, "0"c)
                        End If
                        RegNo1 = RegNo
                        ' Single quotes are doubled so the number stays inside the quoted literal
                        ' of the query fragment; "12'3" becomes "12''3". The same filter is used
                        ' for all three parts.
                        Dim safeRegNo As String = RegNo.Replace("'", "''")
                        condition1 = "  AND hlhie.PT_NO='" & safeRegNo & "' "
                        condition2 = " AND hlhie.PT_NO='" & safeRegNo & "' "
                        condition3 = "  AND hlhie.PT_NO='" & safeRegNo & "' "
                    End If
                    If t = "0" Then
                        ' The lock spans reading the timestamp, the comparison, the query, the row
                        ' marking and the timestamp write. A second caller waits, then sees the
                        ' new timestamp and is refused until the interval passes again.
                        SyncLock _k7IntervalLock

                        'Read the last timestamp from the file
                        Dim lastTimestampStr As String = File.ReadAllText(filePath).Trim()
                        ' The stored text is read back with "dd/MM/yyyy HH:mm:ss". Under the
                        ' invariant culture "/" is a literal slash, so this matches the
                        ' quoted-slash pattern used when writing. A file whose content does not
                        ' match throws.
                        Dim lastTimestamp As DateTime = DateTime.ParseExact(lastTimestampStr, "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

                        '' Get the current time and compute the time difference
                        Dim currentTime As DateTime = DateTime.Now
                        ' For example, a last served call at 10:00:00 and a current time of
                        ' 10:04:30 give 4.5 minutes. With K7Interval "5" that call gets "403",
                        ' while a call at 10:05:00 or later is served.
                        Dim timeDifference As TimeSpan = currentTime - lastTimestamp

                        '' Check if the interval has elapsed
                        If (timeDifference.TotalMinutes >= K7Interval) Then
                            response.status = "200"
                            response.success = True
                            ' The fragments are passed in the order condition2, condition1,
                            ' condition3, followed by the mode or padded number in RegNo1.
                            _dt = _regBLL.Get_patdata_K7(condition2, condition1, condition3, RegNo1)
                            If _dt.Rows.Count > 0 Then
                                For Each _Drow As DataRow In _dt.Rows
                                    ' Appending "" converts each column to a string and turns
                                    ' DBNull into an empty string. Every item carries result_code
                                    ' 0 and "Success" whatever happens to the marking below.
                                    response.result.Add(New ItemDetails With {
                                .RegNo = _Drow("RegNo") & "",
                                .PatientType = _Drow("PatientType") & "",
                                .RoomNo = _Drow("RoomNo") & "",
                                .RoomType = _Drow("RoomType") & "",
                                .FirstName = _Drow("FirstName") & "",
                                .LastName = _Drow("LastName") & "",
                                .MobileNo = _Drow("MobileNo") & "",
                                .Bystander_MobileNo = _Drow("Bystander_MobileNo") & "",
                                .Nationality = _Drow("NATIONALITY") & "",
                                .Email = _Drow("Email") & "",
                                .AdmitDate = _Drow("AdmitDate") & "",
                                .DischargeDate = _Drow("DischargeDate") & "",
                                .Triggerdate = _Drow("Triggerdate") & "",
                                .Status = _Drow("Status") & "",
                                .PatientStatus = _Drow("PatientStatus") & "",
                                .result_code = 0,
                                .result_msg = "Success"
                                })
                                    Dim inserted As Boolean
                                    ' Each row is marked by HHN_SLNO right after it is added to
                                    ' the result. A failed mark sets status "500" and success
                                    ' False. Later successful marks only clear errorinfo, so one
                                    ' failure keeps the whole response at 500 while every row
                                    ' stays in result.
                                    inserted = _regBLL.Update_patdata_K7(_Drow("HHN_SLNO"))
                                    If inserted = True Then
                                        response.errorinfo = ""
                                    Else
                                        response.status = "500"
                                        response.success = False
                                        response.errorinfo = "Error"
                                    End If
                                Next
                            Else
                                response.status = "204"
                                response.message = "No data available to return."
                                response.success = True
                            End If
                            ' The timestamp is rewritten only when a call is served, whether or
                            ' not rows came back. Refused calls do not push the next allowed time
                            ' further out.
                            AddToLogFile_currecttime(currentTime)
                        Else
                            ' Calls inside the interval get "403" without any query or marking.
                            response.status = "403"
                            response.message = "Triggering the API every time is prohibited."
                            response.success = False
                        End If
                        End SyncLock
                    Else
                        ' With throttling off, the same query and marking run without reading or
                        ' writing the timestamp and without taking the lock.
                        response.status = "200"
                        response.success = True
                        _dt = _regBLL.Get_patdata_K7(condition2, condition1, condition3, RegNo1)
                        If _dt.Rows.Count > 0 Then
                            For Each _Drow As DataRow In _dt.Rows
                                response.result.Add(New ItemDetails With {
                                    .RegNo = _Drow("RegNo") & "",
                                    .PatientType = _Drow("PatientType") & "",
                                    .RoomNo = _Drow("RoomNo") & "",
                                    .RoomType = _Drow("RoomType") & "",
                                    .FirstName = _Drow("FirstName") & "",
                                    .LastName = _Drow("LastName") & "",
                                    .MobileNo = _Drow("MobileNo") & "",
                                    .Bystander_MobileNo = _Drow("Bystander_MobileNo") & "",
                                    .Nationality = _Drow("NATIONALITY") & "",
                                    .Email = _Drow("Email") & "",
                                    .AdmitDate = _Drow("AdmitDate") & "",
                                    .DischargeDate = _Drow("DischargeDate") & "",
                                    .Triggerdate = _Drow("Triggerdate") & "",
                                    .Status = _Drow("Status") & "",
                                    .PatientStatus = _Drow("PatientStatus") & "",
                                    .result_code = 0,
                                    .result_msg = "Success"
                                })
                                Dim inserted As Boolean
                                inserted = _regBLL.Update_patdata_K7(_Drow("HHN_SLNO"))
                                If inserted = True Then
                                    response.errorinfo = ""
                                Else
                                    response.status = "500"
                                    response.success = False
                                    response.errorinfo = "Error"
                                End If
                            Next
                        Else
                            response.status = "204"
                            response.message = "No data available to return."
                            response.success = True
                        End If

                    End If
                Else
                    ' A failed key check returns "101" without touching the interval file or the
                    ' database.
                    response.status = "101"
                    response.message = "Authentication Failed."
                    response.success = False
                End If
                Return response

            Catch ex As Exception
                ' Any exception returns "500" with the exception's own message and is not logged.
                ' This covers a failed file read, a bad stored timestamp or a non-numeric
                ' K7Interval.
                response.status = "500"
                response.message = ex.Message
                response.success = False
                Return response
            End Try
        End Function
        ''' <summary>
        ''' Appends one line, "yyyy-MM-dd HH:mm:ss: message", to a fixed file path, creating the
        ''' file first when it does not exist. Each call opens and closes the file.
        ''' </summary>
        Private Sub AddToLogFile(message As String)
            '' Specify the path to the log file
            Dim filePath As String = "D:\Servicelog.txt"

            '' Check if the file exists
            If Not File.Exists(filePath) Then
                '' Create the file if it doesn't exist
                Using fs As FileStream = File.Create(filePath)
                End Using
            End If

            '' Write the message to the file
            Using writer As StreamWriter = New StreamWriter(filePath, True)
                writer.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & ": " & message)
            End Using
        End Sub
        ''' <summary>
        ''' Overwrites K7interval.txt with the given time, in the pattern Get_patData_K7 parses with
        ''' ParseExact. The two patterns must change together, or the next throttled call throws.
        ''' Get_patData_K7 calls this only while holding _k7IntervalLock.
        ''' </summary>
        Private Sub AddToLogFile_currecttime(message As DateTime)
            '' Define the file path
            Dim filePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "K7interval.txt")

            '' Replace the existing timestamp with the new one
            File.WriteAllText(filePath, message.ToString("dd'/'MM'/'yyyy HH:mm:ss", CultureInfo.InvariantCulture))
        End Sub

        ''' <summary>
        ''' Returns True only when ValidateUser gives 1 for the token pair. Any other number gives
        ''' False. Exceptions are logged with the request URL and also give False, so authentication
        ''' errors never reach the caller as exceptions.
        ''' </summary>
        Private Function CheckUserExist(ByVal userToken As String, ByVal appToken As String) As Boolean
            Dim _genFun As New GenFunction
            Dim _invecontrl As New InventoryAPIBLL
            Try
                Dim userCode As Integer = _invecontrl.ValidateUser(userToken, appToken)
                If IsNothing(userCode) Then
                    Throw New Exception("Invalid User")
                End If
                If userCode = 1 Then
                    Return True
                End If
                Return False
            Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
                Return False
            End Try
        End Function

    End Class

End Namespace

Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web

Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.Domain.SrcPharm.PharmBLL
Imports Cylaza.Sysatro.CAS.Domain.Pharmacy
Imports Razorpay.Api
Imports System.Web
Imports com.paytm.pg.merchant
Imports Cylaza.Sysatro.CAS.Domain.Requisition
Imports System.Dynamic

Namespace EmrAPI

    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "IP LIST"
        ''' <summary>
        ''' Builds the patient-information response for one patient, optionally tied to an inpatient
        ''' admission number, from request headers and a `PatientInfoListRequest`. It reads the
        ''' caller's token headers and validates them. It then gathers several data sets through
        ''' domain BLL objects: patient master data, admission, insurance and package details, three
        ''' allergy lists, and paged visit history. These are flattened into DTO lists on the
        ''' response. Input failures set `errorinfo` and throw, so one `Catch` turns every failure
        ''' into a response with `success = False` and no data, and writes the exception to the log
        ''' file. A successful call writes a transaction log entry, without the token header, before
        ''' returning.
        ''' </summary>
        Public Function GetPatientInformationList(patientInfoListRequest As PatientInfoListRequest) As PatientInfoListResponse Implements IEmrAPI.GetPatientInformationList
            ' Created before the `Try` so the `Catch` block can still fill in error fields on the
            ' same object and return it.
            Dim patientListResponse As New PatientInfoListResponse
            Dim ConformanceObj As New Cylaza.Sysatro.CAS.Domain.MobAppSettingsBLL
            Dim genObj As New GenFunction
            Dim userExists As Boolean = False
            Dim dtPatientDetails As New DataTable
            Try

                ' Assumes the service is hosted over HTTP, because the incoming message properties
                ' must hold an `HttpRequestMessageProperty` for this cast to succeed. The headers
                ' are read by name, so a missing header yields `Nothing` rather than an error.
                Dim httpRequest = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim userToken = httpRequest.Headers("userToken")
                Dim userId = httpRequest.Headers("userId")
                Dim userType = httpRequest.Headers("userType")

                ' This value is assigned but never read again later in this method.
                Dim activeRecords As String = "I"
                ' Each missing header is given a default so later string use does not meet
                ' `Nothing`. Token and id become empty strings and the type becomes "D". Only the
                ' token and id are passed on to validation.
                If IsNothing(userToken) Then
                    userToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If

                ' Version and an empty data wrapper are set before authentication, so even an
                ' authentication-failure response carries the API version and a non-null data
                ' object.
                patientListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                patientListResponse.data = New PatientInfoListWrap

                ' Everything up to the successful return happens only for a valid token and id
                ' pair. Otherwise control falls through to the authentication-failed error below.
                If ValidateUserToken(userToken, userId) Then
                    Dim hospitalObj As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
                    Dim hospitalSettingsDto As New Cylaza.Sysatro.CAS.Core.HospitalSettingsDto
                    Dim patientObj As New Cylaza.Sysatro.CAS.Domain.PatientBLL
                    Dim allergyBO As New Cylaza.Sysatro.CAS.Domain.AllergiesBLL
                    Dim ipConsultObj As New Cylaza.Sysatro.CAS.Domain.IPConsultBLL
                    Dim emrAppBo As New Cylaza.Sysatro.CAS.Domain.EMRAppBLL
                    Dim dtAllergyDetailsDrug = New DataTable
                    Dim dtipDetails = New DataTable
                    Dim dtPatientById = New DataTable
                    Dim dtAllergyDetailsOt = New DataTable
                    Dim dtAllergyDetailsuserentered = New DataTable
                    Dim dtPatientLastVisitDetails = New DataTable
                    ' Running serial number shared by all three allergy loops, so numbering
                    ' continues across drug, other and user-entered allergies instead of
                    ' restarting.
                    Dim slNo As Integer = 0
                    ' These holders start as empty strings and are filled only from the first row
                    ' of each admission-related lookup. When no admission number is given, or a
                    ' lookup returns nothing, the response carries empty strings.
                    Dim strAdmitDate As String = ""
                    Dim strBedNo As String = ""
                    Dim strDonor As String = ""
                    Dim strInsuranceSlNo As String = ""
                    Dim strSchemeCode As String = ""
                    Dim strSchemeName As String = ""


                    Dim strPackageName As String = ""
                    Dim strPackageCode As String = ""
                    Dim strPackageStatus As String = ""

                    ' The error is stored on the response before throwing so that the `Catch`
                    ' block keeps this specific message instead of replacing it with the generic
                    ' internal-server-error text.
                    If String.IsNullOrEmpty(patientInfoListRequest.hospitalCode) Then
                        patientListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital Code")
                        Throw New Exception(patientListResponse.errorinfo.message)
                    End If

                    ' The hospital code is written to the session under two differently cased
                    ' keys. This happens before the hospital settings and patient lookups run.
                    If Not IsNothing(patientInfoListRequest.hospitalCode) Then
                        HttpContext.Current.Session("hoCode") = patientInfoListRequest.hospitalCode
                        HttpContext.Current.Session("HoCode") = patientInfoListRequest.hospitalCode
                    End If

                    'Hospital Details

                    hospitalSettingsDto = hospitalObj.GetHospitalSettings()


                    ' The patient id is mandatory, and its check runs after the hospital settings
                    ' have been loaded. An empty id ends the request through the same
                    ' set-then-throw path as the hospital code.
                    If String.IsNullOrEmpty(patientInfoListRequest.patientId) Then
                        patientListResponse.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Patient Id")
                        Throw New Exception(patientListResponse.errorinfo.message)
                    End If

                    'get Patient Information
                    dtPatientById = patientObj.GetPatientById(patientInfoListRequest.patientId.Replace("'", "''"), "IP", If(patientInfoListRequest.ipNo Is Nothing, Nothing, patientInfoListRequest.ipNo.Replace("'", "''")), "", "")

                    ' First the patient is looked up as an inpatient with the admission number. If
                    ' that finds no row, or no admission number was supplied, the lookup is
                    ' repeated with blank type and admission number. For example, patient P1 with
                    ' admission number I9 that has no inpatient row still gets master data from
                    ' the general lookup.
                    If dtPatientById.Rows.Count <= 0 Or (String.IsNullOrEmpty(patientInfoListRequest.ipNo)) Then
                        dtPatientById = patientObj.GetPatientById(patientInfoListRequest.patientId.Replace("'", "''"), "", "", "", "")
                    End If
                    'Ipnumber Details
                    If Not IsNothing(patientInfoListRequest.ipNo) Then
                        ' This block is entered whenever `ipNo` is not `Nothing`, so an empty
                        ' string still runs these three lookups. The row-building loop below, by
                        ' contrast, tests with `IsNullOrEmpty`. Single quotes are doubled before
                        ' each value is passed on.
                        dtipDetails = ipConsultObj.Get_IPAdmissDetails(patientInfoListRequest.ipNo.Replace("'", "''"))
                        ' Only the first admission row is used, for admit date, bed number and
                        ' donor flag.
                        If dtipDetails.Rows.Count > 0 Then
                            strAdmitDate = IIf(IsDBNull(dtipDetails.Rows(0)("IPD_DATE").ToString()), "", dtipDetails.Rows(0)("IPD_DATE").ToString())
                            strBedNo = IIf(IsDBNull(dtipDetails.Rows(0)("BEDNO").ToString()), "", dtipDetails.Rows(0)("BEDNO").ToString())
                            strDonor = IIf(IsDBNull(dtipDetails.Rows(0)("ISDONOR").ToString()), "", dtipDetails.Rows(0)("ISDONOR").ToString())
                        End If
                        Dim dtInsScheme As New DataTable
                        ' The insurance scheme lookup passes an empty second argument. Only its
                        ' first row supplies the serial number, scheme code and description.
                        dtInsScheme = New Cylaza.Sysatro.CAS.Domain.InPatientBLL().InsuranceScheme(patientInfoListRequest.ipNo.Replace("'", "''"), "")
                        If dtInsScheme.Rows.Count > 0 Then
                            strInsuranceSlNo = IIf(IsDBNull(dtInsScheme.Rows(0)("insurslno").ToString()), "", dtInsScheme.Rows(0)("insurslno").ToString())
                            strSchemeCode = IIf(IsDBNull(dtInsScheme.Rows(0)("sccode").ToString()), "", dtInsScheme.Rows(0)("sccode").ToString())
                            strSchemeName = IIf(IsDBNull(dtInsScheme.Rows(0)("schemedesc").ToString()), "", dtInsScheme.Rows(0)("schemedesc").ToString())
                        End If

                        Dim dtPackageStatus As New DataTable
                        ' Package status, description and code come from the first row of the
                        ' inpatient info lookup when one exists.
                        dtPackageStatus = New Cylaza.Sysatro.CAS.Domain.InPatientBLL().GetInPatientInfo(patientInfoListRequest.ipNo.Replace("'", "''"))
                        If dtPackageStatus.Rows.Count > 0 Then
                            strPackageStatus = IIf(IsDBNull(dtPackageStatus.Rows(0)("Pkc_Status").ToString()), "", dtPackageStatus.Rows(0)("Pkc_Status").ToString())
                            strPackageName = IIf(IsDBNull(dtPackageStatus.Rows(0)("PKC_DESC").ToString()), "", dtPackageStatus.Rows(0)("PKC_DESC").ToString())
                            strPackageCode = IIf(IsDBNull(dtPackageStatus.Rows(0)("PK_CODE").ToString()), "", dtPackageStatus.Rows(0)("PK_CODE").ToString())
                        End If

                    End If
                    'for AllergyType='D'Drug
                    dtAllergyDetailsDrug = allergyBO.RetrieveAsDt(patientInfoListRequest.patientId.Replace("'", "''"), 50, "D")
                    'for AllergyType='X'otherallergy
                    dtAllergyDetailsOt = allergyBO.RetrieveAsDt(patientInfoListRequest.patientId.Replace("'", "''"), 50, "X")
                    'for UserentredAllergy
                    dtAllergyDetailsuserentered = allergyBO.RetrieveAsDt(patientInfoListRequest.patientId.Replace("'", "''"), 50, "")
                    ' When the patient lookups return no rows, `dtPatientDetails` stays the empty
                    ' table created at the start. The details loop then adds nothing and the
                    ' response carries an empty `patientDetails` list.
                    If dtPatientById.Rows.Count > 0 Then
                        dtPatientDetails = dtPatientById
                    End If
                    'LastPatientVisit Details
                    dtPatientLastVisitDetails = emrAppBo.GetPatientLastVisitList(patientInfoListRequest.patientId.Replace("'", "''"), patientInfoListRequest.listCount, patientInfoListRequest.pageIndex)
                    If IsNothing(dtPatientDetails) Then
                        patientListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return patientListResponse
                    End If

                    ' The list is always created, so clients receive an empty list rather than
                    ' null when no patient row exists.
                    patientListResponse.data.patientDetails = New List(Of PatientDetails)
                    For Each drpatientdetails As DataRow In dtPatientDetails.Rows
                        ' With a non-empty admission number, each row keeps its own `IP_NO` and
                        ' nursing station and adds the package fields. Without one, these are sent
                        ' as empty strings and the package fields are left unset. Bed, admit date,
                        ' scheme and donor come from the holders in both cases.
                        If Not String.IsNullOrEmpty(patientInfoListRequest.ipNo) Then
                            ' The address joins the four local-address columns with commas, for
                            ' example "A,B,C,D". The photo URL is the hospital's web image path
                            ' plus `\PatientPhoto\` plus the stored file name, or an empty string
                            ' when the photo column is `DBNull`.
                            patientListResponse.data.patientDetails.Add(New PatientDetails With {
                            .address = drpatientdetails("PTC_LOADD1") + (",") & "" + (drpatientdetails("PTC_LOADD2")) + "," & "" + (drpatientdetails("PTC_LOADD3")) + "," & "" + (drpatientdetails("PTC_LOADD4")) & "",
                            .age = drpatientdetails("PTAGE") & "",
                            .bloodGroup = drpatientdetails("BLOODGROUP") & "",
                            .dateOfBirth = drpatientdetails("PTD_DOB") & "",
                            .email = drpatientdetails("PTC_EMAIL") & "",
                            .fatherName = drpatientdetails("PTC_FATHERNAME") & "",
                            .gender = drpatientdetails("GENDER") & "",
                            .guardian = drpatientdetails("PTC_GUARDIAN") & "",
                            .hospitalCode = drpatientdetails("PT_MH_CODE") & "",
                            .insuranceName = drpatientdetails("INSURANCENAME") & "",
                            .ipNo = drpatientdetails("IP_NO") & "",
                            .lastVisitedDoctor = drpatientdetails("LASTVISITEDDOCTOR") & "",
                            .maritalStatus = drpatientdetails("MARRITALSTATUS") & "",
                            .mobile = drpatientdetails("PTC_MOBILE") & "",
                            .motherName = drpatientdetails("PTC_MOTHERNAME") & "",
                            .nationality = drpatientdetails("PTC_NATIONALITY") & "",
                            .occupation = drpatientdetails("OCCUPATION") & "",
                            .patientId = drpatientdetails("PT_NO") & "",
                            .patientName = drpatientdetails("PTC_PTNAME") & "",
                            .nursingStation = drpatientdetails("NURSTATION") & "",
                            .doctorCode = drpatientdetails("DOCTORCODE") & "",
                            .doctorName = drpatientdetails("DOC_NAME") & "",
                            .patientType = drpatientdetails("PTC_DESC") & "",
                            .nextOfKin = drpatientdetails("NEXTOFKIN") & "",
                            .nextOfKinRelation = drpatientdetails("KINRELATION") & "",
                            .religion = drpatientdetails("RELIGION") & "",
                            .photoUrl = IIf(IsDBNull(drpatientdetails("PATIENTPHOTO")), "", hospitalSettingsDto.WebImagePath + "\PatientPhoto\" & drpatientdetails("PATIENTPHOTO")),
                            .bedNo = strBedNo,
                            .admitDate = strAdmitDate,
                            .district = drpatientdetails("DT_DESC") & "",
                            .vip = drpatientdetails("PTC_PTTYPE") & "",
                            .schemeCode = strSchemeCode,
                            .schemeName = strSchemeName,
                            .insuranceSlNo = strInsuranceSlNo,
                             .packageStatus = strPackageStatus,
                            .packageName = strPackageName,
                            .packageCode = strPackageCode,
                            .donor = strDonor
                        })

                        Else
                            ' Outpatient-style record: identical mapping to the branch above
                            ' except for blank `ipNo` and `nursingStation` and the missing package
                            ' fields.
                            patientListResponse.data.patientDetails.Add(New PatientDetails With {
                            .address = drpatientdetails("PTC_LOADD1") + (",") & "" + (drpatientdetails("PTC_LOADD2")) + "," & "" + (drpatientdetails("PTC_LOADD3")) + "," & "" + (drpatientdetails("PTC_LOADD4")) & "",
                           .age = drpatientdetails("PTAGE") & "",
                           .bloodGroup = drpatientdetails("BLOODGROUP") & "",
                           .dateOfBirth = drpatientdetails("PTD_DOB") & "",
                           .email = drpatientdetails("PTC_EMAIL") & "",
                           .fatherName = drpatientdetails("PTC_FATHERNAME") & "",
                           .gender = drpatientdetails("GENDER") & "",
                           .guardian = drpatientdetails("PTC_GUARDIAN") & "",
                           .hospitalCode = drpatientdetails("PT_MH_CODE") & "",
                           .insuranceName = drpatientdetails("INSURANCENAME") & "",
                           .ipNo = "",
                           .lastVisitedDoctor = drpatientdetails("LASTVISITEDDOCTOR") & "",
                           .maritalStatus = drpatientdetails("MARRITALSTATUS") & "",
                           .mobile = drpatientdetails("PTC_MOBILE") & "",
                           .motherName = drpatientdetails("PTC_MOTHERNAME") & "",
                           .nationality = drpatientdetails("PTC_NATIONALITY") & "",
                           .occupation = drpatientdetails("OCCUPATION") & "",
                           .patientId = drpatientdetails("PT_NO") & "",
                           .patientName = drpatientdetails("PTC_PTNAME") & "",
                           .nursingStation = "",
                           .doctorCode = drpatientdetails("DOCTORCODE") & "",
                           .doctorName = drpatientdetails("DOC_NAME") & "",
                           .patientType = drpatientdetails("PTC_DESC") & "",
                           .nextOfKin = drpatientdetails("NEXTOFKIN") & "",
                           .nextOfKinRelation = drpatientdetails("KINRELATION") & "",
                           .religion = drpatientdetails("RELIGION") & "",
                           .photoUrl = IIf(IsDBNull(drpatientdetails("PATIENTPHOTO")), "", hospitalSettingsDto.WebImagePath + "\PatientPhoto\" & drpatientdetails("PATIENTPHOTO")),
                           .bedNo = strBedNo,
                           .admitDate = strAdmitDate,
                           .district = drpatientdetails("DT_DESC") & "",
                           .vip = drpatientdetails("PTC_PTTYPE") & "",
                           .schemeCode = strSchemeCode,
                           .schemeName = strSchemeName,
                           .insuranceSlNo = strInsuranceSlNo,
                            .donor = strDonor
                                                     })
                        End If
                    Next
                    ' Always created, so the allergy list is empty rather than null when the
                    ' patient has no allergies of any kind.
                    patientListResponse.data.patientInfoAllergyList = New List(Of PatientAllergyInfoList)
                    ' The loops only run when at least one of the three tables has rows. The
                    ' counter keeps increasing from one table to the next. For example, two drug
                    ' rows, one other-allergy row and one user-entered row receive serial numbers
                    ' 1, 2, 3 and 4.
                    If dtAllergyDetailsDrug.Rows.Count > 0 Or dtAllergyDetailsOt.Rows.Count > 0 Or dtAllergyDetailsuserentered.Rows.Count > 0 Then
                        For Each draller As DataRow In dtAllergyDetailsDrug.Rows
                            slNo += 1
                            ' A drug allergy is shown as "GenericName (MedicineItem)", built from
                            ' the two columns of the drug table.
                            patientListResponse.data.patientInfoAllergyList.Add(New PatientAllergyInfoList With {
                                  .description = draller("GenericName") & " (" + draller("MedicineItem") & ")",
                                 .slNo = slNo
                                  })
                        Next

                        For Each draller1 As DataRow In dtAllergyDetailsOt.Rows
                            slNo += 1
                            ' Other allergies are shown as "ALGYTYPE (OTHERALLERGY)", in the same
                            ' bracketed form as drug allergies.
                            patientListResponse.data.patientInfoAllergyList.Add(New PatientAllergyInfoList With {
                                  .description = draller1("ALGYTYPE") & " (" + draller1("OTHERALLERGY") & ")",
                                 .slNo = slNo
                                  })
                        Next

                        For Each draller2 As DataRow In dtAllergyDetailsuserentered.Rows
                            slNo += 1
                            ' User-entered allergies carry only the free-text `OTHERALLERGY`
                            ' value, with no bracketed type.
                            patientListResponse.data.patientInfoAllergyList.Add(New PatientAllergyInfoList With {
                                  .description = draller2("OTHERALLERGY") & "",
                                 .slNo = slNo
                                  })
                        Next

                    End If

                    ' The visit history page was fetched earlier using the request's `listCount`
                    ' and `pageIndex`. This list holds one entry per returned row and stays empty
                    ' when the page has no rows.
                    patientListResponse.data.patientLastVisitDetails = New List(Of PatientLastVisitDetails)
                    If dtPatientLastVisitDetails.Rows.Count > 0 Then
                        For Each drpatientLastVisitDetails As DataRow In dtPatientLastVisitDetails.Rows
                            ' Each visit triggers three extra helper calls.
                            ' `FillReportUrlforLastVisit` is called twice with the same visit,
                            ' patient, visit type, admission and doctor values: `True` selects the
                            ' progress-note URL and `False` the report URL. `FillLabResult` builds
                            ' the lab-result URL from visit, patient, hospital, doctor and visit
                            ' date.
                            patientListResponse.data.patientLastVisitDetails.Add(New PatientLastVisitDetails With {
                                .admitDoctorCode = drpatientLastVisitDetails("ADMITDOCTORCODE") & "",
                                .admitDoctorName = drpatientLastVisitDetails("ADMITDOCTORNAME") & "",
                                 .assignedBed = drpatientLastVisitDetails("ASSIGNEDBED") & "",
                                 .assignedRoom = drpatientLastVisitDetails("ASSIGNEDROOM") & "",
                                .bedAllocationTime = drpatientLastVisitDetails("BEDALLOCTIME") & "",
                                .bloodGroup = drpatientLastVisitDetails("PTC_BLOODGROUP") & "",
                                .dateOfBirth = drpatientLastVisitDetails("PTD_DOB") & "",
                                .departmentCode = drpatientLastVisitDetails("DP_CODE") & "",
                                .departmentName = drpatientLastVisitDetails("DPC_DESC") & "",
                               .dischargeDate = drpatientLastVisitDetails("DISCHARGEDATE") & "",
                                .doCode = drpatientLastVisitDetails("DO_CODE") & "",
                                .doctorName = drpatientLastVisitDetails("DOC_NAME") & "",
                                .email = drpatientLastVisitDetails("PTC_EMAIL") & "",
                                .emergencyVisit = drpatientLastVisitDetails("EMERGENCY_VISIT") & "",
                                .expectedDischargeDate = drpatientLastVisitDetails("EXPECTEDDISCHARGEDATE") & "",
                                .hospitalCode = drpatientLastVisitDetails("MH_CODE") & "",
                                .hospitalName = drpatientLastVisitDetails("MHC_DESC") & "",
                                .insuranceSlNo = drpatientLastVisitDetails("INS_SLNO") & "",
                                .ipNo = drpatientLastVisitDetails("IP_NO") & "",
                                .mobile = drpatientLastVisitDetails("PTC_MOBILE") & "",
                                .patientName = drpatientLastVisitDetails("PTC_PTNAME") & "",
                                .patientType = drpatientLastVisitDetails("PTTYPE") & "",
                                .schemeCode = drpatientLastVisitDetails("SC_CODE") & "",
                                .sex = drpatientLastVisitDetails("SEX") & "",
                                .visitDate = drpatientLastVisitDetails("VISITDATE") & "",
                                .visitId = drpatientLastVisitDetails("VISITID") & "",
                                .visitTime = drpatientLastVisitDetails("VISITTIME") & "",
                                .visitType = drpatientLastVisitDetails("VISITTYPE") & "",
                                .progressNoteUrl = FillReportUrlforLastVisit(drpatientLastVisitDetails("VISITID") & "", patientInfoListRequest.patientId, drpatientLastVisitDetails("VISITTYPE") & "", drpatientLastVisitDetails("IP_NO") & "", drpatientLastVisitDetails("DO_CODE") & "", True),
                                .reportUrl = FillReportUrlforLastVisit(drpatientLastVisitDetails("VISITID") & "", patientInfoListRequest.patientId, drpatientLastVisitDetails("VISITTYPE") & "", drpatientLastVisitDetails("IP_NO") & "", drpatientLastVisitDetails("DO_CODE") & "", False),
                                .LabresultUrl = FillLabResult(drpatientLastVisitDetails("VISITID") & "", patientInfoListRequest.patientId, drpatientLastVisitDetails("MH_CODE"), drpatientLastVisitDetails("DO_CODE"), drpatientLastVisitDetails("VISITDATE") & "", False)
                            })

                        Next
                    End If

                    ' Success is only marked here, after every section has been built without an
                    ' exception. `errorinfo` is cleared so a valid response carries no error
                    ' object.
                    patientListResponse.success = True
                    patientListResponse.errorinfo = Nothing

                    ' The transaction log records the API name, hospital code and route
                    ' description, with an empty doctor code.
                    Dim strApilog1 As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                    strApilog1.APINAME = "GetPatientInformationList"
                    strApilog1.DO_CODE = ""
                    strApilog1.MH_CODE = patientInfoListRequest.hospitalCode
                    strApilog1.DESCRIPTION = "/v1/inpatient/patient_info"
                    ' Every request header except `userToken` is serialized to JSON for the log.
                    ' The comparison ignores case, so `usertoken` or `USERTOKEN` is also left out.
                    Dim headerData As String = JsonConvert.SerializeObject(httpRequest.Headers.AllKeys.Where(Function(k) Not String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase)).ToDictionary(Function(k) k, Function(k) CType(httpRequest.Headers(k), String)))
                    strApilog1.headerData = headerData
                    ' The log entry is written before the response returns. An exception thrown
                    ' here would still reach the `Catch` and turn the response into a failure.
                    MobileapptransactioLog(strApilog1)
                    Return patientListResponse
                End If
                ' Reached only when token validation fails. The response keeps the version and
                ' empty data wrapper set earlier but carries the authentication error.
                patientListResponse.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                Return patientListResponse
            Catch exception As Exception
                ' A message already set before a deliberate throw, such as "Invalid Hospital
                ' Code", is preserved. Any other exception gets the generic internal-server-error.
                If IsNothing(patientListResponse.errorinfo) OrElse IsNothing(patientListResponse.errorinfo.message) Then
                    patientListResponse.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                ' The version is set again and `data` is cleared, so partially built lists never
                ' reach the client on failure.
                patientListResponse.apiVersion = AssemblyInfo.GetVersionNumber()
                patientListResponse.success = False
                patientListResponse.data = Nothing
                ' The log entry records the declaring type and method name, the exception message
                ' and the raw request URL, along with the exception object itself.
                genObj.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + exception.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, exception, "", "")
            End Try
            ' Reached only after the `Catch` block runs, because both successful paths inside the
            ' `Try` return early.
            Return patientListResponse
        End Function

#End Region
    End Class

End Namespace

' Serves the WCF patient API. Two private helpers link a family member to a portal user account:
' one starts from a patient number checked against mobile number and birth date, the other from
' raw member details. A public operation returns a patient's consultation history. Each fills an
' AddRemoveUser or consultationData reply with a success flag, message, error info and version,
' and returns at the first failed check. Member linking reads the "PatientApp" mobile app
' settings: when MSC_MEMBEROTPREQ is "Y" nothing is written and the reply only sets OTPMandatory;
' otherwise the business layer adds the member and returns its id.
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Web.Configuration
Imports System.Drawing.Image
Imports System.Drawing
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI


    ''' <summary>
    ''' Links an existing patient, identified by MRDNumber, to portal user userId. Checks run in
    ''' order: the patient number matches the mobile, the patient number is not blank, a given birth
    ''' date parses, the patient validates, and the patient is not already linked. The first failure
    ''' returns code 102, or 103 for a duplicate. Any exception is logged and returned as a failure
    ''' carrying the exception text.
    ''' </summary>
    Private Function AddMemberWithMRDForApi(ByVal userId As String, ByVal MRDNumber As String, ByVal sName As String, ByVal MobileNumber As String, ByVal sGender As String, ByVal sEmail As String, ByVal dob As String, ByVal sAddress1 As String, ByVal sAddress2 As String, ByVal sAddress3 As String, ByVal sAddress4 As String, ByVal sPinCode As String, ByVal sSaCode As String) As AddRemoveUser

        Dim GenFun As New GenFunction
        Dim oPortal As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
        Dim dtDoctor As New DataTable
        Dim dtPat As New DataTable


        Dim addremove As New AddRemoveUser
        Try

            Dim datedob As New DateTime

            ' This runs before the blank test below, so a blank MRDNumber reaches this check
            ' first; if the check rejects it, the caller gets the mismatch message, not "Invalid
            ' Patient Id.".
            Dim IsValidMob As Boolean = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).CheckMrdAgainstMobile(MRDNumber, MobileNumber)
            If IsValidMob = False Then
                addremove.errorinfo.message = "Patient Number mismatches with Mobile number"
                addremove.errorinfo.code = 102
                addremove.message = Nothing
                addremove.apiVersion = AssemblyInfo.GetVersionNumber()
                addremove.success = False
                addremove.data = Nothing
                Return addremove
            End If


            ' A Nothing MRDNumber throws on Trim here and ends in the Catch block, which returns
            ' the exception text as the message.
            If MRDNumber.Trim = "" Then
                addremove.errorinfo.message = "Invalid Patient Id."
                addremove.errorinfo.code = 102
                addremove.message = Nothing
                addremove.apiVersion = AssemblyInfo.GetVersionNumber()
                addremove.success = False
                addremove.data = Nothing
                Return addremove
            End If

            ' A blank or whitespace birth date skips parsing, and patient validation then runs
            ' without a birth date.
            If dob.Trim.Length > 0 Then
                ' The date must match yyyy/MM/dd with slashes, for example 1985/07/04; the same
                ' date written as 04/07/1985 or 1985-07-04 fails with code 102.
                If GenFun.ConvertToDate(dob.Trim, datedob, "yyyy/MM/dd") = False Then
                    addremove.errorinfo.message = "Invalid Date of Birth"
                    addremove.errorinfo.code = 102
                    addremove.message = Nothing
                    addremove.apiVersion = AssemblyInfo.GetVersionNumber()
                    addremove.success = False
                    addremove.data = Nothing
                    Return addremove
                End If


                ' Mobile number and patient number are trimmed here, but the untrimmed mobile
                ' number is what the account insert below receives.
                dtDoctor = oPortal.ValidatePatientForApi(MRDNumber.Trim, MobileNumber.Trim, datedob)
            Else
                dtDoctor = oPortal.ValidatePatientForApi(MRDNumber.Trim, MobileNumber.Trim, Nothing)
            End If


            ' A row means the patient number, mobile and optional birth date identify a real
            ' patient; an empty table ends in "Invalid Patient".
            If dtDoctor.Rows.Count > 0 Then

                dtPat = oPortal.GetLinkedPatients(userId)

                ' Single quotes are doubled so the value stays one literal in the DataTable.Select
                ' filter; for example AB'12 becomes [PT_NO]='AB''12'. The match is exact against
                ' PT_NO.
                If dtPat.Select("[PT_NO]='" & MRDNumber.Trim.Replace("'", "''") & "'").Count > 0 Then
                    addremove.errorinfo.message = "Member already exists."
                    addremove.errorinfo.code = 103
                    addremove.message = Nothing
                    addremove.apiVersion = AssemblyInfo.GetVersionNumber()
                    addremove.success = False
                    addremove.data = Nothing
                    Return addremove

                End If

                Dim oPortalUser As New CAS.Core.PortalUserDto

                Dim dts As DataTable

                oPortalUser.PunCode = userId
                oPortalUser.SubPatientNo = MRDNumber.Trim
                ' When the settings table is Nothing or has no rows, neither branch below runs and
                ' the reply goes back with only what was set when it was constructed.
                dts = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).GetMobAppSettings("PatientApp")
                If IsNothing(dts) = False Then
                    If dts.Rows.Count > 0 Then
                        ' "Y" means adding a member needs an OTP. No record is written, and the
                        ' reply reports success with OTPMandatory set and an empty memberId.
                        If dts.Rows(0)("MSC_MEMBEROTPREQ").ToString.Trim = "Y" Then
                            addremove.data.OTPMandatory = True
                            addremove.data.memberId = ""
                            addremove.data.userId = userId.Trim
                            addremove.success = True
                            addremove.message = Nothing
                        Else
                            ' The result is an object: a Boolean signals failure, and any other
                            ' value's text is the new member id. The birth date goes in here as
                            ' the raw request string.
                            Dim breturn = oPortal.AddPatientToAccountForApi(userId, sName, MobileNumber, MRDNumber, sGender, sEmail, dob, sAddress1, sAddress2, sAddress3, sAddress4, sPinCode, sSaCode)

                            ' A Boolean of either value counts as failure, and so does a
                            ' non-Boolean whose trimmed text is empty; both give "Failed To Add
                            ' Member." with no data or error object.
                            If Not TypeOf breturn Is Boolean Then
                                Dim ssubid As String = breturn.ToString.Trim

                                If ssubid.Trim.Length > 0 Then
                                    addremove.data.OTPMandatory = False
                                    addremove.data.memberId = ssubid.Trim
                                    addremove.data.userId = userId.Trim
                                    addremove.success = True
                                    ' The error object is cleared so a success reply carries the
                                    ' member id and message but no error info.
                                    addremove.errorinfo = Nothing
                                    addremove.message = "Member added successfully."
                                Else
                                    addremove.success = False
                                    addremove.message = "Failed To Add Member."
                                    addremove.data = Nothing
                                    addremove.errorinfo = Nothing
                                End If
                            Else
                                addremove.success = False
                                addremove.message = "Failed To Add Member."
                                addremove.data = Nothing
                                addremove.errorinfo = Nothing
                            End If
                        End If
                    End If
                End If
            Else
                addremove.errorinfo.message = "Invalid Patient"
                addremove.errorinfo.code = 102
                addremove.message = Nothing
                addremove.apiVersion = AssemblyInfo.GetVersionNumber()
                addremove.success = False
                addremove.data = Nothing
                Return addremove
            End If
            Return addremove
        Catch ex As Exception
            ' The log line combines the method name, exception message, request URL and exception
            ' source. The caller gets success False and the exception text, and errorinfo is left
            ' as it was.
            GenFun.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " Exception Source : " & ex.Source, Nothing, "", "")
            addremove.success = False
            addremove.message = ex.Message
            Return addremove
        End Try
    End Function
    ''' <summary>
    ''' Adds a member from supplied details to portal user PortalUserSerialNo. No patient lookup or
    ''' duplicate check is made. The birth date is the only validated input, and a bad one returns
    ''' code 102 with "Invalid date". The OTP setting and the Boolean-or-id result of
    ''' AddPatientToAccountForApi are handled as in the patient-number helper.
    ''' </summary>
    Private Function AddMemberWithoutMRD(ByVal MRDNumber As String, ByVal MobileNumber As String, ByVal Email As String, ByVal Mobile As String, ByVal Name As String, ByVal Gender As String, ByVal Dob As String, ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Address4 As String, ByVal Pincode As String, ByVal PortalUserSerialNo As String, ByVal SalutationCode As String) As AddRemoveUser

        Dim GenFun As New GenFunction
        Dim oPortal As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
        Dim dtDoctor As New DataTable
        Dim dtPat As New DataTable
        Dim oPatDto As New Cylaza.Sysatro.CAS.Core.PortalNewPatientDTO
        Dim addremove As New AddRemoveUser
        Dim refined_Dobdate As String = ""
        Try
            Dim datedob As New DateTime
            Dim dateFormateDob As New DateTime
            ' The birth date is parsed as yyyy/MM/dd, reformatted as dd/MM/yyyy and parsed again.
            ' A birth date that is given must pass both parses, and an empty one is kept as no
            ' date. For example, 1990/12/25 becomes 25/12/1990.
            Dim isDobParsed As Boolean = GenFun.ConvertToDate(Dob, dateFormateDob, "yyyy/MM/dd")
            ' The reformatted text is built whether or not the first parse succeeded, because the
            ' test below may still need it.
            refined_Dobdate = dateFormateDob.ToString("dd/MM/yyyy")
            ' OrElse stops at the first clause when a non-empty Dob failed to parse. Otherwise the
            ' second parse runs, and its result in datedob is what is later passed on.
            If (isDobParsed = False AndAlso Dob.Trim.Length > 0) OrElse GenFun.ConvertToDate(refined_Dobdate, datedob, "dd/MM/yyyy") = False Then
                addremove.data = Nothing
                addremove.success = False
                addremove.message = Nothing
                addremove.errorinfo.message = "Invalid date"
                addremove.errorinfo.code = 102
                Return addremove
            End If
            ' As in the patient-number helper, a missing or empty settings table leaves the reply
            ' as constructed. In the OTP case the error object is also cleared here.
            Dim data As DataTable = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).GetMobAppSettings("PatientApp")
            If IsNothing(data) = False Then
                If data.Rows.Count > 0 Then
                    If data.Rows(0)("MSC_MEMBEROTPREQ").ToString.Trim = "Y" Then
                        addremove.data.OTPMandatory = True
                        addremove.data.memberId = ""
                        addremove.data.userId = PortalUserSerialNo.Trim
                        addremove.success = True
                        addremove.message = Nothing
                        addremove.errorinfo = Nothing
                    Else
                        ' Unlike the patient-number helper, this passes the parsed DateTime
                        ' datedob rather than the raw Dob string.
                        Dim breturn = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).AddPatientToAccountForApi(PortalUserSerialNo, Name, MobileNumber, MRDNumber, Gender, Email, datedob, Address1, Address2, Address3, Address4, Pincode, SalutationCode)

                        If Not TypeOf breturn Is Boolean Then
                            Dim ssubid As String = breturn.ToString
                            If ssubid.Length > 0 Then
                                ' The id is trimmed only when stored.
                                addremove.data.memberId = ssubid.Trim
                                addremove.data.userId = PortalUserSerialNo.Trim
                                addremove.success = True
                                addremove.message = "Member Added Successfully."
                                addremove.errorinfo = Nothing
                                addremove.data.OTPMandatory = False
                            Else
                                addremove.success = False
                                addremove.message = "Unable To Add Member."
                                addremove.errorinfo = Nothing
                                addremove.data = Nothing
                            End If
                        Else

                            addremove.success = False
                            addremove.message = "Unable To Add Member."
                            addremove.errorinfo = Nothing
                            addremove.data = Nothing
                        End If
                    End If
                End If
            End If
            Return addremove
        Catch ex As Exception
            GenFun.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " Exception Source : " & ex.Source, Nothing, "", "")
            addremove.success = False
            addremove.message = ex.Message
            Return addremove
        End Try
    End Function


#Region "Consultation history API"
    ''' <summary>
    ''' Returns a page of a member's consultations. The caller is authenticated from the app-token,
    ''' userToken and UserId headers. The memberId is resolved to a patient number owned by that
    ''' user, and an optional start date becomes a window of at most three months. Each history row
    ''' is mapped to a consultation with doctor and hospital details. Authentication failures return
    ''' 101, patient or date problems 102, and exceptions 500.
    ''' </summary>
    Public Function consultationHistory(consultationreq As consultationRequest) As consultationData Implements IPatientAPI.consultationHistory
        Dim dt As New consultationData
        Dim dtt As New consultationDetails
        Dim getmemberList As consultationListtwo
        Dim getDoctorList As RecentDoctorList
        Dim IsAppTokenValid As Boolean = False
        Dim dts As New DataTable
        Dim IsUserTokenValid As Boolean
        Dim IsUserFound As DataTable
        Dim imagePath As String
        Dim mAppName As String = "PatientApp"
        Dim InitalUserId As String
        Dim InitalUserToken As String
        Dim InitalAppToken As String
        Dim datedob As New DateTime
        Dim Datedeom As DateTime = DateTime.Now
        Dim datedeompara As String = ""
        Dim patientNumber As String
        Dim memberdetaills As DataTable
        Dim oConsultationDto As New Cylaza.Sysatro.CAS.Core.AppointmentDto
        Dim oPortal As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
        Dim oSettings As New Cylaza.Sysatro.CAS.Domain.SettingsBLL
        Dim GetFunc As New GenFunction
        Dim oHospital As New Cylaza.Sysatro.CAS.Core.HospitalDto
        Dim oAppBLL As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
        Try
            ' Headers come from the WCF HTTP request property; a missing header reads as Nothing.
            ' Only app-token is turned into an empty string, so the user token and user id may
            ' still be Nothing when passed below.
            Dim requestContext As HttpRequestMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
            InitalAppToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("app-token")
            InitalUserId = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("UserId")
            InitalUserToken = DirectCast(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty).Headers("userToken")
            If IsNothing(InitalAppToken) Then
                InitalAppToken = ""
            End If

            If InitalAppToken.Trim.Length <= 0 Then
                dt.errorinfo.code = 101
                dt.errorinfo.message = "Authentication Failed"
                dt.apiVersion = AssemblyInfo.GetVersionNumber()
                dt.success = False
                Return dt
            End If

            If InitalAppToken.Trim.Length > 0 Then
                ' The three checks are nested in order: app token, then user token, then a user
                ' lookup by user id and user token. Any failure gives code 101 "Authentication
                ' Failed" with no data.
                IsAppTokenValid = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).VerifyAppToken(InitalAppToken, "AppToken")
                If IsAppTokenValid = True Then
                    IsUserTokenValid = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).VerifyAppToken(InitalUserToken, "UserToken")
                    If IsUserTokenValid = True Then
                        IsUserFound = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).VerifyUserId(InitalUserId, InitalUserToken)
                        If IsUserFound.Rows.Count > 0 Then

                            ' The memberId must belong to the authenticated user. Without a
                            ' matching row the reply is "Invalid Patient" with code 102.
                            memberdetaills = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).GetpatientID(InitalUserId, consultationreq.memberId)
                            If memberdetaills.Rows.Count = 0 Then
                                dt.errorinfo.code = 102
                                dt.errorinfo.message = "Invalid Patient"
                                dt.apiVersion = AssemblyInfo.GetVersionNumber()
                                dt.success = False
                                dt.data = Nothing
                                Return dt
                            End If
                            patientNumber = memberdetaills.Rows(0).Item("PT_NO").ToString.Trim

                            ' A blank PT_NO skips the query and the transaction log. Execution
                            ' falls to the success reply after this block, with an empty result
                            ' list.
                            If patientNumber <> "" Then
                                ' The window ends three months after the start date, capped at the
                                ' current moment. A start six months back ends three months later;
                                ' a start last week ends now, time of day included.
                                If consultationreq.startDate <> "" Then

                                    If GetFunc.ConvertToDate(consultationreq.startDate, datedob, "yyyy/MM/dd") = False Then
                                        dt.errorinfo.code = 102
                                        dt.errorinfo.message = "Invalid date"
                                        dt.apiVersion = AssemblyInfo.GetVersionNumber()
                                        dt.success = False
                                        dt.data = Nothing
                                        Return dt
                                    End If
                                    Dim date1 As DateTime = datedob
                                    datedob = date1.AddMonths(3)
                                    If DateTime.Compare(datedob, Datedeom) > 0 Then

                                        datedob = Datedeom

                                    End If

                                    ' The end date is returned with dashes, while the start date
                                    ' is echoed exactly as the client sent it.
                                    dt.data.endDate = datedob.ToString("yyyy-MM-dd")
                                    dt.data.startDate = consultationreq.startDate

                                End If
                                ' With no start date, datedob still holds the default DateTime
                                ' value. That value is formatted and passed as the end parameter
                                ' alongside an empty start.
                                datedeompara = datedob.ToString("yyyy/MM/dd")
                                If consultationreq.startDate = "" Then

                                    dt.data.endDate = ""
                                    dt.data.startDate = ""
                                End If
                                ' Hospital and doctor codes filter the query, and listCount and
                                ' pageIndex page it. All are passed through unchecked.
                                dts = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).consultationHistory(patientNumber, consultationreq.startDate, datedeompara, consultationreq.hospitalCode, consultationreq.doctorCode, consultationreq.listCount, consultationreq.pageIndex)
                                If dts.Rows.Count > 0 Then
                                    dt.success = True
                                    dt.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dt.message = ""
                                    ' The image base path is read once per request and reused for
                                    ' every row.
                                    imagePath = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).GetImagePath(mAppName)
                                    For i As Integer = 0 To dts.Rows.Count - 1

                                        getmemberList = New consultationListtwo
                                        getDoctorList = New RecentDoctorList
                                        ' Appending "" turns a DBNull field into an empty string,
                                        ' so Trim never sees DBNull.
                                        getmemberList.consultationId = (dts.Rows(i)("vsc_slno") & "").Trim
                                        getmemberList.visitDate = (dts.Rows(i)("vsd_date") & "").Trim
                                        ' Feedback status is looked up separately for each row,
                                        ' using the raw vsc_slno value.
                                        getmemberList.feedbackPending = GetFeedbackStatus(patientNumber, dts.Rows(i)("vsc_slno"))
                                        getmemberList.doctorDetails.doctorCode = (dts.Rows(i)("DO_CODE") & "").Trim
                                        getmemberList.doctorDetails.doctorName = (dts.Rows(i)("DOC_NAME") & "").Trim
                                        getmemberList.doctorDetails.doctorShortName = (dts.Rows(i)("DOC_ALIAS") & "").Trim
                                        getmemberList.doctorDetails.description = (dts.Rows(i)("DOC_QUAL") & "").Trim
                                        If Not IsDBNull(dts.Rows(i)("doc_imagepath")) Then

                                            ' The URL joins a per-doctor folder under the base
                                            ' path with the stored file name. The thumbnail and
                                            ' full image get the same URL.
                                            getmemberList.doctorDetails.dpThumbUrl = getdoctorpath(imagePath, getmemberList.doctorDetails.doctorCode) + (dts.Rows(i)("doc_imagepath") & "").Trim
                                            getmemberList.doctorDetails.dpUrl = getdoctorpath(imagePath, getmemberList.doctorDetails.doctorCode) + (dts.Rows(i)("doc_imagepath") & "").Trim
                                        Else

                                            getmemberList.doctorDetails.dpThumbUrl = ""
                                            getmemberList.doctorDetails.dpUrl = ""

                                        End If
                                        getmemberList.doctorDetails.rating = (dts.Rows(i)("don_avgreview") & "").Trim
                                        getmemberList.doctorDetails.reviewCount = (dts.Rows(i)("don_reviewtotcount") & "").Trim
                                        getmemberList.doctorDetails.hospitalCode = (dts.Rows(i)("MH_CODE") & "").Trim
                                        getmemberList.doctorDetails.hospitalName = (dts.Rows(i)("MHC_DESC") & "").Trim
                                        getmemberList.doctorDetails.hospitalAddress = (dts.Rows(i)("MHC_ADD1") & "").Trim
                                        getmemberList.doctorDetails.hospitalIconUrl = ""
                                        getmemberList.doctorDetails.departmentCode = (dts.Rows(i)("DP_CODE") & "").Trim
                                        getmemberList.doctorDetails.departmentName = (dts.Rows(i)("SPC_DESC") & "").Trim

                                        If Not IsDBNull(dts.Rows(i)("SAC_DESC")) Then

                                            getmemberList.doctorDetails.doctorSalutation = (dts.Rows(i)("SAC_DESC") & "").Trim
                                        Else
                                            getmemberList.doctorDetails.doctorSalutation = ""
                                        End If

                                        ' All rows are gathered in dtt.results and copied to the
                                        ' reply once the loop ends.
                                        dtt.results.Add(getmemberList)

                                    Next

                                    dt.errorinfo = Nothing
                                    dt.data.results = dtt.results

                                Else
                                    ' An empty history is still a success, with an empty result
                                    ' list.
                                    dt.errorinfo = Nothing
                                    dt.message = ""
                                    dt.apiVersion = AssemblyInfo.GetVersionNumber()
                                    dt.success = True
                                    dt.data.results = dtt.results

                                End If
                                Dim odto As New Cylaza.Sysatro.CAS.Core.MobappTransactionLog
                                odto.APINAME = "consultationHistory"
                                odto.DESCRIPTION = "/v1/patient/consultation_history"
                                odto.MH_CODE = consultationreq.hospitalCode
                                odto.DO_CODE = consultationreq.doctorCode

                                ' The request headers are logged as a JSON object of name to
                                ' value. app-token and userToken are masked as "***", matched
                                ' case-insensitively, while UserId and the other headers are
                                ' logged as sent.
                                Dim InitialheaderValue As String = JsonConvert.SerializeObject(requestContext.Headers.AllKeys.ToDictionary(Function(kvp) kvp, Function(kvp) If(String.Equals(kvp, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(kvp, "userToken", StringComparison.OrdinalIgnoreCase), "***", requestContext.Headers(kvp))))
                                odto.headerData = InitialheaderValue
                                ' Only requests that reach a query are logged here, whether or not
                                ' rows came back.
                                Call MobileapptransactioLog(odto)
                                Return dt
                            End If
                            ' Reached only when the member's patient number was blank.
                            dt.errorinfo = Nothing
                            dt.message = ""
                            dt.apiVersion = AssemblyInfo.GetVersionNumber()
                            dt.success = True
                            dt.data.results = dtt.results

                        Else
                            dt.errorinfo.code = 101
                            dt.errorinfo.message = "Authentication Failed"
                            dt.apiVersion = AssemblyInfo.GetVersionNumber()
                            dt.success = False
                            dt.data = Nothing
                        End If
                    Else
                        dt.errorinfo.code = 101
                        dt.errorinfo.message = "Authentication Failed"
                        dt.apiVersion = AssemblyInfo.GetVersionNumber()
                        dt.success = False
                        dt.data = Nothing
                    End If
                Else
                    dt.errorinfo.code = 101
                    dt.errorinfo.message = "Authentication Failed"
                    dt.apiVersion = AssemblyInfo.GetVersionNumber()
                    dt.success = False
                    dt.data = Nothing
                End If
            Else
                dt.errorinfo.code = 101
                dt.errorinfo.message = "Authentication Failed"
                dt.apiVersion = AssemblyInfo.GetVersionNumber()
                dt.success = False
                dt.data = Nothing
            End If
            Return dt
        Catch ex As Exception
            GetFunc.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & System.Web.HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source, Nothing, "", "")
            ' A success path may already have set errorinfo to Nothing before the exception, so it
            ' is recreated before code 500 is written.
            If dt.errorinfo Is Nothing Then dt.errorinfo = New ErrorInfo
            dt.errorinfo.code = 500
            dt.errorinfo.message = "Internal Server Error"
            dt.apiVersion = AssemblyInfo.GetVersionNumber()
            dt.success = False
            dt.data = Nothing
            Return dt
        End Try
    End Function


#End Region


End Class
End Namespace

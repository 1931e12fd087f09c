Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

#Region "MRD Validation"

    ''' <summary>
    ''' Web entry point that checks a patient MRD number against a patient name; session is enabled
    ''' on this method so the hospital code can be stored for the request. No failure reaches the
    ''' caller as an exception: each becomes an AppointmentInfo with Success False and the exception
    ''' text as ReturnMessage.
    ''' </summary>
    <WebMethod(True)>
    Public Function MRDValidationWithName(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal MrdNumber As String,
                                      ByVal PatientName As String) As AppointmentInfo
        Dim objbase As New GenFunction
        Try
            ' The authorisation check runs first, so a bad ID is reported before any input
            ' validation or session change happens.
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            ' Blank or whitespace-only MRD numbers are rejected before the hospital code is put
            ' into the session.
            If MrdNumber.Trim.Length = 0 Then
                Throw New Exception("MRD Number should not be Blank.")
            End If
            ' The hospital code is stored under "HoCode" before the number conversion and the
            ' patient lookup that follow, so it is already in place during those calls.
            HttpContext.Current.Session.Add("HoCode", HospitalCode)
            ' Only a trimmed length of exactly ten characters is taken as already in stored form;
            ' anything else, such as "4521" (4 characters), goes through PatientNumberConvert and
            ' the converted value is used from here on.
            If MrdNumber.Trim.Length <> 10 Then
                MrdNumber = New PatientBLL().PatientNumberConvert(MrdNumber)
            End If
            ' The name is trimmed and upper-cased so the lookup always receives one casing, for
            ' example " john doe " becomes "JOHN DOE"; a blank name stops the call here.
            If PatientName.Trim.Length > 0 Then
                PatientName = PatientName.Trim.ToUpper()
            Else
                Throw New Exception("Patient Name should not be Blank.")
            End If

            ' Resolves to the private Shared three-argument overload by parameter count; its
            ' result, success or failure, is returned unchanged.
            Return MRDValidationWithName(HospitalCode, MrdNumber, PatientName)
        Catch ex As Exception
            ' Every catch block in this class follows this pattern: log the method name, message
            ' and raw request URL through GenFunction, then return a result object carrying the
            ' message.
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Dim ObjPt As New AppointmentInfo
            ObjPt.Success = False
            ObjPt.ReturnMessage = ex.Message
            Return ObjPt
        End Try
    End Function

    ''' <summary>
    ''' Performs the actual name-plus-MRD check through PortalUserBLL and reports the MRD number
    ''' itself as ReturnMessage when it matches; HospitalCode is accepted but not read here.
    ''' </summary>
    Private Shared Function MRDValidationWithName(ByVal HospitalCode As String, ByVal MrdNumber As String, ByVal PatientName As String) As AppointmentInfo
        Dim objbase As New GenFunction
        Dim objAppointmentInfo As New AppointmentInfo
        Dim dtServiceInfo As New DataTable
        ' Held as Object because the business call may return a DataTable on a match or some other
        ' value describing the failure; members such as Rows are resolved late.
        Dim ValidatePatient As New Object
        Dim BL As New PortalUserBLL
        Try
            Dim IsExisting As Boolean = False
            ' Repeats the blank-name check so this overload keeps the same precondition however it
            ' is reached.
            If PatientName.Trim.Length > 0 Then
                ValidatePatient = BL.ValidatePatientMRDWithNameFromAPI(MrdNumber.Trim, PatientName.Trim)
            Else
                Throw New Exception("Patient Name should not be Blank.")
            End If
            ' Success requires a DataTable with at least one row; any other returned value has its
            ' ToString text raised as the error, which the catch below turns into ReturnMessage.
            If TypeOf ValidatePatient Is DataTable Then
                If ValidatePatient.Rows.Count > 0 Then
                    objAppointmentInfo.Success = True
                    objAppointmentInfo.ReturnMessage = MrdNumber
                Else
                    Throw New Exception(ValidatePatient.ToString)
                End If
            Else
                Throw New Exception(ValidatePatient.ToString)
            End If
            Return objAppointmentInfo
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            objAppointmentInfo.Success = False
            objAppointmentInfo.ReturnMessage = ex.Message
            Return objAppointmentInfo
        End Try
    End Function

    ''' <summary>
    ''' Checks only that a patient with the given MRD number exists; on success the number is echoed
    ''' back as ReturnMessage, otherwise a fixed not-registered message is returned.
    ''' </summary>
    Private Shared Function ValidateMRD(ByVal HospitalCode As String, ByVal MrdNumber As String) As AppointmentInfo
        Dim objbase As New GenFunction
        Dim objAppointmentInfo As New AppointmentInfo

        Try
            Dim CheckExists As Boolean = False
            ' CheckPatientExists receives only the MRD number; the HospitalCode parameter is not
            ' passed on.
            CheckExists = New PortalUserBLL().CheckPatientExists(MrdNumber)
            If IsNothing(CheckExists) Then
                objAppointmentInfo.Success = False
                objAppointmentInfo.ReturnMessage = "Invalid Number."
            Else
                If CheckExists = True Then
                    objAppointmentInfo.Success = True
                    objAppointmentInfo.ReturnMessage = MrdNumber
                Else
                    objAppointmentInfo.Success = False
                    objAppointmentInfo.ReturnMessage = "Patient not Registred with Given Hospital."
                End If
            End If
            Return objAppointmentInfo
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            objAppointmentInfo.Success = False
            objAppointmentInfo.ReturnMessage = ex.Message
            Return objAppointmentInfo
        End Try
    End Function


    ''' <summary>
    ''' Validates an MRD number together with a mobile number and an optional date of birth, using
    ''' the same DataTable-or-message convention as the name check.
    ''' </summary>
    Private Shared Function ValidateMRDWithDobORMobileNumber(ByVal HospitalCode As String, ByVal MrdNumber As String, ByVal Mobile As String, ByVal Dob As String) As AppointmentInfo
        Dim objbase As New GenFunction
        Dim objAppointmentInfo As New AppointmentInfo
        Dim dtServiceInfo As New DataTable
        Dim ValidatePatient As New Object
        Dim BL As New PortalUserBLL
        Dim DobDate As Date
        Try
            Dim IsExisting As Boolean = False
            ' A supplied DOB must parse in dd/MM/yyyy form, e.g. "07/03/1985" is 7 March 1985,
            ' while "1985-03-07" fails and is reported as an invalid date of birth before any
            ' lookup.
            If Dob.Trim.Length > 0 Then
                If Not objbase.ConvertToDate(Dob.Trim, DobDate, "dd/MM/yyyy") Then
                    Throw New Exception("Invalid Date of Birth")
                Else
                    ValidatePatient = BL.ValidatePatientFromAPI(MrdNumber.Trim, Mobile.Trim, DobDate)
                End If
            Else
                ' With no DOB given, Date.MinValue is passed in its place, leaving the MRD and
                ' mobile number as the supplied values.
                ValidatePatient = BL.ValidatePatientFromAPI(MrdNumber.Trim, Mobile.Trim, Date.MinValue)
            End If
            If TypeOf ValidatePatient Is DataTable Then
                If ValidatePatient.Rows.Count > 0 Then
                    objAppointmentInfo.Success = True
                    objAppointmentInfo.ReturnMessage = MrdNumber
                Else
                    Throw New Exception(ValidatePatient.ToString)
                End If
            Else
                Throw New Exception(ValidatePatient.ToString)
            End If
            Return objAppointmentInfo
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            objAppointmentInfo.Success = False
            objAppointmentInfo.ReturnMessage = ex.Message
            Return objAppointmentInfo
        End Try
    End Function


    ''' <summary>
    ''' Looks up a patient's MRD number from name, DOB string and mobile number and, when found,
    ''' emails that number to the address on record; the result says whether the mail went out and
    ''' to which address.
    ''' </summary>
    Private Shared Function ValidatePTWithNameDobMobile(ByVal Name As String, ByVal Dob As String, ByVal MobileNumber As String) As MRDInfo
        Dim objBase As New GenFunction

        Try
            Dim dt As DataTable
            Dim objMRDInfo As New MRDInfo()
            dt = New PatientBLL().GetPatientMRDNumber(Name, Dob, MobileNumber)
            ' Only the first matching row is used, even if several patients match.
            If dt.Rows.Count > 0 Then
                ' A DBNull email column means there is nowhere to send, so the caller is told no
                ' mail address is available instead of a send being attempted.
                If Not IsDBNull((dt.Rows(0)("PTC_EMAIL"))) Then

                    ' The patient number, stored email, caller-supplied name and hospital name
                    ' from the row go to the mail helper; its Boolean result picks between the
                    ' sent and sending-failed messages, both of which also fill EmailAddress.
                    If SendMRDNumberAsMail(dt.Rows(0)("PT_NO").ToString(), dt.Rows(0)("PTC_EMAIL").ToString(), Name, dt.Rows(0)("HOC_NAME")) Then
                        objMRDInfo.Success = True
                        objMRDInfo.ReturnMessage = "MRD number sent as email to " & dt.Rows(0)("PTC_EMAIL").ToString()
                        objMRDInfo.EmailAddress = dt.Rows(0)("PTC_EMAIL").ToString()

                    Else
                        objMRDInfo.Success = False
                        objMRDInfo.ReturnMessage = "Sending Failed to " & dt.Rows(0)("PTC_EMAIL").ToString()
                        objMRDInfo.EmailAddress = dt.Rows(0)("PTC_EMAIL").ToString()

                    End If
                Else
                    objMRDInfo.Success = False
                    objMRDInfo.ReturnMessage = "Mail address is not available for this patient"
                End If

            Else
                objMRDInfo.Success = False
                objMRDInfo.ReturnMessage = "Invalid Patient Information"
            End If

            Return objMRDInfo

        Catch ex As Exception
            objBase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)

            ' Unlike the other catches here, a generic message is returned rather than the
            ' exception text; the detail goes only to the log.
            Dim objMRDInfo As New MRDInfo()
            objMRDInfo.Success = False
            objMRDInfo.ReturnMessage = "Error in getting patient details"
            Return objMRDInfo
        End Try
    End Function

#End Region

#Region "Portal User Creation"

    ''' <summary>
    ''' Web entry point for self-registration of a portal user plus a new patient member; it
    ''' enforces authorisation and the hospital's registration setting before handing off to
    ''' CreatePortalUser.
    ''' </summary>
    <WebMethod(True)>
    Public Function CreatePortalUserAPI(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal Email As String, ByVal Mobile As String,
                                         ByVal Name As String, ByVal Gender As String, ByVal Dob As String,
                                        ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Address4 As String,
                                        ByVal Pincode As String, ByVal PortalUserName As String,
                                        ByVal PortalPassword As String, ByVal SalutationCode As String) As PortalUserInfo
        Dim objbase As New GenFunction
        Try
            ' A blank user name is refused before the authorisation check; its first two
            ' characters are later passed on as the AppFrom value.
            If UserName.Trim.Length = 0 Then
                Throw New Exception("Invalid User Name.")
            End If
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            HttpContext.Current.Session.Add("HoCode", HospitalCode)

            ' Registration proceeds only when the hospital's PSC_ALLOWREGISTRATION value is
            ' present and not "N"; a Nothing table, no rows or DBNull all leave spvalue at "N" and
            ' block the request.
            Dim dtSettings As DataTable = New PortalUserBLL().GetAppParameterforAPI(HospitalCode)
            Dim spvalue As String = "N"
            If Not IsNothing(dtSettings) AndAlso dtSettings.Rows.Count > 0 Then
                If Not IsDBNull(dtSettings.Rows(0)("PSC_ALLOWREGISTRATION")) Then
                    spvalue = dtSettings.Rows(0)("PSC_ALLOWREGISTRATION")
                End If
            End If
            If spvalue = "N" Then
                Throw New Exception("New User Creation is Not Enabled in Settings.")
            End If

            ' Left(UserName.Trim, 2) takes at most two leading characters, e.g. "WEBAPP" gives
            ' "WE" and "X" gives "X".
            Return CreatePortalUser(HospitalCode, Email, Mobile, Name, Gender, Dob, Address1, Address2,
                                Address3, Address4, Pincode, Left(UserName.Trim, 2), PortalUserName, PortalPassword, SalutationCode)

        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Dim ObjPT As New PortalUserInfo()
            ObjPT.Success = False
            ObjPT.ReturnMessage = ex.Message
            Return ObjPT
        End Try

    End Function

    ''' <summary>
    ''' Creates the login first and then the patient record tied to it; the failure paths for an
    ''' invalid DOB and for a failed patient step call RemovePortalUser with the new PunCode to undo
    ''' the login that was just registered.
    ''' </summary>
    Private Shared Function CreatePortalUser(ByVal HospitalCode As String, ByVal Email As String, ByVal Mobile As String,
                                             ByVal Name As String, ByVal Gender As String, ByVal Dob As String,
                                            ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Address4 As String,
                                            ByVal Pincode As String, ByVal AppFrom As String, ByVal PortalUserName As String,
                                            ByVal PortalPassword As String, ByVal SalutationCode As String) As PortalUserInfo
        Dim objbase As New GenFunction
        Dim PortalUserDto As New PortalUserDto
        Dim NewPatientDto As New PortalNewPatientDTO
        Dim BL As New PortalUserBLL
        Dim ObjRes As New PortalUserInfo
        Try


            'Check username Availability
            PortalUserDto.UserName = PortalUserName.Trim()
            ' The password is trimmed before the length check, so "  abc  " counts as 3
            ' characters; more than 15 after trimming is rejected before any database work.
            PortalUserDto.Password = PortalPassword.Trim()
            If PortalUserDto.Password.Length > 15 Then
                Throw New Exception("User Password characters not exceed to 15 characters.")
            End If
            ' The display name is capped at the first 50 characters of the trimmed name.
            PortalUserDto.DisplayName = Left(Name.Trim, 50)
            PortalUserDto.EMail = Email.Trim()
            PortalUserDto.Mobile = Mobile.Trim()
            PortalUserDto.IsNewPatient = True

            ' CheckAvailability returning True means the user name is free; False leads to the
            ' already-registered message naming the requested user name.
            If BL.CheckAvailability(PortalUserDto.UserName) Then

                ' RegisterUserFromAPI returns a PortalUserDto carrying the new PunCode on success;
                ' any other return value has its text thrown as the error.
                Dim objres1 = BL.RegisterUserFromAPI(PortalUserDto)
                If TypeOf objres1 Is PortalUserDto Then
                    ' A PunCode of zero or less is taken as registration not having produced a
                    ' user.
                    If objres1.PunCode > 0 Then
                        With NewPatientDto
                            .PtName = Name.Trim()
                            .Gender = Gender.Trim()
                            .Salutation = SalutationCode.Trim()
                            ' An empty DOB is allowed and leaves .Dob at its default; a non-empty
                            ' one that fails dd/MM/yyyy parsing removes the login just created
                            ' before throwing, because the DOB is only checked after registration.
                            If Dob.Trim.Length > 0 AndAlso Not objbase.ConvertToDate(Dob, .Dob, "dd/MM/yyyy") Then
                                RemovePortalUser(objres1.PunCode)
                                Throw New Exception("Invalid Date of Birth")
                            End If
                            .Mobile = Mobile.Trim()
                            .Email = Email.Trim()
                            ' The mobile number also fills Phone, and City and Nationality are
                            ' sent as empty strings.
                            .Phone = Mobile.Trim()
                            .Loadd1 = Address1.Trim()
                            .Loadd2 = Address2.Trim()
                            .Loadd3 = Address3.Trim()
                            .Loadd4 = Address4.Trim()
                            .LoPin = Pincode.Trim()
                            .City = ""
                            .Nationality = ""
                            ' PunSlno links the new patient record to the login created above.
                            .PunSlno = objres1.PunCode
                        End With

                        Dim objMemberRes = New PortalUserBLL().AddNewPatientToAccountFromAPI(NewPatientDto)
                        ' A Boolean result from AddNewPatientToAccountFromAPI signals failure;
                        ' otherwise its trimmed text is the new member serial number, and blank
                        ' text is also a failure. Both failure branches remove the login before
                        ' reporting.
                        If Not TypeOf objMemberRes Is Boolean Then
                            If objMemberRes.ToString.Trim.Length > 0 Then
                                ObjRes.PortalUserSerialNo = objres1.PunCode
                                ObjRes.PortalUserMemberSlNo = objMemberRes.ToString.Trim()
                                ObjRes.Success = True
                                ObjRes.ReturnMessage = "Member Created Successfully"
                            Else
                                RemovePortalUser(objres1.PunCode)
                                ObjRes.Success = False
                                ObjRes.ReturnMessage = "Unable to Create Member"
                            End If
                        Else
                            RemovePortalUser(objres1.PunCode)
                            Throw New Exception("Failed to Add Patient")
                        End If
                    Else
                        Throw New Exception("Unable to Register User")
                    End If
                Else
                    Throw New Exception(objres1.ToString)
                End If

            Else
                Throw New Exception("UserName [" & PortalUserName.Trim & "] is already registered. Try with another username.")
            End If

            Return ObjRes

        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            ObjRes.Success = False
            ObjRes.ReturnMessage = ex.Message
            Return ObjRes
        End Try
    End Function

    ''' <summary>
    ''' Wraps PortalUserBLL.RemovePortalUser, turning its result into a Boolean with CBool and
    ''' returning False, after logging, if the call or the conversion throws; callers in this class
    ''' do not inspect the result.
    ''' </summary>
    Private Shared Function RemovePortalUser(ByVal PunCode) As Boolean
        Dim objbase As New GenFunction
        Dim BL As New PortalUserBLL
        Try
            Dim res = New Object
            res = BL.RemovePortalUser(PunCode)
            If CBool(res) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Return False
        End Try
    End Function


#End Region

#Region "Get Salutation List"

    ''' <summary>
    ''' Returns the active salutation list after an authorisation check; unlike the other entry
    ''' points in this class, this method is declared without session enabled.
    ''' </summary>
    <WebMethod()>
    Public Function GetSalutationDetails(ByVal AuthorizationID As String, ByVal UserName As String) As SalutationInfo
        Dim objbase As New GenFunction
        Try
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            Return SalutationList()
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Dim ObjPT As New SalutationInfo()
            ObjPT.Success = False
            ObjPT.ReturnMessage = ex.Message
            Return ObjPT
        End Try
    End Function

    ''' <summary>
    ''' Builds the SalutationInfo from active salutation rows; a Nothing table and an empty table
    ''' are both raised as errors, so the caller then receives Success False with the message.
    ''' </summary>
    Private Shared Function SalutationList() As SalutationInfo
        Dim objbase As New GenFunction
        Dim objSalutationInfo As New SalutationInfo()
        Dim ReturnMessage As String = ""
        Dim IsSuccess As Boolean = False
        Dim SalutationDetails As New List(Of SalutationDetails)
        Try

            Dim Criteria As New Criteria()
            Dim dtsalutation As New DataTable()

            Criteria.Clear()
            ' Only rows whose Active column equals "Y" are retrieved.
            Criteria.Add("Active", "=", "Y", "")
            dtsalutation = New SalutationBLL().RetrieveAsDt(Criteria)

            If Not IsNothing(dtsalutation) Then
                If dtsalutation.Rows.Count > 0 Then
                    For Each dr As DataRow In dtsalutation.Rows
                        Dim MaritalStatusValue As String = ""
                        Dim SalutationDetail As New SalutationDetails()
                        With SalutationDetail
                            ' Each row maps SaCode, SaName and SaAlias to the code, name and short
                            ' code of one SalutationDetails item, in the order the table returns
                            ' them.
                            .SalutationCode = dr("SaCode")
                            .SalutationName = dr("SaName")
                            .SalutationShortCode = dr("SaAlias")
                        End With
                        SalutationDetails.Add(SalutationDetail)
                    Next
                    If SalutationDetails.Count > 0 Then
                        IsSuccess = True
                        ReturnMessage = "Success"
                    Else
                        IsSuccess = False
                        ReturnMessage = "Failure"
                    End If
                Else
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Hospitals")
            End If

            objSalutationInfo.Success = IsSuccess
            objSalutationInfo.ReturnMessage = ReturnMessage
            objSalutationInfo.SalutationInfoList = SalutationDetails

            Return objSalutationInfo
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            objSalutationInfo.Success = False
            objSalutationInfo.ReturnMessage = ex.Message
            Return objSalutationInfo
        End Try
    End Function


#End Region

#Region "Patient Member Creation"
    ''' <summary>
    ''' Web entry point that links an existing patient, identified by MRD number, to a portal user
    ''' account after confirming the patient with a mobile number, a DOB or both.
    ''' </summary>
    <WebMethod(True)> _
          Public Function AddMemberWithMRDToAccount(ByVal AuthorisationID As String, ByVal PortalUserSerialNo As String,
                                                   ByVal HospitalCode As String, _
                                                   ByVal MobileNumber As String, _
                                                   ByVal Dob As String, _
                                                   ByVal MRDNumber As String, _
                                                   ByVal UserName As String) As PortalUserInfo
        Dim objbase As New GenFunction
        Try

            If Not CheckAuthorizationID(AuthorisationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If
            If MRDNumber.Trim.Length = 0 Then
                Throw New Exception("MRD Number should not be blank.")
            Else
                ' The hospital code is set in the session before number conversion and the patient
                ' lookup further down.
                HttpContext.Current.Session("HoCode") = HospitalCode
                ' Same ten-character rule as the name check: a number of any other trimmed length
                ' is converted before use.
                If MRDNumber.Trim.Length <> 10 Then
                    MRDNumber = New PatientBLL().PatientNumberConvert(MRDNumber)
                End If
                Dim RBL As New AppointmentBLL
                Dim HospitalSp As New HospitalSettingsDto
                Dim ObjSP As New SettingsBLL
                HospitalSp = ObjSP.GetHospitalSettings()
                ' At least one of mobile number and DOB must be non-blank; either alone is enough
                ' to proceed.
                If MobileNumber.Trim.Length = 0 AndAlso Dob.Trim.Length = 0 Then
                    Throw New Exception("Mobile Number or DOB is Mandatory.")
                End If
            End If
            Return AddMemberWithMRD(PortalUserSerialNo, HospitalCode, MobileNumber, Dob, UserName, MRDNumber)
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Dim ObjRes As New PortalUserInfo
            ObjRes.Success = False
            ObjRes.ReturnMessage = ex.Message
            Return ObjRes
        End Try

    End Function

    ''' <summary>
    ''' Confirms the patient, refuses an MRD already linked to the account, and then links the MRD
    ''' number to the portal user for the given hospital.
    ''' </summary>
    Private Function AddMemberWithMRD(ByVal PortalUserSerialNo As String, ByVal HospitalCode As String, _
                                              ByVal MobileNumber As String, _
                                              ByVal Dob As String, _
                                              ByVal UserName As String, _
                                              ByVal MRDNumber As String) As PortalUserInfo
        Dim objbase As New GenFunction
        Dim BL As New PortalUserBLL
        Dim dtLinked As New DataTable
        Dim dt As New DataTable
        Dim appdate As Date
        Dim ObjRes As New PortalUserInfo
        Try
            If MRDNumber.Trim = "" Then
                Throw New Exception("Invalid Patient Id")
            Else
                ' The number is converted again only if it still is not ten characters long; a
                ' value already normalised by the caller passes through unchanged.
                If MRDNumber.Trim.Length <> 10 Then
                    MRDNumber = New PatientBLL().PatientNumberConvert(MRDNumber)
                End If
                If Dob.Trim.Length > 0 Then
                    ' A non-empty DOB must parse as dd/MM/yyyy before it is used; an empty one is
                    ' replaced by Date.MinValue in the next branch.
                    If Not objbase.ConvertToDate(Dob.Trim, appdate, "dd/MM/yyyy") Then
                        Throw New Exception("Invalid Date of Birth")
                    Else
                        dt = BL.ValidatePatient(MRDNumber.Trim, MobileNumber.Trim, appdate)
                    End If
                Else
                    dt = BL.ValidatePatient(MRDNumber.Trim, MobileNumber.Trim, Date.MinValue)
                End If
                ' ValidatePatient must return at least one row for the MRD, mobile and DOB
                ' combination, otherwise the patient is reported invalid and nothing is linked.
                If dt.Rows.Count > 0 Then
                    'check patient already exist
                    dtLinked = BL.GetLinkedPatients(PortalUserSerialNo.Trim)
                    ' The MRD is matched against the PT_NO column of the account's linked patients
                    ' with a DataTable filter; single quotes are doubled so a value like O'12
                    ' becomes 'O''12' and stays one literal in the expression.
                    If dtLinked.Select("[PT_NO]='" & MRDNumber.Trim().Replace("'", "''") & "'").Count > 0 Then
                        Throw New Exception("Patient Already Added")
                    Else
                        Dim objPortal As New PortalUserDto
                        ' The hospital code, account serial number and MRD number are the only
                        ' values sent for the link.
                        objPortal.MultiHospitalCode = HospitalCode
                        objPortal.PunCode = PortalUserSerialNo
                        objPortal.SubPatientNo = MRDNumber.Trim
                        Dim objMemberRes = BL.AddPatientToAccountFromAPI(objPortal)
                        ' Same convention as member creation: a Boolean or blank text result means
                        ' the link failed, and a fixed failure message is returned without
                        ' throwing.
                        If Not TypeOf objMemberRes Is Boolean Then
                            If objMemberRes.ToString.Trim.Length > 0 Then
                                ObjRes.PortalUserMemberSlNo = objMemberRes.ToString.Trim()
                                ObjRes.PortalUserSerialNo = PortalUserSerialNo.Trim()
                                ObjRes.Success = True
                                ObjRes.ReturnMessage = "Member Added Successfully."
                            Else
                                ObjRes.Success = False
                                ObjRes.ReturnMessage = "Failed To Add Member."
                            End If
                        Else
                            ObjRes.Success = False
                            ObjRes.ReturnMessage = "Failed To Add Member."
                        End If
                    End If
                Else
                    Throw New Exception("Invalid Patient")
                End If
            End If
            Return ObjRes
        Catch ex As Exception
            objbase.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            ObjRes.Success = False
            ObjRes.ReturnMessage = ex.Message
            Return ObjRes
        End Try
    End Function


#End Region

End Class

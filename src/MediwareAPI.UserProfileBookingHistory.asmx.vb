Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Reflection

Imports System.Web.Mail
Imports System.Net.Mail

Imports System.Web.Script.Services
Imports System.Linq
Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

#Region "Functions Related to User/Patient login,update user profile,change password And forgotpassword"

    ''' <summary>
    ''' Authenticates a portal user by login name and password and returns their profile with linked
    ''' family members and insurance. The authorisation check and the blank-field checks throw, and
    ''' the Catch block turns any exception into a failed result whose ReturnMessage is the
    ''' exception text. A PunCode of 0 from ValidateUser means the login did not resolve to a user.
    ''' </summary>
    <WebMethod(True)> _
    Public Function GetUserInfo(ByVal AuthorizationID As String, ByVal UserName As String, ByVal UserLoginName As String, ByVal Password As String, ByVal HosipitalCode As String) As UserProfileDetails
        ' Kept outside the Try so the Catch block can log through it.
        Dim objGenFun As New GenFunction
        Dim pdt As New DataTable
        Dim objPortalusr As New PortalUserBLL
        Dim objRes As New PortalUserDto
        ' Created up front so every exit path, including the Catch, returns this one instance with
        ' Success and ReturnMessage set.
        Dim objUserProfileDetails As New UserProfileDetails
        Dim lstMemberInfo As New List(Of MemberInfoDetails)
        Dim mdt As New DataTable
        Dim idt As New DataTable
        Dim objMember As MemberInfoDetails
        Dim lstIns As New List(Of InsuranceDetails)
        Dim objIns As InsuranceDetails

        Try
            ' The check runs before any input is read, so a bad authorisation never reaches
            ' ValidateUser.
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            ' Trim means a password or login of only spaces counts as empty, so "   " is rejected
            ' before validation.
            If UserLoginName.Trim.Length = 0 Then
                Throw New Exception("Enter User Name.")
            End If
            If Password.Trim.Length = 0 Then
                Throw New Exception("Enter Password.")
            End If

            objRes = objPortalusr.ValidateUser(UserLoginName, Password)

            ' Every later lookup is keyed on PunCode, so nothing is loaded when validation yields
            ' 0.
            If objRes.PunCode <> 0 Then
                pdt = New DataTable
                pdt = objPortalusr.UserDetails(objRes.PunCode)

                ' A Nothing table and an empty table give different ReturnMessages, which lets
                ' callers tell a failed lookup from a user with no details row.
                If Not IsNothing(pdt) Then
                    If pdt.Rows.Count > 0 Then

                        ' Only the first row is read. Each DBNull column becomes an empty string,
                        ' so string fields are "" rather than Nothing whenever data is missing.
                        With objUserProfileDetails
                            .PatientNo = If(IsDBNull(pdt.Rows(0).Item("PUC_PTNO")), "", pdt.Rows(0).Item("PUC_PTNO").ToString)
                            .PatientName = If(IsDBNull(pdt.Rows(0).Item("PUC_NAME")), "", pdt.Rows(0).Item("PUC_NAME").ToString)
                            .PatientMobile = If(IsDBNull(pdt.Rows(0).Item("PUC_MOBILE")), "", pdt.Rows(0).Item("PUC_MOBILE").ToString)
                            .PatientEmail = If(IsDBNull(pdt.Rows(0).Item("PUC_EMAIL")), "", pdt.Rows(0).Item("PUC_EMAIL").ToString)
                            .RegDate = If(IsDBNull(pdt.Rows(0).Item("PUD_REGDATE")), "", pdt.Rows(0).Item("PUD_REGDATE").ToString)
                            .RegMode = If(IsDBNull(pdt.Rows(0).Item("PUC_REGMODE")), "", pdt.Rows(0).Item("PUC_REGMODE").ToString)
                            .DisplayName = If(IsDBNull(pdt.Rows(0).Item("PUC_DISPLAYNAME")), "", pdt.Rows(0).Item("PUC_DISPLAYNAME").ToString)
                            .Doctor = If(IsDBNull(pdt.Rows(0).Item("PUC_DOCODE")), "", pdt.Rows(0).Item("PUC_DOCODE").ToString)
                            .CivilCardNo = If(IsDBNull(pdt.Rows(0).Item("PUC_CIVILCARDNO")), "", pdt.Rows(0).Item("PUC_CIVILCARDNO").ToString)
                            .FamilyName = If(IsDBNull(pdt.Rows(0).Item("PUC_FAMILYNAME")), "", pdt.Rows(0).Item("PUC_FAMILYNAME").ToString)

                        End With

                        'member info
                        idt = objPortalusr.GetLinkedPatients(objRes.PunCode)
                        ' Having no linked patients is not an error: the member list stays empty
                        ' and the call still succeeds.
                        If Not IsNothing(idt) AndAlso idt.Rows.Count > 0 Then
                            For Each dr As DataRow In idt.Rows
                                objMember = New MemberInfoDetails
                                With objMember
                                    .Slno = If(IsDBNull(dr("PUN_SLNO")), "", dr("PUN_SLNO").ToString)
                                    .MemberSlno = If(IsDBNull(dr("PPN_MEMBERSLNO")), "", dr("PPN_MEMBERSLNO").ToString)
                                    .PatientNo = If(IsDBNull(dr("PT_NO")), "", dr("PT_NO").ToString)
                                    .SalutaionCode = If(IsDBNull(dr("SalutationCode")), "", dr("SalutationCode").ToString)
                                    .Salutation = If(IsDBNull(dr("SAC_ALIAS")), "", dr("SAC_ALIAS").ToString)
                                    .Name = If(IsDBNull(dr("PATIENTNAME")), "", dr("PATIENTNAME").ToString)
                                    .Address = If(IsDBNull(dr("PTADDRESS")), "", dr("PTADDRESS").ToString)
                                    .Mobile = If(IsDBNull(dr("PTC_MOBILE")), "", dr("PTC_MOBILE").ToString)
                                    .DOB = If(IsDBNull(dr("PTD_DOB")), "", dr("PTD_DOB").ToString)
                                    .Email = If(IsDBNull(dr("PTC_EMAIL")), "", dr("PTC_EMAIL").ToString)
                                    .Relationship = If(IsDBNull(dr("Relation")), "", dr("Relation").ToString)
                                    .Active = If(IsDBNull(dr("PPN_ACTIVE")), "", dr("PPN_ACTIVE").ToString)
                                End With
                                ' Each row gets a new MemberInfoDetails object, so the list
                                ' entries do not share state.
                                lstMemberInfo.Add(objMember)
                            Next
                        End If


                        'insurance
                        mdt = objPortalusr.GetInsuranceDetails(objRes.PunCode)
                        ' As with members, a missing or empty insurance table leaves an empty
                        ' InsuranceList without failing the call.
                        If Not IsNothing(mdt) AndAlso mdt.Rows.Count > 0 Then
                            For Each dr As DataRow In mdt.Rows
                                objIns = New InsuranceDetails
                                With objIns
                                    .SlNo = If(IsDBNull(dr("PIC_SLNO")), "", dr("PIC_SLNO").ToString)
                                    .InsuranceCode = If(IsDBNull(dr("PIC_CODE")), "", dr("PIC_CODE").ToString)
                                    .InsuranceName = If(IsDBNull(dr("PIC_DESC")), "", dr("PIC_DESC").ToString)

                                    .PolicyCode = If(IsDBNull(dr("PPC_CODE")), "", dr("PPC_CODE").ToString)
                                    .PolicyName = If(IsDBNull(dr("PPC_DESC")), "", dr("PPC_DESC").ToString)
                                    .PolicyIP = If(IsDBNull(dr("PPC_IP")), "", dr("PPC_IP").ToString)
                                    .PolicyOP = If(IsDBNull(dr("PPC_OP")), "", dr("PPC_OP").ToString)
                                End With
                                lstIns.Add(objIns)
                            Next
                        End If

                        ' Success is set only here, after profile, members and insurance have all
                        ' been built. An exception in either loop therefore reaches the Catch with
                        ' Success False.
                        With objUserProfileDetails
                            .MemberInfoList = lstMemberInfo
                            .InsuranceList = lstIns
                            .Success = True
                            .ReturnMessage = "User details loaded successfully "
                        End With

                    Else
                        objUserProfileDetails.Success = False
                        objUserProfileDetails.ReturnMessage = "No data for loading user details."
                    End If
                Else
                    objUserProfileDetails.Success = False
                    objUserProfileDetails.ReturnMessage = "Error in user details loading."
                End If

            Else
                ' This branch runs when ValidateUser returned PunCode 0.
                objUserProfileDetails.Success = False
                objUserProfileDetails.ReturnMessage = "Error in user details loading. "
            End If



            Return objUserProfileDetails

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            objUserProfileDetails.Success = False
            objUserProfileDetails.ReturnMessage = ex.Message
            Return objUserProfileDetails

        End Try

    End Function


    ''' <summary>
    ''' Updates a portal user's contact fields (mobile, email, display name, family name, civil card
    ''' number, doctor) through PortalUserBLL.Updatecontact and reports the outcome as a
    ''' PortalUserInfo.
    ''' </summary>
    <WebMethod(True)> _
    Public Function UpdateUserProfile(ByVal AuthorisationID As String, ByVal UserCode As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal PatientNo As String, ByVal MobileNo As String, ByVal Email As String, ByVal DisplayName As String, ByVal FamilyName As String, ByVal EmiratesId As String, ByVal DoctorCode As String) As PortalUserInfo
        Dim objGenFun As New GenFunction
        Dim objres As New Cylaza.Sysatro.CAS.Core.PortalUserDto
        Dim objPortalUserInfo As New PortalUserInfo
        Try
            If Not CheckAuthorizationID(AuthorisationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            ' A non-empty PatientNo marks the user as a new patient. For example, "" gives False
            ' and any patient number gives True.
            If PatientNo.Length > 0 Then
                objres.IsNewPatient = True
            Else
                objres.IsNewPatient = False
            End If
            ' UserCode is a String assigned straight to PunCode, so its conversion follows the
            ' property's type. A non-numeric code fails here and is reported by the Catch.
            objres.PunCode = UserCode
            objres.PatientNo = PatientNo
            objres.Mobile = MobileNo
            objres.EMail = Email
            objres.DisplayName = DisplayName
            objres.FamilyName = FamilyName
            ' The EmiratesId parameter is stored in the civil card number field.
            objres.civilcardno = EmiratesId
            objres.Doctor = DoctorCode

            ' The result is held as Object and its type is tested before use, so only a Boolean
            ' return is treated as the outcome.
            Dim objres1 As Object = New PortalUserBLL().Updatecontact(objres)

            ' When Updatecontact returns anything other than a Boolean, neither Success nor
            ' ReturnMessage is assigned here. The caller then receives the object exactly as
            ' constructed.
            If TypeOf (objres1) Is Boolean Then
                If objres1 Then
                    With objPortalUserInfo
                        .Success = True
                        .ReturnMessage = "User profile updated successfully"
                    End With
                Else
                    objPortalUserInfo.Success = False
                    objPortalUserInfo.ReturnMessage = "Error in user profile updation."
                End If
            End If

            Return objPortalUserInfo

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            objPortalUserInfo.Success = False
            objPortalUserInfo.ReturnMessage = ex.Message
            Return objPortalUserInfo

        End Try

    End Function

#End Region

#Region "Functions Related to Apppointment Booking"

#Region "Booking History "


    ''' <summary>
    ''' Turns the "Y" flag into a Boolean and hands off to FillAppointments after the authorisation
    ''' check. Failures there are caught inside FillAppointments itself, so this Catch mainly covers
    ''' the authorisation check.
    ''' </summary>
    <WebMethod(True)> _
    Public Function GetAppointmentList(ByVal AuthorizationID As String, ByVal UserName As String, ByVal PatientID As String, ByVal Usercode As String, ByVal HospitalCode As String, ByVal FutureApp As String) As AppointmentHistoryInfo
        Dim objGenFun As New GenFunction
        Try
            Dim bFutureApp As Boolean
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            ' The comparison is exact and case-sensitive: only "Y" selects future appointments,
            ' while "y", "" or Nothing select past ones.
            If FutureApp = "Y" Then
                bFutureApp = True
            Else
                bFutureApp = False
            End If
            ' HospitalCode is passed as HoCode, and DoCode keeps its default.
            Return FillAppointments(bFutureApp, PatientID, Usercode, HospitalCode)

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim objhistoryInfo As New AppointmentHistoryInfo
            objhistoryInfo.Success = False
            objhistoryInfo.ReturnMessage = ex.Message
            Return objhistoryInfo

        End Try
    End Function
    ''' <summary>
    ''' Builds the booking history for a portal user and patient from GetAppointmentHistory. A
    ''' Nothing table and an empty table are both thrown as exceptions and caught locally, so every
    ''' path returns an AppointmentHistoryInfo. HoCode and DoCode are not used in the body.
    ''' </summary>
    Private Function FillAppointments(ByVal FutureApp As Boolean, ByVal PatienId As String, Optional ByVal UserCode As String = "", Optional ByVal HoCode As String = "", Optional ByVal DoCode As String = "") As AppointmentHistoryInfo
        Dim objGenFun As New GenFunction
        Dim objResInfo As New AppointmentHistoryInfo
        Dim bSuccess As Boolean = False
        Dim lstApp As New List(Of AppointmentHistoryDetails)
        Dim objPotalBll As New PortalUserBLL
        Dim nMaxDays As Integer
        Dim r_message As String = ""

        Try
            Dim dt As New DataTable

            ' Future listings pass 0 days and history passes 365, together with today's date and
            ' the flag itself. Any day window for past appointments comes from this number.
            If FutureApp = True Then
                nMaxDays = 0
            Else
                nMaxDays = 365
            End If

            dt = objPotalBll.GetAppointmentHistory(Date.Today, nMaxDays, UserCode, PatienId, FutureApp)


            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim objResult As New AppointmentHistoryDetails
                        With objResult
                            .AppSlNo = If(IsDBNull(dr("BK_SLNO")), "", dr("BK_SLNO").ToString)
                            ' AppDate and AppTime both get the whole PTD_DATETIME value as text,
                            ' so they hold identical strings.
                            .AppDate = If(IsDBNull(dr("PTD_DATETIME")), "", dr("PTD_DATETIME").ToString)
                            .AppTime = If(IsDBNull(dr("PTD_DATETIME")), "", dr("PTD_DATETIME").ToString)
                            .AppSession = If(IsDBNull(dr("SESSIONNAME")), "", dr("SESSIONNAME").ToString)
                            .AppToken = If(IsDBNull(dr("TOKEN")), "", dr("TOKEN").ToString)
                            .Doctor = If(IsDBNull(dr("DOC_NAME")), "", dr("DOC_NAME").ToString)
                            .PaientId = If(IsDBNull(dr("PT_NO")), "", dr("PT_NO").ToString)
                            .Patient = If(IsDBNull(dr("PATIENTNAME")), "", dr("PATIENTNAME").ToString)
                            .Status = If(IsDBNull(dr("STATUS")), "", dr("STATUS").ToString)
                        End With
                        lstApp.Add(objResult)

                    Next

                    ' Reached only after at least one row was read.
                    If lstApp.Count > 0 Then
                        bSuccess = True
                        r_message = "Success"
                    Else
                        bSuccess = False
                        r_message = "Failure"
                    End If


                Else
                    ' Thrown so the Catch reports "No Data found" with Success False.
                    ' AppHistoryList is not assigned on that path.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in fetching appointment history details")
            End If
            objResInfo.Success = bSuccess
            objResInfo.ReturnMessage = r_message
            objResInfo.AppHistoryList = lstApp
            Return objResInfo
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            objResInfo.Success = False
            objResInfo.ReturnMessage = ex.Message
            Return objResInfo
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Records a patient's arrival for a booking by saving a visit through VisitBLL. It resolves
    ''' the patient record, reads a user code for the visit from the user profile table, and links
    ''' the visit to the booking serial number. The hospital code is also written into session
    ''' state, which WebMethod(True) makes available.
    ''' </summary>
    <WebMethod(True)> _
    Public Function PatientMarkArrival(ByVal AuthorisationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal BookingSlno As String, ByVal PatientId As String, ByVal DoctorCode As String) As AppointmentInfo
        Dim objGenFun As New GenFunction
        Dim objResult As New AppointmentInfo
        Dim objvst As New VisitDto
        Dim objVstBll As New VisitBLL
        Dim objpt As New PatientDto

        Try
            Dim dt As DataTable
            Dim rows() As DataRow
            If Not CheckAuthorizationID(AuthorisationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            Dim objapptbll As New AppointmentBLL
            Dim objptBll As New PatientBLL
            Dim ptcri As New Criteria

            'Convert patnoldFormat to patNoNewFormat
            If PatientId.Trim().Length <> 10 And (PatientId.Trim().Length > 0) Then
                PatientId = New PatientBLL().PatientNumberConvert(PatientId)
            End If

            ' The session value is set before the patient lookup and the visit save.
            HttpContext.Current.Session("HoCode") = HospitalCode




            ' With an empty PatientId, no lookup runs and objpt stays the fresh PatientDto passed
            ' to SaveVisit.
            If PatientId.Length > 0 Then
                ptcri.Add("PtNo", "=", PatientId, "")
                ' Only the first patient matching the PtNo criterion is used.
                objpt = objptBll.Retrieve(ptcri)(0)
            End If


            dt = New UserProfileBLL().RetrieveAsDt
            ' The user code recorded on the visit comes from the first profile row whose UserName
            ' is 'DSOFT', not from the calling UserName.
            rows = dt.Select("[UserName]='DSOFT'")

            With objvst
                .VisitDate = Date.Now
                .PatientNo = PatientId
                .DoctorCode = DoctorCode
                .HospitalCode = HospitalCode
                .UserCode = rows(0)("UserCode")
                .InsuranceNo = ""
                .SchemeCode = ""
                ' Val reads the leading numeric part of the string. For example, "125" gives 125,
                ' "12ab" gives 12 and "" gives 0.
                .App_BkSlno = Val(BookingSlno)

            End With
            ' The success result is built only after SaveVisit returns, so any exception it raises
            ' reaches the Catch as a failure.
            objVstBll.SaveVisit(objvst, False, objpt, Nothing, "")
            With objResult
                .Success = True
                .ReturnMessage = "Visit saved successfully"
            End With
            Return objResult

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            objResult.Success = False
            objResult.ReturnMessage = ex.Message
            Return objResult
        End Try
    End Function


#End Region

#Region "EMR related Functions"
    ''' <summary>
    ''' Returns the consultation (treatment) list for a patient. Unlike the other methods here, it
    ''' is declared without session state enabled.
    ''' </summary>
    <WebMethod()> _
    Public Function GetConsultationDetails(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal PatientId As String, ByVal PortalUserCode As String) As ConsultationInfo
        Dim objGenFun As New GenFunction

        Try
            If Not CheckAuthorizationID(AuthorizationID, UserName) Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            'Convert patnoldFormat to patNoNewFormat
            If PatientId.Trim().Length <> 10 And (PatientId.Trim().Length > 0) Then
                PatientId = New PatientBLL().PatientNumberConvert(PatientId)
            End If

            Return ConsultationList(PatientId, PortalUserCode, HospitalCode)
        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim objConsultation As New ConsultationInfo
            objConsultation.Success = False
            objConsultation.ReturnMessage = ex.Message
            Return objConsultation

        End Try

    End Function
    ''' <summary>
    ''' Loads treatment rows from GetTreatmentData and maps each row to a ConsultationList entry,
    ''' including a relative link to the treatment summary print page. It is Shared and keeps no
    ''' state between calls. Empty and missing results are thrown and caught locally, so the caller
    ''' always gets a ConsultationInfo back.
    ''' </summary>
    Private Shared Function ConsultationList(ByVal PatientId As String, ByVal PortalUserCode As String, ByVal HospitalCode As String) As ConsultationInfo
        Dim objGenFun As New GenFunction
        Dim objConsultationInfo As New ConsultationInfo
        Dim r_sucess As Boolean = False
        Dim r_message As String = ""
        Dim lstConsultation As New List(Of ConsultationList)
        Dim sUserName As String = ""
        Dim Treatmentpath As String = ""

        Try

            Dim dt As DataTable
            ' A blank PatientId is replaced by "A" before the query, so GetTreatmentData never
            ' receives an empty patient value from here.
            If PatientId.Trim.Length = 0 Then
                sUserName = "A"
            Else
                sUserName = PatientId
            End If

            ' HospitalCode is passed in two argument positions.
            dt = New PortalUserBLL().GetTreatmentData(sUserName, HospitalCode, PortalUserCode, HospitalCode)
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    For Each dr As DataRow In dt.Rows
                        Dim objConsultList As New ConsultationList
                        With objConsultList
                            .PatientNo = If(IsDBNull(dr("PATIENTNO")), "", dr("PATIENTNO").ToString)
                            .PatientName = If(IsDBNull(dr("PTC_PTNAME")), "", dr("PTC_PTNAME").ToString)
                            .VisitNo = If(IsDBNull(dr("VISITSLNO")), "", dr("VISITSLNO").ToString)
                            .Doctor = If(IsDBNull(dr("DOCTOR")), "", dr("DOCTOR").ToString)
                            .VisitDate = If(IsDBNull(dr("VISITDATE")), "", dr("VISITDATE").ToString)
                            ' The link takes raw column values without the DBNull check used for
                            ' the display fields. A DBNull converts to "" through ToString,
                            ' leaving that parameter empty. For example, PATIENTNO "P1" and
                            ' VISITSLNO "5" start the link as
                            ' "/EMR/TeatmentSummaryPrint.aspx?Pt_No=P1&VisitNo=5".
                            Treatmentpath = "/EMR/TeatmentSummaryPrint.aspx?Pt_No=" & dr("PATIENTNO").ToString
                            Treatmentpath += "&VisitNo=" & dr("VISITSLNO").ToString
                            Treatmentpath += "&DoCode=" & dr("DOCODE").ToString
                            Treatmentpath += "&VisitDate=" & dr("VISITDATE").ToString
                            Treatmentpath += "&opn_key=" & dr("OPN_KEY").ToString
                            ' The fixed Page value and the caller's HospitalCode are appended
                            ' last, after the row-specific parameters.
                            Treatmentpath += "&Page=APIResultPreview"
                            Treatmentpath += "&HoCode=" & HospitalCode
                            .Treatmentpath = Treatmentpath
                        End With
                        lstConsultation.Add(objConsultList)
                    Next

                    If lstConsultation.Count > 0 Then
                        r_sucess = True
                        r_message = "Success"
                    Else
                        r_sucess = False
                        r_message = "Failure"
                    End If
                    objConsultationInfo.Success = r_sucess
                    objConsultationInfo.ReturnMessage = r_message
                    objConsultationInfo.ConsultationList = lstConsultation
                    Return objConsultationInfo
                Else
                    ' An empty table is reported as "No Data found" with Success False and no
                    ' ConsultationList assigned.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching consultation details")
            End If

        Catch ex As Exception
            objGenFun.AddToLogFile("Method : " + MethodInfo.GetCurrentMethod.Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl, ex, "", "")
            objConsultationInfo.Success = False
            objConsultationInfo.ReturnMessage = ex.Message
            Return objConsultationInfo
        End Try

    End Function
#End Region

End Class

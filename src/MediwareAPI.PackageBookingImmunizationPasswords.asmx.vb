Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web
Imports System.Xml.Serialization
Imports System.Data.SqlClient
Imports System.Web.Security
Imports System.Linq
Imports System.Linq.Enumerable
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.IO
Imports CylazaFx40.Mediware.CAS.Core
Imports CylazaFx40.Mediware.CAS.Domain
Imports System.Text.RegularExpressions
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports System.ServiceModel.Web
Imports System.Security.Cryptography
Imports System.Web.UI.WebControls

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Books a package for an existing patient or a portal member, fills defaults from the
    ''' hospital's portal general settings, saves the booking and emails a confirmation. It never
    ''' throws to the caller: every failure, including failed validation, comes back as a
    ''' PackageInfo whose ReturnMessage holds the exception text. Session is enabled because a
    ''' successful save stores PortalUserCode in Session, and SendPackageConfirmationAsMail reads it
    ''' from there.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function CreatePackageBooking(ByVal AuthorisationID As String, ByVal BookingDate As String, ByVal HospitalCode As String, ByVal PatientID As String, ByVal PortalUserCode As String, ByVal PortalUserMemberSlno As String, ByVal PackageCode As String, ByVal UserName As String, IsNewUser As String) As PackageInfo
        Dim objPkBook As New GenFunction
        Dim objPackageInfo As New PackageInfo
        Dim objPkBokDto As New PackageBookingDTO
        Dim strEmailId As String
        Dim objBLL As New PortalUserBLL
        Dim dtGenSet As DataTable
        Dim strPatientName As String
        Dim bkgret As Object
        Dim dt As DataTable

        Try
            ' The authorisation check runs before any input is parsed or any data is read.
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            With objPkBokDto
                .MultiHospitalCode = HospitalCode
                .PackageCode = PackageCode
                .Isnewpatient = IsNewUser
                ' A False return from ConvertToDate ends the call with "Invalid booking date.".
                ' The text must be day first, as in the "dd/MM/yyyy" pattern.
                If Not objPkBook.ConvertToDate(BookingDate, .BookDate, "dd/MM/yyyy") Then Throw New Exception("Invalid booking date.")

                ' Because of ToUpper, both "N" and "n" take the existing-patient branch. Any other
                ' value, including "", is treated as a portal member. A Nothing IsNewUser throws
                ' here and ends in the Catch.
                If IsNewUser.ToUpper = "N" Then
                    If PatientID.Trim.Length > 0 Then
                        .Memberslno = 1 '(As per MR No Member slno will be 1)
                        .Ptno = PatientID
                        Dim dr As DataTable
                        ' The patient is looked up by the trimmed ID. Only the first row supplies
                        ' the name and the email address used later for the confirmation.
                        dr = New PatientBLL().GetPatientById(PatientID.Trim(), "", "", "", "")
                        If dr.Rows.Count > 0 Then
                            strPatientName = dr.Rows(0).Item("PTC_PTNAME").ToString
                            strEmailId = dr.Rows(0).Item("PTC_EMAIL").ToString
                        Else
                            Throw New Exception("Invalid Patient ID.")
                        End If
                    Else
                        Throw New Exception("Invalid Patient ID.")
                    End If
                Else
                    ' In the portal-member branch the patient number is cleared and .Ptno is never
                    ' set. The member is identified by portal user code and member serial number.
                    PatientID = ""
                    dt = New PortalUserBLL().GetPortalPatientsData(PortalUserCode.ToString().Trim(), PortalUserMemberSlno.Trim())
                    ' Memberslno is set from the trimmed serial number before the member lookup is
                    ' checked. An unknown member still ends with "Invalid Member.".
                    .Memberslno = PortalUserMemberSlno.Trim()
                    If Not IsNothing(dt) Then
                        If dt.Rows.Count > 0 Then
                            strPatientName = dt.Rows(0).Item("PTC_NAME").ToString
                            strEmailId = dt.Rows(0).Item("PTC_EMAIL").ToString
                        Else
                            Throw New Exception("Invalid Member.")
                        End If
                    Else
                        Throw New Exception("Invalid Member.")
                    End If
                End If

                ' Both branches read the same settings, keyed by HospitalCode, and the settings
                ' decide the user code, doctor and outlet saved with the booking.
                dtGenSet = objBLL.GetPortalGeneralSettings(HospitalCode)
                If Not IsNothing(dtGenSet) Then
                    If dtGenSet.Rows.Count > 0 Then
                        ' Concatenating with "" turns a DBNull column into an empty string, so the
                        ' length check catches both a missing and a blank user code.
                        .UserCode = dtGenSet.Rows(0).Item("PSC_DEFPORTALUSCODE") & ""

                        If .UserCode.Length = 0 Then
                            Throw New Exception("Portal Usercode is not updated in Portal Settings.")
                        End If
                    Else
                        Throw New Exception("Portal Settings is not available.")
                    End If
                Else
                    Throw New Exception("Portal Settings is not available.")
                End If

                ' The checks above have thrown unless a settings row exists, so row 0 is present
                ' here. PunSlno is filled from the same column as UserCode.
                .PunSlno = dtGenSet.Rows(0).Item("PSC_DEFPORTALUSCODE").ToString()
                .DefDoctor = dtGenSet.Rows(0).Item("PSC_DEFPORTALDOCODE").ToString()
                .DefOutlet = dtGenSet.Rows(0).Item("PSC_DEFPORTALOUCODE").ToString()

            End With
            bkgret = New Object
            bkgret = New PortalUserBLL().SavePackageBooking(objPkBokDto)

            ' SavePackageBooking returns Object. Only a Boolean True counts as saved. False and
            ' any non-Boolean result give the same "Error in package booking" reply.
            If TypeOf bkgret Is Boolean Then

                If CBool(bkgret) Then
                    ' This must be set before the mail call, because SendPackageConfirmationAsMail
                    ' looks up user details from Session("PortalUserCode").
                    HttpContext.Current.Session("PortalUserCode") = PortalUserCode
                    ' The booking is already saved at this point, so both outcomes report Success
                    ' "True". Only the message tells whether the confirmation mail was sent.
                    If SendPackageConfirmationAsMail(objPkBokDto.PackageCode, objPkBokDto.MultiHospitalCode, strPatientName, objPkBokDto.BookDate, strEmailId) = True Then
                        objPackageInfo.Success = ("True")
                        objPackageInfo.PackageCode = (PackageCode)
                        objPackageInfo.ReturnMessage = ("Your package has been booked.")
                        Return objPackageInfo
                    Else
                        objPackageInfo.Success = ("True")
                        objPackageInfo.PackageCode = (PackageCode)
                        objPackageInfo.ReturnMessage = ("Sending Failed to " & strEmailId)
                        Return objPackageInfo
                    End If
                Else
                    objPackageInfo.Success = ("false")
                    objPackageInfo.PackageCode = (PackageCode)
                    objPackageInfo.ReturnMessage = ("Error in package booking")
                    Return objPackageInfo
                End If
            Else
                objPackageInfo.Success = ("false")
                objPackageInfo.PackageCode = (PackageCode)
                objPackageInfo.ReturnMessage = ("Error in package booking")
                Return objPackageInfo
            End If
        Catch ex As Exception
            ' The log entry includes the current request's raw URL, so this method depends on a
            ' live HttpContext.
            objPkBook.AddToLogFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objPackageInfo.Success = False
            objPackageInfo.PackageCode = (PackageCode)
            objPackageInfo.ReturnMessage = (ex.Message)
            Return objPackageInfo
        End Try
    End Function
    ''' <summary>
    ''' Builds the confirmation mail from the html\PackageBookingDetails.html template, fills its
    ''' placeholders and sends it. Returns True only when SendMail reports True. Any exception, such
    ''' as a missing template or an unknown package code, is logged and gives False, so a mail
    ''' problem never undoes or fails the booking.
    ''' </summary>
    Private Shared Function SendPackageConfirmationAsMail(ByVal pkcode As String, ByVal Mhcode As String, ByVal MemberName As String, bkdDate As DateTime, ByVal EmailId As String) As Boolean
        Dim objGen As New GenFunction
        Try
            Dim strBody As String
            Dim PrEx As String = ""
            Dim objC As New PortalUserBLL
            Dim dt As New DataTable
            ' Reads the portal user code that CreatePackageBooking put into Session just before
            ' calling this method.
            dt = objC.UserDetails(HttpContext.Current.Session("PortalUserCode"))
            Dim strHTML As String = ""

            Dim gen As New GenFunction
            Dim tr As StreamReader
            gen.CheckPotalSession()
            Dim mailBll As New AppointmentBLL
            Dim ds As New DataTable
            strBody = ""
            Dim objPortalBLL As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
            Dim LoginUser As Object = (HttpContext.Current.Session("PortalUser"))
            Dim dtUsers As New DataTable

            dtUsers = objPortalBLL.GetUsers(LoginUser, "A"c)
            Dim strpath As String
            ' MapPath(".") resolves against the current request's folder. ForgotPassword instead
            ' resolves its template against the application root with "~".
            strpath = HttpContext.Current.Server.MapPath(".") & "\html\"
            Dim file As New System.IO.FileInfo(strpath & "PackageBookingDetails.html")
            tr = file.OpenText()
            ' The whole template is HTML-decoded once before any placeholders are replaced.
            strBody = HttpContext.Current.Server.HtmlDecode(tr.ReadToEnd)
            tr.Close()

            HospitalInformationIncReport(strBody, "")

            ' [CurDate] receives the booking date rather than today's date, formatted day first.
            strBody = strBody.Replace("[CurDate]", New GenFunction().GetDateString(bkdDate, "dd/MM/yyyy"))
            ' When the user-details table has a row, the portal display name is used (DBNull gives
            ' ""). Otherwise the member name is used. Either value is proper-cased, so "FRONT
            ' DESK" becomes "Front Desk".
            strBody = strBody.Replace("[PatientName]", StrConv(If(dt.Rows.Count = 0, MemberName, IIf(IsDBNull(dt.Rows(0).Item("PUC_DISPLAYNAME")) = True, "", dt.Rows(0).Item("PUC_DISPLAYNAME").ToString())), VbStrConv.ProperCase))
            strBody = strBody.Replace("[MemberName]", StrConv(MemberName, VbStrConv.ProperCase))
            ' Single quotes in the code are doubled, so a code like A'B becomes the literal 'A''B'
            ' in the filter. CopyToDataTable throws InvalidOperationException when no row matches,
            ' so an unknown package ends in the Catch and the method returns False.
            Dim dtSelected As DataTable = New PortalUserBLL().GetSavedPackages(Mhcode).Select("[PK_CODE]='" & Replace(pkcode, "'", "''") & "'").CopyToDataTable()
            If Not IsNothing(dtSelected) Then
                If dtSelected.Rows.Count() > 0 Then
                    strHTML = "<table style='width:100%' cellpadding='2' cellspacing='2'>"
                    strHTML = strHTML & "<tr bgcolor='#CCC'>"
                    strHTML = strHTML & "<td><b>Sl#</b></td>"
                    strHTML = strHTML & "<td><b>Package Name</b></td>"
                    strHTML = strHTML & "<td><b>Amount</b></td>"

                    strHTML = strHTML & "</tr>"

                    strHTML = strHTML & "<tr bgcolor='#F7F7F7'>"

                    strHTML = strHTML & "<td>" & "1." & "</td>"
                    ' Only the first matching package is listed, always numbered "1.".
                    strHTML = strHTML & "<td>" & StrConv(dtSelected.Rows(0).Item("PPC_PACKAGEPORTALNAME"), VbStrConv.ProperCase) & "</td>"
                    ' The amount is written as stored, between the "Rs. " prefix and "/-". An
                    ' amount of 1500 gives "Rs. 1500/- ".
                    strHTML = strHTML & "<td>" & "Rs. " & dtSelected.Rows(0).Item("PKN_AMOUNT") & "/- </td>"

                    strHTML = strHTML & "</tr>"

                    strHTML = strHTML & "</table>"
                End If
            End If

            strBody = strBody.Replace("[packagename]", strHTML)
            ' The package details column is inserted as is, so any HTML it contains is kept in the
            ' mail body.
            strBody = strBody.Replace("[packagedetails]", dtSelected.Rows(0).Item("PPC_PACKAGEPORTALDETAILS"))

            ' Only an img tag written exactly like this is removed. Any other spelling of the logo
            ' tag stays in the mail.
            strBody = strBody.Replace("<img alt='Hosptial Logo' class='style2' src='../img/HospitalLogo.png' />", "")

            If objGen.SendMail(EmailId, "Package Booking Confirmation", strBody.ToString.Trim, "", "") = True Then
                SendPackageConfirmationAsMail = True
            Else
                SendPackageConfirmationAsMail = False
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            SendPackageConfirmationAsMail = False
        End Try

    End Function

    ''' <summary>
    ''' Returns a patient's immunization schedule after the authorisation check. Session is not
    ''' enabled here. Any failure, including an empty schedule, comes back as Success = False with
    ''' the exception text.
    ''' </summary>
    <WebMethod()> _
    Public Function GetImmunizationSchedule(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, PatientId As String, Category As String, OptionalVaccine As Boolean) As ImmunizationInfo
        Dim objGen As New GenFunction
        Dim objImmunizationInfo As ImmunizationInfo

        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            ' A trimmed ID that is neither empty nor exactly 10 characters long is passed through
            ' PatientNumberConvert. For example, a 5-character ID is converted, while a
            ' 10-character or blank ID is used unchanged.
            If CBool(PatientId.Trim.Length = 10) = False And CBool(PatientId.Trim.Length > 0) = True Then
                PatientId = New PatientBLL().PatientNumberConvert(PatientId)
            End If

            Return ImmunizationList(PatientId, Category, OptionalVaccine)

        Catch ex As Exception
            objGen.AddToLogFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objImmunizationInfo = New ImmunizationInfo
            objImmunizationInfo.Success = False
            objImmunizationInfo.ReturnMessage = ex.Message
            Return objImmunizationInfo
        End Try
    End Function
    ''' <summary>
    ''' Maps each schedule row into one list entry and wraps the list in an ImmunizationInfo. Errors
    ''' are logged and returned as Success = False with the exception text rather than thrown.
    ''' </summary>
    Private Shared Function ImmunizationList(ByVal PatientId As String, ByVal Type As String, ByVal optVacccine As Boolean) As ImmunizationInfo
        Dim objGen As New GenFunction
        Dim success As Boolean
        Dim objEachImmunList As ImmunizationList
        Dim objImmunInfoList As New ImmunizationInfo
        Dim returnMesg As String = ""
        success = False
        Dim lstImmun As New List(Of ImmunizationList)
        Try
            Dim dta As New DataTable
            dta = New ImmunizationBLL().LoadImmunization(PatientId, Type, optVacccine, False, "", "")
            If Not IsNothing(dta) Then
                If (dta.Rows.Count > 0) Then

                    For Each dr As DataRow In dta.Rows
                        objEachImmunList = New ImmunizationList
                        With objEachImmunList
                            ' Every field is returned as a string, dates and numbers included. A
                            ' DBNull column becomes "".
                            .Age = If(Not IsDBNull(dr.Item("AGE")), dr.Item("AGE").ToString(), "")
                            .Vaccination = If(Not IsDBNull(dr.Item("VACCINATION")), dr.Item("VACCINATION").ToString(), "")
                            .DaysNo = If(Not IsDBNull(dr.Item("NO_DAYS")), dr.Item("NO_DAYS").ToString(), "")
                            .ImmSlno = If(Not IsDBNull(dr.Item("IMM_SLNO")), dr.Item("IMM_SLNO").ToString(), "")
                            .Group = If(Not IsDBNull(dr.Item("ImmGroup")), dr.Item("ImmGroup").ToString(), "")
                            .VaccType = If(Not IsDBNull(dr.Item("VACC_TYPE")), dr.Item("VACC_TYPE").ToString(), "")
                            .SortOrder = If(Not IsDBNull(dr.Item("SORTORDER")), dr.Item("SORTORDER").ToString(), "")
                            .Enddays = If(Not IsDBNull(dr.Item("END_NODAYS")), dr.Item("END_NODAYS").ToString(), "")
                            .GivenDate = If(Not IsDBNull(dr.Item("given_date")), dr.Item("given_date").ToString(), "")
                            .GivenRemarks = If(Not IsDBNull(dr.Item("given_remarks")), dr.Item("given_remarks").ToString(), "")
                            .NurseRemarks = If(Not IsDBNull(dr.Item("NURSE_REMARKS")), dr.Item("NURSE_REMARKS").ToString(), "")
                            .DueDate = If(Not IsDBNull(dr.Item("Due_DATE")), dr.Item("Due_DATE").ToString(), "")
                            .EndDueDate = If(Not IsDBNull(dr.Item("END_DueDATE")), dr.Item("END_DueDATE").ToString(), "")
                        End With
                        lstImmun.Add(objEachImmunList)
                    Next

                    If (lstImmun.Count > 0) Then
                        success = True
                        returnMesg = "Success"
                    Else
                        success = False
                        returnMesg = "Failure"
                    End If

                    objImmunInfoList.Success = success
                    objImmunInfoList.ReturnMessage = returnMesg
                    objImmunInfoList.ImmunizationList = lstImmun

                    Return objImmunInfoList

                Else
                    ' Both an empty table and a Nothing table are thrown here, then caught below,
                    ' so their messages reach the caller through the Catch.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Immunization Schedule")
            End If

        Catch ex As Exception
            objGen.AddToLogFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objImmunInfoList.Success = False
            objImmunInfoList.ReturnMessage = ex.Message

            Return objImmunInfoList
        End Try
    End Function

#Region "Post request"

    ''' <summary>
    ''' Changes a portal user's password. The user is found by email, and the old password must
    ''' match the decrypted stored password before the new one is saved. An unknown email and a
    ''' wrong old password give the same message, "Invalid Email ID or old password.".
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function ChangePassword(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal Email As String, oldpassword As String, NewPassword As String, confirmpassword As String) As PortalUserInfo
        Dim objGen As New GenFunction
        Dim objPatient As PortalNewPatientDTO
        Dim objPortalBLL As PortalUserBLL
        Dim objportaluser As PortalUserDto
        Dim dtUserinfo As DataTable
        Dim objPortalUserInfo As New PortalUserInfo
        objportaluser = New PortalUserDto
        objPatient = New PortalNewPatientDTO
        objPortalBLL = New PortalUserBLL
        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            ' The limit applies after trimming: 15 characters are allowed, 16 are rejected.
            If (NewPassword.Trim.Length > 15) Then
                Throw New Exception("User Password characters not exceed to 15 characters.")
            End If

            ' Both values are trimmed before the comparison, so only leading and trailing spaces
            ' may differ.
            If NewPassword.Trim().Equals(confirmpassword.Trim()) = False Then
                Throw New Exception("Passwords are not Matching")
            End If

            Dim dr As DataRow()
            Dim objNewPasswordDto As New PortalUserDto
            Dim oldPasswordMatched As Boolean = False

            dtUserinfo = New PortalUserBLL().GetAllPortalUsers()
            If Not IsNothing(dtUserinfo) Then
                If (dtUserinfo.Rows.Count > 0) Then
                    ' All portal users are loaded and then filtered in memory by the trimmed
                    ' email. Single quotes are doubled so they stay inside the filter literal.
                    ' DataTable.Select compares strings using the table's CaseSensitive setting.
                    dr = dtUserinfo.Select("[PUC_EMAIL]='" & Replace(Email.Trim, "'", "''") & "'")
                    If Not IsNothing(dr) Then
                        If dr.Count > 0 Then
                            ' When several rows share the email, only the first row is checked.
                            Dim storedPassword As String = dr(0).Item("PUC_PASSWORD").ToString
                            ' The stored value is upper-cased before decryption. The comparison is
                            ' ordinal, so the old password must match exactly, including letter
                            ' case, after trimming.
                            If storedPassword.Length > 0 AndAlso oldpassword IsNot Nothing AndAlso _
                                String.Equals(objGen.GetDecriptData(storedPassword.ToUpper, "YOUR_DECRYPTION_KEY"), oldpassword.Trim, StringComparison.Ordinal) Then
                                oldPasswordMatched = True
                            End If
                            objNewPasswordDto.PunCode = dr(0).Item("PUN_SLNO")
                            ' A DBNull patient number is sent to UpdatePassword as "".
                            objNewPasswordDto.PatientNo = If(IsDBNull(dr(0).Item("PUC_PTNO")), "", dr(0).Item("PUC_PTNO"))
                        End If
                    End If

                End If
            End If
            If oldPasswordMatched = False Then
                Throw New Exception("Invalid Email ID or old password.")
            End If
            ' The new password is stored trimmed, matching the trimmed comparison used for the old
            ' password.
            objNewPasswordDto.Password = NewPassword.Trim
            Dim updatebkgid As Object = New PortalUserBLL().UpdatePassword(objNewPasswordDto)
            ' When UpdatePassword returns something other than a Boolean, neither branch runs and
            ' the reply keeps its default Success and ReturnMessage values.
            If TypeOf updatebkgid Is Boolean Then
                If CBool(updatebkgid) = True Then
                    objPortalUserInfo.Success = True
                    objPortalUserInfo.ReturnMessage = "Password Updated Successfully"
                Else
                    objPortalUserInfo.Success = False
                    objPortalUserInfo.ReturnMessage = "Error occurs while changing password. "
                End If
            End If
            Return objPortalUserInfo

        Catch ex As Exception

            objGen.AddToLogFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objPortalUserInfo.Success = False
            objPortalUserInfo.ReturnMessage = ex.Message

            Return objPortalUserInfo

        End Try

    End Function
    ''' <summary>
    ''' Emails a portal user their stored password after decrypting it. The user is found by email
    ''' among all portal users, and the message is built from html\PasswordDetails.html using the
    ''' first hospital record's name. Failures come back as Success = False with a message and are
    ''' never thrown to the caller.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Function ForgotPassword(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal Email As String) As PortalUserInfo
        Dim objGen As New GenFunction
        Dim objPatient As PortalNewPatientDTO
        Dim objPortalBLL As PortalUserBLL
        Dim objportaluser As PortalUserDto
        Dim dtUserinfo As DataTable
        Dim objPortalUserInfo As New PortalUserInfo
        Dim strMail As String
        Dim PatientName As String
        Dim password As String
        objportaluser = New PortalUserDto
        objPatient = New PortalNewPatientDTO
        objPortalBLL = New PortalUserBLL
        strMail = ""
        PatientName = ""
        password = ""
        Try

            If CheckAuthorizationID(AuthorizationID, UserName) = False Then
                Throw New Exception("Invalid Authorisation ID.")
            End If

            ' A Nothing, empty or whitespace-only email is rejected before any lookup.
            If String.IsNullOrWhiteSpace(Email) Then
                Throw New Exception("Please Enter Your Email ID.")
            End If

            Dim dr As DataRow()
            Dim newpassword As New PortalUserDto

            dtUserinfo = New PortalUserBLL().GetAllPortalUsers()
            If Not IsNothing(dtUserinfo) Then
                If (dtUserinfo.Rows.Count > 0) Then
                    dr = dtUserinfo.Select("[PUC_EMAIL]='" & Replace(Email.Trim, "'", "''") & "'")
                    ' An unknown email throws here. When the user table is Nothing or empty, this
                    ' check is skipped, PatientName stays "", and the call ends in the "Unable to
                    ' find user details" reply further down.
                    If dr.Count <= 0 Then
                        Throw New Exception("There is no user in this Email ID")
                    Else
                        PatientName = dr(0).Item("PUC_DISPLAYNAME").ToString
                        password = dr(0).Item("PUC_PASSWORD").ToString
                    End If

                End If
            End If
            ' A matching user whose display name is blank also ends in the "Unable to find" reply.
            If PatientName <> "" Then

                Dim hospitalobj As New HospitalDto
                Dim hospitalbll As New HospitalBLL
                Dim crite As New Criteria
                Dim hospitalnam As String = ""
                ' The hospital name comes from the first record returned for empty criteria. The
                ' HospitalCode parameter plays no part in choosing it.
                hospitalobj = hospitalbll.Retrieve(crite)(0)

                Dim strpath As String
                ' "~" maps to the application root, so this template is found at the same place
                ' whatever the request path.
                strpath = HttpContext.Current.Server.MapPath("~") & "\html\"
                Dim file As New System.IO.FileInfo(strpath & "PasswordDetails.html")
                Dim tr As StreamReader = file.OpenText()
                strMail = HttpContext.Current.Server.HtmlDecode(tr.ReadToEnd)
                tr.Close()
                ' Decrypts the password the same way ChangePassword does: the stored value is
                ' upper-cased and the same key is used.
                strMail = strMail.Replace("[password]", objGen.GetDecriptData(password.ToUpper, "YOUR_DECRYPTION_KEY"))
                strMail = strMail.Replace("[PatientName]", PatientName)
                strMail = strMail.Replace("[Hospital]", hospitalobj.HospitalName)

                If objGen.SendMail(Email, "Your Password is ", strMail.ToString.Trim, "", "") Then
                    objPortalUserInfo.Success = True
                    objPortalUserInfo.ReturnMessage = "Password send to your given email."
                    Return objPortalUserInfo
                Else
                    objPortalUserInfo.Success = False
                    objPortalUserInfo.ReturnMessage = "Error in sending password."
                    Return objPortalUserInfo
                End If
            Else
                objPortalUserInfo.Success = False
                objPortalUserInfo.ReturnMessage = "Unable to find user details for this Email ID."
                Return objPortalUserInfo
            End If

        Catch ex As Exception
            objGen.AddToLogFile("Method : " & (System.Reflection.MethodBase.GetCurrentMethod().Name) & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            objPortalUserInfo.Success = False
            objPortalUserInfo.ReturnMessage = ex.Message
            Return objPortalUserInfo
        End Try

    End Function
#End Region

End Class

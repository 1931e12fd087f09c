Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Services
Imports System.Data
Imports System.ServiceModel
Imports System.Collections.Generic
Imports System.IO
Imports Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Exposes web methods for adding a member to a portal account, reading a doctor's last
    ''' consulted token, listing cancelled appointments and visits over a date range, and cancelling
    ''' a booking. Each public method first calls CheckAuthorizationID with the authorization ID and
    ''' user name, then delegates to a private helper or a BLL call. Exceptions raised along the way
    ''' are caught, logged through GenFunction.AddToLogFile with the method name and request URL,
    ''' and returned to the caller as a result object with Success = False and the exception text as
    ''' ReturnMessage. Dates travel in both directions as dd/MM/yyyy strings. Both list methods
    ''' narrow their data by the first two characters of the user name.
    ''' </summary>
    <WebMethod(True)>
    Function AddMemberWithoutMRDToAccount(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String, ByVal Email As String, ByVal Mobile As String, ByVal Name As String, ByVal Gender As String, ByVal Dob As String, _
                                          ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Address4 As String, ByVal Pincode As String, ByVal PortalUserSerialNo As String, ByVal SalutationCode As String) As PortalUserInfo

        Dim GenFn As New GenFunction
        Try
            ' A failed check throws here, so the Catch below turns it into a Success = False
            ' result instead of running any further code.
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then Throw New Exception("Invalid Authorisation ID.")

            Dim abk As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL
            Dim hs As New HospitalSettingsDto
            Dim hsbk As New SettingsBLL

            ' GetHospitalSettings takes no hospital argument, so the code is stored in session
            ' first. This needs WebMethod(True): without session state,
            ' HttpContext.Current.Session is Nothing and this line would throw.
            HttpContext.Current.Session("HoCode") = HospitalCode
            hs = hsbk.GetHospitalSettings()

            Return AddMemberWithoutMRD(HospitalCode, UserName, Email, Mobile, Name, Gender, Dob, Address1, Address2, Address3, Address4, Pincode, PortalUserSerialNo, SalutationCode)

        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return New PortalUserInfo With {.Success = False, .ReturnMessage = ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' Builds a PortalNewPatientDTO from the trimmed inputs and hands it to AddNewPatientToAccount.
    ''' A non-Boolean, non-empty result is taken as the new member's serial number. A Boolean or
    ''' empty result yields "Unable To Add Member.". A Nothing argument makes the matching .Trim
    ''' throw, which lands in the Catch.
    ''' </summary>
    Private Function AddMemberWithoutMRD(ByVal HospitalCode As String, ByVal UserName As String, ByVal Email As String, ByVal Mobile As String, ByVal Name As String, ByVal Gender As String, ByVal Dob As String, ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal Address4 As String, ByVal Pincode As String, ByVal PortalUserSerialNo As String,
                                          ByVal SalutationCode As String) As PortalUserInfo

        Dim GenFn As New GenFunction

        Dim puBL As New PortalUserBLL
        Dim dt As New DataTable
        Dim DOB_Date As New DataTable
        Dim obj As New PortalNewPatientDTO
        Dim nPUinfo As New PortalUserInfo

        Try
            With obj
                ' A False result from ConvertToDate stops the method here with "Invalid Date of
                ' Birth.", before any other DTO field is set.
                If Not GenFn.ConvertToDate(Dob, obj.Dob, "dd/MM/yyyy") Then Throw New Exception("Invalid Date of Birth.")
                .PtName = Name.Trim
                .Gender = Gender.Trim
                .Salutation = SalutationCode.Trim
                .Mobile = Mobile.Trim
                .Email = Email.Trim
                ' No separate phone parameter exists, so the mobile number fills Phone as well.
                .Phone = Mobile.Trim
                .Loadd1 = Address1.Trim
                .Loadd2 = Address2.Trim
                .Loadd3 = Address3.Trim
                .Loadd4 = Address4.Trim
                .LoPin = Pincode.Trim
                ' City and Nationality are not accepted by the web method and are always sent
                ' blank.
                .City = ""
                .Nationality = ""
                ' CInt throws InvalidCastException on non-numeric text such as "abc", which is
                ' returned as the message. Decimal text is rounded to even: "12.6" gives 13 and
                ' "12.5" gives 12.
                .PunSlno = CInt(PortalUserSerialNo.Trim)
            End With

            ' The result is typed Object because the BLL may return either a Boolean or a value
            ' whose text is the member serial.
            Dim res As Object = (New PortalUserBLL).AddNewPatientToAccount(obj)


            ' If res is Nothing, TypeOf is False and res.ToString throws NullReferenceException,
            ' so that case ends in the Catch rather than the Else branches.
            If Not TypeOf (res) Is Boolean Then

                If res.ToString.Length > 0 Then
                    With nPUinfo
                        ' For example, a result of " 42" is stored as "42".
                        .PortalUserMemberSlNo = res.ToString.Trim
                        ' The caller's serial string is echoed back trimmed, not the CInt value,
                        ' so "007" stays "007".
                        .PortalUserSerialNo = PortalUserSerialNo.Trim
                        .Success = True
                        .ReturnMessage = "Member Added Successfully."
                    End With
                Else
                    With nPUinfo
                        .Success = False
                        .ReturnMessage = "Unable To Add Member."
                    End With
                End If
            Else
                With nPUinfo
                    .Success = False
                    .ReturnMessage = "Unable To Add Member."
                End With
            End If

            Return nPUinfo

        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            With nPUinfo
                .Success = False
                .ReturnMessage = ex.Message
            End With
            Return nPUinfo
        End Try
    End Function
    ''' <summary>
    ''' Returns the last consulted token for a doctor and session. Authorization is checked before
    ''' the blank-field checks, so an empty UserName reaches CheckAuthorizationID first.
    ''' </summary>
    <WebMethod(True)>
    Function LastConsultedToken(ByVal AuthorizationID As String, ByVal UserName As String, ByVal Doctor As String, ByVal Session As String, ByVal HospitalCode As String) As CurrentTokenInfo
        Dim GenFn As New GenFunction
        Dim newinfo As New CurrentTokenInfo

        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then Throw New Exception("Invalid Authorization ID.")

            If UserName.Trim.Length = 0 Then Throw New Exception("Invalid User Name.")
            If Doctor.Trim.Length = 0 Then Throw New Exception("Invalid Doctor.")
            ' A Nothing Doctor or Session throws NullReferenceException on .Trim, which is caught
            ' and returned like the explicit validation failures.
            If Session.Trim.Length = 0 Then Throw New Exception("Invalid Session.")

            ' HospitalCode is passed through without a blank check. Whatever the BLL returns is
            ' copied into Lasttoken unchanged.
            Dim token = (New Cylaza.Sysatro.CAS.Domain.PortalUserBLL).GetLastConsultedToken(Doctor, Session, HospitalCode)

            newinfo.ReturnMessage = "Last consulted token no generated"
            newinfo.Success = True
            newinfo.Lasttoken = token

            Return newinfo

        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            newinfo.Success = False
            newinfo.ReturnMessage = ex.Message
            Return newinfo
        End Try

    End Function
    ''' <summary>
    ''' Session state is not enabled here, unlike the member and token methods.
    ''' </summary>
    <WebMethod()>
    Function GetCancelledAppointments(ByVal AuthorizationID As String, ByVal DoctorID As String, ByVal FromDate As String, ByVal Todate As String, ByVal HospitalCode As String, ByVal UserName As String) As CancelAppInfo
        Dim GenFn As New GenFunction
        Dim newinfo As New CancelAppInfo
        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then Throw New Exception("Invalid Authorisation ID.")

            ' The full user name is passed in. The helper takes its two-character prefix itself.
            newinfo = CancelledAppList(AuthorizationID, DoctorID, FromDate, Todate, HospitalCode, UserName)
            Return newinfo

        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return New CancelAppInfo With {.Success = False, .ReturnMessage = ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' Parses both dates, fetches cancelled bookings from AppointmentBLL, and keeps only rows whose
    ''' ApBk_AppFromModule equals the first two characters of UserName and whose ApBk_AppCancel is
    ''' 'Y'. Each kept row is mapped to a CancellDetls. AuthorizationID is accepted but not read
    ''' here.
    ''' </summary>
    Private Shared Function CancelledAppList(ByVal AuthorizationID As String, ByVal sDoctors As String, ByVal sFromDate As String, ByVal sTodate As String, ByVal HoCode As String, ByVal UserName As String) As CancelAppInfo
        Dim GenFn As New GenFunction
        Dim FromDate As Date
        Dim Todate As Date

        Dim success As Boolean
        Dim newinfolist As New CancelAppInfo
        Dim retmsg As String = ""
        success = False
        Dim cancelappDetails As New List(Of CancellDetls)
        Dim cancelappDetls As CancellDetls
        Try
            Dim dtcanceled As New DataTable
            If Not GenFn.ConvertToDate(sFromDate, FromDate, "dd/MM/yyyy") Then Throw New Exception("Invalid From Date.")
            If Not GenFn.ConvertToDate(sTodate, Todate, "dd/MM/yyyy") Then Throw New Exception("Invalid To Date.")

            ' Equal dates pass, so a single-day range such as 01/02/2024 to 01/02/2024 is allowed.
            If FromDate > Todate Then Throw New Exception("To date must be greater than From date.")
            Dim fromapp As String = ""
            ' Runs after date validation, so bad dates are reported first. A user name shorter
            ' than two characters throws ArgumentOutOfRangeException here, and Nothing throws
            ' NullReferenceException.
            fromapp = UserName.Substring(0, 2)

            dtcanceled = (New AppointmentBLL).GetCancelledAppointments(HoCode, sDoctors, FromDate, Todate)
            If Not IsNothing(dtcanceled) Then
                If dtcanceled.Rows.Count > 0 Then

                    ' Single quotes are doubled so the prefix stays a valid DataTable.Select
                    ' string literal. For example, the prefix O' becomes 'O'''.
                    Dim filtrows() As DataRow = dtcanceled.Select("[ApBk_AppFromModule] = '" & fromapp.Replace("'", "''") & "' and [ApBk_AppCancel]='Y' ")
                    ' CopyToDataTable throws on an empty row array, so Clone supplies an empty
                    ' table with the same columns. The loop then adds nothing and the result
                    ' reports "No Data found" without logging an exception.
                    Dim newDt As DataTable = If(filtrows.Length > 0, filtrows.CopyToDataTable, dtcanceled.Clone)
                    For Each itm As DataRow In newDt.Rows

                        ' IIf evaluates both branches, which is harmless for plain column reads.
                        ' The date fields use the short-circuit If because CDate(DBNull) would
                        ' throw. BookingSlno has no DBNull guard, so a null serial fails the whole
                        ' call.
                        cancelappDetls = New CancellDetls With {
                    .BookingSlno = itm("ApBk_SLNO"),
                    .Ptno = IIf(Not IsDBNull(itm("ApBk_PtNo")), itm("ApBk_PtNo"), ""),
                    .Ptname = IIf(Not IsDBNull(itm("ApBk_PtName")), itm("ApBk_PtName"), ""),
                    .Appdate = If(Not IsDBNull(itm("ApBk_AppDate")), GenFn.GetDateString(CDate(itm("ApBk_AppDate")), "dd/MM/yyyy"), ""),
                    .TokenNo = IIf(Not IsDBNull(itm("ApBk_AppToken")), itm("ApBk_AppToken"), ""),
                    .Session = IIf(Not IsDBNull(itm("Session")), itm("Session"), ""),
                    .SessionCode = IIf(Not IsDBNull(itm("ApBk_SessionCode")), itm("ApBk_SessionCode"), ""),
                    .Docname = IIf(Not IsDBNull(itm("DOC_NAME")), itm("DOC_NAME"), ""),
                    .DocCode = IIf(Not IsDBNull(itm("ApBk_DoctorCode")), itm("ApBk_DoctorCode"), ""),
                    .MobNo = IIf(Not IsDBNull(itm("ApBk_PtMobile")), itm("ApBk_PtMobile"), ""),
                    .PHNo = IIf(Not IsDBNull(itm("ptc_lophone")), itm("ptc_lophone"), ""),
                    .Remarks = IIf(Not IsDBNull(itm("ApBk_AppRemarks")), itm("ApBk_AppRemarks"), ""),
                    .CreateOn = If(Not IsDBNull(itm("ApBk_AppCreatedOn")), GenFn.GetDateString(CDate(itm("ApBk_AppCreatedOn")), "dd/MM/yyyy"), ""),
                    .CreatedBy = IIf(Not IsDBNull(itm("EditedBy")), itm("EditedBy"), ""),
                    .ChangedOn = If(Not IsDBNull(itm("EditDate")), GenFn.GetDateString(CDate(itm("EditDate")), "dd/MM/yyyy"), ""),
                    .CancelRemarks = IIf(Not IsDBNull(itm("ApBk_AppCancelRemark")), itm("ApBk_AppCancelRemark"), "")
                }
                        cancelappDetails.Add(cancelappDetls)
                    Next
                    ' Reaching here with an empty list only happens when every row was filtered
                    ' out. An empty table from the BLL instead throws below and is logged.
                    If cancelappDetails.Count > 0 Then
                        success = True
                        retmsg = "Success"
                    Else
                        success = False
                        retmsg = "No Data found"
                    End If
                    newinfolist.Success = success
                    newinfolist.ReturnMessage = retmsg
                    newinfolist.CancelAppInfoList = cancelappDetails

                    Return newinfolist
                Else
                    Throw New Exception("No Data found")
                End If

            Else
                ' A Nothing table from the BLL is treated as a fetch failure and is returned with
                ' this message.
                Throw New Exception("Error in Fetching Cancelled Appointment List")
            End If
        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            newinfolist.Success = False
            newinfolist.ReturnMessage = ex.Message
            Return newinfolist

        End Try

    End Function
    ''' <summary>
    ''' Left returns the whole string when it is shorter than two characters. For example, "A" is
    ''' passed as "A", and VisitList's Substring(0, 2) then throws and returns a failure.
    ''' </summary>
    <WebMethod()>
    Function GetVisitDetails(ByVal AuthorizationID As String, ByVal FromDate As String, ByVal Todate As String, ByVal HospitalCode As String, ByVal UserName As String) As CancelAppInfo
        Dim GenFn As New GenFunction
        Dim newinfo As New CancelAppInfo
        Try
            If CheckAuthorizationID(AuthorizationID, UserName) = False Then Throw New Exception("Invalid Authorisation ID.")


            ' The two-character prefix, not the full user name, becomes VisitList's UserName and
            ' is forwarded to the BLL query.
            newinfo = VisitList(AuthorizationID, FromDate, Todate, HospitalCode, Left(UserName.Trim(), 2))
            Return newinfo

        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return New CancelAppInfo With {.Success = False, .ReturnMessage = ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' Follows the same shape as CancelledAppList but filters on the BLL side by the prefix passed
    ''' as UserName, with no DataTable.Select step. Rows are mapped to CancellDetls with visit
    ''' fields, and the same Success and message rules apply.
    ''' </summary>
    Private Shared Function VisitList(ByVal AuthorizationID As String, ByVal sFromDate As String, ByVal sTodate As String, ByVal HoCode As String, ByVal UserName As String) As CancelAppInfo
        Dim GenFn As New GenFunction
        Dim FromDate As Date
        Dim Todate As Date

        Dim success As Boolean
        Dim newinfolist As New CancelAppInfo
        Dim retmsg As String = ""
        success = False
        Dim cancelappDetails As New List(Of CancellDetls)
        Dim cancelappDetls As CancellDetls
        Try
            Dim dtcanceled As New DataTable
            If Not GenFn.ConvertToDate(sFromDate, FromDate, "dd/MM/yyyy") Then Throw New Exception("Invalid From Date.")
            If Not GenFn.ConvertToDate(sTodate, Todate, "dd/MM/yyyy") Then Throw New Exception("Invalid To Date.")

            If FromDate > Todate Then Throw New Exception("To date must be greater than From date.")
            Dim fromapp As String = ""
            ' Here UserName is already at most two characters long, so this checks that it has
            ' exactly two. The value is not used further.
            fromapp = UserName.Substring(0, 2)

            Dim Fdate As Date
            Dim Tdate As Date
            ' The strings were already validated above. They are parsed again into Fdate and
            ' Tdate, and those are what the query receives.
            GenFn.ConvertToDate(sFromDate, Fdate, "dd/MM/yyyy")
            GenFn.ConvertToDate(sTodate, Tdate, "dd/MM/yyyy")
            dtcanceled = (New AppointmentBLL).GetVisitDetails(HoCode, Fdate, Tdate, UserName)
            If Not IsNothing(dtcanceled) Then
                If dtcanceled.Rows.Count > 0 Then

                    For Each itm As DataRow In dtcanceled.Rows

                        cancelappDetls = New CancellDetls With {
                            .Ptno = IIf(Not IsDBNull(itm("ApBk_PtNo")), itm("ApBk_PtNo"), ""),
                            .Ptname = IIf(Not IsDBNull(itm("ApBk_PtName")), itm("ApBk_PtName"), ""),
                            .Visitdate = If(Not IsDBNull(itm("VSD_DATE")), itm("VSD_DATE"), ""),
                            .TokenNo = IIf(Not IsDBNull(itm("ApBk_AppToken")), itm("ApBk_AppToken"), ""),
                            .Session = IIf(Not IsDBNull(itm("CSC_ALIAS")), itm("CSC_ALIAS"), ""),
                            .Docname = IIf(Not IsDBNull(itm("DOC_NAME")), itm("DOC_NAME"), ""),
                            .MobNo = IIf(Not IsDBNull(itm("ApBk_PtMobile")), itm("ApBk_PtMobile"), ""),
                            .PHNo = IIf(Not IsDBNull(itm("ptc_lophone")), itm("ptc_lophone"), ""),
                            .Remarks = IIf(Not IsDBNull(itm("ApBk_AppRemarks")), itm("ApBk_AppRemarks"), "")
                        }
                        cancelappDetails.Add(cancelappDetls)
                    Next
                    If cancelappDetails.Count > 0 Then
                        success = True
                        retmsg = "Success"
                    Else
                        success = False
                        retmsg = "No Data found"
                    End If
                    newinfolist.Success = success
                    newinfolist.ReturnMessage = retmsg
                    newinfolist.CancelAppInfoList = cancelappDetails

                    Return newinfolist
                Else
                    Throw New Exception("No Data found")
                End If

            Else
                Throw New Exception("Error in Fetching Cancelled Appointment List")
            End If
        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            newinfolist.Success = False
            newinfolist.ReturnMessage = ex.Message
            Return newinfolist

        End Try

    End Function
    ''' <summary>
    ''' Rejects a blank user name before the authorization check, so a Nothing UserName throws on
    ''' .Trim and is returned as a failure.
    ''' </summary>
    <WebMethod(True)>
    Function CancelAppointment(ByVal AuthorisationID As String, ByVal BookingSlno As String, ByVal HospitalCode As String, ByVal UserName As String) As CancelAppointmntInfo
        Dim GenFn As New GenFunction
        Try
            If UserName.Trim.Length = 0 Then Throw New Exception("Invalid User Name.")
            If CheckAuthorizationID(AuthorisationID, UserName) = False Then Throw New Exception("Invalid Authorisation ID.")

            Dim cancelbk As New Cylaza.Sysatro.CAS.Domain.AppointmentBLL

            ' BookingSlno is forwarded as a string without a format check, together with a fixed
            ' "Y" final argument. The helper's result is returned directly.
            Return CancelAppointment_slno(BookingSlno, HospitalCode, UserName, "Y")

        Catch ex As Exception
            GenFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            Return New CancelAppointmntInfo With {.Success = False, .ReturnMessage = ex.Message}
        End Try
    End Function
End Class

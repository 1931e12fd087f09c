' Books a health package for a portal user through a WCF endpoint and emails a confirmation.
' SavePackage checks three request headers in order: the app token, then the user token, then that
' the userId matches the user token. It then resolves the member's patient number, validates the
' hospital, package and booking date, and fills a PackageBookingDTO from the request and the
' hospital's portal defaults. It saves the booking, sends the mail through
' SendPackageConfirmationAsMail and logs the call with masked tokens. The mail builder loads an
' HTML template, and HospitalInformationIncReport fills its hospital name and address placeholders
' in place before the package and user fields are substituted.
Imports System.ServiceModel
Imports Newtonsoft.Json
Imports System.Linq
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web.UI
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.ServiceModel.Web
Imports DotNetIntegrationKit

Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

#Region "SavePackage"
    ''' <summary>
    ''' Every outcome is returned in the response rather than thrown: code 101 for authentication,
    ''' 102 for validation or save failures, 500 for any exception. Validation and save failures set
    ''' errorinfo fields directly, so this relies on a new SavePackageResponse already carrying an
    ''' errorinfo object.
    ''' </summary>
    Public Function SavePackage(savePackagerequest As SavePackageRequest) As SavePackageResponse Implements IPatientAPI.SavePackage
        Dim savePackageData As New SavePackageResponse
        Dim objgen As New GenFunction
        Dim bkddate As New Date
        Dim objPortalUserBLL As New PortalUserBLL
        ' Initialised as False and later overwritten by the app-token check.
        Dim IsAuthenticPunslno As New Boolean
        Dim objhmdto As New PackageBookingDTO
        Dim doctor As String = ""
        Dim outlet As String = ""
        ' Has no initialiser, so it stays Nothing when the hospital has no portal settings row;
        ' that Nothing is passed to the DTO and to the mail method.
        Dim UserCode As String
        Dim patientTable As DataTable
        Dim Ptname_in As String = ""
        Try
            Dim confirmMsgStatus As Boolean = False
            ' The raw HTTP request is kept so that all its headers can be logged after a
            ' successful save.
            Dim _Request As System.ServiceModel.Channels.HttpRequestMessageProperty = DirectCast(System.ServiceModel.OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)
            ' Headers are read by exact name; a header that is absent gives Nothing.
            Dim App_Token As String = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers.Item("app-token")
            Dim userId As String = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers.Item("userId")
            Dim User_Token As String = DirectCast(OperationContext.Current.IncomingMessageProperties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers.Item("userToken")
            ' A missing app-token header is turned into an empty string so the Trim calls below do
            ' not throw.
            If (IsNothing(App_Token)) Then
                App_Token = ""
            End If
            If (App_Token.Trim().Length <= 0) Then
                savePackageData.errorinfo.code = 101
                savePackageData.errorinfo.message = "authentication failed"
                savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                savePackageData.success = False
                savePackageData.data = Nothing
                Return savePackageData
            Else
                If (App_Token.Trim().Length > 0) Then
                    ' The three checks are nested, and each runs only when the previous one
                    ' passes. A failure at any step returns code 101 with the same "authentication
                    ' failed" message, so a caller cannot tell which check rejected it.
                    IsAuthenticPunslno = objPortalUserBLL.VerifyAppToken(App_Token, "AppToken")
                    If IsAuthenticPunslno = True Then
                        Dim IsAuthenticToken = objPortalUserBLL.VerifyAppToken(User_Token, "UserToken")
                        If IsAuthenticToken = True Then
                            ' The user id must match a record tied to the user token; an empty
                            ' result is treated as a failed login.
                            Dim punslnoRecord = objPortalUserBLL.VerifyUserId(userId, User_Token)
                            If punslnoRecord.Rows.Count > 0 Then

                                Dim IsNewPatient As String = "Y"
                                Dim PtNo As String = ""
                                ' The patient is looked up by portal user and member. A row with a
                                ' non-blank PT_NO marks an existing patient ("N"), and that
                                ' patient's name is used in the mail. Otherwise the booking goes
                                ' in as a new patient ("Y") with an empty patient number, and the
                                ' mail's member name stays empty.
                                Dim patientsearch = objPortalUserBLL.GetpatientID(userId, savePackagerequest.memberID)

                                If patientsearch.Rows.Count > 0 Then
                                    PtNo = patientsearch.Rows(0).Item("PT_NO").ToString.Trim
                                    If PtNo <> "" Then
                                        PtNo = PtNo
                                        IsNewPatient = "N"

                                        Ptname_in = objPortalUserBLL.GettPatientNameByRequest(PtNo).ToString
                                    Else
                                        PtNo = ""
                                        IsNewPatient = "Y"
                                    End If

                                End If
                                ' Visual Basic string equality treats Nothing as "", so a missing
                                ' HospitalCode is refused here too, not only an empty one.
                                If savePackagerequest.HospitalCode = "" Then
                                    savePackageData.errorinfo.code = 102
                                    savePackageData.errorinfo.message = "Invalid Hospital Code"
                                    savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                    savePackageData.success = False
                                    savePackageData.data = Nothing
                                    Return savePackageData
                                End If

                                ' The same Nothing-or-empty rule applies to the package code; both
                                ' checks share code 102 and differ only in the message.
                                If savePackagerequest.Pack_Code = "" Then
                                    savePackageData.errorinfo.code = 102
                                    savePackageData.errorinfo.message = "Invalid Package Code"
                                    savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                    savePackageData.success = False
                                    savePackageData.data = Nothing
                                    Return savePackageData
                                End If
                                ' BookingDate must be dd/MM/yyyy. When it is empty, bkddate keeps
                                ' its default Date value; one that does not convert is refused.
                                If Not String.IsNullOrEmpty(savePackagerequest.BookingDate) AndAlso Not objgen.ConvertToDate(savePackagerequest.BookingDate, bkddate, "dd/MM/yyyy") Then
                                    savePackageData.errorinfo.code = 102
                                    savePackageData.errorinfo.message = "Invalid Booking Date"
                                    savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                    savePackageData.success = False
                                    savePackageData.data = Nothing
                                    Return savePackageData
                                End If


                                ' The hospital's default portal doctor, outlet and user codes feed
                                ' the booking. When there is no settings table or no row, doctor
                                ' and outlet stay "" and UserCode stays Nothing. Only the first
                                ' row is read, and a DBNull column falls back to "".
                                Dim PortalSettings As DataTable = objPortalUserBLL.GetPortalSettings(savePackagerequest.HospitalCode)
                                If Not IsNothing(PortalSettings) Then
                                    If PortalSettings.Rows.Count > 0 Then
                                        doctor = If(Not IsDBNull(PortalSettings.Rows(0)("PSC_DEFPORTALDOCODE")), PortalSettings.Rows(0)("PSC_DEFPORTALDOCODE"), "")
                                        outlet = If(Not IsDBNull(PortalSettings.Rows(0)("PSC_DEFPORTALOUCODE")), PortalSettings.Rows(0)("PSC_DEFPORTALOUCODE"), "")
                                        UserCode = If(Not IsDBNull(PortalSettings.Rows(0)("PSC_DEFPORTALUSCODE")), PortalSettings.Rows(0)("PSC_DEFPORTALUSCODE"), "")
                                    End If
                                End If

                                With objhmdto
                                    .MultiHospitalCode = savePackagerequest.HospitalCode
                                    .Memberslno = savePackagerequest.memberID
                                    .PackageCode = savePackagerequest.Pack_Code
                                    ' When BookingDate was empty, the booking is saved with Date's
                                    ' default value, because bkddate was never converted.
                                    .BookDate = bkddate
                                    .Ptno = PtNo
                                    .Isnewpatient = IsNewPatient
                                    .PunSlno = userId
                                    .DefDoctor = doctor
                                    .DefOutlet = outlet
                                    .UserCode = UserCode

                                End With

                                Dim _Objrefguid As Object
                                _Objrefguid = New Object()

                                ' SavePackageBooking returns an Object. Boolean True means saved
                                ' and Boolean False a generic save error; any other value is used
                                ' as the error message. For example, a returned string "Slot full"
                                ' becomes errorinfo.message with code 102.
                                _Objrefguid = objPortalUserBLL.SavePackageBooking(objhmdto)
                                If (TypeOf _Objrefguid Is Boolean) Then
                                    If CBool(_Objrefguid) Then
                                        ' The booking is already saved at this point. Both
                                        ' branches below return the same success response, so a
                                        ' mail that fails to send does not change the reply to the
                                        ' caller.
                                        confirmMsgStatus = SendPackageConfirmationAsMail(objhmdto.PackageCode, objhmdto.MultiHospitalCode, Ptname_in.Trim, objhmdto.BookDate, userId, UserCode)
                                        If confirmMsgStatus = True Then
                                            savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                            savePackageData.success = True
                                            savePackageData.errorinfo = Nothing
                                            savePackageData.data.savePackage = "Package booked successfully"
                                        Else
                                            savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                            savePackageData.success = True
                                            savePackageData.errorinfo = Nothing
                                            savePackageData.data.savePackage = "Package booked successfully"
                                        End If
                                    Else
                                        savePackageData.errorinfo.code = 102
                                        savePackageData.errorinfo.message = "Error on Saving"
                                        savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                        savePackageData.success = False
                                        savePackageData.data = Nothing
                                        Return savePackageData
                                    End If
                                    ' The transaction log is written only after a save that
                                    ' returned True; every failure path returns before reaching
                                    ' it.
                                    Dim objMobapptransaction As New MobappTransactionLog
                                    objMobapptransaction.APINAME = "SavePackage"
                                    objMobapptransaction.PUNSLONO = userId
                                    objMobapptransaction.ptNo = PtNo
                                    objMobapptransaction.MH_CODE = savePackagerequest.HospitalCode
                                    objMobapptransaction.DESCRIPTION = "/v1/patient/savePackage"

                                    ' Every request header is written to the log, but the values
                                    ' of app-token and userToken (matched case-insensitively) are
                                    ' replaced with "***". The userId header is logged as sent.
                                    Dim headerData = _Request.Headers.AllKeys.ToDictionary(Function(key) key, Function(key) If(String.Equals(key, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(key, "userToken", StringComparison.OrdinalIgnoreCase), "***", _Request.Headers(key)))
                                    Dim jsonheaderData As String = JsonConvert.SerializeObject(headerData)
                                    objMobapptransaction.headerData = jsonheaderData
                                    MobileapptransactioLog(objMobapptransaction)
                                Else
                                    savePackageData.errorinfo.code = 102
                                    savePackageData.errorinfo.message = _Objrefguid
                                    savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                    savePackageData.success = False
                                    savePackageData.data = Nothing
                                    Return savePackageData
                                End If

                            Else
                                ' This branch has no Return of its own and falls through to the
                                ' shared Return below the auth block.
                                savePackageData.errorinfo.code = 101
                                savePackageData.errorinfo.message = "authentication failed"
                                savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                                savePackageData.success = False
                                savePackageData.data = Nothing
                            End If
                        Else
                            ' Unlike the sibling failure branches, this one leaves data unchanged
                            ' before returning.
                            savePackageData.errorinfo.code = 101
                            savePackageData.errorinfo.message = "authentication failed"
                            savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                            savePackageData.success = False
                            Return savePackageData
                        End If
                    Else
                        savePackageData.errorinfo.code = 101
                        savePackageData.errorinfo.message = "authentication failed"
                        savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                        savePackageData.success = False
                        savePackageData.data = Nothing
                    End If
                Else
                    savePackageData.success = True
                    savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
                    savePackageData.data = Nothing
                    savePackageData.errorinfo = Nothing
                End If
                Return savePackageData
            End If

        Catch ex As Exception
            ' The log entry records the method name, exception message, request URL and exception
            ' source. HttpContext.Current must be available here, because the service reads the
            ' request URL through it.
            objgen.AddToLogFile("method name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , exception name: " & ex.Message & " exception path : " & HttpContext.Current.Request.RawUrl & " exception source : " & ex.Source)
            ' Success paths set errorinfo to Nothing, so an exception thrown after that point (for
            ' example while logging) would otherwise fail again when setting code. A fresh
            ' errorinfo is taken from a new response before the 500 is written.
            If savePackageData.errorinfo Is Nothing Then savePackageData.errorinfo = New SavePackageResponse().errorinfo
            savePackageData.errorinfo.code = 500
            savePackageData.errorinfo.message = "Internal server error"
            savePackageData.apiVersion = AssemblyInfo.GetVersionNumber
            savePackageData.success = False
            savePackageData.data = Nothing
            Return savePackageData
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when SendMail reports success. A missing user row, an unreadable template,
    ''' a package code with no match or any other exception is logged and returns False. The caller
    ''' ignores this result when building its reply.
    ''' </summary>
    Private Shared Function SendPackageConfirmationAsMail(ByVal pkcode As String, ByVal Mhcode As String, ByVal MemberName As String, bkdDate As Date, userID As String, ByVal _UserCode As String) As Boolean
        Dim objCompressFunction As New GenFunction
        Try
            Dim UserDetailsBll As New PortalUserBLL
            Dim UserDetails_Dt As New DataTable
            ' Row 0 of the user details supplies both the display name and the email address. An
            ' empty table throws on access, and the catch turns that into False.
            UserDetails_Dt = UserDetailsBll.UserDetails(userID)
            Dim TableValue As String = ""
            Dim objAppointment As New AppointmentBLL
            Dim AppPdata As New DataTable
            Dim FileData As String = ""

            Dim objpubll As New PortalUserBLL
            Dim pushuser As String = _UserCode
            Dim appUserdetailstable = New DataTable
            appUserdetailstable = objpubll.GetUsers(pushuser, "A"c)

            ' The template is read from the html folder under the current request's directory,
            ' with the "\API\" path segment swapped for "\PP\". A path without "\API\" is used
            ' unchanged.
            Dim _Filepath As String = HttpContext.Current.Server.MapPath(".") & "\html\"
            Dim updatepath As String = _Filepath.Replace("\API\", "\PP\")
            Dim _objstreamreader As FileInfo
            _objstreamreader = New FileInfo(updatepath & "PackageBookingDetails.html")

            Dim templatereader As StreamReader
            ' OpenText reads the template as UTF-8. The text is then HTML-decoded, so entities
            ' stored in the file become literal characters before the placeholders are replaced.
            templatereader = _objstreamreader.OpenText()
            FileData = HttpContext.Current.Server.HtmlDecode(templatereader.ReadToEnd())

            templatereader.Close()

            ' Hospital name and address are filled first, in place through ByRef, so later
            ' replacements work on the updated text.
            HospitalInformationIncReport(FileData)

            ' [CurDate] is filled with the booking date formatted dd/MM/yyyy, not the date the
            ' mail is sent.
            FileData = FileData.Replace("[CurDate]", New GenFunction().GetDateString(bkdDate, "dd/MM/yyyy"))
            ' The display name is proper-cased, so "GENERAL USER" becomes "General User". A DBNull
            ' name becomes an empty string.
            FileData = FileData.Replace("[PatientName]", StrConv(IIf(IsDBNull(UserDetails_Dt.Rows(0)("PUC_DISPLAYNAME")), "", UserDetails_Dt.Rows(0)("PUC_DISPLAYNAME").ToString), VbStrConv.ProperCase))
            FileData = FileData.Replace("[MemberName]", StrConv(MemberName, VbStrConv.ProperCase))

            Dim PackageDetails As DataTable
            ' The hospital's packages are filtered by code. Single quotes are doubled so the
            ' DataTable expression stays valid: code A'B becomes "[PK_CODE]='A''B'".
            ' CopyToDataTable throws when no row matches, so an unknown code ends in the catch and
            ' returns False.
            PackageDetails = New PortalUserBLL().GetSavedPackages(Mhcode).Select("[PK_CODE]='" & Replace(pkcode, "'", "''") & "'").CopyToDataTable

            If Not IsNothing(PackageDetails) Then
                If PackageDetails.Rows.Count > 0 Then
                    ' Builds a one-row HTML table from the first matching package, showing its
                    ' proper-cased portal name and its amount prefixed with "Rs." and suffixed
                    ' with "/-".
                    TableValue = "<table style='width:100%' cellpadding='2' cellspacing='2'>"
                    TableValue = TableValue & "<tr bgcolor='#CCC'>"
                    TableValue = TableValue & "<td><b>Sl#</b></td>"
                    TableValue = TableValue & "<td><b>Package Name</b></td>"
                    TableValue = TableValue & "<td><b>Amount</b></td>"
                    TableValue = TableValue & "</tr>"
                    TableValue = TableValue & "<tr bgcolor='#F7F7F7'>"
                    TableValue = TableValue & "<td>1.</td>"
                    TableValue = TableValue & "<td>" & StrConv(PackageDetails.Rows(0).Item("PPC_PACKAGEPORTALNAME"), VbStrConv.ProperCase) & "</td>"
                    TableValue = TableValue & "<td>Rs. " & PackageDetails.Rows(0).Item("PKN_AMOUNT") & "/- </td>"
                    TableValue = TableValue & "</tr>"
                    TableValue = TableValue & "</table>"
                End If
            End If
            FileData = FileData.Replace("[packagename]", TableValue)

            ' This read sits outside the row-count guard, which is safe here because
            ' CopyToDataTable either returned at least one row or already threw.
            FileData = FileData.Replace("[packagedetails]", PackageDetails.Rows(0).Item("PPC_PACKAGEPORTALDETAILS"))
            ' This exact logo tag is removed from the mailed HTML; any other spelling of the tag
            ' would stay in the body.
            FileData = FileData.Replace("<img alt='Hosptial Logo' class='style2' src='../img/HospitalLogo.png' />", "")

            ' The mail goes to the PUC_EMAIL of the user's first detail row, with a fixed subject
            ' and the trimmed filled template as its body.
            If objCompressFunction.SendMail(UserDetails_Dt.Rows(0).Item("PUC_EMAIL"), "Package Booking Confirmation", FileData.ToString.Trim, "", "") Then
                Return True
            End If
        Catch ex As Exception
            objCompressFunction.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces [HosptialName] and [Address] in the caller's string, using only the first row of
    ''' the hospital table. Exceptions are logged and swallowed, so on failure the caller's text
    ''' keeps whichever placeholders were not yet replaced.
    ''' </summary>
    Private Shared Sub HospitalInformationIncReport(ByRef _FileData As String)
        Dim objopconseoDto As New OpConsultDto
        Dim OpconsultbLL As New OpConsultBLL
        Dim dtHospitalInformation As New DataTable

        Dim objHospitalInformation As New HospitalBLL
        Try

            dtHospitalInformation = objHospitalInformation.RetrieveAsDt
            Dim objpatientBLL As New PatientBLL
            Dim PatientConsultvalue As New DataTable
            Dim HospitalDetailsInfo As String = ""
            Dim hospitaladdressli As String = ""
            ' The name is replaced before the address is built, so a failure while building the
            ' address still leaves the name filled in.
            _FileData = _FileData.Replace("[HosptialName]", dtHospitalInformation.Rows(0).Item("HospitalName"))
            If Not IsDBNull(dtHospitalInformation.Rows(0).Item("HospitalAddress1")) Then
                HospitalDetailsInfo = dtHospitalInformation.Rows(0).Item("HospitalAddress1")
            End If
            If Not IsDBNull(dtHospitalInformation.Rows(0).Item("HospitalAddress2")) Then
                If HospitalDetailsInfo.Trim.Length > 0 Then
                    HospitalDetailsInfo = HospitalDetailsInfo & ", " & dtHospitalInformation.Rows(0).Item("HospitalAddress2")
                Else
                    HospitalDetailsInfo = dtHospitalInformation.Rows(0).Item("HospitalAddress2")
                End If
            End If

            If Not IsDBNull(dtHospitalInformation.Rows(0).Item("HospitalAddress3")) Then
                If HospitalDetailsInfo.Trim.Length > 0 Then
                    HospitalDetailsInfo = HospitalDetailsInfo & ", " & dtHospitalInformation.Rows(0).Item("HospitalAddress3")
                Else
                    HospitalDetailsInfo = dtHospitalInformation.Rows(0).Item("HospitalAddress3")
                End If
            End If
            If Not IsDBNull(dtHospitalInformation.Rows(0).Item("HospitalAddress4")) Then
                If HospitalDetailsInfo.Trim.Length > 0 Then
                    HospitalDetailsInfo = HospitalDetailsInfo & ", " & dtHospitalInformation.Rows(0).Item("HospitalAddress4")
                Else
                    HospitalDetailsInfo = dtHospitalInformation.Rows(0).Item("HospitalAddress4")
                End If
            End If

            ' The phone goes on a new line after the address as "<br/>Phone : n". With no address
            ' text it becomes "<br/>Phone: n", which keeps the line break and drops the space
            ' before the colon.
            If Not IsDBNull(dtHospitalInformation.Rows(0).Item("HospitalPhone")) Then
                If HospitalDetailsInfo.Trim.Length > 0 Then
                    HospitalDetailsInfo = HospitalDetailsInfo & "<br/>Phone : " & dtHospitalInformation.Rows(0).Item("HospitalPhone")
                Else
                    HospitalDetailsInfo = "<br/>Phone: " & dtHospitalInformation.Rows(0).Item("HospitalPhone")
                End If
            End If
            ' The email is appended after any previous text as ", Email : x". When there is
            ' neither address nor phone, it stands alone as "Email : x".
            If Not IsDBNull(dtHospitalInformation.Rows(0).Item("HospitalEmail")) Then
                If HospitalDetailsInfo.Trim.Length > 0 Then
                    HospitalDetailsInfo = HospitalDetailsInfo & ", Email : " & dtHospitalInformation.Rows(0).Item("HospitalEmail")
                Else
                    HospitalDetailsInfo = "Email : " & dtHospitalInformation.Rows(0).Item("HospitalEmail")
                End If
            End If
            _FileData = _FileData.Replace("[Address]", HospitalDetailsInfo)
        Catch ex As Exception
            Dim objgen As New GenFunction
            objgen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex)

        End Try

    End Sub

#End Region

End Class
End Namespace

' Builds patient e-mails from HTML templates and exposes web methods for lab result links,
' health-check packages and package availability. Both mail functions read a template from the
' html folder under the application root, HTML-decode it and fill bracketed placeholders with
' String.Replace. The appointment mail first passes its text ByRef to HospitalInformationIncReport
' for the hospital name and address, then fills the appointment fields. All three web methods
' check CheckAuthorizationID first. On any exception they log through GenFunction.AddToLogFile and
' return a result object with Success set to False instead of raising a SOAP fault.
' GetPackageDetails and GetPackageAvailability both read the table returned by GetSavedPackages.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Web

Imports System.IO
Imports System
Imports System.Collections.Generic
Imports System.Linq



Imports System.Data.SqlClient

Imports System.Globalization

Imports System.Security.Cryptography
Imports Cylaza.Sysatro.CAS
Imports Cylaza.Sysatro.CAS.Domain

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Partial Public Class MediwareAPI
    Inherits System.Web.Services.WebService

#Region "Send mail"

    'Purpose     : Send MRDNumber to the registered email id.
    'Args        : mrdno, email, PatientName, HospitalName
    'Return Value: Boolean
    Private Shared Function SendMRDNumberAsMail(ByVal mrdno As String, ByVal email As String, ByVal PatientName As String, ByVal HospitalName As String) As Boolean
        Dim Con As String = ""
        Dim objFile As FileInfo
        Dim ObjRead As StreamReader
        Dim Mrd As New MRDInfo
        Dim FilePath As String
        Dim objGen As New GenFunction
        Try
            ' The template is in the application root's html folder, as the appointment mail's.
            FilePath = HttpContext.Current.Server.MapPath("~") & "\html\"
            ' The MRD template sits beside the appointment template, so both mails rely on the
            ' same folder layout under the site root.
            objFile = New FileInfo(FilePath & "MRDDetails.html")
            ObjRead = objFile.OpenText
            ' Decoding turns entity-escaped text in the template into literal markup before the
            ' placeholders are replaced.
            Con = HttpContext.Current.Server.HtmlDecode(ObjRead.ReadToEnd())
            ObjRead.Close()

            ' Replace changes every occurrence of a placeholder, so a template may repeat one as
            ' often as needed.
            Con = Con.Replace("[mrdno]", mrdno)
            Con = Con.Replace("[PatientName]", PatientName)
            Con = Con.Replace("[Hospital]", HospitalName)
            ' The subject is built from the trimmed hospital name, e.g. " City Hospital " gives
            ' "City Hospital: Your MRD Number"; a Nothing HospitalName throws here and ends in the
            ' catch.
            If objGen.SendMail(email, HospitalName.Trim & ": Your MRD Number", Con.ToString.Trim(), "", "") Then
                SendMRDNumberAsMail = True
            Else
                SendMRDNumberAsMail = False
            End If
        Catch ex As Exception
            ' A missing template, a failed read or a failed send is logged with the method name
            ' and raw request URL, and the caller only sees False.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            SendMRDNumberAsMail = False
        End Try
    End Function
    'Purpose     : Send Appointment confirmation.
    'Args        : Bk_Slno, HoCode
    'Return Value: Bool
    Private Shared Function SendApntSlipAsMail(ByVal Bk_Slno As String, ByVal HoCode As String) As Boolean
        Dim Con As String = ""
        Dim objFile As FileInfo
        Dim ObjRead As StreamReader
        Dim FilePath As String
        Dim objGen As New GenFunction
        Dim objPortalUser As New PortalUserBLL
        Dim PatientDt As New DataTable
        Dim PatientNumber As String = ""

        Dim ApntDt As DataTable
        Dim ApntRes As String = ""
        Dim ApptBll As New AppointmentBLL
        Dim objUser As New PortalUserBLL
        Try

            ApntDt = New DataTable
            ' CLng throws on a non-numeric Bk_Slno, which lands in the catch and returns False;
            ' only the first row of the result is used from here on.
            ApntDt = ApptBll.GetAppointmentInfo(CLng(Bk_Slno), HoCode, "", "S")
            ' ElementAtOrDefault(0) yields Nothing for an empty table, so indexing it throws and
            ' the mail is not sent; appending "" turns a DBNull PUN_SLNO into empty text.
            PatientDt = objPortalUser.UserDetails(ApntDt.AsEnumerable().ElementAtOrDefault(0)("PUN_SLNO") & "")

            FilePath = HttpContext.Current.Server.MapPath("~") & "\html\"
            objFile = New FileInfo(FilePath & "AppointmentConfirmMail.html")
            ObjRead = objFile.OpenText
            ApntRes = HttpContext.Current.Server.HtmlDecode(ObjRead.ReadToEnd())
            ObjRead.Close()

            ''Replace data to template
            HospitalInformationIncReport(ApntRes, HoCode)
            ' Invariant culture keeps slashes and colons in the output whatever the server culture
            ' is.
            ApntRes = ApntRes.Replace("[CurDate]", DateTime.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            ApntRes = ApntRes.Replace("[CurTime]", DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture))

            ' Unlike PatientID, which appends "" to absorb DBNull, these three fields are passed
            ' raw; a DBNull value fails conversion to String and ends in the catch.
            ApntRes = ApntRes.Replace("[PatientName]", ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_PtName"))
            ApntRes = ApntRes.Replace("[PatientID]", ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_PtNo") & "")
            ApntRes = ApntRes.Replace("[AppointmentDate]", ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_CAppDate"))
            ApntRes = ApntRes.Replace("[TokenNo]", ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_APPTOKEN"))
            If Not IsDBNull(ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_AppFrom")) Then
                ' The slot start is shown in 24-hour form, e.g. 14:30:00 becomes "14:30"; a null
                ' slot leaves the placeholder blank.
                ApntRes = ApntRes.Replace("[SlotTime]", CType(ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_AppFrom"), DateTime).ToString("HH:mm", CultureInfo.InvariantCulture))
            Else
                ApntRes = ApntRes.Replace("[SlotTime]", "")
            End If
            ApntRes = ApntRes.Replace("[DoctorName]", "Dr. " & ApntDt.AsEnumerable().ElementAtOrDefault(0)("DOC_NAME"))
            If Not IsDBNull(ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_PTMobile")) Then
                ApntRes = ApntRes.Replace("[Mobile]", ApntDt.AsEnumerable().ElementAtOrDefault(0)("ApBk_PTMobile"))
            Else
                ApntRes = ApntRes.Replace("[Mobile]", "")
            End If
            If Not IsDBNull(ApntDt.AsEnumerable().ElementAtOrDefault(0)("SPC_DESC")) Then
                ApntRes = ApntRes.Replace("[Speciality]", ApntDt.AsEnumerable().ElementAtOrDefault(0)("SPC_DESC"))
            Else
                ApntRes = ApntRes.Replace("[Speciality]", "")
            End If
            ' The logo tag is removed only on an exact text match, so any change to the tag in the
            ' template leaves it in the mail.
            ApntRes = ApntRes.Replace("<img alt='Hosptial Logo' class='style2' src='../img/HospitalLogo.png' />", "")

            ' The recipient is the portal user's PUC_EMAIL from the first row; an empty user table
            ' throws and the function returns False.
            If objGen.SendMail(PatientDt.Rows(0)("PUC_EMAIL"), "Appointment Confirmation", ApntRes.ToString.Trim(), "", "") Then
                SendApntSlipAsMail = True
            Else
                SendApntSlipAsMail = False
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            SendApntSlipAsMail = False
        End Try
    End Function
#End Region

#Region "HospitalInformationIncReport"
    ''' <summary>
    ''' With no MHCode the unfiltered hospital list is fetched and its first row is used, so the
    ''' caller should pass a code when more than one hospital exists.
    ''' </summary>
    Private Shared Function HospitalInformationIncReport(ByRef _FileData As String, Optional ByVal MHCode As String = "") As Boolean
        Dim FullHDT As New System.Data.DataTable
        Dim HCon As New HospitalBLL
        Dim OpConDto As New Core.OpConsultDto
        Dim OpConBll As New OpConsultBLL
        Try
            If String.IsNullOrEmpty(MHCode) Then
                FullHDT = HCon.RetrieveAsDt()
            Else
                Dim objCriteria As New Core.Criteria
                FullHDT = HCon.RetrieveAsDt(objCriteria, MHCode)
            End If

            Dim Objdt As New System.Data.DataTable
            Dim objBook As New PatientBLL
            Dim strName As String = ""
            Dim strPId As String = ""

            ' Both spellings of the name placeholder are filled, so templates using either one
            ' work.
            _FileData = _FileData.Replace("[HosptialName]", FullHDT.Rows(0)("HospitalName"))
            _FileData = _FileData.Replace("[HospitalName]", FullHDT.Rows(0)("HospitalName"))

            ' Address parts are joined with ", " in order 1 to 4, then phone and e-mail, e.g. "12
            ' Main St", null, "Town", phone "555" gives "12 Main St, Town<br/>Phone : 555".
            If Not IsDBNull(FullHDT.Rows(0)("HospitalAddress1")) Then strName = FullHDT.Rows(0)("HospitalAddress1")

            If Not IsDBNull(FullHDT.Rows(0)("HospitalAddress2")) Then
                If strName.Trim.Length > 0 Then strName = strName & ", " & FullHDT.Rows(0)("HospitalAddress2") Else strName = FullHDT.Rows(0)("HospitalAddress2")
            End If
            If Not IsDBNull(FullHDT.Rows(0)("HospitalAddress3")) Then
                If strName.Trim.Length > 0 Then strName = strName & ", " & FullHDT.Rows(0)("HospitalAddress3") Else strName = FullHDT.Rows(0)("HospitalAddress3")
            End If
            If Not IsDBNull(FullHDT.Rows(0)("HospitalAddress4")) Then
                If strName.Trim.Length > 0 Then strName = strName & ", " & FullHDT.Rows(0)("HospitalAddress4") Else strName = FullHDT.Rows(0)("HospitalAddress4")
            End If
            If Not IsDBNull(FullHDT.Rows(0)("HospitalPhone")) Then
                ' With no address lines the phone still gets the line break and a "Phone:" label
                ' without the space before the colon.
                If strName.Trim.Length > 0 Then strName = strName & "<br/>Phone : " & FullHDT.Rows(0)("HospitalPhone") Else strName = "<br/>Phone: " & FullHDT.Rows(0)("HospitalPhone")
            End If
            If Not IsDBNull(FullHDT.Rows(0)("HospitalEmail")) Then
                If strName.Trim.Length > 0 Then strName = strName & ", Email : " & FullHDT.Rows(0)("HospitalEmail") Else strName = "Email : " & FullHDT.Rows(0)("HospitalEmail")
            End If
            _FileData = _FileData.Replace("[Address]", strName)


            Return True
        Catch ex As Exception
            Dim objGen As New GenFunction()
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Replacements made before the failure stay in the caller's string, because _FileData
            ' is ByRef and was updated step by step.
            Return False
        End Try
    End Function
#End Region

#Region "Labresult URL"
    ''' <summary>
    ''' WebMethod(True) enables session state for this call.
    ''' </summary>
    <WebMethod(True)>
    Public Function GetLabResultURL(ByVal AuthorisationID As String, ByVal HospitalCode As String, ByVal PatientId As String, PatientName As String, ByVal BillDate As String, BillNo As String, ByVal UserName As String) As LabResultURL
        Dim objGen As New GenFunction()
        Dim PatientReport As New LabResultURL
        Dim objBill As New BillingBLL
        Dim Objdt As DataTable
        Dim IsSuccess As Boolean
        Dim objBook As New PortalUserBLL
        Dim BillDates As Date
        Dim packagecode As String = ""
        Dim BmcSlno As String = ""
        Try
            ' Credentials are checked before any input, so a bad ID fails with "Invalid
            ' credentials." even when the other arguments are also invalid.
            If CheckAuthorizationID(AuthorisationID, UserName) Then
                If IsNothing(HospitalCode) Then Throw New Exception("Hospital code cannot be null.")
                If HospitalCode.Trim.Length = 0 Then Throw New Exception("Invalid hospital code.")

                Dim PatientExists As Boolean = False

                ' A blank patient ID is allowed only together with a name; a Nothing PatientId
                ' throws on Trim and its message is returned.
                If PatientId.Trim.Length = 0 Then
                    If PatientName = "" Then Throw New Exception("PatientId and Name should not be blank.")
                Else
                    ' Any non-blank ID whose trimmed length is not 10 is normalised by
                    ' PatientNumberConvert before the existence check; a 10-character ID is used
                    ' as given.
                    If PatientId.Trim.Length <> 10 And PatientId.Trim.Length > 0 Then PatientId = (New PatientBLL).PatientNumberConvert(PatientId)
                    PatientExists = New PortalUserBLL().CheckPatientExists(PatientId)
                    ' An unknown patient is always rejected; the message asks for a name only when
                    ' none was given.
                    If PatientExists = False Then If PatientName = "" Then Throw New Exception("Patient not registred in the given hospital.Please give Patientname") Else Throw New Exception("Patient not registred in the given hospital")
                End If
                If BillDate = "" Then Throw New Exception("Bill date cannot be null.")
                ' A bill date that does not parse as dd/MM/yyyy falls back to today rather than
                ' failing the call.
                If Not objGen.ConvertToDate(BillDate, BillDates, "dd/MM/yyyy") Then BillDates = Date.Today
                If BillNo.Trim.Length = 0 Then Throw New Exception("Billno should not be blank.")

                Objdt = objBill.GetLabBillDetails(BillNo, BillDates, PatientId, PatientName, HospitalCode)

                If Not IsNothing(Objdt) Then
                    If Objdt.Rows.Count > 0 Then
                        For Each row As DataRow In Objdt.Rows
                            ' Codes and serial numbers are joined in row order, so positions
                            ' match, e.g. rows (P1, 11) and (P2, 12) give "P1,P2" and "11,12".
                            If Not packagecode = "" Then packagecode = packagecode & "," & row("PD_CODE") Else packagecode = row("PD_CODE")                             'Packagecode
                            If Not BmcSlno = "" Then BmcSlno = BmcSlno & "," & row("BMC_SLNO") Else BmcSlno = row("BMC_SLNO")                                           'Slno to result
                        Next
                        IsSuccess = True
                    Else
                        IsSuccess = False
                    End If
                Else
                    IsSuccess = False
                End If

                If IsSuccess Then
                    ' Both lists are encrypted with GetEncriptData mode "A" before going into the
                    ' query string, while the hospital code goes in as given; the path is relative
                    ' to the site root.
                    PatientReport.ResultPath = ("/Labresult/ResultPrintPreview.aspx?Page=APIResultPreview&Pdcode=" & objGen.GetEncriptData(packagecode, "A") & "&BmcSlno=" & objGen.GetEncriptData(BmcSlno, "A") & "&PrintStat=N&Mode=P&HoCode=" & HospitalCode)
                    PatientReport.Success = True
                    PatientReport.ReturnMessage = "Success"
                Else
                    PatientReport.Success = False
                    PatientReport.ReturnMessage = "Failure"
                End If
                ' The returned ID is the converted one when conversion took place.
                PatientReport.PatientID = PatientId
                PatientReport.PatientName = PatientName
                Return PatientReport
            Else
                Throw New Exception("Invalid credentials.")
            End If
        Catch ex As Exception
            ' The exception text becomes ReturnMessage, so validation messages thrown above reach
            ' the caller; PatientID and PatientName stay unset on this path.
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            PatientReport.Success = False
            PatientReport.ReturnMessage = ex.Message
            Return PatientReport
        End Try
    End Function
#End Region

#Region "PackageDetails"
    <WebMethod(True)>
    Public Function GetPackageDetails(ByVal AuthorizationID As String, ByVal HospitalCode As String, ByVal UserName As String) As PackageInfo
        Dim objGen As New GenFunction()
        Try
            If CheckAuthorizationID(AuthorizationID, UserName) Then
                ' PackageDetalList catches its own errors and returns a failed PackageInfo, so
                ' this catch only sees failures from the authorisation check.
                Return PackageDetalList(HospitalCode)
            Else
                Throw New Exception("Invalid Authorisation ID.")
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Dim objpack As New PackageInfo
            objpack.Success = False
            objpack.ReturnMessage = ex.Message
            Return objpack
        End Try
    End Function

    Private Shared Function PackageDetalList(ByVal HospitalCode As String) As PackageInfo
        Dim objGen As New GenFunction()
        Dim IsSuccess As Boolean = False
        Dim finalRes As New PackageInfo
        Dim ReturnMessage As String = ""
        Dim pack As PackageInfoList
        Dim listpack As New List(Of PackageInfoList)
        Dim dt As New DataTable
        Try
            dt = New DataTable
            ' Each row of the saved-package table becomes one PackageInfoList entry, in table
            ' order.
            dt = (New PortalUserBLL).GetSavedPackages(HospitalCode)
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        pack = New PackageInfoList
                        With pack
                            .Code = row("PK_CODE")
                            .Description = row("PKC_DESC")
                            .Amount = row("PKN_AMOUNT")
                            .PackageName = row("PPC_PACKAGEPORTALNAME")
                            .Bookingno = row("PPN_NOBOOKINGPERDAY")
                            .PackageDescription = row("PPC_PACKAGEPORTALDESCRIPTION")
                            .PackgeDetails = row("PPC_PACKAGEPORTALDETAILS")
                        End With
                        listpack.Add(pack)
                    Next
                    If listpack.Count > 0 Then IsSuccess = True : ReturnMessage = "Success" Else IsSuccess = False : ReturnMessage = "Failure"
                    finalRes.Success = IsSuccess
                    finalRes.ReturnMessage = ReturnMessage
                    finalRes.PackageInfoList = listpack
                    Return finalRes
                Else
                    ' An empty package table is reported as a failure with "No Data found", not as
                    ' a successful empty list.
                    Throw New Exception("No Data found")
                End If
            Else
                Throw New Exception("Error in Fetching Package details")
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On failure PackageInfoList is left unset, so callers must check Success before
            ' reading it.
            finalRes.Success = False
            finalRes.ReturnMessage = ex.Message
            Return finalRes
        End Try
    End Function
#End Region

#Region "PackageAvailableCheck"
    <WebMethod(True)>
    Public Function GetPackageAvailability(ByVal AuthorisationID As String, ByVal BookingDate As String, ByVal HospitalCode As String, ByVal PackageCode As String, ByVal UserName As String) As PackageInfo
        Dim objGen As New GenFunction()
        Dim PackageList As New PackageInfo
        Dim ISSuccess As Boolean
        Dim ReturnMessage As String = ""
        Dim BookingDates As Date
        Try
            If CheckAuthorizationID(AuthorisationID, UserName) Then
                ' Unlike the lab bill date, an unparseable booking date fails the call instead of
                ' defaulting to today.
                If Not objGen.ConvertToDate(BookingDate, BookingDates, "dd/MM/yyyy") Then Throw New Exception("Invalid booking date.")

                Dim BookedCount As Integer = (New PortalUserBLL).CheckAvailabiltyofPackage(PackageCode, HospitalCode, BookingDates)
                ' Single quotes in the code are doubled so the DataTable filter stays a valid
                ' expression, and appending "" turns Nothing into an empty code that matches no
                ' row.
                Dim datarows() As DataRow = (New PortalUserBLL).GetSavedPackages(HospitalCode).Select("[PK_CODE]='" & (PackageCode & "").Replace("'", "''") & "'")
                Dim NumberOfBooking As Integer = 0
                ' An unknown package leaves the daily limit at 0, so it is reported as fully
                ' booked.
                If Not IsNothing(datarows) Then If datarows.Count > 0 Then NumberOfBooking = datarows(0)("PPN_NOBOOKINGPERDAY")

                ' Booking stays open while the booked count is below the daily limit, e.g. limit 5
                ' with 4 booked succeeds, 5 booked fails.
                If BookedCount < NumberOfBooking Then
                    ISSuccess = True
                    ReturnMessage = "Success"
                Else
                    ISSuccess = False
                    ReturnMessage = "Booking is over.Please try for another day."
                End If

                PackageList.Success = ISSuccess
                PackageList.PackageCode = PackageCode
                PackageList.ReturnMessage = ReturnMessage
                Return PackageList
            Else
                Throw New Exception("Invalid Authorisation ID.")
            End If
        Catch ex As Exception
            objGen.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            PackageList.Success = False
            PackageList.PackageCode = PackageCode
            ' A fixed message replaces the exception text, so details reach only the log,
            ' including an invalid date or authorisation.
            PackageList.ReturnMessage = "Error occured while checking availability."
            Return PackageList
        End Try
    End Function
#End Region


End Class

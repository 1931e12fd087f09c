' Serves the patient app's lab and radiology result list, as one part of the partial PatientAPI
' class. GetLabResults checks three request headers in turn, resolves the member to a patient
' number and reads app and hospital settings. It then runs one result query and turns each row
' into a LabResultDetails entry with doctor, hospital and print-link data. Settings read once per
' call choose the separate or consolidated query, the bill-detail lookups made per row and the
' print page the links point at, while the caller's context filters rows by type. Outcomes travel
' in the returned LabResult: 101 when authentication fails, 102 for an unknown member or a bad
' date, 500 for any exception, and otherwise success with a list that may be empty.
Imports System.ServiceModel.Activation
Imports System.Web
Imports Newtonsoft.Json
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI


#Region " Public Function GetLabResults(labreq as LabResultRequest) as LabResult "


    ''' <summary>
    ''' Date   : 18-Jul-2022
    ''' Purpose : Gets labresults of patient
    ''' </summary>

    Public Function GetLabResults(labreq As LabResultRequest) As LabResult Implements IPatientAPI.GetLabResults
        ' Holds the parsed startDate and then, after AddMonths, the end of the period. When
        ' startDate is empty it is never assigned and keeps DateTime's default in year 1, and that
        ' value still flows into vr_todate below.
        Dim dsdt As DateTime
        ' Returned on every path. Failure paths write result.errorinfo.code without creating
        ' errorinfo, so they need LabResult to supply one when it is constructed.
        Dim result As LabResult = New LabResult
        Dim recentdoclist As DoctorTimeSlot = New DoctorTimeSlot
        Dim abn As Boolean = False
        Dim doctortime As DepartmentData = New DepartmentData
        Dim appdetails As AppointmentDto = New AppointmentDto
        Dim pthovisit_dt As DataTable = New DataTable
        Dim visitcount As Integer = 0

        Dim objportaluser As PortalUserBLL = New PortalUserBLL
        Dim objSettings As SettingsBLL = New SettingsBLL
        ' One helper instance serves the whole call: date parsing, encrypting the lab link
        ' parameters and writing the error log in the catch block all go through it.
        Dim objgetminutes As GenFunction = New GenFunction
        Dim dtdoctoravgaval As HospitalDto = New HospitalDto
        Dim dtdurationcalc As AppointmentBLL = New AppointmentBLL
        Dim appsts As HospitalSettingsDto = New HospitalSettingsDto

        ' Both are rebuilt for each in-house lab row as comma-joined PD_CODE and BMC_SLNO lists.
        ' They are cleared before each row's bill lines are read, so codes from one row do not
        ' reach the next row's link.
        Dim Prescriptioncodedr As String = ""
        Dim labbillslno As String = ""
        Dim finalstatus As String = ""
        ' Shared by every row of the loop; whichever branch builds a link for the current row
        ' overwrites it before it is copied into that row's entry.
        Dim pdfBuilderLink As String = ""
        Dim PatientType As String = ""
        ' Passed to GetRadBillDetails; nothing in this method sets it to anything but 0.
        Dim billcounter As Integer = 0
        Dim labbilldetails As DataTable = Nothing
        ' Collects the entries from lab and radiology rows in the order they are met. After the
        ' loop its list becomes result.data.results, even when it stayed empty.
        Dim lablst As lablist = New lablist
        ' Only a default, replaced from the MSC_INVESTIGATIONRESULTTYPE setting before first use.
        ' Only the exact text separate selects the separate queries and links; any other value
        ' takes the consolidated ones.
        Dim consolidated As String = "separate"
        Dim vr_slno As String = ""
        ' Channel name passed to GetImagePath; the same literal is passed again to
        ' GetMobAppSettings.
        Dim Appaccesstype As String = "PatientApp"
        ' Replaced by the MSC_IPINVESTIGATIONENABLED setting and passed only to Getresults, so the
        ' consolidated query never receives it.
        Dim vr_ipresulttype As String = "N"
        Dim radbilldetails As DataTable
        Try
            ' HttpRequestMessageProperty.Name is the string httpRequest, so this read and the
            ' three header reads below all use the same message property. This copy is kept for
            ' the header log written at the end.
            Dim httpRequestProperty As ServiceModel.Channels.HttpRequestMessageProperty = DirectCast(ServiceModel.OperationContext.Current.IncomingMessageProperties(ServiceModel.Channels.HttpRequestMessageProperty.Name), ServiceModel.Channels.HttpRequestMessageProperty)
            ' WebHeaderCollection returns Nothing for a header that is not present. apptokens is
            ' normalised just below, but UserId and userToken get no such step and go to the
            ' verify calls exactly as read.
            Dim apptokens As String = DirectCast(ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("app-token")
            Dim auth As String = DirectCast(ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("UserId")
            Dim userToken As String = DirectCast(ServiceModel.OperationContext.Current.IncomingMessageProperties("httpRequest"), System.ServiceModel.Channels.HttpRequestMessageProperty).Headers("userToken")
            Dim isauthsucess As Boolean

            'NOTE: First we have to validate app-tokens
            'check whether apptokens are null or not
            If IsNothing(apptokens) Then
                ' Turning Nothing into an empty string lets the Trim below run without a null
                ' check, and it sends a missing header down the same 101 path as a blank one.
                apptokens = ""
            End If
            'check whether length of apptokens is greater than 0 or equal to 0
            If apptokens.Trim.Length <= 0 Then
                ' This return comes before the transaction log at the end, so a blank app-token is
                ' never logged. The later authentication failures do not return early and are
                ' logged.
                result.errorinfo.code = 101
                result.errorinfo.message = "Authentication Failed"
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.success = False
                'Return data 
                Return result
            End If
            'check whether length of their apptokens is greater than 0 or equal to 0
            If apptokens.Trim.Length > 0 Then
                'if app tokens greater than 0 then call the method VerifyAppToken() by sending tokens and 
                'token type as parameters
                isauthsucess = New PortalUserBLL().VerifyAppToken(apptokens, "AppToken")
                'after the execution of VerifyAppToken method we ll get apptokens in boolean type variable(isauthsucess)
                If isauthsucess = True Then
                    'check whether the isauthsucess is equal true
                    '(or) isauthsucess == true(true means app tokens are valid and now we need to verify user tokens)
                    Dim isusertokensuccess As Boolean
                    ' call VerifyAppToken() by sending the user token and token type as UserToken
                    isusertokensuccess = New PortalUserBLL().VerifyAppToken(userToken, "UserToken")
                    'check whether the isusertokensuccess equal to true (or) isuserauthsuccess == true
                    If isusertokensuccess = True Then
                        'after verify the user tokens now we need to check whether the userid and user tokens are valid or not
                        'so call the method VerifyUserId() by sending the userid and user tokens
                        Dim validuserid As DataTable = New PortalUserBLL().VerifyUserId(auth, userToken)

                        'check whether the length greater than 0 or equal to 0
                        If validuserid.Rows.Count > 0 Then

                            appsts = objSettings.GetHospitalSettingsForApi()

                            ' The base for doctor photo URLs and outside-test result paths; it is
                            ' passed to getdoctorpath and getOutsideResultpath for each entry that
                            ' needs one.
                            Dim imagepath As String = New PortalUserBLL().GetImagePath(Appaccesstype)
                            Dim getpatid As String

                            ' The patient is looked up by both the calling user and memberId, so
                            ' only members linked to that user resolve. If no row comes back,
                            ' the call answers 102.
                            Dim getpatidval As DataTable = New PortalUserBLL().GetpatientID(auth, labreq.memberId)
                            If getpatidval.Rows.Count = 0 Then
                                result.errorinfo.code = 102
                                result.errorinfo.message = "Invalid Patient"
                                result.apiVersion = AssemblyInfo.GetVersionNumber()
                                result.success = False
                                result.data = Nothing
                                ' Returning here skips the transaction log at the end, as the
                                ' invalid-date return below does too.
                                Return result
                            End If
                            ' Only the first matching row is used. A blank PT_NO skips all lookups
                            ' and ends in the success branch with an empty results list.
                            getpatid = getpatidval.Rows(0)("PT_NO").ToString().Trim()
                            If Not getpatid = "" Then
                                ' All four settings come from the first row. If GetMobAppSettings
                                ' returns no rows, Rows(0) throws and the call answers 500.
                                Dim getmobsettings As DataTable = New PortalUserBLL().GetMobAppSettings("PatientApp")
                                Dim vr_baseurl As String
                                Dim vr_issetpass As String
                                ' vr_baseurl prefixes every print-preview link, lab and radiology.
                                ' It is joined with no separator, and each page path that follows
                                ' starts with a slash.
                                vr_baseurl = getmobsettings.Rows(0).Item("MSC_HOSTIPADDRESS").ToString()
                                ' vr_issetpass is copied as read into the IsPasswordProtect
                                ' parameter of every print-preview link.
                                vr_issetpass = getmobsettings.Rows(0).Item("MSC_PASSPROTECTED").ToString()
                                consolidated = getmobsettings.Rows(0).Item("MSC_INVESTIGATIONRESULTTYPE").ToString()
                                vr_ipresulttype = getmobsettings.Rows(0).Item("MSC_IPINVESTIGATIONENABLED").ToString()

                                If labreq.startDate <> "" Then
                                    ' The period always ends three months after startDate. For
                                    ' example, 2022/01/15 gives an end of 2022/04/15. AddMonths
                                    ' clamps to the last day of the month, so 2022/11/30 gives
                                    ' 2023/02/28. Text that is not yyyy/MM/dd answers 102.
                                    If objgetminutes.ConvertToDate(labreq.startDate, dsdt, "yyyy/MM/dd") = False Then
                                        result.errorinfo.code = 102
                                        result.errorinfo.message = "Invalid date"
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.success = False
                                        result.data = Nothing
                                        Return result
                                    End If
                                    Dim convdepdate As Date = dsdt
                                    dsdt = convdepdate.AddMonths(3)
                                End If
                                ' vr_todate uses the yyyy/MM/dd pattern for the queries, while
                                ' endDate below uses yyyy-MM-dd for the reply, so the same end
                                ' date appears in two forms. With an empty startDate the queries
                                ' get the year-1 default date.
                                Dim vr_todate As String = dsdt.ToString("yyyy/MM/dd")

                                ' The reply echoes startDate exactly as sent, without
                                ' reformatting, next to the computed end date; without a startDate
                                ' both are blank.
                                If labreq.startDate <> "" Then
                                    result.data.startDate = labreq.startDate
                                    result.data.endDate = dsdt.ToString("yyyy-MM-dd")
                                Else
                                    result.data.startDate = ""
                                    result.data.endDate = ""
                                End If
                                Dim consultationlist As DataTable
                                ' With a consultationId, vsc_slnouniq from the first row of a
                                ' lookup that also uses the patient number narrows the result
                                ' query. An unknown consultation gives no rows, Rows(0) throws and
                                ' the call answers 500. Without one, vr_slno stays empty.
                                If labreq.consultationId <> "" Then

                                    consultationlist = New PortalUserBLL().Getconsultationid(labreq.consultationId, getpatid)
                                    vr_slno = consultationlist.Rows(0)("vsc_slnouniq").ToString()

                                End If

                                Dim gethocode As DataTable
                                Dim datahospital As String
                                ' datahospital falls back to the first HO_CODE row when no
                                ' hospitalCode is sent. It is used only to read the result-view
                                ' setting; the result queries get labreq.hospitalCode as sent,
                                ' blank included.
                                If labreq.hospitalCode <> "" Then
                                    datahospital = labreq.hospitalCode
                                Else
                                    gethocode = New PortalUserBLL().Gethocode()
                                    datahospital = gethocode.Rows(0)("HO_CODE").ToString()
                                End If


                                Dim getresultview As DataTable = New PortalUserBLL().Getdoctorview(datahospital)
                                ' The PSC_RESULTAFTERDRVIEW value from the hospital's first row
                                ' goes to both query variants. A hospital with no row throws here
                                ' and the call answers 500.
                                Dim vr_resultview As String = getresultview.Rows(0)("PSC_RESULTAFTERDRVIEW").ToString()
                                Dim actranresults As DataTable
                                ' Both queries take the same filters, except that only Getresults
                                ' also takes the in-patient flag. Each returned row carries a type
                                ' column, which the loop uses to split lab rows from radiology
                                ' rows.
                                If consolidated = "separate" Then
                                    actranresults = New PortalUserBLL().Getresults(getpatid, labreq.hospitalCode, labreq.startDate, vr_todate, labreq.doctorCode, vr_slno, vr_resultview, vr_ipresulttype)
                                Else
                                    actranresults = New PortalUserBLL().Getconsolidatedresults(getpatid, labreq.hospitalCode, labreq.startDate, vr_todate, labreq.doctorCode, vr_slno, vr_resultview)
                                End If
                                ' A Nothing table and an empty one both end in success with an
                                ' empty list, so the client gets the same reply for both.
                                If Not (IsNothing(actranresults)) Then
                                    If actranresults.Rows.Count > 0 Then
                                        For Each drrr As DataRow In actranresults.Rows
                                            ' context picks which row types become entries: all
                                            ' takes lab and radiology rows, lab_result and
                                            ' radiology take only their own type, and any other
                                            ' value adds nothing yet still ends in success.
                                            If labreq.context = "all" Then
                                                ' The column is read as an Object and compared with
                                                ' a string. Names such as Type and type reach the
                                                ' same column, because DataTable column lookup
                                                ' ignores case when names are unique.
                                                If drrr("Type") = "lab_result" Then
                                                    ' TSC_TESTOUTSIDE equal to Y marks a test done
                                                    ' outside. Its link comes from getOutsideResultpath
                                                    ' instead of the print-preview page. The link is
                                                    ' cleared first, so an outside row without bill
                                                    ' lines gets an empty link.
                                                    If drrr("TSC_TESTOUTSIDE").ToString() = "Y" Then
                                                        pdfBuilderLink = ""
                                                        If consolidated = "separate" Then
                                                            ' In consolidated mode outside tests are not looked
                                                            ' up again, so this row gets no print link.
                                                            labbilldetails = New PortalUserBLL().GetOutsideLabBillDetails(drrr("BM_NO").ToString(), drrr("BMD_DATE").ToString(), getpatid.ToString(), drrr("PTC_NAME").ToString(), drrr("mh_code").ToString(), "", "", "", "")
                                                        Else
                                                            labbilldetails = Nothing
                                                        End If
                                                        If Not IsNothing(labbilldetails) Then
                                                            If labbilldetails.Rows.Count > 0 Then
                                                                ' Only the first bill line feeds the outside link,
                                                                ' even when several come back; its BMC_SLNO,
                                                                ' BMC_CNT, PD_CODE and TSC_PDCODESUB are passed as
                                                                ' read.
                                                                pdfBuilderLink = getOutsideResultpath(imagepath, getpatid.ToString, labbilldetails.Rows(0)("BMC_SLNO"), labbilldetails.Rows(0)("BMC_CNT"), labbilldetails.Rows(0)("PD_CODE"), labbilldetails.Rows(0)("TSC_PDCODESUB"))
                                                            End If
                                                        End If
                                                    Else
                                                        If consolidated = "separate" Then
                                                            ' Both lookups return the bill lines behind this
                                                            ' result row. The separate one is keyed by bill
                                                            ' number, date, patient, PTC_NAME and hospital; the
                                                            ' consolidated one by patient, BMC_SLNO and
                                                            ' hospital.
                                                            labbilldetails = New PortalUserBLL().GetLabBillDetails(drrr("BM_NO").ToString(), drrr("BMD_DATE").ToString(), getpatid.ToString(), drrr("PTC_NAME").ToString(), drrr("mh_code").ToString(), "", "", "", "")

                                                        Else
                                                            labbilldetails = New PortalUserBLL().GetconsolidatedLabBillDetails(getpatid.ToString(), drrr("BMC_SLNO").ToString(), drrr("mh_code").ToString())
                                                        End If

                                                        Prescriptioncodedr = ""
                                                        labbillslno = ""

                                                        If Not IsNothing(labbilldetails) Then
                                                            If labbilldetails.Rows.Count > 0 Then
                                                                ' Worked example: lines with PD_CODE P1 and P2 and
                                                                ' BMC_SLNO 10 and 11 give Prescriptioncodedr P1,P2
                                                                ' and labbillslno 10,11. The first value is taken as
                                                                ' is and each later one is prefixed with a comma, so
                                                                ' neither list starts or ends with a comma.
                                                                For Each drr As DataRow In labbilldetails.Rows
                                                                    If Prescriptioncodedr <> "" Then
                                                                        Prescriptioncodedr = Prescriptioncodedr & "," & drr("PD_CODE")
                                                                    Else
                                                                        Prescriptioncodedr = drr("PD_CODE")
                                                                    End If
                                                                    If labbillslno <> "" Then
                                                                        labbillslno = labbillslno & "," & drr("BMC_SLNO")
                                                                    Else
                                                                        labbillslno = drr("BMC_SLNO")
                                                                    End If
                                                                Next
                                                            End If
                                                                ' Runs whenever the table is not Nothing, also with
                                                                ' zero lines, in which case both lists are empty
                                                                ' strings. Only Pdcode and BmcSlno go through
                                                                ' GetEncriptData; HoCode, IsPasswordProtect and ptno
                                                                ' are appended as plain text. The Page value is the
                                                                ' only difference between the two links.
                                                                If consolidated = "separate" Then
                                                                    pdfBuilderLink = vr_baseurl & "/Labresult/ResultPrintPreview.aspx?Page=APIResultPreview&Pdcode=" & objgetminutes.GetEncriptData(Prescriptioncodedr, "A") & "&BmcSlno=" & objgetminutes.GetEncriptData(labbillslno, "A") & "&PrintStat=N&Mode=P&HoCode=" & drrr("mh_code") & "&IsPasswordProtect=" & vr_issetpass & "&ptno=" & getpatid
                                                                Else
                                                                    pdfBuilderLink = vr_baseurl & "/Labresult/ResultPrintPreview.aspx?Page=APICombinedPrint&Pdcode=" & objgetminutes.GetEncriptData(Prescriptioncodedr, "A") & "&BmcSlno=" & objgetminutes.GetEncriptData(labbillslno, "A") & "&PrintStat=N&Mode=P&HoCode=" & drrr("mh_code") & "&IsPasswordProtect=" & vr_issetpass & "&ptno=" & getpatid
                                                                End If
                                                        End If
                                                    End If

                                                    ' One entry per lab row. Bill, date and doctor
                                                    ' fields come from the result row itself, not from
                                                    ' the bill lines read above.
                                                    Dim labdetails As LabResultDetails = New LabResultDetails
                                                    Dim objdoctorfavdtl As RecentDoctorList = New RecentDoctorList

                                                    ' success is set for every lab entry and set again
                                                    ' after the loop, so the final flag does not depend
                                                    ' on which branch ran.
                                                    result.success = True
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    result.message = ""

                                                    ' Concatenating with an empty string turns DBNull
                                                    ' into an empty string before Trim, so null values
                                                    ' come out blank instead of throwing.
                                                    labdetails.billNo = (drrr("BM_NO") & "").Trim
                                                    labdetails.visitDate = (drrr("BMD_DATE") & "").Trim
                                                    labdetails.type = (drrr("Type") & "").Trim
                                                    labdetails.pdfBuilderLink = pdfBuilderLink

                                                    labdetails.doctorDetails.doctorCode = (drrr("DO_CODE") & "").Trim
                                                    labdetails.doctorDetails.doctorName = (drrr("DOC_NAME") & "").Trim
                                                    labdetails.doctorDetails.doctorShortName = (drrr("DOC_ALIAS") & "").Trim
                                                    labdetails.doctorDetails.description = (drrr("DOC_QUAL") & "").Trim

                                                    ' The thumbnail and full picture URLs are the same
                                                    ' string: the doctor folder from getdoctorpath
                                                    ' followed by the stored file name. A null file name
                                                    ' leaves both blank instead of pointing at the bare
                                                    ' folder.
                                                    If Not IsDBNull(drrr("doc_imagepath")) Then
                                                        labdetails.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                        labdetails.doctorDetails.dpUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                    Else
                                                        labdetails.doctorDetails.dpThumbUrl = ""
                                                        labdetails.doctorDetails.dpUrl = ""
                                                    End If

                                                    ' Rating and review count are passed on as trimmed
                                                    ' text; they are not parsed as numbers.
                                                    labdetails.doctorDetails.rating = (drrr("don_avgreview") & "").Trim()
                                                    labdetails.doctorDetails.reviewCount = (drrr("don_reviewtotcount") & "").Trim()

                                                    labdetails.doctorDetails.hospitalCode = (drrr("MH_CODE") & "").Trim
                                                    labdetails.doctorDetails.hospitalName = (drrr("MHC_DESC") & "").Trim
                                                    labdetails.doctorDetails.hospitalAddress = (drrr("MHC_ADD1") & "").Trim
                                                    ' hospitalIconUrl is blank in every entry this
                                                    ' method builds.
                                                    labdetails.doctorDetails.hospitalIconUrl = ""

                                                    labdetails.doctorDetails.departmentCode = (drrr("DP_CODE") & "").Trim
                                                    labdetails.doctorDetails.departmentName = (drrr("SPC_DESC") & "").Trim
                                                    ' For a null value this check gives the same blank
                                                    ' salutation that the empty-string concatenation
                                                    ' used for the other fields would give.
                                                    If Not IsDBNull(drrr("SAC_DESC")) Then

                                                        labdetails.doctorDetails.doctorSalutation = (drrr("SAC_DESC") & "").Trim
                                                    Else
                                                        labdetails.doctorDetails.doctorSalutation = ""
                                                    End If
                                                    ' Entries are appended in row order, so the reply
                                                    ' keeps the order in which the result query returned
                                                    ' the rows.
                                                    lablst.results.Add(labdetails)
                                                    If labreq.startDate <> "" Then
                                                        result.data.startDate = labreq.startDate
                                                        result.data.endDate = dsdt.ToString("yyyy-MM-dd")
                                                    Else
                                                        result.data.startDate = ""
                                                        result.data.endDate = ""
                                                    End If
                                                ElseIf drrr("type") = "radiology" Then
                                                    'Validation For External Patients Type[A]
                                                    If getpatid.Trim.Length = 0 Then
                                                        PatientType = "A"
                                                    Else
                                                        PatientType = getpatid
                                                    End If

                                                    If auth.Trim.Length = 0 Then
                                                        billcounter = 0
                                                    End If
                                                    If consolidated = "separate" Then
                                                        ' GetRadBillDetails is keyed by patient type, the
                                                        ' fixed value A, billcounter, hospital and this
                                                        ' row's bmc_slno; the consolidated lookup uses
                                                        ' patient, bmc_slno and hospital. Each returned line
                                                        ' becomes its own entry.
                                                        radbilldetails = New PortalUserBLL().GetRadBillDetails(PatientType, "A", billcounter, drrr("mh_code").ToString(), drrr("bmc_slno"))
                                                    Else
                                                        radbilldetails = New PortalUserBLL().GetconsolidatedRadBillDetails(getpatid.ToString(), drrr("bmc_slno"), drrr("mh_code").ToString())

                                                    End If
                                                    If Not IsNothing(radbilldetails) Then
                                                        If radbilldetails.Rows.Count > 0 Then
                                                            Dim drrad As DataRow
                                                            For Each drrad In radbilldetails.Rows
                                                                Dim labdetails As LabResultDetails = New LabResultDetails
                                                                Dim objdoctorfavdtl As RecentDoctorList = New RecentDoctorList
                                                                ' Radiology links point at
                                                                ' RadiologyResultPrintPreview and carry that line's
                                                                ' bmc_slno and bmc_cnt as plain text, with HoCode
                                                                ' taken from the outer row. For example, a row with
                                                                ' two lines gives two entries that share bill
                                                                ' number, date and doctor but differ in BmcSlno or
                                                                ' BmcCnt.
                                                                pdfBuilderLink = vr_baseurl & "/Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreviewAPI&PrintStat=N&IsPasswordProtect=" + vr_issetpass + "&ptno=" + getpatid
                                                                pdfBuilderLink = pdfBuilderLink & "&BmcSlno=" + drrad("bmc_slno").ToString()
                                                                pdfBuilderLink = pdfBuilderLink & "&BmcCnt=" + drrad("bmc_cnt").ToString()
                                                                pdfBuilderLink = pdfBuilderLink & "&HoCode=" + drrr("mh_code").ToString()
                                                                ' Bill, date, type and doctor fields still come from
                                                                ' the outer result row drrr, not from the bill line
                                                                ' drrad.
                                                                labdetails.billNo = (drrr("BM_NO") & "").Trim
                                                                labdetails.visitDate = (drrr("BMD_DATE") & "").Trim
                                                                labdetails.type = (drrr("type") & "").Trim
                                                                labdetails.pdfBuilderLink = pdfBuilderLink

                                                                labdetails.doctorDetails.doctorCode = (drrr("DO_CODE") & "").Trim
                                                                labdetails.doctorDetails.doctorName = (drrr("DOC_NAME") & "").Trim
                                                                labdetails.doctorDetails.doctorShortName = (drrr("DOC_ALIAS") & "").Trim
                                                                labdetails.doctorDetails.description = (drrr("DOC_QUAL") & "").Trim
                                                                If Not IsDBNull(drrr("doc_imagepath")) Then
                                                                    labdetails.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                                    labdetails.doctorDetails.dpUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                                Else
                                                                    labdetails.doctorDetails.dpThumbUrl = ""
                                                                    labdetails.doctorDetails.dpUrl = ""
                                                                End If


                                                                labdetails.doctorDetails.rating = (drrr("don_avgreview") & "").Trim()
                                                                labdetails.doctorDetails.reviewCount = (drrr("don_reviewtotcount") & "").Trim()

                                                                labdetails.doctorDetails.hospitalCode = (drrr("MH_CODE") & "").Trim
                                                                labdetails.doctorDetails.hospitalName = (drrr("MHC_DESC") & "").Trim
                                                                labdetails.doctorDetails.hospitalAddress = (drrr("MHC_ADD1") & "").Trim
                                                                labdetails.doctorDetails.hospitalIconUrl = ""

                                                                labdetails.doctorDetails.departmentCode = (drrr("DP_CODE") & "").Trim
                                                                labdetails.doctorDetails.departmentName = (drrr("SPC_DESC") & "").Trim
                                                                If Not IsDBNull(drrr("SAC_DESC")) Then

                                                                    labdetails.doctorDetails.doctorSalutation = (drrr("SAC_DESC") & "").Trim
                                                                Else
                                                                    labdetails.doctorDetails.doctorSalutation = ""
                                                                End If
                                                                ' A radiology row whose lookup returns Nothing or no
                                                                ' lines adds no entry at all, whereas a lab row
                                                                ' always adds one.
                                                                lablst.results.Add(labdetails)
                                                            Next
                                                        End If
                                                        ' In the all context, radiology rows do not set
                                                        ' result.success; the assignment after the loop
                                                        ' covers it.
                                                        If labreq.startDate <> "" Then
                                                            result.data.startDate = labreq.startDate
                                                            result.data.endDate = dsdt.ToString("yyyy-MM-dd")
                                                        Else
                                                            result.data.startDate = ""
                                                            result.data.endDate = ""
                                                        End If
                                                    End If
                                                End If
                                            ElseIf labreq.context = "lab_result" Then
                                                ' Same lab handling as in the all branch, so a
                                                ' change to one copy needs the same change in the
                                                ' other.
                                                If drrr("type") = "lab_result" Then
                                                    If drrr("TSC_TESTOUTSIDE").ToString() = "Y" Then
                                                        pdfBuilderLink = ""
                                                        If consolidated = "separate" Then
                                                            labbilldetails = New PortalUserBLL().GetOutsideLabBillDetails(drrr("BM_NO").ToString(), drrr("BMD_DATE").ToString(), getpatid.ToString(), drrr("PTC_NAME").ToString(), drrr("mh_code").ToString(), "", "", "", "")
                                                        Else
                                                            labbilldetails = Nothing
                                                        End If
                                                        If Not IsNothing(labbilldetails) Then
                                                            If labbilldetails.Rows.Count > 0 Then
                                                                pdfBuilderLink = getOutsideResultpath(imagepath, getpatid.ToString, labbilldetails.Rows(0)("BMC_SLNO"), labbilldetails.Rows(0)("BMC_CNT"), labbilldetails.Rows(0)("PD_CODE"), labbilldetails.Rows(0)("TSC_PDCODESUB"))
                                                            End If
                                                        End If
                                                    Else
                                                        If consolidated = "separate" Then
                                                            labbilldetails = New PortalUserBLL().GetLabBillDetails(drrr("BM_NO").ToString(), drrr("BMD_DATE").ToString(), getpatid.ToString(), drrr("PTC_NAME").ToString(), drrr("mh_code").ToString(), "", "", "", "")

                                                        Else
                                                            labbilldetails = New PortalUserBLL().GetconsolidatedLabBillDetails(getpatid.ToString(), drrr("BMC_SLNO").ToString(), drrr("mh_code").ToString())
                                                        End If

                                                        Prescriptioncodedr = ""
                                                        labbillslno = ""

                                                        If Not IsNothing(labbilldetails) Then
                                                            If labbilldetails.Rows.Count > 0 Then
                                                                For Each drr As DataRow In labbilldetails.Rows
                                                                    If Prescriptioncodedr <> "" Then
                                                                        Prescriptioncodedr = Prescriptioncodedr & "," & drr("PD_CODE")
                                                                    Else
                                                                        Prescriptioncodedr = drr("PD_CODE")
                                                                    End If
                                                                    If labbillslno <> "" Then
                                                                        labbillslno = labbillslno & "," & drr("BMC_SLNO")
                                                                    Else
                                                                        labbillslno = drr("BMC_SLNO")
                                                                    End If
                                                                Next
                                                            End If

                                                            If consolidated = "separate" Then
                                                                pdfBuilderLink = vr_baseurl & "/Labresult/ResultPrintPreview.aspx?Page=APIResultPreview&Pdcode=" & objgetminutes.GetEncriptData(Prescriptioncodedr, "A") & "&BmcSlno=" & objgetminutes.GetEncriptData(labbillslno, "A") & "&PrintStat=N&Mode=P&HoCode=" & drrr("mh_code") & "&IsPasswordProtect=" & vr_issetpass & "&ptno=" & getpatid
                                                            Else
                                                                pdfBuilderLink = vr_baseurl & "/Labresult/ResultPrintPreview.aspx?Page=APICombinedPrint&Pdcode=" & objgetminutes.GetEncriptData(Prescriptioncodedr, "A") & "&BmcSlno=" & objgetminutes.GetEncriptData(labbillslno, "A") & "&PrintStat=N&Mode=P&HoCode=" & drrr("mh_code") & "&IsPasswordProtect=" & vr_issetpass & "&ptno=" & getpatid
                                                            End If
                                                        End If
                                                    End If
                                                    Dim labdetails As LabResultDetails = New LabResultDetails
                                                    Dim objdoctorfavdtl As RecentDoctorList = New RecentDoctorList

                                                    result.success = True
                                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                                    result.message = ""

                                                    labdetails.billNo = (drrr("BM_NO") & "").Trim
                                                    labdetails.visitDate = (drrr("BMD_DATE") & "").Trim
                                                    labdetails.type = (drrr("type") & "").Trim
                                                    labdetails.pdfBuilderLink = pdfBuilderLink

                                                    labdetails.doctorDetails.doctorCode = (drrr("DO_CODE") & "").Trim
                                                    labdetails.doctorDetails.doctorName = (drrr("DOC_NAME") & "").Trim
                                                    labdetails.doctorDetails.doctorShortName = (drrr("DOC_ALIAS") & "").Trim
                                                    labdetails.doctorDetails.description = (drrr("DOC_QUAL") & "").Trim
                                                    If Not IsDBNull(drrr("doc_imagepath")) Then
                                                        labdetails.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                        labdetails.doctorDetails.dpUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                    Else
                                                        labdetails.doctorDetails.dpThumbUrl = ""
                                                        labdetails.doctorDetails.dpUrl = ""
                                                    End If

                                                    labdetails.doctorDetails.rating = (drrr("don_avgreview") & "").Trim()
                                                    labdetails.doctorDetails.reviewCount = (drrr("don_reviewtotcount") & "").Trim()

                                                    labdetails.doctorDetails.hospitalCode = (drrr("MH_CODE") & "").Trim
                                                    labdetails.doctorDetails.hospitalName = (drrr("MHC_DESC") & "").Trim
                                                    labdetails.doctorDetails.hospitalAddress = (drrr("MHC_ADD1") & "").Trim
                                                    labdetails.doctorDetails.hospitalIconUrl = ""

                                                    labdetails.doctorDetails.departmentCode = (drrr("DP_CODE") & "").Trim
                                                    labdetails.doctorDetails.departmentName = (drrr("SPC_DESC") & "").Trim
                                                    If Not IsDBNull(drrr("SAC_DESC")) Then

                                                        labdetails.doctorDetails.doctorSalutation = (drrr("SAC_DESC") & "").Trim
                                                    Else
                                                        labdetails.doctorDetails.doctorSalutation = ""
                                                    End If
                                                    lablst.results.Add(labdetails)
                                                    If labreq.startDate <> "" Then
                                                        result.data.startDate = labreq.startDate
                                                        result.data.endDate = dsdt.ToString("yyyy-MM-dd")
                                                    Else
                                                        result.data.startDate = ""
                                                        result.data.endDate = ""
                                                    End If
                                                End If
                                            ElseIf labreq.context = "radiology" Then
                                                'Validation For External Patients Type[A]
                                                If getpatid.Trim.Length = 0 Then
                                                    PatientType = "A"
                                                Else
                                                    PatientType = getpatid
                                                End If

                                                If auth.Trim.Length = 0 Then
                                                    billcounter = 0
                                                End If
                                                ' Same radiology handling as in the all branch,
                                                ' except that success is set inside the per-line
                                                ' loop; keep both copies in step.
                                                If drrr("type") = "radiology" Then
                                                    If consolidated = "separate" Then
                                                        radbilldetails = New PortalUserBLL().GetRadBillDetails(PatientType, "A", billcounter, drrr("mh_code").ToString(), drrr("bmc_slno"))
                                                    Else
                                                        radbilldetails = New PortalUserBLL().GetconsolidatedRadBillDetails(getpatid.ToString(), drrr("bmc_slno"), drrr("mh_code").ToString())

                                                    End If
                                                    If Not IsNothing(radbilldetails) Then
                                                        If radbilldetails.Rows.Count > 0 Then
                                                            Dim drrad As DataRow
                                                            For Each drrad In radbilldetails.Rows
                                                                Dim labdetails As LabResultDetails = New LabResultDetails
                                                                result.success = True
                                                                result.apiVersion = AssemblyInfo.GetVersionNumber()
                                                                result.message = ""

                                                                labdetails.billNo = (drrr("BM_NO") & "").Trim
                                                                labdetails.visitDate = (drrr("BMD_DATE") & "").Trim
                                                                labdetails.type = (drrr("type") & "").Trim
                                                                pdfBuilderLink = vr_baseurl & "/Radiology/RadiologyResultPrintPreview.aspx?Page=ResultPreviewAPI&PrintStat=N&IsPasswordProtect=" + vr_issetpass + "&ptno=" + getpatid
                                                                pdfBuilderLink = pdfBuilderLink & "&BmcSlno=" + drrad("bmc_slno").ToString()
                                                                pdfBuilderLink = pdfBuilderLink & "&BmcCnt=" + drrad("bmc_cnt").ToString()
                                                                pdfBuilderLink = pdfBuilderLink & "&HoCode=" + drrr("mh_code").ToString()
                                                                labdetails.pdfBuilderLink = pdfBuilderLink

                                                                labdetails.doctorDetails.doctorCode = (drrr("DO_CODE") & "").Trim
                                                                labdetails.doctorDetails.doctorName = (drrr("DOC_NAME") & "").Trim
                                                                labdetails.doctorDetails.doctorShortName = (drrr("DOC_ALIAS") & "").Trim
                                                                labdetails.doctorDetails.description = (drrr("DOC_QUAL") & "").Trim
                                                                If Not IsDBNull(drrr("doc_imagepath")) Then
                                                                    labdetails.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                                    labdetails.doctorDetails.dpUrl = getdoctorpath(imagepath, labdetails.doctorDetails.doctorCode) + (drrr("DOC_IMAGEPATH") & "").Trim()
                                                                Else
                                                                    labdetails.doctorDetails.dpThumbUrl = ""
                                                                    labdetails.doctorDetails.dpUrl = ""
                                                                End If

                                                                labdetails.doctorDetails.rating = (drrr("don_avgreview") & "").Trim()
                                                                labdetails.doctorDetails.reviewCount = (drrr("don_reviewtotcount") & "").Trim()

                                                                labdetails.doctorDetails.hospitalCode = (drrr("MH_CODE") & "").Trim
                                                                labdetails.doctorDetails.hospitalName = (drrr("MHC_DESC") & "").Trim
                                                                labdetails.doctorDetails.hospitalAddress = (drrr("MHC_ADD1") & "").Trim
                                                                labdetails.doctorDetails.hospitalIconUrl = ""

                                                                labdetails.doctorDetails.departmentCode = (drrr("DP_CODE") & "").Trim
                                                                labdetails.doctorDetails.departmentName = (drrr("SPC_DESC") & "").Trim
                                                                If Not IsDBNull(drrr("SAC_DESC")) Then

                                                                    labdetails.doctorDetails.doctorSalutation = (drrr("SAC_DESC") & "").Trim
                                                                Else
                                                                    labdetails.doctorDetails.doctorSalutation = ""
                                                                End If
                                                                lablst.results.Add(labdetails)
                                                            Next
                                                        End If
                                                        If labreq.startDate <> "" Then
                                                            result.data.startDate = labreq.startDate
                                                            result.data.endDate = dsdt.ToString("yyyy-MM-dd")
                                                        Else
                                                            result.data.startDate = ""
                                                            result.data.endDate = ""
                                                        End If
                                                    End If
                                                End If


                                            End If

                                        Next

                                        ' Reached whenever the query returned rows, whatever
                                        ' number of entries the context filter kept. errorinfo is
                                        ' cleared on every success path, which is why the catch
                                        ' block recreates it when needed.
                                        result.success = True
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.message = ""
                                        result.errorinfo = Nothing
                                        result.data.results = lablst.results
                                    Else
                                        result.success = True
                                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                                        result.message = ""
                                        result.errorinfo = Nothing
                                        result.data.results = lablst.results
                                    End If
                                Else
                                    ' The result query returned Nothing; the reply is success with
                                    ' the empty list.
                                    result.success = True
                                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                                    result.message = ""
                                    result.errorinfo = Nothing
                                    result.data.results = lablst.results
                                End If
                            Else
                                ' The patient number was blank, so no query ran and the reply is
                                ' success with the empty list.
                                result.success = True
                                result.apiVersion = AssemblyInfo.GetVersionNumber()
                                result.message = ""
                                result.errorinfo = Nothing
                                result.data.results = lablst.results
                            End If
                        Else
                            ' VerifyUserId returned no rows for this UserId and userToken pair.
                            ' Like the two 101 branches below, this one does not return at once,
                            ' so it still reaches the transaction log.
                            result.errorinfo.code = 101
                            result.errorinfo.message = "Authentication Failed"
                            result.apiVersion = AssemblyInfo.GetVersionNumber()
                            result.success = False
                            result.data = Nothing
                        End If
                    Else
                        ' The userToken header did not pass VerifyAppToken with the UserToken
                        ' type.
                        result.errorinfo.code = 101
                        result.errorinfo.message = "Authentication Failed"
                        result.apiVersion = AssemblyInfo.GetVersionNumber()
                        result.success = False
                        result.data = Nothing
                    End If
                Else
                    ' The app-token did not pass VerifyAppToken with the AppToken type.
                    result.errorinfo.code = 101
                    result.errorinfo.message = "Authentication Failed"
                    result.apiVersion = AssemblyInfo.GetVersionNumber()
                    result.success = False
                    result.data = Nothing
                End If
            Else
                result.errorinfo.code = 101
                result.errorinfo.message = "Authentication Failed"
                result.apiVersion = AssemblyInfo.GetVersionNumber()
                result.success = False
                result.data = Nothing
            End If

            ' Reached by the success paths and by the 101 failures that do not return early. The
            ' blank app-token 101, the 102 answers and exceptions skip this log.
            Dim itemslist As New MobappTransactionLog
            itemslist.APINAME = "GetLabResults"
            itemslist.DESCRIPTION = "/v1/patient/lab_results"
            ' doctorCode and hospitalCode are logged as sent, so an empty hospitalCode is logged
            ' empty even when the default hospital was used for the settings lookup.
            itemslist.DO_CODE = labreq.doctorCode
            itemslist.MH_CODE = labreq.hospitalCode
            Dim jsonStringwrite As String
            ' Every request header is stored as one JSON object keyed by header name, with the
            ' app-token and userToken values masked. AllKeys
            ' holds each name once, so ToDictionary does not meet duplicate keys. Repeated headers
            ' come through as one comma-joined value.
            jsonStringwrite = JsonConvert.SerializeObject(httpRequestProperty.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "app-token", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", httpRequestProperty.Headers(k))))
            itemslist.headerData = jsonStringwrite
            ' If writing this log throws, the catch below replaces an otherwise complete answer
            ' with 500.
            MobileapptransactioLog(itemslist)
            Return result

        Catch ex As Exception
            ' The log line holds the method name, message, raw URL and source, but no stack trace.
            objgetminutes.AddToLogFile("method name : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , exception name: " + ex.Message + " exception path : " + HttpContext.Current.Request.RawUrl + " exception source : " + ex.Source, Nothing, "", "")
            ' Every exception maps to the same code 500 with no detail. Missing rows and failed
            ' lookups all look alike to the client and can only be told apart from the log file.
            If result.errorinfo Is Nothing Then result.errorinfo = New ErrorInfo
            result.errorinfo.code = 500
            result.errorinfo.message = "Internal Server Error"
            result.apiVersion = AssemblyInfo.GetVersionNumber()
            result.success = False
            ' data is dropped, so entries built before the exception never reach the client.
            result.data = Nothing
            Return result
        End Try

    End Function

#End Region


End Class
End Namespace

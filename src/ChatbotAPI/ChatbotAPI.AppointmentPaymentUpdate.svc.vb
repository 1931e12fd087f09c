Imports System
Imports System.Data
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace ChatbotAPI
Partial Public Class ChatbotAPI
    Implements IChatbotAPI
    ''' <summary>
    ''' Finalises a booking after payment. It reads the hospital's portal settings and OP counter,
    ''' then loads the booking in token or slot mode. It may re-derive the fees from the patient's
    ''' fee rows, and builds a receipt master with numbered detail lines when money was taken. It
    ''' passes everything with a normalised status to UpdateAppointmentStatus and maps the result
    ''' into an AppointmentConfirm. Error exits set success False and carry either an errorinfo code
    ''' (102 or 504) or a message.
    ''' </summary>
    Private Function UpdateAppointment_Token(ByVal BookingSlno As String, ByVal DoctorCode As String, HospitalCode As String, ByVal Amount As String, ByVal TransactionID As String, ByVal ResponseString As String, ByVal Status As String, Optional ByVal PatientMobile As String = "", Optional ByVal PatientEmail As String = "", Optional CallFrom As String = "", Optional RegistrationFee As Double = 0.0, Optional ConsutltationFee As Double = 0.0, Optional BookingFee As Double = 0.0) As AppointmentConfirm
        Dim objresp As New AppointmentConfirm
        Dim objconfirm As New ConfirmRequest
        Dim a As New GenFunction

        Try
            Dim appDetail As New Cylaza.Sysatro.CAS.Core.PortalAppointmnetDTO
            Dim WebUserBL As New Cylaza.Sysatro.CAS.Domain.PortalUserBLL
            Dim advCode As String = ""
            Dim advAmt As Double = 0.0
            ' consultFee and regFee are Strings that hold "0" here. With VB's loose conversion
            ' they still add and compare as numbers below, so advAmt 100 + consultFee "250" +
            ' regFee "50" evaluates to 400 at the receipt test.
            Dim consultFee As String = Val(0.0)
            Dim conCode As String = ""
            Dim consultDisp As Double = 0.0
            Dim regFee As String = Val(0.0)
            Dim regCode As String = ""
            Dim DtPortal As DataTable
            Dim setting As String = ""
            Dim BlCode As String = ""
            Dim dtCounter As New DataTable
            Dim Sessioncode As String = ""
            ' Stays "N" unless the CN fee row's eighth FeesColumn field is "F". When it is "Y", no
            ' receipt is built and ADCCONSULTFEE is forced to "N".
            Dim IsTeleConsult As String = "N"
            Dim IsPayGateWay As String = "N"
            Dim DefaultBkCode As String = ""
            Dim SessionDesc As String = ""
            Dim clsSettings As New CAS.Domain.SettingsBLL

            Dim PortalSettings As New CAS.Domain.PortalUserBLL
            Try
                ' Only row 0 of the portal settings is read. Its counter code (setting) later
                ' selects the billing code from the OP counter table, and its default user code is
                ' stamped on every receipt line.
                DtPortal = PortalSettings.GetPortalSettings(HospitalCode.Trim)
                If Not IsNothing(DtPortal) Then
                    If DtPortal.Rows.Count > 0 Then
                        setting = DtPortal.Rows(0)("PSC_OPCNTRCODE")
                        IsPayGateWay = DtPortal.Rows(0)("PSC_PAYGATEWAY")
                        DefaultBkCode = DtPortal.Rows(0)("PSC_DEFBKCCODE") & ""
                    End If
                    Dim DistinctRcpts = New DataView(DtPortal).ToTable(True, "PSC_ADVCODE", "PSC_CONCODE", "PSC_REGCODE")
                    dtCounter = DistinctRcpts

                    ' These portal-level codes and fees are the defaults. They survive unchanged
                    ' unless CallFrom is non-empty and the patient's fee rows replace them further
                    ' down.
                    If DtPortal.Rows.Count > 0 AndAlso Not IsDBNull(DtPortal.Rows(0)("PSC_ADVCODE")) Then
                        advCode = DtPortal.Rows(0)("PSC_ADVCODE")
                        advAmt = Val(DtPortal.Rows(0)("PSN_ADVFEE"))
                    End If
                    If DtPortal.Rows.Count > 0 AndAlso Not IsDBNull(DtPortal.Rows(0)("PSC_CONCODE")) Then
                        conCode = DtPortal.Rows(0)("PSC_CONCODE")
                        consultFee = Val(DtPortal.Rows(0)("PSN_CONFEE"))
                    End If
                    If DtPortal.Rows.Count > 0 AndAlso Not IsDBNull(DtPortal.Rows(0)("PSC_REGCODE")) Then
                        regCode = DtPortal.Rows(0)("PSC_REGCODE")
                        regFee = Val(DtPortal.Rows(0)("PSN_REGFEE"))
                    End If

                End If

                ' This validation runs after the reads above. A Nothing table skipped that block
                ' entirely and ends here with 504, and an empty table also returns 504.
                If Not IsNothing(DtPortal) Then
                    If DtPortal.Rows.Count > 0 Then
                        appDetail.UserCode = DtPortal.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        ' Row 0 exists but PSC_DEFPORTALUSCODE is blank or DBNull ("" after the &
                        ' ""), so the call stops with code 102 before any booking is touched.
                        If appDetail.UserCode.Length = 0 Then
                            objresp.success = False
                            objresp.message = Nothing
                            objresp.apiVersion = AssemblyInfo.GetVersionNumber
                            objresp.data = Nothing
                            objresp.errorinfo.code = 102
                            objresp.errorinfo.message = "Portal Usercode is not updated in Portal Settings."
                            Return objresp
                        End If
                    Else
                        objresp.success = False
                        objresp.message = Nothing
                        objresp.apiVersion = AssemblyInfo.GetVersionNumber
                        objresp.data = Nothing
                        objresp.errorinfo.code = 504
                        objresp.errorinfo.message = "Internal Server Error"
                        Return objresp
                    End If
                Else
                    objresp.success = False
                    objresp.message = Nothing
                    objresp.apiVersion = AssemblyInfo.GetVersionNumber
                    objresp.data = Nothing
                    objresp.errorinfo.code = 504
                    objresp.errorinfo.message = "Internal Server Error"
                    Return objresp
                End If

                Dim dtCount As DataTable
                ' Looks up the counter whose CN_CODE equals the portal counter code and takes its
                ' BL_CODE. If there is no match or BL_CODE is DBNull, BlCode stays "" and the
                ' receipt master gets an empty Blcode.
                dtCount = PortalSettings.GetOPCounters(HospitalCode.Trim)
                If Not IsNothing(dtCount) Then
                    If dtCount.Rows.Count > 0 Then
                        Dim Rows() As DataRow = dtCount.Select("[CN_CODE]='" & setting & "'")
                        If Rows.Count > 0 Then
                            If Not IsDBNull(Rows(0)("BL_CODE")) Then
                                BlCode = Rows(0)("BL_CODE")
                            End If
                        End If
                    End If
                End If


                Dim objSetting As CAS.Core.HospitalSettingsDto
                ' The hospital-wide appointment mode chooses the lookup flavour, "T" for token and
                ' "S" for slots. For any other mode dtAppInfo stays an empty new table and the
                ' code falls into "Unable to find the Appointment."
                objSetting = clsSettings.GetHospitalSettingsForApi()
                Dim dtAppInfo As New DataTable

                If objSetting.AppointmentMode = CAS.Core.HospitalSettingsDto.AppointmentModes.Token Then
                    ' CLng throws on a non-numeric BookingSlno. The inner handler logs and
                    ' rethrows it, and the outer handler turns it into a failure response with the
                    ' exception text.
                    dtAppInfo = New CAS.Domain.AppointmentBLL().GetAppointmentInfo(CLng(BookingSlno), HospitalCode.Trim, "", "T")
                ElseIf objSetting.AppointmentMode = CAS.Core.HospitalSettingsDto.AppointmentModes.Slots Then
                    dtAppInfo = New CAS.Domain.AppointmentBLL().GetAppointmentInfo(CLng(BookingSlno), HospitalCode.Trim, "", "S")
                End If
                Dim intStimeto As String = ""
                If Not IsNothing(dtAppInfo) Then
                    If dtAppInfo.Rows.Count > 0 Then
                        ' TIMESLOT is rendered as 24-hour "HH:mm" with invariant culture, so a
                        ' 2:05 PM slot becomes "14:05". A DBNull slot leaves the response timeSlot
                        ' as "".
                        If Not IsDBNull(dtAppInfo.Rows(0)("TIMESLOT")) Then
                            Dim DtFull As DateTime = dtAppInfo.Rows(0)("TIMESLOT")
                            intStimeto = DtFull.ToString("HH:mm", System.Globalization.CultureInfo.InvariantCulture)

                        End If


                        ' If the booking row already carries an RPC_SLNO value, processing ends
                        ' here. The result of GetConfirmedAppointmentDetails is returned
                        ' unchanged, and no receipt, status update or response building below
                        ' runs.
                        If Not IsDBNull(dtAppInfo.Rows(0)("RPC_SLNO")) Then
                            Dim objFeebk = GetConfirmedAppointmentDetails(intStimeto, objconfirm.patientId, BookingSlno, DoctorCode, HospitalCode, Amount, TransactionID, ResponseString, Status, PatientMobile, PatientEmail, CallFrom, RegistrationFee, ConsutltationFee, BookingFee)
                            Return objFeebk
                        End If

                    Else
                        objresp.success = False
                        objresp.message = "Unable to find the Appointment."
                        objresp.apiVersion = AssemblyInfo.GetVersionNumber
                        objresp.data = Nothing
                        Return objresp
                    End If
                Else
                    objresp.success = False
                    objresp.message = "Unable to find the Appointment."
                    objresp.apiVersion = AssemblyInfo.GetVersionNumber
                    objresp.data = Nothing
                    Return objresp
                End If

                'Insert Into ReceiptMast And Detail Tables

                Dim rptDto As New Cylaza.Sysatro.CAS.Core.PortalReceiptMastDTO
                Dim lstDto As New List(Of Cylaza.Sysatro.CAS.Core.PortalReceiptDetlDTO)
                Dim CNDisc As Decimal
                Dim CNDiscPer As Double
                Dim dtFee1 As DataTable
                Dim PatientName As String = ""
                ' Fees are re-derived only when CallFrom is non-empty; otherwise the portal
                ' defaults read earlier stand.
                If Not CallFrom = "" Then
                    Dim pt As New CAS.Core.PatientDto
                    Dim ptbl As New CAS.Domain.PatientBLL
                    Dim c As New CAS.Core.Criteria

                    Dim AppFee As New CAS.Core.AppFeeCalcDTO

                    ' The patient is looked up by the booked patient number, or by "" when it is
                    ' DBNull. No match yields a blank PatientDto, so the fee lookup below still
                    ' runs with just the hospital code set.
                    c.Add("PtNo", "=", If(Not IsDBNull(dtAppInfo.Rows(0)("ApBk_PtNo")), dtAppInfo.Rows(0)("ApBk_PtNo"), ""), "")
                    pt = ptbl.Retrieve(c).ElementAtOrDefault(0)
                    If IsNothing(pt) Then
                        pt = New CAS.Core.PatientDto
                    End If

                    pt.MultiHospitalCode = HospitalCode
                    AppFee.RequiredDate = If(Not IsDBNull(dtAppInfo.Rows(0)("ApBk_AppDate")), dtAppInfo.Rows(0)("ApBk_AppDate"), "")
                    AppFee.Doctor = If(Not IsDBNull(dtAppInfo.Rows(0)("ApBk_DoctorCode")), dtAppInfo.Rows(0)("ApBk_DoctorCode"), "")
                    Sessioncode = If(Not IsDBNull(dtAppInfo.Rows(0)("ApBk_SessionCode")), dtAppInfo.Rows(0)("ApBk_SessionCode"), "")
                    SessionDesc = If(Not IsDBNull(dtAppInfo.Rows(0)("CSC_DESC")), dtAppInfo.Rows(0)("CSC_DESC"), "")
                    ' The fee rows are matched on TYP, and each type updates only its own code and
                    ' amount. If the table held two rows of the same TYP, the later one would
                    ' overwrite the earlier.
                    dtFee1 = New CAS.Domain.AppointmentBLL().GetFeesForPatient(pt, AppFee, "PATIENTPORTAL", "D")
                    If Not IsNothing(dtFee1) Then
                        If dtFee1.Rows.Count > 0 Then
                            For k As Integer = 0 To dtFee1.Rows.Count - 1
                                ' For an AD row the code comes from PD_CODE. The amount becomes
                                ' BookingFee only when the caller passed a positive value,
                                ' otherwise it keeps the portal PSN_ADVFEE. A DBNull PD_CODE
                                ' clears both, which later drops the AD detail line.
                                If dtFee1.Rows(k)("TYP") = "AD" Then
                                    If Not IsDBNull(dtFee1.Rows(k)("PD_CODE")) Then
                                        advCode = dtFee1.Rows(k)("PD_CODE")
                                        If BookingFee > 0 Then
                                            advAmt = BookingFee
                                        End If
                                    Else
                                        advCode = ""
                                        advAmt = 0
                                    End If
                                End If
                                If dtFee1.Rows(k)("TYP") = "CN" Then
                                    If Not IsDBNull(dtFee1.Rows(k)("PD_CODE")) Then
                                        conCode = dtFee1.Rows(k)("PD_CODE")

                                        ' FeesColumn is a comma list: field 0 is a base amount,
                                        ' field 1 a percentage, field 6 a type flag and field 7 a
                                        ' fixed amount. Blank numeric fields become "0". Fewer
                                        ' than two fields makes dc(1) throw, which ends in the
                                        ' outer failure response.
                                        Dim dc() As String = dtFee1.Rows(k)("FeesColumn").Split(",")

                                        If dc(0) = "" Then
                                            dc(0) = "0"
                                        End If
                                        If dc(1) = "" Then
                                            dc(1) = "0"
                                        End If
                                        If dc.Count = 8 Then
                                            If dc(7) = "" Then
                                                dc(7) = "0"
                                            End If
                                            ' A non-zero fixed amount takes priority. With FEE 500
                                            ' and dc(7) "50", CNDisc (the net after discount) is
                                            ' 450 and consultDisp is 50. CNDiscPer stays 0, so a
                                            ' caller's ConsutltationFee can still override the fee
                                            ' below.
                                            If dc(7) <> "0" Then
                                                CNDisc = Val(dtFee1.Rows(k)("FEE")) - Convert.ToDecimal(dc(7))
                                                consultDisp = FormatNumber(CStr(dc(7)), 2)
                                            Else
                                                ' Percentage path: with FEE 500, dc(0) "500" and
                                                ' dc(1) "10", the discount is 500*10/100 = 50. That
                                                ' gives CNDisc 450, CNDiscPer 10 and consultDisp 50.
                                                CNDisc = Val(dtFee1.Rows(k)("FEE")) - (Convert.ToDecimal(dc(0)) * Convert.ToDecimal(dc(1)) / 100)
                                                CNDiscPer = FormatNumber(CStr(dc(1)), 2)
                                                consultDisp = FormatNumber((Convert.ToDecimal(dc(0)) * Convert.ToDecimal(dc(1)) / 100), 2)
                                            End If
                                            If dc(6) = "F" Then
                                                IsTeleConsult = "Y"
                                            Else
                                                IsTeleConsult = "N"
                                            End If
                                        Else
                                            ' Lists without exactly eight fields always use the
                                            ' percentage formula and never look at the type flag,
                                            ' so IsTeleConsult keeps its prior value.
                                            CNDisc = Val(dtFee1.Rows(k)("FEE")) - (Convert.ToDecimal(dc(0)) * Convert.ToDecimal(dc(1)) / 100)
                                            CNDiscPer = FormatNumber(CStr(dc(1)), 2)
                                            consultDisp = FormatNumber((Convert.ToDecimal(dc(0)) * Convert.ToDecimal(dc(1)) / 100), 2)

                                        End If
                                        ' The caller's fee replaces both gross and net only when
                                        ' it is positive and no percentage discount applied. For
                                        ' example, ConsutltationFee 300 with CNDiscPer 0 gives
                                        ' consultFee "300" and CNDisc 300. The gross consultFee is
                                        ' otherwise not taken from the fee row; it keeps the
                                        ' portal value.
                                        If ConsutltationFee > 0 And CNDiscPer = 0 Then
                                            consultFee = ConsutltationFee
                                            CNDisc = ConsutltationFee
                                        End If
                                    Else
                                        conCode = ""
                                        consultFee = "0"

                                    End If
                                End If

                                ' For an RN row the code comes from PD_CODE, and RegistrationFee
                                ' replaces the portal amount only when positive. The detail line
                                ' built from it is tagged "RG".
                                If dtFee1.Rows(k)("TYP") = "RN" Then
                                    If Not IsDBNull(dtFee1.Rows(k)("PD_CODE")) Then
                                        regCode = dtFee1.Rows(k)("PD_CODE")
                                        If RegistrationFee > 0 Then
                                            regFee = RegistrationFee
                                        End If
                                    Else
                                        regCode = ""
                                        regFee = "0"
                                    End If
                                End If
                            Next
                        End If
                    End If


                End If

                ' A receipt is built only when the three fees sum above zero, the visit is not a
                ' teleconsult, and Amount parses (via Val) above zero. Fees of 100/"0"/"0" with
                ' Amount "100" build one. The same fees with Amount "0" or "abc" take the
                ' no-receipt branch.
                If Val(advAmt + consultFee + regFee) > 0 And IsTeleConsult = "N" And Val(Amount) > 0 Then


                    '?Master insert
                    With rptDto
                        .Blcode = BlCode
                        .CnCode = setting
                        ' An empty patient number marks a new patient, whose name comes from the
                        ' booking row instead of the patient master. RpcEnt records which case
                        ' applied, "V" or "N".
                        .PtNo = If(Not IsDBNull(dtAppInfo.Rows(0)("ApBk_PtNo")), dtAppInfo.Rows(0)("ApBk_PtNo"), "")
                        .Sacode = dtAppInfo.Rows(0)("ApBk_PtSalutationCode")
                        If .PtNo.Trim.Length > 0 Then
                            'Existing Patient
                            Dim pbll As New CAS.Domain.PatientBLL
                            Dim PtDet As DataTable
                            PtDet = pbll.GetPatientById(.PtNo, "", "", "", "")
                            If Not IsNothing(PtDet) Then
                                If PtDet.Rows.Count > 0 Then
                                    .Ptname = PtDet.Rows(0)("PTC_PTNAME")
                                    PatientName = .Ptname
                                    ' The patient master's email and mobile only fill values the
                                    ' caller left blank. The email is lower-cased and trimmed.
                                    If PatientEmail.Trim.Length = 0 Then
                                        PatientEmail = PtDet.Rows(0)("PTC_EMAIL").ToString.ToLower.Trim
                                    End If
                                    If PatientMobile.Trim.Length = 0 Then
                                        PatientMobile = PtDet.Rows(0)("PTC_MOBILE").ToString.Trim
                                    End If

                                End If
                            End If

                            .RpcEnt = "V"
                        Else
                            'new Patient
                            Dim DtSal As DataTable
                            Dim STbl As New CAS.Domain.SalutationBLL
                            Dim salutation = ""
                            DtSal = STbl.RetrieveAsDt
                            If Not IsNothing(DtSal) Then
                                ' The salutation alias is looked up by the booked salutation code
                                ' and stripped, together with its trailing space, from the booked
                                ' name. With alias "X", the name "X Y Z" becomes "Y Z". An unknown
                                ' code leaves salutation "", so only leading or trailing spaces
                                ' are trimmed.
                                If DtSal.Select("[SaCode]='" & .Sacode & "'").Count > 0 Then
                                    salutation = DtSal.Select("[SaCode]='" & .Sacode & "'")(0)("SaAlias")
                                End If
                            End If
                            .Ptname = dtAppInfo.Rows(0)("ApBk_PtName").ToString.Replace(salutation & " ", "").ToString.Trim()
                            PatientName = .Ptname
                            .RpcEnt = "N"
                        End If

                        ' Gross is the sum of the computed fees and the discount is the
                        ' consultation discount. Both net and card amounts are the Amount actually
                        ' paid, not gross minus discount.
                        .RPMGROAMT = Val(advAmt + consultFee + regFee)
                        .RPNDISAMT = Val(consultDisp)
                        .RPNNETAMT = Val(Amount)
                        .RPNCARD = Val(Amount)
                        .RpcCACR = "C"
                        .RpcType = "O"
                        .RPCPATIENT = "N"
                        ' The earlier checks guarantee DtPortal has a row with a non-empty
                        ' PSC_DEFPORTALUSCODE by this point.
                        .UserCode = DtPortal.Rows(0)("PSC_DEFPORTALUSCODE")
                        .MultiHospitalCode = HospitalCode
                        .DO_CODE = dtAppInfo.Rows(0)("ApBk_DoctorCode")

                        .BKC_CODE = DefaultBkCode

                        ' A detail line is added only when its fee has both a code and a positive
                        ' amount. The order AD, CN, RG here fixes the line numbers assigned below.
                        If advCode.Trim.Length > 0 And advAmt > 0 Then
                            Dim advDto As New Cylaza.Sysatro.CAS.Core.PortalReceiptDetlDTO
                            With advDto
                                .PD_CODE = advCode

                                .RPN_GROAMT = advAmt
                                .RPN_NETAMT = advAmt
                                .UserCode = DtPortal.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = HospitalCode.Trim
                                .DO_CODE = dtAppInfo.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "AD"
                            End With

                            lstDto.Add(advDto)
                        End If
                        ' consultFee is a String, and the comparison with 0 converts it to a
                        ' number, so "250" passes and "0" does not.
                        If conCode.Trim.Length > 0 And consultFee > 0 Then
                            Dim conDto As New Cylaza.Sysatro.CAS.Core.PortalReceiptDetlDTO
                            With conDto
                                .PD_CODE = conCode
                                .RPN_GROAMT = consultFee
                                .RPN_DISPER = CNDiscPer
                                .RPN_DISAMT = consultDisp
                                ' Consultation lines carry gross, percentage, discount and net
                                ' separately. In the 500 at 10% example that is 500, 10, 50 and
                                ' 450, with gross taken from consultFee.
                                .RPN_NETAMT = CNDisc
                                .UserCode = DtPortal.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = HospitalCode.Trim
                                .DO_CODE = dtAppInfo.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "CN"
                            End With
                            lstDto.Add(conDto)
                        End If
                        If Val(regFee) > 0 AndAlso regCode.Trim.Length > 0 Then
                            Dim regDto As New Cylaza.Sysatro.CAS.Core.PortalReceiptDetlDTO
                            With regDto
                                .PD_CODE = regCode
                                .RPN_GROAMT = regFee
                                .RPN_NETAMT = regFee
                                .UserCode = DtPortal.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = HospitalCode.Trim
                                .DO_CODE = dtAppInfo.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "RG"
                            End With
                            lstDto.Add(regDto)
                        End If

                        '?Detail insert
                        Dim idx As Integer = 1
                        ' RPC_CNT is numbered from 001 in list order, so a receipt with only
                        ' consultation and registration lines gets CN 001 and RG 002.
                        For Each detailDto As CAS.Core.PortalReceiptDetlDTO In lstDto
                            detailDto.RPC_CNT = idx.ToString("000")
                            idx += 1
                        Next
                        .LstDetlDto = lstDto
                    End With
                Else
                    ' With no money taken the receipt is Nothing, and UpdateAppointmentStatus gets
                    ' only the appointment data. The patient name and contact details are still
                    ' resolved the same way as in the receipt branch.
                    rptDto = Nothing
                    ' if pt is a existing one 

                    If dtAppInfo.Rows(0)("ApBk_PtNo").ToString.Length > 0 Then
                        Dim pbll As New CAS.Domain.PatientBLL
                        Dim PtDet As DataTable
                        PtDet = pbll.GetPatientById(dtAppInfo.Rows(0)("ApBk_PtNo").ToString, "", "", "", "")
                        If Not IsNothing(PtDet) Then
                            If PtDet.Rows.Count > 0 Then
                                PatientName = PtDet.Rows(0)("PTC_PTNAME")
                                If PatientEmail.Trim.Length = 0 Then
                                    PatientEmail = PtDet.Rows(0)("PTC_EMAIL").ToString.ToLower.Trim
                                End If
                                If PatientMobile.Trim.Length = 0 Then
                                    PatientMobile = PtDet.Rows(0)("PTC_MOBILE").ToString.Trim
                                End If

                            End If
                        End If
                    Else
                        Dim DtSal As DataTable
                        Dim STbl As New CAS.Domain.SalutationBLL
                        DtSal = STbl.RetrieveAsDt
                        Dim salute = ""
                        If Not IsNothing(DtSal) Then
                            If DtSal.Select("[SaCode]='" & dtAppInfo.Rows(0)("ApBk_PtSalutationCode") & "'").Count > 0 Then
                                salute = DtSal.Select("[SaCode]='" & dtAppInfo.Rows(0)("ApBk_PtSalutationCode") & "'")(0)("SaAlias")
                            End If
                        End If
                        PatientName = dtAppInfo.Rows(0)("ApBk_PtName").ToString.Replace(salute & " ", "").ToString.Trim()
                    End If

                End If
                '? Appointment start

                Dim ptmob As Object = If(IsDBNull(dtAppInfo.Rows(0)("ApBk_PtMobile")), "", dtAppInfo.Rows(0)("ApBk_PtMobile"))

                With appDetail
                    .ADCCANCEL = "N"
                    .BkSlno = BookingSlno
                    .MultiHospitalCode = HospitalCode.ToString.Trim()
                    .RefNumber = TransactionID.Trim().ToString()
                    .ResponseString = ResponseString.Trim()
                    a.ConvertToDate(dtAppInfo.Rows(0)("ApBk_CAppDate"), .AppDate, "dd/MM/yyyy")

                    ' ApBk_AppToken is converted with CInt and must be present. The same token
                    ' appears in the response and in bookingDisplayId.
                    .tokenNo = CInt(dtAppInfo.Rows(0)("ApBk_AppToken"))
                    If Not IsDBNull(dtAppInfo.Rows(0)("ApBk_AppFrom")) Then
                        .Fromdate = dtAppInfo.Rows(0)("ApBk_AppFrom")
                    Else
                        ' Date.MinValue stands for a booking with no ApBk_AppFrom value.
                        .Fromdate = Date.MinValue
                    End If

                    If PatientMobile.Length = 0 Then
                        .Mobile = ptmob.ToString
                    Else
                        .Mobile = PatientMobile
                    End If

                    .Email = PatientEmail
                    .PatientName = PatientName
                    .PatientNumber = If(Not IsDBNull(dtAppInfo.Rows(0)("ApBk_PtNo")), dtAppInfo.Rows(0)("ApBk_PtNo"), "")
                    .DoCode = dtAppInfo.Rows(0)("ApBk_DoctorCode")
                    ' ADCCONSULTFEE becomes "Y" for a positive consultation fee and is then forced
                    ' to "N" for a zero-amount success or a teleconsult. Otherwise it keeps the
                    ' DTO's initial value. With consultFee "250", Amount "0" and Status "Success"
                    ' the result is "N".
                    If consultFee > 0 Then .ADCCONSULTFEE = "Y"
                    ' This test runs before Status is normalised below, so it spells out the same
                    ' five success forms.
                    If Val(Amount) = 0 And (Status = "SUCCESS" Or Status = "Success" Or Status = "success" Or Status = "S" Or Status = "s") Then .ADCCONSULTFEE = "N"
                    If IsTeleConsult = "Y" Then .ADCCONSULTFEE = "N"
                End With

                Dim objAppShedUpdate As Object


                Dim Compcode As String = ""

                ' The five listed spellings of success and failure map to "S" and "F". Any other
                ' status text is passed on unchanged.
                If Status = "SUCCESS" Or Status = "Success" Or Status = "success" Or Status = "S" Or Status = "s" Then
                    Status = "S"
                ElseIf Status = "FAILURE" Or Status = "Failure" Or Status = "failure" Or Status = "F" Or Status = "f" Then
                    Status = "F"
                End If
                objAppShedUpdate = New Object()
                ' The update's return type decides the response. Boolean True builds the full
                ' booking response and Boolean False gives "Failed to book appointment.". Any
                ' other value is treated as success, with its text as the message.
                objAppShedUpdate = New CAS.Domain.PortalUserBLL().UpdateAppointmentStatus(appDetail, rptDto, Status)
                If TypeOf objAppShedUpdate Is Boolean Then
                    If objAppShedUpdate Then
                        Dim objHospSetting As New CAS.Core.HospitalSettingsDto
                        Dim ActionName As String = "PatientApp"
                        Dim ApiImagePath As String
                        objHospSetting = clsSettings.GetHospitalSettingsForApi()

                        ApiImagePath = (New CAS.Domain.PortalUserBLL().GetImagePath(ActionName))

                        Dim DtDoctorProfile As DataTable
                        Dim objWebUser As New CAS.Domain.PortalUserBLL

                        ' The doctor profile is fetched by the DoctorCode argument, not the
                        ' booking row's doctor, and fills doctorDetails below.
                        DtDoctorProfile = objWebUser.GetDoctorProfileForAPI(HospitalCode, DoctorCode)
                        objresp.success = True
                        objresp.apiVersion = AssemblyInfo.GetVersionNumber
                        objresp.message = "Appointment booked successfully."

                        objresp.data.sessionCode = Sessioncode
                        objresp.data.session = SessionDesc
                        objresp.data.tokenNo = appDetail.tokenNo
                        objresp.data.timeSlot = intStimeto
                        ' AppDate was filled from ApBk_CAppDate read as dd/MM/yyyy and is returned
                        ' here as yyyy-MM-dd.
                        objresp.data.appointmentDate = appDetail.AppDate.ToString("yyyy-MM-dd")
                        objresp.data.patientId = objconfirm.patientId
                        objresp.data.patientName = appDetail.PatientName
                        objresp.data.bookingId = BookingSlno

                        ' The display id joins booking number and token, so booking "1024" with
                        ' token 7 shows "1024-7".
                        objresp.data.bookingDisplayId = BookingSlno & "-" & appDetail.tokenNo

                        'append
                        objresp.data.consultFee = Val(consultFee)
                        objresp.data.bookingFee = advAmt
                        objresp.data.regFee = regFee

                        ' sumFee adds the fees as computed above, so "250" + 100 + "50" gives 400.
                        ' These values are reported even when no receipt was written, for example
                        ' for a teleconsult.
                        objresp.data.sumFee = Val(consultFee) + advAmt + Val(regFee)

                        ' The teleconsult block follows the booking row's ADC_TELECONSULT flag,
                        ' not the IsTeleConsult value derived from fees. The URL and provider come
                        ' from the TeleConsultMobileUrl and TeleConsultApp configuration keys.
                        If (dtAppInfo.Rows(0)("ADC_TELECONSULT") & "").Trim = "Y" Then
                            objresp.data.teleConsult = True
                            objresp.data.teleConsultUrl = a.GetConfiguration("TeleConsultMobileUrl")
                            objresp.data.teleConsultProvider = a.GetConfiguration("TeleConsultApp")
                            objresp.data.teleConsultId = (dtAppInfo.Rows(0)("ADC_TELECONSULTID") & "").Trim
                        Else
                            objresp.data.teleConsult = False
                        End If


                        If Not IsNothing(DtDoctorProfile) Then
                            If DtDoctorProfile.Rows.Count > 0 Then
                                ' Every pass writes into the same doctorDetails object, so with
                                ' several profile rows the last row's values are the ones
                                ' returned.
                                For i As Integer = 0 To DtDoctorProfile.Rows.Count - 1
                                    Dim objrec As RecentDoctorList = New RecentDoctorList
                                    objresp.data.doctorDetails.departmentCode = (DtDoctorProfile.Rows(i)("dp_code") & "").Trim
                                    objresp.data.doctorDetails.departmentName = (DtDoctorProfile.Rows(i)("dpc_desc") & "").Trim
                                    objresp.data.doctorDetails.doctorCode = (DtDoctorProfile.Rows(i)("do_code") & "").Trim
                                    objresp.data.doctorDetails.doctorName = (DtDoctorProfile.Rows(i)("doc_name") & "").Trim
                                    objresp.data.doctorDetails.doctorShortName = (DtDoctorProfile.Rows(i)("doc_alias") & "").Trim
                                    objresp.data.doctorDetails.description = (DtDoctorProfile.Rows(i)("doc_qual") & "").Trim
                                    objresp.data.doctorDetails.hospitalCode = (DtDoctorProfile.Rows(i)("hospitalCode") & "").Trim
                                    objresp.data.doctorDetails.hospitalName = (DtDoctorProfile.Rows(i)("hospitalName") & "").Trim
                                    objresp.data.doctorDetails.hospitalAddress = (DtDoctorProfile.Rows(i)("hospitalAddress") & "").Trim
                                    objresp.data.doctorDetails.rating = (DtDoctorProfile.Rows(i)("don_avgreview") & "").Trim
                                    objresp.data.doctorDetails.reviewCount = (DtDoctorProfile.Rows(i)("don_reviewtotcount") & "").Trim
                                    objresp.data.doctorDetails.hospitalLatitude = (DtDoctorProfile.Rows(i)("mhc_latitude") & "").Trim
                                    objresp.data.doctorDetails.hospitalLongitude = (DtDoctorProfile.Rows(i)("mhc_longitude") & "").Trim
                                    objresp.data.doctorDetails.hospitalRadius = (DtDoctorProfile.Rows(i)("mhc_radius") & "").Trim
                                    objresp.data.doctorDetails.hospitalIconUrl = (DtDoctorProfile.Rows(i)("MHC_IMagepath") & "").trim
                                Next
                            End If
                        End If

                        Return objresp
                    Else
                        objresp.success = False
                        objresp.message = "Failed to book appointment."
                        objresp.apiVersion = AssemblyInfo.GetVersionNumber
                        objresp.data = Nothing
                        Return objresp
                    End If
                Else
                    ' For a non-Boolean result only the message, bookingId and apiVersion are set;
                    ' the other data fields stay as created.
                    objresp.success = True
                    objresp.message = objAppShedUpdate.ToString
                    objresp.data.bookingId = BookingSlno
                    objresp.apiVersion = AssemblyInfo.GetVersionNumber
                    Return objresp
                End If

            Catch ex As Exception
                ' The inner handler logs the method name, message, request RawUrl and source, then
                ' rethrows. The outer handler therefore logs the same exception a second time
                ' before answering.
                Dim CurrentHttpContext = System.Web.HttpContext.Current
                Dim strPath As String = String.Concat("Method Name : ", System.Reflection.MethodInfo.GetCurrentMethod().Name, " , Exception Name: ", ex.Message, " Exception Path : ", CurrentHttpContext.Request.RawUrl, " Exception Source : ", ex.Source)
                a.AddToLogFile(strPath, ex, "", "")
                Throw
            End Try


        Catch ex As Exception
            ' Any exception, including the rethrown ones, ends here as success False with the
            ' exception message.
            Dim CurrentHttpContext = System.Web.HttpContext.Current
            Dim strPath As String = String.Concat("Method Name : ", System.Reflection.MethodInfo.GetCurrentMethod().Name, " , Exception Name: ", ex.Message, " Exception Path : ", CurrentHttpContext.Request.RawUrl, " Exception Source : ", ex.Source)
            a.AddToLogFile(strPath, ex, "", "")
            objresp.success = False
            objresp.message = ex.Message
            Return objresp

        End Try
    End Function


End Class

End Namespace

Option Strict Off
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Reflection
Imports System.IO
Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Data.OleDb
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Security.Cryptography
Imports Razorpay.Api
Imports Newtonsoft.Json

Namespace PatientAPI
Partial Public Class PatientAPI
    Implements IPatientAPI

#Region "methods"

#Region "Appointment"


''' <summary>
''' Records the result of a payment for a portal appointment and returns an AppointmentConfirm
''' describing the booking. It reads the hospital's portal settings and OP counters to get the
''' counter, bill code, gateway flag, default fee codes and portal user. It then loads the booking
''' in token or time-slot mode and, when CallFrom is given, recomputes the advice, consultation and
''' registration fees through GetFeesForPatient. If fees and a paid amount exist, it builds a
''' receipt with numbered detail lines and hands the appointment, the receipt (or Nothing) and a
''' normalized status to UpdateAppointmentStatus. A True result fills booking, fee, teleconsultation
''' and doctor details, and every failure comes back as success False rather than an exception.
''' </summary>
Private Function UpdateAppointment_Token(ByVal BookingSlno As String, ByVal DoctorCode As String, ByVal HospitalCode As String, ByVal Amount As String, ByVal TransactionID As String, _
                                ByVal ResponseString As String, ByVal Status As String, Optional ByVal PatientMobile As String = "", Optional ByVal PatientEmail As String = "", _
                                Optional ByVal CallFrom As String = "", Optional ByVal RegistrationFee As Double = 0, Optional ByVal ConsutltationFee As Double = 0, _
                                Optional ByVal BookingFee As Double = 0) As AppointmentConfirm

        ' objError is the single response object: every exit path, success or failure, fills and
        ' returns it. objfix is only read for memberId.
        Dim objError As New AppointmentConfirm
        Dim objfix As New ConfirmRequest
        Dim GenXpress As New GenFunction
        ' The inner Try only rethrows, so every exception ends in the outer Catch, which logs it
        ' and returns the exception message as a failed response.
        Try
            Dim ObjAppointmentDTO As New PortalAppointmnetDTO
            Dim objportaluserbll As New PortalUserBLL
            Dim Clinic_US As String = ""
            Dim Billcode As String = ""
            Dim AdviceFee As Double = 0
            ' These fees are held as strings, so "0" at first. They are turned back into numbers
            ' by Val or by numeric addition wherever they are summed or compared.
            Dim ConsultationFee As String = Convert.ToDouble(0)
            Dim RegistrationFees As String = Convert.ToDouble(0)
            Dim DiscPer As Double = 0
            Dim Consultdiscamt As New System.Data.DataTable
            Dim AdviceFeeCode As String = ""
            Dim ConsultationFeeCode As String = ""
            Dim RegistrationFeeCode As String = ""
            Dim ObjSettingsBLL As New SettingsBLL
            Dim SessionCode As String = ""
            Dim SessionDesc As String = ""
            ' Feecalc becomes "Y" only when the consultation fee breakdown flags "F"; that later
            ' suppresses the receipt and the consult-fee flag.
            Dim Feecalc As String = "N"
            Dim Paytmenabled As String = "N"
            Try
                Dim dt1 As New System.Data.DataTable
                ' The first settings row supplies the OP counter, the payment gateway flag, the
                ' default fee codes and amounts, and the default portal user used on every receipt
                ' line.
                dt1 = (New PortalUserBLL).GetPortalSettings(HospitalCode.Trim())
                If Not IsNothing(dt1) Then
                    If dt1.Rows.Count > 0 Then
                        Clinic_US = dt1.Rows(0)("PSC_OPCNTRCODE")
                        Paytmenabled = dt1.Rows(0)("PSC_PAYGATEWAY")
                    End If
                    Dim dv As DataView = New DataView(dt1)
                    Consultdiscamt = dv.ToTable(True, New String() {"PSC_ADVCODE", "PSC_CONCODE", "PSC_REGCODE"})
                    ' Each default fee code and amount is taken only when its code column is not
                    ' DBNull; Val turns a null or non-numeric amount into 0.
                    If dt1.Rows.Count > 0 AndAlso Not IsDBNull(dt1.Rows(0)("PSC_ADVCODE")) Then
                        AdviceFeeCode = dt1.Rows(0)("PSC_ADVCODE")
                        AdviceFee = Val(dt1.Rows(0)("PSN_ADVFEE"))
                    End If
                    If dt1.Rows.Count > 0 AndAlso Not IsDBNull(dt1.Rows(0)("PSC_CONCODE")) Then
                        ConsultationFeeCode = dt1.Rows(0)("PSC_CONCODE")
                        ConsultationFee = Val(dt1.Rows(0)("PSN_CONFEE"))
                    End If
                    If dt1.Rows.Count > 0 AndAlso Not IsDBNull(dt1.Rows(0)("PSC_REGCODE")) Then
                        RegistrationFeeCode = dt1.Rows(0)("PSC_REGCODE")
                        RegistrationFees = Val(dt1.Rows(0)("PSN_REGFEE"))
                    End If
                End If
                If Not IsNothing(dt1) Then
                    If dt1.Rows.Count > 0 Then
                        ' Appending "" turns a DBNull user code into an empty string, so a missing
                        ' value reaches the code 102 check below instead of throwing.
                        ObjAppointmentDTO.UserCode = dt1.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                        If ObjAppointmentDTO.UserCode.Length = 0 Then
                            objError.success = False
                            objError.message = Nothing
                            objError.apiVersion = AssemblyInfo.GetVersionNumber
                            objError.data = Nothing
                            objError.errorinfo.code = 102
                            objError.errorinfo.message = "Portal Usercode is not updated in Portal Settings."
                            Return objError
                        End If

                    Else
                        ' No settings row for the hospital, or a Nothing table, stops processing
                        ' with code 504 before any booking data is read.
                        objError.success = False
                        objError.message = Nothing
                        objError.apiVersion = AssemblyInfo.GetVersionNumber
                        objError.data = Nothing
                        objError.errorinfo.code = 504
                        objError.errorinfo.message = "Internal Server Error"
                        Return objError

                    End If
                Else
                    objError.success = False
                    objError.message = Nothing
                    objError.apiVersion = AssemblyInfo.GetVersionNumber
                    objError.data = Nothing
                    objError.errorinfo.code = 504
                    objError.errorinfo.message = "Internal Server Error"
                    Return objError
                End If
                Dim Paycntrdt As System.Data.DataTable
                Paycntrdt = (New PortalUserBLL).GetOPCounters(HospitalCode.Trim())
                If Not IsNothing(Paycntrdt) Then
                    If Paycntrdt.Rows.Count > 0 Then
                        ' The bill code comes from the counter whose CN_CODE matches the portal
                        ' counter. If nothing matches, Billcode stays empty and the receipt is
                        ' still built with it.
                        Dim pcntrrow() As DataRow = Paycntrdt.Select("[CN_CODE]='" & Clinic_US & "'")
                        If pcntrrow.Count > 0 Then
                            If Not IsDBNull(pcntrrow(0)("BL_CODE")) Then
                                Billcode = pcntrrow(0)("BL_CODE")
                            End If
                        End If
                    End If
                End If

                Dim hosdt As New HospitalSettingsDto
                Dim Tokendt As New System.Data.DataTable
                Dim timeslot As String = ""
                Dim docname As String = ""
                hosdt = ObjSettingsBLL.GetHospitalSettingsForApi()
                ' The lookup flag follows the hospital's appointment mode: "T" for token and "S"
                ' for time slot. For any other mode, Tokendt stays an empty new table and the
                ' caller gets "Unable to find the Appointment."
                Select Case hosdt.AppointmentMode
                    Case HospitalSettingsDto.AppointmentModes.Token
                        Tokendt = (New AppointmentBLL).GetAppointmentInfo(CLng(BookingSlno), HospitalCode.Trim(), "", "T")
                    Case HospitalSettingsDto.AppointmentModes.TimeSlot
                        Tokendt = (New AppointmentBLL).GetAppointmentInfo(CLng(BookingSlno), HospitalCode.Trim(), "", "S")
                End Select
                If Not IsNothing(Tokendt) Then
                    If Tokendt.Rows.Count > 0 Then
                        If Not IsDBNull(Tokendt.Rows(0)("TIMESLOT")) Then
                            ' The slot time is formatted as 24-hour HH:mm with the invariant
                            ' culture, so 2:30 PM becomes "14:30". It stays empty when the booking
                            ' has no slot.
                            timeslot = CType(Tokendt.Rows(0)("TIMESLOT"), DateTime).ToString("HH:mm", CultureInfo.InvariantCulture())
                        End If
                        ' When the booking row already carries RPC_SLNO, the method returns
                        ' GetConfirmedAppointmentDetails with the same inputs. Nothing below runs,
                        ' so no second status update or receipt is made.
                        If Not IsDBNull(Tokendt.Rows(0)("RPC_SLNO")) Then
                            Return GetConfirmedAppointmentDetails(timeslot, objfix.memberId, BookingSlno, DoctorCode, HospitalCode, Amount, TransactionID, ResponseString, _
                        Status, PatientMobile, PatientEmail, CallFrom, RegistrationFee, ConsutltationFee, BookingFee)
                        End If

                    Else
                        objError.success = False
                        objError.message = "Unable to find the Appointment."
                        objError.apiVersion = AssemblyInfo.GetVersionNumber
                        objError.data = Nothing
                        Return objError
                    End If
                Else
                    objError.success = False
                    objError.message = "Unable to find the Appointment."
                    objError.apiVersion = AssemblyInfo.GetVersionNumber
                    objError.data = Nothing
                    Return objError
                End If

                Dim objrc As New PortalReceiptMastDTO
                Dim objrcdtl As New List(Of PortalReceiptDetlDTO)
                Dim Discamt As Decimal
                Dim Discper_disc As Double
                ' The fees are recalculated only when CallFrom is non-empty. Otherwise the
                ' portal-setting defaults read above are used unchanged.
                If CallFrom <> "" Then
                    Dim objpatient As New PatientDto
                    Dim ObjPatientMasterBLL As New PatientBLL
                    Dim crpt As New Criteria
                    Dim objappfee As New AppFeeCalcDTO
                    Dim Feesdt As System.Data.DataTable
                    ' The patient is looked up by the booked patient number. An unregistered
                    ' booking yields no match, and a blank PatientDto is used so the fee lookup
                    ' still runs.
                    crpt.Add("PtNo", "=", If(Not IsDBNull(Tokendt.Rows(0)("ApBk_PtNo")), Tokendt.Rows(0)("ApBk_PtNo"), ""), "")
                    objpatient = ObjPatientMasterBLL.Retrieve(crpt).ElementAtOrDefault(0)
                    If IsNothing(objpatient) Then
                        objpatient = New PatientDto
                    End If
                    objpatient.MultiHospitalCode = HospitalCode

                    objappfee.RequiredDate = If(Not IsDBNull(Tokendt.Rows(0)("ApBk_AppDate")), Tokendt.Rows(0)("ApBk_AppDate"), "")
                    objappfee.Doctor = If(Not IsDBNull(Tokendt.Rows(0)("ApBk_DoctorCode")), Tokendt.Rows(0)("ApBk_DoctorCode"), "")
                    SessionCode = If(Not IsDBNull(Tokendt.Rows(0)("ApBk_SessionCode")), Tokendt.Rows(0)("ApBk_SessionCode"), "")
                    SessionDesc = If(Not IsDBNull(Tokendt.Rows(0)("CSC_DESC")), Tokendt.Rows(0)("CSC_DESC"), "")
                    ' Each returned row is one fee type: "AD" advice, "CN" consultation, "RN"
                    ' registration. A row with a null PD_CODE clears that fee's code and amount.
                    Feesdt = (New AppointmentBLL).GetFeesForPatient(objpatient, objappfee, "PATIENTPORTAL", "D")
                    If Not IsNothing(Feesdt) Then
                        If Feesdt.Rows.Count > 0 Then
                            For j As Integer = 0 To Feesdt.Rows.Count - 1
                                If Feesdt.Rows(j)("TYP") = "AD" Then
                                    If Not IsDBNull(Feesdt.Rows(j)("PD_CODE")) Then
                                        AdviceFeeCode = Feesdt.Rows(j)("PD_CODE")
                                        ' The caller's BookingFee replaces the advice amount only
                                        ' when it is positive. Otherwise the portal-setting amount
                                        ' from above remains.
                                        If BookingFee > 0 Then
                                            AdviceFee = BookingFee
                                        End If
                                    Else
                                        AdviceFeeCode = ""
                                        AdviceFee = 0
                                    End If
                                End If
                                If Feesdt.Rows(j)("TYP") = "CN" Then
                                    If Not IsDBNull(Feesdt.Rows(j)("PD_CODE")) Then
                                        ConsultationFeeCode = Feesdt.Rows(j)("PD_CODE")
                                        ' FeesColumn is a comma list. Field 0 times field 1 over
                                        ' 100 gives the discount amount, and when there are
                                        ' exactly 8 fields, a non-zero field 7 is a flat discount
                                        ' used instead and field 6 "F" sets Feecalc. At least two
                                        ' fields are needed, or indexing throws into the outer
                                        ' Catch.
                                        Dim Fee() As String = Feesdt.Rows(j)("FeesColumn").Split(",")
                                        If Fee(0) = "" Then Fee(0) = "0"
                                        If Fee(1) = "" Then Fee(1) = "0"
                                        If Fee.Count() = 8 Then
                                            If Fee(7) = "" Then Fee(7) = "0"
                                            If Fee(7) <> "0" Then
                                                ' Flat case, for example FEE 500 with field 7 "100":
                                                ' net Discamt = 400 and DiscPer = 100. Discper_disc
                                                ' stays 0 here, so a positive ConsutltationFee below
                                                ' still overrides.
                                                Discamt = Val(Feesdt.Rows(j)("FEE")) - Convert.ToDecimal(Fee(7))
                                                DiscPer = FormatNumber(Fee(7), 2)
                                            Else
                                                ' Percentage case, for example FEE 500 with fields
                                                ' "500" and "10": the discount is 500 × 10 / 100 =
                                                ' 50, so Discamt = 450, Discper_disc = 10 and
                                                ' DiscPer = 50. DiscPer therefore holds an amount,
                                                ' not a percentage.
                                                Discamt = Val(Feesdt.Rows(j)("FEE")) - (Convert.ToDecimal(Fee(0)) * Convert.ToDecimal(Fee(1))) / 100
                                                Discper_disc = FormatNumber(Fee(1), 2)
                                                DiscPer = FormatNumber((Convert.ToDecimal(Fee(0)) * Convert.ToDecimal(Fee(1))) / 100, 2)
                                            End If
                                            If Fee(6) = "F" Then
                                                Feecalc = "Y"
                                            Else
                                                Feecalc = "N"
                                            End If
                                        Else
                                            ' With any field count other than 8, the percentage
                                            ' formula always applies and Feecalc keeps its
                                            ' previous value.
                                            Discamt = Val(Feesdt.Rows(j)("FEE")) - ((Convert.ToDecimal(Fee(0)) * Convert.ToDecimal(Fee(1))) / 100)
                                            Discper_disc = FormatNumber(Fee(1), 2)
                                            DiscPer = FormatNumber((Convert.ToDecimal(Fee(0)) * Convert.ToDecimal(Fee(1))) / 100, 2)

                                        End If
                                        ' A positive caller-supplied consultation fee sets both
                                        ' gross and net when no percentage was recorded. For
                                        ' example, 300 gives ConsultationFee = 300 and Discamt =
                                        ' 300, replacing the computed net.
                                        If ConsutltationFee > 0 And Discper_disc = 0 Then
                                            ConsultationFee = ConsutltationFee
                                            Discamt = ConsutltationFee
                                        End If
                                    Else
                                        ConsultationFeeCode = ""
                                        ConsultationFee = "0"
                                    End If
                                End If
                                If Feesdt.Rows(j)("TYP") = "RN" Then
                                    If Not IsDBNull(Feesdt.Rows(j)("PD_CODE")) Then
                                        RegistrationFeeCode = Feesdt.Rows(j)("PD_CODE")
                                        ' A positive caller RegistrationFee overrides the amount.
                                        ' Otherwise the registration amount from portal settings
                                        ' is kept.
                                        If RegistrationFee > 0 Then
                                            RegistrationFees = RegistrationFee
                                        End If
                                    Else
                                        RegistrationFeeCode = ""
                                        RegistrationFees = "0"
                                    End If
                                End If

                            Next

                        End If
                    End If


                End If
                ' A receipt is built only if the summed fees are positive, Feecalc is "N" and the
                ' paid Amount is positive. Here AdviceFee is numeric, so the string fees are added
                ' as numbers. A non-numeric Amount makes CDbl throw into the outer Catch.
                If Val(AdviceFee + ConsultationFee + RegistrationFees) > 0 And Feecalc = "N" And CDbl(Amount) > 0 Then
                    With objrc
                        .Blcode = Billcode
                        .CnCode = Clinic_US
                        .PtNo = If(Not IsDBNull(Tokendt.Rows(0)("ApBk_PtNo")), Tokendt.Rows(0)("ApBk_PtNo"), "")
                        .Sacode = Tokendt.Rows(0)("ApBk_PtSalutationCode")
                        ' A registered patient (non-blank PtNo) takes name, email and mobile from
                        ' the patient master, and the entry type is "V". Caller-supplied email and
                        ' mobile win when they are non-blank.
                        If .PtNo.Trim().Length > 0 Then
                            Dim dtPatientList As System.Data.DataTable
                            Dim PatientAdd As New PatientBLL
                            dtPatientList = CType(PatientAdd.GetPatientById(.PtNo, "", "", "", ""), System.Data.DataTable)
                            If Not IsNothing(dtPatientList) Then
                                If dtPatientList.Rows.Count > 0 Then
                                    .Ptname = dtPatientList.Rows(0)("PTC_PTNAME")
                                    docname = .Ptname
                                    If PatientEmail.Trim().Length = 0 Then
                                        PatientEmail = dtPatientList.Rows(0)("PTC_EMAIL").ToString.ToLower().Trim()
                                    End If
                                    If PatientMobile.Trim().Length = 0 Then
                                        PatientMobile = dtPatientList.Rows(0)("PTC_MOBILE").ToString.Trim()
                                    End If
                                End If
                            End If
                            .RpcEnt = "V"
                        Else
                            Dim DtSalutationNew As New System.Data.DataTable
                            DtSalutationNew = (New SalutationBLL).RetrieveAsDt
                            Dim Sacode As String = ""
                            If Not IsNothing(DtSalutationNew) Then
                                ' For an unregistered booking, the salutation alias plus a space
                                ' is stripped from the booked name. With alias "Mr." the name "Mr.
                                ' <name>" becomes "<name>". An unknown salutation strips nothing.
                                If (DtSalutationNew.Select("[SaCode]=" & "'" & .Sacode & "'")).Count > 0 Then
                                    Sacode = DtSalutationNew.Select("[SaCode]=" & "'" & .Sacode & "'")(0)("SaAlias")
                                End If
                            End If
                            .Ptname = Tokendt.Rows(0)("ApBk_PtName").ToString().Replace(Sacode & " ", "").ToString().Trim()
                            docname = .Ptname
                            .RpcEnt = "N"
                        End If
                        ' The header gross is the sum of the three fees and the discount is the
                        ' DiscPer amount. Net and card amounts are the amount actually paid, not
                        ' gross minus discount.
                        .RPMGROAMT = Val(AdviceFee + ConsultationFee + RegistrationFees)
                        .RPNDISAMT = Val(DiscPer)
                        .RPNNETAMT = Val(Amount)
                        .RPNCARD = Val(Amount)
                        .RpcCACR = "C"
                        .RpcType = "O"
                        .RPCPATIENT = "N"
                        .UserCode = dt1.Rows(0)("PSC_DEFPORTALUSCODE")
                        .MultiHospitalCode = HospitalCode
                        .DO_CODE = Tokendt.Rows(0)("ApBk_DoctorCode")
                        ' Each detail line is added only when its code is set and its amount is
                        ' positive. A registration line is stored with RPC_CODE "RG", although the
                        ' fee type it comes from is "RN".
                        If AdviceFeeCode.Trim().Length > 0 And AdviceFee > 0 Then
                            Dim objrcdtlAF As New PortalReceiptDetlDTO
                            With objrcdtlAF
                                .PD_CODE = AdviceFeeCode
                                .RPN_GROAMT = AdviceFee
                                .RPN_NETAMT = AdviceFee
                                .UserCode = dt1.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = HospitalCode.Trim()
                                .DO_CODE = Tokendt.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "AD"
                            End With
                            objrcdtl.Add(objrcdtlAF)
                        End If
                        If ConsultationFeeCode.Trim().Length > 0 And ConsultationFee > 0 Then
                            Dim objrcdtlCN As New PortalReceiptDetlDTO
                            With objrcdtlCN
                                .PD_CODE = ConsultationFeeCode
                                .RPN_GROAMT = ConsultationFee
                                ' RPN_DISPER takes the percentage and RPN_DISAMT the discount
                                ' amount. RPN_NETAMT is Discamt, so a flat or overridden fee shows
                                ' its own net here.
                                .RPN_DISPER = Discper_disc
                                .RPN_DISAMT = DiscPer
                                .RPN_NETAMT = Discamt
                                .UserCode = dt1.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = HospitalCode.Trim()
                                .DO_CODE = Tokendt.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "CN"
                            End With
                            objrcdtl.Add(objrcdtlCN)
                        End If
                        If Val(RegistrationFees) > 0 AndAlso RegistrationFeeCode.Trim().Length > 0 Then
                            Dim objrcdtlRN As New PortalReceiptDetlDTO
                            With objrcdtlRN
                                .PD_CODE = RegistrationFeeCode
                                .RPN_GROAMT = RegistrationFees
                                .RPN_NETAMT = RegistrationFees
                                .UserCode = dt1.Rows(0)("PSC_DEFPORTALUSCODE")
                                .MultiHospitalCode = HospitalCode.Trim()
                                .DO_CODE = Tokendt.Rows(0)("ApBk_DoctorCode")
                                .RPC_CACR = "C"
                                .RPC_CODE = "RG"
                            End With
                            objrcdtl.Add(objrcdtlRN)
                        End If
                        ' Lines are numbered "001", "002", … in the order added (advice,
                        ' consultation, registration). A skipped fee leaves no gap in the
                        ' numbering.
                        Dim l As Integer = 1
                        For Each objRcd As PortalReceiptDetlDTO In objrcdtl
                            objRcd.RPC_CNT = l.ToString("000")
                            l += 1
                        Next
                        .LstDetlDto = objrcdtl
                    End With
                Else
                    ' When no receipt applies, Nothing is passed to UpdateAppointmentStatus. The
                    ' patient name, email and mobile are still resolved the same way as in the
                    ' receipt branch, because the response and DTO need them.
                    objrc = Nothing
                    If Tokendt.Rows(0)("ApBk_PtNo").ToString.Length > 0 Then
                        Dim dtPatientList As System.Data.DataTable
                        Dim PatientAdd As New PatientBLL
                        dtPatientList = CType(PatientAdd.GetPatientById(Tokendt.Rows(0)("ApBk_PtNo").ToString(), "", "", "", ""), System.Data.DataTable)
                        If Not IsNothing(dtPatientList) Then
                            If dtPatientList.Rows.Count > 0 Then
                                docname = dtPatientList.Rows(0)("PTC_PTNAME")
                                If PatientEmail.Trim().Length = 0 Then
                                    PatientEmail = dtPatientList.Rows(0)("PTC_EMAIL").ToString.ToLower().Trim()
                                End If
                                If PatientMobile.Trim().Length = 0 Then
                                    PatientMobile = dtPatientList.Rows(0)("PTC_MOBILE").ToString.Trim()
                                End If
                            End If
                        End If
                    Else
                        Dim DtSalutationNew As New System.Data.DataTable
                        DtSalutationNew = (New SalutationBLL).RetrieveAsDt
                        Dim Sacode As String = ""
                        If Not IsNothing(DtSalutationNew) Then
                            If (DtSalutationNew.Select("[SaCode]=" & "'" & Tokendt.Rows(0)("ApBk_PtSalutationCode") & "'")).Count > 0 Then
                                Sacode = DtSalutationNew.Select("[SaCode]=" & "'" & Tokendt.Rows(0)("ApBk_PtSalutationCode") & "'")(0)("SaAlias")
                            End If
                        End If
                        docname = Tokendt.Rows(0)("ApBk_PtName").ToString().Replace(Sacode & " ", "").ToString().Trim()
                    End If
                End If

                ' The booking's stored mobile is the fallback when neither the caller nor the
                ' patient master supplied one; DBNull becomes an empty string.
                Dim BKPTmob As Object = If(IsDBNull(Tokendt.Rows(0)("ApBk_PtMobile")) = True, "", Tokendt.Rows(0)("ApBk_PtMobile"))
                With ObjAppointmentDTO

                    .ADCCANCEL = "N"
                    .BkSlno = BookingSlno
                    .MultiHospitalCode = HospitalCode.ToString().Trim()
                    .RefNumber = TransactionID.Trim().ToString()
                    .ResponseString = ResponseString.Trim()
                    ' AppDate is filled from ApBk_CAppDate read as dd/MM/yyyy. The success
                    ' response later re-formats it as yyyy-MM-dd.
                    GenXpress.ConvertToDate(Tokendt.Rows(0)("ApBk_CAppDate"), .AppDate, "dd/MM/yyyy")
                    .tokenNo = Tokendt.Rows(0)("ApBk_AppToken")
                    If Not IsDBNull(Tokendt.Rows(0)("ApBk_AppFrom")) Then
                        .Fromdate = CType(Tokendt.Rows(0)("ApBk_AppFrom"), DateTime)
                    Else
                        ' DateTime.MinValue marks a booking with no ApBk_AppFrom value.
                        .Fromdate = DateTime.MinValue
                    End If
                    If PatientMobile.Length = 0 Then
                        .Mobile = BKPTmob.ToString()
                    Else
                        .Mobile = PatientMobile
                    End If
                    .Email = PatientEmail
                    .PatientName = docname
                    .PatientNumber = If(Not IsDBNull(Tokendt.Rows(0)("ApBk_PtNo")), Tokendt.Rows(0)("ApBk_PtNo"), "")
                    .DoCode = Tokendt.Rows(0)("ApBk_DoctorCode")
                    ' The order of these two checks matters. The gateway rule sets "Y" first, and
                    ' a flagged fee calculation (Feecalc "Y") then forces "N" even when the
                    ' gateway is enabled.
                    If Paytmenabled = "Y" And ConsultationFee > 0 Then
                        .ADCCONSULTFEE = "Y"
                    End If
                    If Feecalc = "Y" Then
                        .ADCCONSULTFEE = "N"
                    End If
                End With
                Dim TranID As String = ""

                ' Only these exact spellings are normalized to "S" or "F". Any other status, for
                ' example "SUCCESs" or "PENDING", is passed through unchanged.
                If (Status = "SUCCESS") Or (Status = "Success") Or (Status = "success") Or (Status = "S") Or (Status = "s") Then
                    Status = "S"
                ElseIf (Status = "FAILURE") Or (Status = "Failure") Or (Status = "failure") Or (Status = "F") Or (Status = "f") Then
                    Status = "F"
                End If
                Dim ObjAppointment As Object = New Object()
                ' The result is typed Object because UpdateAppointmentStatus may return a Boolean
                ' or something else. Each case is handled separately below.
                ObjAppointment = (New PortalUserBLL).UpdateAppointmentStatus(ObjAppointmentDTO, objrc, Status)

                ' True builds the full success payload, and False returns "Failed to book
                ' appointment." A non-Boolean result skips both and reaches the code after this
                ' block.
                If TypeOf ObjAppointment Is Boolean Then
                    If CBool(ObjAppointment) = True Then
                        Dim hosdto As New HospitalSettingsDto
                        Dim dt As New System.Data.DataTable
                        Dim pathConfig As String = "PatientApp"
                        hosdto = ObjSettingsBLL.GetHospitalSettingsForApi()
                        Dim imagepath As String = (New PortalUserBLL).GetImagePath(pathConfig)

                        dt = (New PortalUserBLL).GetDoctorProfileForAPI(HospitalCode, DoctorCode)
                        objError.success = True
                        objError.apiVersion = AssemblyInfo.GetVersionNumber
                        objError.message = "Appointment booked successfully."
                        ' Session code and description are set only on the CallFrom path. Without
                        ' CallFrom they are empty strings in the response.
                        objError.data.sessionCode = SessionCode
                        objError.data.session = SessionDesc
                        objError.data.tokenNo = ObjAppointmentDTO.tokenNo
                        objError.data.timeSlot = timeslot
                        objError.data.appointmentDate = ObjAppointmentDTO.AppDate().ToString("yyyy-MM-dd")
                        objError.data.memberId = objfix.memberId
                        objError.data.memberName = ObjAppointmentDTO.PatientName
                        objError.data.bookingId = BookingSlno
                        ' The display id joins booking serial and token, for example booking
                        ' "1234" with token 7 gives "1234-7".
                        objError.data.bookingDisplayId = BookingSlno & "-" & CStr(ObjAppointmentDTO.tokenNo)
                        objError.data.consultFee = Val(ConsultationFee)
                        objError.data.bookingFee = AdviceFee
                        objError.data.regFee = RegistrationFees
                        ' consultFee and sumFee use the gross consultation fee, not the discounted
                        ' net. For example, advice 50, consultation 500 and registration 100 give
                        ' a sumFee of 650.
                        objError.data.sumFee = Val(ConsultationFee) + AdviceFee + Val(RegistrationFees)
                        ' Appending "" makes a DBNull teleconsult flag compare as empty, so only
                        ' an exact "Y" after trimming enables the teleconsult URL, provider and
                        ' id.
                        If (Tokendt.Rows(0)("ADC_TELECONSULT") & "").Trim() = "Y" Then
                            objError.data.teleConsult = True
                            objError.data.teleConsultUrl = GenXpress.GetConfiguration("TeleConsultMobileUrl")
                            objError.data.teleConsultProvider = GenXpress.GetConfiguration("TeleConsultApp")
                            objError.data.teleConsultId = (Tokendt.Rows(0)("ADC_TELECONSULTID") & "").Trim()
                        Else
                            objError.data.teleConsult = False
                        End If
                        If Not IsNothing(dt) Then
                            If dt.Rows.Count > 0 Then
                                ' Every row writes into the same doctorDetails object, so with
                                ' several profile rows the last row's values are the ones
                                ' returned.
                                For i As Integer = 0 To dt.Rows.Count - 1
                                    Dim objdoc As New RecentDoctorList
                                    objError.data.doctorDetails.departmentCode = (dt.Rows(i)("dp_code") & "").Trim()
                                    objError.data.doctorDetails.departmentName = (dt.Rows(i)("dpc_desc") & "").Trim()
                                    objError.data.doctorDetails.doctorCode = (dt.Rows(i)("do_code") & "").Trim()
                                    objError.data.doctorDetails.doctorName = (dt.Rows(i)("doc_name") & "").Trim()
                                    objError.data.doctorDetails.doctorShortName = (dt.Rows(i)("doc_alias") & "").Trim()
                                    objError.data.doctorDetails.description = (dt.Rows(i)("doc_qual") & "").Trim()
                                    objError.data.doctorDetails.hospitalCode = (dt.Rows(i)("hospitalCode") & "").Trim()
                                    objError.data.doctorDetails.hospitalName = (dt.Rows(i)("hospitalName") & "").Trim()
                                    objError.data.doctorDetails.hospitalAddress = (dt.Rows(i)("hospitalAddress") & "").Trim()
                                    objError.data.doctorDetails.rating = (dt.Rows(i)("don_avgreview") & "").Trim()
                                    objError.data.doctorDetails.reviewCount = (dt.Rows(i)("don_reviewtotcount") & "").Trim()

                                    If Not IsDBNull(dt.Rows(i)("doC_IMAGEPATH")) Then
                                        ' The thumbnail and full picture URLs are both built from
                                        ' the doctor folder path plus the same DOC_IMAGEPATH file
                                        ' name. A null path yields empty strings for both.
                                        objError.data.doctorDetails.dpThumbUrl = getdoctorpath(imagepath, objError.data.doctorDetails.doctorCode) + (dt.Rows(i)("doC_IMAGEPATH") & "").Trim()
                                        objError.data.doctorDetails.dpUrl = getdoctorpath(imagepath, objError.data.doctorDetails.doctorCode) + (dt.Rows(i)("DOC_IMAGEPATH") & "").Trim()
                                    Else
                                        objError.data.doctorDetails.dpThumbUrl = ""
                                        objError.data.doctorDetails.dpUrl = ""
                                    End If
                                    objError.data.doctorDetails.hospitalLatitude = (dt.Rows(i)("mhc_latitude") & "").Trim()
                                    objError.data.doctorDetails.hospitalLongitude = (dt.Rows(i)("mhc_longitude") & "").Trim()
                                    objError.data.doctorDetails.hospitalRadius = (dt.Rows(i)("mhc_radius") & "").Trim()
                                    objError.data.doctorDetails.hospitalIconUrl = (dt.Rows(i)("MHC_IMagepath") & "").trim()
                                Next
                            End If
                        End If
                        Return objError
                    Else
                        objError.success = False
                        objError.message = "Failed to book appointment."
                        objError.apiVersion = AssemblyInfo.GetVersionNumber
                        objError.data = Nothing
                        Return objError

                    End If
                End If

                ' Reached only when UpdateAppointmentStatus returned a non-Boolean. The call is
                ' still reported as success, with that value's text as the message and only
                ' bookingId set in data.
                objError.success = True
                objError.message = ObjAppointment.ToString()
                objError.data.bookingId = BookingSlno
                objError.apiVersion = AssemblyInfo.GetVersionNumber

            Catch ex As Exception
                Throw
            End Try
        Catch ex As Exception
            ' The method name, message, request URL and source are logged. The caller then gets
            ' success False with the exception text; other fields keep whatever was already set.
            GenXpress.AddToLogFile("Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception Name: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " Exception Source : " & ex.Source, Nothing, "", "")
            objError.success = False
            objError.message = ex.Message
        End Try
        Return objError

    End Function


#End Region

#End Region

End Class
End Namespace

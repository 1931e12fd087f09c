Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class PortalUserBLL

        ''' <summary>
        ''' The portal settings of every hospital, as GetPortalSettings("").
        ''' </summary>
        Public Function GetPortalSettings() As DataTable
            Return GetPortalSettings("")
        End Function

        ''' <summary>
        ''' The hospital's appointment mode (the setting AppointmentMode; AppontmentByTime, the
        ''' settings' default, without one): AppType.
        ''' </summary>
        Public Function GetAppTypeForAPI() As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE((SELECT HS_VALUE FROM HOSPITALSETTINGS WHERE HS_NAME = 'AppointmentMode'), " &
                                           "@p0) AS ""AppType""", HospitalSettingsDto.AppointmentModes.AppontmentByTime.ToString)
        End Function

        ''' <summary>
        ''' The highest token of the doctor's session at the hospital today whose patient has come
        ''' (marked arrived, or a visit to that doctor today); "0" when none has.
        ''' </summary>
        Public Function GetLastConsultedToken(ByVal sDoctorCode As String, ByVal sSessionCode As String, ByVal sHospitalCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT COALESCE(MAX(A.APBK_APPTOKEN), 0) FROM APPBOOKING A WHERE A.APBK_DOCTORCODE = @p0 AND A.APBK_SESSIONCODE = @p1 " &
                                            "AND A.APBK_LOCALHOSPITALCODE = @p2 AND A.APBK_APPDATE::date = current_date AND A.APBK_APPCANCEL = 'N' " &
                                            "AND (A.APBK_APPARRIVALMARK = 'Y' OR EXISTS (SELECT 1 FROM VISITDETL V JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO " &
                                            "WHERE V.PT_NO = A.APBK_PTNO AND V.DO_CODE = A.APBK_DOCTORCODE AND M.VSD_DATE::date = current_date))",
                                            sDoctorCode.Trim, sSessionCode.Trim, sHospitalCode & "").ToString
        End Function

        ''' <summary>
        ''' The studies with a result on the radiology bills at the hospital, of the patient
        ''' sPatientNo ("A": every patient) and of the bill lBillSlno (0: every bill): BM_NO,
        ''' BMD_DATE (dd/MM/yyyy), PT_NO, PTC_NAME, BMC_SLNO, BMC_CNT. sArg2 is not used (the
        ''' caller passes "A").
        ''' </summary>
        Public Function GetRadiologyResultBillsData(ByVal sPatientNo As String, ByVal sArg2 As String, ByVal lBillSlno As Long, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.BLC_BILLNO AS ""BM_NO"", to_char(B.BLD_DATE, 'DD/MM/YYYY') AS ""BMD_DATE"", B.PT_NO AS ""PT_NO"", " &
                                           "COALESCE(B.BLC_PTNAME, P.PTC_PTNAME) AS ""PTC_NAME"", B.BL_SLNO AS ""BMC_SLNO"", R.RRC_CNT AS ""BMC_CNT"" " &
                                           "FROM RADIOLOGYRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BL_SLNO LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO " &
                                           "WHERE B.MH_CODE = @p2 AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' AND R.RRC_RESULT IS NOT NULL " &
                                           "AND (@p0 = 'A' OR B.PT_NO = @p0) AND (@p1 = '0' OR B.BL_SLNO = @p1) ORDER BY B.BLD_DATE DESC, B.BL_SLNO, R.RRC_CNT",
                                           sPatientNo & "", lBillSlno.ToString, sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The insurance companies in use: PIC_CODE, PIC_DESC.
        ''' </summary>
        Public Function GetInsurance() As DataTable
            Return DataAccess.GetDataTable("SELECT PIC_CODE AS ""PIC_CODE"", PIC_DESC AS ""PIC_DESC"" FROM PORTALINSURANCE " &
                                           "WHERE COALESCE(PIC_ACTIVE, 'Y') = 'Y' ORDER BY PIC_DESC, PIC_CODE")
        End Function

        ''' <summary>
        ''' The policies of the insurance company: PPC_CODE, PPC_DESC, PPC_OP, PPC_IP.
        ''' </summary>
        Public Function GetPolicy(ByVal sInsuranceCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PPC_CODE AS ""PPC_CODE"", PPC_DESC AS ""PPC_DESC"", PPC_OP AS ""PPC_OP"", PPC_IP AS ""PPC_IP"" " &
                                           "FROM PORTALPOLICY WHERE PIC_CODE = @p0 ORDER BY PPC_DESC, PPC_CODE", sInsuranceCode & "")
        End Function

        ''' <summary>
        ''' Saves the portal user's policy: a new row when oIns.Slno is empty, else row Slno.
        ''' Throws when the company or the policy (of that company) is not known. True when saved.
        ''' </summary>
        Public Function UpdateInsurance(ByVal oIns As PortalInsuranceDto) As Boolean
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALINSURANCE WHERE PIC_CODE = @p0", oIns.PIC_CODE & "")) = 0 Then
                Throw New Exception("Invalid insurance " & oIns.PIC_CODE)
            End If
            If (oIns.PPC_CODE & "").Length > 0 AndAlso CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALPOLICY WHERE PPC_CODE = @p0 AND PIC_CODE = @p1",
                                                                                     oIns.PPC_CODE, oIns.PIC_CODE & "")) = 0 Then
                Throw New Exception("Invalid policy " & oIns.PPC_CODE)
            End If
            Dim oUser As Object = If(Val(oIns.punslno & "") > 0, CObj(CInt(Val(oIns.punslno))), DBNull.Value)
            If (oIns.Slno & "").Trim.Length = 0 OrElse Val(oIns.Slno) = 0 Then
                Return DataAccess.ExecuteNonQuery("INSERT INTO PORTALUSERINSURANCE (PUN_SLNO, PIC_CODE, PPC_CODE, US_CODE) VALUES (@p0::integer, @p1, @p2, @p3)",
                                                  oUser, oIns.PIC_CODE & "", oIns.PPC_CODE & "", oIns.US_CODE & "") > 0
            End If
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSERINSURANCE SET PUN_SLNO = @p0::integer, PIC_CODE = @p1, PPC_CODE = @p2, US_CODE = @p3, LAST_EDDATE = now() " &
                                              "WHERE PIC_SLNO = @p4", oUser, oIns.PIC_CODE & "", oIns.PPC_CODE & "", oIns.US_CODE & "", CInt(Val(oIns.Slno))) > 0
        End Function

        ''' <summary>
        ''' Gives the saved policy sInsuranceSlno to the portal user sPortalUser. True when the
        ''' policy row exists.
        ''' </summary>
        Public Function UpdatePortalInsurance(ByVal sPortalUser As String, ByVal sInsuranceSlno As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSERINSURANCE SET PUN_SLNO = @p0, LAST_EDDATE = now() WHERE PIC_SLNO = @p1",
                                              CInt(Val(sPortalUser & "")), CInt(Val(sInsuranceSlno & ""))) > 0
        End Function

        ''' <summary>
        ''' The policies the portal user holds: PIC_SLNO, PIC_CODE, PIC_DESC, PPC_CODE, PPC_DESC,
        ''' PPC_IP, PPC_OP.
        ''' </summary>
        Public Function GetInsuranceDetails(ByVal sPortalUser As Object) As DataTable
            Return DataAccess.GetDataTable("SELECT U.PIC_SLNO AS ""PIC_SLNO"", U.PIC_CODE AS ""PIC_CODE"", I.PIC_DESC AS ""PIC_DESC"", U.PPC_CODE AS ""PPC_CODE"", " &
                                           "P.PPC_DESC AS ""PPC_DESC"", P.PPC_IP AS ""PPC_IP"", P.PPC_OP AS ""PPC_OP"" FROM PORTALUSERINSURANCE U " &
                                           "LEFT JOIN PORTALINSURANCE I ON I.PIC_CODE = U.PIC_CODE LEFT JOIN PORTALPOLICY P ON P.PPC_CODE = U.PPC_CODE " &
                                           "WHERE U.PUN_SLNO = @p0 ORDER BY U.PIC_SLNO", CInt(Val(sPortalUser & "")))
        End Function

        ' Portal users (PORTALUSER) and their family members (PORTALPATIENT, member 1 the user
        ' himself). Passwords are kept as GenFunction.GetEncriptData gives them under the key the
        ' callers decrypt them with.
        Private Const PortalPasswordKey As String = "YOUR_DECRYPTION_KEY"

        Private Shared Function EncryptPortalPassword(ByVal sPassword As String) As String
            Return New GenFunction().GetEncriptData((sPassword & "").Trim, PortalPasswordKey)
        End Function

        ''' <summary>
        ''' The portal user with that user name (any case) and password; PunCode 0 when none.
        ''' </summary>
        Public Function ValidateUser(ByVal sUserName As String, ByVal sPassword As String) As PortalUserDto
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT PUN_SLNO, PUC_NAME, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, PT_NO FROM PORTALUSER " &
                                                          "WHERE UPPER(PUC_NAME) = UPPER(@p0) AND PUC_PASS = @p1 ORDER BY PUN_SLNO",
                                                          (sUserName & "").Trim, EncryptPortalPassword(sPassword))
            Dim oUser As New PortalUserDto
            If dt.Rows.Count > 0 Then
                oUser.PunCode = dt.Rows(0)("PUN_SLNO")
                oUser.UserName = dt.Rows(0)("PUC_NAME") & ""
                oUser.DisplayName = dt.Rows(0)("PUC_DISPLAYNAME") & ""
                oUser.Mobile = dt.Rows(0)("PUC_MOBILE") & ""
                oUser.EMail = dt.Rows(0)("PUC_EMAIL") & ""
                oUser.PatientNo = dt.Rows(0)("PT_NO") & ""
            End If
            Return oUser
        End Function

        ''' <summary>
        ''' True when no portal user has the user name (any case).
        ''' </summary>
        Public Function CheckAvailability(ByVal sUserName As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE UPPER(PUC_NAME) = UPPER(@p0)", (sUserName & "").Trim)) = 0
        End Function

        ''' <summary>
        ''' Registers the portal user (active, registered from the API) and returns it with its
        ''' PunCode; a message when the user name is taken.
        ''' </summary>
        Public Function RegisterUserFromAPI(ByVal oUser As PortalUserDto) As Object
            If Not CheckAvailability(oUser.UserName) Then Return "UserName [" & oUser.UserName & "] is already registered."
            oUser.PunCode = CInt(DataAccess.ExecuteScalar("INSERT INTO PORTALUSER (PUC_NAME, PUC_PASS, PUC_DISPLAYNAME, PUC_EMAIL, PUC_MOBILE, PT_NO, " &
                                                          "PUN_ACTIVE, PUD_REGDATE, PUC_REGMODE, MH_CODE) VALUES (@p0, @p1, @p2, @p3, @p4, NULLIF(@p5, ''), 1, now(), 'API', " &
                                                          "NULLIF(@p6, '')) RETURNING PUN_SLNO", (oUser.UserName & "").Trim, EncryptPortalPassword(oUser.Password),
                                                          oUser.DisplayName & "", oUser.EMail & "", oUser.Mobile & "", oUser.PatientNo & "", oUser.MultiHospitalCode & ""))
            Return oUser
        End Function

        ''' <summary>
        ''' Removes the portal user and his members. True when he existed.
        ''' </summary>
        Public Function RemovePortalUser(ByVal oPunCode As Object) As Object
            Dim iPun As Integer = CInt(Val(oPunCode & ""))
            DataAccess.ExecuteNonQuery("DELETE FROM PORTALPATIENT WHERE PUN_SLNO = @p0", iPun)
            Return DataAccess.ExecuteNonQuery("DELETE FROM PORTALUSER WHERE PUN_SLNO = @p0", iPun) > 0
        End Function

        Private Shared Function NextMemberSlno(ByVal iPun As Integer) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COALESCE(MAX(PPN_MEMBERSLNO), 0) + 1 FROM PORTALPATIENT WHERE PUN_SLNO = @p0", iPun))
        End Function

        ''' <summary>
        ''' Adds a family member without a patient number to the portal user oPatient.PunSlno and
        ''' returns his member number (PPN_MEMBERSLNO) as text; False when the user does not exist.
        ''' </summary>
        Public Function AddNewPatientToAccount(ByVal oPatient As PortalNewPatientDTO) As Object
            Dim iPun As Integer = CInt(Val(oPatient.PunSlno & ""))
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE PUN_SLNO = @p0", iPun)) = 0 Then Return False
            Dim iMember As Integer = NextMemberSlno(iPun)
            Dim oDob As Object = If(oPatient.Dob = Date.MinValue, CObj(DBNull.Value), oPatient.Dob)
            DataAccess.ExecuteNonQuery("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PTC_NAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE, PTC_EMAIL, PTC_LOPHONE, " &
                                       "PTC_ADD1, PTC_ADD2, PTC_ADD3, PTC_ADD4, PTC_LOPIN, PPC_RELATION, PPN_ACTIVE) VALUES " &
                                       "(@p0, @p1, @p2, NULLIF(@p3, ''), @p4, @p5::timestamp, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, 1)",
                                       iPun, iMember, oPatient.PtName & "", oPatient.Salutation & "", oPatient.Gender & "", oDob, oPatient.Mobile & "",
                                       oPatient.Email & "", oPatient.Phone & "", oPatient.Loadd1 & "", oPatient.Loadd2 & "", oPatient.Loadd3 & "",
                                       oPatient.Loadd4 & "", oPatient.LoPin & "", If(iMember = 1, "Self", ""))
            Return iMember.ToString
        End Function

        ''' <summary>
        ''' As AddNewPatientToAccount, for a user just registered through the API.
        ''' </summary>
        Public Function AddNewPatientToAccountFromAPI(ByVal oPatient As PortalNewPatientDTO) As Object
            Return AddNewPatientToAccount(oPatient)
        End Function

        ''' <summary>
        ''' Adds the registered patient oUser.SubPatientNo to the portal user oUser.PunCode as a
        ''' family member, with his details from PATIENT, and returns his member number as text;
        ''' False when the user or the patient does not exist.
        ''' </summary>
        Public Function AddPatientToAccountFromAPI(ByVal oUser As PortalUserDto) As Object
            Dim iPun As Integer = CInt(Val(oUser.PunCode & ""))
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE PUN_SLNO = @p0", iPun)) = 0 Then Return False
            Dim iMember As Integer = NextMemberSlno(iPun)
            Dim n As Integer = DataAccess.ExecuteNonQuery("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PT_NO, PTC_NAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE, " &
                                                          "PTC_EMAIL, PTC_LOPHONE, PTC_ADD1, PTC_ADD2, PTC_ADD3, PPC_RELATION, PPN_ACTIVE) " &
                                                          "SELECT @p0, @p1, PT_NO, PTC_PTNAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE, PTC_EMAIL, PTC_LOPHONE, " &
                                                          "PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, CASE WHEN @p1 = 1 THEN 'Self' ELSE '' END, 1 FROM PATIENT WHERE PT_NO = @p2",
                                                          iPun, iMember, (oUser.SubPatientNo & "").Trim)
            If n = 0 Then Return False
            Return iMember.ToString
        End Function

        Private Shared Function MatchingPatients(ByVal sPatientNo As String, ByVal sMobileNo As String, ByVal dDob As Date) As DataTable
            Dim oDob As Object = If(dDob = Date.MinValue, CObj(DBNull.Value), dDob)
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", PTC_MOBILE AS ""PTC_MOBILE"", PTD_DOB AS ""PTD_DOB"" FROM PATIENT " &
                                           "WHERE PT_NO = @p0 AND (@p1 = '' OR PTC_MOBILE = @p1) AND (@p2::timestamp IS NULL OR PTD_DOB::date = @p2::date)",
                                           (sPatientNo & "").Trim, (sMobileNo & "").Trim, oDob)
        End Function

        ''' <summary>
        ''' The patient sPatientNo when his mobile number (when given) and birth date (when not
        ''' Date.MinValue) match: PT_NO, PTC_PTNAME, PTC_MOBILE, PTD_DOB. No row otherwise.
        ''' </summary>
        Public Function ValidatePatient(ByVal sPatientNo As String, ByVal sMobileNo As String, ByVal dDob As Date) As DataTable
            Return MatchingPatients(sPatientNo, sMobileNo, dDob)
        End Function

        ''' <summary>
        ''' As ValidatePatient; a message instead of the table when nothing matches.
        ''' </summary>
        Public Function ValidatePatientFromAPI(ByVal sPatientNo As String, ByVal sMobileNo As String, ByVal dDob As Date) As Object
            Dim dt As DataTable = MatchingPatients(sPatientNo, sMobileNo, dDob)
            If dt.Rows.Count = 0 Then Return "Patient details are not matching."
            Return dt
        End Function

        ''' <summary>
        ''' The patient sPatientNo when his name (any case) is sName: PT_NO, PTC_PTNAME; a message
        ''' when it is not.
        ''' </summary>
        Public Function ValidatePatientMRDWithNameFromAPI(ByVal sPatientNo As String, ByVal sName As String) As Object
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"" FROM PATIENT WHERE PT_NO = @p0 " &
                                                          "AND UPPER(TRIM(PTC_PTNAME)) = UPPER(TRIM(@p1))", (sPatientNo & "").Trim, sName & "")
            If dt.Rows.Count = 0 Then Return "Patient Name and MRD Number are not matching."
            Return dt
        End Function

        ''' <summary>
        ''' Whether the patient number is registered.
        ''' </summary>
        Public Function CheckPatientExists(ByVal sPatientNo As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PATIENT WHERE PT_NO = @p0", (sPatientNo & "").Trim)) > 0
        End Function

        ''' <summary>
        ''' Writes the portal user's contact details (mobile, e-mail, display and family name,
        ''' civil card number, doctor), and his patient number when one is given (IsNewPatient).
        ''' True when the user exists.
        ''' </summary>
        Public Function Updatecontact(ByVal oUser As PortalUserDto) As Object
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUC_MOBILE = @p1, PUC_EMAIL = @p2, PUC_DISPLAYNAME = @p3, PUC_FAMILYNAME = @p4, " &
                                              "PUC_CIVILCARDNO = @p5, PUC_DOCODE = @p6, PT_NO = CASE WHEN @p7 THEN @p8 ELSE PT_NO END WHERE PUN_SLNO = @p0",
                                              CInt(Val(oUser.PunCode & "")), oUser.Mobile & "", oUser.EMail & "", oUser.DisplayName & "", oUser.FamilyName & "",
                                              oUser.civilcardno & "", oUser.Doctor & "", CBool(oUser.IsNewPatient), oUser.PatientNo & "") > 0
        End Function

        ''' <summary>
        ''' Every portal user: PUN_SLNO, PUC_NAME, PUC_EMAIL, PUC_PASSWORD (as kept), PUC_PTNO,
        ''' PUC_DISPLAYNAME, PUC_MOBILE.
        ''' </summary>
        Public Function GetAllPortalUsers() As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""PUN_SLNO"", PUC_NAME AS ""PUC_NAME"", PUC_EMAIL AS ""PUC_EMAIL"", PUC_PASS AS ""PUC_PASSWORD"", " &
                                           "PT_NO AS ""PUC_PTNO"", PUC_DISPLAYNAME AS ""PUC_DISPLAYNAME"", PUC_MOBILE AS ""PUC_MOBILE"" FROM PORTALUSER ORDER BY PUN_SLNO")
        End Function

        ''' <summary>
        ''' Sets the portal user oUser.PunCode's password to oUser.Password. True when he exists.
        ''' </summary>
        Public Function UpdatePassword(ByVal oUser As PortalUserDto) As Object
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUC_PASS = @p1 WHERE PUN_SLNO = @p0",
                                              CInt(Val(oUser.PunCode & "")), EncryptPortalPassword(oUser.Password)) > 0
        End Function

        Private Const PatientsOfUserSql As String = "(SELECT M.PT_NO FROM PORTALPATIENT M WHERE M.PUN_SLNO = @p0 AND M.PT_NO IS NOT NULL " &
            "UNION SELECT U.PT_NO FROM PORTALUSER U WHERE U.PUN_SLNO = @p0 AND U.PT_NO IS NOT NULL)"

        ''' <summary>
        ''' The appointments of the patient sPatientNo (of the portal user sUserCode's patients
        ''' when empty): from dDate on when bFuture, else of the iMaxDays days before it. BK_SLNO,
        ''' PTD_DATETIME (dd/MM/yyyy HH:mm: its time, or its session's start), SESSIONNAME, TOKEN,
        ''' DOC_NAME, PT_NO, PATIENTNAME, STATUS (Booked, Arrived or Cancelled).
        ''' </summary>
        Public Function GetAppointmentHistory(ByVal dDate As Date, ByVal iMaxDays As Integer, ByVal sUserCode As String, ByVal sPatientNo As String,
                                              ByVal bFuture As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_SLNO AS ""BK_SLNO"", to_char(COALESCE(A.APBK_APPFROM, A.APBK_APPDATE::date + C.CSN_STIME, A.APBK_APPDATE), " &
                "'DD/MM/YYYY HH24:MI') AS ""PTD_DATETIME"", C.CSC_DESC AS ""SESSIONNAME"", A.APBK_APPTOKEN AS ""TOKEN"", D.DOC_NAME AS ""DOC_NAME"", " &
                "A.APBK_PTNO AS ""PT_NO"", A.APBK_PTNAME AS ""PATIENTNAME"", CASE WHEN A.APBK_APPCANCEL = 'Y' THEN 'Cancelled' " &
                "WHEN A.APBK_APPARRIVALMARK = 'Y' THEN 'Arrived' ELSE 'Booked' END AS ""STATUS"" FROM APPBOOKING A " &
                "LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE LEFT JOIN DOCTOR D ON D.DO_CODE = A.APBK_DOCTORCODE " &
                "WHERE (CASE WHEN @p1 <> '' THEN A.APBK_PTNO = @p1 ELSE A.APBK_PTNO IN " & PatientsOfUserSql & " END) " &
                "AND (CASE WHEN @p2 THEN A.APBK_APPDATE::date >= @p3::date ELSE A.APBK_APPDATE::date < @p3::date " &
                "AND A.APBK_APPDATE::date >= @p3::date - @p4 END) ORDER BY A.APBK_APPDATE DESC, A.APBK_SLNO DESC",
                CInt(Val(sUserCode & "")), (sPatientNo & "").Trim, bFuture, dDate.Date, iMaxDays)
        End Function

        ''' <summary>
        ''' The visits at the hospital of the patient sPatient ("A": of the portal user
        ''' sPortalUser's patients): PATIENTNO, PTC_PTNAME, VISITSLNO, DOCTOR, DOCODE, VISITDATE
        ''' (dd/MM/yyyy), OPN_KEY (the visit's consultation key, its serial). sArg4 is the hospital
        ''' again.
        ''' </summary>
        Public Function GetTreatmentData(ByVal sPatient As String, ByVal sHospitalCode As String, ByVal sPortalUser As String, ByVal sArg4 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT V.PT_NO AS ""PATIENTNO"", P.PTC_PTNAME AS ""PTC_PTNAME"", M.VSC_SLNO AS ""VISITSLNO"", D.DOC_NAME AS ""DOCTOR"", " &
                "V.DO_CODE AS ""DOCODE"", to_char(M.VSD_DATE, 'DD/MM/YYYY') AS ""VISITDATE"", M.VSC_SLNO AS ""OPN_KEY"" FROM VISITDETL V " &
                "JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO LEFT JOIN PATIENT P ON P.PT_NO = V.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = V.DO_CODE " &
                "WHERE (@p2 = '' OR M.MH_CODE = @p2) AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                "AND (CASE WHEN @p1 <> 'A' THEN V.PT_NO = @p1 ELSE V.PT_NO IN " & PatientsOfUserSql & " END) ORDER BY M.VSD_DATE DESC, M.VSC_SLNO",
                CInt(Val(sPortalUser & "")), (sPatient & "").Trim, (sHospitalCode & "").Trim)
        End Function


    End Class

End Namespace

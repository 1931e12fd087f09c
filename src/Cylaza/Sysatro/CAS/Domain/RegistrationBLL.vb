Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class RegistrationBLL

        ''' <summary>
        ''' The patient sPatientCode confirms (APBK_PTCONFIRM Y) his appointment of that day
        ''' (sDate: yyyy-MM-dd, yyyy/MM/dd or dd/MM/yyyy) at that time (sTime: HH:mm or hh:mm tt,
        ''' the appointment's time or its session's start), as the reply to a WhatsApp reminder.
        ''' True when an appointment was confirmed.
        ''' </summary>
        Public Function Update_patConfirmation_WP(ByVal sPatientCode As String, ByVal sTime As String, ByVal sDate As String) As Boolean
            Dim dDate, dTime As Date
            If Not Date.TryParseExact(sDate.Trim, {"yyyy-MM-dd", "yyyy/MM/dd", "dd/MM/yyyy", "dd-MM-yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDate) Then Return False
            If Not Date.TryParseExact(sTime.Trim, {"HH:mm", "H:mm", "HH:mm:ss", "hh:mm tt", "h:mm tt"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dTime) Then Return False
            Return DataAccess.ExecuteNonQuery("UPDATE APPBOOKING A SET APBK_PTCONFIRM = 'Y' WHERE A.APBK_PTNO = @p0 AND A.APBK_APPCANCEL = 'N' " &
                                              "AND A.APBK_APPDATE::date = @p1::date AND (to_char(A.APBK_APPFROM, 'HH24:MI') = @p2 OR EXISTS " &
                                              "(SELECT 1 FROM CONSULTSESSION C WHERE C.CS_CODE = A.APBK_SESSIONCODE AND to_char(C.CSN_STIME, 'HH24:MI') = @p2))",
                                              sPatientCode, dDate, dTime.ToString("HH:mm")) > 0
        End Function

        ''' <summary>
        ''' The registration settings (OPCONFIG): OPC_NATION, the nationality new patients get.
        ''' </summary>
        Public Function GetPatientRegistrationDetails() As DataTable
            Return DataAccess.GetDataTable("SELECT OPC_NATION AS ""OPC_NATION"" FROM OPCONFIG")
        End Function

        ''' <summary>
        ''' Registers a patient sent by another system (ER, RIS) under its number; returns the number.
        ''' </summary>
        Public Function SaveERPatient(ByVal oPatient As PatientDto, ByVal sPtNo As String) As Object
            DataAccess.ExecuteNonQuery("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_FIRSTNAME, SA_CODE, PTD_DOB, PTN_YEARAGE, PTC_SEX, PTC_NATIONALITY, MH_CODE, PTC_REFMRNNO) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                                       sPtNo, oPatient.PtFullName, oPatient.PtFirstName, oPatient.SalutationCode, If(oPatient.PtDOB = Nothing, Nothing, CObj(oPatient.PtDOB)),
                                       oPatient.YearAge, oPatient.PtGender, oPatient.PtNationality, oPatient.mhcode, oPatient.RefClinicMRNNo)
            Return sPtNo
        End Function

        ''' <summary>
        ''' Without a patient number: the patients with the date of birth and mobile (PT_NO).
        ''' With one: that patient if the provider registered it.
        ''' </summary>
        Public Function CheckDuplicatePatientAPI(ByVal dDob As Date, ByVal sMobile As String, ByVal sProvider As String, ByVal sPtNo As String) As DataTable
            If String.IsNullOrEmpty(sPtNo) Then
                Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"" FROM PATIENT WHERE PTD_DOB::date = @p0::date AND PTC_MOBILE = @p1 ORDER BY PT_NO", dDob, sMobile & "")
            End If
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"" FROM PATIENT WHERE PT_NO = @p0 AND PTC_PROVIDER = @p1", sPtNo, sProvider & "")
        End Function

        ''' <summary>
        ''' Registers the patient under a new number, or writes over the patient with PtNo; returns
        ''' the number.
        ''' </summary>
        Public Function CreatePatientAPI(ByVal p As PatientDto) As String
            Dim sPtNo As String = p.PtNo
            If String.IsNullOrEmpty(sPtNo) Then
                sPtNo = (DataAccess.ExecuteScalar("SELECT nextval('PATIENT_SEQ')") & "").PadLeft(10, "0"c)
                DataAccess.ExecuteNonQuery("INSERT INTO PATIENT (PT_NO, PTD_REGDATE) VALUES (@p0, now())", sPtNo)
            End If
            DataAccess.ExecuteNonQuery("UPDATE PATIENT SET PTC_PROVIDER = @p1, MH_CODE = @p2, PTC_SERVICENO = @p3, PTC_PTNAME = @p4, PTC_FIRSTNAME = @p5, PTC_MIDDLENAME = @p6, " &
                "PTC_LASTNAME = @p7, PTC_PTTYPE = @p8, SA_CODE = @p9, PTD_DOB = @p10, PTN_YEARAGE = @p11, PTN_MONTHAGE = @p12, PTN_DAYAGE = @p13, PTC_SEX = @p14, " &
                "PTC_LOADD1 = @p15, PTC_LOADD2 = @p16, PTC_LOADD3 = @p17, PTC_LOADD4 = @p18, PTC_LOPHONE = @p19, PTC_PRPHONE = @p20, PTC_NATIONALITY = @p21, " &
                "PTC_NATIONCODE = @p22, PTC_EMAIL = @p23, PTC_MOBILE = @p24, PTC_FAX = @p25, PTC_REGION = @p26, PTC_RELIGION = @p27, PTC_LANGUAGE = @p28, " &
                "PTC_OCCUPATION = @p29, PTC_PRADD1 = @p30, PTC_PRADD2 = @p31, PTC_PRADD3 = @p32, PTC_ORGANISATION = @p33, PTC_MARITAL = @p34, PTC_NEXTOFKIN = @p35, " &
                "PTC_KINRELATION = @p36, PTC_FOREIGNER = @p37, PTC_COUNTRY = @p38, PTC_BLOODGROUP = @p39, PTC_CIVILID = @p40, PTC_SCHEME = @p41, PTC_PINCODE = @p42, " &
                "PTC_MLC = @p43, PTC_SOURCEINFO = @p44, PTC_INSURANCE = @p45, PTC_INSCOMPANY = @p46, DO_CODE = @p47 WHERE PT_NO = @p0",
                sPtNo, p.sProvider, p.mhcode, p.PtServiceNo, p.PtFullName, p.PtFirstName, p.PtMiddleName, p.PtLastName, p.PatientType, p.SalutationCode, p.PtDOB,
                p.YearAge, p.MonthAge, p.DayAge, p.PtGender, p.PtAddress1, p.PtAddress2, p.PtAddress3, p.PtAddress4, p.PtPhone, p.PrPhone, p.PtNationality,
                p.PtNationalityCode, p.PtEmail, p.PtMobile, p.PtFax, p.PtRegionCode, p.PtReligion, p.PtLanguage, p.Occupation, p.PrAdd1, p.PrAdd2, p.PrAdd3,
                p.Organisation, p.MartalStatus, p.NextOfKin, p.KinRelation, p.Foreigner, p.CountryCode, p.BloodGorup, p.CivilCardNo, p.SchemeCode, p.PtPinCode,
                p.ptmlc, p.SourceInfoCode, p.PtcInsurance, p.PtcInsuranceCompany, p.DO_CODE)
            Return sPtNo
        End Function

        ''' <summary>
        ''' The patient messages of the HIE log (HLHIE) for the CRM: OP visits (sOpCondition on
        ''' hlhie and visitdetl), admissions (HHC_ACKMSG A, sIpCondition on hlhie and ipadmiss) and
        ''' discharges (D, sDischargeCondition). The conditions are the caller's SQL, written for
        ''' Oracle (TRUNC, SYSDATE); the schema gives TRUNC of a timestamp and the query a SYSDATE.
        ''' </summary>
        Public Function Get_patdata_K7(ByVal sIpCondition As String, ByVal sOpCondition As String, ByVal sDischargeCondition As String, ByVal sRegNo As String) As DataTable
            Const sColumns As String = "hlhie.HHN_SLNO AS ""HHN_SLNO"", hlhie.PT_NO AS ""RegNo"", P.PTC_FIRSTNAME AS ""FirstName"", P.PTC_LASTNAME AS ""LastName"", " &
                "P.PTC_MOBILE AS ""MobileNo"", P.PTC_PRPHONE AS ""Bystander_MobileNo"", P.PTC_NATIONALITY AS ""NATIONALITY"", P.PTC_EMAIL AS ""Email"", " &
                "TO_CHAR(hlhie.HHD_DATE, 'DD/MM/YYYY HH24:MI:SS') AS ""Triggerdate"", "
            Const sPatient As String = "FROM HLHIE hlhie JOIN PATIENT P ON P.PT_NO = hlhie.PT_NO CROSS JOIN (SELECT LOCALTIMESTAMP(0) AS SYSDATE) k7now "
            Dim sIp As String = "SELECT " & sColumns & "'IP' AS ""PatientType"", ipadmiss.IPC_ROOMNO AS ""RoomNo"", ipadmiss.IPC_ROOMTYPE AS ""RoomType"", " &
                "TO_CHAR(ipadmiss.IPD_DATE, 'DD/MM/YYYY HH24:MI:SS') AS ""AdmitDate"", TO_CHAR(ipadmiss.IPD_DISC, 'DD/MM/YYYY HH24:MI:SS') AS ""DischargeDate"", "
            Return DataAccess.GetDataTable(
                "SELECT " & sColumns & "'OP' AS ""PatientType"", '' AS ""RoomNo"", '' AS ""RoomType"", TO_CHAR(visitdetl.VSD_DATE, 'DD/MM/YYYY HH24:MI:SS') AS ""AdmitDate"", " &
                "'' AS ""DischargeDate"", 'Visit' AS ""Status"", 'OP' AS ""PatientStatus"" " & sPatient &
                "JOIN (SELECT D.*, M.VSD_DATE FROM VISITDETL D JOIN VISITMAST M ON M.VSC_SLNO = D.VSC_SLNO) visitdetl ON visitdetl.VSC_SLNO = hlhie.VSC_SLNO AND visitdetl.PT_NO = hlhie.PT_NO " &
                "WHERE 1 = 1 " & sOpCondition &
                " UNION ALL " & sIp & "'Admitted' AS ""Status"", 'IP' AS ""PatientStatus"" " & sPatient & "JOIN IPADMISSION ipadmiss ON ipadmiss.IP_NO = hlhie.IP_NO " &
                "WHERE hlhie.HHC_ACKMSG = 'A' " & sIpCondition &
                " UNION ALL " & sIp & "'Discharged' AS ""Status"", 'Discharged' AS ""PatientStatus"" " & sPatient & "JOIN IPADMISSION ipadmiss ON ipadmiss.IP_NO = hlhie.IP_NO " &
                "WHERE hlhie.HHC_ACKMSG = 'D' " & sDischargeCondition & " ORDER BY 1")
        End Function

        ''' <summary>
        ''' Marks the HIE message as sent to the CRM.
        ''' </summary>
        Public Function Update_patdata_K7(ByVal nSlno As Object) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE HLHIE SET HHC_CRMUPDSTATUS = 'Y' WHERE HHN_SLNO = @p0", CLng(nSlno)) > 0
        End Function

        ''' <summary>
        ''' The patient sPatientNo: PT_NO, PTC_PTNAME, PTC_TYPE (C cash, R credit), PTC_MOBILE,
        ''' PTC_EMAIL, SC_CODE. The other arguments are not used by any caller (all pass "").
        ''' </summary>
        Public Function GetPatientById(ByVal sPatientNo As String, ByVal sArg2 As String, ByVal sArg3 As String, ByVal sArg4 As String, ByVal sArg5 As String, ByVal sArg6 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", COALESCE(PTC_TYPE, 'C') AS ""PTC_TYPE"", PTC_MOBILE AS ""PTC_MOBILE"", " &
                                           "PTC_EMAIL AS ""PTC_EMAIL"", PTC_SCHEME AS ""SC_CODE"" FROM PATIENT WHERE PT_NO = @p0", sPatientNo & "")
        End Function

    End Class

End Namespace

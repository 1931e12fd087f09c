Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Public Class PortalUserBLL

        ''' <summary>
        ''' sTokenType is "AppToken" or "UserToken"; only a token of the patient app counts.
        ''' </summary>
        Public Function VerifyAppToken(ByVal sToken As String, ByVal sTokenType As String) As Boolean
            Return New MobAppSettingsBLL().VerifyAppToken(PatientAppId, sToken, sTokenType, "")
        End Function

        Public Function InsertTransactionLog(ByVal oLog As MobappTransactionLog) As MobappTransactionLog
            DataAccess.ExecuteNonQuery("INSERT INTO MOBAPPTRANSACTIONLOG (APINAME, DESCRIPTION, MODULENAME, SUBMODULE, APPID, APPVERSION, CLIENTOS, " &
                                       "DEVICENAME, MH_CODE, DO_CODE, US_CODE, PUNSLONO, MEMBERID, PT_NO, HEADERDATA) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14)",
                                       oLog.APINAME, oLog.DESCRIPTION, oLog.MODULENAME, oLog.SUBMODULE, oLog.AppID, oLog.AppVersion, oLog.CLIENTOS,
                                       oLog.DeviceName, oLog.MH_CODE, oLog.DO_CODE, oLog.US_CODE, oLog.PUNSLONO, oLog.memberId, oLog.ptNo, oLog.headerData)
            Return oLog
        End Function

        ''' <summary>
        ''' The hospital's default salutation (SALUTATION with SAC_DEFAULT Y); "" when it has none.
        ''' </summary>
        Public Function GetDefaultSaCode(ByVal sMhCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT SA_CODE FROM SALUTATION WHERE MH_CODE = @p0 AND SAC_DEFAULT = 'Y' ORDER BY SA_CODE LIMIT 1", sMhCode) & ""
        End Function

        ''' <summary>Records that the user opened the app in the hospital (DOCTORLOGIN).</summary>
        Public Function AddDoctorLogin(ByVal sUserCode As String, ByVal sHospitalCode As String) As Boolean
            Return DataAccess.ExecuteNonQuery("INSERT INTO DOCTORLOGIN (US_CODE, MH_CODE) VALUES (@p0, @p1)", sUserCode & "", sHospitalCode & "") = 1
        End Function

        ''' <summary>The customers (insurance companies) of the hospital, by name or code, a page of them.</summary>
        Public Function GetInsuranceList(ByVal sSearchTerm As String, ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT CU_CODE AS ""CU_CODE"", CUC_NAME AS ""CUC_NAME"" FROM CUSTOMER WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (COALESCE(@p1, '') = '' OR CUC_NAME ILIKE '%' || @p1 || '%' OR CU_CODE ILIKE @p1 || '%') ORDER BY CUC_NAME " &
                                           "LIMIT CASE WHEN @p2 > 0 THEN @p2 END OFFSET CASE WHEN @p2 > 0 AND @p3 > 1 THEN (@p3 - 1) * @p2 ELSE 0 END",
                                           sHospitalCode & "", sSearchTerm & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The settings of the mobile app sAppId (MOBAPPSETTINGS); Nothing when it has none.
        ''' </summary>
        Public Function GetMobAppSettings(ByVal sAppId As String) As DataTable
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT * FROM MOBAPPSETTINGS WHERE MSC_APPID = @p0", sAppId & "")
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ''' <summary>
        ''' The path the images of the app sAppId are served from (MSC_IMAGEPATH); "" when none.
        ''' </summary>
        Public Function GetImagePath(ByVal sAppId As String) As String
            Return DataAccess.ExecuteScalar("SELECT MSC_IMAGEPATH FROM MOBAPPSETTINGS WHERE MSC_APPID = @p0", sAppId & "") & ""
        End Function

        Private Const PortalSettingsSql As String = "SELECT MH_CODE AS ""MH_CODE"", PSC_DEFPORTALUSCODE AS ""PSC_DEFPORTALUSCODE"", PSC_OPCNTRCODE AS ""PSC_OPCNTRCODE"", " &
            "PSC_DEFBKCCODE AS ""PSC_DEFBKCCODE"", PSC_PAYMENT AS ""PSC_PAYMENT"", PSC_PAYGATEWAY AS ""PSC_PAYGATEWAY"", PSC_REGCODE AS ""PSC_REGCODE"", " &
            "PSN_REGFEE AS ""PSN_REGFEE"", PSC_CONCODE AS ""PSC_CONCODE"", PSN_CONFEE AS ""PSN_CONFEE"", PSC_ADVCODE AS ""PSC_ADVCODE"", PSN_ADVFEE AS ""PSN_ADVFEE"", " &
            "PSN_APPGRACEDAY AS ""PSN_APPGRACEDAY"", PSC_ALLOWREGISTRATION AS ""PSC_ALLOWREGISTRATION"", PSC_DEFSACODE AS ""PSC_DEFSACODE"", PSC_DEFPORTALDOCODE AS ""PSC_DEFPORTALDOCODE"", PSC_DEFPORTALOUCODE AS ""PSC_DEFPORTALOUCODE"" FROM PORTALSETTINGS"

        ''' <summary>
        ''' The portal settings of the hospital (of every hospital when sHospitalCode is empty).
        ''' </summary>
        Public Function GetPortalSettings(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable(PortalSettingsSql & " WHERE (@p0 = '' OR MH_CODE = @p0) ORDER BY MH_CODE", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The portal settings of the hospital, as GetPortalSettings.
        ''' </summary>
        Public Function GetPortalGeneralSettings(ByVal sHospitalCode As String) As DataTable
            Return GetPortalSettings(sHospitalCode)
        End Function

        ''' <summary>
        ''' The booking parameters of the hospital: PSC_ALLOWREGISTRATION (whether a booking may
        ''' come without a patient number), PSN_APPGRACEDAY, the fee codes and fees (registration,
        ''' consultation, advance) and the hospital's MHN_MAXFUTUREAPPOINTDAYS.
        ''' </summary>
        Public Function GetAppParameterforAPI(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.MH_CODE AS ""MH_CODE"", S.PSC_ALLOWREGISTRATION AS ""PSC_ALLOWREGISTRATION"", S.PSN_APPGRACEDAY AS ""PSN_APPGRACEDAY"", " &
                                           "S.PSC_REGCODE AS ""PSC_REGCODE"", S.PSN_REGFEE AS ""PSN_REGFEE"", S.PSC_CONCODE AS ""PSC_CONCODE"", S.PSN_CONFEE AS ""PSN_CONFEE"", " &
                                           "S.PSC_ADVCODE AS ""PSC_ADVCODE"", S.PSN_ADVFEE AS ""PSN_ADVFEE"", M.MHN_MAXFUTUREAPPOINTDAYS AS ""MHN_MAXFUTUREAPPOINTDAYS"" " &
                                           "FROM PORTALSETTINGS S LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = S.MH_CODE WHERE S.MH_CODE = @p0", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The portal's booking parameters (of the first hospital that has portal settings):
        ''' PSN_APPGRACEDAY, the days ahead from today that booking opens.
        ''' </summary>
        Public Function GetMobPortalParameterforAPI() As DataTable
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""MH_CODE"", COALESCE(PSN_APPGRACEDAY, 0) AS ""PSN_APPGRACEDAY"" FROM PORTALSETTINGS ORDER BY MH_CODE LIMIT 1")
        End Function

        ''' <summary>
        ''' The hospital's OP counters: CN_CODE, CNC_DESC, BL_CODE.
        ''' </summary>
        Public Function GetOPCounters(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT CN_CODE AS ""CN_CODE"", CNC_DESC AS ""CNC_DESC"", BL_CODE AS ""BL_CODE"" FROM OPCOUNTER WHERE MH_CODE = @p0 ORDER BY CN_CODE", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' A patient number as the hospital keeps it: its digits left-padded with zeros to ten
        ''' ("306" gives "0000000306"). A number that is not all digits, or is longer, stays as given.
        ''' </summary>
        Public Function PatientNoConvert(ByVal sPatientNo As String) As String
            Dim s As String = (sPatientNo & "").Trim
            If s.Length = 0 OrElse s.Length > 10 OrElse Not s.All(AddressOf Char.IsDigit) Then Return s
            Return s.PadLeft(10, "0"c)
        End Function

        ''' <summary>
        ''' The patients whose birth date (sDob, dd/MM/yyyy), mobile number and number match those
        ''' given (an empty one matches any): PT_NO, PTC_PTNAME, PTD_DOB (yyyy/MM/dd), PTC_MOBILE,
        ''' PTC_SEX, SA_CODE, SAC_DESC, SAC_ALIAS.
        ''' </summary>
        Public Function GetMRDdetailsforAPI(ByVal sDob As String, ByVal sMobileNo As String, ByVal sPatientNo As String) As DataTable
            Dim oDob As Object = DBNull.Value
            Dim dDob As Date
            If (sDob & "").Trim.Length > 0 Then
                If Not Date.TryParseExact(sDob.Trim, {"dd/MM/yyyy", "dd-MM-yyyy", "dd.MM.yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDob) Then
                    dDob = Date.MinValue
                End If
                oDob = dDob
            End If
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", to_char(P.PTD_DOB, 'YYYY/MM/DD') AS ""PTD_DOB"", " &
                                           "P.PTC_MOBILE AS ""PTC_MOBILE"", P.PTC_SEX AS ""PTC_SEX"", P.SA_CODE AS ""SA_CODE"", S.SAC_DESC AS ""SAC_DESC"", S.SAC_ALIAS AS ""SAC_ALIAS"" " &
                                           "FROM PATIENT P LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE " &
                                           "WHERE (@p0::timestamp IS NULL OR P.PTD_DOB::date = @p0::date) AND (@p1 = '' OR P.PTC_MOBILE = @p1) AND (@p2 = '' OR P.PT_NO = @p2) " &
                                           "ORDER BY P.PT_NO", oDob, sMobileNo & "", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The portal users with the mobile number: pun_slno, the first one first.
        ''' </summary>
        Public Function GetUserId(ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""pun_slno"" FROM PORTALUSER WHERE PUC_MOBILE = @p0 ORDER BY PUN_SLNO", sMobileNo & "")
        End Function

        ''' <summary>
        ''' The hospitals, only those where the doctor has sessions when sDoctorCode is given and
        ''' where the department's doctors have when sDepartmentCode is: hospitalcode,
        ''' hospitalname, hospitalshortname, hospitaladdress, MHC_IMAGEPATH, MHC_LATITUDE,
        ''' MHC_LONGITUDE, MHC_RADIUS; by name, descending when sSort is "desc".
        ''' </summary>
        Public Function GetHospitalListForAPI(ByVal sDoctorCode As String, ByVal sDepartmentCode As String, ByVal sSort As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.MH_CODE AS ""hospitalcode"", M.MHC_DESC AS ""hospitalname"", M.MHC_ALIAS AS ""hospitalshortname"", " &
                                           "M.MHC_ADDRESS AS ""hospitaladdress"", M.MHC_IMAGEPATH AS ""MHC_IMAGEPATH"", M.MHC_LATITUDE AS ""MHC_LATITUDE"", " &
                                           "M.MHC_LONGITUDE AS ""MHC_LONGITUDE"", M.MHC_RADIUS AS ""MHC_RADIUS"" FROM MULTIHOSPITAL M " &
                                           "WHERE (@p0 = '' AND @p1 = '') OR EXISTS (SELECT 1 FROM DOCTORSESSION S JOIN DOCTOR D ON D.DO_CODE = S.DO_CODE " &
                                           "WHERE S.MH_CODE = M.MH_CODE AND (@p0 = '' OR D.DO_CODE = @p0) AND (@p1 = '' OR D.DP_CODE = @p1)) " &
                                           "ORDER BY M.MHC_DESC " & SortWord(sSort) & ", M.MH_CODE", sDoctorCode & "", sDepartmentCode & "")
        End Function

        ''' <summary>
        ''' The departments of the doctors who have sessions at the hospital (any when empty), only
        ''' the doctor's when sDoctorCode is given, only of the group sDeptGroup when given ("N",
        ''' as PatientAPI passes it, is no group):
        ''' dp_code, dpc_desc, dpc_alias, dpc_imagepath; by name, descending when sSort is "desc".
        ''' </summary>
        Public Function GetDepartmentListForAPI(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSort As String, ByVal sDeptGroup As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.DP_CODE AS ""dp_code"", P.DPC_DESC AS ""dpc_desc"", P.DPC_ALIAS AS ""dpc_alias"", P.DPC_IMAGEPATH AS ""dpc_imagepath"" " &
                                           "FROM DEPARTMENT P WHERE (@p2 IN ('', 'N') OR P.DPC_GROUP = @p2) AND EXISTS (SELECT 1 FROM DOCTOR D JOIN DOCTORSESSION S ON S.DO_CODE = D.DO_CODE " &
                                           "WHERE D.DP_CODE = P.DP_CODE AND (@p0 = '' OR S.MH_CODE = @p0) AND (@p1 = '' OR D.DO_CODE = @p1)) " &
                                           "ORDER BY P.DPC_DESC " & SortWord(sSort) & ", P.DP_CODE", sHospitalCode & "", sDoctorCode & "", sDeptGroup & "")
        End Function

        ''' <summary>
        ''' The doctors with sessions at each hospital (the one given, or all), one row a doctor and
        ''' hospital, of the department (DP_CODE) and group given, whose name holds sDoctorName:
        ''' do_code, doc_name, doc_alias, doc_qual, sp_code and spc_desc (his speciality),
        ''' hospitalcode, hospitalname, don_avgreview, don_reviewtotcount, doc_imagepath, SAC_DESC (his salutation).
        ''' </summary>
        Public Function GetDoctorListForAPI(ByVal sHospitalCode As String, ByVal sDepartmentCode As String, ByVal sSort As String, ByVal sDoctorName As String, ByVal sDeptGroup As String) As DataTable
            Return DataAccess.GetDataTable("SELECT DISTINCT D.DO_CODE AS ""do_code"", D.DOC_NAME AS ""doc_name"", D.DOC_ALIAS AS ""doc_alias"", D.DOC_QUAL AS ""doc_qual"", " &
                                           "D.SP_CODE AS ""sp_code"", C.SPC_DESC AS ""spc_desc"", M.MH_CODE AS ""hospitalcode"", M.MHC_DESC AS ""hospitalname"", " &
                                           "D.DON_AVGREVIEW AS ""don_avgreview"", D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", D.DOC_IMAGEPATH AS ""doc_imagepath"", A.SAC_DESC AS ""SAC_DESC"" FROM DOCTOR D " &
                                           "JOIN DOCTORSESSION S ON S.DO_CODE = D.DO_CODE JOIN MULTIHOSPITAL M ON M.MH_CODE = S.MH_CODE " &
                                           "LEFT JOIN SPECIALITY C ON C.SP_CODE = D.SP_CODE LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN SALUTATION A ON A.SA_CODE = D.SA_CODE " &
                                           "WHERE (@p0 = '' OR S.MH_CODE = @p0) AND (@p1 = '' OR D.DP_CODE = @p1) AND (@p2 = '' OR D.DOC_NAME ILIKE '%' || @p2 || '%') " &
                                           "AND (@p3 IN ('', 'N') OR P.DPC_GROUP = @p3) ORDER BY 2 " & SortWord(sSort) & ", 1, 7",
                                           sHospitalCode & "", sDepartmentCode & "", sDoctorName & "", sDeptGroup & "")
        End Function

        Private Shared Function SortWord(ByVal sSort As String) As String
            Return If((sSort & "").Trim.ToUpper = "DESC", "DESC", "ASC")
        End Function

        ''' <summary>
        ''' The doctor at the hospital with his department and the hospital's place: do_code,
        ''' doc_name, doc_alias, doc_qual, doc_imagepath, dp_code, dpc_desc, don_avgreview,
        ''' don_reviewtotcount, hospitalCode, hospitalName, hospitalAddress, mhc_latitude,
        ''' mhc_longitude, mhc_radius, MHC_IMAGEPATH, DOC_LANGUAGES, doc_profile, spc_desc (his speciality).
        ''' </summary>
        Public Function GetDoctorProfileForAPI(ByVal sHospitalCode As String, ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""do_code"", D.DOC_NAME AS ""doc_name"", D.DOC_ALIAS AS ""doc_alias"", D.DOC_QUAL AS ""doc_qual"", " &
                                           "D.DOC_IMAGEPATH AS ""doc_imagepath"", D.DP_CODE AS ""dp_code"", P.DPC_DESC AS ""dpc_desc"", D.DON_AVGREVIEW AS ""don_avgreview"", " &
                                           "D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", M.MH_CODE AS ""hospitalCode"", M.MHC_DESC AS ""hospitalName"", " &
                                           "M.MHC_ADDRESS AS ""hospitalAddress"", M.MHC_LATITUDE AS ""mhc_latitude"", M.MHC_LONGITUDE AS ""mhc_longitude"", " &
                                           "M.MHC_RADIUS AS ""mhc_radius"", M.MHC_IMAGEPATH AS ""MHC_IMAGEPATH"", D.DOC_LANGUAGES AS ""DOC_LANGUAGES"", D.DOC_PROFILE AS ""doc_profile"", C.SPC_DESC AS ""spc_desc"" FROM DOCTOR D " &
                                           "JOIN MULTIHOSPITAL M ON M.MH_CODE = @p0 LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN SPECIALITY C ON C.SP_CODE = D.SP_CODE WHERE D.DO_CODE = @p1",
                                           sHospitalCode & "", sDoctorCode & "")
        End Function

        ''' <summary>
        ''' The doctor's sessions at the hospital with their token settings: CS_CODE, CSC_DESC,
        ''' CSN_STIME and CSN_ETIME (today at the session's hours), ssc_mhcode, Total,
        ''' ssn_inettoken, ssn_inetstart, ssn_advstep, SSN_DURATION, DOC_NONCON, DOC_TELECONSULT.
        ''' </summary>
        Public Function GetDoctorSessions(ByVal sDoctorCode As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.CS_CODE AS ""CS_CODE"", C.CSC_DESC AS ""CSC_DESC"", current_date + C.CSN_STIME AS ""CSN_STIME"", " &
                                           "current_date + C.CSN_ETIME AS ""CSN_ETIME"", S.MH_CODE AS ""ssc_mhcode"", S.SSN_TOTAL AS ""Total"", " &
                                           "S.SSN_INETTOKEN AS ""ssn_inettoken"", S.SSN_INETSTART AS ""ssn_inetstart"", S.SSN_ADVSTEP AS ""ssn_advstep"", " &
                                           "S.SSN_DURATION AS ""SSN_DURATION"", S.DOC_NONCON AS ""DOC_NONCON"", D.DOC_TELECONSULT AS ""DOC_TELECONSULT"" " &
                                           "FROM DOCTORSESSION S JOIN CONSULTSESSION C ON C.CS_CODE = S.CS_CODE JOIN DOCTOR D ON D.DO_CODE = S.DO_CODE " &
                                           "WHERE S.DO_CODE = @p0 AND S.MH_CODE = @p1 ORDER BY C.CSN_STIME, S.CS_CODE", sDoctorCode & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The doctor's sessions at the hospital: CS_CODE, CSC_DESC.
        ''' </summary>
        Public Function GetDoctorCession(ByVal sHospitalCode As String, ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.CS_CODE AS ""CS_CODE"", C.CSC_DESC AS ""CSC_DESC"" FROM DOCTORSESSION S JOIN CONSULTSESSION C ON C.CS_CODE = S.CS_CODE " &
                                           "WHERE S.MH_CODE = @p0 AND S.DO_CODE = @p1 ORDER BY C.CSN_STIME, S.CS_CODE", sHospitalCode & "", sDoctorCode & "")
        End Function

        ''' <summary>
        ''' Whether the doctor gives teleconsultations, when he has that session at the hospital:
        ''' DOC_TELECONSULT.
        ''' </summary>
        Public Function GetTeleconsultEnabled(ByVal sDoctorCode As String, ByVal sHospitalCode As String, ByVal sSessionCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DOC_TELECONSULT AS ""DOC_TELECONSULT"" FROM DOCTOR D JOIN DOCTORSESSION S ON S.DO_CODE = D.DO_CODE " &
                                           "WHERE D.DO_CODE = @p0 AND S.MH_CODE = @p1 AND S.CS_CODE = @p2", sDoctorCode & "", sHospitalCode & "", sSessionCode & "")
        End Function

        ''' <summary>
        ''' Whether the doctor gives teleconsultations, when he consults at the hospital:
        ''' DOC_TELECONSULT.
        ''' </summary>
        Public Function GetTimeTeleconsultEnabled(ByVal sDoctorCode As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DOC_TELECONSULT AS ""DOC_TELECONSULT"" FROM DOCTOR D WHERE D.DO_CODE = @p0 AND " &
                                           "(EXISTS (SELECT 1 FROM DOCTORSESSION S WHERE S.DO_CODE = D.DO_CODE AND S.MH_CODE = @p1) OR " &
                                           "EXISTS (SELECT 1 FROM DOCTORSCHEDULE S WHERE S.DO_CODE = D.DO_CODE AND S.MH_CODE = @p1))", sDoctorCode & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The booked (neither cancelled nor blocked) appointments of the doctor's session on the day.
        ''' </summary>
        Public Function GetAppointmentCountForToken(ByVal sSessionCode As String, ByVal dDate As Date, ByVal sDoctorCode As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_SESSIONCODE = @p0 AND APBK_APPDATE::date = @p1::date " &
                                                 "AND APBK_DOCTORCODE = @p2 AND APBK_APPCANCEL = 'N'", sSessionCode & "", dDate.Date, sDoctorCode & ""))
        End Function

        ''' <summary>
        ''' The booked appointments of the doctor's session at the hospital on the day that came
        ''' through the module sMode (APBK_APPFROMMODULE): the internet tokens it used.
        ''' </summary>
        Public Function GetPortalAppointmentCount_Token(ByVal dDate As Date, ByVal sSessionCode As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sMode As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_APPDATE::date = @p0::date AND APBK_SESSIONCODE = @p1 " &
                                                 "AND APBK_LOCALHOSPITALCODE = @p2 AND APBK_DOCTORCODE = @p3 AND APBK_APPCANCEL = 'N' " &
                                                 "AND APBK_APPFROMMODULE = @p4", dDate.Date, sSessionCode & "", sHospitalCode & "", sDoctorCode & "", sMode & ""))
        End Function

        ''' <summary>
        ''' The doctor's booked appointments from today on, at the hospital, or at every hospital
        ''' when sCentralHospital is "Y".
        ''' </summary>
        Public Function GetAppointmentCount(ByVal sCentralHospital As String, ByVal sDoctorCode As String, ByVal sHospitalCode As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_DOCTORCODE = @p0 AND APBK_APPCANCEL = 'N' " &
                                                 "AND APBK_APPDATE >= current_date AND (@p1 = 'Y' OR APBK_LOCALHOSPITALCODE = @p2)",
                                                 sDoctorCode & "", sCentralHospital & "", sHospitalCode & ""))
        End Function

        ''' <summary>
        ''' The next token of the doctor's session at the hospital on the day: one more than the
        ''' highest given, past every range of tokens blocked for them (APPBLOCK). sArg5 is not used by
        ''' any caller (all pass "").
        ''' </summary>
        Public Function GenerateToken(ByVal dDate As Date, ByVal sDoctorCode As String, ByVal sSessionCode As String, ByVal sHospitalCode As String, ByVal sArg5 As String) As Integer
            Dim iToken As Integer = CInt(DataAccess.ExecuteScalar("SELECT COALESCE(MAX(APBK_APPTOKEN), 0) + 1 FROM APPBOOKING WHERE APBK_APPDATE::date = @p0::date " &
                                                                  "AND APBK_DOCTORCODE = @p1 AND APBK_SESSIONCODE = @p2 AND APBK_LOCALHOSPITALCODE = @p3",
                                                                  dDate.Date, sDoctorCode & "", sSessionCode & "", sHospitalCode & ""))
            For Each r As DataRow In DataAccess.GetDataTable("SELECT APN_FROMTOKEN, APN_TOTOKEN FROM APPBLOCK WHERE AB_DATE::date = @p0::date AND AB_DOCTORCODE = @p1 " &
                                                             "AND AB_SESSIONCODE = @p2 AND MH_CODE = @p3 AND APN_FROMTOKEN IS NOT NULL AND APN_TOTOKEN IS NOT NULL ORDER BY APN_FROMTOKEN",
                                                             dDate.Date, sDoctorCode & "", sSessionCode & "", sHospitalCode & "").Rows
                If iToken >= r("APN_FROMTOKEN") AndAlso iToken <= r("APN_TOTOKEN") Then iToken = r("APN_TOTOKEN") + 1
            Next
            Return iToken
        End Function

        ''' <summary>
        ''' Blocks the appointment: saves it as given (ApBk_AppCancel "Y" until it is confirmed)
        ''' and returns it with its ApBk_SLNO; its PortalUserCode is kept as PUN_SLNO, the portal user
        ''' of its mobile number when none is given. Throws "Salutation Can't be null" without a
        ''' salutation, and "Something Went Wrong, Try again." when a booked appointment already holds
        ''' that token (or that time). bSendMessage is not used.
        ''' </summary>
        Public Function GenerateCancelledAppointment(ByVal oApp As AppointmentDto, ByVal bSendMessage As Boolean) As AppointmentDto
            If (oApp.ApBk_PtSalutationCode & "").Trim.Length = 0 Then Throw New Exception("Salutation Can't be null")
            If AppointmentBLL.IsTaken(oApp) Then Throw New Exception("Something Went Wrong, Try again.")
            If (oApp.PortalUserCode & "").Trim.Length = 0 Then
                Dim dtUser As DataTable = GetUserId(oApp.ApBk_PtMobile & "")
                oApp.PortalUserCode = If(dtUser.Rows.Count > 0, dtUser.Rows(0)("pun_slno").ToString, "")
            End If
            Return AppointmentBLL.Insert(oApp, If(oApp.PortalUserCode = "", Nothing, oApp.PortalUserCode))
        End Function

        ''' <summary>
        ''' Confirms the blocked appointment oApp.BkSlno with the payment's outcome sStatus. "S":
        ''' the receipt oReceipt (when fees were paid) is saved and the appointment booked
        ''' (APBK_APPCANCEL oApp.ADCCANCEL) with the payment reference and the patient's mobile and
        ''' e-mail; True, or False when the hospital has no blocked appointment BkSlno. "F": the
        ''' appointment stays blocked with the reference and the remark "Payment failed"; False.
        ''' Any other status: a message, and nothing changes.
        ''' </summary>
        Public Function UpdateAppointmentStatus(ByVal oApp As PortalAppointmnetDTO, ByVal oReceipt As PortalReceiptMastDTO, ByVal sStatus As String) As Object
            Dim iSlno As Integer = CInt(Val(oApp.BkSlno))
            If sStatus = "F" Then
                DataAccess.ExecuteNonQuery("UPDATE APPBOOKING SET APBK_APPCANCELREMARK = 'Payment failed', APBK_REFNUMBER = @p2, APBK_RESPONSE = @p3 " &
                                           "WHERE APBK_SLNO = @p0 AND APBK_LOCALHOSPITALCODE = @p1 AND APBK_APPCANCEL = 'Y'",
                                           iSlno, oApp.MultiHospitalCode & "", oApp.RefNumber & "", oApp.ResponseString & "")
                Return False
            End If
            If sStatus <> "S" Then Return "Payment status " & sStatus & " is not known; the appointment is not confirmed."
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_SLNO = @p0 AND APBK_LOCALHOSPITALCODE = @p1 AND APBK_APPCANCEL = 'Y'",
                                             iSlno, oApp.MultiHospitalCode & "")) = 0 Then Return False
            Dim oReceiptNo As Object = DBNull.Value
            If oReceipt IsNot Nothing Then
                oReceiptNo = DataAccess.ExecuteScalar("INSERT INTO RECEIPTMAST (MH_CODE, BL_CODE, CN_CODE, BKC_CODE, PT_NO, SA_CODE, RPC_PTNAME, RPC_ENT, RPN_GROAMT, " &
                    "RPN_DISAMT, RPN_NETAMT, RPN_CARD, RPC_CACR, RPC_TYPE, RPC_PATIENT, DO_CODE, US_CODE, APBK_SLNO, RPC_REFNUMBER) VALUES " &
                    "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18) RETURNING RP_SLNO",
                    oReceipt.MultiHospitalCode & "", oReceipt.Blcode & "", oReceipt.CnCode & "", oReceipt.BKC_CODE & "", oReceipt.PtNo & "", oReceipt.Sacode & "",
                    oReceipt.Ptname & "", oReceipt.RpcEnt & "", oReceipt.RPMGROAMT, oReceipt.RPNDISAMT, oReceipt.RPNNETAMT, oReceipt.RPNCARD, oReceipt.RpcCACR & "",
                    oReceipt.RpcType & "", oReceipt.RPCPATIENT & "", oReceipt.DO_CODE & "", oReceipt.UserCode & "", iSlno, oApp.RefNumber & "")
                For Each oLine As PortalReceiptDetlDTO In oReceipt.LstDetlDto
                    DataAccess.ExecuteNonQuery("INSERT INTO RECEIPTDETL (RP_SLNO, RPC_CNT, RPC_CODE, PD_CODE, RPN_GROAMT, RPN_DISPER, RPN_DISAMT, RPN_NETAMT, RPC_CACR, " &
                                               "DO_CODE, US_CODE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)",
                                               oReceiptNo, oLine.RPC_CNT & "", oLine.RPC_CODE & "", oLine.PD_CODE & "", oLine.RPN_GROAMT, oLine.RPN_DISPER, oLine.RPN_DISAMT,
                                               oLine.RPN_NETAMT, oLine.RPC_CACR & "", oLine.DO_CODE & "", oLine.UserCode & "")
                Next
            End If
            Return DataAccess.ExecuteNonQuery("UPDATE APPBOOKING SET APBK_APPCANCEL = @p2, APBK_APPCANCELREMARK = '', APBK_REFNUMBER = @p3, APBK_RESPONSE = @p4, " &
                                              "APBK_PTMOBILE = @p5, APBK_PTEMAIL = @p6, APBK_CONSULTFEE = @p7, APBK_APPUSERCODE = COALESCE(NULLIF(@p8, ''), APBK_APPUSERCODE), " &
                                              "RP_SLNO = @p9 WHERE APBK_SLNO = @p0 AND APBK_LOCALHOSPITALCODE = @p1 AND APBK_APPCANCEL = 'Y'",
                                              iSlno, oApp.MultiHospitalCode & "", oApp.ADCCANCEL & "", oApp.RefNumber & "", oApp.ResponseString & "",
                                              oApp.Mobile & "", oApp.Email & "", oApp.ADCCONSULTFEE & "", oApp.UserCode & "", oReceiptNo) > 0
        End Function

        ''' <summary>
        ''' The tests (PD_CODE) of the patient's lab bill sBillNo at the hospital (its items in
        ''' BILLDETL) that have a result, with the bill's serial (BMC_SLNO). The other arguments are not used by any
        ''' caller (all pass "").
        ''' </summary>
        Public Function GetLabBillDetailsChatbot(ByVal sBillNo As String, ByVal sPatientNo As String, ByVal sArg3 As String, ByVal sHospitalCode As String,
                                                 ByVal sArg5 As String, ByVal sArg6 As String, ByVal sArg7 As String, ByVal sArg8 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.PD_CODE AS ""PD_CODE"", D.BMC_SLNO AS ""BMC_SLNO"" FROM BILLDETL D JOIN BILLMAST B ON B.BL_SLNO = D.BMC_SLNO " &
                                           "WHERE B.BLC_BILLNO = @p0 AND B.PT_NO = @p1 AND B.MH_CODE = @p2 AND EXISTS (SELECT 1 FROM LABRESULT R " &
                                           "WHERE R.BMC_SLNO = D.BMC_SLNO AND R.BMC_CNT = D.BMC_CNT) ORDER BY D.BMC_CNT", sBillNo & "", sPatientNo & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' A page of the doctors with sessions at the hospital, iListCount a page (all when 0),
        ''' page iPageIndex (0 and 1 are the first): DO_CODE, DOC_NAME, Qualification, DOC_MOBILE,
        ''' DPC_DESC, COMBINED_IMAGEPATH (the patient app's image path joined to his image).
        ''' </summary>
        Public Function GetDoctorDetail(ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_QUAL AS ""Qualification"", D.DOC_MOBILE AS ""DOC_MOBILE"", " &
                                           "P.DPC_DESC AS ""DPC_DESC"", COALESCE((SELECT MSC_IMAGEPATH FROM MOBAPPSETTINGS WHERE MSC_APPID = 'PatientApp'), '') || D.DOC_IMAGEPATH AS ""COMBINED_IMAGEPATH"" " &
                                           "FROM DOCTOR D LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE " &
                                           "WHERE EXISTS (SELECT 1 FROM DOCTORSESSION S WHERE S.DO_CODE = D.DO_CODE AND S.MH_CODE = @p0) ORDER BY D.DOC_NAME, D.DO_CODE " &
                                           "LIMIT CASE WHEN @p1 > 0 THEN @p1 END OFFSET CASE WHEN @p1 > 0 THEN GREATEST(@p2 - 1, 0) * @p1 ELSE 0 END",
                                           sHospitalCode & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The doctor's leave at the hospital on the day sDate (yyyy/MM/dd, yyyy-MM-dd or
        ''' dd/MM/yyyy), of the session or of the whole day: DO_CODE, CS_CODE, DLD_DATE, DLC_REASON.
        ''' </summary>
        Public Function GetDoctorLeaveLsit(ByVal sDate As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSessionCode As String) As DataTable
            Dim dDate As Date
            If Not Date.TryParseExact((sDate & "").Trim, {"yyyy/MM/dd", "yyyy-MM-dd", "dd/MM/yyyy", "dd-MM-yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDate) Then
                Throw New ArgumentException("Leave date " & sDate & " is not a date")
            End If
            Return DataAccess.GetDataTable("SELECT DO_CODE AS ""DO_CODE"", CS_CODE AS ""CS_CODE"", DLD_DATE AS ""DLD_DATE"", DLC_REASON AS ""DLC_REASON"" FROM DOCTORLEAVE " &
                                           "WHERE DLD_DATE::date = @p0::date AND MH_CODE = @p1 AND DO_CODE = @p2 AND (CS_CODE IS NULL OR CS_CODE = @p3)",
                                           dDate, sHospitalCode & "", sDoctorCode & "", sSessionCode & "")
        End Function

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
        ''' (marked arrived, or a visit saved for that booking); "0" when none has.
        ''' </summary>
        Public Function GetLastConsultedToken(ByVal sDoctorCode As String, ByVal sSessionCode As String, ByVal sHospitalCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT COALESCE(MAX(A.APBK_APPTOKEN), 0) FROM APPBOOKING A WHERE A.APBK_DOCTORCODE = @p0 AND A.APBK_SESSIONCODE = @p1 " &
                                            "AND A.APBK_LOCALHOSPITALCODE = @p2 AND A.APBK_APPDATE::date = current_date AND A.APBK_APPCANCEL = 'N' " &
                                            "AND (A.APBK_APPARRIVALMARK = 'Y' OR EXISTS (SELECT 1 FROM VISITMAST M WHERE M.APBK_SLNO = A.APBK_SLNO))",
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
            Return CheckUserNameAvailability((sUserName & "").Trim) Is Nothing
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
            DataAccess.ExecuteNonQuery("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PTC_NAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE, PTC_EMAIL, PTC_LOPHONE, " &
                                       "PTC_ADD1, PTC_ADD2, PTC_ADD3, PTC_ADD4, PTC_LOPIN, PPC_RELATION, PPN_ACTIVE) VALUES " &
                                       "(@p0, @p1, @p2, NULLIF(@p3, ''), @p4, @p5::timestamp, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, 1)",
                                       iPun, iMember, oPatient.PtName & "", oPatient.Salutation & "", oPatient.Gender & "", ToDateArg(oPatient.Dob), oPatient.Mobile & "",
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

        ''' <summary>
        ''' The patient sPatientNo when his mobile number (when given) and birth date (when not
        ''' Date.MinValue) match: PT_NO, PTC_PTNAME, PTC_MOBILE, PTD_DOB. No row otherwise.
        ''' </summary>
        Public Function ValidatePatient(ByVal sPatientNo As String, ByVal sMobileNo As String, ByVal dDob As Date) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", PTC_MOBILE AS ""PTC_MOBILE"", PTD_DOB AS ""PTD_DOB"" FROM PATIENT " &
                                           "WHERE PT_NO = @p0 AND (@p1 = '' OR PTC_MOBILE = @p1) AND (@p2::timestamp IS NULL OR PTD_DOB::date = @p2::date)",
                                           (sPatientNo & "").Trim, (sMobileNo & "").Trim, ToDateArg(dDob))
        End Function

        ''' <summary>
        ''' As ValidatePatient; a message instead of the table when nothing matches.
        ''' </summary>
        Public Function ValidatePatientFromAPI(ByVal sPatientNo As String, ByVal sMobileNo As String, ByVal dDob As Date) As Object
            Dim dt As DataTable = ValidatePatient(sPatientNo, sMobileNo, dDob)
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

        ''' <summary>True when the booking sBookingId was made by the portal user sUserId or is of one of his patients.</summary>
        Public Function IsBookingOfUser(ByVal sBookingId As String, ByVal sUserId As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING A WHERE A.APBK_SLNO::text = @p1 AND (A.PUN_SLNO = @p0::text OR A.APBK_PTNO IN " &
                                                 PatientsOfUserSql & ")", CInt(Val(sUserId & "")), (sBookingId & "").Trim)) > 0
        End Function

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

        Private Const PatientAppId As String = "PatientApp"

        ''' <summary>
        ''' The columns of a member with his user, in the names the callers read.
        ''' </summary>
        Private Const MemberColumns As String = "U.PUN_SLNO AS ""pun_slno"", U.PUC_NAME AS ""puc_name"", U.PUC_DISPLAYNAME AS ""puc_displayname"", " &
            "U.PUN_ACTIVE AS ""pun_active"", U.PT_NO AS ""puc_ptno"", M.PPN_MEMBERSLNO AS ""PPN_MEMBERSLNO"", COALESCE(M.PT_NO, '') AS ""pt_no"", " &
            "M.PTC_NAME AS ""ptc_ptname"", M.PTC_NAME AS ""ptc_name"", M.SA_CODE AS ""sa_code"", S.SAC_DESC AS ""sac_desc"", S.SAC_ALIAS AS ""sac_alias"", " &
            "M.PTC_SEX AS ""ptc_sex"", to_char(M.PTD_DOB, 'DD/MM/YYYY') AS ""ptd_dob"", M.PTC_MOBILE AS ""ptc_mobile"", M.PTC_EMAIL AS ""ptc_email"", " &
            "M.PTC_LOPHONE AS ""ptc_lophone"", M.PTC_ADD1 AS ""ptc_loadd1"", M.PTC_ADD2 AS ""ptc_loadd2"", M.PTC_ADD3 AS ""ptc_loadd3"", " &
            "M.PTC_ADD4 AS ""ptc_loadd4"", M.PTC_ADD1 AS ""ptc_add1"", M.PTC_ADD1 AS ""ptc_pradd1"", M.PTC_ADD2 AS ""ptc_pradd2"", M.PTC_ADD3 AS ""ptc_pradd3"", " &
            "M.PTC_ADD4 AS ""ptc_pradd4"", M.PTC_LOPIN AS ""ptc_lopin"", COALESCE(M.PPC_PHOTO, '') AS ""ptphoto"", " &
            "M.PPC_RELATION AS ""Relation"", M.PPN_ACTIVE AS ""PPN_ACTIVE"", M.PPC_OTP AS ""ppc_otp"", " &
            "to_char(M.PPD_OTPGENTIME, 'YYYY-MM-DD HH24:MI:SS') AS ""ppd_otpgentime"", P.PTC_SCHEME AS ""sc_code"", C.SCC_DESC AS ""sc_name"" " &
            "FROM PORTALUSER U JOIN PORTALPATIENT M ON M.PUN_SLNO = U.PUN_SLNO LEFT JOIN SALUTATION S ON S.SA_CODE = M.SA_CODE " &
            "LEFT JOIN PATIENT P ON P.PT_NO = M.PT_NO LEFT JOIN SCHEME C ON C.SC_CODE = P.PTC_SCHEME "

        Private Shared Function ToDob(ByVal sDate As String) As Object
            Dim d As Date
            If Date.TryParseExact((sDate & "").Trim, {"dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy", "yyyy-MM-dd", "yyyy/MM/dd"},
                                  Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return DBNull.Value
        End Function

        Private Shared Function ToDateArg(ByVal oDate As Object) As Object
            If oDate Is Nothing OrElse IsDBNull(oDate) Then Return DBNull.Value
            If TypeOf oDate Is Date Then Return If(CDate(oDate) = Date.MinValue, DBNull.Value, oDate)
            Return ToDob(oDate.ToString)
        End Function

        Private Shared Function UserKey(ByVal sUserId As Object) As String
            Return (sUserId & "").Trim
        End Function

#Region "Users, tokens and OTP"

        ''' <summary>
        ''' The user sUserId when sUserToken is a token of his: pun_slno, puc_name, PT_NO.
        ''' </summary>
        Public Function VerifyUserId(ByVal sUserId As String, ByVal sUserToken As String) As DataTable
            Return DataAccess.GetDataTable("SELECT U.PUN_SLNO AS ""pun_slno"", U.PUC_NAME AS ""puc_name"", U.PT_NO AS ""PT_NO"" FROM PORTALUSER U " &
                                           "WHERE U.PUN_SLNO::text = @p0 AND EXISTS (SELECT 1 FROM USERTOKEN T WHERE T.US_CODE = U.PUN_SLNO::text AND T.UT_TOKEN = @p1)",
                                           UserKey(sUserId), sUserToken & "")
        End Function

        ''' <summary>
        ''' A new random token: Tok.
        ''' </summary>
        Public Function GeneratingToken() As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("Tok", GetType(String))
            dt.Rows.Add(Guid.NewGuid.ToString("N") & Guid.NewGuid.ToString("N"))
            Return dt
        End Function

        ''' <summary>
        ''' A new random six-digit OTP: otp.
        ''' </summary>
        Public Function GeneratingOtp() As DataTable
            Dim dt As New DataTable
            dt.Columns.Add("otp", GetType(String))
            Dim b(3) As Byte
            Using rng = Security.Cryptography.RandomNumberGenerator.Create()
                rng.GetBytes(b)
            End Using
            dt.Rows.Add((BitConverter.ToUInt32(b, 0) Mod 900000UI + 100000UI).ToString)
            Return dt
        End Function

        ''' <summary>
        ''' Keeps sToken as a token of the user under the app "PatientApp": apc_token.
        ''' </summary>
        Public Function InsertAppToken(ByVal sToken As String, ByVal sUserId As String) As DataTable
            DataAccess.ExecuteNonQuery("INSERT INTO USERTOKEN (UT_APPID, UT_TOKEN, US_CODE) VALUES (@p0, @p1, @p2)", PatientAppId, sToken & "", UserKey(sUserId))
            Return DataAccess.GetDataTable("SELECT UT_TOKEN AS ""apc_token"" FROM USERTOKEN WHERE UT_TOKEN = @p0 AND US_CODE = @p1", sToken & "", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' Removes the user's tokens.
        ''' </summary>
        Public Function DeleteUserToken(ByVal sUserId As String) As Boolean
            DataAccess.ExecuteNonQuery("DELETE FROM USERTOKEN WHERE UT_APPID = @p0 AND US_CODE = @p1", PatientAppId, UserKey(sUserId))
            Return True
        End Function

        ''' <summary>
        ''' Ends the session of the token: True when it was the user's.
        ''' </summary>
        Public Function LogOut(ByVal sUserId As String, ByVal sUserToken As String) As Boolean
            Return DataAccess.ExecuteNonQuery("DELETE FROM USERTOKEN WHERE US_CODE = @p0 AND UT_TOKEN = @p1", UserKey(sUserId), sUserToken & "") > 0
        End Function

        ''' <summary>
        ''' The login check: CNT 0 when no user has the name, 1 when the password is wrong, 2 when
        ''' both match; puc_ptno the user's patient number.
        ''' </summary>
        Public Function userlogin(ByVal sUserName As String, ByVal sPassword As String) As DataTable
            Return DataAccess.GetDataTable("SELECT CASE WHEN U.PUN_SLNO IS NULL THEN 0 WHEN U.PUC_PASS = @p1 THEN 2 ELSE 1 END AS ""CNT"", " &
                                           "COALESCE(U.PT_NO, '') AS ""puc_ptno"" FROM (SELECT 1) X LEFT JOIN PORTALUSER U ON UPPER(U.PUC_NAME) = UPPER(@p0)",
                                           sUserName & "", EncryptPortalPassword(sPassword))
        End Function

        ''' <summary>
        ''' The user with the user name: PUN_SLNO.
        ''' </summary>
        Public Function SelectToken(ByVal sUserName As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO::text AS ""PUN_SLNO"" FROM PORTALUSER WHERE UPPER(PUC_NAME) = UPPER(@p0)", sUserName & "")
        End Function

        ''' <summary>
        ''' The hospitals: ho_code, hoc_desc.
        ''' </summary>
        Public Function Selecthospital() As DataTable
            Return DataAccess.GetDataTable("SELECT HO_CODE AS ""ho_code"", HOC_DESC AS ""hoc_desc"" FROM HOSPITAL ORDER BY HO_CODE")
        End Function

        ''' <summary>
        ''' Whether the hospital asks for an OTP at login: op (Y or N).
        ''' </summary>
        Public Function GetOtpMandatory(ByVal sHoCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE(HOC_OTPMANDATORY, 'N') AS ""op"" FROM HOSPITAL WHERE HO_CODE = @p0", sHoCode & "")
        End Function

        ''' <summary>
        ''' The user of the name and password, as his own member (1).
        ''' </summary>
        Public Function patientdetails(ByVal sUserName As String, ByVal sPassword As String, ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & MemberColumns & "WHERE UPPER(U.PUC_NAME) = UPPER(@p0) AND U.PUC_PASS = @p1 AND M.PPN_MEMBERSLNO = 1",
                                           sUserName & "", EncryptPortalPassword(sPassword))
        End Function

        ''' <summary>
        ''' The users with the mobile number or the e-mail address (as their own member): pun_slno,
        ''' puc_email ...
        ''' </summary>
        Public Function GetUser(ByVal sMobileNo As String, ByVal sEmail As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & MemberColumns.Replace("FROM PORTALUSER U", ", U.PUC_EMAIL AS ""puc_email"" FROM PORTALUSER U") &
                                           "WHERE M.PPN_MEMBERSLNO = 1 AND ((@p0 <> '' AND U.PUC_MOBILE = @p0) OR (@p1 <> '' AND LOWER(U.PUC_EMAIL) = LOWER(@p1))) ORDER BY U.PUN_SLNO",
                                           sMobileNo & "", sEmail & "")
        End Function

        ''' <summary>
        ''' The users with the e-mail address: pun_slno, puc_email.
        ''' </summary>
        Public Function GetUserEmail(ByVal sEmail As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""pun_slno"", PUC_EMAIL AS ""puc_email"" FROM PORTALUSER WHERE @p0 <> '' AND LOWER(PUC_EMAIL) = LOWER(@p0) ORDER BY PUN_SLNO", sEmail & "")
        End Function

        ''' <summary>
        ''' The user sUserId when his mobile number is sMobileNo: pun_slno.
        ''' </summary>
        Public Function GetUserWithMobAndUserId(ByVal sMobileNo As String, ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""pun_slno"", PUC_EMAIL AS ""puc_email"" FROM PORTALUSER WHERE PUC_MOBILE = @p0 AND PUN_SLNO::text = @p1",
                                           sMobileNo & "", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' Keeps the OTP, made now, on the member (member 1 when sMemberId is empty): ppc_otp,
        ''' ppd_otpgentime.
        ''' </summary>
        Public Function SetOtpValue(ByVal sOtp As String, ByVal sUserId As String, ByVal sMemberId As String) As DataTable
            Dim sMember As String = If((sMemberId & "").Trim = "", "1", sMemberId.Trim)
            DataAccess.ExecuteNonQuery("UPDATE PORTALPATIENT SET PPC_OTP = @p0, PPD_OTPGENTIME = date_trunc('second', localtimestamp) " &
                                       "WHERE PUN_SLNO::text = @p1 AND PPN_MEMBERSLNO::text = @p2", sOtp & "", UserKey(sUserId), sMember)
            Return GetOtpForMember(sUserId, sMember)
        End Function

        ''' <summary>
        ''' The OTP kept on the member: ppc_otp, ppd_otpgentime. Nothing when there is no such member.
        ''' </summary>
        Public Function GetOtpForMember(ByVal sUserId As String, ByVal sMemberId As String) As DataTable
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT PPC_OTP AS ""ppc_otp"", to_char(PPD_OTPGENTIME, 'YYYY-MM-DD HH24:MI:SS') AS ""ppd_otpgentime"" " &
                                                          "FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO::text = @p1", UserKey(sUserId), (sMemberId & "").Trim)
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ''' <summary>
        ''' The user sUserId (with the mobile number or e-mail given) and the OTP last sent to him.
        ''' </summary>
        Public Function GetUserAndOtp(ByVal sMobileNo As String, ByVal sUserId As String, ByVal sEmail As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & MemberColumns & "WHERE M.PPN_MEMBERSLNO = 1 AND U.PUN_SLNO::text = @p1 " &
                                           "AND ((@p0 <> '' AND U.PUC_MOBILE = @p0) OR (@p2 <> '' AND LOWER(U.PUC_EMAIL) = LOWER(@p2)))",
                                           sMobileNo & "", UserKey(sUserId), sEmail & "")
        End Function

        ''' <summary>
        ''' The OTP last sent to the user of the id or name (member 1, or the member given): ppc_otp.
        ''' </summary>
        Public Function getuserotp(ByVal sUserName As String, ByVal sMemberId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.PPC_OTP AS ""ppc_otp"" FROM PORTALUSER U JOIN PORTALPATIENT M ON M.PUN_SLNO = U.PUN_SLNO " &
                                           "WHERE (U.PUN_SLNO::text = @p0 OR UPPER(U.PUC_NAME) = UPPER(@p0)) AND M.PPN_MEMBERSLNO::text = @p1 AND M.PPC_OTP IS NOT NULL",
                                           sUserName & "", If((sMemberId & "").Trim = "", "1", sMemberId.Trim))
        End Function

        ''' <summary>
        ''' The SMS gateway and the text of the OTP message: msc_msgurl, MSC_OTPTEXTFORMAT.
        ''' </summary>
        Public Function GetOtpSendUrl() As DataTable
            Return DataAccess.GetDataTable("SELECT MSC_MSGURL AS ""msc_msgurl"", MSC_OTPTEXTFORMAT AS ""MSC_OTPTEXTFORMAT"" FROM MOBAPPSETTINGS WHERE MSC_APPID = @p0", PatientAppId)
        End Function

        ''' <summary>
        ''' Another active user with the e-mail address or the user name than the inactive one
        ''' being verified: his rows, or Nothing when there is none.
        ''' </summary>
        Public Function CheckAnotherUserExistwithActiveAccount(ByVal sEmail As String, ByVal sUserName As String) As DataTable
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT PUN_SLNO AS ""pun_slno"" FROM PORTALUSER WHERE PUN_ACTIVE = 1 AND " &
                                                          "((@p0 <> '' AND LOWER(PUC_EMAIL) = LOWER(@p0)) OR UPPER(PUC_NAME) = UPPER(@p1))", sEmail & "", sUserName & "")
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ''' <summary>
        ''' Activates the accounts of the mobile number.
        ''' </summary>
        Public Function AccountActivate(ByVal sMobileNo As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUN_ACTIVE = 1 WHERE PUC_MOBILE = @p0", sMobileNo & "") > 0
        End Function

        ''' <summary>
        ''' Sets the password of the user of the mobile number (or of the e-mail address).
        ''' </summary>
        Public Function UpdatePasswordAgainstMobile(ByVal sMobileNo As String, ByVal sPassword As String, ByVal sEmail As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUC_PASS = @p1 WHERE (@p0 <> '' AND PUC_MOBILE = @p0) OR (@p0 = '' AND @p2 <> '' AND LOWER(PUC_EMAIL) = LOWER(@p2))",
                                              sMobileNo & "", EncryptPortalPassword(sPassword), sEmail & "") > 0
        End Function

        ''' <summary>
        ''' Nothing when no user has the name, else his row: pun_slno.
        ''' </summary>
        Public Function CheckUserNameAvailability(ByVal sUserName As String) As DataTable
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT PUN_SLNO AS ""pun_slno"" FROM PORTALUSER WHERE UPPER(PUC_NAME) = UPPER(@p0)", sUserName & "")
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ''' <summary>
        ''' Whether the salutation exists.
        ''' </summary>
        Public Function VerifySaCode(ByVal sSaCode As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM SALUTATION WHERE SA_CODE = @p0", sSaCode & "")) > 0
        End Function

        ''' <summary>
        ''' The salutations: sa_code, sac_desc, sac_alias, sac_sex.
        ''' </summary>
        Public Function GetSalutationForAPI() As DataTable
            Return DataAccess.GetDataTable("SELECT SA_CODE AS ""sa_code"", SAC_DESC AS ""sac_desc"", SAC_ALIAS AS ""sac_alias"", SAC_SEX AS ""sac_sex"" FROM SALUTATION ORDER BY SA_CODE")
        End Function

        ''' <summary>
        ''' Why a sign-up with the mobile number, e-mail and patient number can't go on, in the
        ''' codes of its caller (check_signup_data): "Mob" (the mobile number or the patient has an
        ''' account), "email", "NoMobAndMrd" (no such patient, or the patient's mobile number is
        ''' another); "NotExisting" when it can.
        ''' </summary>
        Public Function Checksignup(ByVal sMobileNo As String, ByVal sEmail As String, ByVal sPatientNo As String) As String
            Dim sReason As String = SignUpCheck(sMobileNo, sEmail, "", "", sPatientNo)
            Return If(sReason = "NoMrd", "NoMobAndMrd", If(sReason = "MobAndMrd", "Mob", sReason))
        End Function

        Private Function SignUpCheck(ByVal sMobileNo As String, ByVal sEmail As String, ByVal sUserName As String, ByVal sDob As String, ByVal sPatientNo As String) As String
            If sUserName.Trim.Length > 0 AndAlso CheckUserNameAvailability(sUserName) IsNot Nothing Then Return "User"
            Dim sPt As String = (sPatientNo & "").Trim
            If sPt.Length > 0 Then
                Dim dtPt As DataTable = DataAccess.GetDataTable("SELECT PTC_MOBILE, PTD_DOB FROM PATIENT WHERE PT_NO = @p0", sPt)
                If dtPt.Rows.Count = 0 Then Return "NoMrd"
                If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE PT_NO = @p0", sPt)) > 0 Then Return "MobAndMrd"
                If (dtPt.Rows(0)("PTC_MOBILE") & "").Trim <> (sMobileNo & "").Trim Then Return "NoMobAndMrd"
                Dim oDob As Object = ToDob(sDob)
                If Not IsDBNull(oDob) AndAlso Not IsDBNull(dtPt.Rows(0)("PTD_DOB")) AndAlso CDate(dtPt.Rows(0)("PTD_DOB")).Date <> CDate(oDob).Date Then Return "NoMrdAndDob"
            End If
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE PUC_MOBILE = @p0 AND PUN_ACTIVE = 1", sMobileNo & "")) > 0 Then Return "Mob"
            If (sEmail & "").Trim.Length > 0 AndAlso CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE LOWER(PUC_EMAIL) = LOWER(@p0) AND PUN_ACTIVE = 1", sEmail.Trim)) > 0 Then Return "email"
            Return "NotExisting"
        End Function

        ''' <summary>
        ''' Checks a sign-up as Checksignup does, the user name ("User") and the patient's birth
        ''' date ("NoMrdAndDob") too, in user/signup's codes: "NoMrd" (no such patient) and
        ''' "MobAndMrd" (the patient has an account) apart.
        ''' </summary>
        Public Function UserSignUpVerification(ByVal sMobileNo As String, ByVal sEmail As String, ByVal sName As String, ByVal sDob As String, ByVal sGender As String,
                                               ByVal sUserName As String, ByVal sPassword As String, ByVal sAdd1 As String, ByVal sAdd2 As String, ByVal sAdd3 As String,
                                               ByVal sAdd4 As String, ByVal sPinCode As String, ByVal sSaCode As String, ByVal sPatientNo As String) As String
            Return SignUpCheck(sMobileNo, sEmail, sUserName & "", sDob, sPatientNo)
        End Function

        ''' <summary>
        ''' Makes the user (inactive until his mobile number is verified) and his own member 1:
        ''' pun_slno, puc_name, puc_displayname, puc_mobile.
        ''' </summary>
        Public Function UserSignUpSave(ByVal sMobileNo As String, ByVal sEmail As String, ByVal sName As String, ByVal sDob As String, ByVal sGender As String,
                                       ByVal sUserName As String, ByVal sPassword As String, ByVal sAdd1 As String, ByVal sAdd2 As String, ByVal sAdd3 As String,
                                       ByVal sAdd4 As String, ByVal sPinCode As String, ByVal sSaCode As String, ByVal sPatientNo As String) As DataTable
            Dim sPt As String = (sPatientNo & "").Trim
            Dim iSlno As Integer = CInt(DataAccess.ExecuteScalar("INSERT INTO PORTALUSER (PUC_NAME, PUC_PASS, PUC_DISPLAYNAME, PUC_MOBILE, PUC_EMAIL, PT_NO, PUN_ACTIVE, PUC_REGMODE) " &
                                                                 "VALUES (@p0, @p1, @p2, @p3, @p4, NULLIF(@p5, ''), 0, 'APP') RETURNING PUN_SLNO",
                                                                 sUserName & "", EncryptPortalPassword(sPassword), sName & "", sMobileNo & "", sEmail & "", sPt))
            DataAccess.ExecuteNonQuery("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PT_NO, PTC_NAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE, PTC_EMAIL, " &
                                       "PTC_ADD1, PTC_ADD2, PTC_ADD3, PTC_ADD4, PTC_LOPIN, PPC_RELATION) VALUES (@p0, 1, NULLIF(@p1, ''), @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, 'Self')",
                                       iSlno, sPt, sName & "", sSaCode & "", sGender & "", ToDob(sDob), sMobileNo & "", sEmail & "", sAdd1 & "", sAdd2 & "", sAdd3 & "", sAdd4 & "", sPinCode & "")
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""pun_slno"", PUC_NAME AS ""puc_name"", PUC_DISPLAYNAME AS ""puc_displayname"", PUC_MOBILE AS ""puc_mobile"" " &
                                           "FROM PORTALUSER WHERE PUN_SLNO = @p0", iSlno)
        End Function

        ''' <summary>
        ''' The user's members with his user and their patients' schemes (see MemberColumns).
        ''' </summary>
        Public Function GetUserProfile(ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & MemberColumns.Replace("FROM PORTALUSER U", ", CASE WHEN P.PTC_SCHEME IS NULL THEN 'N' ELSE 'Y' END AS ""allow_schema"" FROM PORTALUSER U") &
                                           "WHERE U.PUN_SLNO::text = @p0 AND M.PPN_ACTIVE = 1 ORDER BY M.PPN_MEMBERSLNO", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' The user (one row): PUC_PTNO, PUC_NAME, PUC_MOBILE, PUC_EMAIL, PUD_REGDATE, PUC_REGMODE,
        ''' PUC_DISPLAYNAME, PUC_DOCODE, PUC_CIVILCARDNO, PUC_FAMILYNAME, PUN_SLNO.
        ''' </summary>
        Public Function UserDetails(ByVal sUserId As Object) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""PUN_SLNO"", PT_NO AS ""PUC_PTNO"", PUC_NAME AS ""PUC_NAME"", PUC_MOBILE AS ""PUC_MOBILE"", PUC_EMAIL AS ""PUC_EMAIL"", " &
                                           "PUD_REGDATE AS ""PUD_REGDATE"", PUC_REGMODE AS ""PUC_REGMODE"", PUC_DISPLAYNAME AS ""PUC_DISPLAYNAME"", PUC_DOCODE AS ""PUC_DOCODE"", " &
                                           "PUC_CIVILCARDNO AS ""PUC_CIVILCARDNO"", PUC_FAMILYNAME AS ""PUC_FAMILYNAME"" FROM PORTALUSER WHERE PUN_SLNO::text = @p0", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' The portal users of the id or user name sUser, only the active ones when cStatus is
        ''' "A": PUN_SLNO, PUC_NAME, PUC_DISPLAYNAME, PUC_EMAIL, PUC_MOBILE.
        ''' </summary>
        Public Function GetUsers(ByVal sUser As Object, ByVal cStatus As Char) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""PUN_SLNO"", PUC_NAME AS ""PUC_NAME"", PUC_DISPLAYNAME AS ""PUC_DISPLAYNAME"", PUC_EMAIL AS ""PUC_EMAIL"", " &
                                           "PUC_MOBILE AS ""PUC_MOBILE"" FROM PORTALUSER WHERE (PUN_SLNO::text = @p0 OR UPPER(PUC_NAME) = UPPER(@p0)) " &
                                           "AND (@p1 <> 'A' OR PUN_ACTIVE = 1) ORDER BY PUN_SLNO", UserKey(sUser), cStatus.ToString)
        End Function

        ''' <summary>
        ''' Deletes the user, his members, tokens and devices.
        ''' </summary>
        Public Function DeleteUserForAPI(ByVal sUserId As String) As Boolean
            Dim sId As String = UserKey(sUserId)
            DataAccess.ExecuteNonQuery("DELETE FROM USERTOKEN WHERE US_CODE = @p0", sId)
            DataAccess.ExecuteNonQuery("DELETE FROM PORTALPUSH WHERE PUN_SLNO::text = @p0", sId)
            DataAccess.ExecuteNonQuery("DELETE FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0", sId)
            Return DataAccess.ExecuteNonQuery("DELETE FROM PORTALUSER WHERE PUN_SLNO::text = @p0", sId) > 0
        End Function

        ''' <summary>
        ''' The user's notification settings: puc_usernotify, puc_membernotify.
        ''' </summary>
        Public Function getusersettingDetails(ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PUC_USERNOTIFY AS ""puc_usernotify"", PUC_MEMBERNOTIFY AS ""puc_membernotify"" FROM PORTALUSER WHERE PUN_SLNO::text = @p0", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' Sets the user's notification settings (Y or N): the settings as getusersettingDetails gives them.
        ''' </summary>
        Public Function updateusersettingDetails(ByVal sUserId As String, ByVal sUserNotify As String, ByVal sMemberNotify As String) As DataTable
            DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUC_USERNOTIFY = @p1, PUC_MEMBERNOTIFY = @p2 WHERE PUN_SLNO::text = @p0",
                                       UserKey(sUserId), sUserNotify & "", sMemberNotify & "")
            Return getusersettingDetails(sUserId)
        End Function

#End Region

#Region "Family members"

        ''' <summary>
        ''' The user's members: PUN_SLNO, PPN_MEMBERSLNO, PT_NO, SalutationCode, SAC_ALIAS,
        ''' PATIENTNAME, PTADDRESS, PTC_MOBILE, PTD_DOB, PTC_EMAIL, Relation, PPN_ACTIVE.
        ''' </summary>
        Public Function GetLinkedPatients(ByVal sUserId As Object) As DataTable
            Return DataAccess.GetDataTable("SELECT M.PUN_SLNO AS ""PUN_SLNO"", M.PPN_MEMBERSLNO AS ""PPN_MEMBERSLNO"", COALESCE(M.PT_NO, '') AS ""PT_NO"", " &
                                           "M.SA_CODE AS ""SalutationCode"", S.SAC_ALIAS AS ""SAC_ALIAS"", M.PTC_NAME AS ""PATIENTNAME"", " &
                                           "CONCAT_WS(', ', NULLIF(M.PTC_ADD1, ''), NULLIF(M.PTC_ADD2, ''), NULLIF(M.PTC_ADD3, ''), NULLIF(M.PTC_ADD4, '')) AS ""PTADDRESS"", " &
                                           "M.PTC_MOBILE AS ""PTC_MOBILE"", to_char(M.PTD_DOB, 'DD/MM/YYYY') AS ""PTD_DOB"", M.PTC_EMAIL AS ""PTC_EMAIL"", " &
                                           "M.PPC_RELATION AS ""Relation"", M.PPN_ACTIVE AS ""PPN_ACTIVE"" FROM PORTALPATIENT M LEFT JOIN SALUTATION S ON S.SA_CODE = M.SA_CODE " &
                                           "WHERE M.PUN_SLNO::text = @p0 AND M.PPN_ACTIVE = 1 ORDER BY M.PPN_MEMBERSLNO", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' The member of the user: ptc_name, ptc_mobile, ptc_lophone, ptc_email, sa_code,
        ''' ptc_add1, ptd_dob (dd/MM/yyyy), ptc_sex, pt_no.
        ''' </summary>
        Public Function GetPortalPatientsData(ByVal sUserId As String, ByVal sMemberId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & MemberColumns & "WHERE U.PUN_SLNO::text = @p0 AND M.PPN_MEMBERSLNO::text = @p1",
                                           UserKey(sUserId), (sMemberId & "").Trim)
        End Function

        ''' <summary>
        ''' The member's patient number: PT_NO ("" when he has none).
        ''' </summary>
        Public Function GetpatientID(ByVal sUserId As String, ByVal sMemberId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE(PT_NO, '') AS ""PT_NO"", PTC_NAME AS ""PTC_NAME"" FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO::text = @p1",
                                           UserKey(sUserId), (sMemberId & "").Trim)
        End Function

        ''' <summary>
        ''' The member sMemberId of the user: pt_no, ptc_name, ptc_mobile, ptc_email ...
        ''' </summary>
        Public Function GettPatientIdByRequest(ByVal sMemberId As String, ByVal sUserId As String) As DataTable
            Return GetPortalPatientsData(sUserId, sMemberId)
        End Function

        ''' <summary>
        ''' The name of the patient.
        ''' </summary>
        Public Function GettPatientNameByRequest(ByVal sPatientNo As String) As String
            Return DataAccess.ExecuteScalar("SELECT PTC_PTNAME FROM PATIENT WHERE PT_NO = @p0", sPatientNo & "") & ""
        End Function

        ''' <summary>
        ''' The name of the patient.
        ''' </summary>
        Public Function Getpatientname(ByVal sPatientNo As String) As String
            Return GettPatientNameByRequest(sPatientNo)
        End Function

        ''' <summary>
        ''' The patient numbers of the user's members: pt_no, PPN_MEMBERSLNO.
        ''' </summary>
        Public Function CheckUSerExists(ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""pt_no"", PPN_MEMBERSLNO AS ""PPN_MEMBERSLNO"" FROM PORTALPATIENT " &
                                           "WHERE PUN_SLNO::text = @p0 AND PPN_ACTIVE = 1 AND COALESCE(PT_NO, '') <> '' ORDER BY PPN_MEMBERSLNO", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' The patient sPatientNo when his mobile number is sMobileNo and, when given, his birth
        ''' date dDob: PT_NO, PTC_PTNAME, PTC_SEX, PTC_EMAIL, SA_CODE, PTD_DOB.
        ''' </summary>
        Public Function ValidatePatientForApi(ByVal sPatientNo As String, ByVal sMobileNo As String, ByVal dDob As Object) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", PTC_SEX AS ""PTC_SEX"", PTC_EMAIL AS ""PTC_EMAIL"", SA_CODE AS ""SA_CODE"", " &
                                           "to_char(PTD_DOB, 'DD/MM/YYYY') AS ""PTD_DOB"" FROM PATIENT WHERE PT_NO = @p0 AND PTC_MOBILE = @p1 " &
                                           "AND (@p2::timestamp IS NULL OR PTD_DOB::date = @p2::date)", sPatientNo & "", sMobileNo & "", ToDateArg(dDob))
        End Function

        ''' <summary>
        ''' Whether the patient's mobile number is sMobileNo.
        ''' </summary>
        Public Function CheckMrdAgainstMobile(ByVal sPatientNo As String, ByVal sMobileNo As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PATIENT WHERE PT_NO = @p0 AND PTC_MOBILE = @p1", sPatientNo & "", sMobileNo & "")) > 0
        End Function

        ''' <summary>
        ''' Whether a member can be added to the user: "1" another member of his has the e-mail
        ''' address, "2" the mobile number, "3" the patient's birth date is another, "4" his mobile
        ''' number is another; "0" when he can.
        ''' </summary>
        Public Function CheckMemeberExists(ByVal sUserId As String, ByVal sMobileNo As String, ByVal sEmail As String, ByVal sDob As String, ByVal sPatientNo As String) As Object
            Dim sId As String = UserKey(sUserId)
            If (sEmail & "").Trim.Length > 0 AndAlso CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_ACTIVE = 1 AND PPN_MEMBERSLNO <> 1 AND LOWER(PTC_EMAIL) = LOWER(@p1)", sId, sEmail.Trim)) > 0 Then Return "1"
            If (sMobileNo & "").Trim.Length > 0 AndAlso CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_ACTIVE = 1 AND PPN_MEMBERSLNO <> 1 AND PTC_MOBILE = @p1", sId, sMobileNo.Trim)) > 0 Then Return "2"
            If (sPatientNo & "").Trim.Length > 0 Then
                Dim dt As DataTable = DataAccess.GetDataTable("SELECT PTD_DOB, PTC_MOBILE FROM PATIENT WHERE PT_NO = @p0", sPatientNo.Trim)
                If dt.Rows.Count > 0 Then
                    Dim oDob As Object = ToDob(sDob)
                    If Not IsDBNull(oDob) AndAlso Not IsDBNull(dt.Rows(0)("PTD_DOB")) AndAlso CDate(dt.Rows(0)("PTD_DOB")).Date <> CDate(oDob).Date Then Return "3"
                    If (dt.Rows(0)("PTC_MOBILE") & "").Trim <> (sMobileNo & "").Trim Then Return "4"
                End If
            End If
            Return "0"
        End Function

        ''' <summary>
        ''' Whether the new mobile number or e-mail address of the member is free among the user's
        ''' other members.
        ''' </summary>
        Public Function GetOtpMember(ByVal sMobileNo As String, ByVal sEmail As String, ByVal sMemberId As String, ByVal sUserId As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALPATIENT WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO::text <> @p1 AND PPN_ACTIVE = 1 " &
                                                 "AND ((@p2 <> '' AND PTC_MOBILE = @p2) OR (@p3 <> '' AND LOWER(PTC_EMAIL) = LOWER(@p3)))",
                                                 UserKey(sUserId), (sMemberId & "").Trim, sMobileNo & "", sEmail & "")) = 0
        End Function

        ''' <summary>
        ''' Sets the member's mobile number and e-mail address (those given); the user's own too
        ''' for member 1.
        ''' </summary>
        Public Function UpdateMemeber(ByVal sUserId As String, ByVal sMemberId As String, ByVal sMobileNo As String, ByVal sEmail As String) As Boolean
            Dim n As Integer = DataAccess.ExecuteNonQuery("UPDATE PORTALPATIENT SET PTC_MOBILE = COALESCE(NULLIF(@p2, ''), PTC_MOBILE), PTC_EMAIL = COALESCE(NULLIF(@p3, ''), PTC_EMAIL) " &
                                                          "WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO::text = @p1", UserKey(sUserId), (sMemberId & "").Trim, sMobileNo & "", sEmail & "")
            If (sMemberId & "").Trim = "1" Then
                DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUC_MOBILE = COALESCE(NULLIF(@p1, ''), PUC_MOBILE), PUC_EMAIL = COALESCE(NULLIF(@p2, ''), PUC_EMAIL) WHERE PUN_SLNO::text = @p0",
                                           UserKey(sUserId), sMobileNo & "", sEmail & "")
            End If
            Return n > 0
        End Function

        ''' <summary>
        ''' Adds a member to the user: his new member number, or False when the user does not exist.
        ''' </summary>
        Public Function AddPatientToAccountForApi(ByVal sUserId As String, ByVal sName As String, ByVal sMobileNo As String, ByVal sPatientNo As String, ByVal sGender As String,
                                                  ByVal sEmail As String, ByVal oDob As Object, ByVal sAdd1 As String, ByVal sAdd2 As String, ByVal sAdd3 As String,
                                                  ByVal sAdd4 As String, ByVal sPinCode As String, ByVal sSaCode As String) As Object
            Dim sId As String = UserKey(sUserId)
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALUSER WHERE PUN_SLNO::text = @p0", sId)) = 0 Then Return False
            Dim oMember As Object = DataAccess.ExecuteScalar("INSERT INTO PORTALPATIENT (PUN_SLNO, PPN_MEMBERSLNO, PT_NO, PTC_NAME, SA_CODE, PTC_SEX, PTD_DOB, PTC_MOBILE, PTC_EMAIL, " &
                                                             "PTC_ADD1, PTC_ADD2, PTC_ADD3, PTC_ADD4, PTC_LOPIN) SELECT @p0::int, COALESCE(MAX(PPN_MEMBERSLNO), 0) + 1, NULLIF(@p1, ''), @p2, @p3, @p4, @p5, @p6, @p7, " &
                                                             "@p8, @p9, @p10, @p11, @p12 FROM PORTALPATIENT WHERE PUN_SLNO = @p0::int RETURNING PPN_MEMBERSLNO",
                                                             sId, (sPatientNo & "").Trim, sName & "", sSaCode & "", sGender & "", ToDateArg(oDob), sMobileNo & "", sEmail & "",
                                                             sAdd1 & "", sAdd2 & "", sAdd3 & "", sAdd4 & "", sPinCode & "")
            Return oMember.ToString
        End Function

        ''' <summary>
        ''' Removes the member (never the user himself, member 1).
        ''' </summary>
        Public Function DeleteMemeberForAPI(ByVal sMemberId As String, ByVal lUserId As Long) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALPATIENT SET PPN_ACTIVE = 0 WHERE PUN_SLNO = @p0 AND PPN_MEMBERSLNO::text = @p1 AND PPN_MEMBERSLNO <> 1",
                                              CInt(lUserId), (sMemberId & "").Trim) > 0
        End Function

        ''' <summary>
        ''' Sets the member's name, gender, address and salutation; the user's display name too for
        ''' member 1.
        ''' </summary>
        Public Function UpdateUsersForMobapi(ByVal sUserId As String, ByVal sMemberId As String, ByVal sName As String, ByVal sGender As String, ByVal sAdd1 As String,
                                             ByVal sAdd2 As String, ByVal sAdd3 As String, ByVal sAdd4 As String, ByVal sPinCode As String, ByVal sSaCode As String) As Boolean
            Dim n As Integer = DataAccess.ExecuteNonQuery("UPDATE PORTALPATIENT SET PTC_NAME = @p2, PTC_SEX = @p3, PTC_ADD1 = @p4, PTC_ADD2 = @p5, PTC_ADD3 = @p6, PTC_ADD4 = @p7, " &
                                                          "PTC_LOPIN = @p8, SA_CODE = @p9 WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO::text = @p1",
                                                          UserKey(sUserId), (sMemberId & "").Trim, sName & "", sGender & "", sAdd1 & "", sAdd2 & "", sAdd3 & "", sAdd4 & "", sPinCode & "", sSaCode & "")
            If n > 0 AndAlso (sMemberId & "").Trim = "1" Then
                DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET PUC_DISPLAYNAME = @p1 WHERE PUN_SLNO::text = @p0", UserKey(sUserId), sName & "")
            End If
            Return n > 0
        End Function

        ''' <summary>
        ''' Sets the file name of the member's photo.
        ''' </summary>
        Public Function Updatedpprofile(ByVal sUserId As String, ByVal sMemberId As String, ByVal sPhoto As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALPATIENT SET PPC_PHOTO = @p2 WHERE PUN_SLNO::text = @p0 AND PPN_MEMBERSLNO::text = @p1",
                                              UserKey(sUserId), (sMemberId & "").Trim, sPhoto & "") > 0
        End Function

#End Region

#Region "Hospitals, doctors, settings"

        ''' <summary>
        ''' The user's default hospital: MH_CODE (no row when he has none).
        ''' </summary>
        Public Function SelectDefaultHospital(ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""MH_CODE"" FROM PORTALUSER WHERE PUN_SLNO::text = @p0 AND COALESCE(MH_CODE, '') <> ''", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' The user's default hospital: mh_code, mhc_desc, mhc_alias, mhc_add1, MHC_IMAGEPATH.
        ''' </summary>
        Public Function DefaultHospitalData(ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.MH_CODE AS ""mh_code"", M.MHC_DESC AS ""mhc_desc"", M.MHC_ALIAS AS ""mhc_alias"", M.MHC_ADDRESS AS ""mhc_add1"", " &
                                           "M.MHC_IMAGEPATH AS ""MHC_IMAGEPATH"" FROM PORTALUSER U JOIN MULTIHOSPITAL M ON M.MH_CODE = U.MH_CODE WHERE U.PUN_SLNO::text = @p0", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' Makes the hospital the user's default: False when there is no such hospital or user.
        ''' </summary>
        Public Function SetDefaultHospitalForAPI(ByVal sHospitalCode As String, ByVal sUserId As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSER SET MH_CODE = @p0 WHERE PUN_SLNO::text = @p1 AND EXISTS (SELECT 1 FROM MULTIHOSPITAL WHERE MH_CODE = @p0)",
                                              sHospitalCode & "", UserKey(sUserId)) > 0
        End Function

        ''' <summary>
        ''' The hospitals whose name or short name holds sQuery, as GetHospitalListForAPI lists them.
        ''' </summary>
        Public Function GetHospitalListSearchForAPI(ByVal sDoctorCode As String, ByVal sDepartmentCode As String, ByVal sSort As String, ByVal sQuery As String) As DataTable
            Return FilterRows(GetHospitalListForAPI(sDoctorCode, sDepartmentCode, sSort), sQuery, "hospitalname", "hospitalshortname")
        End Function

        ''' <summary>
        ''' The departments whose name or short name holds sQuery, as GetDepartmentListForAPI lists
        ''' them.
        ''' </summary>
        Public Function GetDepartmentListSearchForAPI(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSort As String, ByVal sQuery As String) As DataTable
            Return FilterRows(GetDepartmentListForAPI(sHospitalCode, sDoctorCode, sSort, ""), sQuery, "dpc_desc", "dpc_alias")
        End Function

        ''' <summary>
        ''' The doctors whose name holds sQuery, as GetDoctorListForAPI lists them, with their
        ''' hospitals' short names, addresses and pictures: hospitalshortname, hospitaladdress,
        ''' MHC_IMAGEPATH.
        ''' </summary>
        Public Function GetDoctorListSearchForAPI(ByVal sHospitalCode As String, ByVal sDepartmentCode As String, ByVal sSort As String, ByVal sQuery As String) As DataTable
            Dim dt As DataTable = GetDoctorListForAPI(sHospitalCode, sDepartmentCode, sSort, sQuery & "", "")
            Dim columns As String() = {"hospitalshortname", "hospitaladdress", "MHC_IMAGEPATH"}
            For Each sCol As String In columns
                dt.Columns.Add(sCol, GetType(String))
            Next
            Dim hospitals As Dictionary(Of String, DataRow) = GetHospitalListForAPI("", "", "").Rows.Cast(Of DataRow).ToDictionary(Function(h) h("hospitalcode").ToString)
            For Each dr As DataRow In dt.Rows
                Dim h As DataRow = Nothing
                If hospitals.TryGetValue(dr("hospitalcode").ToString, h) Then
                    For Each sCol As String In columns
                        dr(sCol) = h(sCol)
                    Next
                End If
            Next
            Return dt
        End Function

        Private Shared Function FilterRows(ByVal dt As DataTable, ByVal sQuery As String, ByVal ParamArray columns As String()) As DataTable
            Dim q As String = (sQuery & "").Trim.ToUpper
            If q.Length = 0 Then Return dt
            For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                If Not columns.Any(Function(c) (dt.Rows(i)(c) & "").ToUpper.Contains(q)) Then dt.Rows.RemoveAt(i)
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The doctors the patient booked lately (for a member without a patient number, those of the user's
        ''' bookings, PUN_SLNO, that have none), the last first: do_code, doc_name,
        ''' doc_alias, doc_qual, doc_imagepath, dp_code, SPC_DESC (his department), SAC_DESC,
        ''' don_avgreview, don_reviewtotcount, mh_code, hospitalName, hospitalAddress, imagepath.
        ''' </summary>
        Public Function RecentDoctorListAPI(ByVal sUserId As String, ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""do_code"", D.DOC_NAME AS ""doc_name"", D.DOC_ALIAS AS ""doc_alias"", D.DOC_QUAL AS ""doc_qual"", " &
                                           "D.DOC_IMAGEPATH AS ""doc_imagepath"", D.DP_CODE AS ""dp_code"", P.DPC_DESC AS ""SPC_DESC"", S.SAC_DESC AS ""SAC_DESC"", " &
                                           "D.DON_AVGREVIEW AS ""don_avgreview"", D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", M.MH_CODE AS ""mh_code"", " &
                                           "M.MHC_DESC AS ""hospitalName"", M.MHC_ADDRESS AS ""hospitalAddress"", M.MHC_IMAGEPATH AS ""imagepath"" " &
                                           "FROM (SELECT APBK_DOCTORCODE AS DO_CODE, APBK_LOCALHOSPITALCODE AS MH_CODE, MAX(APBK_APPDATE) AS LASTDATE FROM APPBOOKING " &
                                           "WHERE APBK_APPCANCEL = 'N' AND ((@p1 <> '' AND APBK_PTNO = @p1) OR (@p1 = '' AND PUN_SLNO = @p0 AND COALESCE(APBK_PTNO, '') = '')) " &
                                           "GROUP BY APBK_DOCTORCODE, APBK_LOCALHOSPITALCODE) R JOIN DOCTOR D ON D.DO_CODE = R.DO_CODE JOIN MULTIHOSPITAL M ON M.MH_CODE = R.MH_CODE " &
                                           "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN SALUTATION S ON S.SA_CODE = D.SA_CODE ORDER BY R.LASTDATE DESC, D.DO_CODE",
                                           UserKey(sUserId), sPatientNo & "")
        End Function

        ''' <summary>
        ''' The emergency contacts the app shows: ecc_desc, ecc_imgpath, ecc_phoneno (numbers
        ''' separated by commas).
        ''' </summary>
        Public Function GetEmergencyContact() As DataTable
            Return DataAccess.GetDataTable("SELECT ECC_DESC AS ""ecc_desc"", ECC_IMGPATH AS ""ecc_imgpath"", ECC_PHONENO AS ""ecc_phoneno"" FROM EMERGENCYCONTACT ORDER BY EC_SLNO")
        End Function

        ''' <summary>
        ''' The patient app's booking type: opc_token_chk (T time slots, Y tokens).
        ''' </summary>
        Public Function GetBookingType() As DataTable
            Return DataAccess.GetDataTable("SELECT MSC_BOOKINGTYPE AS ""opc_token_chk"" FROM MOBAPPSETTINGS WHERE MSC_APPID = @p0", PatientAppId)
        End Function

        ''' <summary>
        ''' Sets the patient app's settings (and whether the hospitals ask for an OTP at login).
        ''' </summary>
        Public Function EditAppSettings(ByVal sLoginType As String, ByVal sBookingType As String, ByVal sOtpMandatory As String, ByVal sMarkArrival As String,
                                        ByVal sCancelAvailable As String, ByVal sOnlinePayment As String, ByVal sMemberOtp As String, ByVal sDateLimit As String,
                                        ByVal sSignupMrd As String) As Boolean
            Dim n As Integer = DataAccess.ExecuteNonQuery("UPDATE MOBAPPSETTINGS SET MSC_APPLOGINTYPE = @p1, MSC_BOOKINGTYPE = @p2, MSC_MARKARRIVAL = @p3, MSC_APPTCANCELAVAILABLE = @p4, " &
                                                          "MSC_ONLINEPAYMENT = @p5, MSC_MEMBEROTPREQ = @p6, MSN_DATELIMIT = @p7, MSC_SIGNUPMRDMANDATORY = @p8 WHERE MSC_APPID = @p0",
                                                          PatientAppId, sLoginType & "", sBookingType & "", sMarkArrival & "", sCancelAvailable & "", sOnlinePayment & "",
                                                          sMemberOtp & "", CInt(Val(sDateLimit & "")), sSignupMrd & "")
            DataAccess.ExecuteNonQuery("UPDATE HOSPITAL SET HOC_OTPMANDATORY = @p0", sOtpMandatory & "")
            Return n > 0
        End Function

        ''' <summary>
        ''' Whether the app of the token marks arrival: msc_markarrival.
        ''' </summary>
        Public Function Getarrival(ByVal sAppToken As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.MSC_MARKARRIVAL AS ""msc_markarrival"" FROM MOBAPPSETTINGS M JOIN APPTOKEN A ON A.AT_APPID = M.MSC_APPID WHERE A.AT_TOKEN = @p0",
                                           sAppToken & "")
        End Function

        ''' <summary>
        ''' The active offers: OFC_CODE, OFC_TITLE, OFC_DESCRIPTION, OFC_IMAGEURL, OFC_THUMPURL.
        ''' </summary>
        Public Function GetOffersForMobapi() As DataTable
            Return DataAccess.GetDataTable("SELECT OFC_CODE AS ""OFC_CODE"", OFC_TITLE AS ""OFC_TITLE"", OFC_DESCRIPTION AS ""OFC_DESCRIPTION"", OFC_IMAGEURL AS ""OFC_IMAGEURL"", " &
                                           "OFC_THUMPURL AS ""OFC_THUMPURL"" FROM OFFERS WHERE OFC_ACTIVE = 'Y' ORDER BY OFC_CODE")
        End Function

#End Region

#Region "Push devices and notifications"

        ''' <summary>
        ''' The user's device of the id and client type: PUN_SLNO, PPC_DEVICEID, PPC_FCMID.
        ''' </summary>
        Public Function GetpushDetails(ByVal sUserId As String, ByVal sDeviceId As String, ByVal sClientType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PUN_SLNO AS ""PUN_SLNO"", PPC_DEVICEID AS ""PPC_DEVICEID"", PPC_FCMID AS ""PPC_FCMID"" FROM PORTALPUSH " &
                                           "WHERE PUN_SLNO::text = @p0 AND PPC_DEVICEID = @p1 AND COALESCE(PPC_CLIENTTYPE, '') = @p2", UserKey(sUserId), sDeviceId & "", sClientType & "")
        End Function

        ''' <summary>
        ''' Registers the user's device for push notifications: its row.
        ''' </summary>
        Public Function InsertpushDetails(ByVal sUserId As String, ByVal sDeviceId As String, ByVal sFcmId As String, ByVal sClientType As String, ByVal sOsVersion As String) As DataTable
            DataAccess.ExecuteNonQuery("INSERT INTO PORTALPUSH (PUN_SLNO, PPC_DEVICEID, PPC_FCMID, PPC_CLIENTTYPE, PPC_OSVERSION) VALUES (@p0::int, @p1, @p2, @p3, @p4)",
                                       UserKey(sUserId), sDeviceId & "", sFcmId & "", sClientType & "", sOsVersion & "")
            Return GetpushDetails(sUserId, sDeviceId, sClientType)
        End Function

        ''' <summary>
        ''' Sets the push id of the user's device: its row.
        ''' </summary>
        Public Function UpdatepushDetails(ByVal sUserId As String, ByVal sDeviceId As String, ByVal sFcmId As String, ByVal sClientType As String, ByVal sOsVersion As String) As DataTable
            DataAccess.ExecuteNonQuery("UPDATE PORTALPUSH SET PPC_FCMID = @p2, PPC_OSVERSION = @p4, PPD_DATE = now() WHERE PUN_SLNO::text = @p0 AND PPC_DEVICEID = @p1 AND COALESCE(PPC_CLIENTTYPE, '') = @p3",
                                       UserKey(sUserId), sDeviceId & "", sFcmId & "", sClientType & "", sOsVersion & "")
            Return GetpushDetails(sUserId, sDeviceId, sClientType)
        End Function

        ''' <summary>
        ''' Unregisters the user's device: the devices left to him.
        ''' </summary>
        Public Function GetPushDelete(ByVal sUserId As String, ByVal sDeviceId As String, ByVal sClientType As String) As DataTable
            DataAccess.ExecuteNonQuery("DELETE FROM PORTALPUSH WHERE PUN_SLNO::text = @p0 AND PPC_DEVICEID = @p1 AND COALESCE(PPC_CLIENTTYPE, '') = @p2", UserKey(sUserId), sDeviceId & "", sClientType & "")
            Return DataAccess.GetDataTable("SELECT PPC_DEVICEID AS ""PPC_DEVICEID"" FROM PORTALPUSH WHERE PUN_SLNO::text = @p0", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' The notifications of the patients of sPatientList (quoted numbers separated by commas),
        ''' the newest first, 20 a page from after the notification sNextPageId ("0" the first
        ''' page); only the important ones when sContext is "important": non_slno, noc_title,
        ''' noc_description, noc_entitytype, noc_entityid, noc_important, noc_read, noc_eddate,
        ''' PPN_MEMBERSLNO (the user's member of the patient).
        ''' </summary>
        Public Function GetNotificationListForAPI(ByVal sNextPageId As String, ByVal sContext As String, ByVal sPatientList As String, ByVal sUserId As String) As DataTable
            Dim patients As String() = (sPatientList & "").Split(","c).Select(Function(s) s.Trim.Trim("'"c)).Where(Function(s) s.Length > 0).ToArray
            Return DataAccess.GetDataTable("SELECT N.NON_SLNO AS ""non_slno"", N.NOC_TITLE AS ""noc_title"", N.NOC_DESCRIPTION AS ""noc_description"", N.NOC_ENTITYTYPE AS ""noc_entitytype"", " &
                                           "N.NOC_ENTITYID AS ""noc_entityid"", N.NOC_IMPORTANT AS ""noc_important"", N.NOC_READ AS ""noc_read"", N.NOC_EDDATE AS ""noc_eddate"", " &
                                           "(SELECT MIN(M.PPN_MEMBERSLNO) FROM PORTALPATIENT M WHERE M.PUN_SLNO::text = @p3 AND M.PT_NO = N.PT_NO AND M.PPN_ACTIVE = 1) AS ""PPN_MEMBERSLNO"" " &
                                           "FROM NOTIFICATION N WHERE N.PT_NO = ANY(@p0) AND N.NOC_DELETED = 'N' AND (@p1 IN ('', '0') OR N.NON_SLNO < @p1::int) " &
                                           "AND (LOWER(@p2) <> 'important' OR N.NOC_IMPORTANT = 'Y') ORDER BY N.NON_SLNO DESC LIMIT 20",
                                           patients, (sNextPageId & "").Trim, sContext & "", UserKey(sUserId))
        End Function

        ''' <summary>
        ''' Marks the patient's notification read ("read") or deleted ("delete"); "download_pdf"
        ''' marks read those of the entity.
        ''' </summary>
        Public Function UpdateNotificationListForAPI(ByVal sAction As String, ByVal sNotificationId As String, ByVal sPatientNo As String, ByVal sEntityId As String) As Boolean
            Select Case (sAction & "").Trim
                Case "read"
                    Return DataAccess.ExecuteNonQuery("UPDATE NOTIFICATION SET NOC_READ = 'Y' WHERE NON_SLNO::text = @p0 AND PT_NO = @p1", (sNotificationId & "").Trim, sPatientNo & "") > 0
                Case "delete"
                    Return DataAccess.ExecuteNonQuery("UPDATE NOTIFICATION SET NOC_DELETED = 'Y' WHERE NON_SLNO::text = @p0 AND PT_NO = @p1", (sNotificationId & "").Trim, sPatientNo & "") > 0
                Case "download_pdf"
                    Return DataAccess.ExecuteNonQuery("UPDATE NOTIFICATION SET NOC_READ = 'Y' WHERE NOC_ENTITYID = @p0 AND PT_NO = @p1", (sEntityId & "").Trim, sPatientNo & "") > 0
            End Select
            Return False
        End Function

#End Region

#Region "Doctor reviews"

        ''' <summary>
        ''' Adds the user's review of the doctor (or, with sReviewId, changes his review) and
        ''' updates the doctor's average and count.
        ''' </summary>
        Public Function AddEditDoctor(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sConsultationId As String, ByVal sRating As String,
                                      ByVal sUserId As String, ByVal sComment As String, ByVal sReviewId As String) As Boolean
            Dim n As Integer
            If (sReviewId & "").Trim.Length = 0 Then
                n = DataAccess.ExecuteNonQuery("INSERT INTO DOCTORREVIEW (PUN_SLNO, MH_CODE, DO_CODE, VSC_SLNO, DON_RATE, DOC_REMARKS) VALUES (@p0::int, @p1, @p2, @p3, @p4, @p5)",
                                               UserKey(sUserId), sHospitalCode & "", sDoctorCode & "", sConsultationId & "", Val(sRating & ""), sComment & "")
            Else
                n = DataAccess.ExecuteNonQuery("UPDATE DOCTORREVIEW SET DON_RATE = @p4, DOC_REMARKS = @p5, DRD_EDDATE = now() WHERE DRN_SLNO::text = @p6 AND PUN_SLNO::text = @p0 AND DO_CODE = @p2",
                                               UserKey(sUserId), sHospitalCode & "", sDoctorCode & "", sConsultationId & "", Val(sRating & ""), sComment & "", sReviewId.Trim)
            End If
            DataAccess.ExecuteNonQuery("UPDATE DOCTOR SET DON_AVGREVIEW = (SELECT AVG(DON_RATE) FROM DOCTORREVIEW WHERE DO_CODE = @p0), " &
                                       "DON_REVIEWTOTCOUNT = (SELECT COUNT(*) FROM DOCTORREVIEW WHERE DO_CODE = @p0) WHERE DO_CODE = @p0", sDoctorCode & "")
            Return n > 0
        End Function

        ''' <summary>
        ''' The reviews of the doctor at the hospital, 20 a page after the review sNextPageId (the
        ''' newest first, the oldest when sSort is "asc"): drn_slno, pun_slno, puc_name,
        ''' PPC_IMAGEPATH, do_code, mh_code, don_rate, doc_remarks, drd_eddate (yyyy-MM-dd HH:mm:ss).
        ''' </summary>
        Public Function GetDoctorReviewListForApi(ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sNextPageId As String, ByVal sSort As String) As DataTable
            Dim bAsc As Boolean = (sSort & "").Trim.ToUpper = "ASC"
            Return DataAccess.GetDataTable("SELECT R.DRN_SLNO AS ""drn_slno"", R.PUN_SLNO AS ""pun_slno"", COALESCE(U.PUC_DISPLAYNAME, U.PUC_NAME) AS ""puc_name"", " &
                                           "M.PPC_PHOTO AS ""PPC_IMAGEPATH"", R.DO_CODE AS ""do_code"", R.MH_CODE AS ""mh_code"", R.DON_RATE AS ""don_rate"", R.DOC_REMARKS AS ""doc_remarks"", " &
                                           "to_char(R.DRD_EDDATE, 'YYYY-MM-DD HH24:MI:SS') AS ""drd_eddate"" FROM DOCTORREVIEW R LEFT JOIN PORTALUSER U ON U.PUN_SLNO = R.PUN_SLNO " &
                                           "LEFT JOIN PORTALPATIENT M ON M.PUN_SLNO = R.PUN_SLNO AND M.PPN_MEMBERSLNO = 1 WHERE R.DO_CODE = @p1 AND (@p0 = '' OR R.MH_CODE = @p0) " &
                                           "AND (@p2 IN ('', '0') OR " & If(bAsc, "R.DRN_SLNO > @p2::int", "R.DRN_SLNO < @p2::int") & ") ORDER BY R.DRN_SLNO " & If(bAsc, "ASC", "DESC") & " LIMIT 20",
                                           sHospitalCode & "", sDoctorCode & "", (sNextPageId & "").Trim)
        End Function

        ''' <summary>
        ''' The user's last review of the doctor at the hospital: DO_CODE, MH_CODE, DON_RATE,
        ''' DOC_REMARKS, DRN_SLNO; Nothing when he has none.
        ''' </summary>
        Public Function getmyreview(ByVal sUserId As String, ByVal sDoctorCode As String, ByVal sHospitalCode As String) As DataTable
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT DRN_SLNO AS ""DRN_SLNO"", DO_CODE AS ""DO_CODE"", MH_CODE AS ""MH_CODE"", DON_RATE AS ""DON_RATE"", DOC_REMARKS AS ""DOC_REMARKS"" " &
                                           "FROM DOCTORREVIEW WHERE PUN_SLNO::text = @p0 AND DO_CODE = @p1 AND (@p2 = '' OR MH_CODE = @p2) ORDER BY DRN_SLNO DESC LIMIT 1",
                                           UserKey(sUserId), sDoctorCode & "", sHospitalCode & "")
            Return If(dt.Rows.Count > 0, dt, Nothing)
        End Function

        ''' <summary>
        ''' Reports the review sReviewId of the doctor: False when there is no such review.
        ''' </summary>
        Public Function AddDoctorReviewReport(ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sReviewId As String,
                                              ByVal sRating As String, ByVal sMessage As String) As Boolean
            Return DataAccess.ExecuteNonQuery("INSERT INTO DOCTORREVIEWREPORT (DRN_SLNO, PUN_SLNO, MH_CODE, DO_CODE, DRN_RATE, DRC_MESSAGE) " &
                                              "SELECT DRN_SLNO, @p0::int, @p1, @p2, @p4, @p5 FROM DOCTORREVIEW WHERE DRN_SLNO::text = @p3 AND DO_CODE = @p2",
                                              UserKey(sUserId), sHospitalCode & "", sDoctorCode & "", (sReviewId & "").Trim, Val(sRating & ""), sMessage & "") > 0
        End Function

#End Region

#Region "Appointments"

        Private Const HistoryColumns As String = "A.APBK_SLNO AS ""BK_SLNO"", A.ADD_DATE AS ""ADD_DATE"", A.APBK_APPCANCEL AS ""ADC_CANCEL"", " &
            "A.APBK_APPARRIVALMARK AS ""ADC_MARKARRIVAL"", CASE WHEN EXISTS (SELECT 1 FROM VISITMAST V WHERE V.APBK_SLNO = A.APBK_SLNO AND V.VSC_CANCEL = 'N') THEN 'Y' ELSE 'N' END AS ""PTC_MARK"", " &
            "to_char(A.APBK_APPDATE, 'DD/MM/YYYY') AS ""ptd_date"", A.APBK_APPTOKEN AS ""DON_TOKEN"", A.APBK_APPTELECONSULTATION AS ""ADC_TELECONSULT"", " &
            "A.APBK_TELECONSULTID AS ""ADC_TELECONSULTID"", D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", " &
            "D.DOC_IMAGEPATH AS ""doc_imagepath"", D.DON_AVGREVIEW AS ""don_avgreview"", D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", M.MH_CODE AS ""MH_CODE"", " &
            "M.MHC_DESC AS ""MHC_DESC"", M.MHC_ADDRESS AS ""MHC_ADD1"", M.MHC_LATITUDE AS ""mhc_latitude"", M.MHC_LONGITUDE AS ""mhc_longitude"", M.MHC_RADIUS AS ""mhc_radius"", " &
            "D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""SPC_DESC"", S.SAC_DESC AS ""SAC_DESC"", A.APBK_SESSIONCODE AS ""CS_CODE"", C.CSC_DESC AS ""CSC_DESC"", " &
            "to_char(C.CSN_STIME, 'HH12:MI AM') AS ""sessionStartTime"", to_char(C.CSN_ETIME, 'HH12:MI AM') AS ""sessionEndTime"", "

        ''' <summary>
        ''' The member's appointments (by his patient number; for a member without one, the bookings
        ''' that carry the user as PUN_SLNO and the member as APBK_MEMBERSLNO, as GenerateCancelledAppointment
        ''' saves them): "upcoming" from today on, "historyRecent" before today, "historyByStartDate" from
        ''' sStartDate to sEndDate (yyyy/MM/dd); at the hospital and with the doctor when given;
        ''' cancelled ones only when sShowCancelled is "Y" or "true". A booking still blocked
        ''' (cancelled without a remark) is never listed.
        ''' </summary>
        Private Function AppointmentHistory(ByVal sTimeSlot As String, ByVal sPatientNo As String, ByVal sUserId As String, ByVal sMemberId As String, ByVal sType As String, ByVal sStartDate As String,
                                            ByVal sEndDate As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sShowCancelled As String) As DataTable
            Dim bCancelled As Boolean = {"Y", "TRUE"}.Contains((sShowCancelled & "").Trim.ToUpper)
            Dim sType2 As String = (sType & "").Trim
            Dim sPeriod As String
            If sType2 = "upcoming" Then
                sPeriod = "A.APBK_APPDATE::date >= current_date"
            ElseIf sType2 = "historyByStartDate" Then
                sPeriod = "A.APBK_APPDATE::date BETWEEN COALESCE(@p4::timestamp, '-infinity')::date AND COALESCE(@p5::timestamp, 'infinity')::date"
            Else
                sPeriod = "A.APBK_APPDATE::date < current_date"
            End If
            Return DataAccess.GetDataTable("SELECT " & HistoryColumns & sTimeSlot & " AS ""TIMESLOT"" FROM APPBOOKING A JOIN DOCTOR D ON D.DO_CODE = A.APBK_DOCTORCODE " &
                                           "JOIN MULTIHOSPITAL M ON M.MH_CODE = A.APBK_LOCALHOSPITALCODE LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE " &
                                           "LEFT JOIN SALUTATION S ON S.SA_CODE = D.SA_CODE LEFT JOIN CONSULTSESSION C ON C.CS_CODE = A.APBK_SESSIONCODE " &
                                           "WHERE ((@p0 <> '' AND A.APBK_PTNO = @p0) OR (@p0 = '' AND A.PUN_SLNO = @p1 AND A.APBK_MEMBERSLNO = @p7 AND COALESCE(A.APBK_PTNO, '') = '')) " &
                                           "AND (A.APBK_APPCANCEL = 'N' OR (@p6 AND COALESCE(A.APBK_APPCANCELREMARK, '') <> '')) AND (@p2 = '' OR A.APBK_LOCALHOSPITALCODE = @p2) " &
                                           "AND (@p3 = '' OR A.APBK_DOCTORCODE = @p3) AND " & sPeriod & " ORDER BY A.APBK_APPDATE " & If(sType2 = "upcoming", "ASC", "DESC") & ", A.APBK_SLNO",
                                           sPatientNo & "", UserKey(sUserId), sHospitalCode & "", sDoctorCode & "", ToDob(sStartDate), ToDob(sEndDate), bCancelled, (sMemberId & "").Trim)
        End Function

        ''' <summary>
        ''' The member's appointments in time-slot mode (see AppointmentHistory): BK_SLNO, ADD_DATE,
        ''' ADC_CANCEL, ADC_MARKARRIVAL, PTC_MARK (visited), ptd_date (dd/MM/yyyy), TIMESLOT (its
        ''' time), DON_TOKEN, the doctor's and the hospital's columns.
        ''' </summary>
        Public Function GetappointmenthistorytimeForAPI(ByVal sPatientNo As String, ByVal sUserId As String, ByVal sMemberId As String, ByVal sType As String, ByVal sStartDate As String,
                                                        ByVal sEndDate As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sShowCancelled As String) As DataTable
            Return AppointmentHistory("to_char(A.APBK_APPFROM, 'HH12:MI AM')", sPatientNo, sUserId, sMemberId, sType, sStartDate, sEndDate, sHospitalCode, sDoctorCode, sShowCancelled)
        End Function

        ''' <summary>
        ''' The member's appointments in token mode, as GetappointmenthistorytimeForAPI; TIMESLOT is
        ''' the session's start, with CS_CODE, CSC_DESC, sessionStartTime, sessionEndTime.
        ''' </summary>
        Public Function GetappointmenthistorytokenForAPI(ByVal sPatientNo As String, ByVal sUserId As String, ByVal sMemberId As String, ByVal sType As String, ByVal sStartDate As String,
                                                         ByVal sEndDate As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sShowCancelled As String) As DataTable
            Return AppointmentHistory("to_char(C.CSN_STIME, 'HH12:MI AM')", sPatientNo, sUserId, sMemberId, sType, sStartDate, sEndDate, sHospitalCode, sDoctorCode, sShowCancelled)
        End Function

        ''' <summary>
        ''' The receipts of the patient's appointments with the doctor on the day (sDate dd/MM/yyyy):
        ''' RP_SLNO, RPN_NETAMT.
        ''' </summary>
        Public Function GetReceiptDtl(ByVal sPatientNo As String, ByVal sDate As String, ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.RP_SLNO AS ""RP_SLNO"", R.RPN_NETAMT AS ""RPN_NETAMT"" FROM APPBOOKING A JOIN RECEIPTMAST R ON R.RP_SLNO = A.RP_SLNO " &
                                           "WHERE A.APBK_PTNO = @p0 AND A.APBK_DOCTORCODE = @p2 AND A.APBK_APPDATE::date = @p1::date AND A.APBK_APPCANCEL = 'N'",
                                           sPatientNo & "", ToDob(sDate), sDoctorCode & "")
        End Function

        ''' <summary>
        ''' The patient's live appointments with the doctor at the hospital on the day: PTD_DATE
        ''' (dd/MM/yyyy), APBK_SLNO.
        ''' </summary>
        Public Function CheckAppointment(ByVal dDate As Object, ByVal sPatientNo As String, ByVal sDoctorCode As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(APBK_APPDATE, 'DD/MM/YYYY') AS ""PTD_DATE"", APBK_SLNO AS ""APBK_SLNO"" FROM APPBOOKING " &
                                           "WHERE APBK_PTNO = @p1 AND APBK_DOCTORCODE = @p2 AND APBK_LOCALHOSPITALCODE = @p3 AND APBK_APPCANCEL = 'N' AND APBK_APPDATE::date = @p0::date",
                                           ToDateArg(dDate), sPatientNo & "", sDoctorCode & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' "Y" when the appointment's fees were paid (it has a receipt), else "N".
        ''' </summary>
        Public Function ISPaidORNot(ByVal sBookingId As String, ByVal sHospitalCode As String, ByVal sPatientNo As String) As String
            Return If(CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_SLNO::text = @p0 AND APBK_LOCALHOSPITALCODE = @p1 AND RP_SLNO IS NOT NULL",
                                                    (sBookingId & "").Trim, sHospitalCode & "")) > 0, "Y", "N")
        End Function

        ''' <summary>
        ''' Marks the patient's arrival for the appointment.
        ''' </summary>
        Public Function UpdateAppointmentMarkArrival(ByVal sBookingId As String, ByVal sHospitalCode As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE APPBOOKING SET APBK_APPARRIVALMARK = 'Y' WHERE APBK_SLNO::text = @p0 AND APBK_LOCALHOSPITALCODE = @p1 AND APBK_APPCANCEL = 'N'",
                                              (sBookingId & "").Trim, sHospitalCode & "") > 0
        End Function

        ''' <summary>
        ''' The last token of the doctor's session at the hospital today whose patient has been
        ''' seen (his visit saved): lastToken, currentTimestamp (when). No row before the first.
        ''' </summary>
        Public Function GetNextCallingToken(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSessionCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT A.APBK_APPTOKEN AS ""lastToken"", V.VSD_DATE AS ""currentTimestamp"" FROM APPBOOKING A JOIN VISITMAST V ON V.APBK_SLNO = A.APBK_SLNO " &
                                           "WHERE A.APBK_LOCALHOSPITALCODE = @p0 AND A.APBK_DOCTORCODE = @p1 AND A.APBK_SESSIONCODE = @p2 AND A.APBK_APPDATE::date = current_date " &
                                           "AND A.APBK_APPCANCEL = 'N' AND V.VSC_CANCEL = 'N' ORDER BY A.APBK_APPTOKEN DESC LIMIT 1",
                                           sHospitalCode & "", sDoctorCode & "", sSessionCode & "")
        End Function

#End Region

#Region "Health packages"

        ''' <summary>
        ''' The packages the hospital offers on the portal: PK_CODE, PKC_DESC, PKN_AMOUNT,
        ''' PPC_PACKAGEPORTALNAME, PPC_PACKAGEPORTALDESCRIPTION, PPC_PACKAGEPORTALDETAILS,
        ''' PPN_NOBOOKINGPERDAY (the bookings a day it takes).
        ''' </summary>
        Public Function GetSavedPackages(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PK_CODE AS ""PK_CODE"", PKC_DESC AS ""PKC_DESC"", PKN_AMOUNT AS ""PKN_AMOUNT"", PPC_PACKAGEPORTALNAME AS ""PPC_PACKAGEPORTALNAME"", " &
                                           "PPC_PACKAGEPORTALDESCRIPTION AS ""PPC_PACKAGEPORTALDESCRIPTION"", PPC_PACKAGEPORTALDETAILS AS ""PPC_PACKAGEPORTALDETAILS"", " &
                                           "PPN_NOBOOKINGPERDAY AS ""PPN_NOBOOKINGPERDAY"" FROM HEALTHPACKAGE WHERE MH_CODE = @p0 ORDER BY PK_CODE", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The live bookings of the package at the hospital on the day.
        ''' </summary>
        Public Function CheckAvailabiltyofPackage(ByVal sPackageCode As String, ByVal sHospitalCode As String, ByVal dDate As Object) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PACKAGEBOOKING WHERE PK_CODE = @p0 AND MH_CODE = @p1 AND PBD_BOOKDATE::date = @p2::date AND PBC_CANCEL = 'N'",
                                                 sPackageCode & "", sHospitalCode & "", ToDateArg(dDate)))
        End Function

        ''' <summary>
        ''' Saves the package booking: True when saved, "Package not found" when the hospital does
        ''' not offer the package.
        ''' </summary>
        Public Function SavePackageBooking(ByVal oBooking As PackageBookingDTO) As Object
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM HEALTHPACKAGE WHERE PK_CODE = @p0 AND MH_CODE = @p1", oBooking.PackageCode & "", oBooking.MultiHospitalCode & "")) = 0 Then
                Return "Package not found"
            End If
            oBooking.Slno = DataAccess.ExecuteScalar("INSERT INTO PACKAGEBOOKING (MH_CODE, PK_CODE, PBD_BOOKDATE, PT_NO, PUN_SLNO, PPN_MEMBERSLNO, PBC_NEWPATIENT, DO_CODE, OU_CODE, US_CODE) " &
                                                     "VALUES (@p0, @p1, @p2, NULLIF(@p3, ''), @p4, @p5, @p6, @p7, @p8, @p9) RETURNING PB_SLNO",
                                                     oBooking.MultiHospitalCode & "", oBooking.PackageCode & "", oBooking.BookDate, oBooking.Ptno & "", oBooking.PunSlno & "",
                                                     oBooking.Memberslno & "", oBooking.Isnewpatient & "", oBooking.DefDoctor & "", oBooking.DefOutlet & "", oBooking.UserCode & "").ToString
            Return True
        End Function

        ''' <summary>
        ''' The user's package bookings at the hospital: PBC_SLNO, PK_CODE, PPC_PACKAGEPORTALNAME,
        ''' PBD_BOOKINGDATE (dd/MM/yyyy), PT_NO, PTC_PTNAME, PUN_SLNO, PPN_MEMBERSLNO,
        ''' PTC_NEWPATIENT, PR_SLNO, PBC_CANCEL, BILLSTAT (BL once billed).
        ''' </summary>
        Public Function GetPackageBookingHistory(ByVal sUserId As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.PB_SLNO AS ""PBC_SLNO"", B.PK_CODE AS ""PK_CODE"", K.PPC_PACKAGEPORTALNAME AS ""PPC_PACKAGEPORTALNAME"", " &
                                           "to_char(B.PBD_BOOKDATE, 'DD/MM/YYYY') AS ""PBD_BOOKINGDATE"", COALESCE(B.PT_NO, '') AS ""PT_NO"", " &
                                           "COALESCE(P.PTC_PTNAME, M.PTC_NAME) AS ""PTC_PTNAME"", CASE WHEN B.PUN_SLNO ~ '^[0-9]+$' THEN B.PUN_SLNO::int END AS ""PUN_SLNO"", " &
                                           "CASE WHEN B.PPN_MEMBERSLNO ~ '^[0-9]+$' THEN B.PPN_MEMBERSLNO::int END AS ""PPN_MEMBERSLNO"", B.PBC_NEWPATIENT AS ""PTC_NEWPATIENT"", " &
                                           "B.PR_SLNO AS ""PR_SLNO"", B.PBC_CANCEL AS ""PBC_CANCEL"", B.PBC_BILLSTAT AS ""BILLSTAT"" FROM PACKAGEBOOKING B " &
                                           "LEFT JOIN HEALTHPACKAGE K ON K.PK_CODE = B.PK_CODE AND K.MH_CODE = B.MH_CODE LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO " &
                                           "LEFT JOIN PORTALPATIENT M ON M.PUN_SLNO::text = B.PUN_SLNO AND M.PPN_MEMBERSLNO::text = B.PPN_MEMBERSLNO " &
                                           "WHERE B.PUN_SLNO = @p0 AND (@p1 = '' OR B.MH_CODE = @p1) ORDER BY B.PBD_BOOKDATE DESC, B.PB_SLNO DESC", UserKey(sUserId), sHospitalCode & "")
        End Function

        ''' <summary>
        ''' Cancels the package booking oBooking.Slno (not once billed): True when cancelled.
        ''' </summary>
        Public Function CancelPackage(ByVal oBooking As PackageBookingDTO) As Object
            Return DataAccess.ExecuteNonQuery("UPDATE PACKAGEBOOKING SET PBC_CANCEL = 'Y' WHERE PB_SLNO::text = @p0 AND PBC_CANCEL = 'N' AND PBC_BILLSTAT <> 'BL'",
                                              (oBooking.Slno & "").Trim) > 0
        End Function

#End Region

#Region "Feedback"

        Private Const QuestionColumns As String = "Q.FB_SLNO AS ""fb_slno"", Q.PFOP_SLNO AS ""pfop_slno"", Q.GR_CODE AS ""GR_CODE"", G.GRC_DESC AS ""GRC_DESC"", " &
            "Q.SG_CODE AS ""SG_CODE"", S.SGC_DESC AS ""SGC_DESC"", Q.PFC_OPTION AS ""PFC_OPTION"" FROM FEEDBACKQUESTION Q LEFT JOIN FEEDBACKGROUP G ON G.GR_CODE = Q.GR_CODE " &
            "LEFT JOIN FEEDBACKSUBGROUP S ON S.SG_CODE = Q.SG_CODE "

        ''' <summary>
        ''' The questions of the patient app's feedback form (MOBAPPSETTINGS.MSN_FBSLNO): fb_slno,
        ''' pfop_slno, GR_CODE, GRC_DESC, SG_CODE, SGC_DESC, PFC_OPTION.
        ''' </summary>
        Public Function GetFeedBackListForApi() As DataTable
            Return DataAccess.GetDataTable("SELECT " & QuestionColumns & "WHERE Q.FB_SLNO = (SELECT MSN_FBSLNO FROM MOBAPPSETTINGS WHERE MSC_APPID = @p0) " &
                                           "ORDER BY Q.GR_CODE, Q.SG_CODE, Q.PFOP_SLNO", PatientAppId)
        End Function

        ''' <summary>
        ''' The questions of the feedback form of the name (upper case), as GetFeedBackListForApi.
        ''' </summary>
        Public Function GetGeneralFeedBack(ByVal sFormName As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & QuestionColumns & "JOIN FEEDBACKFORM F ON F.FB_SLNO = Q.FB_SLNO WHERE UPPER(F.FBC_NAME) = UPPER(@p0) " &
                                           "ORDER BY Q.GR_CODE, Q.SG_CODE, Q.PFOP_SLNO", sFormName & "")
        End Function

        ''' <summary>
        ''' Saves a general feedback (no visit) with its answers.
        ''' </summary>
        Public Function InsertGeneralFeedBack(ByVal oFeedBack As PFeedBackDto) As Boolean
            oFeedBack.FeedBackType = If(oFeedBack.FeedBackType = "", "G", oFeedBack.FeedBackType)
            Return New PatientFeedBackBLL().InsertFeedBack(oFeedBack)
        End Function

        ''' <summary>
        ''' Marks the visit's feedback given from the app.
        ''' </summary>
        Public Function UpdateFeedBackStatus(ByVal sConsultationId As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE VISITMAST SET VSC_FBSUBMITFROMAPP = 'Y' WHERE VSC_SLNO = @p0", (sConsultationId & "").Trim) > 0
        End Function

        ''' <summary>
        ''' Whether the patient gave feedback on the visit.
        ''' </summary>
        Public Function Getfeedbackcount(ByVal sPatientNo As String, ByVal sConsultationId As String) As Boolean
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PATIENTFEEDBACK WHERE PT_NO = @p0 AND VSC_SLNO = @p1 AND PFC_CANCEL = 'N'",
                                                 sPatientNo & "", (sConsultationId & "").Trim)) > 0
        End Function

        ''' <summary>
        ''' The doctor and day of the patient's visit: Do_code, vsd_date (dd/MM/yyyy).
        ''' </summary>
        Public Function GetDoctorDetails(ByVal sConsultationId As String, ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""Do_code"", to_char(V.VSD_DATE, 'DD/MM/YYYY') AS ""vsd_date"" FROM VISITMAST V JOIN VISITDETL D ON D.VSC_SLNO = V.VSC_SLNO " &
                                           "WHERE V.VSC_SLNO = @p0 AND D.PT_NO = @p1", (sConsultationId & "").Trim, sPatientNo & "")
        End Function

        ''' <summary>
        ''' The patient's last visit at the hospital, to ask feedback on: ConsultationID, PT_NO,
        ''' PTC_PTName, DO_CODE, Doc_Name, Qualification, DP_CODE, DPC_DESC, Lastvisited
        ''' (dd/MM/yyyy), VSC_FBSUBMITFROMAPP.
        ''' </summary>
        Public Function GetFeedBackDlt(ByVal sPatientNo As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT V.VSC_SLNO AS ""ConsultationID"", D.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTName"", D.DO_CODE AS ""DO_CODE"", " &
                                           "O.DOC_NAME AS ""Doc_Name"", O.DOC_QUAL AS ""Qualification"", O.DP_CODE AS ""DP_CODE"", T.DPC_DESC AS ""DPC_DESC"", " &
                                           "to_char(V.VSD_DATE, 'DD/MM/YYYY') AS ""Lastvisited"", V.VSC_FBSUBMITFROMAPP AS ""VSC_FBSUBMITFROMAPP"" FROM VISITMAST V " &
                                           "JOIN VISITDETL D ON D.VSC_SLNO = V.VSC_SLNO LEFT JOIN PATIENT P ON P.PT_NO = D.PT_NO LEFT JOIN DOCTOR O ON O.DO_CODE = D.DO_CODE " &
                                           "LEFT JOIN DEPARTMENT T ON T.DP_CODE = O.DP_CODE WHERE D.PT_NO = @p0 AND (@p1 = '' OR V.MH_CODE = @p1) AND V.VSC_CANCEL = 'N' " &
                                           "ORDER BY V.VSD_DATE DESC LIMIT 1", sPatientNo & "", sHospitalCode & "")
        End Function

#End Region

#Region "Lab and radiology results, charts, immunizations"

        Private Const ResultColumns As String = "CASE WHEN B.BLC_TYPE = 'RD' THEN 'radiology' ELSE 'lab_result' END AS ""Type"", B.BLC_BILLNO AS ""BM_NO"", " &
            "to_char(B.BLD_DATE, 'DD/MM/YYYY') AS ""BMD_DATE"", B.BL_SLNO AS ""BMC_SLNO"", B.MH_CODE AS ""mh_code"", B.BLC_PTNAME AS ""PTC_NAME"", " &
            "D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", D.DOC_IMAGEPATH AS ""DOC_IMAGEPATH"", " &
            "D.DON_AVGREVIEW AS ""don_avgreview"", D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", M.MHC_DESC AS ""MHC_DESC"", M.MHC_ADDRESS AS ""MHC_ADD1"", D.DP_CODE AS ""DP_CODE"", " &
            "P.DPC_DESC AS ""SPC_DESC"", S.SAC_DESC AS ""SAC_DESC"" "

        Private Const ResultJoins As String = "LEFT JOIN DOCTOR D ON D.DO_CODE = B.DO_CODE LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = B.MH_CODE " &
            "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN SALUTATION S ON S.SA_CODE = D.SA_CODE "

        ''' <summary>
        ''' The patient's lab (LB) and radiology (RD) bills that have results, from sStartDate to
        ''' sToDate (yyyy/MM/dd, none when sStartDate is empty), at the hospital, of the doctor, of
        ''' the visit sVisitSlno when given; only results the doctor has viewed when sResultView is
        ''' "Y"; IP bills only when sIpResults is "Y"; one row a result line when bByLine.
        ''' </summary>
        Private Function Results(ByVal bByLine As Boolean, ByVal sPatientNo As String, ByVal sHospitalCode As String, ByVal sStartDate As String, ByVal sToDate As String,
                                 ByVal sDoctorCode As String, ByVal sVisitSlno As String, ByVal sResultView As String, ByVal sIpResults As String) As DataTable
            Dim sLine As String = If(bByLine, ", R.BMC_CNT AS ""BMC_CNT"", R.PD_CODE AS ""PD_CODE"", R.TSC_PDCODESUB AS ""TSC_PDCODESUB"", COALESCE(R.TSC_TESTOUTSIDE, 'N') AS ""TSC_TESTOUTSIDE"" ",
                                     ", MIN(R.BMC_CNT) AS ""BMC_CNT"", MIN(R.PD_CODE) AS ""PD_CODE"", MIN(R.TSC_PDCODESUB) AS ""TSC_PDCODESUB"", MAX(COALESCE(R.TSC_TESTOUTSIDE, 'N')) AS ""TSC_TESTOUTSIDE"" ")
            Dim sGroup As String = If(bByLine, "", " GROUP BY B.BL_SLNO, B.BLC_TYPE, B.BLC_BILLNO, B.BLD_DATE, B.MH_CODE, B.BLC_PTNAME, D.DO_CODE, D.DOC_NAME, D.DOC_ALIAS, D.DOC_QUAL, " &
                                   "D.DOC_IMAGEPATH, D.DON_AVGREVIEW, D.DON_REVIEWTOTCOUNT, M.MHC_DESC, M.MHC_ADDRESS, D.DP_CODE, P.DPC_DESC, S.SAC_DESC")
            Return DataAccess.GetDataTable("SELECT " & ResultColumns & sLine & "FROM BILLMAST B JOIN LABRESULT R ON R.BMC_SLNO = B.BL_SLNO " & ResultJoins &
                                           "WHERE B.PT_NO = @p0 AND B.BLC_TYPE IN ('LB', 'RD') AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' AND (@p1 = '' OR B.MH_CODE = @p1) " &
                                           "AND (@p2::timestamp IS NULL OR B.BLD_DATE::date BETWEEN @p2::date AND COALESCE(@p3::timestamp, 'infinity')::date) " &
                                           "AND (@p4 = '' OR B.DO_CODE = @p4) AND (@p5 = '' OR B.VSC_SLNO = @p5) AND (@p6 <> 'Y' OR R.LRC_DRVIEWED = 'Y') " &
                                           "AND (@p7 = 'Y' OR B.IP_NO IS NULL)" & sGroup & " ORDER BY 3 DESC, 4",
                                           sPatientNo & "", sHospitalCode & "", ToDob(sStartDate), ToDob(sToDate), sDoctorCode & "", sVisitSlno & "", sResultView & "", sIpResults & "")
        End Function

        ''' <summary>
        ''' The patient's results one row a result line (see Results): Type (lab_result or
        ''' radiology), BM_NO, BMD_DATE, BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, TSC_TESTOUTSIDE,
        ''' mh_code, PTC_NAME and the doctor's and hospital's columns.
        ''' </summary>
        Public Function Getresults(ByVal sPatientNo As String, ByVal sHospitalCode As String, ByVal sStartDate As String, ByVal sToDate As String, ByVal sDoctorCode As String,
                                   ByVal sVisitSlno As String, ByVal sResultView As String, ByVal sIpResults As String) As DataTable
            Return Results(True, sPatientNo, sHospitalCode, sStartDate, sToDate, sDoctorCode, sVisitSlno, sResultView, sIpResults)
        End Function

        ''' <summary>
        ''' The patient's results one row a bill, as Getresults (IP bills too).
        ''' </summary>
        Public Function Getconsolidatedresults(ByVal sPatientNo As String, ByVal sHospitalCode As String, ByVal sStartDate As String, ByVal sToDate As String, ByVal sDoctorCode As String,
                                               ByVal sVisitSlno As String, ByVal sResultView As String) As DataTable
            Return Results(False, sPatientNo, sHospitalCode, sStartDate, sToDate, sDoctorCode, sVisitSlno, sResultView, "Y")
        End Function

        ''' <summary>
        ''' The patient's visit sConsultationId: vsc_slnouniq.
        ''' </summary>
        Public Function Getconsultationid(ByVal sConsultationId As String, ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT V.VSC_SLNO AS ""vsc_slnouniq"" FROM VISITMAST V JOIN VISITDETL D ON D.VSC_SLNO = V.VSC_SLNO WHERE V.VSC_SLNO = @p0 AND D.PT_NO = @p1",
                                           (sConsultationId & "").Trim, sPatientNo & "")
        End Function

        ''' <summary>
        ''' The first hospital group: HO_CODE.
        ''' </summary>
        Public Function Gethocode() As DataTable
            Return DataAccess.GetDataTable("SELECT HO_CODE AS ""HO_CODE"" FROM HOSPITAL ORDER BY HO_CODE LIMIT 1")
        End Function

        ''' <summary>
        ''' Whether the hospital (a HO_CODE or a MH_CODE) shows results only once the doctor has
        ''' viewed them: PSC_RESULTAFTERDRVIEW (Y or N; N when it has no setting).
        ''' </summary>
        Public Function Getdoctorview(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE((SELECT H.HOC_RESULTAFTERDRVIEW FROM HOSPITAL H WHERE H.HO_CODE = @p0 OR H.HO_CODE = " &
                                           "(SELECT M.HO_CODE FROM MULTIHOSPITAL M WHERE M.MH_CODE = @p0) LIMIT 1), 'N') AS ""PSC_RESULTAFTERDRVIEW""", sHospitalCode & "")
        End Function

        Private Function BillLines(ByVal sWhere As String, ByVal ParamArray values As Object()) As DataTable
            Return DataAccess.GetDataTable("SELECT B.BL_SLNO AS ""BMC_SLNO"", R.BMC_CNT AS ""BMC_CNT"", R.PD_CODE AS ""PD_CODE"", T.PDC_DESC AS ""PDC_DESC"", R.TSC_PDCODESUB AS ""TSC_PDCODESUB"", " &
                                           "B.BLC_BILLNO AS ""BM_NO"", to_char(B.BLD_DATE, 'DD/MM/YYYY') AS ""BMD_DATE"", B.MH_CODE AS ""mh_code"", B.BLC_PTNAME AS ""PTC_NAME"", " &
                                           "CASE WHEN B.BLC_TYPE = 'RD' THEN 'radiology' ELSE 'lab_result' END AS ""type"", " &
                                           "D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", D.DOC_IMAGEPATH AS ""DOC_IMAGEPATH"", " &
                                           "D.DON_AVGREVIEW AS ""don_avgreview"", D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"" FROM BILLMAST B JOIN LABRESULT R ON R.BMC_SLNO = B.BL_SLNO " &
                                           "LEFT JOIN PROCEDUREMAST T ON T.PD_CODE = R.PD_CODE LEFT JOIN DOCTOR D ON D.DO_CODE = B.DO_CODE WHERE " & sWhere & " ORDER BY R.BMC_CNT", values)
        End Function

        ''' <summary>
        ''' The lines of the patient's lab bill of the number and day done in the hospital:
        ''' BMC_SLNO, BMC_CNT, PD_CODE, PDC_DESC, TSC_PDCODESUB ... The other arguments are not
        ''' used by any caller (all pass "").
        ''' </summary>
        Public Function GetLabBillDetails(ByVal sBillNo As String, ByVal sBillDate As String, ByVal sPatientNo As String, ByVal sPatientName As String, ByVal sHospitalCode As String,
                                          ByVal sArg6 As String, ByVal sArg7 As String, ByVal sArg8 As String, ByVal sArg9 As String) As DataTable
            Return BillLines("B.BLC_BILLNO = @p0 AND B.BLD_DATE::date = @p1::date AND B.PT_NO = @p2 AND B.MH_CODE = @p3 AND COALESCE(R.TSC_TESTOUTSIDE, 'N') <> 'Y'",
                             sBillNo & "", ToDob(sBillDate), sPatientNo & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The lines of the patient's lab bill done outside (TSC_TESTOUTSIDE Y), as GetLabBillDetails.
        ''' </summary>
        Public Function GetOutsideLabBillDetails(ByVal sBillNo As String, ByVal sBillDate As String, ByVal sPatientNo As String, ByVal sPatientName As String, ByVal sHospitalCode As String,
                                                 ByVal sArg6 As String, ByVal sArg7 As String, ByVal sArg8 As String, ByVal sArg9 As String) As DataTable
            Return BillLines("B.BLC_BILLNO = @p0 AND B.BLD_DATE::date = @p1::date AND B.PT_NO = @p2 AND B.MH_CODE = @p3 AND R.TSC_TESTOUTSIDE = 'Y'",
                             sBillNo & "", ToDob(sBillDate), sPatientNo & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The lines of the patient's lab bill sBillSlno, as GetLabBillDetails.
        ''' </summary>
        Public Function GetconsolidatedLabBillDetails(ByVal sPatientNo As String, ByVal sBillSlno As String, ByVal sHospitalCode As String) As DataTable
            Return BillLines("B.BL_SLNO = @p0 AND B.PT_NO = @p1 AND B.MH_CODE = @p2", (sBillSlno & "").Trim, sPatientNo & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The lines of the radiology bill oBillSlno of the patient (sPatientType: his number, or
        ''' "A" for an outside patient, whose bills have no number) at the hospital, from the line
        ''' after iFromLine: bmc_slno, bmc_cnt, BM_NO, BMD_DATE, type, the doctor's columns.
        ''' sStatus is not used by any caller (all pass "A").
        ''' </summary>
        Public Function GetRadBillDetails(ByVal sPatientType As String, ByVal sStatus As String, ByVal iFromLine As Integer, ByVal sHospitalCode As String, ByVal oBillSlno As Object) As DataTable
            Return BillLines("B.BL_SLNO = @p0 AND B.MH_CODE = @p1 AND B.BLC_TYPE = 'RD' AND (CASE WHEN @p2 = 'A' THEN COALESCE(B.PT_NO, '') = '' ELSE B.PT_NO = @p2 END) " &
                             "AND R.BMC_CNT::int > @p3", (oBillSlno & "").Trim, sHospitalCode & "", sPatientType & "", iFromLine)
        End Function

        ''' <summary>
        ''' The lines of the patient's radiology bill, as GetRadBillDetails.
        ''' </summary>
        Public Function GetconsolidatedRadBillDetails(ByVal sPatientNo As String, ByVal oBillSlno As Object, ByVal sHospitalCode As String) As DataTable
            Return BillLines("B.BL_SLNO = @p0 AND B.PT_NO = @p1 AND B.MH_CODE = @p2 AND B.BLC_TYPE = 'RD'", (oBillSlno & "").Trim, sPatientNo & "", sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The tests with a numeric result the patient had from sStartDate to sEndDate (yyyy/MM/dd,
        ''' any when empty): TSC_PDCODESUB (the chart), PDC_DESC, tsddate (the last, dd/MM/yyyy).
        ''' </summary>
        Public Function GetLabResultChartnew(ByVal sPatientNo As String, ByVal sStartDate As String, ByVal sEndDate As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.TSC_PDCODESUB AS ""TSC_PDCODESUB"", MIN(T.PDC_DESC) AS ""PDC_DESC"", to_char(MAX(COALESCE(R.TSD_DATE, B.BLD_DATE)), 'DD/MM/YYYY') AS ""tsddate"" " &
                                           "FROM LABRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BMC_SLNO LEFT JOIN PROCEDUREMAST T ON T.PD_CODE = R.TSC_PDCODESUB " &
                                           "WHERE B.PT_NO = @p0 AND R.TSN_RESULT IS NOT NULL AND COALESCE(R.TSC_PDCODESUB, '') <> '' " &
                                           "AND (@p1::timestamp IS NULL OR COALESCE(R.TSD_DATE, B.BLD_DATE)::date >= @p1::date) AND (@p2::timestamp IS NULL OR COALESCE(R.TSD_DATE, B.BLD_DATE)::date <= @p2::date) " &
                                           "GROUP BY R.TSC_PDCODESUB ORDER BY 2", sPatientNo & "", ToDob(sStartDate), ToDob(sEndDate))
        End Function

        ''' <summary>
        ''' The last day the patient had the test of the chart: tsddate (dd/MM/yyyy).
        ''' </summary>
        Public Function Getmaxdate(ByVal sChartId As String, ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(MAX(COALESCE(R.TSD_DATE, B.BLD_DATE)), 'DD/MM/YYYY') AS ""tsddate"" FROM LABRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BMC_SLNO " &
                                           "WHERE B.PT_NO = @p1 AND R.TSC_PDCODESUB = @p0 AND R.TSN_RESULT IS NOT NULL", sChartId & "", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The patient's results of the chart's test from sStartDate to sEndDate, the oldest first:
        ''' TSC_PDCODESUB, PDC_DESC, TSN_RESULT, TSN_FROM_NORM, TSN_TO_NORM (its value and normal range), TSC_UNITS,
        ''' TSD_CHECKDATE (dd/MM/yyyy).
        ''' </summary>
        Public Function GetLabResultChartList(ByVal sPatientNo As String, ByVal sStartDate As String, ByVal sEndDate As String, ByVal sChartId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.TSC_PDCODESUB AS ""TSC_PDCODESUB"", T.PDC_DESC AS ""PDC_DESC"", R.TSN_RESULT AS ""TSN_RESULT"", R.LRN_FROMNORM AS ""TSN_FROM_NORM"", " &
                                           "R.LRN_TONORM AS ""TSN_TO_NORM"", R.TSC_UNITS AS ""TSC_UNITS"", to_char(COALESCE(R.TSD_DATE, B.BLD_DATE), 'DD/MM/YYYY') AS ""TSD_CHECKDATE"" " &
                                           "FROM LABRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BMC_SLNO LEFT JOIN PROCEDUREMAST T ON T.PD_CODE = R.TSC_PDCODESUB " &
                                           "WHERE B.PT_NO = @p0 AND R.TSC_PDCODESUB = @p3 AND R.TSN_RESULT IS NOT NULL " &
                                           "AND (@p1::timestamp IS NULL OR COALESCE(R.TSD_DATE, B.BLD_DATE)::date >= @p1::date) AND (@p2::timestamp IS NULL OR COALESCE(R.TSD_DATE, B.BLD_DATE)::date <= @p2::date) " &
                                           "ORDER BY COALESCE(R.TSD_DATE, B.BLD_DATE), R.LR_SLNO", sPatientNo & "", ToDob(sStartDate), ToDob(sEndDate), sChartId & "")
        End Function

        ''' <summary>
        ''' The radiology images (PACS scans) of the patient's bill sBillNo: PDC_DESC, SCAN_NO.
        ''' </summary>
        Public Function GetRadiologyImageDetails(ByVal sPatientNo As String, ByVal sBillNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT T.PDC_DESC AS ""PDC_DESC"", I.SCAN_NO AS ""SCAN_NO"" FROM RADIOLOGYIMAGE I JOIN BILLMAST B ON B.BL_SLNO = I.BL_SLNO " &
                                           "LEFT JOIN PROCEDUREMAST T ON T.PD_CODE = I.PD_CODE WHERE B.PT_NO = @p0 AND (B.BLC_BILLNO = @p1 OR B.BL_SLNO = @p1) ORDER BY I.SCAN_NO",
                                           sPatientNo & "", (sBillNo & "").Trim)
        End Function

        Private Function Immunizations(ByVal sPatientNo As String, ByVal sShowOptional As String, ByVal sGiven As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IMM_SLNO AS ""IMM_SLNO"", I.IMC_VACCINATION AS ""VACCINATION"", I.IMC_AGE AS ""Duration"", I.IMN_NODAYS / 365 AS ""Yearage"", " &
                                           "to_char(P.PTD_DOB + COALESCE(I.IMN_ENDNODAYS, I.IMN_NODAYS) * interval '1 day', 'DD/MM/YYYY') AS ""END_DueDATE"", " &
                                           "to_char(G.PID_GIVENDATE, 'DD/MM/YYYY') AS ""given_date"" FROM IMMUNIZATION I JOIN PATIENT P ON P.PT_NO = @p0 " &
                                           "LEFT JOIN PATIENTIMMUNIZATION G ON G.PT_NO = P.PT_NO AND G.IMM_SLNO = I.IMM_SLNO " &
                                           "WHERE (COALESCE(I.IMC_VACCTYPE, 'M') <> 'O' OR UPPER(@p1) IN ('Y', 'TRUE')) " & sGiven &
                                           " ORDER BY COALESCE(I.IMN_SORTORDER, I.IMN_NODAYS), I.IMN_NODAYS, I.IMM_SLNO", sPatientNo & "", sShowOptional & "")
        End Function

        ''' <summary>
        ''' The patient's immunization chart (optional vaccines too when sShowOptional is "Y" or
        ''' "true"): IMM_SLNO, VACCINATION, Duration (the age it is due at), Yearage, END_DueDATE (his birth
        ''' date and the vaccine's last day), given_date (empty until given).
        ''' </summary>
        Public Function GetImmunizationChartDetails(ByVal sPatientNo As String, ByVal sShowOptional As String) As DataTable
            Return Immunizations(sPatientNo, sShowOptional, "")
        End Function

        ''' <summary>
        ''' The vaccines of the chart the patient was given, as GetImmunizationChartDetails.
        ''' </summary>
        Public Function GetVaccine(ByVal sPatientNo As String, ByVal sShowOptional As String) As DataTable
            Return Immunizations(sPatientNo, sShowOptional, "AND G.PID_GIVENDATE IS NOT NULL")
        End Function

#End Region

#Region "Consultations"

        Private Const ConsultColumns As String = "V.VSC_SLNO AS ""vsc_slno"", to_char(V.VSD_DATE, 'DD/MM/YYYY') AS ""vsd_date"", to_char(V.VSD_DATE, 'DD/MM/YYYY') AS ""VisitDate"", " &
            "V.VSC_SLNO AS ""OPN_KEY"", E.PT_NO AS ""pt_no"", D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", " &
            "D.DOC_IMAGEPATH AS ""doc_imagepath"", D.DON_AVGREVIEW AS ""don_avgreview"", D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", M.MH_CODE AS ""MH_CODE"", " &
            "M.MHC_DESC AS ""MHC_DESC"", M.MHC_ADDRESS AS ""MHC_ADD1"", D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""SPC_DESC"", S.SAC_DESC AS ""SAC_DESC"" " &
            "FROM VISITMAST V JOIN VISITDETL E ON E.VSC_SLNO = V.VSC_SLNO LEFT JOIN DOCTOR D ON D.DO_CODE = E.DO_CODE LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = V.MH_CODE " &
            "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN SALUTATION S ON S.SA_CODE = D.SA_CODE "

        ''' <summary>
        ''' The patient's visits from sStartDate to sEndDate (yyyy/MM/dd; all when sStartDate is
        ''' empty), at the hospital, with the doctor, the last first, iListCount a page from page
        ''' iPageIndex (1 the first; all when either is under 1): vsc_slno, vsd_date, the doctor's
        ''' and the hospital's columns.
        ''' </summary>
        Public Function consultationHistory(ByVal sPatientNo As String, ByVal sStartDate As String, ByVal sEndDate As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String,
                                            ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Dim sPage As String = If(iListCount > 0 AndAlso iPageIndex > 0, " LIMIT " & iListCount & " OFFSET " & (iPageIndex - 1) * iListCount, "")
            Return DataAccess.GetDataTable("SELECT " & ConsultColumns & "WHERE E.PT_NO = @p0 AND V.VSC_CANCEL = 'N' AND (@p3 = '' OR V.MH_CODE = @p3) AND (@p4 = '' OR E.DO_CODE = @p4) " &
                                           "AND (@p1 = '' OR V.VSD_DATE::date BETWEEN @p5::date AND @p6::date) ORDER BY V.VSD_DATE DESC, V.VSC_SLNO DESC" & sPage,
                                           sPatientNo & "", (sStartDate & "").Trim, "", sHospitalCode & "", sDoctorCode & "",
                                           If(IsDBNull(ToDob(sStartDate)), Date.MinValue, ToDob(sStartDate)), If(IsDBNull(ToDob(sEndDate)), Date.MaxValue, ToDob(sEndDate)))
        End Function

        ''' <summary>
        ''' The patient's visit sConsultationId, as consultationHistory lists it, with pt_no,
        ''' VisitDate and OPN_KEY (the key of its OP consultation).
        ''' </summary>
        Public Function consultDetails(ByVal sPatientNo As String, ByVal sConsultationId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & ConsultColumns & "WHERE E.PT_NO = @p0 AND V.VSC_SLNO = @p1", sPatientNo & "", (sConsultationId & "").Trim)
        End Function

#End Region

#Region "Unread counts"

        ''' <summary>
        ''' The unread notifications of the user's members: UNREADCOUNT, and UNREADRESULTCOUNT those
        ''' of lab or radiology results (NOC_ENTITYTYPE lab_result, radiology).
        ''' </summary>
        Public Function GetUnreadNotificationCount(ByVal sUserId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COUNT(*) AS ""UNREADCOUNT"", COUNT(*) FILTER (WHERE N.NOC_ENTITYTYPE IN ('lab_result', 'radiology')) AS ""UNREADRESULTCOUNT"" " &
                                           "FROM NOTIFICATION N WHERE N.NOC_READ = 'N' AND N.NOC_DELETED = 'N' AND N.PT_NO IN " &
                                           "(SELECT M.PT_NO FROM PORTALPATIENT M WHERE M.PUN_SLNO::text = @p0 AND M.PPN_ACTIVE = 1)", UserKey(sUserId))
        End Function

#End Region

    End Class

End Namespace

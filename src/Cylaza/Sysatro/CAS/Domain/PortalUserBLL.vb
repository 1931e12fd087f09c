Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Public Class PortalUserBLL

        ''' <summary>
        ''' sTokenType is "AppToken" or "UserToken"; the token of any app counts.
        ''' </summary>
        Public Function VerifyAppToken(ByVal sToken As String, ByVal sTokenType As String) As Boolean
            Return New MobAppSettingsBLL().VerifyAppToken("", sToken, sTokenType, "")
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
        ''' the doctor's when sDoctorCode is given, only of the group sDeptGroup when given:
        ''' dp_code, dpc_desc, dpc_alias, dpc_imagepath; by name, descending when sSort is "desc".
        ''' </summary>
        Public Function GetDepartmentListForAPI(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSort As String, ByVal sDeptGroup As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.DP_CODE AS ""dp_code"", P.DPC_DESC AS ""dpc_desc"", P.DPC_ALIAS AS ""dpc_alias"", P.DPC_IMAGEPATH AS ""dpc_imagepath"" " &
                                           "FROM DEPARTMENT P WHERE (@p2 = '' OR P.DPC_GROUP = @p2) AND EXISTS (SELECT 1 FROM DOCTOR D JOIN DOCTORSESSION S ON S.DO_CODE = D.DO_CODE " &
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
                                           "AND (@p3 = '' OR P.DPC_GROUP = @p3) ORDER BY 2 " & SortWord(sSort) & ", 1, 7",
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
        ''' through the portal or an app (APBK_APPFROMMODULE set): the internet tokens used.
        ''' sMode is not used.
        ''' </summary>
        Public Function GetPortalAppointmentCount_Token(ByVal dDate As Date, ByVal sSessionCode As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sMode As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_APPDATE::date = @p0::date AND APBK_SESSIONCODE = @p1 " &
                                                 "AND APBK_LOCALHOSPITALCODE = @p2 AND APBK_DOCTORCODE = @p3 AND APBK_APPCANCEL = 'N' " &
                                                 "AND COALESCE(APBK_APPFROMMODULE, '') <> ''", dDate.Date, sSessionCode & "", sHospitalCode & "", sDoctorCode & ""))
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
        ''' highest given. sArg5 is not used by any caller (all pass "").
        ''' </summary>
        Public Function GenerateToken(ByVal dDate As Date, ByVal sDoctorCode As String, ByVal sSessionCode As String, ByVal sHospitalCode As String, ByVal sArg5 As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COALESCE(MAX(APBK_APPTOKEN), 0) + 1 FROM APPBOOKING WHERE APBK_APPDATE::date = @p0::date " &
                                                 "AND APBK_DOCTORCODE = @p1 AND APBK_SESSIONCODE = @p2 AND APBK_LOCALHOSPITALCODE = @p3",
                                                 dDate.Date, sDoctorCode & "", sSessionCode & "", sHospitalCode & ""))
        End Function

        ''' <summary>
        ''' Blocks the appointment: saves it as given (ApBk_AppCancel "Y" until it is confirmed)
        ''' and returns it with its ApBk_SLNO, and in MemberSlno the portal user of its mobile
        ''' number. Throws "Salutation Can't be null" without a salutation, and "Something Went
        ''' Wrong, Try again." when a booked appointment already holds that token (or that time).
        ''' bSendMessage is not used.
        ''' </summary>
        Public Function GenerateCancelledAppointment(ByVal oApp As AppointmentDto, ByVal bSendMessage As Boolean) As AppointmentDto
            If (oApp.ApBk_PtSalutationCode & "").Trim.Length = 0 Then Throw New Exception("Salutation Can't be null")
            Dim oFrom As Object = If(oApp.ApBk_AppFrom = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppFrom)
            Dim oTo As Object = If(oApp.ApBk_AppTo = Date.MinValue, CObj(DBNull.Value), oApp.ApBk_AppTo)
            Dim iTaken As Integer = CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPBOOKING WHERE APBK_DOCTORCODE = @p0 AND APBK_LOCALHOSPITALCODE = @p1 " &
                                                                  "AND APBK_APPDATE::date = @p2::date AND APBK_APPCANCEL = 'N' AND " &
                                                                  "(CASE WHEN @p3::timestamp IS NULL THEN APBK_SESSIONCODE = @p4 AND APBK_APPTOKEN = @p5 ELSE APBK_APPFROM = @p3::timestamp END)",
                                                                  oApp.ApBk_DoctorCode & "", oApp.ApBk_LocalHospitalCode & "", oApp.ApBk_AppDate, oFrom,
                                                                  oApp.ApBk_SessionCode & "", oApp.ApBk_AppToken))
            If iTaken > 0 Then Throw New Exception("Something Went Wrong, Try again.")
            Dim dtUser As DataTable = GetUserId(oApp.ApBk_PtMobile & "")
            oApp.MemberSlno = If(dtUser.Rows.Count > 0, dtUser.Rows(0)("pun_slno").ToString, "")
            Dim oDob As Object = If(oApp.AppBk_Dob = Date.MinValue, CObj(DBNull.Value), oApp.AppBk_Dob)
            oApp.ApBk_SLNO = CLng(DataAccess.ExecuteScalar("INSERT INTO APPBOOKING (APBK_APPDATE, APBK_PTNO, APBK_PTNAME, APBK_PTMOBILE, APBK_PTEMAIL, APBK_PTPHONE, " &
                "APBK_PTADDRESS, APBK_PTSALUTATIONCODE, APBK_DOB, APBK_GENDER, APBK_DOCTORCODE, APBK_SESSIONCODE, APBK_SCHEDULESERIAL, APBK_APPTOKEN, " &
                "APBK_APPFROM, APBK_APPTO, APBK_APPMODE, APBK_APPHOSPITALCODE, APBK_LOCALHOSPITALCODE, APBK_APPARRIVALMARK, APBK_APPCANCEL, " &
                "APBK_APPCANCELREMARK, APBK_APPUSERCODE, APBK_APPSTANDBY, APBK_APPFROMMODULE, APBK_APPTELECONSULTATION, APBK_MEMBERSLNO) VALUES " &
                "(@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8::timestamp, @p9, @p10, @p11, @p12, @p13, @p14::timestamp, @p15::timestamp, @p16, @p17, @p18, " &
                "@p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26) RETURNING APBK_SLNO",
                oApp.ApBk_AppDate, oApp.ApBk_PtNo & "", oApp.ApBk_PtName & "", oApp.ApBk_PtMobile & "", oApp.ApBk_PtEmail & "", oApp.ApBk_PtPhone & "",
                oApp.ApBk_PtAddress & "", oApp.ApBk_PtSalutationCode, oDob, oApp.AppBk_Gender & "", oApp.ApBk_DoctorCode & "", oApp.ApBk_SessionCode & "",
                oApp.ApBk_ScheduleSerial & "", oApp.ApBk_AppToken, oFrom, oTo, oApp.ApBk_AppMode, oApp.ApBk_AppHospitalCode & "", oApp.ApBk_LocalHospitalCode & "",
                oApp.ApBk_AppArrivalMark & "", oApp.ApBk_AppCancel & "", oApp.ApBk_AppCancelRemark & "", oApp.ApBk_AppUserCode & "", oApp.ApBk_AppStandBy & "",
                oApp.ApBk_AppFromModule & "", oApp.ApBk_Appteleconsultation & "", oApp.MemberSlno))
            Return oApp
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

    End Class

End Namespace

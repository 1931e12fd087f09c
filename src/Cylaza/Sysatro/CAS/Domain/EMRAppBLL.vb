Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The lists of the clinicians' app. Paged lists take listCount and pageIndex (from 1); a
    ''' listCount of 0 or less gives every row.
    ''' </summary>
    Partial Public Class EMRAppBLL

        ''' <summary>The menus of an app for the user type (AM_USERTYPE empty: every type) and form.</summary>
        Public Function GetAppMenu(ByVal sAppId As String, ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sUserType As String, ByVal sForm As String,
                                   ByVal iListCount As Integer, ByVal iPageIndex As Integer, ByVal sSearchTerm As String) As DataTable
            ' A menu with AM_USERTYPE null or empty shows for every user type. An empty sForm
            ' shows the menus of all forms, and a menu with no AM_FORM shows whatever form is
            ' asked. The search is a case-insensitive substring of MENUNAME through ILIKE, so
            ' "lab" finds "Lab Reports", and % or _ in the term act as wildcards. Rows sort by
            ' group order, then by order within the group. Paging(4) matches the argument position
            ' of iListCount (@p4), with iPageIndex after it, so a new filter parameter placed
            ' before them shifts that number.
            Return DataAccess.GetDataTable("SELECT CMENU_UNIQUEID AS ""CMENU_UNIQUEID"", MENUNAME AS ""MenuName"", MENUGROUP AS ""MenuGroup"", MENUORDER AS ""MenuOrder"", " &
                                           "MENUGROUPORDER AS ""MenuGroupOrder"" FROM APPMENU WHERE AM_APPID = @p0 AND (COALESCE(AM_USERTYPE, '') = '' OR AM_USERTYPE = @p1) " &
                                           "AND (COALESCE(@p2, '') = '' OR COALESCE(AM_FORM, '') = '' OR AM_FORM = @p2) AND (COALESCE(@p3, '') = '' OR MENUNAME ILIKE '%' || @p3 || '%') " &
                                           "ORDER BY MENUGROUPORDER, MENUORDER" & Paging(4), sAppId, sUserType & "", sForm & "", sSearchTerm & "", iListCount, iPageIndex)
        End Function

        ''' <summary>The menus of an app (CMENU_UNIQUEID, MENUNAME, MENUID) at an org unit level (empty: every level).</summary>
        Public Function GetMenuDetails(ByVal sAppId As String, ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sUserType As String, ByVal sLevel As String) As DataTable
            ' The user type rule is the same as in GetAppMenu, but the level filter takes the
            ' place of form and search. An empty sLevel, or a menu with no AM_LEVEL, lets the row
            ' through. There is no paging, and the sort is the same, so menus come in the order
            ' GetAppMenu lists them.
            Return DataAccess.GetDataTable("SELECT CMENU_UNIQUEID AS ""CMENU_UNIQUEID"", MENUNAME AS ""MENUNAME"", MENUID AS ""MENUID"" FROM APPMENU " &
                                           "WHERE AM_APPID = @p0 AND (COALESCE(AM_USERTYPE, '') = '' OR AM_USERTYPE = @p1) AND (COALESCE(@p2, '') = '' OR COALESCE(AM_LEVEL, '') = '' OR AM_LEVEL = @p2) " &
                                           "ORDER BY MENUGROUPORDER, MENUORDER", sAppId, sUserType & "", sLevel & "")
        End Function

        ''' <summary>
        ''' The departments a hospital may use: its own, plus those with no MH_CODE, listed by
        ''' description.
        ''' </summary>
        Public Function GetDepartmentList(ByVal sUserId As String, ByVal sUserType As String, ByVal sHospitalCode As String, ByVal iListCount As Integer,
                                          ByVal iPageIndex As Integer, ByVal sSearchTerm As String) As DataTable
            ' sHospitalCode & "" turns Nothing into "", which then matches only rows whose MH_CODE
            ' is null or empty. The term matches a description anywhere but a code only at its
            ' start: "car" finds "Cardiology" and code "CAR1", but not code "XCAR" unless its
            ' description holds "car". Paging(2) means iListCount is @p2.
            Return DataAccess.GetDataTable("SELECT DP_CODE AS ""DP_CODE"", DPC_DESC AS ""DPC_DESC"" FROM DEPARTMENT WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (COALESCE(@p1, '') = '' OR DPC_DESC ILIKE '%' || @p1 || '%' OR DP_CODE ILIKE @p1 || '%') ORDER BY DPC_DESC" & Paging(2),
                                           sHospitalCode & "", sSearchTerm & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The nursing stations, with the same hospital and search rules as GetDepartmentList.
        ''' </summary>
        Public Function GetNSList(ByVal sUserId As String, ByVal sUserType As String, ByVal sHospitalCode As String, ByVal iListCount As Integer,
                                  ByVal iPageIndex As Integer, ByVal sSearchTerm As String) As DataTable
            ' NS_CODE matches by prefix and NSC_DESC anywhere in the text, both ignoring case. A
            ' station with no MH_CODE shows for every hospital.
            Return DataAccess.GetDataTable("SELECT NS_CODE AS ""NS_CODE"", NSC_DESC AS ""NSC_DESC"" FROM NURSESTATION WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (COALESCE(@p1, '') = '' OR NSC_DESC ILIKE '%' || @p1 || '%' OR NS_CODE ILIKE @p1 || '%') ORDER BY NSC_DESC" & Paging(2),
                                           sHospitalCode & "", sSearchTerm & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The patient types, searched like departments but with no hospital filter, so every type
        ''' can come.
        ''' </summary>
        Public Function GetPatientTypeList(ByVal sUserId As String, ByVal sUserType As String, ByVal sHospitalCode As String, ByVal iListCount As Integer,
                                           ByVal iPageIndex As Integer, ByVal sSearchTerm As String) As DataTable
            ' With no hospital parameter the search term is @p0, so iListCount sits at @p1 and
            ' Paging takes 1.
            Return DataAccess.GetDataTable("SELECT PT_CODE AS ""PT_CODE"", PTC_DESC AS ""PTC_DESC"" FROM PATIENTTYPE " &
                                           "WHERE (COALESCE(@p0, '') = '' OR PTC_DESC ILIKE '%' || @p0 || '%' OR PT_CODE ILIKE @p0 || '%') ORDER BY PTC_DESC" & Paging(1),
                                           sSearchTerm & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The doctors of the hospital: a doctor user (type D with a doctor code) sees only himself.
        ''' Filters on name or code, department and doctor code when given.
        ''' </summary>
        Public Function GetDoctorList(ByVal sUserId As String, ByVal sUserType As String, ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer,
                                      ByVal sSearchTerm As String, ByVal sDepartmentCode As String, ByVal sDoctorCode As String) As DataTable
            ' When sUserType is not "D" there is no user limit. When it is "D", a user with no
            ' USERS row, or with an empty DO_CODE, still sees every doctor; otherwise only the
            ' doctor code on his USERS row passes. Example: type D and a user whose DO_CODE is D05
            ' give at most the D05 row, and only if it also passes the hospital, search,
            ' department and sDoctorCode filters. @p5 appears twice in the SQL, so sUserId is
            ' passed once. Doctors with no MH_CODE show for every hospital.
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""do_code"", D.DOC_NAME AS ""doc_name"", D.DOC_QUAL AS ""qualification"" FROM DOCTOR D " &
                                           "WHERE (D.MH_CODE IS NULL OR D.MH_CODE = @p0) AND (COALESCE(@p1, '') = '' OR D.DOC_NAME ILIKE '%' || @p1 || '%' OR D.DO_CODE ILIKE @p1 || '%') " &
                                           "AND (COALESCE(@p2, '') = '' OR D.DP_CODE = @p2) AND (COALESCE(@p3, '') = '' OR D.DO_CODE = @p3) " &
                                           "AND (@p4 <> 'D' OR NOT EXISTS (SELECT 1 FROM USERS U WHERE U.US_CODE = @p5 AND COALESCE(U.DO_CODE, '') <> '') " &
                                           "OR D.DO_CODE IN (SELECT U.DO_CODE FROM USERS U WHERE U.US_CODE = @p5)) ORDER BY D.DOC_NAME" & Paging(6),
                                           sHospitalCode & "", sSearchTerm & "", sDepartmentCode & "", sDoctorCode & "", sUserType & "", sUserId & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' One doctor with department, mobile, status and image path; an unknown code gives an
        ''' empty table.
        ''' </summary>
        Public Function GetDoctorDetails(ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sUserId As String) As DataTable
            ' The hospital test passes when the doctor has no MH_CODE or sHospitalCode is empty,
            ' so an empty code finds the doctor in any hospital, while a given code hides doctors
            ' of other hospitals. The LEFT JOIN keeps a doctor without a department, with DPC_DESC
            ' null. The image path comes as stored, under COMBINED_IMAGEPATH.
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_QUAL AS ""QUALIFICATION"", P.DPC_DESC AS ""DPC_DESC"", " &
                                           "D.DP_CODE AS ""DP_CODE"", D.DOC_MOBILE AS ""DOC_MOBILE"", D.DOC_STATUS AS ""DOC_STATUS"", D.DOC_IMAGEPATH AS ""COMBINED_IMAGEPATH"" " &
                                           "FROM DOCTOR D LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE WHERE D.DO_CODE = @p0 AND (D.MH_CODE IS NULL OR COALESCE(@p1, '') = '' OR D.MH_CODE = @p1)",
                                           sDoctorCode & "", sHospitalCode & "")
        End Function

        ''' <summary>The hospitals the user may see, as MobAppSettingsBLL gives them.</summary>
        Public Function GetHospitalList(ByVal sUserCode As String, ByVal sHospitalCode As String, ByVal iMaxRows As Integer) As DataTable
            ' A new MobAppSettingsBLL is made on each call, and the arguments go to it unchanged.
            Return New MobAppSettingsBLL().GetHospitalList(sUserCode, sHospitalCode, iMaxRows)
        End Function

        ''' <summary>
        ''' The in-patients of the hospital. The code lists (doctors, nursing stations, departments,
        ''' patient types, insurance companies) are comma separated, empty for all. A row is
        ''' transferred (TR_SLNO), referred (CV_SLNO, closed when cvc_close is Y), discharged
        ''' (ipc_status) or admitted; the three flags choose which of them come.
        ''' </summary>
        Public Function GetInpatientList(ByVal sUserId As String, ByVal sHospitalCode As String, ByVal sDoctors As String, ByVal sNursingStations As String, ByVal sDepartments As String,
                                         ByVal sPatientTypes As String, ByVal sPatientId As String, ByVal sPatientName As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer,
                                         ByVal sSearchTerm As String, ByVal sGroupBy As String, ByVal sOrderBy As String, ByVal iDays As Integer,
                                         ByVal bWithRefer As Boolean, ByVal bAdmitted As Boolean, ByVal bDischarged As Boolean, ByVal sCustomers As String) As DataTable
            ' The inner query X takes TR_SLNO and CV_SLNO as the highest transfer and consult
            ' serials of each admission, and cvc_close from the consult with the highest CV_SLNO.
            ' The outer WHERE tests those aliases, which is why the query is wrapped. Code lists
            ' are split on commas with no trimming, so "D1,D2" works but "D1, D2" looks for " D2".
            ' A row with a transfer or consult comes only with bWithRefer. Without either, it
            ' comes with bAdmitted while ipc_status is null and with bDischarged once ipc_status
            ' is set. All three flags False give no rows.
            Dim sSql As String = "SELECT * FROM (SELECT I.PT_NO AS ""PT_NO"", I.IP_NO AS ""IP_NO"", (SELECT SA.SAC_ALIAS FROM SALUTATION SA WHERE SA.SA_CODE = P.SA_CODE) AS ""SAC_ALIAS"", P.PTC_PTNAME AS ""PTNAME"", " &
                "COALESCE(I.NS_CODE, '') AS ""ns_code"", COALESCE(N.NSC_DESC, '') AS ""NURSTATION"", COALESCE(B.BDC_NO, '') AS ""BDC_NO"", COALESCE(P.PTN_YEARAGE, 0) AS ""PTN_YEARAGE"", COALESCE(P.PTN_MONTHAGE, 0) AS ""ptn_monthage"", " &
                "COALESCE(P.PTN_DAYAGE, 0) AS ""ptn_dayage"", COALESCE(P.PTC_SEX, '') AS ""PTC_SEX"", P.PTC_NATIONALITY AS ""PTC_NATIONALITY"", I.RSC_DESC AS ""rsc_desc"", I.IPD_DATE AS ""IPD_DATE"", " &
                "I.DO_CODE AS ""Docode"", D.DOC_NAME AS ""DOC_NAME"", D.DOC_QUAL AS ""DocQualification"", I.DP_CODE AS ""DP_CODE"", DP.DPC_DESC AS ""DPC_DESC"", " &
                "P.PT_CODE AS ""PT_CODE"", T.PTC_DESC AS ""PTC_DESC"", " &
                "(SELECT MAX(TR.TR_SLNO) FROM IPTRANSFER TR WHERE TR.IP_NO = I.IP_NO) AS ""TR_SLNO"", " &
                "(SELECT MAX(CV.CV_SLNO) FROM IPCONSULTVISIT CV WHERE CV.IP_NO = I.IP_NO) AS ""CV_SLNO"", " &
                "(SELECT CV.CVC_CLOSE FROM IPCONSULTVISIT CV WHERE CV.IP_NO = I.IP_NO ORDER BY CV.CV_SLNO DESC LIMIT 1) AS ""cvc_close"", " &
                "I.IPC_STATUS AS ""ipc_status"", I.CU_CODE AS CU_CODE " &
                "FROM IPADMISSION I JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN NURSESTATION N ON N.NS_CODE = I.NS_CODE LEFT JOIN BED B ON B.BD_CODE = I.BD_CODE " &
                "LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE LEFT JOIN DEPARTMENT DP ON DP.DP_CODE = I.DP_CODE LEFT JOIN PATIENTTYPE T ON T.PT_CODE = P.PT_CODE " &
                "WHERE (COALESCE(@p0, '') = '' OR I.MH_CODE = @p0) " &
                "AND (COALESCE(@p1, '') = '' OR I.DO_CODE = ANY(string_to_array(@p1, ','))) AND (COALESCE(@p2, '') = '' OR I.NS_CODE = ANY(string_to_array(@p2, ','))) " &
                "AND (COALESCE(@p3, '') = '' OR I.DP_CODE = ANY(string_to_array(@p3, ','))) AND (COALESCE(@p4, '') = '' OR P.PT_CODE = ANY(string_to_array(@p4, ','))) " &
                "AND (COALESCE(@p5, '') = '' OR I.PT_NO ILIKE '%' || @p5 || '%') AND (COALESCE(@p6, '') = '' OR P.PTC_PTNAME ILIKE '%' || @p6 || '%') " &
                "AND (COALESCE(@p7, '') = '' OR P.PTC_PTNAME ILIKE '%' || @p7 || '%' OR I.PT_NO ILIKE '%' || @p7 || '%' OR I.IP_NO ILIKE '%' || @p7 || '%') " &
                "AND (COALESCE(@p8, '') = '' OR I.CU_CODE = ANY(string_to_array(@p8, ',')))) X " &
                "WHERE (@p9 AND ""TR_SLNO"" IS NULL AND ""CV_SLNO"" IS NULL AND ""ipc_status"" IS NULL) OR (@p10 AND ""TR_SLNO"" IS NULL AND ""CV_SLNO"" IS NULL AND ""ipc_status"" IS NOT NULL) " &
                "OR (@p11 AND (""CV_SLNO"" IS NOT NULL OR ""TR_SLNO"" IS NOT NULL)) ORDER BY ""IPD_DATE"" DESC, ""IP_NO""" & Paging(12)
            ' The flags are bound in the order of the outer WHERE, not of the signature: @p9 is
            ' bAdmitted, @p10 is bDischarged and @p11 is bWithRefer. They stay Booleans because
            ' the SQL uses them directly as conditions. IP_NO after IPD_DATE in the ORDER BY gives
            ' ties a fixed order, so pages do not overlap. Paging(12) means iListCount is @p12.
            Return DataAccess.GetDataTable(sSql, sHospitalCode & "", sDoctors & "", sNursingStations & "", sDepartments & "", sPatientTypes & "", sPatientId & "",
                                           sPatientName & "", sSearchTerm & "", sCustomers & "", bAdmitted, bDischarged, bWithRefer, iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The nurse notes of one IP number, newest first, only when that admission belongs to
        ''' sHospitalCode.
        ''' </summary>
        Public Function GetNurseNotes(ByVal sHospitalCode As String, ByVal sIpNo As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer, ByVal sSearchTerm As String) As DataTable
            ' The hospital code is bound last, as @p4, after the paging values at @p2 and @p3 that
            ' Paging(2) refers to. An empty code matches only admissions whose MH_CODE is empty.
            ' Ties on NTD_DATE fall back to the higher NT_SLNO first.
            Return DataAccess.GetDataTable("SELECT N.IP_NO AS ""ip_no"", N.NTC_NOTE AS ""Nursing_Note"", N.NTC_PLAN AS ""Planof_Action"", N.NT_SLNO AS ""ReqNo"", " &
                                           "N.NTD_DATE AS ""NTD_DATE"", N.NTC_PRECALERT AS ""PrecAlert"", N.US_CODE AS ""UseCode"", U.USC_NAME AS ""UseName"" " &
                                           "FROM NURSENOTES N LEFT JOIN USERS U ON U.US_CODE = N.US_CODE WHERE N.IP_NO = @p0 " &
                                           "AND N.IP_NO IN (SELECT IP_NO FROM IPADMISSION WHERE MH_CODE = @p4) " &
                                           "AND (COALESCE(@p1, '') = '' OR N.NTC_NOTE ILIKE '%' || @p1 || '%') ORDER BY N.NTD_DATE DESC, N.NT_SLNO DESC" & Paging(2),
                                           sIpNo & "", sSearchTerm & "", iListCount, iPageIndex, sHospitalCode)
        End Function

        ''' <summary>The progress notes (rounds) of an IP number, of one note type when given.</summary>
        Public Function GetProgressNotes(ByVal sHospitalCode As String, ByVal sIpNo As String, ByVal sNoteType As String, ByVal iListCount As Integer,
                                         ByVal iPageIndex As Integer, ByVal sSearchTerm As String) As DataTable
            ' An empty sNoteType or "ALL" lists every note type; otherwise IRC_NOTETYPE must equal
            ' it exactly. The search looks only in IRC_REMARKS, ignoring case. Notes come with the
            ' newest ENT_DATE first, and ties go to the higher IRN_SLNO first. The LEFT JOINs keep
            ' notes whose doctor or user row is missing.
            Return DataAccess.GetDataTable("SELECT R.IP_NO AS ""ip_no"", R.IRN_SLNO AS ""IRN_SLNO"", R.IRC_CAREPLAN AS ""IRC_CAREPLAN"", R.IRC_DIET AS ""IRC_DIET"", " &
                                           "R.IRC_DRAINAGE AS ""IRC_DRAINAGE"", R.IRC_DRESSING AS ""IRC_DRESSING"", R.IRN_DRAINAGEVOL AS ""IRN_DRAINAGEVOL"", R.IRC_POSTED AS ""IRC_POSTED"", " &
                                           "R.IRC_DESIRED AS ""IRC_DESIRED"", R.IRC_MHCODE AS ""IRC_MHCODE"", R.IRC_MOTION AS ""IRC_MOTION"", R.IRC_REMARKS AS ""IRC_REMARKS"", " &
                                           "R.IRC_NOTETYPE AS ""IRC_NOTETYPE"", R.IRC_NUTRITION AS ""IRC_NUTRITION"", R.IRC_PAIN AS ""IRC_PAIN"", R.IRN_PAINSCORE AS ""IRN_PAINSCORE"", " &
                                           "R.PT_NO AS ""PT_NO"", R.IRC_SLEEP AS ""IRC_SLEEP"", R.IRC_URINE AS ""IRC_URINE"", R.ENT_DATE AS ""ENT_DATE"", R.DO_CODE AS ""DO_CODE"", " &
                                           "D.DOC_NAME AS ""DOC_NAME"", D.DOC_QUAL AS ""DOC_QUAL"", R.US_CODE AS ""UserCode"", U.USC_NAME AS ""UserName"" " &
                                           "FROM IPROUNDS R LEFT JOIN DOCTOR D ON D.DO_CODE = R.DO_CODE LEFT JOIN USERS U ON U.US_CODE = R.US_CODE " &
                                           "WHERE R.IP_NO = @p0 AND (COALESCE(@p1, '') IN ('', 'ALL') OR R.IRC_NOTETYPE = @p1) AND (COALESCE(@p2, '') = '' OR R.IRC_REMARKS ILIKE '%' || @p2 || '%') " &
                                           "ORDER BY R.ENT_DATE DESC, R.IRN_SLNO DESC" & Paging(3), sIpNo & "", sNoteType & "", sSearchTerm & "", iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The ICD codes: only the doctor's favourites when bFavourites, filtered by name, code and
        ''' version. FAVOURITE is Y for a favourite of the doctor; ICDEXCLUDED is the code's own flag.
        ''' </summary>
        Public Function GetIcdDescriptionList(ByVal sDoctorCode As String, ByVal sIpNo As String, ByVal sPatientId As String, ByVal bFavourites As Boolean, ByVal iListCount As Integer,
                                              ByVal iPageIndex As Integer, ByVal sNameFilter As String, ByVal sCodeFilter As String, ByVal sVersion As String,
                                              ByVal sOpIp As String, ByVal sEntryMode As String) As DataTable
            ' The favourite join also matches version and doctor, so FAVOURITE is Y only for that
            ' doctor's favourite of that version. With bFavourites False, NOT @p1 is true and
            ' every code passes; with True, only joined rows pass. The name matches anywhere, the
            ' code by prefix ("A0" finds A01 and A09), and the version exactly. Duplicate
            ' favourite rows for one code would list that code more than once.
            Return DataAccess.GetDataTable("SELECT COALESCE(C.ICC_EXCLUDED, 'N') AS ""ICDEXCLUDED"", CASE WHEN F.IC_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""FAVOURITE"", " &
                                           "C.IC_CODE AS ""IC_CODE"", C.ICC_DESC AS ""ICC_DESC"", C.IT_CODE AS ""IT_CODE"", C.ICC_REMARK AS ""ICC_REMARK"", C.ICC_VERSION AS ""ICC_VERSION"" " &
                                           "FROM ICD C LEFT JOIN ICDFAVOURITE F ON F.IC_CODE = C.IC_CODE AND F.ICC_VERSION = C.ICC_VERSION AND F.DO_CODE = @p0 " &
                                           "WHERE (NOT @p1 OR F.IC_CODE IS NOT NULL) AND (COALESCE(@p2, '') = '' OR C.ICC_DESC ILIKE '%' || @p2 || '%') " &
                                           "AND (COALESCE(@p3, '') = '' OR C.IC_CODE ILIKE @p3 || '%') AND (COALESCE(@p4, '') = '' OR C.ICC_VERSION = @p4) ORDER BY C.IC_CODE" & Paging(5),
                                           sDoctorCode & "", bFavourites, sNameFilter & "", sCodeFilter & "", sVersion & "", iListCount, iPageIndex)
        End Function

        ''' <summary>The admission of an IP number with its bed, hospital, scheme and currency.</summary>
        Public Function GetPatientBedInfoById(ByVal sIpNo As String) As DataTable
            ' One row per IP number, or none. Bed, hospital and scheme come as codes, and a null
            ' currency comes as "".
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", I.PT_NO AS ""PT_NO"", I.BD_CODE AS ""BedCode"", I.MH_CODE AS ""MHCODE"", I.SC_CODE AS ""SC_CODE"", " &
                                           "I.INS_SLNO AS ""INS_SLNO"", COALESCE(I.IPC_CURRCCODE, '') AS ""IPC_CURRCCODE"", I.PK_CODE AS ""PK_CODE"", I.NS_CODE AS ""NS_CODE"" " &
                                           "FROM IPADMISSION I WHERE I.IP_NO = @p0", sIpNo & "")
        End Function

        ''' <summary>The admissions of a patient, latest first.</summary>
        Public Function GetPatientLastVisitList(ByVal sPatientId As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            ' Each admission is shaped as a visit: VISITID is the IP number, VISITTYPE is always
            ' "IP" and EMERGENCY_VISIT always "N". VISITDATE is dd/MM/yyyy and VISITTIME is
            ' 12-hour, so 14:05 gives 02:05 PM. ADMITDOCTORCODE and DO_CODE hold the same
            ' admitting doctor. The inner join on PATIENT drops admissions without a patient row;
            ' the other joins keep rows, with nulls.
            Return DataAccess.GetDataTable("SELECT I.DO_CODE AS ""ADMITDOCTORCODE"", D.DOC_NAME AS ""ADMITDOCTORNAME"", B.BDC_NO AS ""ASSIGNEDBED"", N.NSC_DESC AS ""ASSIGNEDROOM"", " &
                                           "I.IPD_DATE AS ""BEDALLOCTIME"", P.PTC_BLOODGROUP AS ""PTC_BLOODGROUP"", P.PTD_DOB AS ""PTD_DOB"", I.DP_CODE AS ""DP_CODE"", DP.DPC_DESC AS ""DPC_DESC"", " &
                                           "I.IPD_DISC AS ""DISCHARGEDATE"", I.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", P.PTC_EMAIL AS ""PTC_EMAIL"", 'N' AS ""EMERGENCY_VISIT"", " &
                                           "I.IPD_EXPDISC AS ""EXPECTEDDISCHARGEDATE"", I.MH_CODE AS ""MH_CODE"", M.MHC_DESC AS ""MHC_DESC"", I.INS_SLNO AS ""INS_SLNO"", I.IP_NO AS ""IP_NO"", " &
                                           "P.PTC_MOBILE AS ""PTC_MOBILE"", P.PTC_PTNAME AS ""PTC_PTNAME"", T.PTC_DESC AS ""PTTYPE"", I.SC_CODE AS ""SC_CODE"", P.PTC_SEX AS ""SEX"", " &
                                           "to_char(I.IPD_DATE, 'DD/MM/YYYY') AS ""VISITDATE"", I.IP_NO AS ""VISITID"", to_char(I.IPD_DATE, 'HH12:MI AM') AS ""VISITTIME"", 'IP' AS ""VISITTYPE"" " &
                                           "FROM IPADMISSION I JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE LEFT JOIN BED B ON B.BD_CODE = I.BD_CODE " &
                                           "LEFT JOIN NURSESTATION N ON N.NS_CODE = I.NS_CODE LEFT JOIN DEPARTMENT DP ON DP.DP_CODE = I.DP_CODE LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = I.MH_CODE " &
                                           "LEFT JOIN PATIENTTYPE T ON T.PT_CODE = P.PT_CODE WHERE I.PT_NO = @p0 ORDER BY I.IPD_DATE DESC" & Paging(1), sPatientId & "", iListCount, iPageIndex)
        End Function

        ''' <summary>The procedures billed by the hour on equipment (PDC_EQUIPMENT Y), at the rate of the scheme when it has one.</summary>
        Public Function GetEquipmentProcedureListByProDesc(ByVal sSearchTerm As String, ByVal sSchemeCode As String, ByVal sCurrency As String, ByVal sHospitalCode As String,
                                                           ByVal sOutlet As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            ' Asks ProcedureList for the procedures whose equipment flag is "Y".
            Return ProcedureList("Y", sSearchTerm, sSchemeCode, iListCount, iPageIndex)
        End Function

        ''' <summary>The procedures that are not billed on equipment.</summary>
        Public Function GetMultipleProcedureListByProDesc(ByVal sSearchTerm As String, ByVal sSchemeCode As String, ByVal sCurrency As String, ByVal sHospitalCode As String,
                                                          ByVal sOutlet As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            ' A null PDC_EQUIPMENT counts as "N", so procedures without the flag fall in this list
            ' rather than the equipment one.
            Return ProcedureList("N", sSearchTerm, sSchemeCode, iListCount, iPageIndex)
        End Function

        ''' <summary>
        ''' The two procedure lists differ only in sEquipment, which is compared with the flag read
        ''' as "N" when null.
        ''' </summary>
        Private Function ProcedureList(ByVal sEquipment As String, ByVal sSearchTerm As String, ByVal sSchemeCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            ' The scheme join sets both INSURED and the rate. When SCHEMEPROCEDURE has a row for
            ' the procedure and sSchemeCode, PRORATE is SPN_RATE; otherwise it is the master
            ' PDN_RATE. Example: with master 600 and a scheme S1 rate of 500, S1 gives 500 and Y,
            ' while another scheme gives 600 and N. A scheme row with a null SPN_RATE gives 600
            ' and Y. Tax percentages default to 0, and the discount columns are always empty.
            ' Paging(3) means iListCount is @p3.
            Return DataAccess.GetDataTable("SELECT P.PC_CODE AS ""CATEGCODE"", COALESCE(P.PDC_EQUIPMENT, 'N') AS ""EQUIPMENT"", P.PDC_HOUR AS ""PDC_HOUR"", " &
                                           "CASE WHEN S.PD_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""INSURED"", P.PDC_MINHOUR AS ""PDC_MINHOUR"", P.OU_CODE AS ""OU_CODE"", " &
                                           "P.PDC_ALIAS AS ""PROALIAS"", P.PD_CODE AS ""PROCODE"", P.PDC_DESC AS ""PRODESC"", COALESCE(S.SPN_RATE, P.PDN_RATE) AS ""PRORATE"", " &
                                           "COALESCE(P.PDC_RATEDIT, 'N') AS ""PDC_RATEDIT"", P.PDC_CPT AS ""CPTCODE"", '' AS ""DISAUTHORITY"", '' AS ""DA_CODE"", '' AS ""DISCATEGORY"", " &
                                           "'' AS ""DC_CODE"", C.PCC_DESC AS ""PCC_DESC"", P.TX_CODE AS ""TX_CODE"", T.TXC_DESC AS ""TXC_DESC"", COALESCE(T.TXN_MRPPER, 0) AS ""TXN_MRPPER"", " &
                                           "COALESCE(T.TXN_SALPER, 0) AS ""TXN_SALPER"", COALESCE(P.PDN_TAXSPLITPER, 0) AS ""TAXSPLITPER"" " &
                                           "FROM PROCEDUREMAST P LEFT JOIN PROCCATEGORY C ON C.PC_CODE = P.PC_CODE LEFT JOIN TAX T ON T.TX_CODE = P.TX_CODE " &
                                           "LEFT JOIN SCHEMEPROCEDURE S ON S.PD_CODE = P.PD_CODE AND S.SC_CODE = @p2 " &
                                           "WHERE COALESCE(P.PDC_EQUIPMENT, 'N') = @p0 AND (COALESCE(@p1, '') = '' OR P.PDC_DESC ILIKE '%' || @p1 || '%' OR P.PD_CODE ILIKE @p1 || '%') " &
                                           "ORDER BY P.PDC_DESC" & Paging(3), sEquipment, sSearchTerm & "", sSchemeCode & "", iListCount, iPageIndex)
        End Function

        ''' <summary>The dosage code (DS_CODE) of a frequency.</summary>
        Public Function GetFrequencyCode(ByVal sFrequencyCode As String) As String
            ' The & "" turns whatever ExecuteScalar returns, Nothing included, into a String.
            Return DataAccess.ExecuteScalar("SELECT DS_CODE FROM FREQUENCY WHERE FM_CODE = @p0", sFrequencyCode & "") & ""
        End Function

        ''' <summary>The doses a day of a frequency, 0 when it is unknown.</summary>
        Public Function GetFrequencyQuantity(ByVal sFrequencyCode As String) As Integer
            ' Val reads the leading number of the text and gives 0 for "". The Double is then
            ' rounded to Integer, to the even side on a half, so 2.5 gives 2 and 3.5 gives 4.
            Return Val(DataAccess.ExecuteScalar("SELECT FMN_QTY FROM FREQUENCY WHERE FM_CODE = @p0", sFrequencyCode & "") & "")
        End Function

        ''' <summary>A frequency found by its description, with each of its dose times.</summary>
        Public Function GetFrequencyDetails(ByVal sDescription As String) As DataTable
            ' The description must match in full, ignoring case. The LEFT JOIN keeps a frequency
            ' with no times as one row with FMN_TIME null. If two frequencies share a description,
            ' their rows come together, ordered only by FMN_SLNO.
            Return DataAccess.GetDataTable("SELECT F.FM_CODE AS ""FM_CODE"", F.FMN_QTY AS ""QTY"", T.FMN_TIME AS ""FMN_TIME"", F.FMC_DESC AS ""FMC_DESC"" " &
                                           "FROM FREQUENCY F LEFT JOIN FREQUENCYTIME T ON T.FM_CODE = F.FM_CODE WHERE UPPER(F.FMC_DESC) = UPPER(@p0) ORDER BY T.FMN_SLNO", sDescription & "")
        End Function

        ''' <summary>The quantity of a procedure in an investigation template, 1 when the template does not say.</summary>
        Public Function GetProcedureQuantity(ByVal sProcedureCode As String, ByVal sTemplateCode As String) As String
            ' The value is Nothing when no template row matches and DBNull when ITN_QTY is null;
            ' the next line handles both.
            Dim oQty As Object = DataAccess.ExecuteScalar("SELECT ITN_QTY FROM INVTEMPLATEITEM WHERE PD_CODE = @p0 AND IVT_CODE = @p1", sProcedureCode & "", sTemplateCode & "")
            ' Either case gives "1"; any other value is returned as text, so 2 gives "2".
            Return If(oQty Is Nothing OrElse IsDBNull(oQty), "1", oQty.ToString())
        End Function

        ''' <summary>The references (visit requests) of a patient, of one doctor and department when given.</summary>
        Public Function GetReferenceItems(ByVal sPatientId As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal dDate As Object,
                                          ByVal sDepartmentCode As String, ByVal sCaller As String, ByVal sIpNo As String, ByVal sStatus As String) As DataTable
            ' Only sPatientId, sDoctorCode and sDepartmentCode are handed to the shared
            ' ReferenceBLL.ReferenceItems.
            Return ReferenceBLL.ReferenceItems(sPatientId, sDoctorCode, sDepartmentCode)
        End Function

        ''' <summary>"Y" when the service entry was made on equipment, "N" when not, "" when it is unknown.</summary>
        Public Function GetServiceTypeOfPatient(ByVal sIpNo As String, ByVal sServiceSlNo As String) As String
            ' SV_SLNO is compared as text, so the serial is used exactly as sent. With LIMIT 1 and
            ' no ORDER BY, any one of several matching rows may supply the flag.
            Return DataAccess.ExecuteScalar("SELECT SVC_EQUIPMENT FROM SERVICEENTRY WHERE IP_NO = @p0 AND SV_SLNO::text = @p1 LIMIT 1", sIpNo & "", sServiceSlNo & "") & ""
        End Function

        ''' <summary>The special care items, of one template when given.</summary>
        Public Function GetSpecialCareItemList(ByVal sSearchTerm As String, ByVal sTemplateCode As String) As DataTable
            ' An empty template lists every item; otherwise only the items the template holds in
            ' SPECIALCARETEMPLATEITEM come. The description matches anywhere, ignoring case.
            Return DataAccess.GetDataTable("SELECT I.SCC_DESC AS ""SCDesc"", I.SC_CODE AS ""SCCode"" FROM SPECIALCAREITEM I " &
                                           "WHERE (COALESCE(@p0, '') = '' OR I.SCC_DESC ILIKE '%' || @p0 || '%') " &
                                           "AND (COALESCE(@p1, '') = '' OR I.SC_CODE IN (SELECT T.SC_CODE FROM SPECIALCARETEMPLATEITEM T WHERE T.SCT_CODE = @p1)) ORDER BY I.SCC_DESC",
                                           sSearchTerm & "", sTemplateCode & "")
        End Function

    End Class

End Namespace

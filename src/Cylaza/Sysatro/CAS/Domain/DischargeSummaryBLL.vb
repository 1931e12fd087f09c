Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Discharge summaries (DISCHARGESUMMARY, one for an IP number and doctor), their approval
    ''' and the departments and doctors named on them (DSDEPARTMENT, DSDOCTOR).
    ''' </summary>
    Partial Public Class DischargeSummaryBLL

        ''' <summary>The discharge summary of the IP number (of the reference, transfer and doctor when given).</summary>
        Public Function GetDischargeSummary(ByVal sIpNo As String, ByVal sCvSlNo As String, ByVal sTrSlNo As String, ByVal sDoctorCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT DS_SLNO AS ""DS_SLNO"", IP_NO AS ""IP_NO"", PT_NO AS ""PT_NO"", DO_CODE AS ""DO_CODE"", DSC_MHCODE AS ""DSC_MHCODE"", " &
                                           "COALESCE(DSC_APPROVAL, 'N') AS ""DSC_APPROVAL"", COALESCE(DSC_SIGNAUTH, 'N') AS ""DSC_SIGNAUTH"", DSC_PREPAREDCODE AS ""PREPAREDCODE"", " &
                                           "DSC_EMPPREPARED AS ""DSC_EMPPREPARED"", DSD_DATE AS ""DSD_DATE"" FROM DISCHARGESUMMARY WHERE IP_NO = @p0 " &
                                           "AND (COALESCE(@p1, '') = '' OR CV_SLNO = @p1) AND (COALESCE(@p2, '') = '' OR TR_SLNO = @p2) AND (COALESCE(@p3, '') = '' OR DO_CODE = @p3) " &
                                           "ORDER BY DS_SLNO DESC", sIpNo & "", sCvSlNo & "", sTrSlNo & "", sDoctorCode & "")
        End Function

        ''' <summary>The hours after discharge that a summary still shows (hospital setting DischargeSummaryHour, 0 when unset).</summary>
        Public Function GetDischargeSummaryHour(ByVal sHospitalCode As String) As Integer
            Return Val(DataAccess.ExecuteScalar("SELECT HS_VALUE FROM HOSPITALSETTINGS WHERE HS_NAME = 'DischargeSummaryHour'") & "")
        End Function

        ''' <summary>
        ''' The admissions that have a discharge summary: of a patient and doctor when given,
        ''' admitted and discharged within the dates when they are set, discharged in the last
        ''' iHours when that is above 0; only those still admitted when sAdmitOnly is Y.
        ''' </summary>
        Public Function SearchDischargeSummary(ByVal sPatientId As String, ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal dDisFrom As Date, ByVal dDisTo As Date,
                                               ByVal s1 As String, ByVal s2 As String, ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer,
                                               ByVal iHours As Integer, ByVal sAdmitOnly As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IPD_DATE AS ""IPD_DATE"", I.IP_NO AS ""IP_NO"", D.DOC_NAME AS ""DOC_NAME"", I.DO_CODE AS ""DO_CODE"", I.DP_CODE AS ""DP_CODE"", " &
                                           "P.PTC_SEX AS ""PTC_SEX"", COALESCE(P.PTN_YEARAGE, 0) AS ""PTN_YEARAGE"", COALESCE(P.PTN_MONTHAGE, 0) AS ""PTN_MONTHAGE"", COALESCE(P.PTN_DAYAGE, 0) AS ""PTN_DAYAGE"", B.BDC_NO AS ""BDC_NO"", " &
                                           "N.NSC_ALIAS AS ""NSC_ALIAS"", I.IPC_STATUS AS ""IPC_STATUS"", I.IPD_DISC AS ""IPD_DISC"", NULL::timestamp AS ""TRD_DATE"", S.CV_SLNO AS ""CV_SLNO"", " &
                                           "'N' AS ""CVC_CLOSE"", S.TR_SLNO AS ""TR_SLNO"", N.NSC_DESC AS ""NSC_DESC"", P.PTC_PTNAME AS ""PTC_PTNAME"", I.PT_NO AS ""PTNO"", P.PTD_DOB AS ""PTD_DOB"", " &
                                           "P.PTC_MOBILE AS ""PTC_MOBILE"", '' AS ""PATIENTPHOTO"", CASE WHEN I.IPC_STATUS IS NULL THEN 'Admitted' ELSE 'Discharged' END AS ""PATSTATUS"", " &
                                           "'N' AS ""DISPREPAID"", S.DS_SLNO AS ""DS_SLNO"", (SELECT SA.SAC_ALIAS FROM SALUTATION SA WHERE SA.SA_CODE = P.SA_CODE) AS ""SAC_ALIAS"", COALESCE(S.DSC_APPROVAL, 'N') AS ""SC_STATUS"", I.CU_CODE AS ""CU_CODE"" " &
                                           "FROM DISCHARGESUMMARY S JOIN IPADMISSION I ON I.IP_NO = S.IP_NO JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE " &
                                           "LEFT JOIN BED B ON B.BD_CODE = I.BD_CODE LEFT JOIN NURSESTATION N ON N.NS_CODE = I.NS_CODE " &
                                           "WHERE (COALESCE(@p0, '') = '' OR I.PT_NO = @p0) AND (COALESCE(@p1, '') = '' OR S.DO_CODE = @p1) AND (COALESCE(@p2, '') = '' OR I.MH_CODE = @p2) " &
                                           "AND (@p3 = '0001-01-01'::timestamp OR I.IPD_DATE >= @p3) AND (@p4 = '0001-01-01'::timestamp OR I.IPD_DATE < @p4 + INTERVAL '1 day') " &
                                           "AND (@p5 = '0001-01-01'::timestamp OR I.IPD_DISC >= @p5) AND (@p6 = '0001-01-01'::timestamp OR I.IPD_DISC < @p6 + INTERVAL '1 day') " &
                                           "AND (@p7 <= 0 OR I.IPD_DISC IS NULL OR I.IPD_DISC >= now() - @p7 * INTERVAL '1 hour') AND (@p8 <> 'Y' OR I.IPC_STATUS IS NULL) " &
                                           "ORDER BY I.IPD_DATE DESC" & Paging(9),
                                           sPatientId & "", sDoctorCode & "", sHospitalCode & "", dFrom, dTo, dDisFrom, dDisTo, iHours, sAdmitOnly & "", iListCount, iPageIndex)
        End Function

        ''' <summary>The latest discharge summary (DS_SLNO) of the IP number, 0 when it has none.</summary>
        Friend Shared Function DsSlNo(ByVal sIpNo As String) As Integer
            Return Val(DataAccess.ExecuteScalar("SELECT MAX(DS_SLNO) FROM DISCHARGESUMMARY WHERE IP_NO = @p0", sIpNo & "") & "")
        End Function

        ''' <summary>The departments of the doctors of the admission (the admitting one and those it was referred to), with the rank saved on the summary.</summary>
        Public Function GetDepartmentDtls(ByVal sIpNo As String, ByVal sCvSlNo As String, ByVal sTrSlNo As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT DISTINCT D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""DPC_DESC"", D.DOC_NAME AS ""MAINDOC_NAME"", D.DO_CODE AS ""DO_CODE"", " &
                                           "S.SPC_DESC AS ""SPC_DESC"", '' AS ""TYPE_HEAD_ASST"", D.DOC_QUAL AS ""QUAL"", '0' AS ""RANK"" FROM DOCTOR D " &
                                           "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN SPECIALITY S ON S.SP_CODE = D.SP_CODE " &
                                           "WHERE D.DO_CODE IN (SELECT DO_CODE FROM IPADMISSION WHERE IP_NO = @p0 UNION SELECT DO_CODE FROM IPCONSULTVISIT WHERE IP_NO = @p0)", sIpNo & "")
        End Function

        ''' <summary>The departments saved on the summary (MAINDO_CODE, RANK).</summary>
        Public Function GetDepartmentStngs(ByVal sIpNo As String, ByVal sCvSlNo As String, ByVal sTrSlNo As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DP_CODE AS ""DP_CODE"", D.MAINDO_CODE AS ""MAINDO_CODE"", D.RANK AS ""RANK"" FROM DSDEPARTMENT D " &
                                           "JOIN DISCHARGESUMMARY S ON S.DS_SLNO = D.DS_SLNO WHERE S.IP_NO = @p0", sIpNo & "")
        End Function

        ''' <summary>The doctors of the admission (the admitting one and those it was referred to).</summary>
        Public Function GetDoctorDetails(ByVal sIpNo As String, ByVal sCvSlNo As String, ByVal sTrSlNo As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.DOC_QUAL AS ""DOC_QUAL"", D.DOC_NAME AS ""DOC_NAME"" FROM DOCTOR D " &
                                           "WHERE D.DO_CODE IN (SELECT DO_CODE FROM IPADMISSION WHERE IP_NO = @p0 UNION SELECT DO_CODE FROM IPCONSULTVISIT WHERE IP_NO = @p0) ORDER BY D.DOC_NAME", sIpNo & "")
        End Function

        ''' <summary>The doctors saved on the summary (DO_CODE, RANK).</summary>
        Public Function GetDoctorSettings(ByVal sIpNo As String, ByVal sCvSlNo As String, ByVal sTrSlNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT D.DO_CODE AS ""DO_CODE"", D.RANK AS ""RANK"" FROM DSDOCTOR D JOIN DISCHARGESUMMARY S ON S.DS_SLNO = D.DS_SLNO WHERE S.IP_NO = @p0", sIpNo & "")
        End Function

        ''' <summary>
        ''' sMode UPDATE approves the summary DSSlno (with who prepared, approved and signed it and
        ''' the referring doctor); CANCEL takes the approval back.
        ''' </summary>
        Public Function SaveorCancelDischargeApproval(ByVal oDto As DischargeSummaryDto, ByVal sMode As String, ByVal sIpNo As String, ByVal sTrSlNo As String, ByVal sCvSlNo As String) As Boolean
            Dim iSlNo As Integer = Val(oDto.DSSlno & "")
            If sMode = "CANCEL" Then
                Return DataAccess.ExecuteNonQuery("UPDATE DISCHARGESUMMARY SET DSC_APPROVAL = 'N', DSC_SIGNAUTH = 'N', DSD_APPRCANCELDATE = now(), DSC_APPRCANCELUSER = @p2, " &
                                                  "DSC_PREPAREDCODE = @p3, DSC_SIGNEDUSER = @p4, DSC_REFDOCNAME = @p5, DSC_REFDOCODE = @p6 WHERE DS_SLNO = @p0 AND IP_NO = @p1",
                                                  iSlNo, sIpNo & "", oDto.USCode & "", oDto.PreparedDoCode & "", oDto.SignedUserCode & "", Unescaped(oDto.RefDocname) & "", oDto.RefDoCode & "") > 0
            End If
            Return DataAccess.ExecuteNonQuery("UPDATE DISCHARGESUMMARY SET DSC_APPROVAL = @p2, DSC_SIGNAUTH = @p3, DSC_APPROVEDDOCODE = @p4, DSC_PREPAREDCODE = @p5, " &
                                              "DSC_SIGNEDUSER = @p6, DSC_EMPPREPARED = @p7, DSC_REFDOCNAME = @p8, DSC_REFDOCODE = @p9, DSD_APPROVEDDATE = now(), DSD_DISCHARGEDATE = @p10 " &
                                              "WHERE DS_SLNO = @p0 AND IP_NO = @p1", iSlNo, sIpNo & "", If(oDto.DisChargeApproval, "Y", "N"), If(oDto.SigAuthorisation, "Y", "N"),
                                              oDto.ApprovedDocode & "", oDto.PreparedDoCode & "", oDto.SignedUserCode & "", oDto.EmpPrepared & "", Unescaped(oDto.RefDocname) & "",
                                              oDto.RefDoCode & "", DateOrNull(oDto.DischrgeDate)) > 0
        End Function

        ''' <summary>Replaces the departments named on the summary of the IP number.</summary>
        Public Function SaveDepartmentDetails(ByVal lstDepartments As List(Of DischargeSummaryDto), ByVal sPatientId As String, ByVal sIpNo As String, ByVal s1 As String, ByVal s2 As String, ByVal sMode As String) As Boolean
            Dim iSlNo As Integer = DsSlNo(sIpNo)
            If iSlNo = 0 Then Return False
            DataAccess.ExecuteNonQuery("DELETE FROM DSDEPARTMENT WHERE DS_SLNO = @p0", iSlNo)
            For Each oDep As DischargeSummaryDto In lstDepartments
                DataAccess.ExecuteNonQuery("INSERT INTO DSDEPARTMENT (DS_SLNO, DP_CODE, DPC_DESC, MAINDO_CODE, MAINDOC_NAME, SPC_DESC, RANK, TYPE_HEAD_ASST, QUAL) " &
                                           "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", iSlNo, oDep.DepartmentCode, oDep.DeptDesc, oDep.mainDoctCode, oDep.MainDoctoName,
                                           oDep.spcDesc, oDep.Rank, oDep.TypeHeadAsst, oDep.QualHeadAsst)
            Next
            Return True
        End Function

        ''' <summary>Replaces the doctors named on the summary of the IP number.</summary>
        Public Function SaveDoctorDetails(ByVal lstDoctors As List(Of DischargeSummaryDto), ByVal sPatientId As String, ByVal sIpNo As String, ByVal s1 As String, ByVal s2 As String, ByVal sMode As String) As Boolean
            Dim iSlNo As Integer = DsSlNo(sIpNo)
            If iSlNo = 0 Then Return False
            DataAccess.ExecuteNonQuery("DELETE FROM DSDOCTOR WHERE DS_SLNO = @p0", iSlNo)
            For Each oDoc As DischargeSummaryDto In lstDoctors
                DataAccess.ExecuteNonQuery("INSERT INTO DSDOCTOR (DS_SLNO, DO_CODE, DOC_NAME, DOC_QUAL, RANK) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                           iSlNo, oDoc.DoctorCode, oDoc.DoctorName, oDoc.DoctorQual, oDoc.Rank)
            Next
            Return True
        End Function

        ''' <summary>True when the password is the doctor's signing password; the summary is then marked signed by him.</summary>
        Public Function ValidateUpdateDocPassword(ByVal sDoctorCode As String, ByVal sPassword As String, ByVal sDsSlNo As String) As Boolean
            If DataAccess.ExecuteScalar("SELECT COUNT(*) FROM DOCTOR WHERE DO_CODE = @p0 AND DOC_SIGNPASSWORD = @p1", sDoctorCode & "", sPassword & "") = 0 Then Return False
            DataAccess.ExecuteNonQuery("UPDATE DISCHARGESUMMARY SET DSC_SIGNAUTH = 'Y', DSC_SIGNEDUSER = @p0 WHERE DS_SLNO = @p1", sDoctorCode, CInt(Val(sDsSlNo)))
            Return True
        End Function

        ''' <summary>
        ''' The patient's admissions at the hospital (all when empty) with their doctor, of the
        ''' doctor when given, discharged from dFrom to dTo (either open when not given), the last
        ''' first, iListCount a page from page iPageIndex (all when either is under 1): IP_NO,
        ''' IPD_DATE and IPD_DISC (dd-MM-yyyy HH:mm:ss; "01-01-8000 23:59:59" while admitted),
        ''' IPC_STATUS and PATSTATUS (A admitted, D discharged), PTNO, PTC_PTNAME, DO_CODE,
        ''' Doc_Name, DOC_ALIAS, doc_qual, doc_mobile, doc_imagepath. sArg5 and sArg6 are not used
        ''' by any caller (all pass "N").
        ''' </summary>
        Public Function GetDischargeSummarydtl(ByVal sPatientNo As String, ByVal sDoctorCode As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sArg5 As String,
                                               ByVal sArg6 As String, ByVal sHospitalCode As String, ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", to_char(I.IPD_DATE, 'DD-MM-YYYY HH24:MI:SS') AS ""IPD_DATE"", " &
                                           "to_char(COALESCE(I.IPD_DISC, '8000-01-01 23:59:59'), 'DD-MM-YYYY HH24:MI:SS') AS ""IPD_DISC"", " &
                                           "CASE WHEN I.IPD_DISC IS NULL THEN 'A' ELSE 'D' END AS ""IPC_STATUS"", CASE WHEN I.IPD_DISC IS NULL THEN 'A' ELSE 'D' END AS ""PATSTATUS"", " &
                                           "I.PT_NO AS ""PTNO"", P.PTC_PTNAME AS ""PTC_PTNAME"", D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""Doc_Name"", D.DOC_ALIAS AS ""DOC_ALIAS"", " &
                                           "D.DOC_QUAL AS ""doc_qual"", D.DOC_MOBILE AS ""doc_mobile"", D.DOC_IMAGEPATH AS ""doc_imagepath"" FROM IPADMISSION I " &
                                           "LEFT JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE " &
                                           "WHERE I.PT_NO = @p0 AND (@p1 = '' OR I.DO_CODE = @p1) AND (@p4 = '' OR I.MH_CODE = @p4) " &
                                           "AND (@p2::timestamp IS NULL OR I.IPD_DISC::date >= @p2::date) AND (@p3::timestamp IS NULL OR I.IPD_DISC::date <= @p3::date) " &
                                           "ORDER BY I.IPD_DATE DESC" & PageText(iListCount, iPageIndex), sPatientNo & "", sDoctorCode & "",
                                           DateOrNull(dFrom), DateOrNull(dTo), sHospitalCode & "")
        End Function

    End Class

End Namespace

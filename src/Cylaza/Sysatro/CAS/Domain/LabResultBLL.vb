Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class LabResultBLL

        ''' <summary>
        ''' How many ways the caller is known: an interface user with the name and authorisation id
        ''' (LABAPIUSER; the REST services pass the userToken and app-token headers), and the app
        ''' whose token (APPTOKEN) the authorisation id is when the name is a token that a user of
        ''' that same app got at login (USERTOKEN); 0 when neither (always for an empty name).
        ''' </summary>
        Public Function AuthenticateUser(ByVal sUserName As String, ByVal sAuthorisationId As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT (SELECT COUNT(*) FROM LABAPIUSER WHERE LAU_USERNAME = @p0 AND LAU_AUTHKEY = @p1) + " &
                                                 "(SELECT COUNT(*) FROM (SELECT DISTINCT A.AT_APPID FROM APPTOKEN A WHERE A.AT_TOKEN = @p1 " &
                                                 "AND EXISTS (SELECT 1 FROM USERTOKEN U WHERE U.UT_TOKEN = @p0 AND U.UT_APPID = A.AT_APPID)) T)",
                                                 sUserName & "", sAuthorisationId & ""))
        End Function

        ''' <summary>
        ''' The lab results of the patient (LABRESULT of his bills), collected within the dates when they are
        ''' set: each test with its bill (BMC_SLNO), result, normal range, flags and group.
        ''' </summary>
        Public Function GetLabResults(ByVal sPatientId As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String,
                                      ByVal s5 As String, ByVal sAll As String, ByVal i1 As Integer, ByVal s6 As String, ByVal i2 As Integer, ByVal s7 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT T.BMD_COLL AS ""BMD_COLL"", T.BMC_SLNO AS ""BMC_SLNO"", T.PD_CODE AS ""PD_CODE"", COALESCE(P.PDC_DESC, T.PD_CODE) AS ""PDC_DESC"", T.TSC_RESULT AS ""TSC_RESULT"", " &
                                           "T.LRC_NORMAL AS ""TSC_NORMAL"", T.LRC_REMARKS AS ""TESTREMARKS"", T.TSC_ADVICE AS ""TSC_ADVICE"", COALESCE(T.TSC_ABNORMAL, 'N') AS ""TSC_ABNORMAL"", " &
                                           "COALESCE(T.LRC_PANIC, 'N') AS ""TSC_PANIC"", COALESCE(T.TSC_CHECKED, 'N') AS ""TSC_CHECKED"", COALESCE(T.TSC_RESULTHIDE, 'N') AS ""TSC_RESULTHIDE"", " &
                                           "T.TSC_UNITS AS ""TSC_UNITS"", T.TSC_MAINGROUP AS ""TESTMAINGROUPDESC"", T.TSC_GROUP AS ""PGC_DESC"" FROM LABRESULT T JOIN BILLMAST B ON B.BL_SLNO = T.BMC_SLNO " &
                                           "LEFT JOIN PROCEDUREMAST P ON P.PD_CODE = T.PD_CODE " &
                                           "WHERE B.PT_NO = @p0 AND (@p1 = '0001-01-01'::timestamp OR T.BMD_COLL >= @p1) AND (@p2 = '0001-01-01'::timestamp OR T.BMD_COLL < @p2 + INTERVAL '1 day') " &
                                           "ORDER BY T.BMD_COLL DESC, T.LR_SLNO", sPatientId & "", dFrom, dTo)
        End Function

        ''' <summary>
        ''' The lab outlets (OUTLET of type LB) of a hospital, or one of them; an empty code selects all.
        ''' </summary>
        Public Function GetLabOutletList(ByVal sLabOutlet As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT O.MH_CODE AS ""MH_CODE"", M.MHC_DESC AS ""MHC_DESC"", O.OU_CODE AS ""LABOUTLET"", O.OUC_DESC AS ""OUC_DESC"" " &
                                           "FROM OUTLET O LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = O.MH_CODE WHERE O.OUC_TYPE = 'LB' " &
                                           "AND (COALESCE(@p0::text, '') = '' OR O.OU_CODE = @p0) AND (COALESCE(@p1::text, '') = '' OR O.MH_CODE = @p1) ORDER BY O.OU_CODE",
                                           sLabOutlet, sHospitalCode)
        End Function

        ''' <summary>
        ''' The tests of the samples taken at the outlet since the date that have no result yet, one
        ''' row for each sub test (a test without sub tests is its own), with the analyser that runs it.
        ''' </summary>
        Public Function GetPendingLabProceduresForInterface(ByVal dSampleDate As Date, ByVal sOutlet As String) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT S.SMC_SLNO AS ""SMC_SLNO"", D.PD_CODE AS ""PD_CODE"", COALESCE(T.TSC_PDCODESUB, D.PD_CODE) AS ""TSC_PDCODESUB"", D.BMC_SLNO AS ""BMC_SLNO"", " &
                "B.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", P.PTC_SEX AS ""PTC_SEX"", P.PTN_DAYAGE AS ""PTN_DAYAGE"", P.PTN_MONTHAGE AS ""PTN_MONTHAGE"", " &
                "P.PTN_YEARAGE AS ""PTN_YEARAGE"", S.PTC_REPEAT AS ""PTC_REPEAT"", S.PTC_PROCESSED AS ""PTC_PROCESSED"", E.DEVICENAME AS ""DEVICENAME"", " &
                "E.INSTANCENAME AS ""INSTANCENAME"", D.BMC_HL7UPDATE AS ""BMC_HL7UPDATE"", S.SM_CODE AS ""SM_CODE"", E.IFC_MHCODE AS ""IFC_MHCODE"", " &
                "D.BMC_CNT AS ""BMC_CNT"", S.SMD_INSDATE AS ""SMD_INSDATE"" " &
                "FROM LABSAMPLE S JOIN BILLDETL D ON D.BMC_SLNO = S.BMC_SLNO AND D.BMC_CNT = S.BMC_CNT JOIN BILLMAST B ON B.BL_SLNO = D.BMC_SLNO " &
                "LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO LEFT JOIN PROCEDURESUB T ON T.PD_CODE = D.PD_CODE " &
                "LEFT JOIN EQUIPPROCEDURE Q ON Q.PD_CODE = COALESCE(T.TSC_PDCODESUB, D.PD_CODE) LEFT JOIN EQUIPMENT E ON E.EQ_CODE = Q.EQ_CODE " &
                "WHERE S.OU_CODE = @p1 AND S.SMD_INSDATE >= @p0 AND NOT EXISTS (SELECT 1 FROM LABRESULT R WHERE R.SMC_SLNO = S.SMC_SLNO " &
                "AND R.BMC_SLNO = D.BMC_SLNO AND R.BMC_CNT = D.BMC_CNT AND R.TSC_PDCODESUB = COALESCE(T.TSC_PDCODESUB, D.PD_CODE)) " &
                "ORDER BY S.SMD_INSDATE, S.SMC_SLNO, D.BMC_CNT, 3", dSampleDate, sOutlet)
        End Function

        ''' <summary>
        ''' Stores (or replaces) the result of a sub test for the bill item of the sample with the
        ''' main test (and the item serial when given). False when no such item is in the sample.
        ''' </summary>
        Public Function UpdateLabResultFromInterface(ByVal oResult As LabResultUpdation) As Boolean
            Return DataAccess.ExecuteNonQuery(
                "INSERT INTO LABRESULT (SMC_SLNO, BMC_SLNO, BMC_CNT, PD_CODE, TSC_PDCODESUB, TSC_RESULT, TSN_RESULT, EQ_CODE, TSC_PORTNO) " &
                "SELECT S.SMC_SLNO, D.BMC_SLNO, D.BMC_CNT, D.PD_CODE, @p1, @p2, @p3, @p4, @p5 FROM LABSAMPLE S " &
                "JOIN BILLDETL D ON D.BMC_SLNO = S.BMC_SLNO AND D.BMC_CNT = S.BMC_CNT " &
                "WHERE S.SMC_SLNO = @p0 AND D.BMC_SLNO = @p6 AND D.PD_CODE = @p7 AND (COALESCE(@p8::text, '') = '' OR D.BMC_CNT = @p8) " &
                "ON CONFLICT (SMC_SLNO, BMC_SLNO, BMC_CNT, TSC_PDCODESUB) DO UPDATE SET TSC_RESULT = EXCLUDED.TSC_RESULT, " &
                "TSN_RESULT = EXCLUDED.TSN_RESULT, EQ_CODE = EXCLUDED.EQ_CODE, TSC_PORTNO = EXCLUDED.TSC_PORTNO, TSD_DATE = now()",
                oResult.SampleNo, oResult.SubTestCode, oResult.CharacterResult, oResult.NumericResult, oResult.EquipmentID, oResult.PortNo,
                oResult.BillNo, oResult.MainTestCode, oResult.SerialNo) > 0
        End Function

        ''' <summary>
        ''' The procedure master, or one procedure; an empty code selects all.
        ''' </summary>
        Public Function GetLabProcedureListForInterface(ByVal sProcedureCode As String) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT PD_CODE AS ""PD_CODE"", PDC_DESC AS ""PDC_DESC"", PDC_ALIAS AS ""PDC_ALIAS"", PG_CODE AS ""PG_CODE"", PDN_AMOUNT AS ""PDN_AMOUNT"", " &
                "PDN_RATE AS ""PDN_RATE"", PDN_COST AS ""PDN_COST"", PDC_NORMTYPE AS ""PDC_NORMTYPE"", PDC_REPTYPE AS ""PDC_REPTYPE"", " &
                "CLINICALPROCCODE AS ""CLINICALPROCCODE"", PRD_HL7 AS ""PRD_HL7"", OU_CODE AS ""OU_CODE"", PDC_REQINBILLSCRN AS ""PDC_REQINBILLSCRN"", " &
                "COUCODE AS ""COUCODE"", PDC_STATUS AS ""PDC_STATUS"", PDN_ORDER AS ""PDN_ORDER"", PDC_DEDCONS AS ""PDC_DEDCONS"", CPT_CODE AS ""CPT_CODE"", " &
                "PDC_RESULTENTRY AS ""PDC_RESULTENTRY"", PDN_MINIMUMRATE AS ""PDN_MINIMUMRATE"", PDN_MAXIMUMRATE AS ""PDN_MAXIMUMRATE"", PDC_HOUR AS ""PDC_HOUR"", " &
                "EQUIPMENT AS ""EQUIPMENT"", PDC_MINHOUR AS ""PDC_MINHOUR"", PDC_NURSPROCEDURE AS ""PDC_NURSPROCEDURE"", " &
                "PDC_INTERPRETATION AS ""PDC_INTERPRETATION"", PDC_GROUP AS ""PDC_GROUP"" FROM PROCEDUREMAST " &
                "WHERE COALESCE(@p0::text, '') = '' OR PD_CODE = @p0 ORDER BY PD_CODE", sProcedureCode)
        End Function

        ''' <summary>
        ''' The results of the patient's last lab bill that has any: TSD_SMPACCEPTEDDT, PDC_DESC,
        ''' TSC_NORMTYPE (N for a number result), TSC_RESULT, TSN_RESULT, TESTREMARKS.
        ''' </summary>
        Public Function GetLastLabResultDetl(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(R.LRD_SMPACCEPTEDDT, 'DD/MM/YYYY HH24:MI') AS ""TSD_SMPACCEPTEDDT"", M.PDC_DESC AS ""PDC_DESC"", " &
                                           "COALESCE(R.LRC_NORMTYPE, 'C') AS ""TSC_NORMTYPE"", R.TSC_RESULT AS ""TSC_RESULT"", R.TSN_RESULT AS ""TSN_RESULT"", " &
                                           "R.LRC_REMARKS AS ""TESTREMARKS"" FROM LABRESULT R LEFT JOIN PROCEDUREMAST M ON M.PD_CODE = R.PD_CODE " &
                                           "WHERE R.BMC_SLNO = (SELECT B.BL_SLNO FROM BILLMAST B WHERE B.PT_NO = @p0 AND B.BLC_TYPE = 'LB' AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' " &
                                           "AND EXISTS (SELECT 1 FROM LABRESULT X WHERE X.BMC_SLNO = B.BL_SLNO AND X.TSC_RESULT IS NOT NULL) ORDER BY B.BLD_DATE DESC LIMIT 1) " &
                                           "AND R.TSC_RESULT IS NOT NULL ORDER BY R.LR_SLNO", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The tests of the patient's lab and radiology bills and whether each has its result:
        ''' PROC (the test), STATUS ("Result Ready" or "Pending").
        ''' </summary>
        Public Function GetResultReadyLabRad(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE(M.PDC_DESC, T.PD_CODE) AS ""PROC"", CASE WHEN T.RESULT IS NULL THEN 'Pending' ELSE 'Result Ready' END AS ""STATUS"" " &
                                           "FROM (SELECT R.BMC_SLNO AS BL_SLNO, R.PD_CODE, R.TSC_RESULT AS RESULT, R.LR_SLNO::text AS CNT FROM LABRESULT R UNION ALL " &
                                           "SELECT R.BL_SLNO, R.PD_CODE, R.RRC_RESULT, R.RRC_CNT FROM RADIOLOGYRESULT R) T JOIN BILLMAST B ON B.BL_SLNO = T.BL_SLNO " &
                                           "LEFT JOIN PROCEDUREMAST M ON M.PD_CODE = T.PD_CODE WHERE B.PT_NO = @p0 AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' " &
                                           "ORDER BY B.BLD_DATE DESC, T.BL_SLNO, T.CNT", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The patient file categories (PHYFILECATEGORY) of the type (E: reports of tests done outside):
        ''' PHY_SLNO, PHY_DESC.
        ''' </summary>
        Public Function GetPatientFileCategory(ByVal sType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PF_SLNO AS ""PHY_SLNO"", PFC_NAME AS ""PHY_DESC"" FROM PHYFILECATEGORY WHERE PFC_TYPE = @p0 ORDER BY PF_SLNO", sType & "")
        End Function

        ''' <summary>
        ''' The file of the category attached to the bill's line (its test and sub-test): FTP_FILENAME.
        ''' </summary>
        Public Function GetOutsideAttachedFile(ByVal sBillSlno As String, ByVal sBillCnt As String, ByVal sPdCode As String, ByVal sSubPdCode As String, ByVal sCategory As String) As DataTable
            Return DataAccess.GetDataTable("SELECT FTP_FILENAME AS ""FTP_FILENAME"" FROM LABRESULTFILE WHERE BL_SLNO = @p0 AND LRC_CNT = @p1 AND PD_CODE = @p2 " &
                                           "AND (@p3 = '' OR PD_CODESUB = @p3) AND (@p4 = '' OR PHY_SLNO = @p4) ORDER BY LF_SLNO DESC",
                                           sBillSlno & "", sBillCnt & "", sPdCode & "", sSubPdCode & "", sCategory & "")
        End Function

    End Class

End Namespace

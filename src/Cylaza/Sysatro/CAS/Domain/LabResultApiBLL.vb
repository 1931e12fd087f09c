Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The lab and radiology machines' API: its users (LABAPIUSER), the analysers (EQUIPMENT) with
    ''' the tests they run under their own codes (EQUIPPROCEDURE), the samples' tests still without
    ''' results, and the status of radiology studies (bill items by accession number).
    ''' </summary>
    Partial Public Class LabResultApiBLL

        ''' <summary>
        ''' How many API users have the name and key.
        ''' </summary>
        Public Function ValidateUser(ByVal sUserName As String, ByVal sAuthKey As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM LABAPIUSER WHERE LAU_USERNAME = @p0 AND LAU_AUTHKEY = @p1", sUserName, sAuthKey))
        End Function

        ''' <summary>
        ''' The tests the analyser runs for the facility's samples, still without result: of one
        ''' sample when sSampleId is given, else of the samples taken since dFrom (either way not
        ''' before dFrom).
        ''' </summary>
        Public Function GetProcedureList(ByVal sAnalyzerId As String, ByVal sSampleId As String, ByVal sFacilityId As String, ByVal dFrom As Date) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT Q.EPC_PDCODE AS ""EPC_PDCODE"", Q.EPC_SEND AS ""EPC_SEND"", D.BMC_SLNO AS ""BMC_SLNO"", D.BMC_CNT AS ""BMC_CNT"", S.SMC_DATE AS ""SMC_DATE"", " &
                "Q.EPC_SMCODE AS ""EPC_SMCODE"", B.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_NAME"", P.PTC_SEX AS ""PTC_SEX"", P.PTN_YEARAGE AS ""PTN_YEARAGE"", " &
                "P.PTN_MONTHAGE AS ""PTN_MONTHAGE"", P.PTN_DAYAGE AS ""PTN_DAYAGE"", TO_CHAR(P.PTD_DOB, 'DD/MM/YYYY') AS ""DOB"", S.SMC_SLNO AS ""SMC_SLNO"", " &
                "C.DOC_NAME AS ""DOC_NAME"" " &
                "FROM LABSAMPLE S JOIN BILLDETL D ON D.BMC_SLNO = S.BMC_SLNO AND D.BMC_CNT = S.BMC_CNT JOIN BILLMAST B ON B.BL_SLNO = D.BMC_SLNO " &
                "LEFT JOIN PROCEDURESUB T ON T.PD_CODE = D.PD_CODE JOIN EQUIPPROCEDURE Q ON Q.PD_CODE = COALESCE(T.TSC_PDCODESUB, D.PD_CODE) " &
                "JOIN EQUIPMENT E ON E.EQ_CODE = Q.EQ_CODE LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO LEFT JOIN DOCTOR C ON C.DO_CODE = COALESCE(D.DO_CODE, B.DO_CODE) " &
                "WHERE E.EQC_ANALYZERID = @p0 AND B.MH_CODE = @p2 AND (@p1 = '' OR S.SMC_SLNO = @p1) AND S.SMC_DATE >= @p3 " &
                "AND NOT EXISTS (SELECT 1 FROM LABRESULT R WHERE R.SMC_SLNO = S.SMC_SLNO AND R.BMC_SLNO = D.BMC_SLNO AND R.BMC_CNT = D.BMC_CNT " &
                "AND R.TSC_PDCODESUB = Q.PD_CODE) ORDER BY S.SMC_DATE, S.SMC_SLNO, D.BMC_CNT, Q.EPC_PDCODE", sAnalyzerId, If(sSampleId, ""), sFacilityId, dFrom)
        End Function

        ''' <summary>
        ''' The analyser's own code (EQ_CODE) for its id; "" for an unknown one.
        ''' </summary>
        Public Function GetAnalyzerCode(ByVal sAnalyzerId As String) As String
            Return DataAccess.ExecuteScalar("SELECT EQ_CODE FROM EQUIPMENT WHERE EQC_ANALYZERID = @p0", sAnalyzerId) & ""
        End Function

        ''' <summary>
        ''' The bill item of the facility's sample for the analyser's test code: BMC_SLNO, BMC_CNT
        ''' and PD_CODE, the test the analyser's code stands for.
        ''' </summary>
        Public Function GetItemBillDetails(ByVal sAnalyzerId As String, ByVal sSampleId As String, ByVal sFacilityId As String, ByVal sTestCode As String) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT D.BMC_SLNO AS ""BMC_SLNO"", D.BMC_CNT AS ""BMC_CNT"", Q.PD_CODE AS ""PD_CODE"" FROM LABSAMPLE S " &
                "JOIN BILLDETL D ON D.BMC_SLNO = S.BMC_SLNO AND D.BMC_CNT = S.BMC_CNT JOIN BILLMAST B ON B.BL_SLNO = D.BMC_SLNO " &
                "LEFT JOIN PROCEDURESUB T ON T.PD_CODE = D.PD_CODE JOIN EQUIPPROCEDURE Q ON Q.PD_CODE = COALESCE(T.TSC_PDCODESUB, D.PD_CODE) " &
                "JOIN EQUIPMENT E ON E.EQ_CODE = Q.EQ_CODE WHERE E.EQC_ANALYZERID = @p0 AND S.SMC_SLNO = @p1 AND B.MH_CODE = @p2 AND Q.EPC_PDCODE = @p3 " &
                "ORDER BY D.BMC_CNT", sAnalyzerId, sSampleId, sFacilityId, sTestCode)
        End Function

        ''' <summary>
        ''' "sub test|main test" of the sample's bill item for the test code (a sub test of the
        ''' item's test, or the test itself); "" when the sample has no such item.
        ''' </summary>
        Public Function GetProcedureCode(ByVal sSampleId As String, ByVal sBillSerial As String, ByVal sBillItemSerial As String, ByVal sProcedureCode As String) As String
            Return DataAccess.ExecuteScalar(
                "SELECT @p3 || '|' || D.PD_CODE FROM LABSAMPLE S JOIN BILLDETL D ON D.BMC_SLNO = S.BMC_SLNO AND D.BMC_CNT = S.BMC_CNT " &
                "WHERE S.SMC_SLNO = @p0 AND D.BMC_SLNO = @p1 AND D.BMC_CNT = @p2 AND (D.PD_CODE = @p3 OR EXISTS (SELECT 1 FROM PROCEDURESUB T " &
                "WHERE T.PD_CODE = D.PD_CODE AND T.TSC_PDCODESUB = @p3))", sSampleId, sBillSerial, sBillItemSerial, sProcedureCode) & ""
        End Function

        ''' <summary>
        ''' Sets the status and time of the patient's study with the accession number; False when
        ''' the patient has no such study.
        ''' </summary>
        Public Function UpdateStudyStatus(ByVal sPatientId As String, ByVal sStatus As String, ByVal dCompleted As Date, ByVal sAccessionNo As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE BILLDETL D SET BDC_STUDYSTATUS = @p1, BDD_STUDYDATE = @p2 FROM BILLMAST B " &
                                              "WHERE B.BL_SLNO = D.BMC_SLNO AND B.PT_NO = @p0 AND D.BDC_ACCESSIONNO = @p3", sPatientId, sStatus, dCompleted, sAccessionNo) > 0
        End Function

    End Class

End Namespace

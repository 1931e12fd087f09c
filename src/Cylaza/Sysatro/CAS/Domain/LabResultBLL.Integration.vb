Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The lab interface: lab outlets, samples still without results, results from analysers, the
    ''' procedure master, and the interface's users (LABAPIUSER).
    ''' </summary>
    Partial Public Class LabResultBLL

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

    End Class

End Namespace

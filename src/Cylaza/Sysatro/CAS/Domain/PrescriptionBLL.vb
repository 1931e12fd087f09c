Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The prescription templates (PRESCTEMPLATE) and their medicines (PRESCTEMPLATEMED).</summary>
    Partial Public Class PrescriptionBLL

        ''' <summary>The templates of the hospital: only the doctor's own when sType is D.</summary>
        Public Function GetPrescriptionTemplate(ByVal sType As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSearchTerm As String) As DataTable
            Return DataAccess.GetDataTable("SELECT CO_CODE AS ""co_code"", COC_DESC AS ""coc_desc"" FROM PRESCTEMPLATE WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (@p1 <> 'D' OR DO_CODE = @p2) AND (COALESCE(@p3, '') = '' OR COC_DESC ILIKE '%' || @p3 || '%') ORDER BY COC_DESC",
                                           sHospitalCode & "", sType & "", sDoctorCode & "", Unescaped(sSearchTerm) & "")
        End Function

        ''' <summary>The medicines of a template in the columns of a prescription; the total is dose x doses a day (DSN_COUNT) x period in days (a week 7, a month 30).</summary>
        Public Function LoadTemplateWisePresc(ByVal sPatientId As String, ByVal sTemplateCode As String, ByVal sDoctorCode As String, ByVal s1 As String, ByVal s2 As String,
                                              ByVal sPharmacyCode As String, ByVal sType As String, ByVal bAllergy As Boolean, ByVal sMode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT T.PTM_SLNO AS ""Slno"", T.PTM_SLNO AS ""ItemSlno"", I.IT_CODE AS ""ItemCode"", I.IT_CODE AS ""MedicineDrugCode"", I.ITC_DESC AS ""MedicineName"", " &
                                           "I.GN_CODE AS ""GenericCode"", G.GNC_DESC AS ""GenericName"", I.ITC_STRENGTH AS ""Strength"", T.PTN_DOSAGE AS ""Dosage"", T.PTN_DOSAGE AS ""DosageQty"", " &
                                           "DS.DSC_DESC AS ""Frequency"", T.DS_CODE AS ""FrequencyCode"", DS.FM_CODE AS ""FMCode"", T.PTN_PERIOD AS ""Period"", T.PTC_PERIODTYPE AS ""PeriodType"", " &
                                           "T.PTC_PERIODTYPE AS ""PeriodTypeDesc"", R.MR_DESC AS ""Route"", I.MR_CODE AS ""RouteCode"", I.MR_CODE AS ""ROA_CODE"", U.UNC_DESC AS ""UOM"", " &
                                           "I.UN_CODE AS ""UOMCode"", T.RM_CODE AS ""RMCode"", T.PTC_REMARKS AS ""Remarks"", COALESCE(T.PTN_DOSAGE, 1) * COALESCE(DS.DSN_COUNT, 1) * COALESCE(T.PTN_PERIOD, 1) " &
                                           "* CASE T.PTC_PERIODTYPE WHEN 'W' THEN 7 WHEN 'M' THEN 30 ELSE 1 END AS ""Total_Qty"", " &
                                           "I.ITN_MRP AS ""MRP"", I.ITN_MRP AS ""TotalValue"", 'N' AS ""ExternalMedicine"", 'N' AS ""OnceOnly"", '' AS ""Time"", I.MC_CODE AS ""Catagory"", " &
                                           "I.MC_CODE AS ""catgalias"", '' AS ""Scheme"", @p1 AS ""PharmacyCode"", 'L' AS ""RequestPriority"", 'N' AS ""Billed"", 'N' AS ""Cancelled"", " &
                                           "'N' AS ""MultiDosage"", 0 AS ""multidosageqty"", 'N' AS ""MultipleFreq"", 0 AS ""Saved"", 0 AS ""Removed"", 'N' AS ""SendRequest"", 'N' AS ""Mark"", " &
                                           "COALESCE(I.ITC_CONSUMABLE, 'N') AS ""IsConsumable"", 'N' AS ""Favourite"", 'N' AS ""AutoTimeChange"", 'N' AS ""changeqty"", 'N' AS ""ControlledDrug"", " &
                                           "to_char(now(), 'DD/MM/YYYY HH12:MI:SS AM') AS ""PrescDate"", '' AS ""PrescType"", COALESCE(I.ITC_STATUS, 'A') AS ""ITC_STATUS"" " &
                                           "FROM PRESCTEMPLATEMED T JOIN ITEM I ON I.IT_CODE = T.IT_CODE LEFT JOIN GENERIC G ON G.GN_CODE = I.GN_CODE LEFT JOIN DOSAGE DS ON DS.DS_CODE = T.DS_CODE " &
                                           "LEFT JOIN MEDROUTE R ON R.MR_CODE = I.MR_CODE LEFT JOIN UNIT U ON U.UN_CODE = I.UN_CODE WHERE T.CO_CODE = @p0 ORDER BY T.PTM_SLNO",
                                           sTemplateCode & "", sPharmacyCode & "")
        End Function

        ''' <summary>
        ''' The medicines prescribed to the patient on his other admissions (all of them when no IP
        ''' number is given), not removed; with sType DISCHARGE only those on discharge summaries.
        ''' </summary>
        Public Function GetPreviousMedicines(ByVal sPatientId As String, ByVal sIpNo As String, ByVal sType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT " & IPPrescriptionBLL.PRESC_COLUMNS & "JOIN IPCONSULT C ON C.OPN_KEY = M.OPN_KEY WHERE C.PT_NO = @p0 AND (@p1 = '' OR M.IP_NO <> @p1) " &
                                           "AND COALESCE(M.IMC_CANCEL, 'N') = 'N' AND (UPPER(@p2) <> 'DISCHARGE' OR M.DS_SLNO IS NOT NULL) ORDER BY M.IMD_PRESCDATE DESC, M.IMD_SLNO DESC",
                                           sPatientId & "", sIpNo & "", sType & "")
        End Function

        ''' <summary>
        ''' The patient's OP prescriptions (PRESCRIPTIONMAST) with their visits, from dFrom to dTo
        ''' (all when dFrom is not given), at the hospital, of the doctor, the last first, iListCount
        ''' a page from page iPageIndex (1 the first; all when either is under 1): PR_SLNO,
        ''' PRD_DATE, vsc_slno, OPN_KEY (the visit's consultation), vsd_date, pt_no, the doctor's
        ''' and the hospital's columns.
        ''' </summary>
        Public Function GetPrescriptionListForApi(ByVal sPatientNo As String, ByVal dFrom As Date, ByVal dTo As Date, ByVal sHospitalCode As String, ByVal sDoctorCode As String,
                                                  ByVal iListCount As Integer, ByVal iPageIndex As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT R.PR_SLNO AS ""PR_SLNO"", R.PRD_DATE AS ""PRD_DATE"", R.VSC_SLNO AS ""vsc_slno"", R.VSC_SLNO AS ""OPN_KEY"", " &
                                           "to_char(COALESCE(V.VSD_DATE, R.PRD_DATE), 'DD/MM/YYYY') AS ""vsd_date"", R.PT_NO AS ""pt_no"", D.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOC_NAME"", " &
                                           "D.DOC_ALIAS AS ""DOC_ALIAS"", D.DOC_QUAL AS ""DOC_QUAL"", D.DOC_IMAGEPATH AS ""doc_imagepath"", D.DON_AVGREVIEW AS ""don_avgreview"", " &
                                           "D.DON_REVIEWTOTCOUNT AS ""don_reviewtotcount"", D.DP_CODE AS ""DP_CODE"", P.DPC_DESC AS ""SPC_DESC"", M.MH_CODE AS ""MH_CODE"", " &
                                           "M.MHC_DESC AS ""MHC_DESC"", M.MHC_ADDRESS AS ""MHC_ADD1"" FROM PRESCRIPTIONMAST R LEFT JOIN VISITMAST V ON V.VSC_SLNO = R.VSC_SLNO " &
                                           "LEFT JOIN DOCTOR D ON D.DO_CODE = R.DO_CODE LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = R.MH_CODE " &
                                           "WHERE R.PT_NO = @p0 AND (@p1::timestamp IS NULL OR R.PRD_DATE::date BETWEEN @p1::date AND @p2::date) AND (@p3 = '' OR R.MH_CODE = @p3) " &
                                           "AND (@p4 = '' OR R.DO_CODE = @p4) ORDER BY R.PRD_DATE DESC, R.PR_SLNO DESC" & PageText(iListCount, iPageIndex),
                                           sPatientNo & "", DateOrNull(dFrom), If(dTo = Date.MinValue, Date.MaxValue, dTo), sHospitalCode & "", sDoctorCode & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The prescription templates (PRESCTEMPLATE) and their medicines (PRESCTEMPLATEMED).</summary>
    Partial Public Class PrescriptionBLL

        ''' <summary>The templates of the hospital: only the doctor's own when sType is D.</summary>
        Public Function GetPrescriptionTemplate(ByVal sType As String, ByVal sHospitalCode As String, ByVal sDoctorCode As String, ByVal sSearchTerm As String) As DataTable
            Return DataAccess.GetDataTable("SELECT CO_CODE AS ""co_code"", COC_DESC AS ""coc_desc"" FROM PRESCTEMPLATE WHERE (MH_CODE IS NULL OR MH_CODE = @p0) " &
                                           "AND (@p1 <> 'D' OR DO_CODE = @p2) AND (COALESCE(@p3, '') = '' OR COC_DESC ILIKE '%' || @p3 || '%') ORDER BY COC_DESC",
                                           sHospitalCode & "", sType & "", sDoctorCode & "", sSearchTerm & "")
        End Function

        ''' <summary>The medicines of a template in the columns of a prescription.</summary>
        Public Function LoadTemplateWisePresc(ByVal sPatientId As String, ByVal sTemplateCode As String, ByVal sDoctorCode As String, ByVal s1 As String, ByVal s2 As String,
                                              ByVal sPharmacyCode As String, ByVal sType As String, ByVal bAllergy As Boolean, ByVal sMode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT T.PTM_SLNO AS ""Slno"", T.PTM_SLNO AS ""ItemSlno"", I.IT_CODE AS ""ItemCode"", I.IT_CODE AS ""MedicineDrugCode"", I.ITC_DESC AS ""MedicineName"", " &
                                           "I.GN_CODE AS ""GenericCode"", G.GNC_DESC AS ""GenericName"", I.ITC_STRENGTH AS ""Strength"", T.PTN_DOSAGE AS ""Dosage"", T.PTN_DOSAGE AS ""DosageQty"", " &
                                           "DS.DSC_DESC AS ""Frequency"", T.DS_CODE AS ""FrequencyCode"", DS.FM_CODE AS ""FMCode"", T.PTN_PERIOD AS ""Period"", T.PTC_PERIODTYPE AS ""PeriodType"", " &
                                           "T.PTC_PERIODTYPE AS ""PeriodTypeDesc"", R.MR_DESC AS ""Route"", I.MR_CODE AS ""RouteCode"", I.MR_CODE AS ""ROA_CODE"", U.UNC_DESC AS ""UOM"", " &
                                           "I.UN_CODE AS ""UOMCode"", T.RM_CODE AS ""RMCode"", T.PTC_REMARKS AS ""Remarks"", COALESCE(T.PTN_DOSAGE, 1) * COALESCE(T.PTN_PERIOD, 1) AS ""Total_Qty"", " &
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

    End Class

End Namespace

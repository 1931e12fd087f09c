Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The prescriptions of in-patient consultations: a row of IPPRESCMED for each medicine
    ''' (IMD_SLNO), its dose times in IPPRESCFREQ. A discharge prescription carries the discharge
    ''' summary's DS_SLNO.
    ''' </summary>
    Partial Public Class IPPrescriptionBLL

        ''' <summary>The columns of a prescribed medicine as the prescription list reads them.</summary>
        Friend Const PRESC_COLUMNS As String = "M.IMD_SLNO AS ""ItemSlno"", M.IMD_SLNO AS ""Slno"", M.IMD_SLNO AS ""Dr_slno"", M.OPN_KEY AS ""opn_key"", " &
            "M.IT_CODE AS ""ItemCode"", M.IT_CODE AS ""MedicineDrugCode"", M.IMC_MEDNAME AS ""MedicineName"", M.GN_CODE AS ""GenericCode"", G.GNC_DESC AS ""GenericName"", " &
            "M.IMC_STRENGTH AS ""Strength"", M.IMN_DOSAGE AS ""Dosage"", M.IMN_DOSAGE AS ""DosageQty"", DS.DSC_DESC AS ""Frequency"", M.DS_CODE AS ""FrequencyCode"", " &
            "M.FM_CODE AS ""FM_CODE"", M.IMN_PERIOD AS ""Period"", M.IMC_PERIODTYPE AS ""PeriodType"", M.IMC_PERIODTYPE AS ""PeriodTypeDesc"", R.MR_DESC AS ""Route"", " &
            "M.MR_CODE AS ""RouteCode"", M.MR_CODE AS ""ROA_CODE"", U.UNC_DESC AS ""UOM"", M.UN_CODE AS ""UOMCode"", M.RM_CODE AS ""RMCode"", M.IMC_REMARKS AS ""Remarks"", " &
            "M.IMN_TOTALQTY AS ""Total_Qty"", M.IMN_TOTALQTY AS ""BillQty"", M.IMN_MRP AS ""MRP"", M.IMN_MRP * M.IMN_TOTALQTY AS ""TotalValue"", " &
            "CASE WHEN COALESCE(M.IMC_EXTERNAL, '') = '' THEN 'N' ELSE 'Y' END AS ""ExternalMedicine"", COALESCE(M.IMC_ONCEONLY, 'N') AS ""OnceOnly"", " &
            "COALESCE(M.IMC_STATUS, '') AS ""Status"", COALESCE(M.IMC_STATUS, '') AS ""IMC_STATUS"", COALESCE(M.IMC_STATUS, '') AS ""INTMEDSTATUS"", " &
            "to_char(M.IMD_PRESCDATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""PrescDate"", to_char(M.IMD_PRESCDATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""MedDate"", " &
            "to_char(M.IMD_SCHEDULETIME, 'HH12:MI AM') AS ""Time"", M.IMC_CATEGORY AS ""Catagory"", M.IMC_CATEGORY AS ""catgalias"", M.IMC_SCHEME AS ""Scheme"", " &
            "M.PH_CODE AS ""PharmacyCode"", M.IMC_PRIORITY AS ""RequestPriority"", COALESCE(M.IMC_BILLED, 'N') AS ""Billed"", COALESCE(M.IMC_CANCEL, 'N') AS ""Cancelled"", " &
            "COALESCE(M.IMC_MULTIDOSAGE, 'N') AS ""MultiDosage"", M.IMN_MULTIDOSAGEQTY AS ""multidosageqty"", COALESCE(M.IMC_MULTIFREQ, 'N') AS ""MultipleFreq"", " &
            "1 AS ""Saved"", 0 AS ""Removed"", '' AS ""Mod"", '' AS ""ActMedRptReason"", 'N' AS ""SendRequest"", 'N' AS ""Mark"", 'N' AS ""ISCONSUMABLE"", " &
            "'N' AS ""Favourite"", 'N' AS ""AutoTimeChange"", 'N' AS ""changeqty"", '' AS ""DayNo"", '' AS ""DayNoDesc"", 'N' AS ""SaveAndEditted"", 'N' AS ""ControlledDrug"", " &
            "'' AS ""PrescEndDate"", '' AS ""PrescStartDate"", M.IMC_PRESCTYPE AS ""PrescType"", '' AS ""IMD_PRESCENDDATE"", '' AS ""IMD_PRESCSTARTDATE"", " &
            "M.IMC_REMOVEREMARKS AS ""RemoveReason"", M.PDC_SLNO AS ""PDC_SLNO"", 'N' AS ""DrugMarked"", '' AS ""IMD_DISCONTINUEDDATE"", '' AS ""IMC_DISCONTINUEDBY"", " &
            "'' AS ""IMC_DISCONTINUEDREASON"" FROM IPPRESCMED M LEFT JOIN GENERIC G ON G.GN_CODE = M.GN_CODE LEFT JOIN DOSAGE DS ON DS.DS_CODE = M.DS_CODE " &
            "LEFT JOIN MEDROUTE R ON R.MR_CODE = M.MR_CODE LEFT JOIN UNIT U ON U.UN_CODE = M.UN_CODE "

        Public Function GetAdmitDate(ByVal sPatientId As String, ByVal sIpNo As String) As DataTable
            ' Both keys must match, so a patient number paired with another patient's IP number
            ' returns an empty table rather than a wrong date.
            Return DataAccess.GetDataTable("SELECT IPD_DATE AS ""IPD_DATE"" FROM IPADMISSION WHERE PT_NO = @p0 AND IP_NO = @p1", sPatientId & "", sIpNo & "")
        End Function

        ''' <summary>The unit whose alias is the given one (NO: numbers), the default unit of a prescription.</summary>
        Public Function GetDefaultUOM(ByVal sAlias As String) As DataTable
            ' The alias comparison ignores case on both sides, so "no" and "NO" find the same
            ' unit; a null alias is sent as "".
            Return DataAccess.GetDataTable("SELECT UN_CODE AS ""UN_CODE"", UNC_DESC AS ""UNC_DESC"" FROM UNIT WHERE UPPER(UNC_ALIAS) = UPPER(@p0)", sAlias & "")
        End Function

        ''' <summary>The least hours between two doses of a dosage (DOSAGE.DSN_MINHOUR), one row per dose (FREQUENCYTIME of its frequency).</summary>
        Public Function GetFreqTimeIntrvl(ByVal sDosageCode As String) As DataTable
            ' DS_CODE is cast to text so the string code can be compared. The inner join on
            ' FREQUENCYTIME returns one row per time of the dosage's frequency, in FMN_SLNO order,
            ' and no rows when the frequency has no times. COALESCE reports 0 when no minimum is
            ' set.
            Return DataAccess.GetDataTable("SELECT COALESCE(D.DSN_MINHOUR, 0) AS ""MinHour"" FROM DOSAGE D JOIN FREQUENCYTIME T ON T.FM_CODE = D.FM_CODE " &
                                           "WHERE D.DS_CODE::text = @p0 ORDER BY T.FMN_SLNO", sDosageCode & "")
        End Function

        ''' <summary>The number of prescriptions (consultation keys) on the IP number.</summary>
        Public Function GetMax_VsnOrder(ByVal sIpNo As String) As Integer
            ' Counts distinct OPN_KEY values, so a consultation with ten medicines counts once; an
            ' IP number with no prescription gives 0.
            Return DataAccess.ExecuteScalar("SELECT COUNT(DISTINCT OPN_KEY) FROM IPPRESCMED WHERE IP_NO = @p0", sIpNo & "")
        End Function

        ''' <summary>The medicines prescribed on a consultation, not removed nor on a discharge summary.</summary>
        Public Function LoadPrescription(ByVal lOpnKey As Long, ByVal sIpNo As String, ByVal sCvSlNo As String, ByVal sTrSlNo As String, ByVal sVoSlNo As String, ByVal sActiveMed As String,
                                         ByVal s1 As String, ByVal s2 As String, ByVal s3 As String, ByVal s4 As String, ByVal sReqStyle As String) As DataTable
            ' PRESC_COLUMNS ends after its joins with a trailing space, so the WHERE clause can be
            ' appended directly. A null IMC_CANCEL counts as not cancelled. Rows carrying a
            ' DS_SLNO belong to a discharge summary and are left out here.
            Return DataAccess.GetDataTable("SELECT " & PRESC_COLUMNS & "WHERE M.OPN_KEY = @p0 AND COALESCE(M.IMC_CANCEL, 'N') = 'N' AND M.DS_SLNO IS NULL ORDER BY M.IMD_SLNO", lOpnKey)
        End Function

        ''' <summary>The dose times of the medicines prescribed on a consultation.</summary>
        Public Function LoadPrescriptionFrequency(ByVal lOpnKey As Long, ByVal sIpNo As String, ByVal sReqStyle As String) As DataTable
            ' The inner join to IPPRESCFREQ means a medicine saved without dose times has no rows
            ' here. Ordering by FREQ_SLNO gives back the 1, 2, 3… order in which InsertTimes
            ' numbered the times. QTY falls back to 1 when the frequency has no quantity or no
            ' FREQUENCY row matches.
            Return DataAccess.GetDataTable("SELECT M.IT_CODE AS ""ItemCode"", M.IMD_SLNO AS ""Slno"", F.FREQ_ID AS ""FreqId"", F.FMN_TIME AS ""FreqTime"", F.FMC_DESC AS ""FreqName"", " &
                                           "M.FM_CODE AS ""FREQCODE"", F.FMN_TIME AS ""FMNTime"", 'N' AS ""AUTOTIMECHANGE"", 'N' AS ""EDITREQ"", COALESCE(FR.FMN_QTY, 1) AS ""QTY"", " &
                                           "FR.FMC_DESC AS ""FREQDESCRIPTION"", M.PDC_SLNO AS ""PDC_SLNO"" FROM IPPRESCFREQ F JOIN IPPRESCMED M ON M.IMD_SLNO = F.IMD_SLNO " &
                                           "LEFT JOIN FREQUENCY FR ON FR.FM_CODE = M.FM_CODE WHERE M.OPN_KEY = @p0 AND COALESCE(M.IMC_CANCEL, 'N') = 'N' ORDER BY M.IMD_SLNO, F.FREQ_SLNO", lOpnKey)
        End Function

        ''' <summary>
        ''' Saves the prescription on the consultation of the doctor (opened when it has none): a
        ''' removed medicine (SerialNo) is cancelled, an edited one is updated, a new one added
        ''' with its dose times; the other advice goes on the consultation.
        ''' </summary>
        Public Function Save(ByVal oPresc As IPPrescriptionDto, ByVal oConsult As IPConsultDto, ByVal sMode As String, ByVal iFlag As Integer, ByVal oExtra As Object, ByVal sDischarge As String) As Boolean
            ' Nothing becomes DS_SLNO on new rows, which keeps them visible to LoadPrescription.
            Return SaveMedicines(oPresc, oConsult, Nothing)
        End Function

        ''' <summary>
        ''' Saves the consultation advice first, then handles each medicine. A removed medicine is
        ''' soft-cancelled. An existing edited one has its editable columns updated and its dose
        ''' times replaced. Any other medicine is inserted with its times. oDsSlNo is written only
        ''' on inserted rows. The method returns False only when no consultation key is obtained.
        ''' </summary>
        Friend Shared Function SaveMedicines(ByVal oPresc As IPPrescriptionDto, ByVal oConsult As IPConsultDto, ByVal oDsSlNo As Object) As Boolean
            ' The consultation returned here, not oConsult, supplies the OpnKey under which every
            ' medicine below is looked up and stored.
            Dim oFound As IPConsultDto = IPConsultBLL.SaveOtherText(oConsult, "IPC_OTHRADVICE", oConsult.IPOthrAdvice)
            ' Without a positive consultation key no medicine is written.
            If oFound.OpnKey <= 0 Then Return False
            For Each oMed As IPPrescMedDto In oPresc.MedicineList
                ' A serial of 0 or less marks a medicine that has not been saved yet. CInt raises
                ' an error when SerialNo cannot be converted.
                Dim iSlNo As Integer = CInt(oMed.SerialNo)
                ' AndAlso stops at the first false test, so the count query runs only for
                ' medicines flagged Edited with a positive serial. bExists is therefore True only
                ' for Edited medicines whose serial is on this same consultation; the cancel and
                ' update branches below depend on that.
                Dim bExists As Boolean = oMed.Edited AndAlso iSlNo > 0 AndAlso DataAccess.ExecuteScalar("SELECT COUNT(*) FROM IPPRESCMED WHERE IMD_SLNO = @p0 AND OPN_KEY = @p1", iSlNo, oFound.OpnKey) > 0
                If oMed.Removed Then
                    ' Removal only flags IMC_CANCEL = 'Y' and stores the reason, which both Load
                    ' queries then filter out. A removed medicine that is not found is skipped,
                    ' not inserted.
                    If bExists Then DataAccess.ExecuteNonQuery("UPDATE IPPRESCMED SET IMC_CANCEL = 'Y', IMC_REMOVEREMARKS = @p1 WHERE IMD_SLNO = @p0", iSlNo, oMed.RemoveRemarks)
                    Continue For
                End If
                ' The array index is the parameter number, so @pN reads values(N). For example,
                ' index 11 (CStr of Route) feeds MR_CODE in both statements. The INSERT uses @p0
                ' to @p33, and the UPDATE uses a subset plus @p34, the serial, in its WHERE
                ' clause. Inserting or moving an entry shifts both statements. A positive external
                ' code is stored as text; otherwise "" is stored, which PRESC_COLUMNS reads back
                ' as ExternalMedicine 'N'. The Billed flag becomes "Y" or "N".
                Dim values As Object() = {oFound.OpnKey, oConsult.VisitSlNo, oMed.MedicineCode, oMed.MedicineName, oMed.GenericCode, oMed.Strength, CInt(oMed.Frequency), oMed.FMCode,
                                          oMed.Dosage, oMed.Period, oMed.PeriodType, CStr(oMed.Route), oMed.UOM, CStr(oMed.RemarkCode), oMed.Remarks, oMed.TotalQty, oMed.Mrp,
                                          If(oMed.ExternalMedicineCode > 0, oMed.ExternalMedicineCode.ToString(), ""), oMed.OnceOnly, oMed.Status.ToString(),
                                          DateOrNow(oMed.PrescDate), DateOrNull(oMed.ScheduleTime),
                                          oMed.VSCCatagory, oMed.Scheme, oPresc.PharmacyCode, oPresc.RequestPriority, If(oMed.Billed, "Y", "N"), oMed.MultiDosageMark & "",
                                          oMed.MultiDosageQty, oPresc.UserCode, oConsult.DoctorCode, oDsSlNo, oMed.pdcSlno, oMed.PrescType, iSlNo}
                If bExists Then
                    If oMed.Edited Then
                        ' Only dosage, frequency, period, route, unit, remarks, quantity, schedule
                        ' time and user change. Item, name, generic, strength, MRP, billing,
                        ' DS_SLNO and prescription date keep their first-saved values. The row is
                        ' found by IMD_SLNO alone.
                        DataAccess.ExecuteNonQuery("UPDATE IPPRESCMED SET DS_CODE = @p6, FM_CODE = @p7, IMN_DOSAGE = @p8, IMN_PERIOD = @p9, IMC_PERIODTYPE = @p10, MR_CODE = @p11, " &
                                                   "UN_CODE = @p12, RM_CODE = @p13, IMC_REMARKS = @p14, IMN_TOTALQTY = @p15, IMD_SCHEDULETIME = @p21, US_CODE = @p29 WHERE IMD_SLNO = @p34", values)
                        ' The times are deleted and rewritten rather than matched, so FREQ_SLNO
                        ' restarts at 1 in the current lstFreqList order.
                        DataAccess.ExecuteNonQuery("DELETE FROM IPPRESCFREQ WHERE IMD_SLNO = @p0", iSlNo)
                        InsertTimes(iSlNo, oMed)
                    End If
                Else
                    ' RETURNING hands back the new IMD_SLNO, which replaces the local serial so
                    ' the dose times attach to the new row.
                    iSlNo = DataAccess.ExecuteScalar("INSERT INTO IPPRESCMED (OPN_KEY, IP_NO, IT_CODE, IMC_MEDNAME, GN_CODE, IMC_STRENGTH, DS_CODE, FM_CODE, IMN_DOSAGE, IMN_PERIOD, " &
                                                     "IMC_PERIODTYPE, MR_CODE, UN_CODE, RM_CODE, IMC_REMARKS, IMN_TOTALQTY, IMN_MRP, IMC_EXTERNAL, IMC_ONCEONLY, IMC_STATUS, IMD_PRESCDATE, " &
                                                     "IMD_SCHEDULETIME, IMC_CATEGORY, IMC_SCHEME, PH_CODE, IMC_PRIORITY, IMC_BILLED, IMC_MULTIDOSAGE, IMN_MULTIDOSAGEQTY, US_CODE, DO_CODE, " &
                                                     "DS_SLNO, PDC_SLNO, IMC_PRESCTYPE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, " &
                                                     "@p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27, @p28, @p29, @p30, @p31, @p32, @p33) RETURNING IMD_SLNO", values)
                    ' This runs only after the insert, because IPPRESCFREQ rows need the serial
                    ' the insert produced.
                    InsertTimes(iSlNo, oMed)
                End If
            Next
            ' True also for an empty medicine list, since the consultation advice was still saved.
            Return True
        End Function

        ''' <summary>
        ''' Numbers the times 1, 2, 3… as FREQ_SLNO in list order, so three times give serials 1 to
        ''' 3. An empty list writes nothing.
        ''' </summary>
        Private Shared Sub InsertTimes(ByVal iSlNo As Integer, ByVal oMed As IPPrescMedDto)
            Dim i As Integer = 0
            For Each oFreq As Frequency In oMed.lstFreqList
                i += 1
                DataAccess.ExecuteNonQuery("INSERT INTO IPPRESCFREQ (IMD_SLNO, FREQ_SLNO, FREQ_ID, FMN_TIME, FM_CODE, FMC_DESC) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                                           iSlNo, i, oFreq.FreqId, oFreq.FreqTime, oFreq.FMCode, oFreq.FreqDesc)
            Next
        End Sub

    End Class

End Namespace

' Turns the rows of a prescription DataTable into a list of PrescriptionDetails objects for the
' EmrAPI service class. FillDataForPrescriptionDetails builds one object per row, replacing each
' database null with an empty string. It applies one caller-supplied priority to every item. For
' each row it also calls FillDataForFrequency with that row's item code, item serial number and
' time, plus the shared frequency-times table, to attach a per-item frequency list.
Imports System.ServiceModel.Activation
Imports Cylaza.Sysatro.RestAPI.Common
Imports System.Web
Imports System.Web.Security.AntiXss
Imports merchantToolkit
Imports System.Security.Cryptography
Imports com.paytm.merchantToolKit
Imports System.Web.HttpContext
Imports Newtonsoft.Json
Imports com.awl.MerchantToolKit
Imports MCPG.CCA.Util
Imports com.paytm
Imports Newtonsoft.Json.Serialization
Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

        ''' <summary>
        ''' Each column named below must exist in dt, because the DataRow string indexer throws on
        ''' an unknown column name. IIf evaluates both of its branches, so every column is read even
        ''' when its value is null. dtFrequencyTimes is not read here; it is only handed to
        ''' FillDataForFrequency for each row, and _priority is copied unchanged onto every item.
        ''' </summary>
        Private Function FillDataForPrescriptionDetails(dt As DataTable, ByVal dtFrequencyTimes As DataTable,
                                                       ByVal _priority As String) As List(Of PrescriptionDetails)
            Dim lstData = New List(Of PrescriptionDetails)

            ' With no rows the method returns an empty list, never Nothing, so callers can iterate
            ' over the result without a null check.
            If dt.Rows.Count > 0 Then
                For Each rw As DataRow In dt.Rows
                    ' A new object is made for each row, so no values carry over from one item to
                    ' the next.
                    Dim _PrescrtiptionDetails = New PrescriptionDetails

                    With _PrescrtiptionDetails

                        ' Most properties follow the same rule: use the column value if it is not
                        ' DBNull, otherwise use an empty string. Nulls therefore reach callers as
                        ' "" rather than as DBNull.
                        .genericCode = IIf(IsDBNull(rw("GenericCode")), "", rw("GenericCode"))
                        .genericName = IIf(IsDBNull(rw("GenericName")), "", rw("GenericName"))
                        .medicineName = IIf(IsDBNull(rw("MedicineName")), "", rw("MedicineName"))
                        .category = IIf(IsDBNull(rw("Catagory")), "", rw("Catagory"))
                        .itemCode = IIf(IsDBNull(rw("ItemCode")), "", rw("ItemCode"))
                        .dosage = IIf(IsDBNull(rw("Dosage")), "", rw("Dosage"))
                        .strength = IIf(IsDBNull(rw("Strength")), "", rw("Strength"))
                        .uom = IIf(IsDBNull(rw("UOM")), "", rw("UOM"))
                        .uomCode = IIf(IsDBNull(rw("UOMCode")), "", rw("UOMCode"))
                        .modType = IIf(IsDBNull(rw("Mod")), "", rw("Mod"))

                        ' Frequency is chosen in order. A non-null Frequency wins. Next, if
                        ' MultipleFreq is "Y", MultiDosage is used when it is not null, otherwise
                        ' "". Any other case gives "". For example, with Frequency null,
                        ' MultipleFreq "Y" and MultiDosage "1-0-1", frequency becomes "1-0-1".
                        ' Appending "" to MultipleFreq makes the comparison a text comparison.
                        If Not IsDBNull(rw("Frequency")) Then
                            .frequency = rw("Frequency")
                        ElseIf (rw("MultipleFreq") & "") = "Y" Then
                            If Not IsDBNull(rw("MultiDosage")) Then
                                .frequency = rw("MultiDosage")
                            Else
                                .frequency = ""
                            End If
                        Else
                            .frequency = ""
                        End If

                        .frequencyCode = IIf(IsDBNull(rw("FrequencyCode")), "", rw("FrequencyCode"))
                        .fmCode = IIf(IsDBNull(rw("FM_CODE")), "", rw("FM_CODE"))
                        .route = IIf(IsDBNull(rw("Route")), "", rw("Route"))
                        .time = IIf(IsDBNull(rw("Time")), "", rw("Time"))
                        .routeCode = IIf(IsDBNull(rw("RouteCode")), "", rw("RouteCode"))
                        .remarks = IIf(IsDBNull(rw("Remarks")), "", rw("Remarks"))
                        .remarkCode = IIf(IsDBNull(rw("RMCode")), "", rw("RMCode"))
                        .period = IIf(IsDBNull(rw("Period")), "", rw("Period"))
                        .totalQuantity = IIf(IsDBNull(rw("Total_Qty")), "", rw("Total_Qty"))
                        .status = IIf(IsDBNull(rw("Status")), "", rw("Status"))

                        .periodType = IIf(IsDBNull(rw("PeriodType")), "", rw("PeriodType"))
                        .periodTypeDescription = IIf(IsDBNull(rw("PeriodTypeDesc")), "", rw("PeriodTypeDesc"))

                        .billed = IIf(IsDBNull(rw("Billed")), "", rw("Billed"))
                        .cancelled = IIf(IsDBNull(rw("Cancelled")), "", rw("Cancelled"))
                        .medicineDrugCode = IIf(IsDBNull(rw("MedicineDrugCode")), "", rw("MedicineDrugCode"))
                        .roa_Code = IIf(IsDBNull(rw("ROA_CODE")), "", rw("ROA_CODE"))
                        .dosageQuantity = IIf(IsDBNull(rw("DosageQty")), "", rw("DosageQty"))
                        .mrp = IIf(IsDBNull(rw("MRP")), "", rw("MRP"))
                        .totalValue = IIf(IsDBNull(rw("TotalValue")), "", rw("TotalValue"))
                        .saved = IIf(IsDBNull(rw("Saved")), "", rw("Saved"))
                        .removed = IIf(IsDBNull(rw("Removed")), "", rw("Removed"))
                        .fmCode = IIf(IsDBNull(rw("FM_CODE")), "", rw("FM_CODE"))
                        .itemSlNo = IIf(IsDBNull(rw("ItemSlno")), "", rw("ItemSlno"))
                        .slNo = IIf(IsDBNull(rw("Slno")), "", rw("Slno"))
                        .multiDosage = IIf(IsDBNull(rw("MultiDosage")), "", rw("MultiDosage"))
                        .medicineRepeatReason = IIf(IsDBNull(rw("ActMedRptReason")), "", rw("ActMedRptReason"))
                        .pharmacyCode = IIf(IsDBNull(rw("PharmacyCode")), "", rw("PharmacyCode"))
                        ' The priority comes from the caller, not from the row, so every item in
                        ' the returned list carries the same requestPriority.
                        .requestPriority = _priority
                        .sendRequest = IIf(IsDBNull(rw("SendRequest")), "", rw("SendRequest"))
                        .externalMedicine = IIf(IsDBNull(rw("ExternalMedicine")), "", rw("ExternalMedicine"))
                        .onceOnly = IIf(IsDBNull(rw("OnceOnly")), "", rw("OnceOnly"))

                        .mark = IIf(IsDBNull(rw("Mark")), "", rw("Mark"))
                        .isConsumable = IIf(IsDBNull(rw("ISCONSUMABLE")), "", rw("ISCONSUMABLE"))
                        .favourites = IIf(IsDBNull(rw("Favourite")), "", rw("Favourite"))

                        .categoryAlias = IIf(IsDBNull(rw("catgalias")), "", rw("catgalias"))

                        .route = IIf(IsDBNull(rw("Route")), "", rw("Route"))

                        .autoTimeChange = IIf(IsDBNull(rw("AutoTimeChange")), "", rw("AutoTimeChange"))

                        .changeQuantity = IIf(IsDBNull(rw("changeqty")), "", rw("changeqty"))
                        .multiDosageQuantity = IIf(IsDBNull(rw("multidosageqty")), "", rw("multidosageqty"))
                        ' multipleFrequency holds the raw MultipleFreq flag. The frequency
                        ' property above was already chosen from it, so the two can be compared to
                        ' tell whether frequency came from MultiDosage.
                        .multipleFrequency = IIf(IsDBNull(rw("MultipleFreq")), "", rw("MultipleFreq"))
                        .drSlNo = IIf(IsDBNull(rw("Dr_slno")), "", rw("Dr_slno"))
                        .dayNo = IIf(IsDBNull(rw("DayNo")), "", rw("DayNo"))
                        .dayNoDescription = IIf(IsDBNull(rw("DayNoDesc")), "", rw("DayNoDesc"))

                        .opnKey = IIf(IsDBNull(rw("opn_key")), "", rw("opn_key"))
                        .saveAndEdited = IIf(IsDBNull(rw("SaveAndEditted")), "", rw("SaveAndEditted"))

                        .controlledDrug = IIf(IsDBNull(rw("ControlledDrug")), "", rw("ControlledDrug"))
                        .intMedStatus = IIf(IsDBNull(rw("INTMEDSTATUS")), "", rw("INTMEDSTATUS"))
                        .imcStatus = IIf(IsDBNull(rw("IMC_STATUS")), "", rw("IMC_STATUS"))

                        ' The prescription and discontinuation date columns are passed through as
                        ' read; nothing here formats them or converts them to a time zone.
                        .prescriptionDate = IIf(IsDBNull(rw("PrescDate")), "", rw("PrescDate"))

                        .prescriptionEndDate = IIf(IsDBNull(rw("PrescEndDate")), "", rw("PrescEndDate"))
                        .prescriptionStartDate = IIf(IsDBNull(rw("PrescStartDate")), "", rw("PrescStartDate"))

                        .prescriptionType = IIf(IsDBNull(rw("PrescType")), "", rw("PrescType"))
                        .imd_PrescriptionEndDate = IIf(IsDBNull(rw("IMD_PRESCENDDATE")), "", rw("IMD_PRESCENDDATE"))
                        .imd_prescriptionStartDate = IIf(IsDBNull(rw("IMD_PRESCSTARTDATE")), "", rw("IMD_PRESCSTARTDATE"))

                        .removeReason = IIf(IsDBNull(rw("RemoveReason")), "", rw("RemoveReason"))
                        .pdc_SlNo = IIf(IsDBNull(rw("PDC_SLNO")), "", rw("PDC_SLNO"))
                        .drugMarked = IIf(IsDBNull(rw("DrugMarked")), "", rw("DrugMarked"))
                        .billQuantity = IIf(IsDBNull(rw("BillQty")), "", rw("BillQty"))
                        .scheme = IIf(IsDBNull(rw("Scheme")), "", rw("Scheme"))
                        .medicineDate = IIf(IsDBNull(rw("MedDate")), "", rw("MedDate"))
                        .disContinuedDate = IIf(IsDBNull(rw("IMD_DISCONTINUEDDATE")), "", rw("IMD_DISCONTINUEDDATE"))
                        .disContinuedBy = IIf(IsDBNull(rw("IMC_DISCONTINUEDBY")), "", rw("IMC_DISCONTINUEDBY"))
                        .disContinuedReason = IIf(IsDBNull(rw("IMC_DISCONTINUEDREASON")), "", rw("IMC_DISCONTINUEDREASON"))
                        ' hideDeleteBtn is set only when DrugMarked is present. A value of "1"
                        ' hides the delete button and any other value shows it. When DrugMarked is
                        ' null the property keeps whatever value a new PrescriptionDetails has.
                        If Not IsDBNull(rw("DrugMarked")) Then
                            If rw("DrugMarked") = "1" Then
                                .hideDeleteBtn = True
                            Else
                                .hideDeleteBtn = False
                            End If
                        End If

                        ' The frequency list is built per row from the shared times table, keyed
                        ' by this row's ItemCode and ItemSlno. A null Time is sent as "". ItemCode
                        ' and ItemSlno are passed exactly as read, even when null.
                        .frequencyList = FillDataForFrequency(rw("ItemCode"), rw("ItemSlno"), dtFrequencyTimes, IIf(IsDBNull(rw("Time")), "", rw("Time")))
                    End With


                    ' Items are added in the DataTable's row order, so the list keeps the ordering
                    ' produced by the query that filled dt.
                    lstData.Add(_PrescrtiptionDetails)

                Next

            End If
            ' The list holds one entry per input row, with no filtering or de-duplication, so a
            ' row for a removed or cancelled item still appears, with its flags set from the
            ' Removed and Cancelled columns.
            Return lstData
        End Function
    End Class
End Namespace

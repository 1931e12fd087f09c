Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The nurses' medicine requests to a pharmacy (MEDREQUEST, DR_NO) and their items
    ''' (MEDREQUESTDETL); stock is ITEMSTOCK of the pharmacy outlet.
    ''' </summary>
    Partial Public Class IPMedicineRequestBLL

        ''' <summary>
        ''' The medicines of the pharmacy (of a generic, by name or code) with their stock, the loose
        ''' flag fifth (the caller reads it by place); sBlock Y
        ''' leaves out those out of stock, B those with no whole pack.
        ''' </summary>
        Public Function GetMedicineList(ByVal sPharmacyCode As String, ByVal sSearchTerm As String, ByVal sGenericCode As String, ByVal bMedicinesOnly As Boolean,
                                        ByVal sBlock As String, ByVal sSchemeCode As String) As DataTable
            ' The inner query sums ITEMSTOCK quantities for each item in the pharmacy outlet,
            ' giving 0 when there are none. The outer query wraps it so the STOCK alias can be
            ' filtered. A name matches anywhere, ignoring case; a code must match exactly. sBlock
            ' "" keeps all rows, Y needs stock above 0, and B needs at least one pack. For
            ' example, with a pack of 10 and stock of 7, the item stays under Y and is dropped
            ' under B. Any other non-empty sBlock keeps no rows. Keep LOOSE as the fifth column.
            Return DataAccess.GetDataTable("SELECT * FROM (SELECT I.IT_CODE AS ""IT_CODE"", I.ITC_DESC AS ""ITC_DESC"", I.GN_CODE AS ""CM_CODE"", G.GNC_DESC AS ""CMC_DESC"", " &
                                           "COALESCE(I.ITC_BREAKABLE, 'N') AS ""LOOSE"", I.MC_CODE AS ""MC_CODE"", " &
                                           "COALESCE(I.ITN_MRP, 0) AS ""AMOUNT"", COALESCE(I.ITN_MRP, 0) AS ""ITN_MRP"", COALESCE(I.ITC_BREAKABLE, 'N') AS ""ITC_BREAKABLE"", COALESCE(I.ITN_BREAKQTY, 0) AS ""ITN_BREAKQTY"", " &
                                           "I.ITC_MRPTYPE AS ""ITC_MRPTYPE"", COALESCE(I.ITN_PACK, 1) AS ""ITN_PACK"", COALESCE(I.ITN_STRIP, 1) AS ""ITN_STRIP"", " &
                                           "@p0 AS ""OU_CODE"", COALESCE((SELECT SUM(S.STN_QTY) FROM ITEMSTOCK S WHERE S.IT_CODE = I.IT_CODE AND S.OU_CODE = @p0), 0) AS ""STOCK"", " &
                                           "COALESCE(I.ITC_DOUBLEVERIFY, 'N') AS ""CMC_DOUBLEVERIFICATION"" FROM ITEM I LEFT JOIN GENERIC G ON G.GN_CODE = I.GN_CODE " &
                                           "WHERE (NOT @p3 OR COALESCE(I.ITC_MEDICINE, 'N') = 'Y') AND (COALESCE(@p1, '') = '' OR I.ITC_DESC ILIKE '%' || @p1 || '%' OR I.IT_CODE = @p1) " &
                                           "AND (COALESCE(@p2, '') = '' OR I.GN_CODE = @p2)) X WHERE COALESCE(@p4, '') = '' OR (@p4 = 'Y' AND ""STOCK"" > 0) OR (@p4 = 'B' AND ""STOCK"" >= ""ITN_PACK"") " &
                                           "ORDER BY ""ITC_DESC""", sPharmacyCode & "", Unescaped(sSearchTerm) & "", sGenericCode & "", bMedicinesOnly, sBlock & "")
        End Function

        ''' <summary>The generics of the medicines (of the pharmacy's items), by name.</summary>
        Public Function GetGenericsforNS(ByVal sPharmacyCode As String, ByVal sSearchTerm As String) As DataTable
            ' A generic is listed when any of its items has a stock row in this pharmacy, even one
            ' with zero quantity. Note that the search term binds as @p0 and the pharmacy as @p1.
            Return DataAccess.GetDataTable("SELECT G.GN_CODE AS ""cm_code"", G.GNC_DESC AS ""CMC_DESC"" FROM GENERIC G WHERE (COALESCE(@p0, '') = '' OR G.GNC_DESC ILIKE '%' || @p0 || '%') " &
                                           "AND EXISTS (SELECT 1 FROM ITEM I JOIN ITEMSTOCK S ON S.IT_CODE = I.IT_CODE WHERE I.GN_CODE = G.GN_CODE AND S.OU_CODE = @p1) " &
                                           "ORDER BY G.GNC_DESC", Unescaped(sSearchTerm) & "", sPharmacyCode & "")
        End Function

        ''' <summary>The requests on the IP number, latest first.</summary>
        Public Function GetMedReqMasterDetailsByIpNo(ByVal sIpNo As String) As DataTable
            ' Slno numbers the rows in the same order as the list, so 1 is the latest request; on
            ' equal dates, the higher DR_NO comes first. Cancelled requests are included and
            ' flagged in DRC_CANCEL.
            Return DataAccess.GetDataTable("SELECT ROW_NUMBER() OVER (ORDER BY R.DRD_DATE DESC, R.DR_NO DESC) AS ""Slno"", R.DR_NO AS ""ReqNo"", R.DO_CODE AS ""DoctorCode"", D.DOC_NAME AS ""DoctorName"", " &
                                           "to_char(R.DRD_DATE, 'DD/MM/YYYY HH12:MI AM') AS ""RequestDate"", R.DRC_PAYMODE AS ""PaymentMode"", R.DRC_DISADVICE AS ""DisAdvice"", R.PH_CODE AS ""PharmacyCode"", " &
                                           "O.OUC_DESC AS ""PharmacyName"", COALESCE(R.DRC_BILLED, 'N') AS ""billed"", COALESCE(R.DRC_CANCEL, 'N') AS ""DRC_CANCEL"", R.DRC_PRIORITY AS ""Priority"" " &
                                           "FROM MEDREQUEST R LEFT JOIN DOCTOR D ON D.DO_CODE = R.DO_CODE LEFT JOIN OUTLET O ON O.OU_CODE = R.PH_CODE WHERE R.IP_NO = @p0 " &
                                           "ORDER BY R.DRD_DATE DESC, R.DR_NO DESC", sIpNo & "")
        End Function

        ''' <summary>
        ''' Shared item columns for the request-item queries. They need the aliases I (ITEM) and G
        ''' (GENERIC). The pack and strip default to 1 and the break quantity to 0, and each appears
        ''' under two names.
        ''' </summary>
        Private Const ITEM_COLUMNS As String = "I.IT_CODE AS ""MEDICINECODE"", I.ITC_DESC AS ""MEDICINE"", I.GN_CODE AS ""GENERICCODE"", G.GNC_DESC AS ""GENERIC"", " &
            "COALESCE(I.ITC_BREAKABLE, 'N') AS ""BREAKABLE"", COALESCE(I.ITN_BREAKQTY, 0) AS ""BREAKQTY"", I.ITC_MRPTYPE AS ""MRPTYPE"", COALESCE(I.ITN_PACK, 1) AS ""PACK"", " &
            "COALESCE(I.ITN_STRIP, 1) AS ""STRIP"", COALESCE(I.ITC_BREAKABLE, 'N') AS ""ITC_BREAKABLE"", COALESCE(I.ITN_BREAKQTY, 0) AS ""ITN_BREAKQTY"", I.ITC_MRPTYPE AS ""ITC_MRPTYPE"", " &
            "COALESCE(I.ITN_PACK, 1) AS ""ITN_PACK"", COALESCE(I.ITN_STRIP, 1) AS ""ITN_STRIP"" "

        ''' <summary>The items of a request.</summary>
        Public Function GetAllDataFromDetails(ByVal sReqNo As String) As DataTable
            ' DR_NO is compared as text, so a request number passed as a string matches it, and
            ' text that is not a number matches no row. AMOUNT is the quantity times the unit
            ' amount; for example, 3 × 12.5 gives 37.5. Rows start with SAVED 1 and EDITED and
            ' REMOVED 0. Removed lines are listed too, with CANCELED Y.
            Return DataAccess.GetDataTable("SELECT D.DRD_SLNO AS ""SLNO"", " & ITEM_COLUMNS & ", COALESCE(D.DRN_QTY, 0) AS ""QTY"", COALESCE(D.DRN_LOOSE, 0) AS ""LOOSE"", " &
                                           "COALESCE(D.DRN_UNITAMOUNT, 0) AS ""UNITAMOUNT"", COALESCE(D.DRN_QTY, 0) * COALESCE(D.DRN_UNITAMOUNT, 0) AS ""AMOUNT"", COALESCE(D.DRC_BILLNO, 'N') AS ""BILLNO"", " &
                                           "COALESCE(D.DRC_REMOVED, 'N') AS ""CANCELED"", COALESCE(D.DRN_CANCELQTY, 0) AS ""DRN_CANCELQTY"", COALESCE(D.DRN_CANCELLOOSE, 0) AS ""DRN_CANCELLOOSE"", " &
                                           "0 AS ""EDITED"", 0 AS ""REMOVED"", 1 AS ""SAVED"", COALESCE(D.DRN_SALEQTY, 0) AS ""SALEQTY"", COALESCE(D.DRN_SALELOOSE, 0) AS ""SALELOOSE"", " &
                                           "R.PH_CODE AS ""PHARMACYCODE"", O.OUC_DESC AS ""PHARMACYNAME"" FROM MEDREQUESTDETL D JOIN MEDREQUEST R ON R.DR_NO = D.DR_NO JOIN ITEM I ON I.IT_CODE = D.IT_CODE " &
                                           "LEFT JOIN GENERIC G ON G.GN_CODE = I.GN_CODE LEFT JOIN OUTLET O ON O.OU_CODE = R.PH_CODE WHERE D.DR_NO::text = @p0 ORDER BY D.DRD_SLNO", sReqNo & "")
        End Function

        ''' <summary>The medicines of a template (PRESCTEMPLATEMED) as request items.</summary>
        Public Function GetAllCommonMedByCode(ByVal sTemplateCode As String) As DataTable
            ' Template lines are marked SAVED 0, so they arrive as new items. The quantity is the
            ' template dosage (default 1) and the unit amount is the MRP (default 0). For example,
            ' a dosage of 2 at an MRP of 15 gives 30.
            Return DataAccess.GetDataTable("SELECT " & ITEM_COLUMNS & ", COALESCE(T.PTN_DOSAGE, 1) AS ""QTY"", COALESCE(I.ITN_MRP, 0) AS ""UNITAMOUNT"", " &
                                           "COALESCE(T.PTN_DOSAGE, 1) * COALESCE(I.ITN_MRP, 0) AS ""AMOUNT"", 'N' AS ""BILLNO"", 0 AS ""EDITED"", 0 AS ""REMOVED"", 0 AS ""SAVED"" " &
                                           "FROM PRESCTEMPLATEMED T JOIN ITEM I ON I.IT_CODE = T.IT_CODE LEFT JOIN GENERIC G ON G.GN_CODE = I.GN_CODE WHERE T.CO_CODE = @p0 ORDER BY T.PTM_SLNO",
                                           sTemplateCode & "")
        End Function

        ''' <summary>The quantities of the medicine requested, sold and cancelled on the IP number.</summary>
        Public Function GetMedicinceCounts(ByVal sMedicineCode As String, ByVal sIpNo As String) As DataTable
            ' Cancelled requests are left out, but lines marked removed inside other requests are
            ' still summed, and their cancelled quantity appears in DRN_CANCELQTY. A medicine
            ' never requested on the IP number gives no row.
            Return DataAccess.GetDataTable("SELECT I.ITC_DESC AS ""ITC_DESC"", SUM(COALESCE(D.DRN_QTY, 0)) AS ""DRN_QTY"", SUM(COALESCE(D.DRN_SALEQTY, 0)) AS ""DRN_SALEQTY"", " &
                                           "SUM(COALESCE(D.DRN_CANCELQTY, 0)) AS ""DRN_CANCELQTY"" FROM MEDREQUESTDETL D JOIN MEDREQUEST R ON R.DR_NO = D.DR_NO JOIN ITEM I ON I.IT_CODE = D.IT_CODE " &
                                           "WHERE D.IT_CODE = @p0 AND R.IP_NO = @p1 AND COALESCE(R.DRC_CANCEL, 'N') = 'N' GROUP BY I.ITC_DESC", sMedicineCode & "", sIpNo & "")
        End Function

        ''' <summary>
        ''' Saves a request: a new one when ReqNo (of the master, else of the first item that names one,
        ''' as an outside EMR (sFrom "CA") sends it) is empty, else the items of request ReqNo change
        ''' (removed ones are cancelled with the reason, edited ones updated, new ones added). sMhCode is
        ''' the hospital when the master names none. The request number, or "False" when nothing was saved.
        ''' </summary>
        Public Function SaveMedicineRequest(ByVal oMaster As IPMedicineRequestDto, ByVal lstItems As List(Of IPMedicineRequestDto), ByVal sFrom As String, ByVal sMhCode As String) As String
            ' The master's request number is taken first.
            Dim sGiven As String = oMaster.ReqNo & ""
            ' Failing that, the first item that names a request number supplies it. When none
            ' does, the number stays "".
            If sGiven = "" Then sGiven = lstItems.Select(Function(i) i.ReqNo).FirstOrDefault(Function(s) Not String.IsNullOrEmpty(s)) & ""
            ' Val reads "" or non-numeric text as 0, which means a new request.
            Dim iReqNo As Integer = CInt(Val(sGiven))
            If iReqNo = 0 Then
                ' With no items, no empty request is created.
                If lstItems.Count = 0 Then Return "False"
                ' The new DR_NO comes back from RETURNING. The hospital code comes from the master
                ' unless it is empty, in which case sMhCode is used.
                iReqNo = DataAccess.ExecuteScalar("INSERT INTO MEDREQUEST (IP_NO, PT_NO, DO_CODE, PH_CODE, DRC_PAYMODE, DRC_PRIORITY, DRC_DISADVICE, DRD_DATE, US_CODE, MH_CODE, OU_CODE, DRC_REMARKS, " &
                                                  "VSC_SLNO, DRC_FROM) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, now(), @p7, @p8, @p9, @p10, @p11, @p12) RETURNING DR_NO", oMaster.IPNo, oMaster.PatientNo, oMaster.DoCode,
                                                  oMaster.PhCode, oMaster.paymentMode, oMaster.PriorityStat, oMaster.DisReqStat, oMaster.UserCode,
                                                  If(oMaster.MultiHospitalCode & "" = "", sMhCode, oMaster.MultiHospitalCode), oMaster.OUCode, oMaster.MedRemarks, oMaster.VSC_SLNO, sFrom)
            ElseIf DataAccess.ExecuteScalar("SELECT COUNT(*) FROM MEDREQUEST WHERE DR_NO = @p0 AND COALESCE(IP_NO, '') = @p1", iReqNo, oMaster.IPNo & "") = 0 Then
                ' An existing number must belong to the master's IP number; otherwise nothing is
                ' saved. A request with no IP number matches an empty IPNo.
                Return "False"
            End If
            For Each o As IPMedicineRequestDto In lstItems
                ' Lines are matched by medicine code, not by serial. An item counts as existing
                ' only when it is flagged saved and the request already holds that code. A
                ' saved-flagged item whose code is absent falls to the insert below unless it is
                ' removed.
                If o.IsSaved AndAlso DataAccess.ExecuteScalar("SELECT COUNT(*) FROM MEDREQUESTDETL WHERE DR_NO = @p0 AND IT_CODE = @p1", iReqNo, o.MedicineCode) > 0 Then
                    If o.IsRemoved Then
                        ' The whole requested quantity becomes the cancelled quantity. The item's
                        ' own reason is used, or the master's when the item has none.
                        DataAccess.ExecuteNonQuery("UPDATE MEDREQUESTDETL SET DRC_REMOVED = 'Y', DRN_CANCELQTY = DRN_QTY, DRC_CANCELREASON = @p2 WHERE DR_NO = @p0 AND IT_CODE = @p1",
                                                   iReqNo, o.MedicineCode, If(o.CancelReason & "" <> "", o.CancelReason, oMaster.CancelReason))
                    ElseIf o.IsEdited Then
                        ' Every line of this medicine code in the request takes the new quantity,
                        ' loose count, unit amount and priority.
                        DataAccess.ExecuteNonQuery("UPDATE MEDREQUESTDETL SET DRN_QTY = @p2, DRN_LOOSE = @p3, DRN_UNITAMOUNT = @p4, DRC_PRIORITY = @p5 WHERE DR_NO = @p0 AND IT_CODE = @p1",
                                                   iReqNo, o.MedicineCode, o.Qty, Val(o.Loose & ""), CDbl(o.UnitAmount), o.PriorityStat)
                    End If
                ElseIf Not o.IsRemoved Then
                    ' A new line starts unbilled (DRC_BILLNO 'N'), in the position given by
                    ' SaveOrder. A removed item that was never saved is skipped.
                    DataAccess.ExecuteNonQuery("INSERT INTO MEDREQUESTDETL (DR_NO, IT_CODE, DRN_QTY, DRN_LOOSE, DRN_UNITAMOUNT, DRN_ORDER, DRC_BILLNO, DRC_PRIORITY) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'N', @p6)",
                                               iReqNo, o.MedicineCode, o.Qty, Val(o.Loose & ""), CDbl(o.UnitAmount), o.SaveOrder, o.PriorityStat)
                End If
            Next
            ' When no line remains unremoved, the whole request is cancelled with the master's
            ' reason. For example, a new request whose items are all marked removed is inserted
            ' and then cancelled here.
            If DataAccess.ExecuteScalar("SELECT COUNT(*) FROM MEDREQUESTDETL WHERE DR_NO = @p0 AND COALESCE(DRC_REMOVED, 'N') = 'N'", iReqNo) = 0 Then
                DataAccess.ExecuteNonQuery("UPDATE MEDREQUEST SET DRC_CANCEL = 'Y', DRC_CANCELREASON = @p1 WHERE DR_NO = @p0", iReqNo, oMaster.CancelReason)
            End If
            ' The request number is returned even when the request was just cancelled. "False"
            ' comes only from the two early returns.
            Return iReqNo.ToString()
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The investigations (PROCEDUREMAST rows: PD_TYPE L laboratory, R radiology, I investigative, T
    ''' treatment procedure) and the ones requested on in-patient consultations (IPINVESTIGATION).
    ''' </summary>
    Partial Public Class IPInvestigationBLL

        Private Shared Function TypeCode(ByVal eType As InvestigationDto.InvestigationType) As String
            Select Case eType
                Case InvestigationDto.InvestigationType.Laboratory : Return "L"
                Case InvestigationDto.InvestigationType.Radiology : Return "R"
                Case InvestigationDto.InvestigationType.InvestigativeProcedure : Return "I"
                Case InvestigationDto.InvestigationType.TreatmentProcedure : Return "T"
                Case Else : Return ""
            End Select
        End Function

        Private Const ITEM_COLUMNS As String = "P.PD_CODE AS ""PDCODE"", P.PDC_DESC AS ""DESCRIPTION"", P.PDC_ALIAS AS ""ALIAS"", P.PDC_DESC AS ""PROCNAME"", " &
            "P.PDC_CPT AS ""CPT"", P.PDN_RATE AS ""PROCRATE"", S.SPN_RATE AS ""iprate"", P.PDN_RATE AS ""PDNRATE"", P.PDN_RATE AS ""RATE"", " &
            "COALESCE(P.PDC_APPROVAL, 'N') AS ""APPROVALREQUIRED"", COALESCE(P.PGC_CHECKLISTMANDAT, 'N') AS ""PGC_CHECKLISTMANDAT"", " &
            "COALESCE(P.PGC_ORDERCHECKLIST, 'N') AS ""PGC_ORDERCHECKLIST"", P.PDC_CLINICALCODE AS ""CLINICALPROCCODE"", '' AS ""COCODE"", '' AS ""COUCODE"", " &
            "'N' AS ""DEFSELECT"", 0 AS ""DRRANK"", P.PDN_DURATION AS ""DURATION"", CASE WHEN F.PD_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""FAVOURITE"", " &
            "CASE WHEN S.PD_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""IPAPPROVED"", CASE WHEN S.PD_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""IPSCHEMECOVERED"", " &
            "O.OUC_DESC AS ""OUTLET"", P.OU_CODE AS ""OUTLETCODE"", '' AS ""RCCODE"", P.PDC_REPORTTYPE AS ""REPORTTYPE"", @p1 AS ""SCHEME"", @p1 AS ""SCHEMECODE"", 'N' AS ""TEMPLATE"""

        ''' <summary>
        ''' The investigations of a type (All: every type), only the doctor's favourites when
        ''' bFavourites, found by name from the start (sSearchMode S) or anywhere in it, with the
        ''' rate of the scheme when it covers them.
        ''' </summary>
        Public Function GetItems(ByVal eType As InvestigationDto.InvestigationType, ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sSchemeCode As String,
                                 ByVal sRoomCode As String, ByVal bInsured As Boolean, ByVal sSearchTerm As String, ByVal sHospitalCode As String, ByVal sSearchMode As String,
                                 ByVal sVisitType As String, ByVal bTemplate As Boolean) As DataTable
            ' Parameters bind by position: type, scheme, doctor, favourites flag, insured flag,
            ' search term, search mode. With bFavourites, only rows with a favourite for this
            ' doctor remain; with bInsured, only rows the scheme covers remain. The name match
            ' ignores case. With mode S, the pattern is the term followed by %; otherwise % is
            ' also placed in front. For example, "hb" with S finds "HbA1c" but not "Serum Hb",
            ' while any other mode finds both. A code always matches from its start, and an empty
            ' term keeps every row.
            Return DataAccess.GetDataTable("SELECT " & ITEM_COLUMNS & " FROM PROCEDUREMAST P LEFT JOIN OUTLET O ON O.OU_CODE = P.OU_CODE " &
                                           "LEFT JOIN SCHEMEPROCEDURE S ON S.PD_CODE = P.PD_CODE AND S.SC_CODE = @p1 LEFT JOIN PROCFAVOURITE F ON F.PD_CODE = P.PD_CODE AND F.DO_CODE = @p2 " &
                                           "WHERE (@p0 = '' OR P.PD_TYPE = @p0) AND (NOT @p3 OR F.PD_CODE IS NOT NULL) AND (NOT @p4 OR S.PD_CODE IS NOT NULL) " &
                                           "AND (COALESCE(@p5, '') = '' OR P.PDC_DESC ILIKE CASE WHEN @p6 = 'S' THEN '' ELSE '%' END || @p5 || '%' OR P.PD_CODE ILIKE @p5 || '%') " &
                                           "ORDER BY P.PDC_DESC", TypeCode(eType), sSchemeCode & "", sDoctorCode & "", bFavourites, bInsured, sSearchTerm & "", sSearchMode & "")
        End Function

        ''' <summary>The investigations of a template (INVTEMPLATEITEM), with the scheme's rate.</summary>
        Public Function GetTemplateItems(ByVal eType As InvestigationDto.InvestigationType, ByVal sDoctorCode As String, ByVal bIp As Boolean, ByVal sSchemeCode As String,
                                         ByVal sReceiptCode As String, ByVal bInsured As Boolean, ByVal sTemplateCode As String, ByVal sHospitalCode As String) As DataTable
            ' The rows come from the template's items. The scheme code changes only the rate and
            ' coverage columns. When the scheme does not cover a procedure, ipApproved and
            ' IpSchemeCovered are null rather than 'N', unlike GetItems. When it does cover it,
            ' ipApproved is the approval flag, which defaults to 'N'.
            Return DataAccess.GetDataTable("SELECT P.PD_CODE AS ""PDCode"", P.PDC_DESC AS ""Description"", P.PDC_CPT AS ""CPT"", S.SPN_RATE AS ""iprate"", P.PDN_RATE AS ""PDNRATE"", " &
                                           "P.PDN_RATE AS ""ProcRate"", CASE WHEN S.PD_CODE IS NULL THEN NULL ELSE COALESCE(P.PDC_APPROVAL, 'N') END AS ""ipApproved"", " &
                                           "CASE WHEN S.PD_CODE IS NULL THEN NULL ELSE 'Y' END AS ""IpSchemeCovered"", P.OU_CODE AS ""OutletCode"", P.PDC_DESC AS ""PROCNAME"", " &
                                           "COALESCE(P.PGC_ORDERCHECKLIST, 'N') AS ""pgc_OrderChecklist"", COALESCE(P.PGC_CHECKLISTMANDAT, 'N') AS ""pgc_checklistmandat"", P.PDC_REPORTTYPE AS ""REPORTTYPE"" " &
                                           "FROM INVTEMPLATEITEM T JOIN PROCEDUREMAST P ON P.PD_CODE = T.PD_CODE LEFT JOIN SCHEMEPROCEDURE S ON S.PD_CODE = P.PD_CODE AND S.SC_CODE = @p0 " &
                                           "WHERE T.IVT_CODE = @p1 ORDER BY P.PDC_DESC", sSchemeCode & "", sTemplateCode & "")
        End Function

        ''' <summary>The investigations requested on a consultation (not cancelled), latest first.</summary>
        Public Function LoadInvestigations(ByVal lOpnKey As Long, Optional ByVal sType As String = "", Optional ByVal oFrom As Object = Nothing, Optional ByVal oTo As Object = Nothing,
                                           Optional ByVal oStatus As Object = Nothing, Optional ByVal sDoctorCode As String = "") As DataTable
            ' The doctor name is that of the consultation's doctor. The procedure master is
            ' left-joined, so a code missing from it is still listed, with a null description.
            ' Newest requests come first, and PR_SLNO orders requests from the same moment. PRSlno
            ' is the serial that Save uses to recognise an existing row. IsFutureRequest is Y
            ' exactly when a future date is set.
            Return DataAccess.GetDataTable("SELECT V.PD_CODE AS ""PdCode"", P.PDC_DESC AS ""Description"", P.PDC_CPT AS ""CPT"", V.PRN_RATE AS ""Rate"", D.DOC_NAME AS ""DocName"", " &
                                           "to_char(V.PRD_DATE, 'DD/MM/YYYY HH12:MI:SS AM') AS ""ReqDate"", V.PRC_REMARKS AS ""Remarks"", V.SC_CODE AS ""Scheme"", V.PRC_APPROVALREQ AS ""ApprovalRequired"", " &
                                           "V.OU_CODE AS ""OutletCode"", COALESCE(V.PRC_APPROVALSTATUS, '') AS ""ApprovalStatus"", COALESCE(V.PRC_BILLED, 'N') AS ""Billed"", " &
                                           "P.PC_CODE AS ""Group"", P.PD_TYPE AS ""Type"", V.PRC_PRIORITY AS ""Priority"", V.ITEM_SLNO AS ""ItemSlno"", P.PDC_DESC AS ""PROCNAME"", " &
                                           "COALESCE(V.PRC_LABSTATUS, '') AS ""LabStatus"", V.IP_NO AS ""IpNo"", CASE WHEN V.PRD_FUTUREDATE IS NULL THEN 'N' ELSE 'Y' END AS ""IsFutureRequest"", " &
                                           "to_char(V.PRD_FUTUREDATE, 'DD/MM/YYYY') AS ""FutureDate"", to_char(V.PRD_REQDATE, 'DD/MM/YYYY') AS ""RequestedDate"", V.PR_SLNO AS ""PRSlno"", " &
                                           "V.PRC_PRIORITY AS ""PROCD_PRIORITY"", P.PDC_REPORTTYPE AS ""REPORTTYPE"", COALESCE(P.PGC_ORDERCHECKLIST, 'N') AS ""pgc_OrderChecklist"", " &
                                           "COALESCE(P.PGC_CHECKLISTMANDAT, 'N') AS ""pgc_checklistmandat"", V.RCC_PLAIN AS ""plain"", V.RCC_IVCONTRAST AS ""IvContrast"", " &
                                           "V.RCC_RECTALCONTRAST AS ""RectalContrast"", V.RCC_ORALCONTRAST AS ""OralContrast"", V.RCC_MANNITOL AS ""Mannitol"" " &
                                           "FROM IPINVESTIGATION V JOIN IPCONSULT C ON C.OPN_KEY = V.OPN_KEY LEFT JOIN PROCEDUREMAST P ON P.PD_CODE = V.PD_CODE LEFT JOIN DOCTOR D ON D.DO_CODE = C.DO_CODE " &
                                           "WHERE V.OPN_KEY = @p0 AND COALESCE(V.PRC_CANCEL, 'N') = 'N' ORDER BY V.PRD_DATE DESC, V.PR_SLNO", lOpnKey)
        End Function

        ''' <summary>
        ''' Saves the investigations on the consultation of the doctor (opened when it has none):
        ''' a removed one is cancelled, an edited one that exists (PRSlno) is updated, another is
        ''' added; the other investigation text goes on the consultation.
        ''' </summary>
        Public Function Save(ByVal lstItems As List(Of IpInvestigationDTO), ByVal oConsult As IPConsultDto, ByVal bRequest As Boolean, ByVal sMode As String, ByVal sFrom As String,
                             ByVal iFlag As Integer, ByVal oExtra As Object) As Boolean
            ' Finds the consultation of the doctor (opening it if needed) and writes the
            ' other-investigation text before any item. This gives every item the consultation
            ' key.
            Dim oFound As IPConsultDto = IPConsultBLL.SaveOtherText(oConsult, "IPC_OTHRINVESTIGATION", oConsult.IPOthrInvestigation)
            ' A key not above zero means no consultation was found or opened, for example when the
            ' admission is not the patient's. False is returned before any item is touched.
            If oFound.OpnKey <= 0 Then Return False
            For Each oItem As IpInvestigationDTO In lstItems
                ' Val gives 0 for an empty or non-numeric serial, so 0 marks an item that has no
                ' row yet. For example, "12" gives 12 and "" gives 0.
                Dim iPrSlNo As Integer = Val(oItem.PRSlno & "")
                If oItem.Removed Then
                    ' A removed item is cancelled by its serial. When it has no serial (0), every
                    ' row of its procedure code on this consultation is cancelled. Removed items
                    ' are never inserted.
                    DataAccess.ExecuteNonQuery("UPDATE IPINVESTIGATION SET PRC_CANCEL = 'Y' WHERE OPN_KEY = @p0 AND (PR_SLNO = @p1 OR (@p1 = 0 AND PD_CODE = @p2))", oFound.OpnKey, iPrSlNo, oItem.ProcedureCode)
                    Continue For
                End If
                ' Only the first checklist entry is stored; with none, an empty RadChecklist
                ' supplies the five contrast values.
                Dim oCheck As RadChecklist = If(oItem.RadChecklist IsNot Nothing AndAlso oItem.RadChecklist.Count > 0, oItem.RadChecklist(0), New RadChecklist)
                Dim oFuture As Object = DateOrNull(oItem.FutureReqDate)
                Dim oRequested As Object = DateOrNull(oItem.Requesteddate)
                ' Each value binds by its index to @p0, @p1 and so on, and the UPDATE and the
                ' INSERT below share this one array. The UPDATE uses @p25 (the serial) and skips
                ' several values. The INSERT skips @p25 and takes the request flag from @p26.
                ' Reordering the array therefore changes what both statements write. The bed code
                ' comes from the consultation, not from the item.
                Dim values As Object() = {oFound.OpnKey, oConsult.VisitSlNo, oItem.ProcedureCode, Unescaped(oItem.ProcedureName), Unescaped(oItem.Remarks), oItem.OutletCode, oItem.Rate, oItem.ApprovalReq,
                                          oItem.InsuranceSlno, oItem.Schemecode, oConsult.BedCode, oItem.InsuranceCoverd, oItem.DocRateEdited, oItem.UserCode, oItem.Serialno,
                                          oItem.CVSlno, oItem.TRSlno, oFuture, oRequested, oItem.ProcdPriority, oCheck.Plain, oCheck.IVContrast, oCheck.RectalContrast,
                                          oCheck.OralContrast, oCheck.Mannitol, iPrSlNo, If(bRequest, "Y", "N")}
                ' A serial counts as an existing row only if it is on this consultation. If serial
                ' 12 belongs to another consultation, the count is 0 and the item is inserted as a
                ' new row.
                If iPrSlNo > 0 AndAlso DataAccess.ExecuteScalar("SELECT COUNT(*) FROM IPINVESTIGATION WHERE PR_SLNO = @p0 AND OPN_KEY = @p1", iPrSlNo, oFound.OpnKey) > 0 Then
                    ' An existing row whose item is not marked edited is left as it is.
                    If oItem.ItemEditted Then
                        ' The procedure code, approval, scheme, insurance and request flag of an
                        ' existing row are not changed here. Only remarks, outlet, rate, rate-edit
                        ' flag, user, dates, priority and checklist values are changed.
                        DataAccess.ExecuteNonQuery("UPDATE IPINVESTIGATION SET PRC_REMARKS = @p4, OU_CODE = @p5, PRN_RATE = @p6, PRC_DOCRATEEDIT = @p12, US_CODE = @p13, " &
                                                   "PRD_FUTUREDATE = @p17, PRD_REQDATE = @p18, PRC_PRIORITY = @p19, RCC_PLAIN = @p20, RCC_IVCONTRAST = @p21, RCC_RECTALCONTRAST = @p22, " &
                                                   "RCC_ORALCONTRAST = @p23, RCC_MANNITOL = @p24 WHERE PR_SLNO = @p25 AND OPN_KEY = @p0", values)
                    End If
                Else
                    ' New rows take PRD_DATE from the database clock. PRC_REQUEST is Y when
                    ' bRequest is set.
                    DataAccess.ExecuteNonQuery("INSERT INTO IPINVESTIGATION (OPN_KEY, IP_NO, PD_CODE, PDC_DESC, PRC_REMARKS, OU_CODE, PRN_RATE, PRC_APPROVALREQ, INS_SLNO, SC_CODE, " &
                                               "BD_CODE, PRC_INSURED, PRC_DOCRATEEDIT, US_CODE, ITEM_SLNO, CV_SLNO, TR_SLNO, PRD_FUTUREDATE, PRD_REQDATE, PRC_PRIORITY, RCC_PLAIN, " &
                                               "RCC_IVCONTRAST, RCC_RECTALCONTRAST, RCC_ORALCONTRAST, RCC_MANNITOL, PRC_REQUEST, PRD_DATE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, " &
                                               "@p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p26, now())", values)
                End If
            Next
            ' True whenever the consultation was found, even for an empty list; the
            ' other-investigation text has been saved by then.
            Return True
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Medicines are the ITEM rows with ITC_MEDICINE Y, each of a generic (GENERIC); external
    ''' medicines (EXTMEDICINE) are prescribed without stock. Routes, units and remarks are
    ''' MEDROUTE, UNIT and MEDREMARKS; a dosage (DOSAGE, e.g. 1-0-1) belongs to a frequency.
    ''' </summary>
    Partial Public Class MedicineBLL

        Private Const MEDICINE_COLUMNS As String = "I.IT_CODE AS ""ITEMCODE"", I.ITC_DESC AS ""ITEMNAME"", I.ITC_ALIAS AS ""ITEMALIAS"", G.GNC_DESC AS ""GENERICNAME"", " &
            "I.GN_CODE AS ""EMC_GEN_CODE"", I.GN_CODE AS ""GENERICCODE"", G.GNC_ALIAS AS ""GENERICALIAS"", I.ITC_STRENGTH AS ""STRENGTH"", I.IT_CODE AS ""DRUGCODE"", " &
            "DS.DSC_DESC AS ""FREQUENCY"", COALESCE(F.DS_CODE, I.DS_CODE) AS ""FREQUENCYCODE"", DS.FM_CODE AS ""FMCODE"", " &
            "CASE WHEN F.IT_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""FAVOURITES"", COALESCE(F.MFC_PERIODTYPE, I.ITC_PERIODTYPE) AS ""PERIODTYPE"", " &
            "COALESCE(F.MFC_PERIODTYPE, I.ITC_PERIODTYPE) AS ""PERIODTYPE1"", COALESCE(F.MFC_REMARKS, RM.RMC_DESC) AS ""REMARKS"", COALESCE(F.RM_CODE, I.RM_CODE) AS ""RM_CODE"", " &
            "COALESCE(F.MFC_PERIOD, I.ITN_PERIOD::text) AS ""PERIOD"", COALESCE(F.MFC_DOSAGE, '1') AS ""DOSAGE"", I.ITN_MRP AS ""MRP"", R.MR_DESC AS ""ROUTE"", I.MR_CODE AS ""ROUTECODE"", " &
            "U.UNC_DESC AS ""UOM"", I.UN_CODE AS ""UOMCODE"", 'Y' AS ""INDRUGLIST"", I.MC_CODE AS ""CATAGORY"", M.MCC_DESC AS ""CATGALIAS"", COALESCE(I.ITC_CONSUMABLE, 'N') AS ""ISCONSUMABLE"", " &
            "'' AS ""CO_CODE"", COALESCE((SELECT SUM(S.STN_QTY) FROM ITEMSTOCK S WHERE S.IT_CODE = I.IT_CODE AND (COALESCE(@p3, '') = '' OR S.OU_CODE = @p3)), 0) AS ""STOCK"", " &
            "COALESCE(I.ITC_DOUBLEVERIFY, 'N') AS ""CMC_DOUBLEVERIFICATION"", COALESCE(I.ITC_HIGHVALUE, 'N') AS ""HIGHVALUE"", COALESCE(I.ITC_MEDICINE, 'Y') AS ""ITC_MEDICINE"", " &
            "'' AS ""SCHEME"", (SELECT T.FMN_TIME FROM FREQUENCYTIME T WHERE T.FM_CODE = DS.FM_CODE ORDER BY T.FMN_SLNO LIMIT 1) AS ""FIRSTDOSETIME"" " &
            "FROM ITEM I LEFT JOIN GENERIC G ON G.GN_CODE = I.GN_CODE LEFT JOIN MEDFAVOURITE F ON F.IT_CODE = I.IT_CODE AND F.DO_CODE = @p0 " &
            "LEFT JOIN DOSAGE DS ON DS.DS_CODE = COALESCE(F.DS_CODE, I.DS_CODE) LEFT JOIN MEDROUTE R ON R.MR_CODE = I.MR_CODE LEFT JOIN UNIT U ON U.UN_CODE = I.UN_CODE " &
            "LEFT JOIN MEDREMARKS RM ON RM.RM_CODE = I.RM_CODE LEFT JOIN MAINCATEGORY M ON M.MC_CODE = I.MC_CODE " &
            "WHERE COALESCE(I.ITC_MEDICINE, 'N') = 'Y' AND (NOT @p1 OR F.IT_CODE IS NOT NULL) AND (COALESCE(@p2, '') = '' OR I.GN_CODE = @p2) " &
            "AND (COALESCE(@p4, '') = '' OR I.ITC_DESC ILIKE CASE WHEN @p5 THEN '%' ELSE '' END || @p4 || '%' OR I.IT_CODE = @p4) "

        ''' <summary>The stock medicines (of a generic, found by name from the start or anywhere), favourites first when asked for.</summary>
        Public Function GetMedicineItems(ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sFavourites As String, ByVal sGenericCode As String, ByVal sSearchTerm As String,
                                         ByVal sPharmacyCode As String, ByVal sStore As String, ByVal bAnyWhere As Boolean, ByVal iShowAll As Integer, ByVal sAllergy As String,
                                         ByVal sPatientId As String, ByVal bStoreStock As Boolean, ByVal bHideNonSaleable As Boolean, ByVal bDeptWise As Boolean, ByVal sAccessFrom As String,
                                         ByVal sSchemeCode As String, ByVal sInsured As String, ByVal bDept As Boolean, ByVal sRemarks As String, ByVal sAllPharmacyStock As String,
                                         ByVal sExtra As String) As DataTable
            ' The parameters must stay in @p0 to @p5 order: doctor, favourites flag, generic,
            ' pharmacy, search term, anywhere flag. Appending Nothing to "" yields "", which the
            ' COALESCE checks treat as no filter. A true bFavourites keeps only the doctor's
            ' favourites. With bAnyWhere false, the term "Para" becomes the pattern 'Para%', so
            ' the name must start with it; true gives '%Para%'. An exact item code also matches.
            Return DataAccess.GetDataTable("SELECT " & MEDICINE_COLUMNS & "ORDER BY I.ITC_DESC", sDoctorCode & "", bFavourites, sGenericCode & "", sPharmacyCode & "", sSearchTerm & "", bAnyWhere)
        End Function

        ''' <summary>The doctor's favourite (template) medicines in the order he set them.</summary>
        Public Function GetMedicineWithSortOrder(ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sFavourites As String, ByVal sGenericCode As String, ByVal sSearchTerm As String,
                                                 ByVal sPharmacyCode As String, ByVal sStore As String, ByVal bAnyWhere As Boolean, ByVal iShowAll As Integer, ByVal sAllergy As String,
                                                 ByVal sPatientId As String, ByVal bStoreStock As Boolean, ByVal bHideNonSaleable As Boolean, ByVal sRemarks As String) As DataTable
            ' The added AND requires a favourite row of this doctor whatever bFavourites is. Rows
            ' follow the doctor's MFN_SORTORDER, with ties broken by name.
            Return DataAccess.GetDataTable("SELECT " & MEDICINE_COLUMNS & "AND F.IT_CODE IS NOT NULL ORDER BY F.MFN_SORTORDER, I.ITC_DESC", sDoctorCode & "", bFavourites, sGenericCode & "",
                                           sPharmacyCode & "", sSearchTerm & "", bAnyWhere)
        End Function

        ''' <summary>External medicines (sType MEDICINE) or their generics (GENERIC).</summary>
        Public Function GetExternalMedicineItems(ByVal sType As String, ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sConsultType As String, ByVal sSearchTerm As String,
                                                 ByVal bAnyWhere As Boolean, ByVal oAllergy As Object, ByVal sPatientId As String, ByVal sGenericCode As String, ByVal sRemarks As String) As DataTable
            ' Only the exact value GENERIC takes the generic branch; any other value, including
            ' Nothing, lists the external medicines.
            If sType = "GENERIC" Then
                ' The inner join lists only generics that at least one external medicine uses, and
                ' DISTINCT collapses repeats to one row. The term matches anywhere in the name
                ' but, unlike the medicine query, never a code.
                Return DataAccess.GetDataTable("SELECT DISTINCT G.GNC_DESC AS ""GENERICNAME"", G.GN_CODE AS ""EMC_GEN_CODE"", G.GN_CODE AS ""GENERICCODE"", G.GNC_ALIAS AS ""GENERICALIAS"", " &
                                               "'N' AS ""FAVOURITES"", COALESCE(G.GNN_SORTORDER, 0) AS ""SORTORDER"" FROM EXTMEDICINE E JOIN GENERIC G ON G.GN_CODE = E.EMC_GEN_CODE " &
                                               "WHERE (COALESCE(@p0, '') = '' OR G.GNC_DESC ILIKE '%' || @p0 || '%') ORDER BY ""GENERICNAME""", sSearchTerm & "")
            End If
            ' The columns carry the same names as MEDICINE_COLUMNS, with constant fillers (no
            ' stock, no frequency, never a favourite), so both result shapes can be read alike.
            ' The LEFT JOIN keeps medicines that have no generic. The term matches the name
            ' anywhere or the code exactly.
            Return DataAccess.GetDataTable("SELECT E.EM_CODE AS ""ITEMCODE"", E.EMC_DESC AS ""ITEMNAME"", E.EMC_DESC AS ""ITEMALIAS"", G.GNC_DESC AS ""GENERICNAME"", E.EMC_GEN_CODE AS ""EMC_GEN_CODE"", " &
                                           "E.EMC_GEN_CODE AS ""GENERICCODE"", G.GNC_ALIAS AS ""GENERICALIAS"", E.EMC_STRENGTH AS ""STRENGTH"", E.EM_CODE AS ""DRUGCODE"", '' AS ""FREQUENCY"", " &
                                           "'' AS ""FREQUENCYCODE"", '' AS ""FMCODE"", 'N' AS ""FAVOURITES"", '' AS ""PERIODTYPE"", '' AS ""PERIODTYPE1"", '' AS ""REMARKS"", '' AS ""RM_CODE"", " &
                                           "'' AS ""PERIOD"", '' AS ""DOSAGE"", 0 AS ""MRP"", '' AS ""ROUTE"", '' AS ""ROUTECODE"", '' AS ""UOM"", '' AS ""UOMCODE"", 'N' AS ""INDRUGLIST"", " &
                                           "'' AS ""CATAGORY"", '' AS ""CATGALIAS"", 'N' AS ""ISCONSUMABLE"", '' AS ""CO_CODE"", 0 AS ""STOCK"", 'N' AS ""CMC_DOUBLEVERIFICATION"", 'N' AS ""HIGHVALUE"", " &
                                           "'N' AS ""ITC_MEDICINE"", '' AS ""SCHEME"", '' AS ""FIRSTDOSETIME"" FROM EXTMEDICINE E LEFT JOIN GENERIC G ON G.GN_CODE = E.EMC_GEN_CODE " &
                                           "WHERE (COALESCE(@p0, '') = '' OR E.EMC_DESC ILIKE '%' || @p0 || '%' OR E.EM_CODE = @p0) AND (COALESCE(@p1, '') = '' OR E.EMC_GEN_CODE = @p1) " &
                                           "ORDER BY E.EMC_DESC", sSearchTerm & "", sGenericCode & "")
        End Function

        Private Const GENERIC_SQL As String = "SELECT G.GNC_DESC AS ""GENERICNAME"", G.GN_CODE AS ""EMC_GEN_CODE"", G.GN_CODE AS ""GENERICCODE"", G.GNC_ALIAS AS ""GENERICALIAS"", " &
            "CASE WHEN EXISTS (SELECT 1 FROM MEDFAVOURITE F JOIN ITEM I ON I.IT_CODE = F.IT_CODE WHERE F.DO_CODE = @p0 AND I.GN_CODE = G.GN_CODE) THEN 'Y' ELSE 'N' END AS ""FAVOURITES"", " &
            "COALESCE(G.GNN_SORTORDER, 0) AS ""SORTORDER"" FROM GENERIC G WHERE (COALESCE(@p1, '') = '' OR G.GNC_DESC ILIKE '%' || @p1 || '%' OR G.GN_CODE = @p1) "

        ''' <summary>The generics, only those of the doctor's favourite medicines when bFavourites.</summary>
        Public Function GetGenericItems(ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sSearchTerm As String, ByVal bAllergy As Boolean, ByVal sPatientId As String,
                                        ByVal bPharmacyWise As Boolean, ByVal sPharmacyCode As String, ByVal bDeptWise As Boolean, ByVal sMode As String) As DataTable
            ' The outer query continues the numbering after the inner @p0 and @p1, so bFavourites
            ' must be the third value; when it is true, only generics marked Y remain.
            Return DataAccess.GetDataTable("SELECT * FROM (" & GENERIC_SQL & ") X WHERE (NOT @p2 OR ""FAVOURITES"" = 'Y') ORDER BY ""GENERICNAME""", sDoctorCode & "", sSearchTerm & "", bFavourites)
        End Function

        ''' <summary>The generics of the doctor's favourite medicines, in their sort order.</summary>
        Public Function GetGenericWithSortOrder(ByVal sDoctorCode As String, ByVal bFavourites As Boolean, ByVal sSearchTerm As String, ByVal bAllergy As Boolean, ByVal sPatientId As String) As DataTable
            ' Favourite generics only, whatever bFavourites is. A null GNN_SORTORDER counts as 0,
            ' so such generics sort ahead of those with a positive order, then by name.
            Return DataAccess.GetDataTable("SELECT * FROM (" & GENERIC_SQL & ") X WHERE ""FAVOURITES"" = 'Y' ORDER BY ""SORTORDER"", ""GENERICNAME""", sDoctorCode & "", sSearchTerm & "")
        End Function

        Public Function GetRoute(ByVal sSearchTerm As String) As DataTable
            ' An empty or Nothing term lists every route; otherwise the description must contain
            ' the term, ignoring case.
            Return DataAccess.GetDataTable("SELECT MR_CODE AS ""MR_CODE"", MR_DESC AS ""MR_DESC"", MR_ALIAS AS ""MR_ALIAS"" FROM MEDROUTE " &
                                           "WHERE COALESCE(@p0, '') = '' OR MR_DESC ILIKE '%' || @p0 || '%' ORDER BY MR_DESC", sSearchTerm & "")
        End Function

        Public Function GetUOM(ByVal sSearchTerm As String) As DataTable
            ' Same contains-search as GetRoute; a null UN_AUTOCALCULATE is reported as N.
            Return DataAccess.GetDataTable("SELECT UN_CODE AS ""UN_CODE"", UNC_DESC AS ""UNC_DESC"", UNC_ALIAS AS ""UNC_ALIAS"", COALESCE(UN_AUTOCALCULATE, 'N') AS ""UN_AUTOCALCULATE"" FROM UNIT " &
                                           "WHERE COALESCE(@p0, '') = '' OR UNC_DESC ILIKE '%' || @p0 || '%' ORDER BY UNC_DESC", sSearchTerm & "")
        End Function

        ''' <summary>The remarks, found by description (sCodeSearch Y: by code).</summary>
        Public Function GetRemarks(ByVal sSearchTerm As String, ByVal sCodeSearch As String) As DataTable
            ' With sCodeSearch Y, the term must equal RM_CODE exactly; with any other value, the
            ' description must contain it. For example, term "12" with Y finds only code 12, and
            ' without Y finds descriptions containing "12".
            Return DataAccess.GetDataTable("SELECT RM_CODE AS ""RM_CODE"", RMC_DESC AS ""RMC_DESC"", RMC_ALIAS AS ""RMC_ALIAS"" FROM MEDREMARKS " &
                                           "WHERE COALESCE(@p0, '') = '' OR (@p1 = 'Y' AND RM_CODE = @p0) OR (@p1 <> 'Y' AND RMC_DESC ILIKE '%' || @p0 || '%') ORDER BY RMC_DESC",
                                           sSearchTerm & "", sCodeSearch & "")
        End Function

        ''' <summary>
        ''' dosagecount falls back to the frequency's FMN_QTY when the dosage has no DSN_COUNT.
        ''' FMN_TIME is the time with the lowest FMN_SLNO of the dosage's frequency, or null when
        ''' there is none.
        ''' </summary>
        Private Const DOSAGE_SQL As String = "SELECT D.DS_CODE AS ""DS_CODE"", D.DSC_DESC AS ""DSC_DESC"", D.FM_CODE AS ""FM_CODE"", COALESCE(D.DSN_COUNT, F.FMN_QTY) AS ""dosagecount"", " &
            "COALESCE(D.DSC_AUTOTIMECHANGE, 'N') AS ""AUTOTIMECHANGE"", F.FMN_QTY AS ""QTY"", F.FMC_DESC AS ""FMC_DESC"", " &
            "(SELECT T.FMN_TIME FROM FREQUENCYTIME T WHERE T.FM_CODE = D.FM_CODE ORDER BY T.FMN_SLNO LIMIT 1) AS ""FMN_TIME"" FROM DOSAGE D LEFT JOIN FREQUENCY F ON F.FM_CODE = D.FM_CODE "

        ''' <summary>A dosage by its description (or code), with its frequency.</summary>
        Public Function GetFrequency(ByVal sFrequency As String, ByVal sMode As String) As DataTable
            ' The description comparison ignores case, and the code is compared as text. One value
            ' can therefore return two rows if it equals one dosage's description and another's
            ' code.
            Return DataAccess.GetDataTable(DOSAGE_SQL & "WHERE UPPER(D.DSC_DESC) = UPPER(@p0) OR D.DS_CODE::text = @p0", sFrequency & "")
        End Function

        Public Function GetFrequencyByCode(ByVal sCode As String) As DataTable
            ' The code is compared with the column's text form, so the string must match that form
            ' exactly.
            Return DataAccess.GetDataTable(DOSAGE_SQL & "WHERE D.DS_CODE::text = @p0", sCode & "")
        End Function

        ''' <summary>Adds (Favourites true) or removes each medicine from the doctor's favourites.</summary>
        Public Function SaveFavouriteMedicine(ByVal lstMedicines As List(Of MedicineDto), ByVal bTemplate As Boolean, ByVal sConsultType As String) As Boolean
            For Each oMed As MedicineDto In lstMedicines
                ' Deleting first means saving an existing favourite replaces it instead of
                ' duplicating it, and a medicine with Favourites false is only removed.
                DataAccess.ExecuteNonQuery("DELETE FROM MEDFAVOURITE WHERE DO_CODE = @p0 AND IT_CODE = @p1", oMed.DoctorCode, oMed.MedicineCode)
                If oMed.Favourites Then
                    ' The sort order is counted after the delete, so the medicine goes to the end.
                    ' A doctor with 3 other favourites gives it 4. A FrequencyCode that CInt
                    ' cannot convert raises an exception after the delete has already run.
                    DataAccess.ExecuteNonQuery("INSERT INTO MEDFAVOURITE (DO_CODE, IT_CODE, DS_CODE, MFC_PERIODTYPE, MFC_PERIOD, RM_CODE, MFC_REMARKS, MFC_DOSAGE, MFC_CONTYPE, US_CODE, MFN_SORTORDER) " &
                                               "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, (SELECT COUNT(*) + 1 FROM MEDFAVOURITE WHERE DO_CODE = @p0))",
                                               oMed.DoctorCode, oMed.MedicineCode, CInt(oMed.FrequencyCode), oMed.PeriodType, oMed.Period, oMed.RemarksCode, Unescaped(oMed.Remarks), oMed.Dosage,
                                               sConsultType, oMed.UserCode)
                End If
            Next
            ' Returns True whenever the loop completes; an empty list changes nothing and still
            ' returns True.
            Return True
        End Function

        ''' <summary>
        ''' True when the item master (ITEM) has the medicine code.
        ''' </summary>
        Public Function CheckValidMedicine(ByVal sCode As String) As Boolean
            ' Nothing becomes "", and the result is True only when at least one ITEM row has
            ' exactly that code.
            Return DataAccess.ExecuteScalar("SELECT COUNT(*) FROM ITEM WHERE IT_CODE = @p0", sCode & "") > 0
        End Function

    End Class

End Namespace

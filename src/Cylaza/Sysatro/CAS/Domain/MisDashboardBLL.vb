Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Public Class MisDashboardBLL

        ''' <summary>
        ''' One row a report of the hospital's day, with the columns MisAPI reads: Id, Type, title,
        ''' unitSymbol, Value and, for the rows that carry more than one figure, Value1 to Value4.
        ''' visit: new and re visits (VISITDETL.VSC_VISITTYPE 'N' or 'R'); Revenue: OP and IP bill
        ''' amounts, cash and credit bill counts, discounts; PharmacyBills and LabBills: bills and
        ''' cancelled bills; Admissions.
        ''' </summary>
        Public Function GetLiveDashboard(ByVal sHospitalCode As String, ByVal dDate As Date) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT 1 AS ""Id"", 'visit' AS ""Type"", 'Visits' AS ""title"", '' AS ""unitSymbol"", " &
                "COUNT(*) FILTER (WHERE D.VSC_VISITTYPE = 'N') AS ""Value"", COUNT(*) FILTER (WHERE D.VSC_VISITTYPE = 'R') AS ""Value1"", " &
                "0 AS ""Value2"", 0 AS ""Value3"", 0 AS ""Value4"" " &
                "FROM VISITMAST M JOIN VISITDETL D ON D.VSC_SLNO = M.VSC_SLNO WHERE M.MH_CODE = @p0 AND M.VSD_DATE::date = @p1 AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                "UNION ALL SELECT 3, 'Revenue', 'Revenue', 'Rs', " &
                "COALESCE(SUM(BLN_AMOUNT) FILTER (WHERE BLC_TYPE = 'OP'), 0), COALESCE(SUM(BLN_AMOUNT) FILTER (WHERE BLC_TYPE = 'IP'), 0), " &
                "COUNT(*) FILTER (WHERE BLC_PAYMODE = 'C'), COUNT(*) FILTER (WHERE BLC_PAYMODE = 'R'), COALESCE(SUM(BLN_DISCOUNT), 0) " &
                "FROM BILLMAST WHERE MH_CODE = @p0 AND BLD_DATE::date = @p1 AND COALESCE(BLC_CANCEL, 'N') <> 'Y' " &
                "UNION ALL SELECT T.ID, T.BLC_TYPE, T.TITLE, '', COUNT(B.BLC_TYPE) FILTER (WHERE COALESCE(B.BLC_CANCEL, 'N') <> 'Y'), " &
                "COUNT(B.BLC_TYPE) FILTER (WHERE B.BLC_CANCEL = 'Y'), 0, 0, 0 " &
                "FROM (VALUES (8, 'PharmacyBills', 'PH', 'Pharmacy Bills'), (10, 'LabBills', 'LB', 'Lab Bills')) AS T (ID, BLC_TYPE, CODE, TITLE) " &
                "LEFT JOIN BILLMAST B ON B.BLC_TYPE = T.CODE AND B.MH_CODE = @p0 AND B.BLD_DATE::date = @p1 GROUP BY T.ID, T.BLC_TYPE, T.TITLE " &
                "UNION ALL SELECT 11, 'Admissions', 'Admissions', '', COUNT(*), 0, 0, 0, 0 " &
                "FROM IPADMISSION WHERE MH_CODE = @p0 AND IPD_DATE::date = @p1 ORDER BY 1, 2", sHospitalCode, dDate.Date)
        End Function

    End Class

End Namespace

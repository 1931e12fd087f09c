Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The accounts the FinanceAPI reads (companies, branches, ledgers, cost centres, books) and the
    ''' vouchers it posts. In the lists a company or branch code of 0 selects all; a page holds
    ''' iReturnCount rows, pages counted from 1.
    ''' </summary>
    Partial Public Class FinanceBLL

        ''' <summary>
        ''' Companies in code order. Each column is aliased to its own quoted name so the DataTable
        ''' keeps the upper-case names callers read, since PostgreSQL folds unquoted names to lower
        ''' case; every list below follows the same pattern.
        ''' </summary>
        Public Function GetCompanyList() As DataTable
            Return DataAccess.GetDataTable("SELECT CM_CODE AS ""CM_CODE"", CMC_NAME AS ""CMC_NAME"", CMC_SHORTNAME AS ""CMC_SHORTNAME"", " &
                                           "CMC_ADDRESS1 AS ""CMC_ADDRESS1"", CMC_ADDRESS2 AS ""CMC_ADDRESS2"", CMC_ADDRESS3 AS ""CMC_ADDRESS3"" " &
                                           "FROM FINCOMPANY ORDER BY CM_CODE")
        End Function

        ''' <summary>
        ''' Branches in code order, with the company's columns plus BRC_PHONE; this list is neither
        ''' paged nor filtered.
        ''' </summary>
        Public Function GetBranchList() As DataTable
            Return DataAccess.GetDataTable("SELECT BR_CODE AS ""BR_CODE"", BRC_NAME AS ""BRC_NAME"", BRC_SHORTNAME AS ""BRC_SHORTNAME"", " &
                                           "BRC_ADDRESS1 AS ""BRC_ADDRESS1"", BRC_ADDRESS2 AS ""BRC_ADDRESS2"", BRC_ADDRESS3 AS ""BRC_ADDRESS3"", " &
                                           "BRC_PHONE AS ""BRC_PHONE"" FROM FINBRANCH ORDER BY BR_CODE")
        End Function

        ''' <summary>
        ''' One page of ledgers ordered by LD_CODE, the paging worked out here as OFFSET
        ''' (iPageNumber - 1) * iReturnCount: with 20 rows a page, page 3 skips 40 rows and returns
        ''' rows 41 to 60. iPageNumber must be at least 1, as page 0 would ask for a negative
        ''' offset.
        ''' </summary>
        Public Function GetAccountList(ByVal iCompanyCode As Integer, ByVal iBranchCode As Integer, ByVal iReturnCount As Integer, ByVal iPageNumber As Integer) As DataTable
            ' A code of 0 makes its OR true for every row, so 0 and 0 list all ledgers; the
            ' company is matched through the ledger's branch, so a ledger whose BR_CODE has no
            ' FINBRANCH row is left out even then.
            Return DataAccess.GetDataTable("SELECT L.LD_CODE AS ""LD_CODE"", L.LDC_NAME AS ""LDC_NAME"", L.LDC_SHORTNAME AS ""LDC_SHORTNAME"", " &
                                           "L.LDN_TYPE AS ""LDN_TYPE"", L.BR_CODE AS ""BR_CODE"", L.LDC_COSTCENTRE AS ""LDC_COSTCENTRE"", " &
                                           "L.LDC_BLACKLISTED AS ""LDC_BLACKLISTED"", L.LDC_ACTIVE AS ""LDC_ACTIVE"" " &
                                           "FROM FINLEDGER L JOIN FINBRANCH B ON B.BR_CODE = L.BR_CODE " &
                                           "WHERE (@p0 = 0 OR B.CM_CODE = @p0) AND (@p1 = 0 OR L.BR_CODE = @p1) " &
                                           "ORDER BY L.LD_CODE LIMIT @p2 OFFSET @p3", iCompanyCode, iBranchCode, iReturnCount, (iPageNumber - 1) * iReturnCount)
        End Function

        ''' <summary>
        ''' Cost centres are paged and filtered exactly as GetAccountList does, by their branch and
        ''' that branch's company, ordered by CC_CODE.
        ''' </summary>
        Public Function GetCostCentreList(ByVal iCompanyCode As Integer, ByVal iBranchCode As Integer, ByVal iReturnCount As Integer, ByVal iPageNumber As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT C.CC_CODE AS ""CC_CODE"", C.CCC_NAME AS ""CCC_NAME"", C.CCC_SHORTNAME AS ""CCC_SHORTNAME"", " &
                                           "C.BR_CODE AS ""BR_CODE"", C.CCC_ACTIVE AS ""CCC_ACTIVE"" " &
                                           "FROM FINCOSTCENTRE C JOIN FINBRANCH B ON B.BR_CODE = C.BR_CODE " &
                                           "WHERE (@p0 = 0 OR B.CM_CODE = @p0) AND (@p1 = 0 OR C.BR_CODE = @p1) " &
                                           "ORDER BY C.CC_CODE LIMIT @p2 OFFSET @p3", iCompanyCode, iBranchCode, iReturnCount, (iPageNumber - 1) * iReturnCount)
        End Function

        ''' <summary>
        ''' LD_CODE, the book's own ledger, is 0 for a book without one.
        ''' </summary>
        Public Function GetBookList(ByVal iCompanyCode As Integer, ByVal iBranchCode As Integer, ByVal iReturnCount As Integer, ByVal iPageNumber As Integer) As DataTable
            ' Books are paged and filtered as ledgers are; COALESCE hands callers 0 instead of
            ' NULL for a book with no ledger.
            Return DataAccess.GetDataTable("SELECT K.BK_CODE AS ""BK_CODE"", K.BKC_NAME AS ""BKC_NAME"", K.BKC_SHORTNAME AS ""BKC_SHORTNAME"", " &
                                           "K.BKN_TYPE AS ""BKN_TYPE"", K.BR_CODE AS ""BR_CODE"", COALESCE(K.LD_CODE, 0) AS ""LD_CODE"", K.BKC_ACTIVE AS ""BKC_ACTIVE"" " &
                                           "FROM FINBOOK K JOIN FINBRANCH B ON B.BR_CODE = K.BR_CODE " &
                                           "WHERE (@p0 = 0 OR B.CM_CODE = @p0) AND (@p1 = 0 OR K.BR_CODE = @p1) " &
                                           "ORDER BY K.BK_CODE LIMIT @p2 OFFSET @p3", iCompanyCode, iBranchCode, iReturnCount, (iPageNumber - 1) * iReturnCount)
        End Function

        ''' <summary>
        ''' Saves the voucher and its lines in one statement and returns its key (VO_NO).
        ''' </summary>
        Public Function SaveVoucher(ByVal oVoucher As Voucher, ByVal dVoucherDate As Date) As Long
            ' Lines of Nothing become empty arrays below, so the header row is still inserted and
            ' gets its VO_NO, with no detail rows.
            Dim oLines As List(Of VoucherLine) = If(oVoucher.Lines, New List(Of VoucherLine))
            Return DataAccess.ExecuteScalar("WITH V AS (INSERT INTO FINVOUCHER (BK_CODE, VOD_DATE, VOC_NARRATION) VALUES (@p0, @p1, @p2) RETURNING VO_NO), " &
                                            "D AS (INSERT INTO FINVOUCHERDETL (VO_NO, VDN_LINE, LD_CODE, VDN_AMOUNT, VDC_DRCR, CC_CODE) " &
                                            "SELECT V.VO_NO, L.N, L.LD, L.AMT, L.DRCR, NULLIF(L.CC, 0) FROM V, " &
                                            "UNNEST(@p3, @p4, @p5, @p6) WITH ORDINALITY AS L(LD, AMT, DRCR, CC, N)) " &
                                            "SELECT VO_NO FROM V",
                                            oVoucher.BookCode, dVoucherDate.Date, oVoucher.Narration,
                                            oLines.Select(Function(l) l.LedgerCode).ToArray(), oLines.Select(Function(l) l.Amount).ToArray(),
                                            oLines.Select(Function(l) l.DebitCredit).ToArray(), oLines.Select(Function(l) l.CostCentreCode).ToArray())
        End Function

    End Class

End Namespace

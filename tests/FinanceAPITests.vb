''' <summary>
''' FinanceAPI (FinanceAPI/FinanceAPI.svc): the accounts system reads companies, branches, ledgers,
''' cost centres and books page by page, and posts vouchers.
''' </summary>
Public Class FinanceAPITests

    ''' <summary>
    ''' Base path of the service; each test appends an operation such as home/company_list or
    ''' voucher/add_voucher and posts to it.
    ''' </summary>
    Private Const Url As String = "/FinanceAPI/FinanceAPI.svc/v1/"

    ''' <summary>
    ''' Returns the generated CM_CODE. Every company gets the same short name and the address line
    ''' 'MG Road', which CompanyListHasEveryCompany reads back as Address1.
    ''' </summary>
    Private Shared Function NewCompany(name As String) As Integer
        Return Scalar("INSERT INTO FINCOMPANY (CMC_NAME, CMC_SHORTNAME, CMC_ADDRESS1) VALUES (@p0, 'CO', 'MG Road') RETURNING CM_CODE", name)
    End Function

    ''' <summary>
    ''' Returns the generated BR_CODE; the fixed phone '0484-111' is what BranchListHasEveryBranch
    ''' expects under Phone.
    ''' </summary>
    Private Shared Function NewBranch(company As Integer, name As String) As Integer
        Return Scalar("INSERT INTO FINBRANCH (CM_CODE, BRC_NAME, BRC_SHORTNAME, BRC_PHONE) VALUES (@p0, @p1, 'BR', '0484-111') RETURNING BR_CODE", company, name)
    End Function

    ''' <summary>
    ''' The type defaults to 5 when not given. Every ledger made here has LDC_COSTCENTRE 'Y', which
    ''' the account list reports as CostCentreRequired true.
    ''' </summary>
    Private Shared Function NewLedger(branch As Integer, name As String, Optional type As Integer = 5) As Long
        Return Scalar("INSERT INTO FINLEDGER (BR_CODE, LDC_NAME, LDN_TYPE, LDC_COSTCENTRE) VALUES (@p0, @p1, @p2, 'Y') RETURNING LD_CODE", branch, name, type)
    End Function

    ''' <summary>
    ''' NULLIF turns a ledger of 0 into NULL, so a book made without a ledger has no LD_CODE. The
    ''' book list then answers AccountCode 0 for it.
    ''' </summary>
    Private Shared Function NewBook(branch As Integer, name As String, Optional ledger As Long = 0) As Long
        Return Scalar("INSERT INTO FINBOOK (BR_CODE, BKC_NAME, BKN_TYPE, LD_CODE) VALUES (@p0, @p1, 0, NULLIF(@p2, 0)) RETURNING BK_CODE", branch, name, ledger)
    End Function

    ''' <summary>
    ''' Fails the test, with the whole answer as its message, unless success is true. It then
    ''' returns the Name of each element of data.&lt;list&gt; in the order the service sent them.
    ''' </summary>
    Private Shared Function Names(answer As JToken, list As String) As String()
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        Return answer("data")(list).Select(Function(x) x("Name").ToString()).ToArray()
    End Function

    <Fact>
    Public Sub CompanyListHasEveryCompany()
        ' The list answers every company in the database, including rows from other tests, so the
        ' test only requires its two new names to be a subset.
        Dim first = Unique("CO"), second = Unique("CO")
        NewCompany(first) : NewCompany(second)
        Dim answer = Json("POST", Url & "home/company_list")
        Assert.Subset(Names(answer, "Companies").ToHashSet(), {first, second}.ToHashSet())
        ' The company is found by name rather than by position, because other rows may come before
        ' it.
        Assert.Equal("MG Road", answer("data")("Companies").Children().First(Function(c As JToken) c("Name").ToString() = first)("Address1").ToString())
    End Sub

    <Fact>
    Public Sub BranchListHasEveryBranch()
        Dim company = NewCompany(Unique("CO")), first = Unique("BR"), second = Unique("BR")
        NewBranch(company, first) : NewBranch(company, second)
        Dim answer = Json("POST", Url & "home/branch_list")
        Assert.Subset(Names(answer, "Branches").ToHashSet(), {first, second}.ToHashSet())
        Assert.Equal("0484-111", answer("data")("Branches").Children().First(Function(c As JToken) c("Name").ToString() = first)("Phone").ToString())
    End Sub

    <Fact>
    Public Sub AccountListPagesTheBranchsLedgers()
        Dim company = NewCompany(Unique("CO")), branch = NewBranch(company, "Main"), other = NewBranch(company, "City")
        ' Ledgers are inserted in the order Cash, Bank, Power, and the paging checks below expect
        ' that order back. Power takes the default type 5, and City Cash belongs to the other
        ' branch.
        NewLedger(branch, "Cash", 0) : NewLedger(branch, "Bank", 1) : NewLedger(branch, "Power") : NewLedger(other, "City Cash", 0)
        ' Main has three ledgers. With ReturnCount 2, page 1 holds rows 1 and 2 (Cash, Bank) and
        ' page 2 holds row 3 (Power).
        Dim page1 = Json("POST", Url & "home/account_list", New With {.CompanyCode = company, .BranchCode = branch, .ReturnCount = 2, .PageNumber = 1})
        Assert.Equal({"Cash", "Bank"}, Names(page1, "Ledgers"))
        ' The second row is Bank, created with type 1.
        Assert.Equal(1, page1("data")("Ledgers")(1)("LedgerType").Value(Of Integer))
        Assert.True(page1("data")("Ledgers")(0)("CostCentreRequired").Value(Of Boolean))
        Assert.Equal({"Power"}, Names(Json("POST", Url & "home/account_list", New With {.CompanyCode = company, .BranchCode = branch, .ReturnCount = 2, .PageNumber = 2}), "Ledgers"))
        ' Without ReturnCount or PageNumber, the City branch answers only its own ledger, which
        ' shows that the branch filter applies.
        Assert.Equal({"City Cash"}, Names(Json("POST", Url & "home/account_list", New With {.CompanyCode = company, .BranchCode = other}), "Ledgers"))
    End Sub

    <Fact>
    Public Sub CostCentreListPagesTheBranchsCostCentres()
        Dim company = NewCompany(Unique("CO")), branch = NewBranch(company, "Main"), other = NewBranch(company, "City")
        ' @p0 is used three times, so Main gets three cost centres and City gets one. This mirrors
        ' the ledger paging case.
        Sql("INSERT INTO FINCOSTCENTRE (BR_CODE, CCC_NAME) VALUES (@p0, 'Radiology'), (@p0, 'Laboratory'), (@p0, 'Pharmacy'), (@p1, 'OP Clinic')", branch, other)
        Assert.Equal({"Radiology", "Laboratory"}, Names(Json("POST", Url & "home/costcentre_list", New With {.CompanyCode = company, .BranchCode = branch, .ReturnCount = 2, .PageNumber = 1}), "CostCentres"))
        Assert.Equal({"Pharmacy"}, Names(Json("POST", Url & "home/costcentre_list", New With {.CompanyCode = company, .BranchCode = branch, .ReturnCount = 2, .PageNumber = 2}), "CostCentres"))
        Assert.Equal({"OP Clinic"}, Names(Json("POST", Url & "home/costcentre_list", New With {.CompanyCode = company, .BranchCode = other}), "CostCentres"))
    End Sub

    <Fact>
    Public Sub BookListPagesTheBranchsBooksWithTheirAccounts()
        Dim company = NewCompany(Unique("CO")), branch = NewBranch(company, "Main"), other = NewBranch(company, "City")
        Dim cash = NewLedger(branch, "Cash", 0)
        ' Only Cash Book is linked to a ledger. The others pass none and are stored with a NULL
        ' LD_CODE.
        NewBook(branch, "Cash Book", cash) : NewBook(branch, "Bank Book") : NewBook(branch, "Journal") : NewBook(other, "City Cash Book")
        Dim page1 = Json("POST", Url & "home/book_list", New With {.CompanyCode = company, .BranchCode = branch, .ReturnCount = 2, .PageNumber = 1})
        Assert.Equal({"Cash Book", "Bank Book"}, Names(page1, "Books"))
        Assert.Equal(cash, page1("data")("Books")(0)("AccountCode").Value(Of Long))
        ' A book without a ledger answers AccountCode 0 rather than a missing value.
        Assert.Equal(0L, page1("data")("Books")(1)("AccountCode").Value(Of Long))
        Assert.Equal({"Journal"}, Names(Json("POST", Url & "home/book_list", New With {.CompanyCode = company, .BranchCode = branch, .ReturnCount = 2, .PageNumber = 2}), "Books"))
        Assert.Equal({"City Cash Book"}, Names(Json("POST", Url & "home/book_list", New With {.CompanyCode = company, .BranchCode = other}), "Books"))
    End Sub

    <Fact>
    Public Sub AddVoucherSavesItsLinesAndAnswersItsKey()
        Dim branch = NewBranch(NewCompany(Unique("CO")), "Main")
        Dim cash = NewLedger(branch, "Cash", 0), power = NewLedger(branch, "Power"), book = NewBook(branch, "Cash Book", cash)
        Dim costCentre As Long = Scalar("INSERT INTO FINCOSTCENTRE (BR_CODE, CCC_NAME) VALUES (@p0, 'Radiology') RETURNING CC_CODE", branch)
        ' The voucher date is sent as day/month/year text. The two lines are an equal debit and
        ' credit, and only the debit carries a cost centre.
        Dim answer = Json("POST", Url & "voucher/add_voucher", New With {.Vouchers = {New With {.BookCode = book, .VoucherDate = "14/12/2026", .Narration = "Power bill",
            .Lines = {New With {.LedgerCode = power, .Amount = 1250.5D, .DebitCredit = "D", .CostCentreCode = costCentre}, New With {.LedgerCode = cash, .Amount = 1250.5D, .DebitCredit = "C"}}}}})
        Assert.True(answer("success").Value(Of Boolean), answer.ToString())
        ' The voucher's key is read from data.Vouchers[0].VoucherNo and then used to find the
        ' stored rows.
        Dim voucherNo = answer("data")("Vouchers")(0)("VoucherNo").Value(Of Long)
        ' The day-first text sent above is stored as an ISO date, so the concatenation reads
        ' narration, a space, then year-month-day.
        Assert.Equal("Power bill 2026-12-14", CStr(Scalar("SELECT VOC_NARRATION || ' ' || VOD_DATE FROM FINVOUCHER WHERE VO_NO = @p0 AND BK_CODE = @p1", voucherNo, book)))
        ' string_agg ordered by VDN_LINE keeps the posted line order. The amount 1250.5 is shown
        ' as 1250.50. The credit line's NULL cost centre becomes '' through COALESCE, which is why
        ' the expected text ends in a space.
        Assert.Equal("D 1250.50 " & costCentre & ", C 1250.50 ", CStr(Scalar("SELECT string_agg(VDC_DRCR || ' ' || VDN_AMOUNT || ' ' || COALESCE(CC_CODE::text, ''), ', ' ORDER BY VDN_LINE) FROM FINVOUCHERDETL WHERE VO_NO = @p0", voucherNo)))
    End Sub

    <Fact>
    Public Sub ListsLeftUnpagedTakeFiftyRowsOfEveryBranchOfTheCompany()
        Dim company = NewCompany(Unique("CO")), branch = NewBranch(company, "Main"), other = NewBranch(company, "City")
        ' generate_series gives n = 1..55. Even n goes to Main (27 rows) and odd n goes to City
        ' (28 rows), for 55 ledgers in the company.
        Sql("INSERT INTO FINLEDGER (BR_CODE, LDC_NAME, LDN_TYPE) SELECT CASE WHEN n % 2 = 0 THEN @p0 ELSE @p1 END, 'L' || n, 5 FROM generate_series(1, 55) n", branch, other)
        ' With only CompanyCode, the list spans both branches and a page is 50 rows, so page 1
        ' holds 50 of the 55 ledgers.
        Assert.Equal(50, Names(Json("POST", Url & "home/account_list", New With {.CompanyCode = company}), "Ledgers").Length)
        ' Page 2 holds the remaining 55 − 50 = 5.
        Assert.Equal(5, Names(Json("POST", Url & "home/account_list", New With {.CompanyCode = company, .PageNumber = 2}), "Ledgers").Length)
    End Sub

    <Fact>
    Public Sub AddVoucherRefusesNoVouchersABadDateAndAnUnknownBook()
        Dim book = NewBook(NewBranch(NewCompany(Unique("CO")), "Main"), "Cash Book")
        ' An empty Vouchers array and, on the next call, no body at all are both refused with code
        ' 107.
        Dim none = Json("POST", Url & "voucher/add_voucher", New With {.Vouchers = New Object() {}})
        Assert.False(none("success").Value(Of Boolean))
        Assert.Equal(107, Code(none))
        Assert.Equal(107, Code(Json("POST", Url & "voucher/add_voucher")))
        ' An ISO date is refused with a message; only the day-first form used in the voucher test
        ' is accepted.
        Assert.Equal("Invalid voucher date", Json("POST", Url & "voucher/add_voucher", New With {.Vouchers = {New With {.BookCode = book, .VoucherDate = "2026-12-14"}}})("errorinfo")("message").ToString())
        ' An unknown book code (-1) ends in code 500 rather than a validation code.
        Assert.Equal(500, Code(Json("POST", Url & "voucher/add_voucher", New With {.Vouchers = {New With {.BookCode = -1L, .VoucherDate = "14/12/2026"}}})))
        ' None of the refused calls leaves a voucher row for the real book.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM FINVOUCHER WHERE BK_CODE = @p0", book))
    End Sub

End Class

''' <summary>BankInterfaceAPI (BankInterfaceAPI/BankInterfaceAPI.svc): the bank's alert of a credit to a patient.</summary>
Public Class BankInterfaceAPITests

    ''' <summary>
    ''' Every test posts to this one endpoint. The rows it books are then read back straight from
    ''' the database.
    ''' </summary>
    Private Const Url As String = "/BankInterfaceAPI/BankInterfaceAPI.svc/v1/GenericCorporateAlertData"

    ''' <summary>The bank payment that alerts of hospital VA are booked to, and its IP outlet.</summary>
    Private Shared Sub BankMaster()
        ' ON CONFLICT DO NOTHING lets every test call BankMaster and share these fixed rows across
        ' runs. Together they tie hospital VA to the bank code BKVA, the transaction type NEFT,
        ' the pay type Q and the IP outlet VAIP, which the first test expects on the advance.
        Sql("INSERT INTO BANKPAYMENT (BP_CODE, BKC_CODE, BPC_TRANSTYPE) VALUES ('BPVA', 'BKVA', 'NEFT') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO PAYMENTGATEWAY (PGC_CODE, MH_CODE, BP_CODE, PGC_PAYTYPE) VALUES ('LAKEADVANCE', 'VA', 'BPVA', 'Q') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, MH_CODE, OUC_TYPE) VALUES ('VAIP', 'IP counter', 'VA', 'IP') ON CONFLICT DO NOTHING")
    End Sub

    ''' <summary>
    ''' The keys hold spaces, so the request is a dictionary rather than an anonymous type. The
    ''' fixed default date lets a test assert the booked date exactly, and an empty date is passed
    ''' on as it is.
    ''' </summary>
    Private Shared Function AlertRequest(sequence As String, benef As String, amount As Double, Optional transactionDate As String = "2024-05-10 18:20") As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"Alert Sequence No", sequence}, {"BenefDetails2", benef}, {"Accountnumber", "5001"}, {"DebitCredit", "C"}, {"Amount", amount},
            {"Cheque No", "CH1"}, {"User Reference Number", "UTR" & sequence}, {"Transaction Description", "NEFT credit"}, {"Transaction Date", transactionDate}}
    End Function

    ''' <summary>
    ''' Json already asserts a successful HTTP status, so a refused alert shows only in errorCode
    ''' and errorMessage of the response part returned here.
    ''' </summary>
    Private Shared Function Alert(ParamArray requests As Dictionary(Of String, Object)()) As JToken
        Return Json("POST", Url, New With {.GenericCorporateAlertRequest = requests})("GenericCorporateAlertResponse")
    End Function

    Private Shared Function Alert(sequence As String, benef As String, amount As Double) As JToken
        Return Alert(AlertRequest(sequence, benef, amount))
    End Function

    ''' <summary>
    ''' Draws a random nine-digit number from 100000000 to 999999998. The test at 340 expects an
    ''' alert for "VAPTNO123456789" to be saved under PT_NO "0123456789", with a zero put in front.
    ''' </summary>
    Private Shared Function NewPatientNo() As String
        Return New Random().Next(100000000, 999999999).ToString()
    End Function

    <Fact>
    Public Sub CreditIsSavedAndBookedAsThePatientsAdvance()
        BankMaster()
        Dim sequence = Unique("S"), number = NewPatientNo()
        Dim answer = Alert(sequence, "VAPTNO" & number, 1500)
        Assert.Equal("0", answer("errorCode").ToString())
        Assert.Equal("Success", answer("errorMessage").ToString())
        Assert.Equal(sequence, answer("domainReferenceNo").ToString())
        Dim key = CStr(Scalar("SELECT OPC_KEY FROM ONLINEPAYMENT WHERE OPC_TRANSID = @p0 AND PT_NO = @p1 AND OPN_AMOUNT = 1500", sequence, "0" & number))
        ' The expected fields come in order: the outlet, bank code and transaction type from the
        ' master rows, the pay type Q, the amount 1500 as 1500.00, then the request's default
        ' date.
        Assert.Equal("VAIP|BKVA|NEFT|Q|1500.00|2024-05-10 18:20",
                     CStr(Scalar("SELECT CONCAT_WS('|', OU_CODE, BKC_CODE, OPC_BANKTRANSTYPE, OPC_ADVTYPE, OPN_TOTAMT, TO_CHAR(OPD_DATE, 'YYYY-MM-DD HH24:MI')) FROM OPADVANCE WHERE OPC_KEY = @p0", key)))
    End Sub

    <Fact>
    Public Sub ASecondAlertOfTheSameCreditIsADuplicate()
        BankMaster()
        Dim sequence = Unique("S"), benef = "VAPTNO" & NewPatientNo()
        Assert.Equal("Success", Alert(sequence, benef, 700)("errorMessage").ToString())
        Dim again = Alert(sequence, benef, 700)
        Assert.Equal("0", again("errorCode").ToString())
        Assert.Equal("Duplicate", again("errorMessage").ToString())
        ' COUNT(*) gives a bigint, which Scalar returns as a Long, hence 1L. Exactly one advance
        ' shows the repeated alert booked nothing more.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM OPADVANCE A JOIN ONLINEPAYMENT P ON P.OPC_KEY = A.OPC_KEY WHERE P.OPC_TRANSID = @p0", sequence))
    End Sub

    <Fact>
    Public Sub EachAlertOfARequestGetsItsOwnPaymentAndAdvance()
        BankMaster()
        Dim first = Unique("S"), second = Unique("S"), firstNo = NewPatientNo(), secondNo = NewPatientNo()
        ' The second alert has an empty transaction date, and the expected row carries today's
        ' date for it. STRING_AGG is ordered by amount, so the 100 row comes before the 200 row.
        Dim answer = Alert(AlertRequest(first, "VAPTNO" & firstNo, 100), AlertRequest(second, "VAPTNO" & secondNo, 200, ""))
        Assert.Equal("Success", answer("errorMessage").ToString())
        Assert.Equal(first & "|0" & firstNo & "|100.00|2024-05-10," & second & "|0" & secondNo & "|200.00|" & Date.Today.ToString("yyyy-MM-dd"),
                     CStr(Scalar("SELECT STRING_AGG(CONCAT_WS('|', P.OPC_TRANSID, P.PT_NO, A.OPN_TOTAMT, TO_CHAR(A.OPD_DATE, 'YYYY-MM-DD')), ',' ORDER BY A.OPN_TOTAMT) " &
                                 "FROM OPADVANCE A JOIN ONLINEPAYMENT P ON P.OPC_KEY = A.OPC_KEY WHERE P.OPC_TRANSID IN (@p0, @p1)", first, second)))
        ' Repeating only the first alert of the two-alert request is still caught as a duplicate.
        Assert.Equal("Duplicate", Alert(first, "VAPTNO" & firstNo, 100)("errorMessage").ToString())
    End Sub

    <Fact>
    Public Sub AnAlertWithoutBeneficiaryOrAmountIsRejected()
        BankMaster()
        Dim sequence = Unique("S")
        ' Both rejected calls reuse one sequence, so the count of zero shows neither an empty
        ' beneficiary nor a zero amount left an ONLINEPAYMENT row.
        Assert.Equal("Technical Reject", Alert(sequence, "", 700)("errorMessage").ToString())
        Assert.Equal("1", Alert(sequence, "VAPTNO" & NewPatientNo(), 0)("errorCode").ToString())
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM ONLINEPAYMENT WHERE OPC_TRANSID = @p0", sequence))
    End Sub

End Class

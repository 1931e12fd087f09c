Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class BillingBLL

        ''' <summary>
        ''' The bill sBillNo of the patient sPatientNo made out to the mobile number sMobileNo:
        ''' MH_CODE, BMC_SLNO, BMC_MOBILENO, PTC_NAME. No row when any of the three does not match.
        ''' </summary>
        Public Function GetPatientDetailsFromBillno(ByVal sPatientNo As String, ByVal sBillNo As String, ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.MH_CODE AS ""MH_CODE"", B.BL_SLNO AS ""BMC_SLNO"", B.BLC_MOBILENO AS ""BMC_MOBILENO"", " &
                                           "COALESCE(B.BLC_PTNAME, P.PTC_PTNAME) AS ""PTC_NAME"" FROM BILLMAST B LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO " &
                                           "WHERE B.PT_NO = @p0 AND B.BLC_BILLNO = @p1 AND B.BLC_MOBILENO = @p2 AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y'",
                                           sPatientNo & "", sBillNo & "", sMobileNo & "")
        End Function

        ''' <summary>
        ''' The hospital's default billing doctor and user: MHC_BILL_DEFDOCODE, MHC_LP_DEFUSCODE.
        ''' </summary>
        Public Function GetDefaultDoctor(ByVal sMhCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT MHC_BILL_DEFDOCODE AS ""MHC_BILL_DEFDOCODE"", MHC_LP_DEFUSCODE AS ""MHC_LP_DEFUSCODE"" FROM MULTIHOSPITAL WHERE MH_CODE = @p0", sMhCode)
        End Function

        ''' <summary>
        ''' The code of the procedure with the name (any case), of the modality and outlet when
        ''' given; "" when there is none.
        ''' </summary>
        Public Function GetValidProcedure(ByVal sProcedure As String, ByVal sMhCode As String, ByVal sModality As String, ByVal sOutlet As String, ByVal sUserCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT PD_CODE FROM PROCEDUREMAST WHERE UPPER(PDC_DESC) = UPPER(@p0) AND (@p1 = '' OR PDC_MODALITY = @p1) " &
                                            "AND (@p2 = '' OR OU_CODE = @p2) ORDER BY PD_CODE LIMIT 1", sProcedure, If(sModality, ""), If(sOutlet, "")) & ""
        End Function

        ''' <summary>
        ''' Saves a new bill with its items (those not removed) under a new serial and bill number;
        ''' returns "serial|bill number".
        ''' </summary>
        Public Function SaveBilling(ByVal oBill As BillingDto, ByVal oItems As List(Of BillingDto), ByVal oReceipts As Object, ByVal s1 As String, ByVal s2 As String,
                                    ByVal s3 As String, ByVal s4 As String, ByVal s5 As String, ByVal s6 As String, ByVal s7 As String) As String
            Dim sSlno As String = DataAccess.ExecuteScalar("SELECT nextval('BILLMAST_SEQ')") & ""
            Dim sBillNo As String = oBill.billType & sSlno.PadLeft(8, "0"c)
            Dim dTotal As Double = 0, dDiscount As Double = 0
            For Each oItem As BillingDto In oItems.Where(Function(i) Not i.IsRemoved)
                DataAccess.ExecuteNonQuery("INSERT INTO BILLDETL (BMC_SLNO, BMC_CNT, PD_CODE, DO_CODE, BDC_PRODESC, BDN_QTY, BDN_RATE, BDN_AMOUNT, BDN_DISCAMT, BDN_DISCPER, " &
                                           "OU_CODE, US_CODE, BDC_ACCESSIONNO, BDC_REMARKS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)",
                                           sSlno, oItem.BMCCNT, oItem.procedureCode, oItem.Do_Code, oItem.BDC_PRODESC, oItem.quantity, oItem.actualRate, oItem.NetAmount,
                                           oItem.DiscAmount, oItem.DiscPerc, oItem.OuCode, oItem.UserCode, oItem.AccessionNo, oItem.prRemark)
                dTotal += oItem.NetAmount
                dDiscount += oItem.DiscAmount
            Next
            DataAccess.ExecuteNonQuery("INSERT INTO BILLMAST (BL_SLNO, BLC_BILLNO, MH_CODE, BLD_DATE, BLC_PAYMODE, BLC_BILLMODE, BLN_AMOUNT, BLN_DISCOUNT, PT_NO, BLC_PTNAME, SA_CODE, " &
                                       "DO_CODE, OU_CODE, CN_CODE, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, PTC_SEX, BLC_MLC, BLC_REMARKS, US_CODE) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20)",
                                       sSlno, sBillNo, oBill.MH_Code, oBill.BillDate, oBill.billType, oBill.billMode, dTotal, dDiscount, oBill.PatientNo, oBill.PatientName,
                                       oBill.sa_Code, oBill.Do_Code, oBill.OuCode, oBill.Cn_Code, oBill.Ptn_YearAge, oBill.Ptn_MonthAge, oBill.Ptn_DayAge, oBill.Ptc_Sex,
                                       oBill.MLC.ToString(), oBill.remarks, oBill.UserCode)
            Return sSlno & "|" & sBillNo
        End Function

        ''' <summary>
        ''' True when the procedure master has the code.
        ''' </summary>
        Public Function CheckValidProcedure(ByVal sCode As String) As Boolean
            Return DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PROCEDUREMAST WHERE PD_CODE = @p0", sCode & "") > 0
        End Function

        Private Const InvoiceSelect As String =
            "SELECT B.PT_NO AS ""pt_no"", P.PTC_PTNAME AS ""ptc_ptname"", COALESCE(B.BLC_BILLNO, B.BL_SLNO) AS ""billno"", B.BLD_DATE AS ""billdate"", " &
            "COALESCE(B.IP_NO, B.VSC_SLNO) AS ""visitNo"", B.BLC_TYPE AS ""TYPE"", C.DOC_NAME AS ""DOC_NAME"", S.SPC_DESC AS ""spc_desc"", " &
            "COALESCE(D.BDC_PRODESC, R.PDC_DESC) AS ""PCC_DESC"", D.BDN_AMOUNT AS ""GROSSAMT"", D.BDN_TAXAMT AS ""TAXAMT"", D.BDN_DISCAMT AS ""DISCOUNT"" " &
            "FROM BILLMAST B JOIN BILLDETL D ON D.BMC_SLNO = B.BL_SLNO JOIN PATIENT P ON P.PT_NO = B.PT_NO JOIN PROVIDER V ON V.PRC_CODE = P.PTC_PROVIDER " &
            "LEFT JOIN PROCEDUREMAST R ON R.PD_CODE = D.PD_CODE LEFT JOIN DOCTOR C ON C.DO_CODE = COALESCE(D.DO_CODE, B.DO_CODE) LEFT JOIN SPECIALITY S ON S.SP_CODE = C.SP_CODE " &
            "WHERE B.BLD_DATE::date BETWEEN @p0::date AND @p1::date AND B.MH_CODE = @p2 AND V.PRC_NAME = @p3 "

        ''' <summary>
        ''' The items of the hospital's bills between the two days for the patients an outside
        ''' provider (PROVIDER, by name) registered, cancelled or not as sCancelled says (Y/N).
        ''' </summary>
        Public Function GetSalesInvoce(ByVal dFrom As Date, ByVal dTo As Date, ByVal sMhCode As String, ByVal sProvider As String, ByVal sCancelled As String) As DataTable
            Return DataAccess.GetDataTable(InvoiceSelect & "AND COALESCE(B.BLC_CANCEL, 'N') = @p4 ORDER BY B.BLD_DATE, B.BL_SLNO, D.BMC_CNT", dFrom, dTo, sMhCode, sProvider, sCancelled)
        End Function

        ''' <summary>
        ''' The same for the bills that were cancelled (refunded).
        ''' </summary>
        Public Function GetSalesInvoceRefund(ByVal dFrom As Date, ByVal dTo As Date, ByVal sMhCode As String, ByVal sProvider As String) As DataTable
            Return GetSalesInvoce(dFrom, dTo, sMhCode, sProvider, "Y")
        End Function

        ''' <summary>
        ''' The tests that have a result on the lab bill sBillNo of that day at the hospital, of
        ''' the patient sPatientNo (or, without a number, of the patient named sPatientName, any
        ''' case): PD_CODE, BMC_SLNO (the bill's serial).
        ''' </summary>
        Public Function GetLabBillDetails(ByVal sBillNo As String, ByVal dBillDate As Date, ByVal sPatientNo As String, ByVal sPatientName As String,
                                          ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT R.PD_CODE AS ""PD_CODE"", B.BL_SLNO AS ""BMC_SLNO"" FROM LABRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BMC_SLNO " &
                                           "LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO WHERE B.BLC_BILLNO = @p0 AND B.BLD_DATE::date = @p1::date AND B.MH_CODE = @p4 " &
                                           "AND B.BLC_TYPE = 'LB' AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' AND R.TSC_RESULT IS NOT NULL " &
                                           "AND (CASE WHEN @p2 <> '' THEN B.PT_NO = @p2 ELSE UPPER(TRIM(COALESCE(B.BLC_PTNAME, P.PTC_PTNAME))) = UPPER(TRIM(@p3)) END) " &
                                           "ORDER BY R.LR_SLNO", (sBillNo & "").Trim, dBillDate.Date, (sPatientNo & "").Trim, sPatientName & "", (sHospitalCode & "").Trim)
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Patients' advances (OPADVANCE).
    ''' </summary>
    Partial Public Class OPAdvanceBLL

        ''' <summary>
        ''' The month the hospital's financial year starts in (HOSPITAL.HON_FMONTH).
        ''' </summary>
        Public Function GetHON_FMONTH() As Integer
            ' Reads the HOSPITAL row with the lowest HO_CODE. Val turns the text into a number, so
            ' a missing row or null gives 0 and "4" gives 4.
            Return Val(DataAccess.ExecuteScalar("SELECT HON_FMONTH FROM HOSPITAL ORDER BY HO_CODE LIMIT 1") & "")
        End Function

        ''' <summary>
        ''' Saves the advance (mode "S") with a new number and logs the entry in APPLOG; returns the
        ''' advance number.
        ''' </summary>
        Public Function SaveAdvanceEntry(ByVal oDto As OPAdvanceDto, ByVal oLog As ApplogDto, ByVal sMode As String) As String
            ' The 30 values bind by position to @p0..@p29, so the column list and the argument
            ' list must stay in the same order. RETURNING hands back the OPN_ADVNO the database
            ' assigned, and & "" makes it text.
            Dim sAdvNo As String = DataAccess.ExecuteScalar(
                "INSERT INTO OPADVANCE (OPC_KEY, PT_NO, IP_NO, MH_CODE, OU_CODE, OPD_DATE, OPC_FINYEAR, OPC_ADVTYPE, OPC_DESC, OPN_CASHAMT, OPN_CHEQAMT, " &
                "OPN_CARDAMT, OPN_TOTAMT, OPC_CHEQNO, OPD_CHEQDATE, OPC_CHQREF, BKC_CODE, BP_CODE, OPC_BANKTRANSTYPE, US_CODE, OPN_SETTLED, CN_CODE, BL_CODE, " &
                "OPC_OP, OPC_IP, OPC_BILL, OPC_PHARM, OPC_IPCNCODE, OPC_BLCNCODE, OPC_PHCNCODE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, " &
                "@p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, @p18, @p19, @p20, @p21, @p22, @p23, @p24, @p25, @p26, @p27, @p28, @p29) RETURNING OPN_ADVNO",
                oDto.OnlinePaymentKey, oDto.PT_NO, oDto.Ip_No, oDto.MH_CODE, oDto.OU_CODE, oDto.AdvDate, oDto.FinYear, oDto.AdvType, oDto.AdvDescription,
                oDto.CashAmount, oDto.CheqAmount, oDto.CardAmount, oDto.TotAdvAmount, oDto.CheqNo, oDto.CheqDate, oDto.Chqref, oDto.Bkc_Code, oDto.Bp_Code,
                oDto.Opc_Banktranstype, oDto.US_CODE, oDto.ARD_SETTLED, oDto.CN_CODE, oDto.BL_CODE, oDto.OPC_OP, oDto.OPC_IP, oDto.OPC_BILL, oDto.OPC_PHARM,
                oDto.OPC_IPCNCODE, oDto.OPC_BLCNCODE, oDto.OPC_PHCNCODE) & ""
            ' The log row can only be written after the insert, because its description carries
            ' the new number, for example "OP Advance 1052". sMode is stored as given.
            DataAccess.ExecuteNonQuery("INSERT INTO APPLOG (APC_MACHINE, APC_MODULEFROM, APC_MODE, APC_DESC, US_CODE) VALUES (@p0, @p1, @p2, @p3, @p4)",
                                       oLog.APC_MACHINE, oLog.APC_MODULEFROM, sMode, "OP Advance " & sAdvNo, oDto.US_CODE)
            Return sAdvNo
        End Function

    End Class

End Namespace

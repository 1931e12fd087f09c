Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' Online payments (ONLINEPAYMENT) and the bank payment each gateway code books them to.
    ''' </summary>
    Partial Public Class OnlinePaymentBLL

        ''' <summary>
        ''' The bank payment of a gateway code in a hospital: BKC_CODE, BP_CODE, PGC_PAYTYPE,
        ''' BPC_TRANSTYPE.
        ''' </summary>
        Public Function GetBankDetails(ByVal sGatewayCode As String, ByVal sMhCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.BKC_CODE AS ""BKC_CODE"", G.BP_CODE AS ""BP_CODE"", G.PGC_PAYTYPE AS ""PGC_PAYTYPE"", " &
                                           "B.BPC_TRANSTYPE AS ""BPC_TRANSTYPE"" FROM PAYMENTGATEWAY G LEFT JOIN BANKPAYMENT B ON B.BP_CODE = G.BP_CODE " &
                                           "WHERE G.PGC_CODE = @p0 AND G.MH_CODE = @p1", sGatewayCode, sMhCode)
        End Function

        ''' <summary>
        ''' How many payments of the patient already carry the transaction id.
        ''' </summary>
        Public Function CheckDuplicatePayment(ByVal sTransactionId As String, ByVal sPtNo As String) As Integer
            Return CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM ONLINEPAYMENT WHERE OPC_TRANSID = @p0 AND PT_NO = @p1", sTransactionId, sPtNo))
        End Function

        ''' <summary>
        ''' A payment without a key is inserted under a new key; one with a key is written over.
        ''' </summary>
        Public Function SavePayment(ByVal oDto As OnlinePaymentDto) As OnlinePaymentDto
            Dim values As Object() = {oDto.PortalUser, oDto.PtNo, oDto.IpNo, oDto.TransactionType, oDto.TransactionID, oDto.TransactionInfo,
                                      oDto.MultiHospitalCode, oDto.Amount, oDto.UserCode, oDto.TransactionFrom, oDto.OpcKey}
            If String.IsNullOrEmpty(oDto.OpcKey) Then
                values(10) = Guid.NewGuid().ToString("N").ToUpper()
                DataAccess.ExecuteNonQuery("INSERT INTO ONLINEPAYMENT (PUN_SLNO, PT_NO, IP_NO, OPC_TRANSTYPE, OPC_TRANSID, OPC_TRANSINFO, MH_CODE, OPN_AMOUNT, " &
                                           "US_CODE, OPC_TRANSFROM, OPC_KEY) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10)", values)
                oDto.OpcKey = values(10)
            Else
                DataAccess.ExecuteNonQuery("UPDATE ONLINEPAYMENT SET PUN_SLNO = @p0, PT_NO = @p1, IP_NO = @p2, OPC_TRANSTYPE = @p3, OPC_TRANSID = @p4, " &
                                           "OPC_TRANSINFO = @p5, MH_CODE = @p6, OPN_AMOUNT = @p7, US_CODE = @p8, OPC_TRANSFROM = @p9 WHERE OPC_KEY = @p10", values)
            End If
            Return oDto
        End Function

    End Class

End Namespace

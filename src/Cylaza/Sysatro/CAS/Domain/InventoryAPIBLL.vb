Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Public Class InventoryAPIBLL

        ''' <summary>
        ''' 1 when the user token was given to a user of the app whose token the app token is, else 0.
        ''' </summary>
        Public Function ValidateUser(ByVal sUserToken As String, ByVal sAppToken As String) As Integer
            Return If(CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM APPTOKEN A JOIN USERTOKEN U ON U.UT_APPID = A.AT_APPID " &
                                                    "WHERE A.AT_TOKEN = @p0 AND U.UT_TOKEN = @p1", sAppToken & "", sUserToken & "")) > 0, 1, 0)
        End Function

        ''' <summary>
        ''' The asset items received (GRN) by the hospital between the two dates, given as
        ''' dd/MM/yyyy.
        ''' </summary>
        Public Function GetGRNAssetItemsList(ByVal sFromDate As String, ByVal sToDate As String, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT TO_CHAR(M.PUD_BILLDATE, 'DD/MM/YYYY') AS ""PUD_BILLDATE"", C.MCC_DESC AS ""MCC_DESC"", I.MC_CODE AS ""MC_CODE"", " &
                "D.IT_CODE AS ""IT_CODE"", I.ITC_DESC AS ""ITC_DESC"", D.PDN_QTY AS ""PDN_QTY"", D.PDN_RATE AS ""PDN_RATE"", " &
                "D.PDN_TAXAMT AS ""PDN_TAXAMT"", D.TX_CODE AS ""TX_CODE"", T.TXC_DESC AS ""TXC_DESC"", M.PUN_AMOUNT AS ""PUN_AMOUNT"" " &
                "FROM PURCHASEMAST M JOIN PURCHASEDETL D ON D.PU_SLNO = M.PU_SLNO JOIN ITEM I ON I.IT_CODE = D.IT_CODE " &
                "LEFT JOIN MAINCATEGORY C ON C.MC_CODE = I.MC_CODE LEFT JOIN TAX T ON T.TX_CODE = D.TX_CODE " &
                "WHERE I.ITC_ASSET = 'Y' AND M.MH_CODE = @p2 AND M.PUD_BILLDATE::date BETWEEN TO_DATE(@p0, 'DD/MM/YYYY') AND TO_DATE(@p1, 'DD/MM/YYYY') " &
                "ORDER BY M.PUD_BILLDATE, M.PU_SLNO", sFromDate, sToDate, sHospitalCode)
        End Function

    End Class

End Namespace

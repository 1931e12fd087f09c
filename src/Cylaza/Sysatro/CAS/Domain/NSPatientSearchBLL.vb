Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The discount limits of credit patients (DISCOUNTLIMIT: limit, used, valid up to).</summary>
    Partial Public Class NSPatientSearchBLL

        ''' <summary>The discount the patient may still get, as text; "0" when he has no limit.</summary>
        Public Function GetAvailableDIscountBalance(ByVal sPatientId As String) As String
            Dim o As Object = DataAccess.ExecuteScalar("SELECT DLN_LIMIT - COALESCE(DLN_USED, 0) FROM DISCOUNTLIMIT WHERE PT_NO = @p0", sPatientId & "")
            Return If(o Is Nothing OrElse IsDBNull(o), "0", CDbl(o).ToString())
        End Function

        ''' <summary>
        ''' Checks a discount against the patient's balance (with dPrevious given back first):
        ''' "-1" when the limit is used up, "-2" when it is past its date, else the discount when it
        ''' fits, or the most that can be given.
        ''' </summary>
        Public Function PatientWiseDiscCheck(ByVal sPatientId As String, ByVal dPrevious As Double, ByVal dDiscount As Double) As String
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT DLN_LIMIT - COALESCE(DLN_USED, 0) AS BAL, DLD_TODATE FROM DISCOUNTLIMIT WHERE PT_NO = @p0", sPatientId & "")
            If dt.Rows.Count = 0 Then Return "-1"
            If Not IsDBNull(dt.Rows(0)("DLD_TODATE")) AndAlso CDate(dt.Rows(0)("DLD_TODATE")).Date < Date.Today Then Return "-2"
            Dim dBalance As Double = CDbl(dt.Rows(0)("BAL")) + dPrevious
            If dBalance <= 0 Then Return "-1"
            Return Math.Min(dBalance, dDiscount).ToString()
        End Function

        ''' <summary>Takes a discount from (or, negative, gives it back to) the patient's balance.</summary>
        Friend Shared Sub UseDiscount(ByVal sPatientId As String, ByVal dAmount As Double)
            DataAccess.ExecuteNonQuery("UPDATE DISCOUNTLIMIT SET DLN_USED = COALESCE(DLN_USED, 0) + @p1 WHERE PT_NO = @p0", sPatientId, dAmount)
        End Sub

    End Class

End Namespace

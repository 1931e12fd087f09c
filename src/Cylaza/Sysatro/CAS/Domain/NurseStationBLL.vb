Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class NurseStationBLL

        ''' <summary>The settings of the nursing station of an outlet (NURSESTATION.OU_CODE).</summary>
        Public Function GetNurseParam(ByVal sOutletCode As String) As NurseStationDto
            ' LIMIT 1 without ORDER BY picks an arbitrary row if the outlet has several. The & ""
            ' makes a Nothing outlet code bind as "".
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT NSC_BLOCKBILLAFTERVERIFY, NSC_BLOCKZEROSTOCK FROM NURSESTATION WHERE OU_CODE = @p0 LIMIT 1", sOutletCode & "")
            Dim oDto As New NurseStationDto
            ' With no row, both flags keep whatever the new DTO holds. Only an exact "Y" sets a
            ' flag, so null, "N" or "y" all give False.
            If dt.Rows.Count > 0 Then
                oDto.BlockBillAfterverify = (dt.Rows(0)(0) & "") = "Y"
                oDto.BLOCKZEROSTOCKMEDICINE = (dt.Rows(0)(1) & "") = "Y"
            End If
            Return oDto
        End Function

    End Class

End Namespace

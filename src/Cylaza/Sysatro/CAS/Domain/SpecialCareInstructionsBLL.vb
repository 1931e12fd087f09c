Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The special care instructions given on in-patients (SPECIALCAREREQ), each of an item of SPECIALCAREITEM.</summary>
    Partial Public Class SpecialCareInstructionsBLL

        ''' <summary>The instructions (not cancelled) on the IP number, with the nurse's marking.</summary>
        Public Function GetSpecialCareRequest(ByVal oDto As SpecialCareInstructionsDto) As DataTable
            ' Only instructions whose cancel flag is 'N' or NULL are returned. The LEFT JOIN keeps
            ' an instruction whose item code has no SPECIALCAREITEM row, with a NULL SccDesc. The
            ' mark date comes back as 12-hour text, not as a date. Appending "" to IpNo binds an
            ' empty string instead of Nothing.
            Return DataAccess.GetDataTable("SELECT R.SCC_SLNO AS ""SccSlno"", R.SC_CODE AS ""ScnCode"", I.SCC_DESC AS ""SccDesc"", R.SCC_REMARK AS ""SccRemark"", R.SCC_NMARK AS ""NMARK"", " &
                                           "to_char(R.SCD_MARKDATE, 'DD/MM/YYYY HH12:MI AM') AS ""MarkDate"", R.SCC_NURREMARK AS ""NURREMARK"" FROM SPECIALCAREREQ R " &
                                           "LEFT JOIN SPECIALCAREITEM I ON I.SC_CODE = R.SC_CODE WHERE R.IP_NO = @p0 AND COALESCE(R.SCC_CANCEL, 'N') = 'N' ORDER BY R.SCC_SLNO", oDto.IpNo & "")
        End Function

        ''' <summary>Adds each instruction that is not cancelled.</summary>
        Public Function InsertSpecialCareRequest(ByVal lstDto As List(Of SpecialCareInstructionsDto)) As Boolean
            ' Each Insert opens its own connection and no transaction is shown. If one insert
            ' throws, the rows already inserted stay saved, and the exception leaves the method
            ' before it can return True.
            For Each oDto As SpecialCareInstructionsDto In lstDto
                If Not oDto.Cancel Then Insert(oDto)
            Next
            Return True
        End Function

        ''' <summary>A saved instruction is cancelled or gets its remark; an unsaved one is added.</summary>
        Public Function UpdateSpecialCareRequest(ByVal lstDto As List(Of SpecialCareInstructionsDto)) As Boolean
            For Each oDto As SpecialCareInstructionsDto In lstDto
                If oDto.IsSaved Then
                    ' Values bind by position: serial to @p0, IP number to @p1, the Y/N cancel
                    ' flag to @p2, remark to @p3, user to @p4. Val reads the serial text, so "12"
                    ' gives 12 and empty or non-numeric text gives 0. The remark is overwritten
                    ' even when the row is being cancelled.
                    DataAccess.ExecuteNonQuery("UPDATE SPECIALCAREREQ SET SCC_CANCEL = @p2, SCC_REMARK = @p3, US_CODE = @p4 WHERE SCC_SLNO = @p0 AND IP_NO = @p1",
                                               CInt(Val(oDto.SccSlNo & "")), oDto.IpNo, If(oDto.Cancel, "Y", "N"), oDto.SccRemark, oDto.UserCode)
                ElseIf Not oDto.Cancel Then
                    ' An unsaved row that is already marked cancelled is dropped and never
                    ' written.
                    Insert(oDto)
                End If
            Next
            Return True
        End Function

        Private Sub Insert(ByVal oDto As SpecialCareInstructionsDto)
            ' SCC_SLNO is not in the column list, and SCD_DATE takes the database server's now(),
            ' not the caller's clock.
            DataAccess.ExecuteNonQuery("INSERT INTO SPECIALCAREREQ (IP_NO, DO_CODE, MH_CODE, SC_CODE, SCC_REMARK, US_CODE, SCD_DATE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, now())",
                                       oDto.IpNo, oDto.DoCode, oDto.MultiHospitalCode, oDto.ScnCode, oDto.SccRemark, oDto.UserCode)
        End Sub

    End Class

End Namespace

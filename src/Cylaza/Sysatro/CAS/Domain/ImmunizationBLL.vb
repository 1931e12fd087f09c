Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The immunization schedule (IMMUNIZATION) and the vaccinations given (PATIENTIMMUNIZATION).
    ''' </summary>
    Partial Public Class ImmunizationBLL

        ''' <summary>
        ''' The patient's schedule of the category sType (every category when empty), the optional
        ''' vaccinations too when bOptional: AGE, VACCINATION, NO_DAYS, END_NODAYS, IMM_SLNO,
        ''' ImmGroup, VACC_TYPE, SORTORDER, given_date, given_remarks, NURSE_REMARKS, and Due_DATE,
        ''' END_DueDATE (dd/MM/yyyy: his birth date plus the days). bGivenOnly gives only the
        ''' vaccinations given. The last two arguments are not used by any caller (both pass "").
        ''' </summary>
        Public Function LoadImmunization(ByVal sPatientNo As String, ByVal sType As String, ByVal bOptional As Boolean, ByVal bGivenOnly As Boolean,
                                         ByVal sArg5 As String, ByVal sArg6 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IMC_AGE AS ""AGE"", I.IMC_VACCINATION AS ""VACCINATION"", I.IMN_NODAYS AS ""NO_DAYS"", " &
                "I.IMN_ENDNODAYS AS ""END_NODAYS"", I.IMM_SLNO AS ""IMM_SLNO"", I.IMC_GROUP AS ""ImmGroup"", I.IMC_VACCTYPE AS ""VACC_TYPE"", " &
                "I.IMN_SORTORDER AS ""SORTORDER"", to_char(G.PID_GIVENDATE, 'DD/MM/YYYY') AS ""given_date"", G.PIC_GIVENREMARKS AS ""given_remarks"", " &
                "G.PIC_NURSEREMARKS AS ""NURSE_REMARKS"", to_char(P.PTD_DOB + I.IMN_NODAYS * interval '1 day', 'DD/MM/YYYY') AS ""Due_DATE"", " &
                "to_char(P.PTD_DOB + I.IMN_ENDNODAYS * interval '1 day', 'DD/MM/YYYY') AS ""END_DueDATE"" " &
                "FROM IMMUNIZATION I LEFT JOIN PATIENT P ON P.PT_NO = @p0 " &
                "LEFT JOIN PATIENTIMMUNIZATION G ON G.IMM_SLNO = I.IMM_SLNO AND G.PT_NO = @p0 " &
                "WHERE (@p1 = '' OR I.IMC_GROUP = @p1) AND (@p2 OR COALESCE(I.IMC_VACCTYPE, 'M') <> 'O') AND (NOT @p3 OR G.PT_NO IS NOT NULL) " &
                "ORDER BY I.IMN_SORTORDER, I.IMN_NODAYS, I.IMM_SLNO", sPatientNo & "", (sType & "").Trim, bOptional, bGivenOnly)
        End Function

    End Class

End Namespace

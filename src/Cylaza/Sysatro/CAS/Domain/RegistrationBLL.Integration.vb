Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class RegistrationBLL

        ''' <summary>
        ''' The registration settings (OPCONFIG): OPC_NATION, the nationality new patients get.
        ''' </summary>
        Public Function GetPatientRegistrationDetails() As DataTable
            Return DataAccess.GetDataTable("SELECT OPC_NATION AS ""OPC_NATION"" FROM OPCONFIG")
        End Function

        ''' <summary>
        ''' Registers a patient sent by another system (ER, RIS) under its number; returns the number.
        ''' </summary>
        Public Function SaveERPatient(ByVal oPatient As PatientDto, ByVal sPtNo As String) As Object
            DataAccess.ExecuteNonQuery("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_FIRSTNAME, SA_CODE, PTD_DOB, PTN_YEARAGE, PTC_SEX, PTC_NATIONALITY, MH_CODE, PTC_REFMRNNO) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
                                       sPtNo, oPatient.PtFullName, oPatient.PtFirstName, oPatient.SalutationCode, If(oPatient.PtDOB = Nothing, Nothing, CObj(oPatient.PtDOB)),
                                       oPatient.YearAge, oPatient.PtGender, oPatient.PtNationality, oPatient.mhcode, oPatient.RefClinicMRNNo)
            Return sPtNo
        End Function

    End Class

End Namespace

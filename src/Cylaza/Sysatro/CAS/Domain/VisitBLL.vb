Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class VisitBLL

        ''' <summary>
        ''' Saves the OP visit (VISITMAST, VISITDETL) of oVisit: a new visit (N) when the patient
        ''' has none before, else a re-visit (R); its number is the visit's serial. Its booking
        ''' App_BkSlno is marked arrived (UpdateAppointmentMarkArrival). bEdit, oPatient
        ''' and oExtra are not used by any caller (all pass False, the patient, Nothing); sSource
        ''' tells where it comes from ("API" ...). Returns the visit's serial.
        ''' </summary>
        Public Function SaveVisit(ByVal oVisit As VisitDto, ByVal bEdit As Boolean, ByVal oPatient As PatientDto, ByVal oExtra As Object, ByVal sSource As String) As String
            Dim sSlno As String = DataAccess.ExecuteScalar("SELECT COALESCE(MAX(VSC_SLNO::bigint), 0) + 1 FROM VISITMAST WHERE VSC_SLNO ~ '^[0-9]+$'").ToString
            Dim bRevisit As Boolean = CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM VISITDETL WHERE PT_NO = @p0", oVisit.PatientNo & "")) > 0
            Dim dDate As Date = DateOrNow(oVisit.VisitDate)
            DataAccess.ExecuteNonQuery("INSERT INTO VISITMAST (VSC_SLNO, VS_NO, VSD_DATE, MH_CODE, VSC_CANCEL, APBK_SLNO, US_CODE, RPC_CACR, VSC_SOURCE, SC_CODE, VSC_INSURANCENO) " &
                                       "VALUES (@p0, @p0, @p1, @p2, 'N', @p3, @p4, @p5, @p6, NULLIF(@p7, ''), NULLIF(@p8, ''))",
                                       sSlno, dDate, oVisit.HospitalCode & "", CInt(oVisit.App_BkSlno), oVisit.UserCode & "", oVisit.rpc_Cacr & "", sSource & "",
                                       oVisit.SchemeCode & "", oVisit.InsuranceNo & "")
            DataAccess.ExecuteNonQuery("INSERT INTO VISITDETL (VSC_SLNO, PT_NO, DO_CODE, VSC_VISITTYPE) VALUES (@p0, @p1, @p2, @p3)",
                                       sSlno, oVisit.PatientNo & "", oVisit.DoctorCode & "", If(bRevisit, "R", "N"))
            Call New PortalUserBLL().UpdateAppointmentMarkArrival(oVisit.App_BkSlno.ToString, oVisit.HospitalCode & "")
            Return sSlno
        End Function

    End Class

End Namespace

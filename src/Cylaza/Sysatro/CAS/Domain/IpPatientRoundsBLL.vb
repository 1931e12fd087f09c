Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The progress notes of the doctors' rounds (IPROUNDS).</summary>
    Partial Public Class IpPatientRoundsBLL

        ''' <summary>Adds a note on the in-patient (consultDto.VisitSlNo is the IP number).</summary>
        Public Function Save(ByVal oNote As IPProgressNotesDto, ByVal oConsult As IPConsultDto, ByVal iSlNo As Integer, ByVal iMode As Integer, ByVal sFromApp As String) As Boolean
            ' The hospital is taken from the admission. With no admission row it becomes "" and is
            ' stored that way in IRC_MHCODE.
            Dim sHospital As String = DataAccess.ExecuteScalar("SELECT MH_CODE FROM IPADMISSION WHERE IP_NO = @p0", oConsult.VisitSlNo & "") & ""
            ' Every free-text field is passed through Unescaped before it is stored. This changes
            ' the caller's oNote in place, so the caller sees the unescaped text after the call.
            With oNote
                .IRC_REMARKS = Unescaped(.IRC_REMARKS)
                .CarePlan = Unescaped(.CarePlan)
                .IRC_DIET = Unescaped(.IRC_DIET)
                .IRC_DRAINAGE = Unescaped(.IRC_DRAINAGE)
                .IRC_DRESSING = Unescaped(.IRC_DRESSING)
                .IRC_MOTION = Unescaped(.IRC_MOTION)
                .IRC_NUTRITION = Unescaped(.IRC_NUTRITION)
                .IRC_PAIN = Unescaped(.IRC_PAIN)
                .IRC_POSTED = Unescaped(.IRC_POSTED)
                .IRC_DESIRED = Unescaped(.IRC_DESIRED)
                .IRC_SLEEP = Unescaped(.IRC_SLEEP)
                .IRC_URINE = Unescaped(.IRC_URINE)
            End With
            ' IP_NO is the consult's VisitSlNo, and the user falls back to the session's
            ' "UserCode" when the consult has none. ENT_DATE comes from the consult's visit date
            ' through DateOrNow, while IRD_ROUNDSDATE comes from the note itself. The result is
            ' True only when exactly one row was inserted.
            Return DataAccess.ExecuteNonQuery("INSERT INTO IPROUNDS (IP_NO, PT_NO, DO_CODE, US_CODE, CV_SLNO, IRC_MHCODE, IRC_REMARKS, IRC_CAREPLAN, IRC_DIET, IRC_DRAINAGE, " &
                                              "IRC_DRESSING, IRC_MOTION, IRC_NUTRITION, IRC_PAIN, IRC_POSTED, IRC_DESIRED, IRC_SLEEP, IRC_URINE, IRN_DRAINAGEVOL, IRN_PAINSCORE, " &
                                              "IRC_NOTETYPE, IRD_ROUNDSDATE, ENT_DATE) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, " &
                                              "@p16, @p17, @p18, @p19, @p20, @p21, @p22)", oConsult.VisitSlNo, oConsult.PatientNo, oNote.IRC_ROUNDSDO_CODE, If(oConsult.UserCode & "" = "", System.Web.HttpContext.Current.Session("UserCode"), oConsult.UserCode),
                                              oNote.CV_SLNO, sHospital, oNote.IRC_REMARKS, oNote.CarePlan, oNote.IRC_DIET, oNote.IRC_DRAINAGE, oNote.IRC_DRESSING, oNote.IRC_MOTION,
                                              oNote.IRC_NUTRITION, oNote.IRC_PAIN, oNote.IRC_POSTED, oNote.IRC_DESIRED, oNote.IRC_SLEEP, oNote.IRC_URINE, oNote.IRN_DRAINAGEVOL,
                                              oNote.IRN_PAINSCORE, oNote.NotesType, oNote.IRD_ROUNDSDATE, DateOrNow(oConsult.VisitDate)) = 1
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class IPNursingNotesBLL

        ''' <summary>The outlet of the nursing station where the in-patient lies, "" when unknown.</summary>
        Public Function GetOutLetCode(ByVal sIpNo As String) As String
            ' Appending "" to the IP number sends an empty string instead of a null parameter, and
            ' appending "" to the result makes the return a String in every case.
            Return DataAccess.ExecuteScalar("SELECT N.OU_CODE FROM IPADMISSION I JOIN NURSESTATION N ON N.NS_CODE = I.NS_CODE WHERE I.IP_NO = @p0", sIpNo & "") & ""
        End Function

        ''' <summary>
        ''' Inserts one NURSENOTES row from the note's fields and returns True only when exactly one
        ''' row was written.
        ''' </summary>
        Public Function SaveNursingNote(ByVal oNote As IPNursingNotesDto, ByVal sReqNo As String, ByVal sMode As String) As Boolean
            ' The values are passed in the same order as the column list, so @p0 to @p8 match
            ' IP_NO through NTD_DATE one to one.
            Return DataAccess.ExecuteNonQuery("INSERT INTO NURSENOTES (IP_NO, PT_NO, MH_CODE, OU_CODE, NTC_NOTE, NTC_PLAN, NTC_PRECALERT, US_CODE, NTD_DATE) " &
                                              "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", oNote.IPNO, oNote.PatNumber, oNote.MultiHospitalCode, oNote.OuCode,
                                              oNote.NursingNote, oNote.PlanOfAction, oNote.PrecAlert, oNote.UserCode, oNote.EntryDate) = 1
        End Function

    End Class

End Namespace

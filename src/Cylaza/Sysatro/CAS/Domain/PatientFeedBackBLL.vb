Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientFeedBackBLL

        ''' <summary>
        ''' Saves the feedback (PATIENTFEEDBACK), once for the DTO.
        ''' </summary>
        Public Function InsertFeedBack(ByVal oFeedBack As PFeedBackDto) As Boolean
            ' Through FeedBackSlno, a DTO that is already saved reuses its serial and is not
            ' inserted again. Calling this and then InsertFeedBackDetails therefore writes one
            ' header.
            Return FeedBackSlno(oFeedBack) > 0
        End Function

        ''' <summary>
        ''' Saves the answers of the feedback (PATIENTFEEDBACKDETL), the feedback first when it is
        ''' not saved yet.
        ''' </summary>
        Public Function InsertFeedBackDetails(ByVal oFeedBack As PFeedBackDto) As Boolean
            ' The header serial is obtained first so that every detail row can carry it as
            ' PF_SLNO.
            Dim iSlno As Integer = FeedBackSlno(oFeedBack)
            For Each d As PFeedBackDetlDto In oFeedBack.FeedBackList
                ' WHERE NOT EXISTS skips an answer whose PF_SLNO and PFOP_SLNO pair is already
                ' stored. A repeated call on the same DTO therefore adds nothing, and of two
                ' answers with the same option serial only the first is kept. CInt throws on an
                ' option serial or answer that cannot convert.
                DataAccess.ExecuteNonQuery("INSERT INTO PATIENTFEEDBACKDETL (PF_SLNO, GR_CODE, SG_CODE, PFOP_SLNO, PFN_ANSWER, PFC_REMARKS, PFC_ACTIONREQ) " &
                                           "SELECT @p0, @p1, @p2, @p3, @p4, @p5, @p6 WHERE NOT EXISTS (SELECT 1 FROM PATIENTFEEDBACKDETL WHERE PF_SLNO = @p0 AND PFOP_SLNO = @p3)",
                                           iSlno, d.GroupId.ToString, d.SubGroupId.ToString, CInt(d.OptionSlNo), CInt(d.AnswerValue), d.Remarks & "", d.ActionReq & "")
            Next
            ' True comes back even when every answer was skipped as already stored.
            Return True
        End Function

        Private Function FeedBackSlno(ByVal o As PFeedBackDto) As Integer
            ' A SavedSlNo above zero marks the DTO as saved. The serial is cached on this object,
            ' so the same object must be passed to both public methods to avoid a second header.
            If o.SavedSlNo > 0 Then Return o.SavedSlNo
            ' NULLIF stores an empty visit serial or doctor code as null. CancelledStatus becomes
            ' "Y" or "N", and RETURNING supplies the new PF_SLNO, which is kept on the DTO.
            o.SavedSlNo = CInt(DataAccess.ExecuteScalar("INSERT INTO PATIENTFEEDBACK (PT_NO, HO_CODE, VSC_SLNO, DO_CODE, PFD_ADMISSIONDATE, FB_SLNO, PFC_TYPE, US_CODE, PFC_CANCEL) " &
                                                        "VALUES (@p0, @p1, NULLIF(@p2, ''), NULLIF(@p3, ''), @p4, @p5, @p6, @p7, @p8) RETURNING PF_SLNO",
                                                        o.PatientNo & "", o.HoCode & "", o.VisitSlNo & "", o.DoctorCode & "",
                                                        DateOrNull(o.AdmissionDate), CInt(o.FeedBackFormSlNo),
                                                        o.FeedBackType & "", o.EntryUser & "", If(o.CancelledStatus, "Y", "N")))
            Return o.SavedSlNo
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class RegistrationBLL

        ''' <summary>
        ''' The patient sPatientCode confirms (APBK_PTCONFIRM Y) his appointment of that day
        ''' (sDate: yyyy-MM-dd, yyyy/MM/dd or dd/MM/yyyy) at that time (sTime: HH:mm or hh:mm tt,
        ''' the appointment's time or its session's start), as the reply to a WhatsApp reminder.
        ''' True when an appointment was confirmed.
        ''' </summary>
        Public Function Update_patConfirmation_WP(ByVal sPatientCode As String, ByVal sTime As String, ByVal sDate As String) As Boolean
            Dim dDate, dTime As Date
            If Not Date.TryParseExact(sDate.Trim, {"yyyy-MM-dd", "yyyy/MM/dd", "dd/MM/yyyy", "dd-MM-yyyy"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDate) Then Return False
            If Not Date.TryParseExact(sTime.Trim, {"HH:mm", "H:mm", "HH:mm:ss", "hh:mm tt", "h:mm tt"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dTime) Then Return False
            Return DataAccess.ExecuteNonQuery("UPDATE APPBOOKING A SET APBK_PTCONFIRM = 'Y' WHERE A.APBK_PTNO = @p0 AND A.APBK_APPCANCEL = 'N' " &
                                              "AND A.APBK_APPDATE::date = @p1::date AND (to_char(A.APBK_APPFROM, 'HH24:MI') = @p2 OR EXISTS " &
                                              "(SELECT 1 FROM CONSULTSESSION C WHERE C.CS_CODE = A.APBK_SESSIONCODE AND to_char(C.CSN_STIME, 'HH24:MI') = @p2))",
                                              sPatientCode, dDate, dTime.ToString("HH:mm")) > 0
        End Function

    End Class

End Namespace

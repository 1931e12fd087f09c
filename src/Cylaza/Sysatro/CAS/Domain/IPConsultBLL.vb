Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The consultations of in-patients: one row of IPCONSULT (its key OPN_KEY) for each IP number,
    ''' doctor, reference (CV_SLNO) and transfer (TR_SLNO); diagnoses, investigations,
    ''' prescriptions and rounds hang on its key.
    ''' </summary>
    Partial Public Class IPConsultBLL

        ''' <summary>
        ''' The consultation of the doctor on the admission (of the reference or transfer when
        ''' given); it is opened the first time it is asked for.
        ''' </summary>
        Public Function GetIPConsultation(ByVal sIpNo As String, ByVal sPatientId As String, ByVal sDoctorCode As String, ByVal dAdmitDate As Date,
                                          ByVal sCvSlNo As String, ByVal sTrSlNo As String, Optional ByVal dVisitDate As Date = Nothing) As IPConsultDto
            Const sFind As String = "SELECT C.OPN_KEY, C.IP_NO, C.PT_NO, C.DO_CODE, C.CV_SLNO, C.TR_SLNO, C.ICD_VISITDATE, C.IPC_OTHRDIAGNOSIS, C.IPC_OTHRINVESTIGATION, " &
                                    "C.IPC_OTHRADVICE, C.US_CODE, I.BD_CODE, I.INS_SLNO FROM IPCONSULT C JOIN IPADMISSION I ON I.IP_NO = C.IP_NO " &
                                    "WHERE C.IP_NO = @p0 AND C.DO_CODE = @p1 AND COALESCE(C.CV_SLNO, '') = @p2 AND COALESCE(C.TR_SLNO, '') = @p3"
            Dim dt As DataTable = DataAccess.GetDataTable(sFind, sIpNo & "", sDoctorCode & "", sCvSlNo & "", sTrSlNo & "")
            If dt.Rows.Count = 0 Then
                If DataAccess.ExecuteScalar("SELECT COUNT(*) FROM IPADMISSION WHERE IP_NO = @p0 AND PT_NO = @p1", sIpNo & "", sPatientId & "") = 0 Then Return New IPConsultDto
                DataAccess.ExecuteNonQuery("INSERT INTO IPCONSULT (IP_NO, PT_NO, DO_CODE, CV_SLNO, TR_SLNO, ICD_VISITDATE) VALUES (@p0, @p1, @p2, @p3, @p4, now())",
                                           sIpNo, sPatientId, sDoctorCode & "", sCvSlNo & "", sTrSlNo & "")
                dt = DataAccess.GetDataTable(sFind, sIpNo & "", sDoctorCode & "", sCvSlNo & "", sTrSlNo & "")
            End If
            Dim dr As DataRow = dt.Rows(0)
            Return New IPConsultDto With {.OpnKey = dr("OPN_KEY"), .VisitSlNo = dr("IP_NO") & "", .PatientNo = dr("PT_NO") & "", .DoctorCode = dr("DO_CODE") & "",
                                          .CVSlno = dr("CV_SLNO") & "", .TRSlno = dr("TR_SLNO") & "", .VisitDate = If(IsDBNull(dr("ICD_VISITDATE")), Date.MinValue, dr("ICD_VISITDATE")),
                                          .IPOthrDiagnosis = dr("IPC_OTHRDIAGNOSIS") & "", .IPOthrInvestigation = dr("IPC_OTHRINVESTIGATION") & "",
                                          .IPOthrAdvice = dr("IPC_OTHRADVICE") & "", .UserCode = dr("US_CODE") & "", .BedCode = dr("BD_CODE") & "",
                                          .InsuranceNo = dr("INS_SLNO") & "", .CurrentDateTime = Now}
        End Function

        ''' <summary>
        ''' The consultation GetIPConsultation gives for oConsult, with sText and the user written
        ''' into its column sColumn (IPC_OTHRADVICE, IPC_OTHRDIAGNOSIS or IPC_OTHRINVESTIGATION);
        ''' nothing is written when it has no key (the admission is not the patient's).
        ''' </summary>
        Friend Shared Function SaveOtherText(ByVal oConsult As IPConsultDto, ByVal sColumn As String, ByVal sText As String) As IPConsultDto
            Dim oFound As IPConsultDto = New IPConsultBLL().GetIPConsultation(oConsult.VisitSlNo, oConsult.PatientNo, oConsult.DoctorCode, Date.MinValue, oConsult.CVSlno, oConsult.TRSlno)
            If oFound.OpnKey > 0 Then DataAccess.ExecuteNonQuery("UPDATE IPCONSULT SET " & sColumn & " = @p1, US_CODE = @p2 WHERE OPN_KEY = @p0", oFound.OpnKey, Unescaped(sText), oConsult.UserCode)
            Return oFound
        End Function

        ''' <summary>The admission of an IP number with its bed, scheme and insurance.</summary>
        Public Function Get_IPAdmissDetails(ByVal sIpNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", I.PT_NO AS ""PT_NO"", I.IPD_DATE AS ""IPD_DATE"", I.BD_CODE AS ""BD_CODE"", B.BDC_NO AS ""BEDNO"", " &
                                           "I.INS_SLNO AS ""INS_SLNO"", I.SC_CODE AS ""SC_CODE"", I.RC_CODE AS ""RC_CODE"", COALESCE(P.PTC_ISDONOR, 'N') AS ""ISDONOR"", " &
                                           "I.IPD_VERIFIEDUPTO AS ""IPD_VERIFIEDUPTO"", I.DO_CODE AS ""DO_CODE"", I.MH_CODE AS ""MH_CODE"" " &
                                           "FROM IPADMISSION I JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN BED B ON B.BD_CODE = I.BD_CODE WHERE I.IP_NO = @p0", sIpNo & "")
        End Function

        ''' <summary>The admission (of the IP number or else the patient's latest) with the key of its admitting doctor's consultation.</summary>
        Public Function EMR_IPAdmitList(ByVal sIpNo As String, ByVal sDoctorCode As String, ByVal sPatientId As String, ByVal iDays As Integer) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", I.PT_NO AS ""PT_NO"", I.DO_CODE AS ""DO_CODE"", I.IPD_DATE AS ""ADMITDATE"", I.MH_CODE AS ""MH_CODE"", " &
                                           "(SELECT MIN(C.OPN_KEY) FROM IPCONSULT C WHERE C.IP_NO = I.IP_NO AND C.DO_CODE = I.DO_CODE) AS ""OPN_KEY"" FROM IPADMISSION I " &
                                           "WHERE (COALESCE(@p0, '') = '' OR I.IP_NO = @p0) AND (COALESCE(@p1, '') = '' OR I.DO_CODE = @p1) AND (COALESCE(@p2, '') = '' OR I.PT_NO = @p2) " &
                                           "ORDER BY I.IPD_DATE DESC", sIpNo & "", sDoctorCode & "", sPatientId & "")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The ICD diagnoses of in-patient consultations (IPDIAGNOSIS, on IPCONSULT.OPN_KEY).</summary>
    Partial Public Class IpDiagnosisBLL

        ''' <summary>
        ''' The diagnoses of the patient: of one consultation when lOpnKey is above 0, else of all
        ''' of them; FAVOURITE is Y for a favourite of sDoctorCode.
        ''' </summary>
        Public Function LoadDiagnosis(ByVal sPatientId As String, ByVal lOpnKey As Long, ByVal oDate As Object, ByVal sDoctorCode As String, ByVal sType As String, ByVal sMode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT G.OPN_KEY AS ""OPN_KEY"", C.PT_NO AS ""PT_NO"", C.IP_NO AS ""VSC_SLNO"", C.DO_CODE AS ""DO_CODE"", D.DOC_NAME AS ""DOCTORNAME"", " &
                                           "to_char(G.IDD_DATE, 'DD/MM/YYYY') AS ""VSD_DATE"", G.ICD_TYPE AS ""ICD_TYPE"", G.IC_CODE AS ""ICD_CODE"", G.ICD_LEVEL AS ""ICD_LEVEL"", " &
                                           "I.ICC_DESC AS ""ICD_DESC"", COALESCE(I.ICC_EXCLUDED, 'N') AS ""ICDEXCLUDED"", CASE WHEN F.IC_CODE IS NULL THEN 'N' ELSE 'Y' END AS ""FAVOURITE"", " &
                                           "G.ICC_VERSION AS ""ICC_VERSION"", G.DGCAT_CODE AS ""DGCAT_CODE"" FROM IPDIAGNOSIS G JOIN IPCONSULT C ON C.OPN_KEY = G.OPN_KEY " &
                                           "LEFT JOIN DOCTOR D ON D.DO_CODE = C.DO_CODE LEFT JOIN ICD I ON I.IC_CODE = G.IC_CODE AND I.ICC_VERSION = G.ICC_VERSION " &
                                           "LEFT JOIN ICDFAVOURITE F ON F.IC_CODE = G.IC_CODE AND F.ICC_VERSION = G.ICC_VERSION AND F.DO_CODE = @p2 " &
                                           "WHERE C.PT_NO = @p0 AND (@p1 <= 0 OR G.OPN_KEY = @p1) ORDER BY G.IDD_DATE DESC, G.ICD_LEVEL, G.ID_SLNO", sPatientId & "", lOpnKey, sDoctorCode & "")
        End Function

        ''' <summary>
        ''' Saves the diagnoses on the consultation of the doctor (opened when it has none): a
        ''' removed one ("true") is deleted, another is added or updated; the other diagnosis
        ''' text goes on the consultation. The dropped list is deleted too.
        ''' </summary>
        Public Function Save(ByVal lstDiagnosis As List(Of DiagnosisDto), ByVal oConsult As IPConsultDto, ByVal lstDropped As List(Of DiagnosisDto)) As Boolean
            Dim oFound As IPConsultDto = IPConsultBLL.SaveOtherText(oConsult, "IPC_OTHRDIAGNOSIS", oConsult.IPOthrDiagnosis)
            If oFound.OpnKey <= 0 Then Return False
            For Each oDiag As DiagnosisDto In If(lstDropped, New List(Of DiagnosisDto))
                DataAccess.ExecuteNonQuery("DELETE FROM IPDIAGNOSIS WHERE OPN_KEY = @p0 AND IC_CODE = @p1 AND ICC_VERSION = @p2", oFound.OpnKey, oDiag.ICD_Code, oDiag.ICD_Version & "")
            Next
            For Each oDiag As DiagnosisDto In lstDiagnosis
                DataAccess.ExecuteNonQuery("DELETE FROM IPDIAGNOSIS WHERE OPN_KEY = @p0 AND IC_CODE = @p1 AND ICC_VERSION = @p2", oFound.OpnKey, oDiag.ICD_Code, oDiag.ICD_Version & "")
                If (oDiag.Removed & "").ToLower() <> "true" Then
                    DataAccess.ExecuteNonQuery("INSERT INTO IPDIAGNOSIS (OPN_KEY, IC_CODE, ICC_VERSION, ICD_TYPE, ICD_LEVEL, DGCAT_CODE, DO_CODE, US_CODE, IDD_DATE) " &
                                               "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", oFound.OpnKey, oDiag.ICD_Code, oDiag.ICD_Version & "", oDiag.Type,
                                               Val(oDiag.Level & ""), oDiag.CatCode, oDiag.Do_Code, oDiag.UserCode,
                                               DateOrNow(oConsult.VisitDate))
                End If
            Next
            Return True
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' What the hospitals of a group tell each other of a patient's treatment: the hospitals and
    ''' where they are served (MULTIHOSPITAL.MHC_HOSURL), and a patient's OP visits.
    ''' </summary>
    Partial Public Class MHTreatmentSummaryBLL

        ''' <summary>
        ''' The hospital: mhcode, hocname, hosUrl (host and path its services are served under).
        ''' </summary>
        Public Function GetHospitalUrl(ByVal sMhCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT MH_CODE AS ""mhcode"", MHC_DESC AS ""hocname"", MHC_HOSURL AS ""hosUrl"" FROM MULTIHOSPITAL WHERE MH_CODE = @p0", sMhCode)
        End Function

        ''' <summary>
        ''' The patient's OP visits that are not cancelled, latest first, in a hospital and of a
        ''' doctor when given (else all); VisitDate as dd/MM/yyyy.
        ''' </summary>
        Public Function GetOpVisits(ByVal sPtNo As String, ByVal sMhCode As String, ByVal sDoCode As String) As DataTable
            Return DataAccess.GetDataTable(
                "SELECT D.PT_NO AS ""PtNo"", D.OPN_KEY AS ""OpnKey"", TO_CHAR(M.VSD_DATE, 'DD/MM/YYYY') AS ""VisitDate"", M.VSC_SLNO AS ""VisitSlNo"", " &
                "M.MH_CODE AS ""MhCode"", H.MHC_DESC AS ""HospName"", D.DO_CODE AS ""DoCode"", S.SAC_ALIAS AS ""SalutAlieas"", C.DOC_NAME AS ""Doctor"", " &
                "H.MHC_HOSURL AS ""HospIp"" FROM VISITMAST M JOIN VISITDETL D ON D.VSC_SLNO = M.VSC_SLNO LEFT JOIN MULTIHOSPITAL H ON H.MH_CODE = M.MH_CODE " &
                "LEFT JOIN DOCTOR C ON C.DO_CODE = D.DO_CODE LEFT JOIN SALUTATION S ON S.SA_CODE = C.SA_CODE " &
                "WHERE D.PT_NO = @p0 AND (@p1 = '' OR M.MH_CODE = @p1) AND (@p2 = '' OR D.DO_CODE = @p2) AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                "ORDER BY M.VSD_DATE DESC, M.VSC_SLNO DESC", sPtNo & "", sMhCode & "", sDoCode & "")
        End Function

    End Class

End Namespace

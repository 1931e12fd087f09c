Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The files kept on patients (PATIENTFILE), each in a folder of PHYFILECATEGORY.</summary>
    Partial Public Class PatientFileBLL

        ''' <summary>The files of the patient in a folder.</summary>
        Public Function Loadfile(ByVal sPatientId As String, ByVal sFolderSlNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PFILEID AS ""PFILEID"", PFC_FILENAME AS ""FILENAME"", PFC_FTPFILENAME AS ""FTPFILENAME"", PFC_FILETYPE AS ""FILETYPE"", " &
                                           "PFD_DOCDATE AS ""DOCDATE"", PFD_EDITDATE AS ""EDITDATE"", PFC_DESC AS ""DESCRIPTION"" FROM PATIENTFILE " &
                                           "WHERE UPPER(PT_NO) = UPPER(@p0) AND PF_SLNO::text = @p1 ORDER BY PFILEID", sPatientId & "", sFolderSlNo & "")
        End Function

        ''' <summary>The web address the scanned files of the patient's hospital are served from (SCANNEDFILEPATH).</summary>
        Public Function GetScannedFilePath(ByVal sPatientId As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.SFC_HTTPPATH AS ""SFC_HTTPPATH"" FROM SCANNEDFILEPATH S WHERE S.MH_CODE IS NULL " &
                                           "OR S.MH_CODE = (SELECT P.MH_CODE FROM PATIENT P WHERE P.PT_NO = @p0) ORDER BY (S.MH_CODE IS NULL) LIMIT 1", sPatientId & "")
        End Function

    End Class

End Namespace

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

        ''' <summary>
        ''' The path the patient's files go to and are served from (SCANFILEPATH): the one of the
        ''' patient's latest file, else the active one of his hospital, else the general active one.
        ''' SFN_PATHID, SFC_FTPPATH, SFC_FTPPATHUSNAME, SFC_FTPPATHPWD, SFC_HTTPPATH.
        ''' </summary>
        Public Function GetScannedFilePath(ByVal sPtNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.SFN_PATHID AS ""SFN_PATHID"", S.SFC_FTPPATH AS ""SFC_FTPPATH"", S.SFC_FTPPATHUSNAME AS ""SFC_FTPPATHUSNAME"", " &
                                           "S.SFC_FTPPATHPWD AS ""SFC_FTPPATHPWD"", S.SFC_HTTPPATH AS ""SFC_HTTPPATH"" FROM SCANFILEPATH S WHERE S.SFN_PATHID = COALESCE((SELECT F.SFN_PATHID FROM PATIENTFILE F " &
                                           "WHERE F.PT_NO = @p0 AND F.SFN_PATHID > 0 ORDER BY F.PFILEID DESC LIMIT 1), (SELECT A.SFN_PATHID FROM SCANFILEPATH A WHERE A.SFC_ACTIVE = 'Y' " &
                                           "AND (A.MH_CODE IS NULL OR A.MH_CODE = (SELECT P.MH_CODE FROM PATIENT P WHERE P.PT_NO = @p0)) ORDER BY (A.MH_CODE IS NULL), A.SFN_PATHID DESC LIMIT 1))",
                                           sPtNo & "")
        End Function

        Public Function Save(ByVal oFile As PatientFileDto) As Boolean
            Return DataAccess.ExecuteNonQuery("INSERT INTO PATIENTFILE (PT_NO, IP_NO, VSC_SLNO, DO_CODE, PFD_DOCDATE, PFC_DESC, PFC_FILENAME, PFC_FILETYPE, PFN_FILESIZE, " &
                                              "US_CODE, PF_SLNO, SFN_PATHID, PFC_FTPFILENAME) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                                              oFile.PtNo, oFile.IpNo, oFile.VisitSlno, oFile.DocCode, oFile.DocumentDate, oFile.PatientDescription, oFile.PatientFileName,
                                              oFile.PatientFileType, oFile.PatientFileSize, oFile.UserCode, oFile.physlno, oFile.ftpFilePathID, oFile.ftpFileName) > 0
        End Function

    End Class

End Namespace

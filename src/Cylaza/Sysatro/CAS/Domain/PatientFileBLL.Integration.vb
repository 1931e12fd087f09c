Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientFileBLL

        ''' <summary>
        ''' The FTP path the patient's files go to (SCANFILEPATH): the one of the patient's latest
        ''' file, else the active one. SFN_PATHID, SFC_FTPPATH, SFC_FTPPATHUSNAME, SFC_FTPPATHPWD.
        ''' </summary>
        Public Function GetScannedFilePath(ByVal sPtNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT S.SFN_PATHID AS ""SFN_PATHID"", S.SFC_FTPPATH AS ""SFC_FTPPATH"", S.SFC_FTPPATHUSNAME AS ""SFC_FTPPATHUSNAME"", " &
                                           "S.SFC_FTPPATHPWD AS ""SFC_FTPPATHPWD"" FROM SCANFILEPATH S WHERE S.SFN_PATHID = COALESCE((SELECT F.SFN_PATHID FROM PATIENTFILE F " &
                                           "WHERE F.PT_NO = @p0 AND F.SFN_PATHID > 0 ORDER BY F.PFN_SLNO DESC LIMIT 1), (SELECT MAX(A.SFN_PATHID) FROM SCANFILEPATH A WHERE A.SFC_ACTIVE = 'Y'))",
                                           sPtNo)
        End Function

        Public Function Save(ByVal oFile As PatientFileDto) As Boolean
            Return DataAccess.ExecuteNonQuery("INSERT INTO PATIENTFILE (PT_NO, IP_NO, VSC_SLNO, DO_CODE, PFD_DOCDATE, PFC_DESC, PFC_FILENAME, PFC_FILETYPE, PFN_FILESIZE, " &
                                              "US_CODE, PHN_SLNO, SFN_PATHID, PFC_FTPFILENAME) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
                                              oFile.PtNo, oFile.IpNo, oFile.VisitSlno, oFile.DocCode, oFile.DocumentDate, oFile.PatientDescription, oFile.PatientFileName,
                                              oFile.PatientFileType, oFile.PatientFileSize, oFile.UserCode, oFile.physlno, oFile.ftpFilePathID, oFile.ftpFileName) > 0
        End Function

    End Class

End Namespace

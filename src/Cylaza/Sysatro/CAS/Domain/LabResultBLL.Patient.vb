Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class LabResultBLL

        ''' <summary>
        ''' The patient file categories (PHYFILECATEGORY) of the type (E: reports of tests done outside):
        ''' PHY_SLNO, PHY_DESC.
        ''' </summary>
        Public Function GetPatientFileCategory(ByVal sType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PF_SLNO AS ""PHY_SLNO"", PFC_NAME AS ""PHY_DESC"" FROM PHYFILECATEGORY WHERE PFC_TYPE = @p0 ORDER BY PF_SLNO", sType & "")
        End Function

        ''' <summary>
        ''' The file of the category attached to the bill's line (its test and sub-test): FTP_FILENAME.
        ''' </summary>
        Public Function GetOutsideAttachedFile(ByVal sBillSlno As String, ByVal sBillCnt As String, ByVal sPdCode As String, ByVal sSubPdCode As String, ByVal sCategory As String) As DataTable
            Return DataAccess.GetDataTable("SELECT FTP_FILENAME AS ""FTP_FILENAME"" FROM LABRESULTFILE WHERE BL_SLNO = @p0 AND LRC_CNT = @p1 AND PD_CODE = @p2 " &
                                           "AND (@p3 = '' OR PD_CODESUB = @p3) AND (@p4 = '' OR PHY_SLNO = @p4) ORDER BY LF_SLNO DESC",
                                           sBillSlno & "", sBillCnt & "", sPdCode & "", sSubPdCode & "", sCategory & "")
        End Function

    End Class

End Namespace

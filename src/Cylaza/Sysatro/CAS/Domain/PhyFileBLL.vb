Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The folders of patients' files (PHYFILECATEGORY).</summary>
    Partial Public Class PhyFileBLL

        ''' <summary>The active folders (sActive Y: only active ones), of the type sType when given (C: clinical).</summary>
        Public Function GetPhyFileCategory(ByVal sActive As String, ByVal sPatientId As String, ByVal iSlNo As Integer, ByVal b1 As Boolean, ByVal b2 As Boolean, ByVal sType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PF_SLNO AS ""SLNO"", PFC_NAME AS ""NAME"" FROM PHYFILECATEGORY WHERE (@p0 <> 'Y' OR COALESCE(PFC_ACTIVE, 'Y') = 'Y') " &
                                           "AND (@p1 <= 0 OR PF_SLNO = @p1) AND (@p2 = '' OR PFC_TYPE = @p2) ORDER BY PF_SLNO", sActive & "", iSlNo, sType & "")
        End Function

        ''' <summary>The folder name of a folder, "" when unknown.</summary>
        Public Function GetPhyFolderName(ByVal iSlNo As Integer, ByVal sActive As String) As String
            Return DataAccess.ExecuteScalar("SELECT PFC_FOLDER FROM PHYFILECATEGORY WHERE PF_SLNO = @p0", iSlNo) & ""
        End Function

    End Class

End Namespace

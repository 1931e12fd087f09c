Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PhyFileBLL

        ''' <summary>
        ''' The physical file categories (PHYFILECATEGORY): Name, SlNo. sActive, sName, nSlNo and
        ''' sType narrow them when given (not "" or 0); the two flags are the caller's list options.
        ''' </summary>
        Public Function GetPhyFileCategory(ByVal sActive As String, ByVal sName As String, ByVal nSlNo As Long, ByVal bFlag1 As Boolean, ByVal bFlag2 As Boolean,
                                           ByVal sType As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PFC_NAME AS ""Name"", PHN_SLNO AS ""SlNo"" FROM PHYFILECATEGORY WHERE (@p0 = '' OR PFC_ACTIVE = @p0) " &
                                           "AND (@p1 = '' OR PFC_NAME = @p1) AND (@p2 = 0 OR PHN_SLNO = @p2) AND (@p3 = '' OR PFC_TYPE = @p3) ORDER BY PHN_SLNO",
                                           sActive & "", sName & "", nSlNo, sType & "")
        End Function

    End Class

End Namespace

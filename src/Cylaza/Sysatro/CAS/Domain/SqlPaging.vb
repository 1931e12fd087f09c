Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The paging clauses of the BLLs' lists: iListCount (listCount) rows a page, pages counted from 1.
    ''' </summary>
    Friend Module SqlPaging

        Private Const PAGE As String = " LIMIT CASE WHEN @pL > 0 THEN @pL END OFFSET CASE WHEN @pL > 0 AND @pI > 1 THEN (@pI - 1) * @pL ELSE 0 END"

        ''' <summary>
        ''' The paging clause with listCount and pageIndex as the parameters numbered iFirst, iFirst + 1:
        ''' a listCount of 0 or less gives every row, a pageIndex under 2 the first page.
        ''' </summary>
        Friend Function Paging(ByVal iFirst As Integer) As String
            Return PAGE.Replace("@pL", "@p" & iFirst).Replace("@pI", "@p" & (iFirst + 1))
        End Function

        ''' <summary>The paging clause with the numbers written in; every row when either is under 1.</summary>
        Friend Function PageText(ByVal iListCount As Integer, ByVal iPageIndex As Integer) As String
            Return If(iListCount > 0 AndAlso iPageIndex > 0, " LIMIT " & iListCount & " OFFSET " & (iPageIndex - 1) * iListCount, "")
        End Function

    End Module

End Namespace

Imports Microsoft.VisualBasic
Imports System.Web

Public Class PrintTableList
    Public PrintTables As New List(Of PrintTable)
    ''' <summary>
    ''' Returns the first table whose Id equals TableId, or Nothing when none matches; a missing id
    ''' returns Nothing without logging.
    ''' </summary>
    Public Function GetPrintTable(ByVal TableId As String) As PrintTable
        Try
            ' The list is scanned in order and the first match is returned, so if two tables share
            ' an Id, the one added earlier wins.
            Return (From pt In PrintTables Where pt.Id = TableId).FirstOrDefault
        Catch ex As Exception
            Dim objErr As New GenFunction
            ' The log message reads HttpContext.Current.Request, so this handler needs to run
            ' inside a web request.
            objErr.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: Printtable id[" & TableId & "] not found." & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try
    End Function
End Class

Public Class PrintTable
    Public Id As String = ""
    Public TableStyle As String = ""
    Public HeaderRowStyle As String = ""
    Public ItemRowStyle As String = ""
    Public FooterRowStyle As String = ""

    Public HeaderDefaultCellStyle As String = ""
    Public ItemDefaultCellStyle As String = ""
    Public FooterDefaultCellStyle As String = ""
    ''' <summary>
    ''' These are the table's column definitions; each PrintField has its own header, item and
    ''' footer styles beside the default cell styles above.
    ''' </summary>
    Public Fields As New List(Of PrintField)
    Public ItemSubDetails As String = ""
    Public ItemSubTotal As Boolean = True
End Class

Public Class PrintField
    Public Property Id As String = ""
    Public Property Title As String = ""
    ''' <summary>
    ''' New fields start visible, so a column must be turned off explicitly to hide it.
    ''' </summary>
    Public Property Visible As Boolean = True
    Public Property HeaderStyle As String = ""
    Public Property ItemStyle As String = ""
    Public Property FooterStyle As String = ""
End Class

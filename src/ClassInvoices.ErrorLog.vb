Imports Microsoft.VisualBasic
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.IO

Partial Public Class ClassInvoices

    ''' <summary>
    ''' Each call deletes any existing ReportFolder\Errorlog.txt before recreating it, so the file
    ''' only ever holds the message from the most recent call, never a history.
    ''' </summary>
    Sub SaveError(ByVal strerror As String)
        Dim strFileName As String
        strFileName = HttpContext.Current.Server.MapPath("~") & "\ReportFolder\"
        strFileName = strFileName & "Errorlog.txt"
        If File.Exists(strFileName) Then Kill(strFileName)
        Dim strm As StreamWriter = File.CreateText(strFileName)
        strm.WriteLine(strerror)
        strm.Close()
    End Sub

End Class

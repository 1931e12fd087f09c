' Gives each ClassInvoices instance two private fields, a directory path and a text writer, both
' Nothing until assigned.
Imports Microsoft.VisualBasic
Imports CylazaFx40.Mediware.CAS.Core
Imports CylazaFx40.Mediware.CAS.Domain
Imports System.Drawing.Printing
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Net.Mail
Imports System.Security.Cryptography


Partial Public Class ClassInvoices
    Dim sDir As String
    ''' <summary>
    ''' Stays Nothing until a StreamWriter is assigned, so calling it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Dim sw As System.IO.StreamWriter

End Class

' Manages up to three database connections per instance: main, clinical and accounts. Each takes
' its string from an app setting whose prefix picks the driver: "Provider..." gets an
' OleDbConnection and "Server..." gets a SqlConnection. DbConnection must run first, because it
' may swap the main string for a hospital one from the session, opens the main connection, and
' creates the other two. The DbObject, open and close methods then reuse those same instances.
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web

Public Class ClassDbConnection

    ' Each connection is made in DbConnection (the main one also in DbObject) when its string picks that driver.
    Private cnOrl As OleDbConnection
    Private cnSql As SqlConnection
    Private caOrl As OleDbConnection
    Private caSql As SqlConnection
    Private clOrl As OleDbConnection
    Private clSql As SqlConnection
    ''' <summary>
    ''' Read when the instance is built; DbConnection may replace it with a hospital string, and
    ''' every later main-connection method branches on whatever it then holds.
    ''' </summary>
    Private chkString As String = System.Configuration.ConfigurationManager.AppSettings("ConnString")
    Private chkStringemp As String = System.Configuration.ConfigurationManager.AppSettings("PayrollConnString")
    Private chkClinical As String = System.Configuration.ConfigurationManager.AppSettings("ClinicalUser")
    Private chkAccounts As String = System.Configuration.ConfigurationManager.AppSettings("cAccounts")
    ''' <summary>
    ''' Holds "Oracle" or "Sql" once DbConnection has seen a clinical or accounts string with a
    ''' known prefix, and is empty until then; exposed as Object, so callers get a String back.
    ''' </summary>
    Private Dbase As String = ""
    Public Property Database() As Object
        Get
            Return Dbase
        End Get
        Set(ByVal value As Object)
            Dbase = value
        End Set
    End Property
    ''' <summary>
    ''' If the key is missing, ToString on Nothing throws, and that failure comes back with the
    ''' message "Not Found Configuration Settings" and the original as the inner exception.
    ''' </summary>
    Public Function GetConnectionString() As String
        Try
            Dim sConnString As String = ""
            If sConnString.Length = 0 Then
                sConnString = System.Configuration.ConfigurationManager.AppSettings("ConnString").ToString()
            End If
            Return sConnString
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetConnectionString, for the "PayrollConnString" key and with the same wrapped
    ''' failure.
    ''' </summary>
    Public Function GetConnectionStringPayroll() As String
        Try
            Dim sConnString As String = ""
            If sConnString.Length = 0 Then
                sConnString = System.Configuration.ConfigurationManager.AppSettings("PayrollConnString").ToString()
            End If
            Return sConnString
        Catch ex As Exception
            Throw New Exception("Not Found Configuration Settings", ex)
        End Try
    End Function

    ''' <summary>
    ''' Id H01 reads key "ConnString-H01"; a missing key makes ToString throw, and the default
    ''' "ConnString" value is returned instead.
    ''' </summary>
    Private Function GetHospitalConnection(ByVal sHospitalId As String) As String
        Try
            Return System.Configuration.ConfigurationManager.AppSettings("ConnString-" + sHospitalId).ToString
        Catch ex As Exception
            Return System.Configuration.ConfigurationManager.AppSettings("ConnString").ToString
        End Try
    End Function
    ''' <summary>
    ''' Must run before the clinic and accounts methods, because only here are those connection
    ''' objects created; calling them first dereferences Nothing.
    ''' </summary>
    Public Sub DbConnection()
        Try
            ' A session hospital code redirects the main connection for this instance; outside a
            ' request or session the access throws, and the catch keeps the configured string
            ' unless it is empty.
            If Len(HttpContext.Current.Session("HoCode")) > 0 Then
                chkString = GetHospitalConnection(HttpContext.Current.Session("HoCode"))
            End If
        Catch ex As Exception
            If chkString.Length = 0 Then
                chkString = System.Configuration.ConfigurationManager.AppSettings("ConnString").ToString
            End If
        End Try
        If chkString.StartsWith("Provider") Then
            If cnOrl Is Nothing Then cnOrl = New OleDbConnection
            ' The string is assigned only while closed, because an open connection rejects changes
            ' to it; an already open connection is reused as it is.
            If cnOrl.State = ConnectionState.Closed Then cnOrl.ConnectionString = chkString
            If cnOrl.State = ConnectionState.Closed Or cnOrl.State = ConnectionState.Broken Then
                cnOrl.Open()
            End If
        ElseIf chkString.StartsWith("Server") Then
            If cnSql Is Nothing Then cnSql = New SqlConnection
            If cnSql.State = ConnectionState.Closed Then cnSql.ConnectionString = chkString
            If cnSql.State = ConnectionState.Closed Or cnSql.State = ConnectionState.Broken Then
                cnSql.Open()
            End If
        End If

        ' The clinical connection is only created and configured here; DbConnectionClinic opens
        ' it.
        If chkClinical.StartsWith("Provider") Then
            If clOrl Is Nothing Then clOrl = New OleDbConnection
            If clOrl.State = ConnectionState.Closed Then clOrl.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("ClinicalUser")
            Database = "Oracle"
        ElseIf chkClinical.StartsWith("Server") Then
            If clSql Is Nothing Then clSql = New SqlConnection
            If clSql.State = ConnectionState.Closed Then clSql.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("ClinicalUser")
            Database = "Sql"
        End If

        ' Runs after the clinical block, so the accounts driver decides Database: clinical
        ' "Provider..." with accounts "Server..." leaves "Sql".
        If Not IsNothing(chkAccounts) Then
            If chkAccounts.StartsWith("Provider") Then
                If caOrl Is Nothing Then caOrl = New OleDbConnection
                If caOrl.State = ConnectionState.Closed Then caOrl.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("cAccounts")
                Database = "Oracle"
            ElseIf chkAccounts.StartsWith("Server") Then
                If caSql Is Nothing Then caSql = New SqlConnection
                If caSql.State = ConnectionState.Closed Then caSql.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("cAccounts")
                Database = "Sql"
            End If


        End If

    End Sub
    ''' <summary>
    ''' Returns the main connection unopened; before DbConnection it creates one with no string,
    ''' which DbConnection later fills and opens. With neither prefix it returns the initial String,
    ''' so a cast to a connection type fails.
    ''' </summary>
    Public Function DbObject() As Object
        Dim dbCn As Object = ""
        If chkString.StartsWith("Provider") Then
            If cnOrl Is Nothing Then cnOrl = New OleDbConnection
            dbCn = cnOrl
        ElseIf chkString.StartsWith("Server") Then
            If cnSql Is Nothing Then cnSql = New SqlConnection
            dbCn = cnSql
        End If
        Return dbCn
    End Function


    ''' <summary>
    ''' Expects the main connection to exist, so it must follow DbConnection or DbObject.
    ''' </summary>
    Public Sub DbConnectionclose()
        If chkString.StartsWith("Provider") Then
            If cnOrl.State <> ConnectionState.Closed Then
                cnOrl.Close()
            End If
        ElseIf chkString.StartsWith("Server") Then
            If cnSql.State <> ConnectionState.Closed Then
                cnSql.Close()
            End If
        End If
    End Sub


    Public Sub DbConnectionClinic()
        If chkClinical.StartsWith("Provider") Then
            If clOrl.State = ConnectionState.Closed Or clOrl.State = ConnectionState.Broken Then
                clOrl.Open()
            End If
        ElseIf chkClinical.StartsWith("Server") Then
            If clSql.State = ConnectionState.Closed Or clSql.State = ConnectionState.Broken Then
                clSql.Open()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gives Nothing for a known prefix before DbConnection has run, and the initial String for an
    ''' unknown prefix.
    ''' </summary>
    Public Function DbObjectClinic() As Object
        Dim dbCn As Object = ""
        If chkClinical.StartsWith("Provider") Then
            dbCn = clOrl
        ElseIf chkClinical.StartsWith("Server") Then
            dbCn = clSql
        End If
        Return dbCn
    End Function
    Public Sub DbConnectioncloseClinic()
        If chkClinical.StartsWith("Provider") Then
            If clOrl.State <> ConnectionState.Closed Then
                clOrl.Close()
            End If
        ElseIf chkClinical.StartsWith("Server") Then
            If clSql.State <> ConnectionState.Closed Then
                clSql.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs the cAccounts key set and DbConnection already run, since it reads chkAccounts and the
    ''' connection fields directly.
    ''' </summary>
    Public Sub DbConnectionAccounts()
        If chkAccounts.StartsWith("Provider") Then
            If caOrl.State = ConnectionState.Closed Or caOrl.State = ConnectionState.Broken Then
                caOrl.Open()
            End If
        ElseIf chkAccounts.StartsWith("Server") Then
            If caSql.State = ConnectionState.Closed Or caSql.State = ConnectionState.Broken Then
                caSql.Open()
            End If
        End If
    End Sub
    Public Function DbObjectAccounts() As Object
        Dim dbCn As Object = ""
        If chkAccounts.StartsWith("Provider") Then
            dbCn = caOrl
        ElseIf chkAccounts.StartsWith("Server") Then
            dbCn = caSql
        End If
        Return dbCn
    End Function
    Public Sub DbConnectioncloseAccounts()
        If chkAccounts.StartsWith("Provider") Then
            If caOrl.State <> ConnectionState.Closed Then
                caOrl.Close()
            End If
        ElseIf chkAccounts.StartsWith("Server") Then
            If caSql.State <> ConnectionState.Closed Then
                caSql.Close()
            End If
        End If
    End Sub


End Class

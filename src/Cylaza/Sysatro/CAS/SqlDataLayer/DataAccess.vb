Imports System.Web
Imports Npgsql

Namespace Global.Cylaza.Sysatro.CAS.SqlDataLayer

    ''' <summary>
    ''' The data layer on PostgreSQL. Values reach the SQL as parameters @p0, @p1 ... in the order
    ''' they are given.
    ''' </summary>
    Public Class DataAccess

        ''' <summary>
        ''' As ClassDbConnection does: when the session holds HoCode, the "ConnString-" key of that
        ''' hospital if it exists, else "ConnString".
        ''' </summary>
        Public Shared Function GetConnectionString() As String
            ' The session's HoCode picks a per-hospital app setting: HoCode "H1" reads
            ' "ConnString-H1". Len of a missing session value is 0, so no HoCode skips straight to
            ' the default key.
            Dim sConnString As String = Nothing
            If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing _
                AndAlso Len(HttpContext.Current.Session("HoCode")) > 0 Then
                sConnString = System.Configuration.ConfigurationManager.AppSettings("ConnString-" & HttpContext.Current.Session("HoCode"))
            End If
            ' A per-hospital key that is missing or empty falls back to "ConnString".
            If String.IsNullOrEmpty(sConnString) Then
                sConnString = System.Configuration.ConfigurationManager.AppSettings("ConnString")
            End If
            Return sConnString
        End Function

        Private Shared Function CreateCommand(ByVal cn As NpgsqlConnection, ByVal sSql As String, ByVal values As Object()) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sSql, cn)
            For i As Integer = 0 To values.Length - 1
                ' Parameters are named p0, p1 ... in the order given, matching @p0, @p1 in the
                ' SQL. SQL that repeats @p0 binds the same value each time. Nothing becomes
                ' DBNull, which sends NULL. The parameter type is inferred from each value's .NET
                ' type.
                cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Shared Function GetDataTable(ByVal sSql As String, ByVal ParamArray values As Object()) As DataTable
            Dim dt As New DataTable
            ' Each call opens and disposes its own connection, so two calls never share a
            ' transaction.
            Using cn As New NpgsqlConnection(GetConnectionString())
                cn.Open()
                Using da As New NpgsqlDataAdapter(CreateCommand(cn, sSql, values))
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Public Shared Function ExecuteNonQuery(ByVal sSql As String, ByVal ParamArray values As Object()) As Integer
            Using cn As New NpgsqlConnection(GetConnectionString())
                cn.Open()
                ' The affected row count is returned; callers such as ChangePassword treat a count
                ' above 0 as success.
                Return CreateCommand(cn, sSql, values).ExecuteNonQuery()
            End Using
        End Function

        Public Shared Function ExecuteScalar(ByVal sSql As String, ByVal ParamArray values As Object()) As Object
            Using cn As New NpgsqlConnection(GetConnectionString())
                cn.Open()
                ' Returns the first column of the first row. Per ADO.NET this is Nothing when
                ' there are no rows and DBNull when the value is NULL.
                Return CreateCommand(cn, sSql, values).ExecuteScalar()
            End Using
        End Function

    End Class

End Namespace

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Globalization
Imports OtpComponents
Imports System.Linq
Imports System.Web.HttpContext
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

''' <summary>
''' Gathers the data-access wrappers with date, time, text-encoding and session helpers. All query
''' methods reuse the command and adapter fields below, so each call overwrites the CommandText and
''' Connection left by the previous one. Methods without a connection argument open the connection
''' from ObjConnection and close it in Finally. The overloads taking dbcon and dbTransaction leave
''' opening, committing and closing to the caller.
''' </summary>
Public Class ClassDbFunctions

    ''' <summary>
    ''' Supplies the connection through DbObject. DbConnection() is called before each self-managed
    ''' query, and DbConnectionclose() in every matching Finally.
    ''' </summary>
    Dim ObjConnection As New ClassDbConnection
    Dim DbCmd As New OleDbCommand
    Dim DbAdpt As New OleDbDataAdapter
    ''' <summary>
    ''' Scratch fields shared by every error handler: ChrStr holds the carriage return being
    ''' searched for and ChrPos the position where it was found.
    ''' </summary>
    Dim ChrStr As String, ChrPos As Integer

    ''' <summary>
    ''' Runs a SELECT into a new DataSet under the table name Tbname. Retstat comes back "" on
    ''' success or holds the exception text on failure. A blank or whitespace-only query skips the
    ''' database and returns the empty DataSet with Retstat "".
    ''' </summary>
    Public Function DatasetFill(ByVal Tbname As String, ByVal QryString As String, ByRef Retstat As String) As DataSet

        Dim ObjDs As New DataSet, ErStr As String = "", ReturnBoolean As Boolean
        Retstat = ""
        ObjDs.Clear()
        If Trim(QryString) <> "" Then
            DbCmd.CommandText = QryString
            Try
                DbCmd.Connection = ObjConnection.DbObject
                ObjConnection.DbConnection()
                DbAdpt.SelectCommand = DbCmd
                DbAdpt.Fill(ObjDs, Tbname)
            Catch ex As Exception
                ErStr = ex.Message
                ChrStr = vbCr
                ' Removes the first carriage return and the character after it, so "ORA-1" &
                ' vbCrLf & "detail" becomes "ORA-1detail" and fits on one status line; any later
                ' line breaks stay.
                ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
                If ChrPos > 0 Then
                    ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
                End If
                Retstat = ErStr
            Finally
                ' Runs on success and failure alike, so the connection opened at the start of this
                ' call is closed before returning.
                ObjConnection.DbConnectionclose()
            End Try
        End If
        Return ObjDs

    End Function

    ''' <summary>
    ''' Runs QryString as a stored procedure on the shared command, with a return-value cursor
    ''' parameter named l_cursor. Errors are reported through Retstat in the same way as
    ''' DatasetFill.
    ''' </summary>
    Public Function DatasetRead(ByVal Tbname As String, ByVal QryString As String, ByRef Retstat As String) As DataSet

        Dim ObjDs1 As New DataSet, ErStr As String = "", ReturnBoolean As Boolean
        Retstat = ""
        ObjDs1.Clear()
        If Trim(QryString) <> "" Then

            DbCmd.CommandText = QryString
            Try
                DbCmd.Connection = ObjConnection.DbObject
                ObjConnection.DbConnection()
                DbAdpt.SelectCommand = DbCmd

                DbCmd.CommandType = System.Data.CommandType.StoredProcedure
                DbCmd.Parameters.Add("l_cursor", System.Data.OleDb.OleDbType.IUnknown).Direction = System.Data.ParameterDirection.ReturnValue
                Dim da As OleDbDataReader

                da = DbCmd.ExecuteReader()
                da.Read()

            Catch ex As Exception
                ErStr = ex.Message
                ChrStr = vbCr
                ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
                If ChrPos > 0 Then
                    ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
                End If
                Retstat = ErStr
            Finally
                ObjConnection.DbConnectionclose()
                ' Puts the shared command back to plain text with no parameters. Every other
                ' method reuses DbCmd and would otherwise send its SQL as a procedure call
                ' carrying the stale l_cursor parameter.
                DbCmd.CommandType = System.Data.CommandType.Text
                DbCmd.Parameters.Clear()
            End Try
        End If
        Return ObjDs1

    End Function

    ''' <summary>
    ''' Returns the first column of the first row of cQuery as text, opening and closing the
    ''' connection itself. On error, Retstat carries the trimmed message.
    ''' </summary>
    Public Function SingleValue(ByVal cQuery As String, ByRef Retstat As String) As String
        Dim sValue As String, ErStr As String = ""
        Retstat = ""
        DbCmd.CommandText = cQuery

        Try
            DbCmd.Connection = ObjConnection.DbObject
            ObjConnection.DbConnection()
            sValue = DbCmd.ExecuteScalar
        Catch ex As Exception
            ErStr = ex.Message
            ChrStr = vbCr
            ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
            If ChrPos > 0 Then
                ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
            End If
            Retstat = ErStr
        Finally
            ObjConnection.DbConnectionclose()
        End Try
        Return sValue
    End Function
    ''' <summary>
    ''' Same as the other SingleValue, but runs on the caller's open connection and transaction.
    ''' Nothing is opened or closed here.
    ''' </summary>
    Public Function SingleValue(ByVal cQuery As String, ByRef Retstat As String, ByVal dbcon As Object, ByVal dbTransaction As Object) As String
        Dim sValue As String, ErStr As String = ""
        Retstat = ""
        DbCmd.CommandText = cQuery

        Try
            DbCmd.Connection = dbcon
            ' Attaching the caller's transaction lets the query see rows changed earlier in that
            ' same transaction.
            DbCmd.Transaction = dbTransaction
            sValue = DbCmd.ExecuteScalar
        Catch ex As Exception
            ErStr = ex.Message
            ChrStr = vbCr
            ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
            If ChrPos > 0 Then
                ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
            End If
            Retstat = ErStr
        Finally
        End Try
        Return sValue
    End Function
    ''' <summary>
    ''' Runs a statement on a self-opened connection and returns the affected-row count from
    ''' ExecuteNonQuery. The count stays 0 when the statement throws, and Retstat then holds the
    ''' message.
    ''' </summary>
    Public Function ExecuteQuery(ByVal cQuery As String, ByRef Retstat As String) As Long
        Dim iRowCount As Long = 0, ErStr As String = ""
        Retstat = ""
        Try
            DbCmd.CommandText = cQuery
            DbCmd.Connection = ObjConnection.DbObject
            ObjConnection.DbConnection()
            iRowCount = DbCmd.ExecuteNonQuery
        Catch ex As Exception
            ErStr = ex.Message
            ChrStr = vbCr
            ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
            If ChrPos > 0 Then
                ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
            End If
            Retstat = ErStr
        Finally
            ObjConnection.DbConnectionclose()
        End Try

        Return iRowCount
    End Function
    ''' <summary>
    ''' Transactional form of ExecuteQuery: the statement joins dbTransaction on dbcon, so it is
    ''' committed or rolled back with the caller's other work. The connection is left open for the
    ''' caller.
    ''' </summary>
    Public Function ExecuteQuery(ByVal cQuery As String, ByRef Retstat As String, ByVal dbcon As Object, ByVal dbTransaction As Object) As Long
        Dim iRowCount As Long = 0, ErStr As String = ""
        Retstat = ""
        Try
            DbCmd.CommandText = cQuery
            DbCmd.Connection = dbcon
            DbCmd.Transaction = dbTransaction
            iRowCount = DbCmd.ExecuteNonQuery
        Catch ex As Exception
            ErStr = ex.Message
            ChrStr = vbCr
            ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
            If ChrPos > 0 Then
                ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
            End If
            Retstat = ErStr
        Finally
        End Try

        Return iRowCount
    End Function

    ''' <summary>
    ''' Normalises Dtstr in place to dd/MM/yyyy through ConvertToDate. Returns "" when the date
    ''' parses, or "Invalid Date" with Dtstr unchanged otherwise; Statstr is not touched.
    ''' </summary>
    Public Function Datevalid(ByRef Dtstr As String, ByRef Statstr As String) As String

        'always pass sDate in to date format
        Dim dDate As Date
        If ConvertToDate(Dtstr, dDate) = True Then
            'convert the returned dDate to dd/mm/yyyy string format
            Dtstr = dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Else
            Return "Invalid Date"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Accepts day/month/year with "/" or "-" separators and one- or two-digit day and month. Both
    ''' are zero-padded, then parsed exactly against sDateFormat in the invariant culture. Example:
    ''' "5-3-2024" becomes "05/03/2024" and yields 5 March 2024. Input with fewer than three parts
    ''' throws on sDa(1) or sDa(2) and is caught as False; parts after the third are ignored.
    ''' </summary>
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As Date, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        'sDate always pass in dd/mm/yyyy
        Try
            sDate = sDate.Replace("-", "/")
            'Pass the sDate in the String dates default date format
            'Pass the format in which this string date format
            'We want to convert to
            Dim sDa As String()
            sDa = sDate.Split("/")

            If sDa(0).Length = 1 Then
                sDate = "0" & sDa(0) & "/"
            Else
                sDate = sDa(0) & "/"
            End If

            If sDa(1).Length = 1 Then
                sDate += "0" & sDa(1) & "/"
            Else
                sDate += sDa(1) & "/"
            End If
            sDate += sDa(2)

            ' Exact parsing also rejects impossible days, so "31/04/2024" returns False.
            If Date.TryParseExact(sDate, sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, dReturnDate) Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks an hh:mm string by position: characters 1–2 must be an hour below 24, character 3 a
    ''' colon, and characters 4–5 minutes below 60. An empty string counts as valid. Characters
    ''' after the fifth are not examined, so "23:59" and "23:59:10" both pass, while "9:30" fails
    ''' because its third character is "3".
    ''' </summary>
    Public Function TimeValidation(ByVal sTime As String) As Boolean
        Try
            TimeValidation = True
            If sTime = String.Empty Then Exit Function
            Dim sHH As String
            Dim sSS As String
            Dim sChar As String
            sHH = Mid(sTime, 1, 2)
            sChar = Mid(sTime, 3, 1)
            sSS = Mid(sTime, 4, 2)
            If Not Len(sHH) = 2 Or Val(sHH) >= 24 Then
                TimeValidation = False
            End If
            If Not Len(sSS) = 2 Or Val(sSS) >= 60 Then
                TimeValidation = False
            End If
            If Not sChar = ":" Then
                TimeValidation = False
            End If
        Catch ex As Exception
            TimeValidation = False
        End Try

    End Function

    ''' <summary>
    ''' Shifts every character code up by 10, so "abc" becomes "klm". DecriptPass subtracts 10 per
    ''' character to restore it.
    ''' </summary>
    Public Function EncriptPass(ByVal StrPass As String) As String
        Dim sPass As String = "", Intct As Integer
        For Intct = 1 To Len(Trim(StrPass))
            sPass = sPass & Chr((Asc(Mid(StrPass, Intct, 1))) + 10)
        Next
        EncriptPass = sPass
        StrPass = "" : sPass = ""
    End Function
    Public Function DecriptPass(ByVal StrPass As String) As String
        Dim sPass As String = "", Intct As Integer
        For Intct = 1 To Len(Trim(StrPass))
            sPass = sPass & Chr((Asc(Mid(StrPass, Intct, 1))) - 10)
        Next
        DecriptPass = sPass
    End Function

    ''' <summary>
    ''' Reverses GetEncriptData by reading sText as two-digit hex pairs. The n-th pair is XORed with
    ''' the same folded key character and with n, which cancels the encryption XORs because XOR
    ''' undoes itself. Malformed hex makes the conversion throw, and the result is "".
    ''' </summary>
    Public Function GetDecriptData(ByVal sText As String, ByVal sKey As String) As String
        Dim i As Integer
        Dim nTextPtr As Integer
        Dim nKeyPtr As Integer
        Dim dCryptChar As Integer

        Dim sReturn As String = ""
        Dim SEncKey As String
        Try
            SEncKey = "H"
            ' Folds the whole key into one character by XORing each key character into the running
            ' value in turn. This must match the folding in GetEncriptData for the data to
            ' round-trip.
            For i = 1 To sKey.Length
                SEncKey = Chr(Asc(SEncKey) Xor Asc(Mid(sKey, i, 1)))
            Next i

            For i = 1 To sText.Length Step 2
                ' Counts pairs from 1, matching the 1-based character position i used when each
                ' pair was written.
                nKeyPtr = nKeyPtr + 1
                'To decrypt, just xor again
                dCryptChar = (Int("&H" & Mid(sText, i, 2)) Xor Asc(SEncKey) Xor nKeyPtr)
                sReturn = sReturn & Chr(dCryptChar)
            Next i
            Return sReturn
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Produces the hex text that GetDecriptData reads back. Each character is XORed with the
    ''' character folded from sKey and with its 1-based position, then written as hex, so output is
    ''' twice the input length for codes below 256.
    ''' </summary>
    Public Function GetEncriptData(ByVal sText As String, ByVal sKey As String) As String
        Dim i As Integer
        Dim nTextPtr As Integer
        Dim nKeyPtr As Integer
        Dim dCryptChar As Integer
        Dim sReturn As String = ""
        Dim SEncKey As String
        Try
            SEncKey = "H"

            For i = 1 To sKey.Length
                SEncKey = Chr(Asc(SEncKey) Xor Asc(Mid(sKey, i, 1)))
            Next i

            For i = 1 To sText.Length

                'get the key
                dCryptChar = (Asc(Mid(sText, i, 1)) Xor Asc(SEncKey) Xor (i))
                ' Pads values 0 to 15 with a leading zero so every character takes exactly two hex
                ' digits, which GetDecriptData relies on when reading pairs; for example, 10 is
                ' written "0A", not "A".
                If dCryptChar <= 15 Then : sReturn = sReturn & "0" & Hex(dCryptChar) : Else : sReturn = sReturn & Hex(dCryptChar) : End If
            Next i

            Return sReturn
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Turns a string of hex pairs back into characters, one per pair, so "4142" becomes "AB". A
    ''' pair that is not valid hex throws to the caller.
    ''' </summary>
    Public Function URLDecodeDataForFile(ByRef Data As String) As String

        Dim bData() As Byte
        Dim lTemp As Integer

        ReDim bData(Len(Data) / 2 - 1)

        For lTemp = 0 To UBound(bData)
            URLDecodeDataForFile = URLDecodeDataForFile & Chr(CLng("&H" & Mid(Data, lTemp * 2 + 1, 2)))
        Next
    End Function

    ''' <summary>
    ''' Returns the two-decimal pattern "0.00" rather than a formatted number.
    ''' </summary>
    Public Function FormatDecimal(ByVal sNumber As String) As String
        Dim sFormat As String = "0.00"
        Return (sFormat)
    End Function


    ''' <summary>
    ''' Produces the next code for a master table as a letter followed by length-1 zero-padded
    ''' digits; for example, "B043" when the highest B code in colName is "B042". Only the first
    ''' character of Key is kept, so the search starts from that letter. The result is "" with
    ''' retStat set if the query fails.
    ''' </summary>
    Public Function GetMasterMaxNo(ByVal Key As String, ByVal tblName As String, ByVal colName As String, Optional ByVal length As Integer = 4, Optional ByRef retStat As String = "") As String
        Dim iNg_Length As Integer = 1, An_Num As String, Num_Str As String, Num_Value As Long, Key_Length As Integer, sQry As String = "", MaxValue As String = "", ReqdValue As String = ""
        Dim ErStr As String = "", Intct As Integer = 4, sRep_Num As String = "0"
        GetMasterMaxNo = ""
        Key = Left(Key, 1)
        Num_Str = ""
        retStat = ""
        ' iNg_Length becomes 1 followed by length-1 zeros (1000 for length 4), the first number
        ' that no longer fits in the digit part. sRep_Num becomes length-1 zeros ("000"), used
        ' when the letter has no rows yet.
        iNg_Length = Val(iNg_Length.ToString.PadRight(length, "0"))
        sRep_Num = sRep_Num.PadLeft((length - 1), "0")
        Key_Length = Key.Length
        If Key_Length > 1 Then
            Num_Value = Val(Key.Substring(1, length - 1))
            Num_Value = Num_Value + 1
            Key = Key.Substring(0, 1).ToUpper
            If Not (Asc(Key) >= 64 And Asc(Key) <= 90) Then
                Key = "A"
            End If
            If (Num_Value >= iNg_Length) Then
                If (Asc(Key) > 64 And Asc(Key) < 90) Then
                    Key = Chr(Asc(Key) + 1)
                ElseIf (Asc(Key) = 90) Then
                    Key = Chr(Asc(Key) - 25)
                End If
            Else
                ReqdValue = Key & Num_Value.ToString.PadLeft((length - 1), "0")
                GetMasterMaxNo = ReqdValue
                Exit Function
            End If
        Else

            ' A key that is neither "@" nor an uppercase A to Z, such as a lowercase letter or a
            ' digit, is replaced by "A".
            If Not (Asc(Key) >= 64 And Asc(Key) <= 90) Then
                Key = "A"
            End If
        End If
        Do While True
            ' Reads the digits after the letter from the highest existing value starting with Key,
            ' then adds 1. With no matching rows, Nvl substitutes "000", whose Substr from
            ' position 2 is "00", so the first code is Key followed by 001.
            sQry = "Select To_Number(Substr(Nvl(Max(" & colName & "),'" & sRep_Num & "'),2," & (length - 1) & "))+1 From " & tblName & " Where Substr(" & colName & " ,1,1) Like '" & Key & "'"
            DbCmd.CommandText = sQry
            Try
                DbCmd.Connection = ObjConnection.DbObject
                ObjConnection.DbConnection()
                Num_Value = CLng(DbCmd.ExecuteScalar)
                ' When the digits would overflow, the loop moves to the next letter and queries
                ' again (B to C), and Z wraps round to A. Each pass opens and closes the
                ' connection in Finally.
                If (Num_Value >= iNg_Length) Then
                    If (Asc(Key) > 64 And Asc(Key) < 90) Then
                        Key = Chr(Asc(Key) + 1)
                    ElseIf (Asc(Key) = 90) Then
                        Key = Chr(Asc(Key) - 25)
                    Else
                        ReqdValue = Key & Num_Value.ToString.PadLeft((length - 1), "0")
                        Exit Do
                    End If
                Else
                    ReqdValue = Key & Num_Value.ToString.PadLeft((length - 1), "0")
                    Exit Do
                End If
            Catch ex As Exception
                ErStr = ex.Message
                ChrStr = vbCr
                ChrPos = InStr(1, ErStr, ChrStr, vbTextCompare)
                If ChrPos > 0 Then
                    ErStr = Left(ErStr, ChrPos - 1) & Mid(ErStr, ChrPos + 2)
                End If
                retStat = ErStr
                Exit Do
            Finally
                ObjConnection.DbConnectionclose()
            End Try
        Loop
        GetMasterMaxNo = ReqdValue
    End Function


    ''' <summary>
    ''' Treats the session as signed in when Session("UserCode") has a non-empty value. A missing
    ''' entry gives Len 0, so the result is False.
    ''' </summary>
    Public Function validateSession() As Boolean

        If Len(Current.Session("UserCode")) = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Looks up the stored flags in Webrights for this module, menu id and the session's grpID. A
    ''' matching row grants View and sets Add and Edit where the stored value is 1; with no row,
    ''' every flag is False.
    ''' </summary>
    Public Function GetUserRights(ByVal sModule As String, ByVal sMenuId As String) As ClassUserRights

        Dim ErStr As String = "", ChrStr As String, ChrPos As Integer
        Dim UserRights As New ClassUserRights
        Dim Qstr As String = ""
        Dim Mstr As String = ""
        Dim ds As DataSet

        ds = New DataSet()
        Try
            ' Single quotes in the module and menu id are doubled so they stay inside the SQL
            ' literals. Nvl turns null flags into 0, and the menu column is trimmed before
            ' comparing.
            Qstr = " Select Nvl(Nadd,0) nadd," & "Nvl(Nedit,0) nedit, Nvl(Ndelete,0) ndelete " & _
                " From  Webrights " & _
                " Where Cmodule = '" & Replace(sModule, "'", "''") & "' and " & _
                " trim(Nsubmenu_id)  = '" & Replace(sMenuId, "'", "''") & "' and " & _
                "Grp_key = " & Current.Session("grpID")
            ' The status from DatasetFill is discarded. If no table comes back, Tables(0) throws
            ' and the Catch returns the rights object as first created.
            ds = Me.DatasetFill("USERRIGHTS", Qstr, Mstr)
            If ds.Tables(0).Rows.Count > 0 Then
                UserRights.View = True
                UserRights.Delete = IIf(ds.Tables(0).Rows(0)("ndelete") = 1, True, False)
                UserRights.Edit = IIf(ds.Tables(0).Rows(0)("nedit") = 1, True, False)
                UserRights.Add = IIf(ds.Tables(0).Rows(0)("nadd") = 1, True, False)
                UserRights.Delete = False
            Else
                UserRights.View = False
                UserRights.Delete = False
                UserRights.Edit = False
                UserRights.Add = False
            End If
            Return UserRights
        Catch ex As Exception
            Return UserRights
        Finally
            ds.Dispose()
        End Try
    End Function

    Public Function GetConnectionString() As String
        ' A missing key yields Nothing from AppSettings.
        Return ConfigurationManager.AppSettings.Item("cString")
    End Function

    ''' <summary>
    ''' Reads Session("uId"), a different key from the "UserCode" checked by validateSession.
    ''' ToString throws if the entry is absent.
    ''' </summary>
    Public Function GetUserCode() As String
        Return Current.Session("uId").ToString
    End Function

    Public Function GetIpAddress() As String
        Dim sIpAddress As String = ""
        Return sIpAddress
    End Function
    ''' <summary>
    ''' Appends an audit row to USERLOG inside the caller's transaction, so the log entry is kept or
    ''' rolled back together with the change it describes. Mode codes A, E and D are stored as Add,
    ''' Edit and Delete; any other mode is stored as passed. Returns True only when the insert
    ''' reports no error.
    ''' </summary>
    Public Function SaveLog(ByVal sLogName As String, ByVal sSerialNo As String, ByVal slogDesc As String, _
    ByVal sMode As String, ByVal dbcon As Object, ByVal dbTransaction As Object) As Boolean
        Try
            Dim sSql As String = ""
            Dim sError As String = ""

            sSql = ""
            sError = ""
            If sMode = "A" Then
                sMode = "Add"
            ElseIf sMode = "E" Then
                sMode = "Edit"
            ElseIf sMode = "D" Then
                sMode = "Delete"
            End If


            sSql = "Insert into USERLOG (MODULE,CLOGNAME,DDATE,SSERIALNO,ACTIVITY,NARRATION,US_CODE) Values "
            ' Quotes are doubled in each text value, and the narration is then cut to its first
            ' 500 characters. The date comes from the database's sysdate rather than the web
            ' server clock.
            sSql = sSql & "('WM', '" & Replace(sLogName, "'", "''") & "',sysdate ,'" & Replace(sSerialNo, "'", "''") & "','" & Replace(sMode, "'", "''") & "','" & Left(slogDesc.Replace("'", "''"), 500) & "','" & _
                   Me.GetUserCode & "')"

            ExecuteQuery(sSql, sError, dbcon, dbTransaction)

            If sError = "" Then Return True

            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when every character, once upper-cased, is A to Z or a digit. It stops at the
    ''' first other character, such as a space or hyphen, and returns False. An empty string returns
    ''' True.
    ''' </summary>
    Public Function ValidateAlpha(ByVal sString As String) As Boolean
        Dim sStr As Char() = sString.ToCharArray()
        Dim I As Integer
        ValidateAlpha = True
        For I = 0 To sStr.Length - 1
            If (Asc(sStr(I).ToString().ToUpper()) >= 65 And Asc(sStr(I).ToString().ToUpper()) <= 90) Then
                ValidateAlpha = True
            ElseIf (Asc(sStr(I).ToString().ToUpper()) >= 48 And Asc(sStr(I).ToString().ToUpper()) <= 57) Then
                ValidateAlpha = True
            Else
                ValidateAlpha = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the web server's local time rather than the database time.
    ''' </summary>
    Public Function GetCurrentDate(ByVal erstring As String) As DateTime
        Dim currDate As DateTime
        currDate = DateTime.Now
        Return currDate
    End Function

    ''' <summary>
    ''' The Catch turns any failure reading the configuration into "".
    ''' </summary>
    Public Function GetHelpUrl() As String
        Try
            Return ConfigurationManager.AppSettings.Item("HelpUrl")
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Formatting in the invariant culture keeps "/" as a literal slash, where the server culture
    ''' could substitute its own date separator.
    ''' </summary>
    Public Function GetDateString(ByVal dDate As Date, Optional sFormat As String = "dd/MM/yyyy") As String
        Return dDate.ToString(sFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Checks text in "dd/mm/yyyy hh:mi:ss AM" form and on success rewrites Dtstr month first; for
    ''' example, "05/03/2024 09:30:15 PM" becomes "03/05/2024 09:30:15 PM". On failure it stores a
    ''' message in Statstr and returns it. On success it returns Statstr as the caller passed it, so
    ''' callers should pass it in empty.
    ''' </summary>
    Public Function DateTimevalid(ByRef Dtstr As String, ByRef Statstr As String) As String
        Dim Dtval As String, MyDtstr As String, MyTmstr As String, MyAmstr As String, Mytime As String, _
        MyStr As String, MyPtr As Integer, MyPtr1 As Integer, MyPtr2 As Integer, Myhhstr As String, _
        MyMistr As String, Mysssecond As String, MyMistrnew As String
        Dim MyLtr1 As Integer, MyLtr2 As Integer
        If Dtstr.Length > 22 Then
            Statstr = "Enter in dd/mm/yyyy hh:mi:ss AM Format"
            Return Statstr
        End If

        MyLtr1 = Dtstr.Length
        MyPtr2 = Dtstr.IndexOf("/")
        If MyPtr2 = -1 Then
            Statstr = "Invalid Date Format.Enter in dd/mm/yyyy format"
            Return Statstr
        Else
            MyDtstr = Dtstr.Substring(0, MyPtr2)
            MyLtr1 = MyLtr1 - MyDtstr.Length
        End If
        ' Skips past the first slash: for "05/03/2024 09:30:15 PM", MyDtstr is "05" and Mystr
        ' becomes "03/2024 09:30:15 PM". The next step splits off "03" as the month and leaves
        ' "2024 09:30:15 PM".
        Mystr = Mid(Dtstr, MyPtr2 + 2, MyLtr1 - 1)
        MyPtr2 = Mystr.IndexOf("/")
        If MyPtr2 = -1 Then
            Statstr = "Invalid Date Format.Enter in dd/mm/yyyy format"
            Return Statstr
        Else
            MyMistr = Mystr.Substring(0, MyPtr2)
            MyLtr1 = MyLtr1 - MyMistr.Length
        End If
        Mystr = Mid(Mystr, MyPtr2 + 2, MyLtr1)
        If Dtstr.Length < 10 Then
            Statstr = "Invalid Date Format"
            Return Statstr
        Else
            Mysssecond = Mystr.Substring(0, 4)
            If Not Val(MyMistr) <= 12 Then
                Statstr = "Invalid Month "
                Return Statstr
            End If

            If Not Val(MyMistr) >= 1 Then
                Statstr = "Invalid Month "
                Return Statstr
            End If

            If Not Mysssecond.Length = 4 Then
                Statstr = "Invalid Date Year"
                Return Statstr
            End If

        End If
        Mystr = MyMistr + "/" + MyDtstr + "/" + Mysssecond
        MyStr = Mystr : MyStr = Trim(MyStr)
        ' The day is checked by letting IsDate parse the rebuilt month/day/year text, which it
        ' reads using the current culture's date order.
        If Not IsDate(MyStr) Then
            Statstr = "Invalid Day "
            Return Statstr
        End If
        If Not Dtstr.Length > 10 Then
        Else
            MyTmstr = Dtstr.Substring(MyStr.Length)
            MyTmstr = Trim(MyTmstr)
        End If
        ' A date with no time part ends here, leaving Dtstr as the month-first date alone.
        If MyTmstr = String.Empty Then
            Dtstr = MyStr : Return Statstr
        End If
        If Not MyTmstr.Length > 8 Then
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        Else
            ' The time is expected as eight characters, hh:mi:ss, so whatever follows position 8
            ' is taken as the AM or PM marker.
            MyAmstr = MyTmstr.Substring(8, MyTmstr.Length - 8)
            MyAmstr = Trim(MyAmstr)
        End If

        MyPtr = MyTmstr.IndexOf(":")
        If MyPtr = -1 Then
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        Else
            Myhhstr = MyTmstr.Substring(0, MyPtr)
            ' Walks the time by colons: from "09:30:15 PM" the hour is "09", then the minutes
            ' "30". The remainder "15 PM" loses its last two characters to give the seconds "15".
            MyMistrnew = Mid(MyTmstr, MyPtr + 2, MyTmstr.Length - 2)
        End If

        MyPtr = MyMistrnew.IndexOf(":")
        If MyPtr = -1 Then
            Statstr = "Enter time in hh:mi:ss AM Format"
            Return Statstr
        Else
            MyMistr = MyMistrnew.Substring(0, MyPtr)
            MyMistrnew = Mid(MyMistrnew, MyPtr + 2, MyMistrnew.Length - 2)
        End If
        Mysssecond = MyMistrnew.Substring(0, MyMistrnew.Length - 2)
        Mysssecond = Trim(Mysssecond)

        MyTmstr = Myhhstr + ":" + MyMistr + ":" + Mysssecond
        MyTmstr = Trim(MyTmstr)
        ' Hours go up to 12 only, a 12-hour clock paired with the AM/PM marker, and each part must
        ' be exactly two characters.
        If Not Len(Myhhstr) = 2 Or Val(Myhhstr) > 12 Then
            Statstr = "Invalid hh"
            Return Statstr
        End If
        If Not Len(MyMistr) = 2 Or Val(MyMistr) >= 60 Then
            Statstr = "Invalid mi"
            Return Statstr
        End If
        If Not Len(Mysssecond) = 2 Or Val(Mysssecond) >= 60 Then
            Statstr = "Invalid ss"
            Return Statstr
        End If
        If MyAmstr <> "AM" Then
            If MyAmstr <> "PM" Then
                Statstr = "Enter time in hh:mi:ss AM Format"
                Return Statstr
            End If
        End If

        Dtstr = MyStr + " " + MyTmstr + " " + MyAmstr
        Return Statstr

    End Function
    ''' <summary>
    ''' Applies the same normalisation as ConvertToDate but reports problems as text. It returns
    ''' "Invalid Month " for a month outside 1 to 12 and "Invalid Date Year" unless the year has
    ''' four characters. It returns "Invalid Day " when exact parsing fails or the input cannot be
    ''' split into three parts. On success it returns "" with Dtstr rewritten as dd/MM/yyyy, for
    ''' example "7-11-2023" to "07/11/2023".
    ''' </summary>
    Public Function Datevalidnew(ByRef Dtstr As String, ByRef Statstr As String) As String
        Statstr = ""
        Dim dDate As Date

        Dim parsed As Date
        Dim sFormat As String = "dd/MM/yyyy"
        Dim myLen As Integer
        Try
            Dtstr = Dtstr.Replace("-", "/")
            Dim sDa As String()
            sDa = Dtstr.Split("/")

            ' Dtstr is ByRef, so the zero-padded form reaches the caller even when a later check
            ' fails.
            If sDa(0).Length = 1 Then
                Dtstr = "0" & sDa(0) & "/"
            Else
                Dtstr = sDa(0) & "/"
            End If

            If sDa(1).Length = 1 Then
                Dtstr += "0" & sDa(1) & "/"
            Else
                Dtstr += sDa(1) & "/"
            End If
            Dtstr += sDa(2)
            If Not Val(sDa(1)) <= 12 Then
                Statstr = "Invalid Month "
                Return Statstr
            End If
            If Not Val(sDa(1)) >= 1 Then
                Statstr = "Invalid Month "
                Return Statstr
            End If
            myLen = sDa(2).Length
            If Not myLen = 4 Then
                Statstr = "Invalid Date Year"
                Return Statstr
            End If

            If Date.TryParseExact(Dtstr, sFormat, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, parsed) Then
                Dtstr = parsed.ToString(sFormat, CultureInfo.InvariantCulture)
                If Not IsDate(parsed) Then
                    Statstr = "Invalid Day "
                    Return Statstr
                End If

            Else
                Statstr = "Invalid Day "

            End If


        Catch ex As Exception
            Statstr = "Invalid Day "
        End Try
        Return Statstr


    End Function
End Class

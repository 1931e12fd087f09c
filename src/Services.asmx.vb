Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.IO
Imports System.Globalization


''' <summary>
''' Web methods here share one pattern. Each resets the ByRef bSuccess and Ermsg outputs, checks
''' sAuthenticationId through GenFunction, and then builds a SQL string for ClassDbFunctions.
''' Outcomes are reported through bSuccess and Ermsg, and many errors are also appended to the
''' service log by LogError.
''' </summary>
<WebServiceAttribute(Namespace:="http://tempuri.org/")> _
<WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service
    Inherits System.Web.Services.WebService

#Region "Provider"

    ''' <summary>
    ''' Returns up to 1000 patient rows whose PTD_EDDATE is at or after dDate, earliest edit first,
    ''' in a table named PATIENT. On an authentication failure it returns the empty DataSet created
    ''' below, not Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function Get_Patients(ByVal sAuthenticationId As String, ByVal dDate As Date, ByRef bSuccess As Boolean, ByRef Ermsg As String) As DataSet
        Dim cDBF As New ClassDbFunctions
        Dim dsMaster As New DataSet
        Dim sCommand As String = ""
        ' The ByRef outputs are reset first, so a caller that reuses variables from an earlier
        ' call never sees stale error text.
        bSuccess = True
        Ermsg = ""

        ' A failed check does not return at once. It clears bSuccess so that the query block is
        ' skipped and control falls through to the final Return.
        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "Get_Patients")
        End If

        If bSuccess = True Then
            ' The ordered query is wrapped in an outer select because Oracle assigns ROWNUM before
            ' ORDER BY. Filtering rownum<=1000 outside the subquery keeps the first 1000 rows of
            ' the sorted result, not 1000 unsorted rows that are then sorted.
            sCommand = " Select * from ("

            sCommand = sCommand & " SELECT E.HO_CODE PT_MH_CODE,  A.PT_NO PT_NO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE, "
            sCommand = sCommand & "A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE, A.PTC_SEX PTC_SEX, A.PTD_DOB PTD_DOB, A.PTN_DAYAGE PTN_DAYAGE, "
            sCommand = sCommand & "A.PTN_MONTHAGE PTN_MONTHAGE, A.PTN_YEARAGE PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1, "
            sCommand = sCommand & "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN, "
            sCommand = sCommand & "A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION, "
            sCommand = sCommand & "D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName, "
            sCommand = sCommand & "A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY, "
            sCommand = sCommand & "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE, "
            sCommand = sCommand & "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO, "
            sCommand = sCommand & "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS  "
            ' These are comma joins. The (+) marks below make REGION, RELIGION, USERS and MSTATUS
            ' outer joins, so a patient with no region still appears with a null REGION.
            ' SALUTATION is an inner join, so a patient without a matching SA_CODE is left out.
            sCommand = sCommand & "FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G "
            sCommand = sCommand & "Where  "
            sCommand = sCommand & "A.SA_CODE=B.SA_CODE "
            sCommand = sCommand & "and A.RG_CODE=C.RG_CODE(+) "
            sCommand = sCommand & "and A.RL_CODE=D.RL_CODE(+)  "
            sCommand = sCommand & "and A.US_CODE=F.US_CODE(+) "
            sCommand = sCommand & "and A.MS_CODE=G.MS_CODE(+) and "
            ' dDate is written as day/month/year 24-hour text and parsed back by to_date with the
            ' matching Oracle mask (HH pairs with hh24), so the two format strings must change
            ' together.
            sCommand = sCommand & " A.PTD_EDDATE>=to_date('" & dDate.ToString("dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss') order by A.PTD_EDDATE"

            sCommand = sCommand & " ) where rownum<=1000"

            ' The test after this call treats any text in Ermsg as failure, which is why Ermsg is
            ' cleared on entry.
            dsMaster = cDBF.DatasetFill("PATIENT", sCommand, Ermsg)

            If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "Get_Patients")
        End If
        Return dsMaster
    End Function

    ''' <summary>
    ''' Returns up to 1000 appointment rows from advbookblck edited at or after dDate, ordered by
    ''' DOD_EDDATE, in a table named APPOINTMENT. An authentication failure, a reported fill error
    ''' or an exception all return Nothing with bSuccess False.
    ''' </summary>
    <WebMethod()> _
   Public Function GetAppointmentDetails(ByVal sAuthenticationId As String, ByVal dDate As Date, ByRef bSuccess As Boolean, ByRef Ermsg As String) As DataSet
        Dim cDBF As New ClassDbFunctions
        Dim dsMaster As New DataSet
        Dim sCommand As String = ""
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "GetAppointmentDetails")
        End If

        If bSuccess = True Then
            Try


                sCommand = " Select * from ("

                sCommand = sCommand & " SELECT  A.LH_CODE   LH_CODE   ,  A.BK_SLNO BK_SLNO  ,  A.MH_CODE PT_MH_CODE,  A.PT_NO PT_NO ,  I.SAC_ALIAS  PTC_TITLE, "
                sCommand = sCommand & "A.PTC_NAME  PTC_NAME , nvl(A.PTC_ADD1,'')   PTC_ADD1 , nvl(A.PTC_MOBILE,'')  PTC_MOBILE , nvl(A.PTC_EMAIL,'')  PTC_EMAIL, "
                ' Flag columns such as PTC_STANDBY, PTC_MARK, PTC_CONFIRM and ADC_CANCEL default
                ' to 'N' through nvl, so a missing value reads as not set.
                sCommand = sCommand & "A.PTD_DATE  PTD_DATE, A.DON_TOKEN  DON_TOKEN, B.DOC_NAME  DOCTOR , D.CSC_DESC  CESSION  , nvl(A.PTC_STANDBY,'N')  PTC_STANDBY  , "
                sCommand = sCommand & "nvl(A.PTC_MARK,'N')  PTC_MARK, A.PTD_DATETIME  PTD_DATETIME , A.PTD_TODATETIME  PTD_TODATETIME    , "
                sCommand = sCommand & "nvl(A.PTC_REMARKS,'')   PTC_REMARKS, A.DOD_EDDATE  DOD_EDDATE, nvl(G.USC_NAME,'')  CREATEDBY , "
                sCommand = sCommand & "nvl(A.PTC_CONFIRM,'N')  PTC_CONFIRM ,  nvl(A.ADC_CANCEL,'N')  ADC_CANCEL , A.ADV_CANCELREMARK  ADV_CANCELREMARK  , "
                sCommand = sCommand & "A.ADV_FROM  ADV_FROM , A.ADV_EDDATE  ADV_EDDATE ,C.SPC_DESC SPECIALITY    "
                ' MultiHospital is joined twice: E matches the appointment's MH_CODE and F its
                ' LH_CODE, so both codes must exist there. Users, Patient and salutation are outer
                ' joins, which keep appointments that have no creator, no registered patient
                ' number or no title.
                sCommand = sCommand & "from advbookblck A, Doctor B, Speciality C, CSession D,MultiHospital E,MultiHospital F,Users G,Patient H,salutation I where   "
                sCommand = sCommand & "A.DO_CODE=B.DO_CODE and B.SP_CODE=C.SP_CODE and A.CS_CODE=D.CS_CODE AND  "
                sCommand = sCommand & "A.MH_CODE=E.MH_CODE and A.CS_CODE=D.CS_CODE AND A.US_CODE=G.US_CODE(+) AND  "
                sCommand = sCommand & "A.PT_NO=H.PT_NO(+) and A.SA_CODE=I.SA_CODE(+) and  "
                sCommand = sCommand & "A.LH_CODE=F.MH_CODE  "
                ' InvariantCulture keeps the date separators as slashes whatever the server's
                ' regional settings are, so the text always fits the to_date mask.
                sCommand = sCommand & "and A.ADV_EDDATE >= to_date('" & dDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                sCommand = sCommand & " order by A.DOD_EDDATE "
                sCommand = sCommand & " ) where rownum<=1000"

                dsMaster = cDBF.DatasetFill("APPOINTMENT", sCommand, Ermsg)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "GetAppointmentDetails") : Return Nothing
                bSuccess = True

                Return dsMaster
            Catch ex As Exception
                ' Exceptions reach the caller only through Ermsg; unlike the reported-error branch
                ' above, they are not written to the service log.
                bSuccess = False
                Ermsg = ex.Message
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns up to 1000 visit-detail rows edited at or after dDate, with their visit header,
    ''' doctor, speciality, session and user, ordered by VSD_EDDATE in a table named VISIT. Any
    ''' failure returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function GetVisitDetails(ByVal sAuthenticationId As String, ByVal dDate As Date, ByRef bSuccess As Boolean, ByRef Ermsg As String) As DataSet
        Dim cDBF As New ClassDbFunctions
        Dim dsMaster As New DataSet
        Dim sCommand As String = ""
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "GetVisitDetails")
        End If

        If bSuccess = True Then
            Try
                sCommand = " Select * from ("
                ' MH_CODE falls back to the hospital's HO_CODE when the visit header has none.
                sCommand = sCommand & " Select nvl(A.MH_CODE,F.HO_CODE) MH_CODE,  A.VS_NO VS_NO, A.VSD_DATE VSD_DATE, A.VSC_SLNO VSC_SLNO, "
                sCommand = sCommand & "F.HO_CODE PT_MH_CODE, B.PT_NO PT_NO, C.DOC_NAME DOCTOR , D.SPC_DESC  SPECIALITY, E.CSC_DESC CESSION, "
                sCommand = sCommand & "B.VSN_TOKEN VSN_TOKEN, A.VSC_CANCEL VSC_CANCEL, G.USC_NAME VISITBY, B.VSN_ORDER VSN_ORDER, B.VSC_STATUS VSC_STATUS, "
                sCommand = sCommand & "B.VSC_ENTRY VSC_ENTRY, B.PTC_STANDBY PTC_STANDBY, B.VSD_EDDATE VSD_EDDATE, B.VSD_APPTIME VSD_APPTIME, "
                sCommand = sCommand & "B.VSD_DATETIME VSD_DATETIME, B.VSD_TOAPPTIME  VSD_TOAPPTIME, B.VSD_VISTFOLLOWUPDT VSD_VISTFOLLOWUPDT "
                ' Only Users is an outer join here, so a visit whose doctor, speciality or session
                ' code has no match is left out of the result.
                sCommand = sCommand & "from visitmast A, visitdetl B,doctor c, speciality D, csession e ,hospital f,Users G "
                sCommand = sCommand & "where   A.VSC_SLNO=B.VSC_SLNO  "
                sCommand = sCommand & "and B.DO_CODE=C.DO_CODE and "
                sCommand = sCommand & "C.SP_CODE=D.SP_CODE and "
                sCommand = sCommand & "B.CS_CODE  =E.CS_CODE and "
                sCommand = sCommand & "B.US_CODE=G.US_CODE(+) and "
                sCommand = sCommand & " B.VSD_EDDATE >= to_date('" & dDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                sCommand = sCommand & " order by B.VSD_EDDATE) where rownum<=1000"

                dsMaster = cDBF.DatasetFill("VISIT", sCommand, Ermsg)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "GetVisitDetails") : Return Nothing
                bSuccess = True

                Return dsMaster
            Catch ex As Exception
                bSuccess = False
                Ermsg = ex.Message
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns True when no USERS row has the given name, meaning the name is free. The name is
    ''' trimmed and uppercased first, matching the uppercase form AddUser stores, so 'bob ' and
    ''' 'BOB' count as the same user.
    ''' </summary>
    <WebMethod()> _
    Public Function CheckUserAvailable(ByVal sAuthenticationId As String, ByVal sUserName As String, ByRef bSuccess As Boolean, ByRef Ermsg As String) As Boolean
        Dim cDBF As New ClassDbFunctions
        Dim dsMaster As New DataSet
        Dim sCommand As String = ""
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "CheckUserAvailable")
        End If

        If bSuccess = True Then
            Try
                sCommand = "Select * From Users Where USC_NAME = '" & SqlText(sUserName.Trim.ToUpper) & "'"
                dsMaster = cDBF.DatasetFill("User", sCommand, Ermsg)
                ' A fill error returns False, the same value as "name taken", so callers must read
                ' bSuccess to tell the two apart.
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "CheckUserAvailable") : Return False
                bSuccess = True
                ' The query does not filter on USC_STATUS, so any matching row, inactive or not,
                ' makes the name unavailable.
                If dsMaster.Tables(0).Rows.Count > 0 Then
                    Return False
                Else
                    Return True
                End If
            Catch ex As Exception
                bSuccess = False
                Ermsg = ex.Message
                Return False
            End Try
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts one user from the first row of dsUser's first table; any other rows are ignored. The
    ''' method makes no availability check of its own. It returns ExecuteQuery's result for the
    ''' insert, or 0 on a reported error or exception.
    ''' </summary>
    <WebMethod()> _
    Public Function AddUser(ByVal sAuthenticationId As String, ByVal dsUser As DataSet, ByRef bSuccess As Boolean, ByRef Ermsg As String) As Integer
        Dim cdbf As New ClassDbFunctions
        Dim intMaxUserNo As Integer
        Dim sEncriptPass As String
        Dim sFields As String = ""
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "AddUser")
        End If

        If bSuccess = True Then
            Try
                ' The new US_CODE comes from GetMasterMaxNo for the USERS table's US_CODE column,
                ' and it is used only if Ermsg stays empty.
                Dim sUserCode As String = cdbf.GetMasterMaxNo(dsUser.Tables(0).Rows(0).Item("USERNAME"), "USERS", "US_CODE", 4, Ermsg)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "AddUser") : Return 0

                ' Only the EncriptPass result is placed in USC_PASS; the password as supplied
                ' never appears in the SQL text.
                sEncriptPass = (cdbf.EncriptPass(dsUser.Tables(0).Rows(0).Item("Password").ToString))
                sFields = " Insert Into Users (USC_NAME, USC_ALIAS, USC_STATUS, USC_PASS, USC_REALNAME, USC_EMAIL, USC_MOBILENO,  LAST_EDDATE, "
                ' DataRow column lookup ignores case, so the USERNAME read above and UserName here
                ' refer to the same column. The name is uppercased after quoting, so stored names
                ' are always uppercase.
                sFields = sFields & " US_CODE) Values ('" & SqlText(dsUser.Tables(0).Rows(0).Item("UserName")).ToUpper & "', '" & SqlText(dsUser.Tables(0).Rows(0).Item("AliasName")) & "', "
                sFields = sFields & " '" & SqlText(dsUser.Tables(0).Rows(0).Item("Active")) & "','" & sEncriptPass & "','" & SqlText(dsUser.Tables(0).Rows(0).Item("RealName")) & "',"
                ' LAST_EDDATE takes the database's sysdate, not the web server's clock.
                sFields = sFields & " '" & SqlText(dsUser.Tables(0).Rows(0).Item("Email")) & "','" & SqlText(dsUser.Tables(0).Rows(0).Item("Mobile")) & "',sysdate,"
                sFields = sFields & " '" & sUserCode & "') "
                intMaxUserNo = cdbf.ExecuteQuery(sFields, Ermsg)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "AddUser") : Return 0
                bSuccess = True

                Return intMaxUserNo
            Catch ex As Exception
                bSuccess = False
                Ermsg = ex.Message
                Return 0
            End Try
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Updates alias, real name, mobile, email and status for the user named in the first row of
    ''' dsUser. The user name itself only selects the row and cannot be changed this way.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateUser(ByVal sAuthenticationId As String, ByVal dsUser As DataSet, ByRef bSuccess As Boolean, ByRef Ermsg As String) As Integer
        Dim cdbf As New ClassDbFunctions
        Dim intRowsAffected As Integer
        Dim sQuery As String = ""
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "UpdateUser")
        End If

        If bSuccess = True Then
            Try
                sQuery = " UPDATE USERS SET USC_ALIAS='" & SqlText(dsUser.Tables(0).Rows(0).Item("AliasName")) & "',"
                sQuery = sQuery & "USC_REALNAME='" & SqlText(dsUser.Tables(0).Rows(0).Item("RealName")) & "',"
                sQuery = sQuery & "USC_MOBILENO='" & SqlText(dsUser.Tables(0).Rows(0).Item("Mobile")) & "',"
                sQuery = sQuery & "USC_EMAIL='" & SqlText(dsUser.Tables(0).Rows(0).Item("Email")) & "',"
                sQuery = sQuery & "USC_STATUS='" & SqlText(dsUser.Tables(0).Rows(0).Item("Active")) & "' "
                ' The WHERE clause uses the uppercased name, the form AddUser stores, so
                ' mixed-case input still finds the user.
                sQuery = sQuery & "WHERE USC_NAME='" & SqlText(dsUser.Tables(0).Rows(0).Item("UserName")).ToUpper & "' "

                intRowsAffected = cdbf.ExecuteQuery(sQuery, Ermsg)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "UpdateUser") : Return 0
                bSuccess = True

                Return intRowsAffected
            Catch ex As Exception
                bSuccess = False
                Ermsg = ex.Message
                Return 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Replaces USC_PASS for one user. The new password is trimmed and uppercased before
    ''' EncriptPass, so 'abc ' and 'ABC' store the same value. The user name is normalised the same
    ''' way for the WHERE match.
    ''' </summary>
    <WebMethod()> _
    Public Function UpdateUserPassword(ByVal sAuthenticationId As String, ByVal sUserName As String, ByVal sPassword As String, ByRef bSuccess As Boolean, ByRef Ermsg As String) As Integer
        Dim cdbf As New ClassDbFunctions
        Dim intRowsAffected As Integer
        Dim sQuery As String = ""
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "UpdateUserPassword")
        End If

        If bSuccess = True Then
            Try
                sPassword = cdbf.EncriptPass(sPassword.Trim.ToUpper)

                sQuery = " UPDATE USERS SET USC_PASS='" & sPassword & "' "
                sQuery = sQuery & "WHERE USC_NAME= '" & SqlText(sUserName.Trim.ToUpper) & "' "

                intRowsAffected = cdbf.ExecuteQuery(sQuery, Ermsg)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "UpdateUserPassword") : Return 0
                bSuccess = True

                Return intRowsAffected
            Catch ex As Exception
                bSuccess = False
                Ermsg = ex.Message
                Return 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Rewrites a user's 'OP' rights for the listed modules in one transaction. It resolves the
    ''' user code from US_NAME in the first row, deletes existing OP rows for every MOC_DESC in the
    ''' table, then inserts one row per table row. It returns the summed insert results, or 0 on
    ''' failure, with nothing committed.
    ''' </summary>
    <WebMethod()> _
   Public Function UpdateRights(ByVal sAuthenticationId As String, ByVal dsRights As DataSet, ByRef bSuccess As Boolean, ByRef Ermsg As String) As Integer
        Dim cdbf As New ClassDbFunctions
        Dim intRowsAffected As Integer
        ' This method opens its own OleDb connection so that the lookup, the delete and the
        ' inserts can share one transaction passed to ClassDbFunctions.
        Dim connection As New OleDbConnection()
        Dim sTrans As OleDbTransaction = Nothing
        Dim sQuery As String = ""
        Dim sUserCode As String
        Dim i As Integer
        bSuccess = True
        Ermsg = ""

        If Not (New GenFunction).IsServiceAuthenticationId(sAuthenticationId) Then
            Ermsg = "Authentication Id Mismatchecd..."
            bSuccess = False
            LogError(Ermsg, "UpdateRights")
        End If

        ' Here an authentication failure returns immediately, before any connection is opened.
        If bSuccess = False Then Return 0

        ' An empty table is rejected up front: Rows(0) is read below for the user name, and an
        ' empty module list would produce the invalid clause IN ().
        If dsRights.Tables(0).Rows.Count = 0 Then bSuccess = False : Ermsg = "Null values." : Return 0

        Try
            If connection.State = ConnectionState.Closed Or connection.State = ConnectionState.Broken Then
                connection.ConnectionString = ConfigurationManager.AppSettings("ConnString")
                connection.Open()
            End If
        Catch ex As Exception
            bSuccess = False
            Ermsg = ex.Message
            Return 0
        End Try

        Try

            ' Everything from here runs inside this transaction. An early Return skips Commit and
            ' leaves the Finally block to roll the work back.
            sTrans = connection.BeginTransaction

            sQuery = "SELECT US_CODE FROM USERS WHERE USC_NAME='" & SqlText(dsRights.Tables(0).Rows(0).Item("US_NAME")).ToUpper & "'"

            sUserCode = cdbf.SingleValue(sQuery, Ermsg, connection, sTrans)
            If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "UpdateRights") : Return 0
            ' An empty result means no USERS row has that name; nothing has been written at this
            ' point.
            If sUserCode = "" Then bSuccess = False : Ermsg = "User does not exsit." : Return 0

            sQuery = " DELETE FROM RIGHTS WHERE US_CODE='" & sUserCode & "' AND RTC_OPTION='OP' AND  "
            sQuery = sQuery & " MO_CODE IN (SELECT MO_CODE FROM MODULES WHERE MOC_DESC IN "
            Dim sModules As String = ""
            ' Builds a quoted, comma-separated list; for example, rows with MOC_DESC A and B give
            ' 'A','B'. The delete therefore covers exactly the modules being rewritten and leaves
            ' the user's other modules untouched.
            For i = 0 To dsRights.Tables(0).Rows.Count - 1
                If i > 0 Then sModules = sModules & ","
                sModules = sModules & "'" & SqlText(dsRights.Tables(0).Rows(i).Item("MOC_DESC")) & "'"
            Next
            sQuery = sQuery & " (" & sModules & ")) "
            cdbf.ExecuteQuery(sQuery, Ermsg, connection, sTrans)
            If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "UpdateRights") : Return 0
            intRowsAffected = 0

            For i = 0 To dsRights.Tables(0).Rows.Count - 1
                sQuery = " INSERT INTO RIGHTS (US_CODE, MO_CODE, RTC_OPTION, RTC_ADD, RTC_EDIT, RTC_DELETE, RTC_PROCESS,RTC_PRINT) "
                ' MO_CODE is resolved from the description inside the INSERT itself, so the caller
                ' supplies only module names. RTC_PRINT is always written as 'N'.
                sQuery = sQuery & " VALUES('" & sUserCode & "',(SELECT MO_CODE FROM MODULES WHERE MOC_DESC='" & SqlText(dsRights.Tables(0).Rows(i).Item("MOC_DESC")) & "' ),"
                sQuery = sQuery & " 'OP','" & SqlText(dsRights.Tables(0).Rows(i).Item("NADD")) & "','" & SqlText(dsRights.Tables(0).Rows(i).Item("NEDIT")) & "',"
                sQuery = sQuery & " '" & SqlText(dsRights.Tables(0).Rows(i).Item("NDELETE")) & "','" & SqlText(dsRights.Tables(0).Rows(i).Item("NADD")) & "','N')"
                ' Results are summed across the inserts, so the return value covers every row in
                ' the table, not just the last statement.
                intRowsAffected = intRowsAffected + cdbf.ExecuteQuery(sQuery, Ermsg, connection, sTrans)
                If Ermsg <> "" Then bSuccess = False : LogError(Ermsg, "UpdateRights") : Return 0
            Next

            sTrans.Commit()

            bSuccess = True

            Return intRowsAffected

        Catch ex As Exception
            bSuccess = False
            Ermsg = ex.Message
            Return 0
        Finally
            ' After Commit an OleDbTransaction's Connection becomes Nothing, so this rollback runs
            ' only when an early Return or an exception left the transaction open. The connection
            ' is closed either way.
            If sTrans IsNot Nothing AndAlso sTrans.Connection IsNot Nothing Then sTrans.Rollback()
            connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Turns a field value into SQL literal text. Nothing and DBNull become an empty string, and
    ''' each single quote is doubled, so it's becomes it''s and stays inside the surrounding quotes.
    ''' Any other non-null value goes through CStr, so numbers are accepted too.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Appends one line of the form "time : function  : message" to ErrorLog\ServiceLog.txt under
    ''' the site root; append mode keeps earlier entries. A write failure is swallowed and shows
    ''' only as a False return, which no caller here reads, so logging never changes a web method's
    ''' outcome.
    ''' </summary>
    Private Function LogError(ByVal ErrorMessage As String, ByVal sFuncName As String) As Boolean
        Try
            Dim writer = New StreamWriter(Server.MapPath("~\ErrorLog\ServiceLog.txt"), True)
            writer.WriteLine(DateTime.Now.ToString + " : " + sFuncName + "  : " + ErrorMessage)
            writer.Close()
            writer.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The users of USERS. USC_NAME is kept in capitals and USC_PASS in the form that
    ''' ClassDbFunctions.EncriptPass gives, as Services.asmx writes them.
    ''' </summary>
    Public Class UserProfileBLL

        Private Shared Function EncriptPass(ByVal sPass As String) As String
            Return New Global.Cylaza.Sysatro.RestAPI.ClassDbFunctions().EncriptPass(sPass)
        End Function

        ''' <summary>
        ''' Throws when the name and password match no user.
        ''' </summary>
        Public Function ValidateUser(ByVal sUserName As String, ByVal sPassword As String) As UserProfileDto
            Dim dt As DataTable = DataAccess.GetDataTable("SELECT * FROM USERS WHERE USC_NAME = UPPER(@p0) AND USC_PASS = @p1",
                                                          Trim(sUserName), EncriptPass(sPassword & ""))
            If dt.Rows.Count = 0 Then Throw New Exception("Invalid username or password")
            Dim dr As DataRow = dt.Rows(0)
            Return New UserProfileDto With {.UserCode = dr("US_CODE") & "", .UserName = dr("USC_NAME") & "", .UserRealName = dr("USC_REALNAME") & "",
                                            .UserEmail = dr("USC_EMAIL") & "", .UserMobileNo = dr("USC_MOBILENO") & "",
                                            .DoctorCode = dr("DO_CODE") & "", .DefaultHospital = dr("MH_CODE") & ""}
        End Function

        ''' <summary>
        ''' False when the current password is not the user's.
        ''' </summary>
        Public Function ChangePassword(ByVal sUserCode As String, ByVal sCurrentPassword As String, ByVal sNewPassword As String, Optional ByVal bCheckCurrent As Boolean = True) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE USERS SET USC_PASS = @p0, LAST_EDDATE = now() WHERE US_CODE = @p1 AND (NOT @p3 OR USC_PASS = @p2)",
                                              EncriptPass(sNewPassword), sUserCode, EncriptPass(sCurrentPassword & ""), bCheckCurrent) > 0
        End Function

        ''' <summary>
        ''' The users (USERS): UserCode, UserName, UserAlias, RealName, Status, DoctorCode, HospitalCode.
        ''' </summary>
        Public Function RetrieveAsDt() As DataTable
            Return DataAccess.GetDataTable("SELECT US_CODE AS ""UserCode"", USC_NAME AS ""UserName"", USC_ALIAS AS ""UserAlias"", USC_REALNAME AS ""RealName"", " &
                                           "USC_STATUS AS ""Status"", DO_CODE AS ""DoctorCode"", MH_CODE AS ""HospitalCode"" FROM USERS ORDER BY US_CODE")
        End Function

        ''' <summary>
        ''' The user code the portal's work is saved under (the portal settings of the first
        ''' hospital that has them): psc_defportaluscode.
        ''' </summary>
        Public Function Getusercode() As DataTable
            Return DataAccess.GetDataTable("SELECT PSC_DEFPORTALUSCODE AS ""psc_defportaluscode"" FROM PORTALSETTINGS ORDER BY MH_CODE LIMIT 1")
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>
    ''' The clients of the NMC statistics API (NMCAPIUSER) with their tokens, and the visits and
    ''' admissions it reports.
    ''' </summary>
    Public Class NmcApiBLL

        ''' <summary>
        ''' 1 when the client id and secret match, else 0.
        ''' </summary>
        Public Function ValidateUser(ByVal sClientId As String, ByVal sClientSecret As String) As Integer
            ' The COUNT of rows holding both the client id and the secret is handed back as it
            ' comes, so 0 is the only value that means no match.
            Return DataAccess.ExecuteScalar("SELECT COUNT(*) FROM NMCAPIUSER WHERE NAU_CLIENTID = @p0 AND NAU_SECRET = @p1", sClientId, sClientSecret)
        End Function

        ''' <summary>
        ''' Stores the token on the client's row and stamps NAU_TOKENDATE with clock_timestamp(),
        ''' the database clock at this statement, which GetTokenValidity later subtracts from. An
        ''' unknown client id updates no row.
        ''' </summary>
        Public Sub GenerateTokenData(ByVal sClientId As String, ByVal sToken As String)
            DataAccess.ExecuteNonQuery("UPDATE NMCAPIUSER SET NAU_TOKEN = @p1, NAU_TOKENDATE = clock_timestamp() WHERE NAU_CLIENTID = @p0", sClientId, sToken)
        End Sub

        ''' <summary>
        ''' Returns the token last written by GenerateTokenData. The &amp; "" turns a missing row
        ''' (Nothing) or a null token (DBNull) into "".
        ''' </summary>
        Public Function GetApIToken(ByVal sClientId As String) As String
            Return DataAccess.ExecuteScalar("SELECT NAU_TOKEN FROM NMCAPIUSER WHERE NAU_CLIENTID = @p0", sClientId) & ""
        End Function

        ''' <summary>
        ''' Seconds since the token was made; "" for an unknown token.
        ''' </summary>
        Public Function GetTokenValidity(ByVal sToken As String) As String
            ' The age is the database clock minus the stamp set by GenerateTokenData, in seconds
            ' and possibly with a fraction. For example, a token stamped 90 seconds ago gives
            ' about "90". With no matching token the scalar is empty, and & "" makes the result
            ' "".
            Return DataAccess.ExecuteScalar("SELECT EXTRACT(EPOCH FROM clock_timestamp() - NAU_TOKENDATE) FROM NMCAPIUSER WHERE NAU_TOKEN = @p0", sToken) & ""
        End Function

        ''' <summary>
        ''' Finds the group hospital by MHC_HFIDABDM, together with the OS sender id of the HOSPITAL
        ''' row it points to. The LEFT JOIN still returns the hospital, with a null HOC_OSSENDERID,
        ''' when no HOSPITAL row matches.
        ''' </summary>
        Public Function GetMultihospitalDetails(ByVal sHfidABDM As String) As DataTable
            Return DataAccess.GetDataTable("SELECT M.MHC_DESC AS ""MHC_DESC"", M.MH_CODE AS ""MH_CODE"", M.MHD_NMCDATASTARTDATE AS ""MHD_NMCDATASTARTDATE"", " &
                                           "H.HOC_OSSENDERID AS ""HOC_OSSENDERID"" FROM MULTIHOSPITAL M LEFT JOIN HOSPITAL H ON H.HO_CODE = M.HO_CODE " &
                                           "WHERE M.MHC_HFIDABDM = @p0", sHfidABDM)
        End Function

        ''' <summary>
        ''' Each VISITDETL row of a visit gives its own row, so a visit with two details appears
        ''' twice.
        ''' </summary>
        Public Function GetVisitDataList(ByVal dFrom As Date, ByVal dTo As Date, ByVal sHospitalCode As String) As DataTable
            ' BETWEEN includes both @p0 (dFrom) and @p1 (dTo) as passed, with time of day
            ' included. @p2 is the hospital. A null VSC_CANCEL counts as not cancelled.
            ' TRANSACTION_TYPE is '0' only for visit type 'N', and '1' for any other value,
            ' including null. The department comes from the doctor's speciality, so it is null
            ' when either is missing.
            Return DataAccess.GetDataTable(
                "SELECT P.PTC_PTNAME AS ""PTC_NAME"", M.VS_NO AS ""VISIT_ID"", P.PTN_YEARAGE AS ""PTN_YEARAGE"", " &
                "TO_CHAR(P.PTD_DOB, 'YYYY') AS ""year_of_birth"", CONCAT_WS(' ', P.PTC_LOADD1, P.PTC_LOADD2, P.PTC_LOADD3) AS ""ADDRESS"", " &
                "P.PT_NO AS ""PT_NO"", P.PTC_MOBILE AS ""PATIENT_MOBILE_NUMBER"", CASE D.VSC_VISITTYPE WHEN 'N' THEN '0' ELSE '1' END AS ""TRANSACTION_TYPE"", " &
                "S.SPC_DESC AS ""DEPARTMENT_VISITED_NAME"", S.SP_CODE AS ""DEPARTMENT_VISITED_CODE"", M.VSD_DATE AS ""VSD_DATE"" " &
                "FROM VISITMAST M JOIN VISITDETL D ON D.VSC_SLNO = M.VSC_SLNO JOIN PATIENT P ON P.PT_NO = D.PT_NO " &
                "LEFT JOIN DOCTOR C ON C.DO_CODE = D.DO_CODE LEFT JOIN SPECIALITY S ON S.SP_CODE = C.SP_CODE " &
                "WHERE M.MH_CODE = @p2 AND M.VSD_DATE BETWEEN @p0 AND @p1 AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' ORDER BY M.VSD_DATE", dFrom, dTo, sHospitalCode)
        End Function

        Public Function GetVisitDataListforIP(ByVal dFrom As Date, ByVal dTo As Date, ByVal sHospitalCode As String) As DataTable
            ' Same shape as GetVisitDataList but keyed on the admission date IPD_DATE, with the
            ' mobile number under PTC_MOBILE. Every admission in the range is returned, since
            ' there is no cancellation test.
            Return DataAccess.GetDataTable(
                "SELECT P.PTC_PTNAME AS ""PTC_PTNAME"", A.IP_NO AS ""IP_NO"", P.PTN_YEARAGE AS ""PTN_YEARAGE"", " &
                "TO_CHAR(P.PTD_DOB, 'YYYY') AS ""year_of_birth"", CONCAT_WS(' ', P.PTC_LOADD1, P.PTC_LOADD2, P.PTC_LOADD3) AS ""ADDRESS"", " &
                "P.PT_NO AS ""PT_NO"", P.PTC_MOBILE AS ""PTC_MOBILE"", S.SPC_DESC AS ""DEPARTMENT_VISITED_NAME"", S.SP_CODE AS ""DEPARTMENT_VISITED_CODE"", " &
                "A.IPD_DATE AS ""IPD_DATE"" FROM IPADMISSION A JOIN PATIENT P ON P.PT_NO = A.PT_NO " &
                "LEFT JOIN DOCTOR C ON C.DO_CODE = A.DO_CODE LEFT JOIN SPECIALITY S ON S.SP_CODE = C.SP_CODE " &
                "WHERE A.MH_CODE = @p2 AND A.IPD_DATE BETWEEN @p0 AND @p1 ORDER BY A.IPD_DATE", dFrom, dTo, sHospitalCode)
        End Function

    End Class

End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientBLL

        ''' <summary>
        ''' The patients that match the criteria, whose fields are PatientDto's property names.
        ''' </summary>
        Public Function Retrieve(ByVal oCriteria As Criteria) As List(Of PatientDto)
            Dim columns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"PtNo", "PT_NO"}, {"PtdRenewDate", "PTD_RENEWDATE"}, {"SchemeCode", "PTC_SCHEME"}, {"MultiHospitalCode", "MH_CODE"}}
            Dim values As New List(Of Object)
            Dim sSql As String = "SELECT PT_NO, PTD_RENEWDATE, PTC_SCHEME, MH_CODE FROM PATIENT"
            If oCriteria IsNot Nothing AndAlso oCriteria.Conditions.Count > 0 Then
                sSql &= " WHERE " & HospitalBLL.CriteriaSql(oCriteria, columns, values)
            End If
            Dim lst As New List(Of PatientDto)
            For Each dr As DataRow In DataAccess.GetDataTable(sSql & " ORDER BY PT_NO", values.ToArray).Rows
                lst.Add(New PatientDto With {
                    .PtNo = dr("PT_NO") & "",
                    .PtdRenewDate = If(IsDBNull(dr("PTD_RENEWDATE")), Date.MinValue, dr("PTD_RENEWDATE")),
                    .SchemeCode = dr("PTC_SCHEME") & "",
                    .MultiHospitalCode = dr("MH_CODE") & ""})
            Next
            Return lst
        End Function

        ''' <summary>
        ''' The patient with his admission: with sType IP the admission sIpNo (no row when it is
        ''' not his), else his latest admission if he has one. PatientName is his name with the
        ''' salutation's alias, PTC_LOPHONE his phone, SalutationCode his salutation, sc_code his scheme and
        ''' scc_onlineappointmentfee whether it asks a fee for an online appointment. The last two arguments are not used.
        ''' </summary>
        Public Function GetPatientById(ByVal sPatientId As String, ByVal sType As String, ByVal sIpNo As String, ByVal s1 As String, ByVal s2 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", P.PTC_LOADD1 AS ""PTC_LOADD1"", P.PTC_LOADD2 AS ""PTC_LOADD2"", " &
                                           "P.PTC_LOADD3 AS ""PTC_LOADD3"", P.PTC_LOADD4 AS ""PTC_LOADD4"", P.PTN_YEARAGE AS ""PTAGE"", P.PTC_BLOODGROUP AS ""BLOODGROUP"", " &
                                           "to_char(P.PTD_DOB, 'DD/MM/YYYY') AS ""PTD_DOB"", P.PTC_EMAIL AS ""PTC_EMAIL"", P.PTC_FATHERNAME AS ""PTC_FATHERNAME"", P.PTC_SEX AS ""GENDER"", " &
                                           "P.PTC_GUARDIAN AS ""PTC_GUARDIAN"", P.MH_CODE AS ""PT_MH_CODE"", C.CUC_NAME AS ""INSURANCENAME"", I.IP_NO AS ""IP_NO"", " &
                                           "D.DOC_NAME AS ""LASTVISITEDDOCTOR"", P.PTC_MARITAL AS ""MARRITALSTATUS"", P.PTC_MOBILE AS ""PTC_MOBILE"", P.PTC_MOTHERNAME AS ""PTC_MOTHERNAME"", " &
                                           "P.PTC_NATIONALITY AS ""PTC_NATIONALITY"", P.PTC_OCCUPATION AS ""OCCUPATION"", N.NSC_DESC AS ""NURSTATION"", I.DO_CODE AS ""DOCTORCODE"", " &
                                           "D.DOC_NAME AS ""DOC_NAME"", T.PTC_DESC AS ""PTC_DESC"", P.PTC_NEXTOFKIN AS ""NEXTOFKIN"", P.PTC_KINRELATION AS ""KINRELATION"", " &
                                           "P.PTC_RELIGION AS ""RELIGION"", P.PTC_PHOTO AS ""PATIENTPHOTO"", P.PTC_DISTRICT AS ""DT_DESC"", P.PTC_PTTYPE AS ""PTC_PTTYPE"", " &
                                           "TRIM(COALESCE(S.SAC_ALIAS || ' ', '') || P.PTC_PTNAME) AS ""PatientName"", P.PTC_LOPHONE AS ""PTC_LOPHONE"", P.SA_CODE AS ""SalutationCode"", " &
                                           "P.PTC_SCHEME AS ""sc_code"", SC.SCC_ONLINEAPPOINTMENTFEE AS ""scc_onlineappointmentfee"" " &
                                           "FROM PATIENT P LEFT JOIN LATERAL (SELECT * FROM IPADMISSION A WHERE A.PT_NO = P.PT_NO AND (@p1 <> 'IP' OR A.IP_NO = @p2) " &
                                           "ORDER BY A.IPD_DATE DESC LIMIT 1) I ON TRUE LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE LEFT JOIN NURSESTATION N ON N.NS_CODE = I.NS_CODE " &
                                           "LEFT JOIN PATIENTTYPE T ON T.PT_CODE = P.PT_CODE LEFT JOIN CUSTOMER C ON C.CU_CODE = I.CU_CODE LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE LEFT JOIN SCHEME SC ON SC.SC_CODE = P.PTC_SCHEME " &
                                           "WHERE P.PT_NO = @p0 AND (@p1 <> 'IP' OR I.IP_NO IS NOT NULL)", sPatientId & "", sType & "", sIpNo & "")
        End Function

        ''' <summary>
        ''' The patients with the mobile number sMobileNo: PT_NO, PTC_PTNAME, PTC_SEX, ADDRESS,
        ''' PTC_LOPHONE, PTC_MOBILE, DOB (dd/MM/yyyy), AGE (years), SALUTATION.
        ''' </summary>
        Public Function getPatientInfoByMobileNumber(ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", P.PTC_SEX AS ""PTC_SEX"", " &
                                           "CONCAT_WS(', ', NULLIF(P.PTC_LOADD1, ''), NULLIF(P.PTC_LOADD2, ''), NULLIF(P.PTC_LOADD3, '')) AS ""ADDRESS"", " &
                                           "P.PTC_LOPHONE AS ""PTC_LOPHONE"", P.PTC_MOBILE AS ""PTC_MOBILE"", to_char(P.PTD_DOB, 'DD/MM/YYYY') AS ""DOB"", " &
                                           "COALESCE(date_part('year', age(P.PTD_DOB))::int, P.PTN_YEARAGE) AS ""AGE"", S.SAC_ALIAS AS ""SALUTATION"" " &
                                           "FROM PATIENT P LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE WHERE P.PTC_MOBILE = @p0 ORDER BY P.PT_NO", sMobileNo & "")
        End Function

        ''' <summary>
        ''' The patients with that name (any case), birth date and mobile number: PT_NO, PTC_EMAIL
        ''' (null when he has none), HOC_NAME (the name of his hospital).
        ''' </summary>
        Public Function GetPatientMRDNumber(ByVal sName As String, ByVal dDob As Date, ByVal sMobileNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", NULLIF(P.PTC_EMAIL, '') AS ""PTC_EMAIL"", " &
                                           "COALESCE(M.MHC_DESC, (SELECT H.HOC_DESC FROM HOSPITAL H ORDER BY H.HO_CODE LIMIT 1), '') AS ""HOC_NAME"" " &
                                           "FROM PATIENT P LEFT JOIN MULTIHOSPITAL M ON M.MH_CODE = P.MH_CODE " &
                                           "WHERE UPPER(TRIM(P.PTC_PTNAME)) = UPPER(TRIM(@p0)) AND P.PTD_DOB::date = @p1::date AND P.PTC_MOBILE = TRIM(@p2) ORDER BY P.PT_NO",
                                           sName & "", dDob, sMobileNo & "")
        End Function

        ''' <summary>
        ''' The patient: PT_NO, PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, PTC_MOBILE.
        ''' </summary>
        Public Function GetPatientDetl(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PT_NO AS ""PT_NO"", PTC_PTNAME AS ""PTC_PTNAME"", PTC_LOADD1 AS ""PTC_LOADD1"", PTC_LOADD2 AS ""PTC_LOADD2"", " &
                                           "PTC_LOADD3 AS ""PTC_LOADD3"", PTC_MOBILE AS ""PTC_MOBILE"" FROM PATIENT WHERE PT_NO = @p0", sPatientNo & "")
        End Function

        ''' <summary>
        ''' The patient's last visit (not cancelled): VSD_DATE (dd/MM/yyyy), DOC_NAME, DPC_DESC
        ''' (the doctor's department).
        ''' </summary>
        Public Function GetPatientLastVisit(ByVal sPatientNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(M.VSD_DATE, 'DD/MM/YYYY') AS ""VSD_DATE"", D.DOC_NAME AS ""DOC_NAME"", P.DPC_DESC AS ""DPC_DESC"" " &
                                           "FROM VISITDETL V JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO LEFT JOIN DOCTOR D ON D.DO_CODE = V.DO_CODE " &
                                           "LEFT JOIN DEPARTMENT P ON P.DP_CODE = D.DP_CODE WHERE V.PT_NO = @p0 AND COALESCE(M.VSC_CANCEL, 'N') <> 'Y' " &
                                           "ORDER BY M.VSD_DATE DESC LIMIT 1", sPatientNo & "")
        End Function

        ''' <summary>
        ''' A patient number as the hospital keeps it (PortalUserBLL.PatientNoConvert).
        ''' </summary>
        Public Function PatientNumberConvert(ByVal sPatientNo As String) As String
            Return New PortalUserBLL().PatientNoConvert(sPatientNo)
        End Function

    End Class

End Namespace

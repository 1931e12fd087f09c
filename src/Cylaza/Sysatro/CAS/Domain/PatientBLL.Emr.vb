Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class PatientBLL

        ''' <summary>
        ''' The patient with his admission: with sType IP the admission sIpNo (no row when it is
        ''' not his), else his latest admission if he has one.
        ''' </summary>
        Public Function GetPatientById(ByVal sPatientId As String, ByVal sType As String, ByVal sIpNo As String, ByVal s1 As String, ByVal s2 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT P.PT_NO AS ""PT_NO"", P.PTC_PTNAME AS ""PTC_PTNAME"", P.PTC_LOADD1 AS ""PTC_LOADD1"", P.PTC_LOADD2 AS ""PTC_LOADD2"", " &
                                           "P.PTC_LOADD3 AS ""PTC_LOADD3"", P.PTC_LOADD4 AS ""PTC_LOADD4"", P.PTN_YEARAGE AS ""PTAGE"", P.PTC_BLOODGROUP AS ""BLOODGROUP"", " &
                                           "to_char(P.PTD_DOB, 'DD/MM/YYYY') AS ""PTD_DOB"", P.PTC_EMAIL AS ""PTC_EMAIL"", P.PTC_FATHERNAME AS ""PTC_FATHERNAME"", P.PTC_SEX AS ""GENDER"", " &
                                           "P.PTC_GUARDIAN AS ""PTC_GUARDIAN"", P.MH_CODE AS ""PT_MH_CODE"", C.CUC_NAME AS ""INSURANCENAME"", I.IP_NO AS ""IP_NO"", " &
                                           "D.DOC_NAME AS ""LASTVISITEDDOCTOR"", P.PTC_MARITAL AS ""MARRITALSTATUS"", P.PTC_MOBILE AS ""PTC_MOBILE"", P.PTC_MOTHERNAME AS ""PTC_MOTHERNAME"", " &
                                           "P.PTC_NATIONALITY AS ""PTC_NATIONALITY"", P.PTC_OCCUPATION AS ""OCCUPATION"", N.NSC_DESC AS ""NURSTATION"", I.DO_CODE AS ""DOCTORCODE"", " &
                                           "D.DOC_NAME AS ""DOC_NAME"", T.PTC_DESC AS ""PTC_DESC"", P.PTC_KIN AS ""NEXTOFKIN"", P.PTC_KINRELATION AS ""KINRELATION"", " &
                                           "P.PTC_RELIGION AS ""RELIGION"", P.PTC_PHOTO AS ""PATIENTPHOTO"", P.PTC_DISTRICT AS ""DT_DESC"", P.PTC_PTTYPE AS ""PTC_PTTYPE"" " &
                                           "FROM PATIENT P LEFT JOIN LATERAL (SELECT * FROM IPADMISSION A WHERE A.PT_NO = P.PT_NO AND (@p1 <> 'IP' OR A.IP_NO = @p2) " &
                                           "ORDER BY A.IPD_DATE DESC LIMIT 1) I ON TRUE LEFT JOIN DOCTOR D ON D.DO_CODE = I.DO_CODE LEFT JOIN NURSESTATION N ON N.NS_CODE = I.NS_CODE " &
                                           "LEFT JOIN PATIENTTYPE T ON T.PT_CODE = P.PT_CODE LEFT JOIN CUSTOMER C ON C.CU_CODE = I.CU_CODE " &
                                           "WHERE P.PT_NO = @p0 AND (@p1 <> 'IP' OR I.IP_NO IS NOT NULL)", sPatientId & "", sType & "", sIpNo & "")
        End Function

    End Class

End Namespace

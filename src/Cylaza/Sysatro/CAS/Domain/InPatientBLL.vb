Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    Partial Public Class InPatientBLL

        ''' <summary>The laboratory outlets (OUC_TYPE LB) of the hospital.</summary>
        Public Function GetAllLabOutlets(ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE AS ""OU_CODE"", OUC_DESC AS ""BCC_DESC"" FROM OUTLET WHERE OUC_TYPE = 'LB' AND (MH_CODE IS NULL OR MH_CODE = @p0) ORDER BY OUC_DESC",
                                           sHospitalCode & "")
        End Function

        ''' <summary>The sample containers (PICKCONTAINER).</summary>
        Public Function GetContainers() As DataTable
            Return DataAccess.GetDataTable("SELECT PPC_CODE AS ""PPC_CODE"", PPC_CONTAINER AS ""PPC_CONTAINER"" FROM PICKCONTAINER ORDER BY PPC_CONTAINER")
        End Function

        ''' <summary>
        ''' The in-patients of the doctor up to dTo: with sMode REF those referred to him (with the
        ''' reference cv_slno) besides his own admissions; discharged ones only within iHours.
        ''' </summary>
        Public Function GetEMRInPatientList(ByVal sDoctorCode As String, ByVal dTo As Date, ByVal sNsCode As String, ByVal sMode As String, ByVal iHours As Integer,
                                            ByVal s1 As String, ByVal s2 As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", I.PT_NO AS ""PT_NO"", I.DO_CODE AS ""DO_CODE"", C.CV_SLNO AS ""cv_slno"" FROM IPADMISSION I " &
                                           "LEFT JOIN IPCONSULTVISIT C ON C.IP_NO = I.IP_NO AND C.DO_CODE = @p0 AND COALESCE(C.CVC_CLOSE, 'N') = 'N' " &
                                           "WHERE I.IPD_DATE <= @p1 AND (I.DO_CODE = @p0 OR (@p2 = 'REF' AND C.CV_SLNO IS NOT NULL)) " &
                                           "AND (I.IPC_STATUS IS NULL OR I.IPD_DISC >= now() - @p3 * INTERVAL '1 hour')", sDoctorCode & "", dTo, sMode & "", iHours)
        End Function

        ''' <summary>The admission with its package (PACKAGE) and the patient's credit limit number.</summary>
        Public Function GetInPatientInfo(ByVal sIpNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.IP_NO AS ""IP_NO"", I.PT_NO AS ""PT_NO"", I.PK_CODE AS ""PK_CODE"", K.PKC_DESC AS ""PKC_DESC"", K.PKC_STATUS AS ""Pkc_Status"", " &
                                           "P.PTC_CRLIMITPTNO AS ""PTC_CRLIMITPTNO"" FROM IPADMISSION I JOIN PATIENT P ON P.PT_NO = I.PT_NO LEFT JOIN PACKAGE K ON K.PK_CODE = I.PK_CODE " &
                                           "WHERE I.IP_NO = @p0", sIpNo & "")
        End Function

        ''' <summary>The insurance of the admission when it is of the scheme (any scheme when empty), "" when none.</summary>
        Public Function getInPatientInsurNo(ByVal sIpNo As String, ByVal sSchemeCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT INS_SLNO FROM IPADMISSION WHERE IP_NO = @p0 AND (COALESCE(@p1, '') = '' OR SC_CODE = @p1)", sIpNo & "", sSchemeCode & "") & ""
        End Function

        ''' <summary>The insurance and scheme of the admission (of the insurance when given), with the scheme's co-pay.</summary>
        Public Function InsuranceScheme(ByVal sIpNo As String, ByVal sInsSlNo As String) As DataTable
            Return DataAccess.GetDataTable("SELECT I.INS_SLNO AS ""insurslno"", I.SC_CODE AS ""sccode"", S.SCC_DESC AS ""schemedesc"", COALESCE(S.SCN_COPAYPER, 0) AS ""CoPayPrsnt"" " &
                                           "FROM IPADMISSION I JOIN SCHEME S ON S.SC_CODE = I.SC_CODE WHERE I.IP_NO = @p0 AND (COALESCE(@p1, '') = '' OR I.INS_SLNO = @p1)",
                                           sIpNo & "", sInsSlNo & "")
        End Function

        ''' <summary>The bed of the admission (BedCode, MHCODE ...), as EMRAppBLL.GetPatientBedInfoById gives it.</summary>
        Public Function GetPatientBedInfoById(ByVal sIpNo As String, ByVal sMode As String) As DataTable
            Return New EMRAppBLL().GetPatientBedInfoById(sIpNo)
        End Function

        ''' <summary>
        ''' The in-patient outlets (OUTLET of type IP) of a hospital: OU_CODE, OUC_DESC.
        ''' </summary>
        Public Function GetOutletIp(ByVal sMhCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE AS ""OU_CODE"", OUC_DESC AS ""OUC_DESC"" FROM OUTLET WHERE MH_CODE = @p0 AND OUC_TYPE = 'IP' ORDER BY OU_CODE", sMhCode)
        End Function

    End Class

End Namespace

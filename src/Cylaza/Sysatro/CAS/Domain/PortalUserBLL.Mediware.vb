Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ' The members MediwareAPI calls.
    Partial Public Class PortalUserBLL

        ''' <summary>
        ''' The portal settings of every hospital, as GetPortalSettings("").
        ''' </summary>
        Public Function GetPortalSettings() As DataTable
            Return GetPortalSettings("")
        End Function

        ''' <summary>
        ''' The hospital's appointment mode (the setting AppointmentMode; AppontmentByTime, the
        ''' settings' default, without one): AppType.
        ''' </summary>
        Public Function GetAppTypeForAPI() As DataTable
            Return DataAccess.GetDataTable("SELECT COALESCE((SELECT HS_VALUE FROM HOSPITALSETTINGS WHERE HS_NAME = 'AppointmentMode'), " &
                                           "@p0) AS ""AppType""", HospitalSettingsDto.AppointmentModes.AppontmentByTime.ToString)
        End Function

        ''' <summary>
        ''' The highest token of the doctor's session at the hospital today whose patient has come
        ''' (marked arrived, or a visit to that doctor today); "0" when none has.
        ''' </summary>
        Public Function GetLastConsultedToken(ByVal sDoctorCode As String, ByVal sSessionCode As String, ByVal sHospitalCode As String) As String
            Return DataAccess.ExecuteScalar("SELECT COALESCE(MAX(A.APBK_APPTOKEN), 0) FROM APPBOOKING A WHERE A.APBK_DOCTORCODE = @p0 AND A.APBK_SESSIONCODE = @p1 " &
                                            "AND A.APBK_LOCALHOSPITALCODE = @p2 AND A.APBK_APPDATE::date = current_date AND A.APBK_APPCANCEL = 'N' " &
                                            "AND (A.APBK_APPARRIVALMARK = 'Y' OR EXISTS (SELECT 1 FROM VISITDETL V JOIN VISITMAST M ON M.VSC_SLNO = V.VSC_SLNO " &
                                            "WHERE V.PT_NO = A.APBK_PTNO AND V.DO_CODE = A.APBK_DOCTORCODE AND M.VSD_DATE::date = current_date))",
                                            sDoctorCode.Trim, sSessionCode.Trim, sHospitalCode & "").ToString
        End Function

        ''' <summary>
        ''' The studies with a result on the radiology bills at the hospital, of the patient
        ''' sPatientNo ("A": every patient) and of the bill lBillSlno (0: every bill): BM_NO,
        ''' BMD_DATE (dd/MM/yyyy), PT_NO, PTC_NAME, BMC_SLNO, BMC_CNT. sArg2 is not used (the
        ''' caller passes "A").
        ''' </summary>
        Public Function GetRadiologyResultBillsData(ByVal sPatientNo As String, ByVal sArg2 As String, ByVal lBillSlno As Long, ByVal sHospitalCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT B.BLC_BILLNO AS ""BM_NO"", to_char(B.BLD_DATE, 'DD/MM/YYYY') AS ""BMD_DATE"", B.PT_NO AS ""PT_NO"", " &
                                           "COALESCE(B.BLC_PTNAME, P.PTC_PTNAME) AS ""PTC_NAME"", B.BL_SLNO AS ""BMC_SLNO"", R.RRC_CNT AS ""BMC_CNT"" " &
                                           "FROM RADIOLOGYRESULT R JOIN BILLMAST B ON B.BL_SLNO = R.BL_SLNO LEFT JOIN PATIENT P ON P.PT_NO = B.PT_NO " &
                                           "WHERE B.MH_CODE = @p2 AND COALESCE(B.BLC_CANCEL, 'N') <> 'Y' AND R.RRC_RESULT IS NOT NULL " &
                                           "AND (@p0 = 'A' OR B.PT_NO = @p0) AND (@p1 = '0' OR B.BL_SLNO = @p1) ORDER BY B.BLD_DATE DESC, B.BL_SLNO, R.RRC_CNT",
                                           sPatientNo & "", lBillSlno.ToString, sHospitalCode & "")
        End Function

        ''' <summary>
        ''' The insurance companies in use: PIC_CODE, PIC_DESC.
        ''' </summary>
        Public Function GetInsurance() As DataTable
            Return DataAccess.GetDataTable("SELECT PIC_CODE AS ""PIC_CODE"", PIC_DESC AS ""PIC_DESC"" FROM PORTALINSURANCE " &
                                           "WHERE COALESCE(PIC_ACTIVE, 'Y') = 'Y' ORDER BY PIC_DESC, PIC_CODE")
        End Function

        ''' <summary>
        ''' The policies of the insurance company: PPC_CODE, PPC_DESC, PPC_OP, PPC_IP.
        ''' </summary>
        Public Function GetPolicy(ByVal sInsuranceCode As String) As DataTable
            Return DataAccess.GetDataTable("SELECT PPC_CODE AS ""PPC_CODE"", PPC_DESC AS ""PPC_DESC"", PPC_OP AS ""PPC_OP"", PPC_IP AS ""PPC_IP"" " &
                                           "FROM PORTALPOLICY WHERE PIC_CODE = @p0 ORDER BY PPC_DESC, PPC_CODE", sInsuranceCode & "")
        End Function

        ''' <summary>
        ''' Saves the portal user's policy: a new row when oIns.Slno is empty, else row Slno.
        ''' Throws when the company or the policy (of that company) is not known. True when saved.
        ''' </summary>
        Public Function UpdateInsurance(ByVal oIns As PortalInsuranceDto) As Boolean
            If CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALINSURANCE WHERE PIC_CODE = @p0", oIns.PIC_CODE & "")) = 0 Then
                Throw New Exception("Invalid insurance " & oIns.PIC_CODE)
            End If
            If (oIns.PPC_CODE & "").Length > 0 AndAlso CInt(DataAccess.ExecuteScalar("SELECT COUNT(*) FROM PORTALPOLICY WHERE PPC_CODE = @p0 AND PIC_CODE = @p1",
                                                                                     oIns.PPC_CODE, oIns.PIC_CODE & "")) = 0 Then
                Throw New Exception("Invalid policy " & oIns.PPC_CODE)
            End If
            Dim oUser As Object = If(Val(oIns.punslno & "") > 0, CObj(CInt(Val(oIns.punslno))), DBNull.Value)
            If (oIns.Slno & "").Trim.Length = 0 OrElse Val(oIns.Slno) = 0 Then
                Return DataAccess.ExecuteNonQuery("INSERT INTO PORTALUSERINSURANCE (PUN_SLNO, PIC_CODE, PPC_CODE, US_CODE) VALUES (@p0::integer, @p1, @p2, @p3)",
                                                  oUser, oIns.PIC_CODE & "", oIns.PPC_CODE & "", oIns.US_CODE & "") > 0
            End If
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSERINSURANCE SET PUN_SLNO = @p0::integer, PIC_CODE = @p1, PPC_CODE = @p2, US_CODE = @p3, LAST_EDDATE = now() " &
                                              "WHERE PIC_SLNO = @p4", oUser, oIns.PIC_CODE & "", oIns.PPC_CODE & "", oIns.US_CODE & "", CInt(Val(oIns.Slno))) > 0
        End Function

        ''' <summary>
        ''' Gives the saved policy sInsuranceSlno to the portal user sPortalUser. True when the
        ''' policy row exists.
        ''' </summary>
        Public Function UpdatePortalInsurance(ByVal sPortalUser As String, ByVal sInsuranceSlno As String) As Boolean
            Return DataAccess.ExecuteNonQuery("UPDATE PORTALUSERINSURANCE SET PUN_SLNO = @p0, LAST_EDDATE = now() WHERE PIC_SLNO = @p1",
                                              CInt(Val(sPortalUser & "")), CInt(Val(sInsuranceSlno & ""))) > 0
        End Function

        ''' <summary>
        ''' The policies the portal user holds: PIC_SLNO, PIC_CODE, PIC_DESC, PPC_CODE, PPC_DESC,
        ''' PPC_IP, PPC_OP.
        ''' </summary>
        Public Function GetInsuranceDetails(ByVal sPortalUser As Object) As DataTable
            Return DataAccess.GetDataTable("SELECT U.PIC_SLNO AS ""PIC_SLNO"", U.PIC_CODE AS ""PIC_CODE"", I.PIC_DESC AS ""PIC_DESC"", U.PPC_CODE AS ""PPC_CODE"", " &
                                           "P.PPC_DESC AS ""PPC_DESC"", P.PPC_IP AS ""PPC_IP"", P.PPC_OP AS ""PPC_OP"" FROM PORTALUSERINSURANCE U " &
                                           "LEFT JOIN PORTALINSURANCE I ON I.PIC_CODE = U.PIC_CODE LEFT JOIN PORTALPOLICY P ON P.PPC_CODE = U.PPC_CODE " &
                                           "WHERE U.PUN_SLNO = @p0 ORDER BY U.PIC_SLNO", CInt(Val(sPortalUser & "")))
        End Function

    End Class

End Namespace

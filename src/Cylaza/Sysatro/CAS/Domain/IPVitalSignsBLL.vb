Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Domain

    ''' <summary>The vital signs recorded on in-patients (VITALSIGNS), one row a recording.</summary>
    Partial Public Class IPVitalSignsBLL

        Private Shared ReadOnly VITAL_COLUMNS As String() = {"VTN_TEMPRATURE", "VTN_PULSE", "VTN_RESPIRATION", "VTN_SBP", "VTN_DBP", "VTN_WEIGHT", "VTN_HEIGHT", "VTN_BMI", "VTN_SPO2",
                                                             "VTN_AO2SN", "VTN_PCO2", "VTN_BO2", "VTN_CVP", "VTN_PH", "VTN_FHS", "VTN_HC", "VTN_APGAR", "VTN_ABDOMGIRTH",
                                                             "VTC_BOWELWASH", "VTN_PAO2", "VTN_FIO2", "VTN_GSCSCORE"}

        ''' <summary>
        ''' The latest iRows recordings of the IP number, one row for each of the columns named
        ''' (comma separated): VT_SLNO, VTD_DATE, USC_NAME, VITALNAME (the column) and VITALVALUE.
        ''' Names that are no vital column are left out.
        ''' </summary>
        Public Function RetrieveTopNRowsOfNSVitals(ByVal sIpNo As String, ByVal sColumns As String, ByVal iRows As Integer, ByVal sMode As String) As DataTable
            Dim lstValues As New List(Of String)
            ' Each name is trimmed and upper-cased, so " vtn_pulse" matches VTN_PULSE; a null list
            ' becomes "" and splits to one empty name.
            For Each sColumn As String In (sColumns & "").Split(","c)
                Dim sName As String = sColumn.Trim().ToUpper()
                ' Each accepted name becomes a (label, value) pair, with the value cast to text so
                ' columns of different types share one VALUE column. A name given twice yields
                ' duplicate rows.
                If Array.IndexOf(VITAL_COLUMNS, sName) >= 0 Then lstValues.Add("('" & sName & "', V." & sName & "::text)")
            Next
            ' A placeholder pair keeps the VALUES list valid when no name was accepted; the X.NAME
            ' <> '' filter drops it, so the result is empty.
            If lstValues.Count = 0 Then lstValues.Add("('', NULL::text)")
            ' LIMIT is applied to recordings before the lateral unpivot, so iRows 3 with two names
            ' gives at most 6 rows. The LEFT JOIN keeps recordings whose user is unknown, with
            ' USC_NAME null.
            Return DataAccess.GetDataTable("SELECT V.VT_SLNO AS ""VT_SLNO"", V.VTD_DATE AS ""VTD_DATE"", U.USC_NAME AS ""USC_NAME"", X.NAME AS ""VITALNAME"", X.VALUE AS ""VITALVALUE"" " &
                                           "FROM (SELECT * FROM VITALSIGNS WHERE IP_NO = @p0 ORDER BY VTD_DATE DESC, VT_SLNO DESC LIMIT @p1) V LEFT JOIN USERS U ON U.US_CODE = V.US_CODE " &
                                           "CROSS JOIN LATERAL (VALUES " & String.Join(", ", lstValues) & ") AS X(NAME, VALUE) WHERE X.NAME <> '' ORDER BY V.VTD_DATE DESC, V.VT_SLNO DESC",
                                           sIpNo & "", iRows)
        End Function

        ''' <summary>
        ''' Records the vitals (at VitalDate when haveDate, else now); with a serial number it
        ''' corrects that recording instead. True when a row was written.
        ''' </summary>
        Public Function SaveNSVitalSigns(ByVal oVitals As VitalsDto, ByVal sSlNo As String, ByVal sMode As String) As Boolean
            ' The index is the parameter number. ETCO2 at index 14 fills VTN_AO2SN and HCO3 at
            ' index 16 fills VTN_BO2. The last entry is the serial, 0 when sSlNo is empty or
            ' non-numeric.
            Dim values As Object() = {oVitals.IpNo, If(oVitals.haveDate, oVitals.VitalDate, Now), oVitals.UserCode, oVitals.DoCode, oVitals.MultiHospitalCode, oVitals.Temperatue,
                                      oVitals.Pulse, oVitals.Respiration, oVitals.SBP, oVitals.DBP, oVitals.Weight, oVitals.Height, oVitals.BMI, oVitals.SPO2, oVitals.ETCO2,
                                      oVitals.PCO2, oVitals.HCO3, oVitals.CVP, oVitals.pH, oVitals.FHS, oVitals.HeadCircumference, oVitals.ApgarScore, oVitals.AbdominalGirth,
                                      oVitals.BowelWash, oVitals.DataFrom, CInt(Val(sSlNo & ""))}
            ' A positive serial corrects an existing row. DO_CODE, MH_CODE and the data source
            ' keep their first values.
            If Val(sSlNo & "") > 0 Then
                ' Matching IP_NO as well means a serial from another admission updates nothing,
                ' and False is returned.
                Return DataAccess.ExecuteNonQuery("UPDATE VITALSIGNS SET VTD_DATE = @p1, US_CODE = @p2, VTN_TEMPRATURE = @p5, VTN_PULSE = @p6, VTN_RESPIRATION = @p7, VTN_SBP = @p8, " &
                                                  "VTN_DBP = @p9, VTN_WEIGHT = @p10, VTN_HEIGHT = @p11, VTN_BMI = @p12, VTN_SPO2 = @p13, VTN_AO2SN = @p14, VTN_PCO2 = @p15, VTN_BO2 = @p16, " &
                                                  "VTN_CVP = @p17, VTN_PH = @p18, VTN_FHS = @p19, VTN_HC = @p20, VTN_APGAR = @p21, VTN_ABDOMGIRTH = @p22, VTC_BOWELWASH = @p23 " &
                                                  "WHERE VT_SLNO = @p25 AND IP_NO = @p0", values) > 0
            End If
            ' True only when exactly one row was inserted.
            Return DataAccess.ExecuteNonQuery("INSERT INTO VITALSIGNS (IP_NO, VTD_DATE, US_CODE, DO_CODE, MH_CODE, VTN_TEMPRATURE, VTN_PULSE, VTN_RESPIRATION, VTN_SBP, VTN_DBP, " &
                                              "VTN_WEIGHT, VTN_HEIGHT, VTN_BMI, VTN_SPO2, VTN_AO2SN, VTN_PCO2, VTN_BO2, VTN_CVP, VTN_PH, VTN_FHS, VTN_HC, VTN_APGAR, VTN_ABDOMGIRTH, " &
                                              "VTC_BOWELWASH, VTC_DATAFROM) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15, @p16, @p17, " &
                                              "@p18, @p19, @p20, @p21, @p22, @p23, @p24)", values) = 1
        End Function

    End Class

End Namespace

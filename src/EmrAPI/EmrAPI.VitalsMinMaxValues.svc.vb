' Adds reference ranges to a caller's vitals DataTable. Each row's DVC_TYPE is matched, and ten
' added columns are filled with a normal and panic minimum and maximum plus a unit, and a second
' such set. Most values come from the first row of a range table fetched once by IP number.
' Temperature reads the hospital's default temperature unit and converts to the other scale. Blood
' pressure puts diastolic in the second set. Several types use fixed literals instead of the
' fetched ranges.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web
Imports System.Data
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Newtonsoft.Json
Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI
#Region "VITALS"

    ''' <summary>
    ''' Mutates and returns the table passed in. The table must already have a DVC_TYPE column and
    ''' must not have any of the ten range columns, because Columns.Add throws
    ''' DuplicateNameException on a repeated name. Calling this twice on the same table therefore
    ''' fails. Only row 0 of the range table is ever read, so every vital row gets the same ranges
    ''' for the given IpNo.
    ''' </summary>
    Private Function GetMinMaxUnitValuesForVitals(ByVal _dt As DataTable, ByVal IpNo As String) As DataTable
        Dim DTRange As DataTable
        Dim objSett As New HospitalSettingsDto
        Dim oSettbll As New SettingsBLL
        Dim objNorms As New VitalsBLL
        ' Settings are read once before the loop; only DefaultUnitOfTemp is used, and only for
        ' Temperature rows.
        objSett = oSettbll.GetHospitalSettings()
        ' The three empty strings and "IP" are passed as given. If the result has no rows, the
        ' first row whose type reads DTRange.Rows(0) throws IndexOutOfRangeException. Rows typed
        ' BMI, ETCO2, PCO2, HCO3, CVP, PH or FHS never read it.
        DTRange = objNorms.GetVitalsRange(IpNo, "", "", "", "IP")

        ' Columns added by name only default to String, so every number assigned below is stored
        ' as its text form.
        _dt.Columns.Add("NORMALMIN")
        _dt.Columns.Add("NORMALMAX")
        _dt.Columns.Add("PANICMIN")
        _dt.Columns.Add("PANICMAX")
        _dt.Columns.Add("UNIT")
        _dt.Columns.Add("NORMALMIN2")
        _dt.Columns.Add("NORMALMAX2")
        _dt.Columns.Add("PANICMIN2")
        _dt.Columns.Add("PANICMAX2")
        _dt.Columns.Add("UNIT2")
        Dim rcount As Integer = 0

        ' With zero rows the loop does nothing, but the ten empty columns are still added and the
        ' table returned.
        For rcount = 0 To _dt.Rows.Count - 1
            ' Matching is exact and case-sensitive. A type not listed below leaves all ten new
            ' columns DBNull, not empty strings.
            Dim vType As String = _dt.Rows(rcount)("DVC_TYPE").ToString()
            If vType = "Temperature" Then
                ' "C" means the stored ranges are Celsius. Any other value, including "F", takes
                ' the Else branch and treats the stored ranges as Fahrenheit.
                If objSett.DefaultUnitOfTemp = "C" Then

                    _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("TEMP_NORM_MIN").ToString()
                    _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("TEMP_NORM_MAX").ToString()
                    _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("TEMP_PANIC_MIN").ToString()
                    _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("TEMP_PANIC_MAX").ToString()
                    _dt.Rows(rcount)("UNIT") = IIf(objSett.DefaultUnitOfTemp = "F", "F", "C")

                    'conversion
                    Dim normalmin1 = Val(DTRange.Rows(0)("TEMP_NORM_MIN"))
                    ' Val reads the leading numeric text of the value and yields 0 when none is
                    ' found.
                    Dim normalmax1 = Val(DTRange.Rows(0)("TEMP_NORM_MAX"))

                    Dim normfahtmin1 As Double
                    Dim normfahtmax1 As Double

                    ' Only positive values are converted; a zero or negative stored value leaves
                    ' the Fahrenheit result at 0. Example: 36.5 gives 36.5 * 9 / 5 + 32 = 97.7.
                    ' This direction is not rounded, so some inputs give long decimals.
                    If normalmin1 > 0 Then
                        normfahtmin1 = ((normalmin1 * 9 / 5) + 32)
                    End If
                    If normalmax1 > 0 Then
                        normfahtmax1 = ((normalmax1 * 9 / 5) + 32)
                    End If

                    Dim panicmin1 = Val(DTRange.Rows(0)("TEMP_PANIC_MIN"))
                    Dim panicmax1 = Val(DTRange.Rows(0)("TEMP_PANIC_MAX"))

                    Dim panicfahtmin1 As Double
                    Dim panicfahtmax1 As Double

                    ' Panic limits follow the same positive-only rule as the normal limits above.
                    If panicmin1 > 0 Then
                        panicfahtmin1 = ((panicmin1 * 9 / 5) + 32)
                    End If
                    If panicmax1 > 0 Then
                        panicfahtmax1 = ((panicmax1 * 9 / 5) + 32)
                    End If


                    ' In this branch the stored Celsius values sit in the primary columns and the
                    ' converted Fahrenheit ones go to the secondary columns.
                    _dt.Rows(rcount)("NORMALMIN2") = Val(normfahtmin1).ToString()
                    _dt.Rows(rcount)("NORMALMAX2") = Val(normfahtmax1).ToString()
                    _dt.Rows(rcount)("PANICMIN2") = Val(panicfahtmin1).ToString()
                    _dt.Rows(rcount)("PANICMAX2") = Val(panicfahtmax1).ToString()
                    _dt.Rows(rcount)("UNIT2") = "F"
                Else
                    ' Stored values are Fahrenheit here and go unchanged into the secondary
                    ' columns. Readers can thus rely on UNIT2 being F and UNIT being C in both
                    ' branches.
                    _dt.Rows(rcount)("NORMALMIN2") = Val(DTRange.Rows(0)("TEMP_NORM_MIN"))
                    _dt.Rows(rcount)("NORMALMAX2") = Val(DTRange.Rows(0)("TEMP_NORM_MAX"))
                    _dt.Rows(rcount)("PANICMIN2") = Val(DTRange.Rows(0)("TEMP_PANIC_MIN"))
                    _dt.Rows(rcount)("PANICMAX2") = Val(DTRange.Rows(0)("TEMP_PANIC_MAX"))
                    _dt.Rows(rcount)("UNIT2") = "F"
                    'conversion
                    Dim normalmin As Double = Val(DTRange.Rows(0)("TEMP_NORM_MIN"))
                    Dim normalmax As Double = Val(DTRange.Rows(0)("TEMP_NORM_MAX"))

                    Dim normfahtmin As Double
                    Dim normfahtmax As Double

                    If normalmin > 0 Then
                        ' Fahrenheit to Celsius, rounded to two decimals. Example: 98.6 gives
                        ' (98.6 - 32) / 1.8 = 37, and 100 gives 68 / 1.8 = 37.777… which rounds to
                        ' 37.78. A non-positive input leaves 0.
                        normfahtmin = Math.Round((normalmin - 32) / 1.8, 2)
                    End If
                    If normalmax > 0 Then
                        normfahtmax = Math.Round((normalmax - 32) / 1.8, 2)
                    End If

                    Dim panicmin = Val(DTRange.Rows(0)("TEMP_PANIC_MIN"))
                    Dim panicmax = Val(DTRange.Rows(0)("TEMP_PANIC_MAX"))

                    Dim panicfahtmin As Double
                    Dim panicfahtmax As Double

                    If panicmin > 0 Then
                        panicfahtmin = Math.Round((panicmin - 32) / 1.8, 2)
                    End If
                    If panicmax > 0 Then
                        panicfahtmax = Math.Round((panicmax - 32) / 1.8, 2)
                    End If

                    ' Converted Celsius fills the primary columns, matching where the other branch
                    ' puts stored Celsius.
                    _dt.Rows(rcount)("NORMALMIN") = Val(normfahtmin).ToString()
                    _dt.Rows(rcount)("NORMALMAX") = Val(normfahtmax).ToString()
                    _dt.Rows(rcount)("PANICMIN") = Val(panicfahtmin).ToString()
                    _dt.Rows(rcount)("PANICMAX") = Val(panicfahtmax).ToString()
                    _dt.Rows(rcount)("UNIT") = "C"
                End If

            ElseIf vType = "Pulse" Then
                ' Values are copied from the range row as objects; the String columns take their
                ' text form, and DBNull in the range row stays null here.
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("PULSE_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("PULSE_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("PULSE_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("PULSE_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "/min"
                ' Single-value types set the secondary set to empty strings rather than leaving it
                ' null. Consumers can tell "no second value" from "type not matched" this way.
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "Respiration" Then
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("RESP_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("RESP_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("RESP_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("RESP_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "/min"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "Blood Pressure" Then
                ' Blood pressure is the only type using both sets: systolic ranges go in the
                ' primary columns and diastolic in the secondary, both in mm Hg.
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("SBP_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("SBP_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("SBP_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("SBP_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "mm Hg"
                _dt.Rows(rcount)("NORMALMIN2") = DTRange.Rows(0)("DBP_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX2") = DTRange.Rows(0)("DBP_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN2") = DTRange.Rows(0)("DBP_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX2") = DTRange.Rows(0)("DBP_PANIC_MAX")
                _dt.Rows(rcount)("UNIT2") = "mm Hg"
            ElseIf vType = "Weight" Then
                ' Weight reads WEIGHT_MIN/WEIGHT_MAX for its normal range, not a *_NORM_* pair as
                ' most other types do.
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("WEIGHT_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("WEIGHT_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("WEIGHT_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("WEIGHT_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "kg"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "Height" Then
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("HEIGHT_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("HEIGHT_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("HEIGHT_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("HEIGHT_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "cm"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "BMI" Then
                ' BMI gets a unit only; every range field is an empty string, so no range
                ' comparison is possible for it.
                _dt.Rows(rcount)("NORMALMIN") = ""
                _dt.Rows(rcount)("NORMALMAX") = ""
                _dt.Rows(rcount)("PANICMIN") = ""
                _dt.Rows(rcount)("PANICMAX") = ""
                _dt.Rows(rcount)("UNIT") = "kg/m²"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "SPO2" Then
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("SPO2_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("SPO2_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("SPO2_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("SPO2_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "%"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "ETCO2" Then
                ' Fixed literals are used in place of DTRange values, with normal and panic limits
                ' identical. Changing them here affects every patient.
                _dt.Rows(rcount)("NORMALMIN") = "4"
                _dt.Rows(rcount)("NORMALMAX") = "6"
                _dt.Rows(rcount)("PANICMIN") = "4"
                _dt.Rows(rcount)("PANICMAX") = "6"
                _dt.Rows(rcount)("UNIT") = "%"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "PCO2" Then
                ' Same literals and unit as ETCO2, set independently of it.
                _dt.Rows(rcount)("NORMALMIN") = "4"
                _dt.Rows(rcount)("NORMALMAX") = "6"
                _dt.Rows(rcount)("PANICMIN") = "4"
                _dt.Rows(rcount)("PANICMAX") = "6"
                _dt.Rows(rcount)("UNIT") = "%"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "HCO3" Then
                ' Literal limits again, normal equal to panic; DTRange is not consulted.
                _dt.Rows(rcount)("NORMALMIN") = "22"
                _dt.Rows(rcount)("NORMALMAX") = "26"
                _dt.Rows(rcount)("PANICMIN") = "22"
                _dt.Rows(rcount)("PANICMAX") = "26"
                _dt.Rows(rcount)("UNIT") = "%"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "CVP" Then
                ' Literal limits with normal equal to panic, as with the other fixed-value types.
                _dt.Rows(rcount)("NORMALMIN") = "50"
                _dt.Rows(rcount)("NORMALMAX") = "100"
                _dt.Rows(rcount)("PANICMIN") = "50"
                _dt.Rows(rcount)("PANICMAX") = "100"
                _dt.Rows(rcount)("UNIT") = "mm/H2O"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "PH" Then

                ' Literal limits with no unit; the primary unit is an empty string.
                _dt.Rows(rcount)("NORMALMIN") = "0"
                _dt.Rows(rcount)("NORMALMAX") = "14"
                _dt.Rows(rcount)("PANICMIN") = "0"
                _dt.Rows(rcount)("PANICMAX") = "14"
                _dt.Rows(rcount)("UNIT") = ""
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "FHS" Then
                ' Literal limits, independent of the range table.
                _dt.Rows(rcount)("NORMALMIN") = "100"
                _dt.Rows(rcount)("NORMALMAX") = "200"
                _dt.Rows(rcount)("PANICMIN") = "100"
                _dt.Rows(rcount)("PANICMAX") = "200"
                _dt.Rows(rcount)("UNIT") = "bpm"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "Head C" Then
                ' Head C ranges come from the HEADC_* columns of the same range row.
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("HEADC_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("HEADC_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("HEADC_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("HEADC_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "cm"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "AS" Then
                ' AS reads the VNN_APGAR_* columns and has no unit.
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("VNN_APGAR_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("VNN_APGAR_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("VNN_APGAR_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("VNN_APGAR_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = ""
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            ElseIf vType = "AG" Then
                ' AG reads the VNN_ABDOMGIRTH_* columns with unit cm.
                _dt.Rows(rcount)("NORMALMIN") = DTRange.Rows(0)("VNN_ABDOMGIRTH_NORM_MIN")
                _dt.Rows(rcount)("NORMALMAX") = DTRange.Rows(0)("VNN_ABDOMGIRTH_NORM_MAX")
                _dt.Rows(rcount)("PANICMIN") = DTRange.Rows(0)("VNN_ABDOMGIRTH_PANIC_MIN")
                _dt.Rows(rcount)("PANICMAX") = DTRange.Rows(0)("VNN_ABDOMGIRTH_PANIC_MAX")
                _dt.Rows(rcount)("UNIT") = "cm"
                _dt.Rows(rcount)("NORMALMIN2") = ""
                _dt.Rows(rcount)("NORMALMAX2") = ""
                _dt.Rows(rcount)("PANICMIN2") = ""
                _dt.Rows(rcount)("PANICMAX2") = ""
                _dt.Rows(rcount)("UNIT2") = ""
            End If
        Next
        ' Same instance that was passed in; the caller's table has already been changed whether or
        ' not the return value is used.
        Return _dt
    End Function

#End Region

End Class
End Namespace

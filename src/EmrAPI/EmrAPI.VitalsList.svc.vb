' Serves the inpatient vitals-list API: it authenticates the caller from request headers, checks
' the hospital, doctor and IP number, and returns up to five recent readings for each vital sign.
' The doctor's department mapping supplies the vital columns, and a default list fills any gaps;
' together they drive both the database query and the order of the result. Readings are first
' pivoted into a DataTable with five numbered slot groups per vital, then flattened into
' VitalsDetailsList objects holding PreviousVitals entries. Hospital settings go into session
' state before the pivot, because each reading's editable flag compares its date against that
' session value. Successful calls are written to the mobile transaction log, while validation and
' runtime failures end in the Catch block.
Imports Cylaza.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.Domain
Imports CylazaFx40.Sysatro.CAS.DomainObjects
Imports Cylaza.Sysatro.CAS.Core
Imports CylazaFx40.Sysatro.CAS.Core

Imports CylazaFx40.Sysatro.CAS.Core.XtractorEnums
Imports System.IO
Imports System.Security.Cryptography
Imports com.awl.MerchantToolKit
Imports System.ServiceModel.Activation
Imports System.ServiceModel
Imports System.ServiceModel.Web


Imports System.ServiceModel.Channels
Imports Paytm

Imports System.Web

Imports System.Reflection
Imports System.Web.Hosting
Imports System.Web.UI
Imports Newtonsoft.Json

Imports MCPG.CCA.Util
Imports Razorpay.Api


Namespace EmrAPI
    Partial Public Class EmrAPI : Implements IEmrAPI
        ''' <summary>
        ''' Authentication failure returns early with an error, validation and processing failures
        ''' are caught below, and success carries the vitals list. Callers supply hospitalCode,
        ''' doCode and ipNo in the request body, and userToken and userId in HTTP headers.
        ''' </summary>
        Public Function GetVitalsList(ByVal vitalsListRequest As VitalsListRequest) As VitalsListResponse Implements IEmrAPI.GetVitalsList
            Dim vitalsListResp As New VitalsListResponse
            Dim mobilesettings As New MobAppSettingsBLL
            Dim gen As New GenFunction
            Dim initialsearchFl As Boolean = False


            Dim dtRnd As New DataTable
            Dim initialdata As New DataTable
            Dim mrData As DataTable
            Dim DrBLL As New DoctorBLL
            Dim doc_dept_Code As String = ""

            Dim objVTSBL As VitalsBLL
            objVTSBL = New VitalsBLL()
            Dim ipVitalsBLL As New IPVitalSignsBLL

            Dim settingsBll As New SettingsBLL
            Dim hospSettings As New HospitalSettingsDto

            Try
                Dim properties As HttpRequestMessageProperty
                ' The headers come from the WCF HTTP request property, and the same properties
                ' object is reused at the end to build the logged header JSON.
                properties = CType(OperationContext.Current.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                Dim UserToken As String = properties.Headers.Item("userToken")
                Dim userId As String = properties.Headers.Item("userId")
                Dim userType As String = properties.Headers.Item("userType")
                ' Missing headers become empty strings so ValidateUserToken receives non-null
                ' arguments; a missing userType falls back to "D".
                If IsNothing(UserToken) Then
                    UserToken = ""
                End If
                If IsNothing(userId) Then
                    userId = ""
                End If
                If IsNothing(userType) Then
                    userType = "D"
                End If

                ' apiVersion and an empty data wrapper are set before authentication so that even
                ' the failure response carries the version, and so that data.vitalsList can be
                ' assigned later on an existing wrapper.
                vitalsListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                vitalsListResp.data = New VitalsListWrap
                ' Everything below runs only for a validated token; otherwise the Else branch
                ' returns an authentication error without touching session state or the database.
                If ValidateUserToken(UserToken, userId) Then
                    Dim vitalcolumStr As String = ""
                    ' Default vital column list in display order. It is used whole when the
                    ' department has no mapping, and it supplies any columns the mapping leaves
                    ' out. Each name is also the VITALNAME value matched against the retrieved
                    ' readings.
                    vitalcolumStr = "VTN_TEMPRATURE,VTN_PULSE,VTN_RESPIRATION,VTN_SBP,VTN_DBP,VTN_WEIGHT,VTN_HEIGHT,VTN_BMI,VTN_SPO2,VTN_AO2SN,VTN_PCO2,VTN_BO2,VTN_CVP,VTN_PH"
                    vitalcolumStr += ",VTN_FHS,VTN_HC,VTN_APGAR,VTN_ABDOMGIRTH,VTC_BOWELWASH"

                    Dim vitalcolumStr1 As String = ""
                    Dim vitaldbcolumStr As String = ""
                    Dim vitaldbcolumStr2 As String = ""
                    ' Each validation failure records its error on the response first and then
                    ' throws to reach the Catch block, which adds success False and null data.
                    If String.IsNullOrEmpty(vitalsListRequest.hospitalCode) Then
                        vitalsListResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Hospital code")
                        Throw New Exception(vitalsListResp.errorinfo.message)
                    End If
                    If Not IsNothing(vitalsListRequest.hospitalCode) Then
                        ' The hospital code goes into session before the doctor and IP number
                        ' checks, so it is stored even when one of those later checks fails.
                        HttpContext.Current.Session("hoCode") = vitalsListRequest.hospitalCode
                    End If

                    'read parameters
                    If String.IsNullOrEmpty(vitalsListRequest.doCode) Then
                        vitalsListResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Doctor code")
                        Throw New Exception(vitalsListResp.errorinfo.message)
                    End If
                    If String.IsNullOrEmpty(vitalsListRequest.ipNo) Then
                        vitalsListResp.errorinfo = SetError(ErrorNumber.InvalidInputParameters, "Invalid Ip No")
                        Throw New Exception(vitalsListResp.errorinfo.message)
                    End If

                    ' Hospital settings must be loaded before the pivot, because
                    ' NursesBackDateEditInHours is kept in session as HospitalTime and every
                    ' editable flag below is computed from that session value.
                    hospSettings = settingsBll.GetHospitalSettings()
                    HttpContext.Current.Session("HospitalTime") = hospSettings.NursesBackDateEditInHours

                    ' The doctor's department code selects the department-to-vital mapping, and
                    ' each mapping row contributes its DVC_TYPE value to the column list.
                    doc_dept_Code = DrBLL.GetDoctorDepartment(vitalsListRequest.doCode, True)
                    mrData = objVTSBL.GetDeptVitalsMappingData(doc_dept_Code, False, True)

                    ' Mapping rows are joined with commas and no trailing comma; for example,
                    ' DVC_TYPE values A and B give "A,B".
                    If mrData.Rows.Count > 0 Then
                        For col = 0 To mrData.Rows.Count - 1
                            vitaldbcolumStr2 = mrData.Rows(col).Item("DVC_TYPE").ToString()
                            If col = mrData.Rows.Count - 1 Then
                                vitaldbcolumStr += vitaldbcolumStr2
                            Else
                                vitaldbcolumStr += vitaldbcolumStr2 & ","
                            End If
                        Next

                        ' The joined list passes through GetReplacedColumnName and then gets a
                        ' trailing comma, so both branches below end by removing one final
                        ' character.
                        vitaldbcolumStr = GetReplacedColumnName(vitaldbcolumStr) & ","

                        vitalcolumStr1 = vitaldbcolumStr
                        ' Gaps are filled only when the mapped string is shorter than the default
                        ' string, and the test compares lengths, not contents. Example: the mapped
                        ' list "VTN_PULSE,VTN_SBP," (18 characters) is shorter, so each missing
                        ' default is appended, giving
                        ' VTN_PULSE,VTN_SBP,VTN_TEMPRATURE,VTN_RESPIRATION,VTN_DBP,... with the
                        ' trailing comma removed.
                        If vitaldbcolumStr.Trim().Length < vitalcolumStr.Trim().Length Then
                            Dim array1 As String() = vitalcolumStr.Trim().Split(",")
                            ' Splitting the comma-terminated mapped string yields an empty last
                            ' element, which never equals a default name.
                            Dim array2 As String() = vitaldbcolumStr.Trim().Split(",")
                            Dim str As String
                            Dim st As String
                            Dim isExist As String

                            ' The nested scan keeps mapped columns first, in mapping order, and
                            ' appends missing defaults in default order; duplicates already in the
                            ' mapping are kept.
                            For Each str In array1
                                isExist = "N"
                                For Each st In array2
                                    If st = str Then isExist = "Y"
                                Next

                                If isExist = "N" Then vitaldbcolumStr += str & ","
                            Next

                            vitaldbcolumStr = vitaldbcolumStr.Trim.Remove(vitaldbcolumStr.Length - 1)

                        Else
                            vitaldbcolumStr = vitaldbcolumStr.Trim.Remove(vitaldbcolumStr.Length - 1)

                        End If
                    Else
                        ' With no mapping rows the default list is used as is, and it has no
                        ' trailing comma to remove.
                        vitaldbcolumStr = vitalcolumStr
                    End If
                    ' Fetches readings for this IP number across the chosen columns. The rows are
                    ' later filtered by VITALNAME, sorted by VTD_DATE, and must carry VT_SLNO,
                    ' USC_NAME and VITALVALUE. At most the five newest per vital are used below.
                    initialdata = ipVitalsBLL.RetrieveTopNRowsOfNSVitals(vitalsListRequest.ipNo, vitaldbcolumStr, 10, "N")

                    ' With no readings the pivot table is left without columns or rows, so the
                    ' response succeeds with an empty vitals list.
                    If initialdata.Rows.Count > 0 Then

                        Dim dr1 As DataRow
                        ' Builds one pivot row per vital, with five slot groups numbered 1 to 5
                        ' from newest to oldest. COLOUNMNAME keeps the column code and VITALNAME
                        ' the readable name; each slot holds serial number, formatted date, user,
                        ' display text, raw value, diastolic value and editable flag.
                        dtRnd.Columns.Add("VITALNAME")
                        dtRnd.Columns.Add("COLOUNMNAME")
                        dtRnd.Columns.Add("SLNO_1")
                        dtRnd.Columns.Add("DATE_1")
                        dtRnd.Columns.Add("USER_1")
                        dtRnd.Columns.Add("VALUEVIEW_1")
                        dtRnd.Columns.Add("VALUE_1")
                        dtRnd.Columns.Add("VALUEDBP_1")

                        dtRnd.Columns.Add("EDITABLE_1")

                        dtRnd.Columns.Add("SLNO_2")
                        dtRnd.Columns.Add("DATE_2")
                        dtRnd.Columns.Add("USER_2")
                        dtRnd.Columns.Add("VALUEVIEW_2")
                        dtRnd.Columns.Add("VALUE_2")
                        dtRnd.Columns.Add("VALUEDBP_2")

                        dtRnd.Columns.Add("EDITABLE_2")

                        dtRnd.Columns.Add("SLNO_3")
                        dtRnd.Columns.Add("DATE_3")
                        dtRnd.Columns.Add("USER_3")
                        dtRnd.Columns.Add("VALUEVIEW_3")
                        dtRnd.Columns.Add("VALUE_3")
                        dtRnd.Columns.Add("VALUEDBP_3")

                        dtRnd.Columns.Add("EDITABLE_3")

                        dtRnd.Columns.Add("SLNO_4")
                        dtRnd.Columns.Add("DATE_4")
                        dtRnd.Columns.Add("USER_4")
                        dtRnd.Columns.Add("VALUEVIEW_4")
                        dtRnd.Columns.Add("VALUE_4")
                        dtRnd.Columns.Add("VALUEDBP_4")

                        dtRnd.Columns.Add("EDITABLE_4")

                        dtRnd.Columns.Add("SLNO_5")
                        dtRnd.Columns.Add("DATE_5")
                        dtRnd.Columns.Add("USER_5")
                        dtRnd.Columns.Add("VALUEVIEW_5")
                        dtRnd.Columns.Add("VALUE_5")
                        dtRnd.Columns.Add("VALUEDBP_5")

                        dtRnd.Columns.Add("EDITABLE_5")


                        ' The split order sets the order of vitals in the response.
                        Dim vitalArray As String() = vitaldbcolumStr.Split(",")
                        Dim vital As String
                        Dim selectStr As String
                        Dim dr As DataRow() = Nothing
                        Dim dbpdr As DataRow() = Nothing

                        For Each vital In vitalArray

                            ' Blood pressure becomes one combined row at the position of VTN_DBP,
                            ' and VTN_SBP is skipped by the empty branch below. A list that holds
                            ' VTN_SBP but not VTN_DBP therefore produces no blood-pressure row.
                            If vital = "VTN_DBP" Then


                                ' Systolic and diastolic readings are selected separately, each
                                ' newest first, and paired by index, so slot k joins the k-th
                                ' newest of each.
                                selectStr = "VITALNAME='" & "VTN_SBP" & "'"
                                dr = initialdata.Select(selectStr, "VTD_DATE desc")


                                selectStr = "VITALNAME='" & "VTN_DBP" & "'"
                                dbpdr = initialdata.Select(selectStr, "VTD_DATE desc")

                                dr1 = dtRnd.NewRow()


                                dr1("VITALNAME") = GetInterpretedColumnName(vital)
                                dr1("COLOUNMNAME") = vital

                                ' A slot is filled only when both lists reach that index. If
                                ' either list is empty, the row is still added with just its names
                                ' and becomes a blood-pressure entry with no readings.
                                If dr.Length > 0 And dbpdr.Length > 0 Then
                                    dr1("SLNO_1") = dr(0)("VT_SLNO").ToString()
                                    dr1("DATE_1") = gen.GetDateString(dr(0)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                    dr1("USER_1") = dr(0)("USC_NAME").ToString()
                                    ' The display text joins the two values; for example, systolic
                                    ' 120 and diastolic 80 give "120 - 80". VALUE_n keeps the
                                    ' systolic value and VALUEDBP_n the diastolic one.
                                    dr1("VALUEVIEW_1") = dr(0)("VITALVALUE").ToString() & " - " & dbpdr(0)("VITALVALUE").ToString()
                                    dr1("VALUE_1") = dr(0)("VITALVALUE").ToString()
                                    dr1("VALUEDBP_1") = dbpdr(0)("VITALVALUE").ToString()
                                    Dim backtime As String = HttpContext.Current.Session("HospitalTime")
                                    ' A reading is editable when its date falls within the last
                                    ' HospitalTime hours. With HospitalTime 24, a reading from 10
                                    ' hours ago is later than now minus 24 hours and gets Y, while
                                    ' one from 30 hours ago gets N. For blood pressure, the
                                    ' systolic reading's date decides.
                                    If dr(0).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                        dr1("EDITABLE_1") = "Y"
                                    Else
                                        dr1("EDITABLE_1") = "N"
                                    End If
                                    ' Slots two to five repeat slot one with indexes 1 to 4. Each
                                    ' needs both lists to extend past that index, so the filled
                                    ' slots always form a prefix starting at slot one.
                                    If (dr.Length - 1 >= 1 And dbpdr.Length - 1 >= 1) Then
                                        dr1("SLNO_2") = dr(1)("VT_SLNO").ToString()
                                        dr1("DATE_2") = gen.GetDateString(dr(1)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_2") = dr(1)("USC_NAME").ToString()
                                        dr1("VALUEVIEW_2") = dr(1)("VITALVALUE").ToString() & " - " & dbpdr(1)("VITALVALUE").ToString()
                                        dr1("VALUE_2") = dr(1)("VITALVALUE").ToString()
                                        dr1("VALUEDBP_2") = dbpdr(1)("VITALVALUE").ToString()
                                        If dr(1).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_2") = "Y"
                                        Else
                                            dr1("EDITABLE_2") = "N"
                                        End If
                                    End If

                                    If (dr.Length - 1 >= 2 And dbpdr.Length - 1 >= 2) Then
                                        dr1("SLNO_3") = dr(2)("VT_SLNO").ToString()
                                        dr1("DATE_3") = gen.GetDateString(dr(2)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_3") = dr(2)("USC_NAME").ToString()
                                        dr1("VALUEVIEW_3") = dr(2)("VITALVALUE").ToString() & " - " & dbpdr(2)("VITALVALUE").ToString()
                                        dr1("VALUE_3") = dr(2)("VITALVALUE").ToString()
                                        dr1("VALUEDBP_3") = dbpdr(2)("VITALVALUE").ToString()
                                        If dr(2).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_3") = "Y"
                                        Else
                                            dr1("EDITABLE_3") = "N"
                                        End If
                                    End If

                                    If (dr.Length - 1 >= 3 And dbpdr.Length - 1 >= 3) Then
                                        dr1("SLNO_4") = dr(3)("VT_SLNO").ToString()
                                        dr1("DATE_4") = gen.GetDateString(dr(3)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_4") = dr(3)("USC_NAME").ToString()
                                        dr1("VALUEVIEW_4") = dr(3)("VITALVALUE").ToString() & " - " & dbpdr(3)("VITALVALUE").ToString()
                                        dr1("VALUE_4") = dr(3)("VITALVALUE").ToString()
                                        dr1("VALUEDBP_4") = dbpdr(3)("VITALVALUE").ToString()
                                        If dr(3).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_4") = "Y"
                                        Else
                                            dr1("EDITABLE_4") = "N"
                                        End If
                                    End If

                                    If (dr.Length - 1 >= 4 And dbpdr.Length - 1 >= 4) Then
                                        dr1("SLNO_5") = dr(4)("VT_SLNO").ToString()
                                        dr1("DATE_5") = gen.GetDateString(dr(4)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_5") = dr(4)("USC_NAME").ToString()
                                        dr1("VALUEVIEW_5") = dr(4)("VITALVALUE").ToString() & " - " & dbpdr(4)("VITALVALUE").ToString()
                                        dr1("VALUE_5") = dr(4)("VITALVALUE").ToString()
                                        dr1("VALUEDBP_5") = dbpdr(4)("VITALVALUE").ToString()
                                        If dr(4).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_5") = "Y"
                                        Else
                                            dr1("EDITABLE_5") = "N"
                                        End If

                                    End If
                                End If

                                dtRnd.Rows.Add(dr1)
                            ElseIf vital = "VTN_SBP" Then

                            Else
                                ' Every vital other than the two blood-pressure columns gets its
                                ' own row, built from readings whose VITALNAME equals the column
                                ' code, newest first.
                                selectStr = "VITALNAME='" & vital & "'"
                                dr = initialdata.Select(selectStr, "VTD_DATE desc")
                                dr1 = dtRnd.NewRow()
                                dr1("VITALNAME") = GetInterpretedColumnName(vital)
                                dr1("COLOUNMNAME") = vital
                                ' Without readings the row carries only its names and later yields
                                ' an empty details list.
                                If dr.Length > 0 Then
                                    dr1("SLNO_1") = dr(0)("VT_SLNO").ToString()
                                    dr1("DATE_1") = gen.GetDateString(dr(0)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                    dr1("USER_1") = dr(0)("USC_NAME").ToString()
                                    ' Temperature is shown in both scales, with the stored value
                                    ' taken as Celsius: 37 gives 37 * 9 / 5 + 32 = 98.6, shown as
                                    ' "37 C - 98.60 F". The multiplication converts VITALVALUE to
                                    ' a number, so a non-numeric value throws and ends in the
                                    ' Catch block.
                                    If vital = "VTN_TEMPRATURE" Then
                                        dr1("VALUEVIEW_1") = dr(0)("VITALVALUE").ToString() & " C" & " - " & FormatNumber((dr(0)("VITALVALUE") * 9 / 5) + 32, 2) & " F"
                                    ElseIf vital = "VTC_BOWELWASH" Then
                                        ' Bowel wash is a flag: "Y" after trimming shows as Yes,
                                        ' and any other value, including an empty one, shows as
                                        ' No.
                                        If dr(0)("VITALVALUE").ToString().Trim() = "Y" Then
                                            dr1("VALUEVIEW_1") = "Yes"
                                        Else
                                            dr1("VALUEVIEW_1") = "No"
                                        End If
                                    Else
                                        dr1("VALUEVIEW_1") = dr(0)("VITALVALUE").ToString()
                                    End If
                                    ' VALUE_n keeps the raw stored value whatever the display
                                    ' text, and VALUEDBP_n stays unset for these rows.
                                    dr1("VALUE_1") = dr(0)("VITALVALUE").ToString()
                                    Dim backtime As String = HttpContext.Current.Session("HospitalTime")
                                    If dr(0).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                        dr1("EDITABLE_1") = "Y"
                                    Else
                                        dr1("EDITABLE_1") = "N"
                                    End If
                                    ' Further slots repeat this formatting for the second to fifth
                                    ' newest readings, and each is filled only if that many
                                    ' readings exist.
                                    If (dr.Length - 1 >= 1) Then
                                        dr1("SLNO_2") = dr(1)("VT_SLNO").ToString()
                                        dr1("DATE_2") = gen.GetDateString(dr(1)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_2") = dr(1)("USC_NAME").ToString()
                                        If vital = "VTN_TEMPRATURE" Then
                                            dr1("VALUEVIEW_2") = dr(1)("VITALVALUE").ToString() & " C" & " - " & FormatNumber((dr(1)("VITALVALUE") * 9 / 5) + 32, 2) & " F"
                                        ElseIf vital = "VTC_BOWELWASH" Then
                                            If dr(1)("VITALVALUE").ToString().Trim() = "Y" Then
                                                dr1("VALUEVIEW_2") = "Yes"
                                            Else
                                                dr1("VALUEVIEW_2") = "No"
                                            End If
                                        Else
                                            dr1("VALUEVIEW_2") = dr(1)("VITALVALUE").ToString()
                                        End If
                                        dr1("VALUE_2") = dr(1)("VITALVALUE").ToString()
                                        If dr(1).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_2") = "Y"
                                        Else
                                            dr1("EDITABLE_2") = "N"
                                        End If
                                    End If

                                    If (dr.Length - 1 >= 2) Then
                                        dr1("SLNO_3") = dr(2)("VT_SLNO").ToString()
                                        dr1("DATE_3") = gen.GetDateString(dr(2)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_3") = dr(2)("USC_NAME").ToString()
                                        If vital = "VTN_TEMPRATURE" Then
                                            dr1("VALUEVIEW_3") = dr(2)("VITALVALUE").ToString() & " C" & " - " & FormatNumber((dr(2)("VITALVALUE") * 9 / 5) + 32, 2) & " F"
                                        ElseIf vital = "VTC_BOWELWASH" Then
                                            If dr(2)("VITALVALUE").ToString().Trim() = "Y" Then
                                                dr1("VALUEVIEW_3") = "Yes"
                                            Else
                                                dr1("VALUEVIEW_3") = "No"
                                            End If
                                        Else
                                            dr1("VALUEVIEW_3") = dr(2)("VITALVALUE").ToString()
                                        End If

                                        dr1("VALUE_3") = dr(2)("VITALVALUE").ToString()
                                        If dr(2).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_3") = "Y"
                                        Else
                                            dr1("EDITABLE_3") = "N"
                                        End If
                                    End If

                                    If (dr.Length - 1 >= 3) Then
                                        dr1("SLNO_4") = dr(3)("VT_SLNO").ToString()
                                        dr1("DATE_4") = gen.GetDateString(dr(3)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_4") = dr(3)("USC_NAME").ToString()
                                        If vital = "VTN_TEMPRATURE" Then
                                            dr1("VALUEVIEW_4") = dr(3)("VITALVALUE").ToString() & " C" & " - " & FormatNumber((dr(3)("VITALVALUE") * 9 / 5) + 32, 2) & " F"
                                        ElseIf vital = "VTC_BOWELWASH" Then
                                            If dr(3)("VITALVALUE").ToString().Trim() = "Y" Then
                                                dr1("VALUEVIEW_4") = "Yes"
                                            Else
                                                dr1("VALUEVIEW_4") = "No"
                                            End If
                                        Else
                                            dr1("VALUEVIEW_4") = dr(3)("VITALVALUE").ToString()
                                        End If

                                        dr1("VALUE_4") = dr(3)("VITALVALUE").ToString()
                                        If dr(3).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_4") = "Y"
                                        Else
                                            dr1("EDITABLE_4") = "N"
                                        End If


                                    End If

                                    If (dr.Length - 1 >= 4) Then
                                        dr1("SLNO_5") = dr(4)("VT_SLNO").ToString()
                                        dr1("DATE_5") = gen.GetDateString(dr(4)("VTD_DATE"), "dd MMM yyyy hh:mm tt")
                                        dr1("USER_5") = dr(4)("USC_NAME").ToString()
                                        If vital = "VTN_TEMPRATURE" Then
                                            dr1("VALUEVIEW_5") = dr(4)("VITALVALUE").ToString() & " C" & " - " & FormatNumber((dr(4)("VITALVALUE") * 9 / 5) + 32, 2) & " F"
                                        ElseIf vital = "VTC_BOWELWASH" Then
                                            If dr(4)("VITALVALUE").ToString().Trim() = "Y" Then
                                                dr1("VALUEVIEW_5") = "Yes"
                                            Else
                                                dr1("VALUEVIEW_5") = "No"
                                            End If
                                        Else
                                            dr1("VALUEVIEW_5") = dr(4)("VITALVALUE").ToString()
                                        End If

                                        dr1("VALUE_5") = dr(4)("VITALVALUE").ToString()

                                        If dr(4).Item("VTD_DATE") >= Date.Now.AddHours(-HttpContext.Current.Session("HospitalTime")) Then
                                            dr1("EDITABLE_5") = "Y"
                                        Else
                                            dr1("EDITABLE_5") = "N"
                                        End If
                                    End If
                                End If

                                ' The row is added whether or not any reading was found.
                                dtRnd.Rows.Add(dr1)


                            End If
                        Next

                    End If

                    If IsNothing(dtRnd) Then
                        vitalsListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "internal server error")
                        Return vitalsListResp
                    End If
                    ' The second pass flattens the pivot table into the contract types, one
                    ' VitalsDetailsList per pivot row; its type is the readable VITALNAME, and the
                    ' column code is not carried over.
                    Dim vitalList As New List(Of VitalsDetailsList)
                    For Each row As DataRow In dtRnd.Rows
                        Dim vitals As New VitalsDetailsList
                        Dim typeVitalDetails As New List(Of PreviousVitals)
                        With vitals
                            .type = IIf(IsDBNull(row("VITALNAME")), "", row("VITALNAME"))


                            ' A fresh PreviousVitals is built for each of the five slots and added
                            ' only when that slot's VALUE_n is non-empty. Slots the pivot left as
                            ' DBNull are therefore dropped rather than sent as blank entries.
                            For i = 0 To 4
                                Dim preVit As New PreviousVitals
                                With preVit
                                    If ((i = 0) And (Not String.IsNullOrEmpty(IIf(IsDBNull(row("VALUE_1")), "", row("VALUE_1"))))) Then
                                        .slNo = IIf(IsDBNull(row("SLNO_1")), "", row("SLNO_1"))
                                        .user = IIf(IsDBNull(row("USER_1")), "", row("USER_1"))
                                        .entryDate = IIf(IsDBNull(row("DATE_1")), "", row("DATE_1"))
                                        .valueView = IIf(IsDBNull(row("VALUEVIEW_1")), "", row("VALUEVIEW_1"))

                                        .primaryValue = IIf(IsDBNull(row("VALUE_1")), "", row("VALUE_1"))
                                        ' secondaryValue carries the diastolic value for blood
                                        ' pressure and is empty for other vitals, whose VALUEDBP_n
                                        ' is DBNull.
                                        .secondaryValue = IIf(IsDBNull(row("VALUEDBP_1")), "", row("VALUEDBP_1"))

                                        ' editable passes through the Y or N flag computed in the
                                        ' pivot.
                                        .editable = IIf(IsDBNull(row("EDITABLE_1")), "", row("EDITABLE_1"))

                                        typeVitalDetails.Add(preVit)

                                    End If
                                    ' Slot two is mapped the same way. The i test lets only one of
                                    ' these five blocks act per iteration, which keeps entries in
                                    ' newest-to-oldest order.
                                    If ((i = 1) And (Not String.IsNullOrEmpty(IIf(IsDBNull(row("VALUE_2")), "", row("VALUE_2"))))) Then
                                        .slNo = IIf(IsDBNull(row("SLNO_2")), "", row("SLNO_2"))
                                        .user = IIf(IsDBNull(row("USER_2")), "", row("USER_2"))
                                        .entryDate = IIf(IsDBNull(row("DATE_2")), "", row("DATE_2"))
                                        .valueView = IIf(IsDBNull(row("VALUEVIEW_2")), "", row("VALUEVIEW_2"))

                                        .primaryValue = IIf(IsDBNull(row("VALUE_2")), "", row("VALUE_2"))
                                        .secondaryValue = IIf(IsDBNull(row("VALUEDBP_2")), "", row("VALUEDBP_2"))

                                        .editable = IIf(IsDBNull(row("EDITABLE_2")), "", row("EDITABLE_2"))

                                        typeVitalDetails.Add(preVit)

                                    End If
                                    If ((i = 2) And (Not String.IsNullOrEmpty(IIf(IsDBNull(row("VALUE_3")), "", row("VALUE_3"))))) Then
                                        .slNo = IIf(IsDBNull(row("SLNO_3")), "", row("SLNO_3"))
                                        .user = IIf(IsDBNull(row("USER_3")), "", row("USER_3"))
                                        .entryDate = IIf(IsDBNull(row("DATE_3")), "", row("DATE_3"))
                                        .valueView = IIf(IsDBNull(row("VALUEVIEW_3")), "", row("VALUEVIEW_3"))

                                        .primaryValue = IIf(IsDBNull(row("VALUE_3")), "", row("VALUE_3"))
                                        .secondaryValue = IIf(IsDBNull(row("VALUEDBP_3")), "", row("VALUEDBP_3"))

                                        .editable = IIf(IsDBNull(row("EDITABLE_3")), "", row("EDITABLE_3"))

                                        typeVitalDetails.Add(preVit)

                                    End If
                                    If ((i = 3) And (Not String.IsNullOrEmpty(IIf(IsDBNull(row("VALUE_4")), "", row("VALUE_4"))))) Then
                                        .slNo = IIf(IsDBNull(row("SLNO_4")), "", row("SLNO_4"))
                                        .user = IIf(IsDBNull(row("USER_4")), "", row("USER_4"))
                                        .entryDate = IIf(IsDBNull(row("DATE_4")), "", row("DATE_4"))
                                        .valueView = IIf(IsDBNull(row("VALUEVIEW_4")), "", row("VALUEVIEW_4"))

                                        .primaryValue = IIf(IsDBNull(row("VALUE_4")), "", row("VALUE_4"))
                                        .secondaryValue = IIf(IsDBNull(row("VALUEDBP_4")), "", row("VALUEDBP_4"))

                                        .editable = IIf(IsDBNull(row("EDITABLE_4")), "", row("EDITABLE_4"))

                                        typeVitalDetails.Add(preVit)

                                    End If
                                    If ((i = 4) And (Not String.IsNullOrEmpty(IIf(IsDBNull(row("VALUE_5")), "", row("VALUE_5"))))) Then
                                        .slNo = IIf(IsDBNull(row("SLNO_5")), "", row("SLNO_5"))
                                        .user = IIf(IsDBNull(row("USER_5")), "", row("USER_5"))
                                        .entryDate = IIf(IsDBNull(row("DATE_5")), "", row("DATE_5"))
                                        .valueView = IIf(IsDBNull(row("VALUEVIEW_5")), "", row("VALUEVIEW_5"))

                                        .primaryValue = IIf(IsDBNull(row("VALUE_5")), "", row("VALUE_5"))
                                        .secondaryValue = IIf(IsDBNull(row("VALUEDBP_5")), "", row("VALUEDBP_5"))

                                        .editable = IIf(IsDBNull(row("EDITABLE_5")), "", row("EDITABLE_5"))

                                        typeVitalDetails.Add(preVit)

                                    End If

                                End With
                            Next


                            ' A vital with no readings gets an empty typeVitalDetails list rather
                            ' than Nothing.
                            .typeVitalDetails = typeVitalDetails
                        End With
                        vitalList.Add(vitals)
                    Next

                    ' On success errorinfo is cleared, so the response reports no error alongside
                    ' the data.
                    vitalsListResp.data.vitalsList = vitalList
                    vitalsListResp.success = True
                    vitalsListResp.errorinfo = Nothing

                    ' A transaction log entry is written only on this success path, after the
                    ' response is complete; it records the API name, doctor and hospital codes and
                    ' the route.
                    Dim mobtransactionlog = New MobappTransactionLog()
                    mobtransactionlog.APINAME = "GetVitalsList"
                    mobtransactionlog.DO_CODE = vitalsListRequest.doCode
                    mobtransactionlog.MH_CODE = vitalsListRequest.hospitalCode
                    mobtransactionlog.DESCRIPTION = "/v1/inpatient/vitals_list"
                    ' All request headers are serialized as one JSON object. The userToken value
                    ' is replaced by *** using a case-insensitive key match, so the token text
                    ' itself is not logged.
                    Dim headerDataJson As String = JsonConvert.SerializeObject(properties.Headers.AllKeys.ToDictionary(Function(k) k, Function(k) If(String.Equals(k, "userToken", StringComparison.OrdinalIgnoreCase), "***", properties.Headers(k))))
                    mobtransactionlog.headerData = headerDataJson
                    ' If logging throws, the Catch block turns this successful response into an
                    ' error response with null data.
                    MobileapptransactioLog(mobtransactionlog)

                    Return vitalsListResp
                Else
                    ' Authentication failure returns without throwing, so it is not written to the
                    ' exception log file and success is not set here.
                    vitalsListResp.errorinfo = SetError(ErrorNumber.AuthenticationFailed, "Authentication Failed.")
                    Return vitalsListResp
                End If

            Catch ex As Exception
                ' A 107 error set before the throw keeps its code and message here. The 500
                ' replaces only an errorinfo that is Nothing or whose message is Nothing.
                If IsNothing(vitalsListResp.errorinfo) OrElse IsNothing(vitalsListResp.errorinfo.message) Then
                    vitalsListResp.errorinfo = SetError(ErrorNumber.InternalServerError, "Internal server error.")
                End If
                ' apiVersion is set again so the error response carries it even when the failure
                ' came before its first assignment. success False and null data mark every caught
                ' failure.
                vitalsListResp.apiVersion = AssemblyInfo.GetVersionNumber()
                vitalsListResp.success = False
                vitalsListResp.data = Nothing

                ' The exception is appended to the log file with the declaring type name, method
                ' name and raw request URL.
                gen.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            End Try
            ' This return is reached only after the Catch block, since every other path returns
            ' inside Try.
            Return vitalsListResp
        End Function

    End Class

End Namespace

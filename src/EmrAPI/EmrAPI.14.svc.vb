Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Activation
Imports System.Web
Imports System.Web.Configuration
Imports System.Data
Imports System.Web.HttpContext
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Mime.MediaTypeNames
Imports System.Xml.Serialization
Imports paytm
Imports com.Paytm
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports Razorpay.Api
Imports System.Workflow.Activities
Imports ActivityDomain = Cylaza.Sysatro.CAS.Domain.EMRAppBLL
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Namespace EmrAPI
    Partial Public Class EmrAPI : Implements IEmrAPI

        ''' <summary>
        ''' Builds one MedicineFrequency per frequency that has dose timings. In multi-frequency
        ''' mode each comma-separated token can add one entry. Otherwise fmCode adds at most one. A
        ''' frequency with no timing rows is left out, so the result may be an empty list but is
        ''' never Nothing.
        ''' </summary>
        Private Function FillFrequencyForPreviousMedicineList(ByVal freqdesc, ByVal firstDoseTime, ByVal ItemCode, ByVal nSlno, ByVal fmCode, ByVal multifrequency, ByVal multiDosageDesc) As List(Of MedicineFrequency)
            Dim drugBllObj As New DrugBLL
            Dim dtFMTimings As New DataTable
            Dim objGenFun As New GenFunction
            Dim arrmethods() As String = New String() {}
            Dim objActivityBLL As New EMRAppBLL
            Dim sfreq_code As String
            Dim dtFrequency As DataTable
            Dim frmString As String
            Dim qty As String
            Dim frequencyDetailsList As List(Of FrequencyTimeDetails)
            Dim dtFirstDoseTime As DataTable
            Dim frequencyBLL As FrequencyBLL
            Dim firstDoseTimeFormatted As String
            Dim firstDoseTimeConv As DateTime
            Dim objfrequencyTimeDetails As FrequencyTimeDetails
            Dim i As Int32
            Dim dr As DataRow
            Dim objFrequencyList As New List(Of MedicineFrequency)
            ' The flag is compared as text, ignoring case. Any value other than "true" takes the
            ' single fmCode path.
            If multifrequency.ToString().ToLower() = "true" Then
                arrmethods = Split(multiDosageDesc, ",")
                For Each frms As String In arrmethods
                    ' These are reset on every token so a token with no frequency row cannot
                    ' inherit the code or quantity of the one before it.
                    frmString = ""
                    sfreq_code = ""
                    qty = ""
                    dtFrequency = New DataTable
                    ' Replace removes every occurrence, not only a trailing one. For example
                    ' "BD(1) 1D" becomes "BD" after both removals and the trim.
                    frmString = frms.Replace("(1)", "").ToString()
                    frmString = frmString.Replace("1D", "").Trim()
                    dtFrequency = objActivityBLL.GetFrequencyDetails(frmString)
                    ' With no matching row, sfreq_code stays "" and GetDosageTimeSplit is called
                    ' with "".
                    If (dtFrequency.Rows.Count > 0) Then
                        sfreq_code = IIf(IsDBNull(dtFrequency.Rows(0)("FM_CODE").ToString()), "", dtFrequency.Rows(0)("FM_CODE").ToString())
                        qty = IIf(IsDBNull(dtFrequency.Rows(0)("QTY").ToString()), "", dtFrequency.Rows(0)("QTY").ToString())
                    End If
                    dtFMTimings = drugBllObj.GetDosageTimeSplit(IIf(Not String.IsNullOrEmpty(sfreq_code), sfreq_code, ""))
                    If (dtFMTimings.Rows.Count > 0) Then
                        Dim objMedicineFrequency As New MedicineFrequency
                        frequencyDetailsList = New List(Of FrequencyTimeDetails)
                        dtFirstDoseTime = New DataTable
                        frequencyBLL = New FrequencyBLL
                        dtFirstDoseTime = frequencyBLL.GetFrequencyFirstDosetime(sfreq_code)
                        If dtFirstDoseTime.Rows.Count > 0 Then
                            If Not IsDBNull(dtFirstDoseTime.Rows(0)("FMN_TIME")) Then
                                ' The date is built with the invariant culture so "/" stays a
                                ' literal slash. The text is today's date plus the stored time,
                                ' such as "dd/MM/yyyy 08:00 PM", and must fit "dd/MM/yyyy hh:mm
                                ' tt".
                                objGenFun.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME"), firstDoseTimeConv, "dd/MM/yyyy hh:mm tt")
                                ' A scheduled time still ahead today is used. Once it has passed,
                                ' the first dose falls back to the current time.
                                If firstDoseTimeConv > DateTime.Now Then
                                    ' This keeps the stored FMN_TIME text as it is, not the parsed
                                    ' value. The output therefore carries whatever time format the
                                    ' table holds.
                                    firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME")
                                Else
                                    ' This uses the same pattern as the parse above, so both
                                    ' branches give "dd/MM/yyyy hh:mm tt".
                                    firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                                End If
                            Else
                                ' A null stored time also falls back to now.
                                firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                            End If
                        Else
                            ' No first-dose row also falls back to now.
                            firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                        End If
                        With objMedicineFrequency
                            .fmCode = sfreq_code
                            .autoTimeChange = "N"
                            ' In this path the quantity comes from the QTY column of the frequency
                            ' lookup.
                            .quantity = qty
                            .editRequired = "N"
                            .itemCode = IIf(String.IsNullOrEmpty(ItemCode), "", ItemCode)
                            .itemSlNo = nSlno
                            .pdcSlNo = "0"
                            ' The cleaned token, not the raw one, serves as both the description
                            ' and the alias.
                            .frequencyDescription = IIf(String.IsNullOrEmpty(frmString), "", frmString)
                            .frequencyCode = GetFrequencyCode(IIf(String.IsNullOrEmpty(sfreq_code), "", sfreq_code))
                            .firstDoseTime = firstDoseTimeFormatted
                            .favourites = ""
                            .durationType = ""
                            .drRank = ""
                            .duration = ""
                            .dosageCount = ""
                            .frequencyAlias = IIf(String.IsNullOrEmpty(frmString), "", frmString)
                            .oneTimeOnly = ""
                            objfrequencyTimeDetails = New FrequencyTimeDetails
                            ' Dose slots are numbered from 1 in the row order returned by
                            ' GetDosageTimeSplit.
                            i = 1
                            For Each dr In dtFMTimings.Rows

                                Dim objfrequencyTimeDetail As New FrequencyTimeDetails
                                With objfrequencyTimeDetail
                                    .frequencySlNo = i
                                    ' Appending "" turns a DBNull column into an empty string
                                    ' instead of failing the assignment.
                                    .frequencyName = dr("FMC_DESC") & ""
                                    .frequencyTime = dr("FMN_TIME") & ""
                                    .fmnTime = dr("FMN_TIME") & ""
                                    objfrequencyTimeDetails = objfrequencyTimeDetail
                                    frequencyDetailsList.Add(objfrequencyTimeDetails)
                                    i = i + 1
                                End With
                            Next
                            .frequencyTimeDetails = frequencyDetailsList
                        End With
                        ' An entry is added only when timings exist, so tokens with no timings
                        ' leave no gap or placeholder.
                        objFrequencyList.Add(objMedicineFrequency)
                    End If
                Next
            Else
                ' The single path uses the code supplied by the caller directly, without a lookup
                ' by description.
                dtFMTimings = drugBllObj.GetDosageTimeSplit(IIf(Not String.IsNullOrEmpty(fmCode), fmCode, ""))
                If (dtFMTimings.Rows.Count > 0) Then
                    Dim objMedicineFrequency As New MedicineFrequency
                    frequencyDetailsList = New List(Of FrequencyTimeDetails)
                    dtFirstDoseTime = New DataTable
                    frequencyBLL = New FrequencyBLL
                    dtFirstDoseTime = frequencyBLL.GetFrequencyFirstDosetime(fmCode)
                    If dtFirstDoseTime.Rows.Count > 0 Then
                        If Not IsDBNull(dtFirstDoseTime.Rows(0)("FMN_TIME")) Then
                            objGenFun.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME"), firstDoseTimeConv, "dd/MM/yyyy hh:mm tt")
                            If firstDoseTimeConv > DateTime.Now Then
                                firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " " & dtFirstDoseTime.Rows(0)("FMN_TIME")
                            Else
                                firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                            End If
                        Else
                            firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                        End If
                    Else
                        firstDoseTimeFormatted = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                    End If
                    With objMedicineFrequency
                        .fmCode = fmCode
                        .autoTimeChange = "N"
                        ' Here the quantity comes from a separate lookup by code, not from a
                        ' frequency row.
                        .quantity = objActivityBLL.GetFrequencyQuantity(IIf(String.IsNullOrEmpty(fmCode), "", fmCode))
                        .editRequired = "N"
                        .itemCode = IIf(String.IsNullOrEmpty(ItemCode), "", ItemCode)
                        .itemSlNo = nSlno
                        .pdcSlNo = "0"
                        ' The caller's description is used unchanged, with none of the "(1)" or
                        ' "1D" stripping done in the multi path.
                        .frequencyDescription = IIf(String.IsNullOrEmpty(freqdesc), "", freqdesc)
                        .frequencyCode = GetFrequencyCode(IIf(String.IsNullOrEmpty(fmCode), "", fmCode))
                        .firstDoseTime = firstDoseTimeFormatted
                        .favourites = ""
                        .durationType = ""
                        .drRank = ""
                        .duration = ""
                        .dosageCount = ""
                        .frequencyAlias = IIf(String.IsNullOrEmpty(freqdesc), "", freqdesc)
                        .oneTimeOnly = ""
                        objfrequencyTimeDetails = New FrequencyTimeDetails
                        i = 1
                        For Each dr In dtFMTimings.Rows

                            Dim objfrequencyTimeDetail As New FrequencyTimeDetails
                            With objfrequencyTimeDetail
                                .frequencySlNo = i
                                .frequencyName = dr("FMC_DESC") & ""
                                .frequencyTime = dr("FMN_TIME") & ""
                                .fmnTime = dr("FMN_TIME") & ""
                                objfrequencyTimeDetails = objfrequencyTimeDetail
                                frequencyDetailsList.Add(objfrequencyTimeDetails)
                                i = i + 1
                            End With
                        Next
                        .frequencyTimeDetails = frequencyDetailsList
                    End With
                    objFrequencyList.Add(objMedicineFrequency)
                End If
            End If
            Return objFrequencyList
        End Function

    End Class


End Namespace

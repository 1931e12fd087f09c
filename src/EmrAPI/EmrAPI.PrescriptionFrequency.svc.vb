' Turns a medicine's frequency rows into MedicineFrequency objects, each with its dose-time
' schedule, for the EmrAPI service. FillDataForFrequency filters the supplied frequency-times
' table by item code and serial number. It then groups the matching rows by FreqId and builds one
' MedicineFrequency per group from the group's first row. Dose times come from the rows themselves
' when their count matches the frequency's expected quantity, otherwise from a default split
' looked up by frequency code. GetFrequencyCode resolves the frequency code shown on each result.
Imports System
Imports System.Collections.Generic
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Web
Imports System.Web.Security
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Data.DataTableExtensions

Namespace EmrAPI
    Partial Public Class EmrAPI
        Implements IEmrAPI

#Region "Private methods"

        ''' <summary>
        ''' Returns one MedicineFrequency per distinct FreqId among the rows matching ItemCode and
        ''' nSlno, or an empty list when nothing matches; firstDoseTime is copied onto every result.
        ''' </summary>
        Private Function FillDataForFrequency(ItemCode As Object, nSlno As Object, dtFrequencyTimes As DataTable, firstDoseTime As Object) As List(Of MedicineFrequency)
            Dim lstMedFrequnce As New List(Of MedicineFrequency)

            Dim dtFrequency8 As New DataTable

            Dim objEmrAppBll As New EMRAppBLL
            Dim objActiveDrugsBll As New DrugBLL

            ' The row count is checked before CopyToDataTable because CopyToDataTable throws when
            ' the selection has no rows.
            If dtFrequencyTimes.Select("ItemCode='" & ItemCode & "' and Slno=" & nSlno & "", "").Length > 0 Then
                dtFrequency8 = dtFrequencyTimes.Select("ItemCode='" & ItemCode & "' and Slno='" & nSlno & "'", "").CopyToDataTable
            End If

            ' When nothing matched, dtFrequency8 stays an empty table and the method returns an
            ' empty list.
            If dtFrequency8.Rows.Count > 0 Then
                Dim dtFrequency As DataTable = New DataTable
                Dim distFm8slno As String = ""
                Dim distFm8id As String = ""
                Dim distFm8item As String = ""
                For Each dr1 As DataRow In dtFrequency8.Rows
                    ' Builds quoted, comma-separated value lists for later IN filters; for rows
                    ' with FreqId A, A, B, distFm8id becomes 'A','A','B', with a trailing comma
                    ' that is trimmed below.
                    distFm8slno = distFm8slno & ("'") & dr1("Slno") & "',"
                    distFm8id = distFm8id & ("'") & dr1("FreqId") & "',"
                    distFm8item = distFm8item & ("'") & dr1("ItemCode") & "',"
                Next
                distFm8item = distFm8item.TrimEnd(",", Nothing)
                distFm8slno = distFm8slno.TrimEnd(",", Nothing)
                distFm8id = distFm8id.TrimEnd(",", Nothing)
                Dim dr As String() = Split(distFm8id, ",")
                Dim lsts As New ArrayList
                Dim counts As Integer
                ' Collects the distinct quoted FreqIds in first-seen order, so 'A','A','B' gives
                ' the list 'A','B'.
                For i As Integer = 0 To dr.Length - 1
                    counts = 0
                    For j As Integer = 0 To dr.Length - 1
                        If dr(i) = dr(j) Then
                            ' such duple value is available, but only increase the counter.
                            counts = counts + 1
                        End If
                        ' Don’t forget: add the value to the distinct list.
                        If Not lsts.Contains(dr(i)) Then
                            lsts.Add(dr(i))
                        End If
                    Next
                Next

                ' Each distinct FreqId produces at most one MedicineFrequency, holding the rows
                ' that share that id.
                For Each dr42 As Object In lsts
                    ' A blank FreqId shows up as '' after quoting; in that case the filter drops
                    ' the FreqId condition and takes every matching row.
                    If dr42 <> "''" Then
                        dtFrequency = dtFrequency8.Select("ItemCode IN (" & distFm8item & ") and Slno IN (" & distFm8slno & ") and FreqId IN (" & dr42 & ")  ", "").CopyToDataTable
                    Else
                        dtFrequency = dtFrequency8.Select("ItemCode IN (" & distFm8item & ") and Slno IN (" & distFm8slno & ")  ", "").CopyToDataTable
                    End If

                    Dim objFrequency As New MedicineFrequency
                    Dim objFrequencyTimeDetails As New List(Of FrequencyTimeDetails)

                    If dtFrequency.Rows.Count > 0 Then

                        With objFrequency
                            ' All header fields are read from the first row of the group only, so
                            ' the rows in a group are expected to agree on them.
                            .fmCode = IIf(IsDBNull(dtFrequency.Rows(0).Item("FREQCODE").ToString), "", dtFrequency.Rows(0).Item("FREQCODE").ToString)
                            .autoTimeChange = IIf(IsDBNull(dtFrequency.Rows(0).Item("AUTOTIMECHANGE").ToString), "", dtFrequency.Rows(0).Item("AUTOTIMECHANGE").ToString)
                            .quantity = IIf(IsDBNull(dtFrequency.Rows(0).Item("QTY").ToString), "", dtFrequency.Rows(0).Item("QTY").ToString)
                            .editRequired = IIf(IsDBNull(dtFrequency.Rows(0).Item("EDITREQ").ToString), "", dtFrequency.Rows(0).Item("EDITREQ").ToString)
                            .itemCode = IIf(IsDBNull(dtFrequency.Rows(0).Item("ITEMCODE").ToString), "", dtFrequency.Rows(0).Item("ITEMCODE").ToString)
                            .itemSlNo = IIf(IsDBNull(dtFrequency.Rows(0).Item("SLNO").ToString), "", dtFrequency.Rows(0).Item("SLNO").ToString)
                            .pdcSlNo = IIf(IsDBNull(dtFrequency.Rows(0).Item("PDC_SLNO").ToString), "", dtFrequency.Rows(0).Item("PDC_SLNO").ToString)
                            .frequencyDescription = IIf(IsDBNull(dtFrequency.Rows(0).Item("FREQDESCRIPTION").ToString), "", dtFrequency.Rows(0).Item("FREQDESCRIPTION").ToString)
                            ' The display frequency code is looked up from FREQCODE through
                            ' GetFrequencyCode, which returns an empty string for an empty code.
                            .frequencyCode = GetFrequencyCode(IIf(IsDBNull(dtFrequency.Rows(0).Item("FREQCODE").ToString), "", dtFrequency.Rows(0).Item("FREQCODE").ToString))
                            .firstDoseTime = firstDoseTime
                            ' These fields have no source in the frequency rows, so they are set
                            ' to empty strings.
                            .favourites = ""
                            .durationType = ""
                            .drRank = ""
                            .duration = ""
                            .dosageCount = ""
                            .frequencyAlias = IIf(IsDBNull(dtFrequency.Rows(0).Item("FREQDESCRIPTION").ToString), "", dtFrequency.Rows(0).Item("FREQDESCRIPTION").ToString)
                            .oneTimeOnly = ""
                            Dim objInnerFM As New FrequencyTimeDetails()
                            Dim ifq As Integer = 1

                            Dim fqcount As Integer = 0
                            ' This is the number of dose times the frequency code is expected to
                            ' have, and it is compared with the group's row count to pick the
                            ' schedule source.
                            fqcount = objEmrAppBll.GetFrequencyQuantity(IIf(IsDBNull(dtFrequency.Rows(0).Item("FREQCODE").ToString), "", dtFrequency.Rows(0).Item("FREQCODE").ToString))

                            ' If the code expects 3 doses and the group has 3 rows, the schedule
                            ' comes from those rows; with 2 rows it falls back to the default
                            ' split.
                            If fqcount = dtFrequency.Rows.Count Then

                                For Each dri As DataRow In dtFrequency.Rows

                                    Dim aFrequencyTime As New FrequencyTimeDetails
                                    ' Dose entries are numbered from 1 in row order.
                                    aFrequencyTime.frequencySlNo = ifq
                                    aFrequencyTime.frequencyName = dri("FREQNAME") & ""
                                    aFrequencyTime.frequencyTime = dri("FREQTIME") & ""
                                    aFrequencyTime.fmnTime = dri("FMNTIME") & ""
                                    objInnerFM = aFrequencyTime
                                    objFrequencyTimeDetails.Add(objInnerFM)
                                    ifq = ifq + 1

                                Next
                            Else

                                Dim dtFqTM As New DataTable
                                ' The fallback schedule is the default time split for this
                                ' frequency code; if it returns no rows, frequencyTimeDetails
                                ' stays an empty list.
                                dtFqTM = objActiveDrugsBll.GetDosageTimeSplit(IIf(IsDBNull(dtFrequency.Rows(0).Item("FREQCODE").ToString), "", dtFrequency.Rows(0).Item("FREQCODE").ToString))

                                If dtFqTM.Rows.Count > 0 Then
                                    For Each dri As DataRow In dtFqTM.Rows
                                        Dim aFrequencyTime As New FrequencyTimeDetails
                                        aFrequencyTime.frequencySlNo = ifq
                                        aFrequencyTime.frequencyName = dri("FMC_DESC") & ""
                                        ' The default split has a single time column, so
                                        ' frequencyTime and fmnTime both get FMN_TIME.
                                        aFrequencyTime.frequencyTime = dri("FMN_TIME") & ""
                                        aFrequencyTime.fmnTime = dri("FMN_TIME") & ""
                                        objInnerFM = aFrequencyTime
                                        objFrequencyTimeDetails.Add(objInnerFM)
                                        ifq = ifq + 1
                                    Next
                                End If
                            End If

                            .frequencyTimeDetails = objFrequencyTimeDetails
                        End With
                        ' A result is added only when the group selection returned rows.
                        lstMedFrequnce.Add(objFrequency)
                    End If
                Next

            End If
            Return lstMedFrequnce

        End Function

        ''' <summary>
        ''' Returns an empty string for an empty fm_code without calling EMRAppBLL; otherwise it
        ''' returns whatever EMRAppBLL.GetFrequencyCode gives for that code.
        ''' </summary>
        Private Function GetFrequencyCode(fm_code As String) As String
            Dim FrequencyCode As String = ""
            Dim objEmrAppBll As New EMRAppBLL

            If fm_code <> "" Then
                FrequencyCode = objEmrAppBll.GetFrequencyCode(fm_code)
            End If
            Return FrequencyCode
        End Function

#End Region

    End Class
End Namespace

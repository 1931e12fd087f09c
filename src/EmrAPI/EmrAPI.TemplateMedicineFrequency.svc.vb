' Builds the dosing-frequency details for a template medicine from a frequency code. It reads that
' code's per-dose time rows and its first-dose time through the business-layer classes. It then
' fills one MedicineFrequency with fixed defaults, a computed first-dose time and one numbered
' time entry per dose row. It returns that object in a list, or an empty list when the code has no
' dose rows.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.YourCompany.SFX11.CPOE.Domain
Imports Cylaza.Sysatro.RestAPI.Models.EmrPostModel
Imports System.ServiceModel.Activation
Imports System.Web.HttpContext
Imports Cylaza.YourCompany.SFX11.CPOE.Domain.Map101Domain
Imports System.Security.Cryptography
Imports Cylaza.YourCompany.SFX11.GenericFunctions
Imports Cylaza.Sysatro.CAS.Domain.Pharmacy
Imports Newtonsoft.Json
Imports System.Numerics
Imports Cylaza.YourCompany.SFX11.CPOE.Lib.LimsOrder
Imports Newtonsoft.Json.Serialization
Imports Cylaza.YourCompany.SFX11.EMR
Imports Cylaza.YourCompany.SFX11.LIS.Lib.Radiology
Imports Cylaza.YourCompany.SFX11.CPOE.Lib.LIS
Imports Cylaza.YourCompany.SFX11.LIS.Lib.Services
Imports System.ServiceModel.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports paytm
Imports System.Net.Security
Imports Razorpay
Imports System.Text.Json.Serialization
Imports System.Reflection.Emit
Imports Beltelin.Models
Imports Beltelin.paytmTransactions
Imports System.Security.Policy
Imports System.CodeDom
Imports System.Drawing.Imaging
Imports DotNetIntegrationKit
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports System.Drawing.Printing
Imports System.Web.UI
Imports PdfSharp.Pdf
Imports PdfSharp
Imports System.Text.RegularExpressions.Regex
Imports System.Web.DynamicData
Imports System.Net.NetworkInformation
Imports System.Linq.Expressions
Imports System.Web.UI.WebControls
Imports System.Text.Json
Imports System.Web.UI.HtmlControls

Namespace EmrAPI
Partial Public Class EmrAPI
    Implements IEmrAPI
    ''' <summary>
    ''' The result holds either no item or exactly one item. It is empty only when
    ''' GetDosageTimeSplit returns no rows, so callers must check Count before indexing.
    ''' </summary>
    Private Function FillFrequencyForTemplateMedicineList(freqdesc As Object, firstDoseTime As Object, ItemCode As Object, nSlno As Object, fmCode As Object) As List(Of MedicineFrequency)
        Dim meddlist As New List(Of MedicineFrequency)
        Dim dtDosageCount As New DataTable
        Dim objDrugBLL As New DrugBLL
        Dim objGenFunction As New GenFunction()
        ' IIf evaluates both branches, and an empty or missing fmCode is passed on as "". The
        ' later calls to GetFrequencyQuantity and GetFrequencyCode normalise the same way.
        dtDosageCount = objDrugBLL.GetDosageTimeSplit(IIf(Not String.IsNullOrEmpty(fmCode), fmCode, ""))
        If dtDosageCount.Rows.Count > 0 Then
            Dim dtFrequencyTimeDetails As New DataTable
            Dim strfrequencyName As String = ""
            Dim strfrequencyTime As String = ""
            Dim strDosageCount As String = ""

            Dim objEMRAppBLL As New EMRAppBLL
            Dim frequemcydetails As New MedicineFrequency
            Dim frequencyTimeDetailsList As New List(Of FrequencyTimeDetails)
            Dim dtfirstdosetime As New DataTable
            Dim objFrequencyBLL As New FrequencyBLL
            ' Unlike the other lookups, this one passes fmCode unchanged. Only the first returned
            ' row's FMN_TIME is used.
            dtfirstdosetime = objFrequencyBLL.GetFrequencyFirstDosetime(fmCode)
            Dim FirstDoseTimeText As String
            ' Today's date is joined with FMN_TIME and parsed as "dd/MM/yyyy hh:mm tt". For
            ' example, FMN_TIME "06:00 PM" read at 10:30 AM is still ahead, so the result is today
            ' at 06:00 PM. FMN_TIME "08:00 AM" read at 10:30 AM has passed, so the current time is
            ' used.
            If dtfirstdosetime.Rows.Count > 0 AndAlso Not IsDBNull(dtfirstdosetime.Rows(0).Item("FMN_TIME")) Then
                Dim formattedFirstDoseTime As Date
                objGenFunction.ConvertToDate(DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & dtfirstdosetime.Rows(0).Item("FMN_TIME"), formattedFirstDoseTime, "dd/MM/yyyy hh:mm tt")
                If formattedFirstDoseTime > DateTime.Now Then
                    ' The stored FMN_TIME text is appended as-is, not re-formatted from the parsed
                    ' date.
                    FirstDoseTimeText = DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " " & dtfirstdosetime.Rows(0).Item("FMN_TIME")
                Else
                    FirstDoseTimeText = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
                End If
            Else
                ' When there is no row, or FMN_TIME is DBNull, the first dose defaults to the
                ' current moment.
                FirstDoseTimeText = DateTime.Now.ToString("dd/MM/yyyy hh:mm tt", CultureInfo.InvariantCulture)
            End If

            ' The remaining fields get fixed defaults: "N" flags, pdcSlNo "0", and empty strings.
            ' frequencyAlias reuses the description.
            With frequemcydetails
                .fmCode = fmCode
                .autoTimeChange = "N"
                .quantity = objEMRAppBLL.GetFrequencyQuantity(IIf(String.IsNullOrEmpty(fmCode), "", fmCode))
                .editRequired = "N"
                .itemCode = IIf(String.IsNullOrEmpty(ItemCode), "", ItemCode)
                .itemSlNo = nSlno
                .pdcSlNo = "0"
                .frequencyDescription = IIf(String.IsNullOrEmpty(freqdesc), "", freqdesc)
                .frequencyCode = GetFrequencyCode(IIf(String.IsNullOrEmpty(fmCode), "", fmCode))
                .firstDoseTime = FirstDoseTimeText
                .favourites = ""
                .durationType = ""
                .drRank = ""
                .duration = ""
                .dosageCount = ""
                .frequencyAlias = IIf(String.IsNullOrEmpty(freqdesc), "", freqdesc)
                .oneTimeOnly = ""
            End With
            Dim frequencyTimeDetails As New FrequencyTimeDetails
            ' Slot numbers start at 1 and follow the row order returned by GetDosageTimeSplit.
            Dim intdosageCount As Integer = 1
            For Each dr As DataRow In dtDosageCount.Rows
                ' Concatenating with "" turns DBNull column values into empty strings instead of
                ' throwing. frequencyTime and fmnTime both take FMN_TIME.
                frequencyTimeDetails = New FrequencyTimeDetails With {
                    .frequencySlNo = intdosageCount,
                    .frequencyName = dr("FMC_DESC") & "",
                    .frequencyTime = dr("FMN_TIME") & "",
                    .fmnTime = dr("FMN_TIME") & ""
                 }
                frequencyTimeDetailsList.Add(frequencyTimeDetails)
                intdosageCount += 1
            Next
            ' All time slots hang off the single header object, which becomes the list's only
            ' element.
            frequemcydetails.frequencyTimeDetails = frequencyTimeDetailsList
            meddlist.Add(frequemcydetails)
        End If

        Return meddlist
    End Function

End Class
End Namespace

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IPPrescMedDto

        ''' <summary>
        ''' Strings start as Nothing, numbers at 0, and Booleans at False; the three Dates,
        ''' AdmitDate, PrescDate and ScheduleTime, start at Date.MinValue until set.
        ''' </summary>
        Public Property ActMedRptReason As String
        Public Property AdmitDate As Date
        Public Property Billed As Boolean
        Public Property CategoryType As String
        Public Property CVSlno As String
        Public Property DiscontinueReason As String
        Public Property Docode As String
        Public Property Dosage As Double
        Public Property Drslno As String
        Public Property Drugmarked As String
        Public Property Edited As Boolean
        ''' <summary>
        ''' Several codes are typed Double rather than String, including ExternalMedicineCode,
        ''' RemarkCode, Route, opnkey and SerialNo, so they hold only numeric codes and compare as
        ''' numbers.
        ''' </summary>
        Public Property ExternalMedicineCode As Double
        Public Property FMCode As String
        ''' <summary>
        ''' Frequency is a Double code with FrequencyDesc as its text; the property has the same
        ''' name as the Frequency class held in lstFreqList.
        ''' </summary>
        Public Property Frequency As Double
        Public Property FrequencyDesc As String
        Public Property GenericCode As String
        Public Property GenericName As String
        Public Property IsMedReqToPharmacy As String
        Public Property IsSchedGeneration As String
        Public Property ItemSlno As String
        ''' <summary>
        ''' Both lists are created with each instance, so a caller can add entries at once; they are
        ''' Nothing only if a caller assigns Nothing.
        ''' </summary>
        Public Property lstFreqList As New List(Of Frequency)
        Public Property lstMultiDosage As New List(Of MultiDosage)
        Public Property MedicineCode As String
        Public Property MedicineName As String
        Public Property MhCode As String
        Public Property Mrp As Double
        Public Property MultiDosageFreq As String
        Public Property MultiDosageMark As String
        Public Property MultiDosageQty As Double
        Public Property OnceOnly As String
        Public Property opnkey As Double
        Public Property pdcSlno As String
        ''' <summary>
        ''' Period is an Integer count whose unit is given by the PeriodType string; TotalQty is a
        ''' separate value and is not computed here from Dosage, Frequency and Period.
        ''' </summary>
        Public Property Period As Integer
        Public Property PeriodType As String
        Public Property PrescDate As Date
        Public Property PrescType As String
        Public Property RemarkCode As Double
        Public Property Remarks As String
        Public Property Removed As Boolean
        Public Property RemoveRemarks As String
        Public Property Route As Double
        Public Property SavedAndEdited As Boolean
        Public Property ScheduleTime As Date
        Public Property Scheme As String
        Public Property SerialNo As Double
        Public Property Status As Integer
        Public Property Strength As String
        Public Property TotalQty As Double
        Public Property TRSlno As String
        Public Property UOM As String
        Public Property UserCode As String
        Public Property VSCCatagory As String

    End Class

End Namespace

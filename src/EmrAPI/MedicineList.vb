' Holds plain data classes for medicine prescriptions: medicine entries, dosing frequencies with
' their times, favourite additions and template lookups. Each class has only auto-implemented
' properties and no behaviour, so any parsing or checking happens in the code that fills or reads
' them. Every response class has the same layout: success starts as False, apiVersion starts as an
' empty string, and data and errorinfo are created with New, so a new response never has Nothing
' in them. Frequency data nests in levels: MedicineList or MedicineFrequencyListWrap holds
' MedicineFrequency entries, and each of those holds FrequencyTimeDetails entries.
Imports System.Collections.Generic
Namespace EmrAPI
''' <summary>
''' Every scalar member is a String, including values such as totalQuantity, mrp, prescriptionDate
''' and markers such as billed or cancelled, so callers must convert them themselves, and any member
''' left unset is Nothing.
''' </summary>
Public Class MedicineList
    Public Property genericName() As String
    Public Property genericCode() As String
    Public Property medicineName() As String
    Public Property category() As String
    Public Property itemCode() As String
    Public Property strength() As String
    Public Property dosage() As String
    Public Property uomCode() As String
    Public Property uom() As String
    Public Property frequency() As String
    Public Property frequencyCode() As String
    Public Property fmCode() As String
    Public Property route() As String
    Public Property routeCode() As String
    Public Property time() As String
    Public Property remarks() As String
    Public Property remarkCode() As String
    Public Property period() As String
    Public Property totalQuantity() As String
    Public Property status() As String
    Public Property periodType() As String
    Public Property periodTypeDescription() As String
    Public Property billed() As String
    Public Property cancelled() As String
    Public Property medicineDrugCode() As String
    Public Property roa_Code() As String
    Public Property dosageQuantity() As String
    Public Property mrp() As String
    Public Property totalValue() As String
    Public Property saved() As String
    Public Property removed() As String
    Public Property itemSlNo() As String
    Public Property slNo() As String
    Public Property pharmacyCode() As String
    Public Property requestPriority() As String
    Public Property sendRequest() As String
    Public Property externalMedicine() As String
    Public Property onceOnly() As String
    Public Property mark() As String
    Public Property isConsumable() As String
    Public Property favourites() As String
    Public Property categoryAlias() As String
    Public Property autoTimeChange() As String
    Public Property changeQuantity() As String
    Public Property multiDosageQuantity() As String
    Public Property multipleFrequency() As String
    Public Property multiDosage() As String
    Public Property drSlNo() As String
    Public Property dayNo() As String
    Public Property dayNoDescription() As String
    Public Property opnKey() As String
    Public Property saveAndEdited() As String
    Public Property controlledDrug() As String
    Public Property intMedStatus() As String
    Public Property imcStatus() As String
    Public Property prescriptionDate() As String
    Public Property prescriptionEndDate() As String
    Public Property prescriptionStartDate() As String
    Public Property imd_PrescriptionEndDate() As String
    Public Property imd_prescriptionStartDate() As String
    Public Property removeReason() As String
    Public Property pdc_SlNo() As String
    Public Property drugMarked() As String
    Public Property medicineRepeatReason() As String
    Public Property billQuantity() As String
    Public Property scheme() As String
    Public Property prescriptionType() As String
    Public Property medicineDate() As String
    Public Property disContinuedDate() As String
    Public Property disContinuedBy() As String
    Public Property disContinuedReason() As String
    ''' <summary>
    ''' This is the only member that is not a String, and it has no initialiser, so it stays Nothing
    ''' until assigned and needs a check before it is iterated.
    ''' </summary>
    Public Property frequencyList() As List(Of MedicineFrequency)
End Class

''' <summary>
''' Unlike MedicineList.favourites, which is a String, favourite here is a Boolean, so an unset
''' request sends False while the String members stay Nothing.
''' </summary>
Public Class PrescriptionFavouritesAddRequestList
    Public Property medicineCode() As String
    Public Property frequencyCode() As String
    Public Property doCode() As String
    Public Property periodType() As String
    Public Property period() As String
    Public Property remarksCode() As String
    Public Property remarks() As String
    Public Property dosage() As String
    Public Property favourite() As Boolean
End Class
Public Class PrescriptionFavouritesAddListResponse
    Public Property success() As Boolean = False
    Public Property apiVersion() As String = ""
    ''' <summary>
    ''' data uses the request class as its type, so the response has the same fields as the request.
    ''' Because it is created with New, an empty response holds an object with Nothing fields rather
    ''' than Nothing itself.
    ''' </summary>
    Public Property data() As New PrescriptionFavouritesAddRequestList
    Public Property errorinfo() As New ErrorInfo()
End Class

''' <summary>
''' The property names match those on MedicineFrequency, so a request can be filled straight from an
''' existing frequency entry.
''' </summary>
Public Class MedicineFrequencyListRequest
    Public Property itemCode() As String
    Public Property itemSlNo() As String
    Public Property category() As String
    Public Property frequency() As String
    Public Property fmCode() As String
    Public Property frequencyCode() As String
    Public Property firstDoseTime() As String
End Class

Public Class MedicineFrequencyListResponse
    Public Property success() As Boolean = False
    Public Property apiVersion() As String = ""
    ''' <summary>
    ''' The wrapper is created at construction, but the list inside it has no initialiser, so an
    ''' empty response still needs a Nothing check on medicineFrequencyList.
    ''' </summary>
    Public Property data() As New MedicineFrequencyListWrap
    Public Property errorinfo() As New ErrorInfo()
End Class

Public Class MedicineFrequencyListWrap
    Public Property medicineFrequencyList() As List(Of MedicineFrequency)
End Class

''' <summary>
''' A single frequency entry, used both by MedicineList.frequencyList and by
''' MedicineFrequencyListWrap. Its counts, such as quantity, duration and dosageCount, are Strings
''' as well.
''' </summary>
Public Class MedicineFrequency
    Public Property fmCode() As String
    Public Property itemCode() As String
    Public Property itemSlNo() As String
    Public Property pdcSlNo() As String
    Public Property editRequired() As String
    Public Property quantity() As String
    Public Property autoTimeChange() As String
    Public Property frequencyDescription() As String
    Public Property frequencyCode() As String
    Public Property firstDoseTime() As String
    Public Property drRank() As String
    Public Property duration() As String
    Public Property durationType() As String
    Public Property dosageCount() As String
    Public Property favourites() As String
    Public Property frequencyAlias() As String
    Public Property oneTimeOnly() As String
    ''' <summary>
    ''' This list has no initialiser, so it stays Nothing until assigned.
    ''' </summary>
    Public Property frequencyTimeDetails() As List(Of FrequencyTimeDetails)
End Class

''' <summary>
''' A single timing row under a MedicineFrequency. The serial number and both time fields are
''' Strings, so their order and format depend only on whoever fills them.
''' </summary>
Public Class FrequencyTimeDetails
    Public Property frequencySlNo() As String
    Public Property fmnTime() As String
    Public Property frequencyName() As String
    Public Property frequencyTime() As String
End Class

Public Class PrescriptionTemplateListRequest
    Public Property doCode() As String
    Public Property hospitalCode() As String
    Public Property showAll() As Boolean
    ''' <summary>
    ''' showAll defaults to False, and searchTerm starts as an empty string, so a new request never
    ''' sends Nothing for it.
    ''' </summary>
    Public Property searchTerm() As String = ""
End Class
''' <summary>
''' This class follows the same success, apiVersion, data and errorinfo layout as the other response
''' classes.
''' </summary>
Public Class PrescriptionTemplateListResponse
    Public Property success() As Boolean = False
    Public Property apiVersion() As String = ""
    Public Property data() As New PrescriptionTemplateListWrap
    Public Property errorinfo() As New ErrorInfo()
End Class

''' <summary>
''' The template list has no initialiser, so it stays Nothing until it is assigned.
''' </summary>
Public Class PrescriptionTemplateListWrap
    Public Property prescriptionTemplateList() As List(Of PrescriptionTemplate)
End Class

End Namespace

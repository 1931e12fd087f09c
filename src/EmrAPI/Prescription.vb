' Data-transfer shapes for the prescription endpoints, with Newtonsoft.Json imported for moving
' them to and from JSON. A list call sends a PrescriptionListRequest and gets back a
' PrescriptionListResponse, whose data wraps one Prescription header carrying its
' PrescriptionDetails drug lines. An add call sends a PrescriptionAddListRequest, whose drug lines
' are MedicineList items, and the response's data has that same request shape. Both responses pair
' a success flag and apiVersion with an ErrorInfo object.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports Newtonsoft.Json
Namespace EmrAPI
''' <summary>
''' Identifies whose prescriptions to fetch. Unless set, voSlNo and PrescriptionMode hold empty
''' strings, while cvSlNo and trSlNo stay Nothing, so the two pairs can differ when serialized.
''' </summary>
Public Class PrescriptionListRequest
    Public Property patientId As String
    Public Property ipNo As String
    Public Property doCode As String
    Public Property hospitalCode As String
    Public Property voSlNo As String = ""
    Public Property cvSlNo As String
    Public Property trSlNo As String
    Public Property PrescriptionMode As String = ""
End Class
''' <summary>
''' A freshly constructed response already has non-Nothing data and errorinfo and success False, so
''' a default instance reads as a failure with empty payloads.
''' </summary>
Public Class PrescriptionListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As PrescriptionListWrap = New PrescriptionListWrap()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()
End Class
Public Class PrescriptionListWrap
    ''' <summary>
    ''' Despite the plural-sounding property, this holds one Prescription object, not a collection;
    ''' the drug lines live in its prescriptionDetails.
    ''' </summary>
    Public Property prescriptionList As Prescription = New Prescription()
End Class
''' <summary>
''' Prescription header for one patient and doctor, with the drug lines attached below it.
''' </summary>
Public Class Prescription
    Public Property ipNo As String
    Public Property patientId As String
    Public Property doCode As String
    Public Property hospitalCode As String
    Public Property otherAdvices As String
    Public Property pharmacyCode As String
    Public Property priority As String
    ''' <summary>
    ''' These two Booleans default to False; every other header field is a String or list.
    ''' </summary>
    Public Property hideUOM As Boolean = False
    Public Property hideDrugsOnceOnly As Boolean = False
    ''' <summary>
    ''' Not initialized, so it is Nothing until assigned or filled from JSON; callers should check
    ''' before iterating.
    ''' </summary>
    Public Property prescriptionDetails As List(Of PrescriptionDetails)
End Class
''' <summary>
''' One drug line. Quantities, prices, flags and dates are all carried as text here, so any
''' arithmetic or date comparison needs explicit parsing first.
''' </summary>
Public Class PrescriptionDetails
    Public Property genericName As String
    Public Property genericCode As String
    Public Property medicineName As String
    Public Property category As String
    Public Property itemCode As String
    Public Property strength As String
    Public Property dosage As String
    Public Property uomCode As String
    Public Property uom As String
    Public Property frequency As String
    Public Property frequencyCode As String
    Public Property fmCode As String
    Public Property route As String
    Public Property routeCode As String
    Public Property time As String
    Public Property remarks As String
    Public Property remarkCode As String
    Public Property period As String
    Public Property totalQuantity As String
    Public Property status As String
    Public Property periodType As String
    Public Property periodTypeDescription As String
    Public Property billed As String
    Public Property cancelled As String
    Public Property medicineDrugCode As String
    Public Property roa_Code As String
    Public Property dosageQuantity As String
    Public Property mrp As String
    Public Property totalValue As String
    Public Property saved As String
    Public Property removed As String
    Public Property itemSlNo As String
    Public Property slNo As String
    Public Property pharmacyCode As String
    Public Property requestPriority As String
    Public Property sendRequest As String
    Public Property externalMedicine As String
    Public Property onceOnly As String
    Public Property mark As String
    Public Property isConsumable As String
    Public Property favourites As String
    Public Property categoryAlias As String
    Public Property autoTimeChange As String
    Public Property changeQuantity As String
    Public Property multiDosageQuantity As String
    Public Property multipleFrequency As String
    Public Property multiDosage As String
    Public Property drSlNo As String
    Public Property dayNo As String
    Public Property dayNoDescription As String
    Public Property opnKey As String
    Public Property modType As String
    Public Property saveAndEdited As String
    Public Property controlledDrug As String
    Public Property intMedStatus As String
    Public Property imcStatus As String
    Public Property prescriptionDate As String
    Public Property prescriptionEndDate As String
    Public Property prescriptionStartDate As String
    Public Property imd_PrescriptionEndDate As String
    Public Property imd_prescriptionStartDate As String
    Public Property removeReason As String
    Public Property pdc_SlNo As String
    Public Property drugMarked As String
    Public Property medicineRepeatReason As String
    Public Property billQuantity As String
    Public Property scheme As String
    Public Property prescriptionType As String
    Public Property medicineDate As String
    Public Property disContinuedDate As String
    Public Property disContinuedBy As String
    Public Property disContinuedReason As String
    ''' <summary>
    ''' The only non-String scalar on a drug line, defaulting to False.
    ''' </summary>
    Public Property hideDeleteBtn As Boolean = False
    ''' <summary>
    ''' Elements are MedicineFrequency, not the FrequencyList class declared below; this list is
    ''' also Nothing until set.
    ''' </summary>
    Public Property frequencyList As List(Of MedicineFrequency)
End Class
''' <summary>
''' Per-frequency row fields: a frequency code, name, time and quantity tied to an itemCode and
''' serial numbers, again all as strings.
''' </summary>
Public Class FrequencyList
    Public Property itemCode As String
    Public Property frequencyTime As String
    Public Property frequencyName As String
    Public Property fmnTime As String
    Public Property frequencyId As String
    Public Property frequencyDescription As String
    Public Property frequencyCode As String
    Public Property editRequired As String
    Public Property quantity As String
    Public Property autoTimeChange As String
    Public Property pdcSlNo As String
    Public Property slNo As String
End Class
''' <summary>
''' Payload for saving drug lines. Optional text fields default to empty strings rather than
''' Nothing.
''' </summary>
Public Class PrescriptionAddListRequest
    Public Property patientId As String
    Public Property ipNo As String
    Public Property doCode As String
    Public Property hospitalCode As String
    Public Property pharmacyCode As String
    Public Property priority As String
    Public Property otherAdvices As String = ""
    Public Property voSlNo As String = ""
    Public Property cvSlNo As String = ""
    Public Property trSlNo As String = ""
    Public Property PrescriptionMode As String = ""
    ''' <summary>
    ''' Pre-created empty list so callers can Add items directly; the items are MedicineList
    ''' objects, a different type from the PrescriptionDetails returned by the list call.
    ''' </summary>
    Public Property prescriptionDetails As List(Of MedicineList) = New List(Of MedicineList)()
End Class
Public Class PrescriptionAddListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' data reuses the add-request shape, so a response carries the same fields the caller sent.
    ''' </summary>
    Public Property data As PrescriptionAddListRequest = New PrescriptionAddListRequest()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()
End Class
End Namespace

' Defines the request and response shapes for EMR master-data calls: prescription templates and
' their medicines, a patient's previous medicines, vital-sign ranges and recorded vitals. Each
' call pairs a request class with a response class. The response holds a success flag, an API
' version, a wrap class with the result list, and error details. Every value, including flags,
' quantities and prices, is carried as a string, so callers must parse it themselves.
Imports CylazaFx40.Sysatro.CAS.SqlDataLayer.EmrModule
Imports Newtonsoft.Json

Namespace EmrAPI

    ''' <summary>
    ''' Pairs a template's code with its display name. The code is the value that
    ''' TemplateMedicineListRequest.templateCode expects.
    ''' </summary>
    Public Class PrescriptionTemplate
        Public Property templateCode() As String
        Public Property templateName() As String
    End Class

    ''' <summary>
    ''' Describes one medicine line of a template. Each property is a String, so flags such as
    ''' billed, cancelled or controlledDrug and amounts such as mrp or totalQuantity arrive as text
    ''' and need parsing before use.
    ''' </summary>
    Public Class TemplateMedicineDetails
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
        Public Property period() As String
        Public Property totalQuantity() As String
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
        Public Property scheme() As String
        Public Property prescriptionType() As String
        Public Property controlledDrug() As String
        Public Property intMedStatus() As String
        Public Property rmCode() As String
        Public Property storeStock() As String
        Public Property itemMapped() As String
        Public Property stock() As String
        Public Property semiControlledDrug() As String
        Public Property narcoticDrug() As String
        Public Property antiBioRemarks() As String
        Public Property prescriptionDate() As String
    End Class

    ''' <summary>
    ''' Selects the medicines of one template for a doctor, patient, hospital and pharmacy, with
    ''' templateCode naming the template.
    ''' </summary>
    Public Class TemplateMedicineListRequest
        Public Property doCode() As String
        Public Property patientId() As String
        Public Property hospitalCode() As String
        Public Property pharmacyCode() As String
        Public Property templateCode() As String
    End Class

    ''' <summary>
    ''' Success starts False and apiVersion starts empty, so a response that is never filled in
    ''' reads as a failure. Data and errorinfo are created with the object, so callers can read them
    ''' without a null check.
    ''' </summary>
    Public Class TemplateMedicineListResponse
        Public Property success() As Boolean = False
        Public Property apiVersion() As String = ""
        Public Property data() As New TemplateMedicineListWrap
        Public Property errorinfo() As New ErrorInfo
    End Class

    ''' <summary>
    ''' The list stays Nothing until it is assigned, unlike the wrap that holds it. Its items are
    ''' PrescriptionDetails, not the TemplateMedicineDetails class above.
    ''' </summary>
    Public Class TemplateMedicineListWrap
        Public Property templateMedicines() As List(Of PrescriptionDetails)
    End Class

    Public Class PreviousMedicineListRequest
        Public Property doCode() As String
        Public Property patientId() As String
        Public Property ipNo() As String
        Public Property hospitalCode() As String
        ''' <summary>
        ''' Defaults to an empty string rather than Nothing, so a request built without this value
        ''' still carries a non-null filter.
        ''' </summary>
        Public Property prescriptionType() As String = ""
    End Class

    Public Class PreviousMedicineListResponse
        Public Property success() As Boolean = False
        Public Property apiVersion() As String = ""
        Public Property data() As New PreviousMedicineListWrap
        Public Property errorinfo() As New ErrorInfo
    End Class

    Public Class PreviousMedicineListWrap
        Public Property previousMedicineList() As List(Of PrescriptionDetails)
    End Class

    ''' <summary>
    ''' Takes the same three keys as VitalsListRequest, so a caller can reuse one set of values to
    ''' fetch both the ranges and the readings for an admission.
    ''' </summary>
    Public Class VitalsRangeListRequest
        Public Property hospitalCode() As String
        Public Property doCode() As String
        Public Property ipNo() As String
    End Class

    Public Class VitalsRangeListResponse
        Public Property success() As Boolean = False
        Public Property apiVersion() As String = ""
        Public Property data() As New VitalsRangeListWrap
        Public Property errorinfo() As New ErrorInfo
    End Class

    Public Class VitalsRangeListWrap
        Public Property vitalsDetailList() As List(Of VitalsRangeList)
    End Class

    ''' <summary>
    ''' Each vital type has a normal band and a wider panic band, given as min and max strings in
    ''' the stated unit. The order, opActive and ipActive values are text as well.
    ''' </summary>
    Public Class VitalsRangeList
        Public Property type() As String
        Public Property order() As String
        Public Property opActive() As String
        Public Property ipActive() As String
        Public Property normalMaximum() As String
        Public Property normalMinimum() As String
        Public Property panicMaximum() As String
        Public Property panicMinimum() As String
        Public Property unit() As String
        ''' <summary>
        ''' Holds a second, independent set of normal and panic bounds with its own unit2, for
        ''' vitals measured with two values.
        ''' </summary>
        Public Property normalMaximum2() As String
        Public Property normalMinimum2() As String
        Public Property panicMaximum2() As String
        Public Property panicMinimum2() As String
        Public Property unit2() As String
    End Class

    Public Class VitalsListRequest
        Public Property hospitalCode() As String
        Public Property doCode() As String
        Public Property ipNo() As String
    End Class

    Public Class VitalsListResponse
        Public Property success() As Boolean = False
        Public Property apiVersion() As String = ""
        Public Property data() As New VitalsListWrap
        Public Property errorinfo() As New ErrorInfo
    End Class

    Public Class VitalsListWrap
        Public Property vitalsList() As List(Of VitalsDetailsList)
    End Class

    ''' <summary>
    ''' Groups past readings under one type string, the same key that VitalsRangeList.type uses, so
    ''' readings can be matched to their ranges.
    ''' </summary>
    Public Class VitalsDetailsList
        Public Property type() As String
        Public Property typeVitalDetails() As List(Of PreviousVitals)
    End Class

    ''' <summary>
    ''' A single recorded reading, with its entry date and the user who entered it. Editable is a
    ''' string flag, not a Boolean.
    ''' </summary>
    Public Class PreviousVitals
        Public Property slNo() As String
        Public Property entryDate() As String
        Public Property user() As String
        Public Property valueView() As String
        ''' <summary>
        ''' PrimaryValue and secondaryValue keep the raw parts of a reading, while valueView holds
        ''' the text meant for display.
        ''' </summary>
        Public Property primaryValue() As String
        Public Property secondaryValue() As String
        Public Property editable() As String
    End Class

End Namespace

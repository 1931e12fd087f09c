' Data classes for two settings lookups. The pharmacy list is keyed by hospital code and returned
' in the same success, version, data-wrapper and error shape as the other list responses. The
' prescription-setting request is keyed by hoCode and doCode. The IP and OP setting classes hold
' Boolean switches, each paired with a string property of the same name plus Desc.
Namespace EmrAPI
Public Class PharmacyListRequest
    Public Property hospitalCode As String
End Class

Public Class PharmacyListResponse
    ''' <summary>
    ''' Starts False, so a response that is never filled in reads as a failure.
    ''' </summary>
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    ''' <summary>
    ''' Created with the response, so data is never Nothing by default, though its pharmacyList is
    ''' Nothing until assigned.
    ''' </summary>
    Public Property data As New PharmacyListWrap
    Public Property errorinfo As New ErrorInfo
End Class

Public Class PharmacyListWrap
    Public Property pharmacyList As List(Of Pharmacy)
End Class

Public Class Pharmacy
    Public Property description As String
    Public Property pharmacyCode As String
End Class

Public Class PrescriptionSettingRequest
    Public Property hoCode As String
    Public Property doCode As String
End Class

Public Class GenaralIPPrescriptionSetting
    Public Property EnableIpMedcRequest As Boolean
    Public Property EnableIpMedcRequestDesc As String
    Public Property EnableDrugSchedule As Boolean
    Public Property EnableDrugScheduleDesc As String
    Public Property IsOnceOnlyDrug As Boolean
    Public Property IsOnceOnlyDrugDesc As String
    Public Property HidePrescColumns As Boolean
    Public Property HidePrescColumnsDesc As String
End Class

Public Class GeneralOPPrescriptionSetting
    Public Property SendMedRequestToPharmacy As Boolean
    Public Property SendMedRequestToPharmacyDesc As String
    Public Property chkGenericnameonly As Boolean
    Public Property chkGenericnameonlyDesc As String
    Public Property CheckMedGen As Boolean
    Public Property CheckMedGenDesc As String
    Public Property ShowOtherDiagnosis As Boolean
    Public Property ShowOtherDiagnosisDesc As String
    Public Property Pharmacywisemedicine As Boolean
    Public Property PharmacywisemedicineDesc As String
    Public Property AlertOnMedicineGiven As Boolean
    Public Property AlertOnMedicineGivenDesc As String
End Class
End Namespace

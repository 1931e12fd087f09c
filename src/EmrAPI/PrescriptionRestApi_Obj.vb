' Holds prescription configuration as plain data objects with no logic of their own. The three
' settings classes defined here each pair a setting with a companion String whose name ends in
' Desc. PrescriptionSettingResponse is the outer envelope: a success flag, an apiVersion string, a
' PrescriptionSettingWrap payload and an ErrorInfo. The wrap gathers five settings groups and
' creates each one up front. So a newly made response already holds a complete object tree that
' callers fill in and read back.
Imports Cylaza.Sysatro.RestAPI.HisAPISetting

Namespace EmrAPI
    ''' <summary>
    ''' Settings for the general doctor prescription. Each Boolean has a matching Desc String, but
    ''' nothing in the class links the two, so setting a flag leaves its Desc unchanged and a caller
    ''' must assign it separately.
    ''' </summary>
    Public Class GeneralDocPrescriptionSetting
        Public Property ShowAllGeneric As Boolean
        Public Property ShowAllGenericDesc As String
        Public Property ShowStoreStock As Boolean
        Public Property ShowStoreStockDesc As String
        Public Property DisablePharmacySelection As Boolean
        Public Property DisablePharmacySelectionDesc As String
        Public Property DisableAllergyAlert As Boolean
        Public Property DisableAllergyAlertDesc As String
        Public Property DefaultPharmacyNotNeeded As Boolean
        Public Property DefaultPharmacyNotNeededDesc As String
        Public Property AllergyMandatory As Boolean
        Public Property AllergyMandatoryDesc As String
        Public Property ExternalPharmacyRequest As Boolean
        Public Property ExternalPharmacyRequestDesc As String
        Public Property PrevGenericAlert As Boolean
        Public Property PrevGenericAlertDesc As String
        Public Property EnableDuplicatePrescription As Boolean
        Public Property EnableDuplicatePrescriptionDesc As String
        Public Property PrevPrescAlert As Boolean
        Public Property PrevPrescAlertDesc As String
        Public Property EnableAgeGroupMedBlock As Boolean
        Public Property EnableAgeGroupMedBlockDesc As String
        Public Property ShowAllPharmacyStockInPresc As Boolean
        Public Property ShowAllPharmacyStockInPrescDesc As String
        Public Property ShowStockStatus As Boolean
        Public Property ShowStockStatusDesc As String
        Public Property AllergyDisplay As Boolean
        Public Property AllergyDisplayDesc As String
        Public Property AnyWhereSearch As Boolean
        Public Property AnyWhereSearchDesc As String
        Public Property AutoAdviceNumberCalculation As Boolean
        Public Property AutoAdviceNumberCalculationDesc As String
        Public Property ShowAllFrequency As Boolean
        Public Property ShowAllFrequencyDesc As String
        Public Property ShowAllMedicine As Boolean
        Public Property ShowAllMedicineDesc As String
        Public Property hideUOM As Boolean
        Public Property hideUOMDesc As String
        Public Property hideDrugsOnceOnly As Boolean
        Public Property hideDrugsOnceOnlyDesc As String
        Public Property hideSignAuth As Boolean
        Public Property hideSignAuthDesc As String
        Public Property enableGenericMediniceAlert As Boolean
        Public Property enableGenericMediniceAlertDesc As String
        Public Property enableDuplicateMediniceAlert As Boolean
        Public Property enableDuplicateMediniceAlertDesc As String
    End Class
    ''' <summary>
    ''' Settings for doctor outpatient prescriptions, using the same Boolean-plus-Desc pairing.
    ''' Until assigned, every flag is False and every Desc is Nothing.
    ''' </summary>
    Public Class DocOPPrescriptionSetting
        Public Property PrescRegLang As Boolean
        Public Property PrescRegLangDesc As String
        Public Property DisablePharmSendReqSelection As Boolean
        Public Property DisablePharmSendReqSelectionDesc As String
        Public Property ExternalMedicineDefault As Boolean
        Public Property ExternalMedicineDefaultDesc As String
        Public Property RemarksdosagecolMandatory As Boolean
        Public Property RemarksdosagecolMandatoryDesc As String
        Public Property OPPrecUOMNonMandatory As Boolean
        Public Property OPPrecUOMNonMandatoryDesc As String
        Public Property OPPrecRouteNonMandatory As Boolean
        Public Property OPPrecRouteNonMandatoryDesc As String
        Public Property OPPrecPeriodNonMandatory As Boolean
        Public Property OPPrecPeriodNonMandatoryDesc As String
        Public Property OPPrecRemarkNonMandatory As Boolean
        Public Property OPPrecRemarkNonMandatoryDesc As String
        Public Property HidePrescHospitalHead As Boolean
        Public Property HidePrescHospitalHeadDesc As String
        Public Property HidePrescDrHead As Boolean
        Public Property HidePrescDrHeadDesc As String
    End Class
    ''' <summary>
    ''' Settings for doctor inpatient prescriptions. Most members follow the Boolean-plus-Desc
    ''' pairing, but the last two pairs are different.
    ''' </summary>
    Public Class DocIPPrescriptionSetting
        Public Property SendMedReqToNS As Boolean
        Public Property SendMedReqToNSDesc As String
        Public Property AutoPrescSelection As Boolean
        Public Property AutoPrescSelectionDesc As String
        Public Property DrugMarkWithoutTime As Boolean
        Public Property DrugMarkWithoutTimeDesc As String
        Public Property HidePrescriptionColumns As Boolean
        Public Property HidePrescriptionColumnsDesc As String
        Public Property PrescColumnsMandatory As Boolean
        Public Property PrescColumnsMandatoryDesc As String
        Public Property ShowAllTPRValues As Boolean
        Public Property ShowAllTPRValuesDesc As String
        Public Property SetColorForPrescStatus As Boolean
        Public Property SetColorForPrescStatusDesc As String
        Public Property ShowConsumableToDrugMarking As Boolean
        Public Property ShowConsumableToDrugMarkingDesc As String
        Public Property HideScheduleTime As Boolean
        Public Property HideScheduleTimeDesc As String
        ''' <summary>
        ''' IPPharmacy and NewPrescTemplateStyle are Strings rather than Booleans, so an unset value
        ''' is Nothing, not False. Code reading them should handle Nothing before comparing or
        ''' parsing.
        ''' </summary>
        Public Property IPPharmacy As String
        Public Property IPPharmacyDesc As String
        Public Property NewPrescTemplateStyle As String
        Public Property NewPrescTemplateStyleDesc As String
    End Class
    ''' <summary>
    ''' Response envelope for a prescription-settings request. It combines a status, a version
    ''' string, the settings tree and error details in one object.
    ''' </summary>
    Public Class PrescriptionSettingResponse
        ''' <summary>
        ''' success starts False, so a response returned without being explicitly marked successful
        ''' reads as unsuccessful.
        ''' </summary>
        Public Property success As Boolean = False
        ''' <summary>
        ''' apiVersion starts as an empty String, not Nothing, so it can be read without a null
        ''' check even if never set.
        ''' </summary>
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' data is created with New at construction, so on a fresh response it is never Nothing.
        ''' Callers can assign nested settings such as data.Doc_OP_PrescriptionSetting.PrescRegLang
        ''' directly.
        ''' </summary>
        Public Property data As New PrescriptionSettingWrap
        ''' <summary>
        ''' errorinfo is also created at construction, so error details can be filled in without
        ''' first creating the object.
        ''' </summary>
        Public Property errorinfo As New ErrorInfo
    End Class

    ''' <summary>
    ''' Groups the five settings objects under one payload, with three groups named with the
    ''' Genaral_ prefix and two with Doc_.
    ''' </summary>
    Public Class PrescriptionSettingWrap
        ''' <summary>
        ''' Each group is initialised with New, so every path below the wrap exists once the wrap is
        ''' constructed. Assigning Nothing to a group through its setter would remove that guarantee
        ''' for later readers.
        ''' </summary>
        Public Property Genaral_IP_PrescriptionSetting As GenaralIPPrescriptionSetting = New GenaralIPPrescriptionSetting
        Public Property Genaral_OP_PrescriptionSetting As GeneralOPPrescriptionSetting = New GeneralOPPrescriptionSetting
        Public Property Genaral_Doc_PrescriptionSetting As GeneralDocPrescriptionSetting = New GeneralDocPrescriptionSetting
        Public Property Doc_OP_PrescriptionSetting As DocOPPrescriptionSetting = New DocOPPrescriptionSetting
        Public Property Doc_IP_PrescriptionSetting As DocIPPrescriptionSetting = New DocIPPrescriptionSetting
    End Class

End Namespace

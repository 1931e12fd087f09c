Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A doctor's settings, one row a property in DOCTORSETTINGS (SettingsBLL).
    ''' </summary>
    Public Class DoctorSettingsDto
        ''' <summary>
        ''' Every Boolean setting starts as False, so a setting that is never loaded behaves as
        ''' switched off.
        ''' </summary>
        Public Property AllergyDisplay As Boolean
        Public Property AllergyMandatory As Boolean
        Public Property AnyWhereSearch As Boolean
        Public Property AutoAdviceNumberCalculation As Boolean
        Public Property AutoPrescSelection As Boolean
        Public Property DefaultPharmacyNotNeeded As Boolean
        Public Property DigitalSignNeeded As Boolean
        Public Property DisableAllergyAlert As Boolean
        Public Property DisablePharmacySelection As Boolean
        ''' <summary>
        ''' Some settings are Strings rather than Booleans, and all of them except IPPharmacy start
        ''' as Nothing; calling a String method on one before it is set throws a
        ''' NullReferenceException.
        ''' </summary>
        Public Property DisablePharmSendReqSelection As String
        Public Property DrugMarkWithoutTime As Boolean
        Public Property EnableAgeGroupMedBlock As Boolean
        Public Property EnableDuplicatePrescription As Boolean
        Public Property ExternalMedicineDefault As Boolean
        Public Property ExternalPharmacyRequest As String
        Public Property HidePrescDrHead As String
        Public Property HidePrescHospitalHead As String
        Public Property HidePrescriptionColumns As Boolean
        Public Property HideScheduleTime As Boolean
        ''' <summary>
        ''' IPPharmacy is the only setting given an initial value, so it can be trimmed or compared
        ''' without a Nothing check.
        ''' </summary>
        Public Property IPPharmacy As String = ""
        Public Property LoadDeptWisePrcdAndMedc As Boolean
        Public Property NewPrescTemplateStyle As String
        ''' <summary>
        ''' The four OPPrec...NonMandatory flags and PrescColumnsMandatory are separate Booleans; no
        ''' rule in this class ties them to one another.
        ''' </summary>
        Public Property OPPrecPeriodNonMandatory As Boolean
        Public Property OPPrecRemarkNonMandatory As Boolean
        Public Property OPPrecRouteNonMandatory As Boolean
        Public Property OPPrecUOMNonMandatory As Boolean
        Public Property PrescColumnsMandatory As Boolean
        Public Property PrescRegLang As String
        Public Property PrevGenericAlert As String
        Public Property PrevPrescAlert As String
        Public Property RemarksdosagecolMandatory As Boolean
        Public Property SendMedReqToNS As Boolean
        Public Property SetColorForPrescStatus As Boolean
        Public Property ShowAllFrequency As Boolean
        Public Property ShowAllGeneric As Boolean
        Public Property ShowAllMedicine As Boolean
        Public Property ShowAllPharmacyStockInPresc As String
        Public Property ShowAllTPRValues As Boolean
        Public Property ShowConsumableToDrugMarking As Boolean
        Public Property ShowStockStatus As Boolean
        Public Property ShowStoreStock As Boolean
        Public Property EnableProcRateEditing As Boolean
        Public Property ShowSecondaryDesc As String
    End Class

End Namespace

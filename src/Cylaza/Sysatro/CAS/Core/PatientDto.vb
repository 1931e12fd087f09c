Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A row of PATIENT, as PatientBLL.Retrieve reads it.
    ''' </summary>
    Partial Public Class PatientDto
        Inherits DTO

        ''' <summary>
        ''' GetFeesForPatient treats a patient whose PtNo is empty after Trim as new and adds the
        ''' registration fee (RN) when PSN_REGFEE is above 0; for a registered patient the fee is
        ''' due when PtdRenewDate falls before RequiredDate, and since an unset PtdRenewDate is
        ''' Date.MinValue it counts as run out, while a renew date on or after that day gives an RN
        ''' row with fee 0.
        ''' </summary>
        Public Property PtNo As String = ""
        ''' <summary>The date the registration runs out (PTD_RENEWDATE); a registration fee is due after it.</summary>
        Public Property PtdRenewDate As Date
        ''' <summary>
        ''' GetFeesForPatient looks this code up in SCHEME for the consultation discount percent; an
        ''' empty or unknown code gives 0, so the CN FeesColumn reads like "500,0".
        ''' </summary>
        Public Property SchemeCode As String = ""

        Public Property sProvider As String = ""
        ''' <summary>
        ''' GetFeesForPatient picks the hospital's portal settings by MultiHospitalCode, not by
        ''' mhcode or HospitalCode here.
        ''' </summary>
        Public Property mhcode As String = ""
        Public Property HospitalCode As String = ""
        Public Property PtServiceNo As String = ""
        Public Property PtFullName As String = ""
        Public Property PtFirstName As String = ""
        Public Property PtMiddleName As String = ""
        Public Property PtLastName As String = ""
        Public Property PatientType As String = ""
        Public Property SalutationCode As String = ""
        ''' <summary>
        ''' PtDOB and the three age fields are independent properties; nothing here recomputes
        ''' YearAge, MonthAge or DayAge from PtDOB.
        ''' </summary>
        Public Property PtDOB As Date
        Public Property YearAge As Integer
        Public Property MonthAge As Integer
        Public Property DayAge As Integer
        Public Property PtGender As String = ""
        Public Property PtAddress1 As String = ""
        Public Property PtAddress2 As String = ""
        Public Property PtAddress3 As String = ""
        Public Property PtAddress4 As String = ""
        Public Property PtPhone As String = ""
        Public Property PrPhone As String = ""
        Public Property PtNationality As String = ""
        Public Property PtNationalityCode As String = ""
        Public Property PtEmail As String = ""
        Public Property PtMobile As String = ""
        Public Property PtFax As String = ""
        Public Property PtRegionCode As String = ""
        Public Property PtReligion As String = ""
        Public Property PtLanguage As String = ""
        Public Property Occupation As String = ""
        Public Property PrAdd1 As String = ""
        Public Property PrAdd2 As String = ""
        Public Property PrAdd3 As String = ""
        Public Property Organisation As String = ""
        Public Property MartalStatus As String = ""
        Public Property NextOfKin As String = ""
        Public Property KinRelation As String = ""
        Public Property Foreigner As String = ""
        Public Property CountryCode As String = ""
        Public Property BloodGorup As String = ""
        Public Property CivilCardNo As String = ""
        Public Property PtPinCode As String = ""
        Public Property ptmlc As String = ""
        Public Property SourceInfoCode As String = ""
        Public Property PtcInsurance As String = ""
        Public Property PtcInsuranceCompany As String = ""
        Public Property DO_CODE As String = ""
        Public Property RefClinicMRNNo As String = ""

    End Class

End Namespace

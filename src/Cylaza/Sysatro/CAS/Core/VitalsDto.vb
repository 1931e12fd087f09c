Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class VitalsDto

        ''' <summary>
        ''' Numeric readings start at 0, so an unmeasured value and a measured 0 look the same; the
        ''' Strings are Nothing until set.
        ''' </summary>
        Public Property AbdominalGirth As Double
        Public Property ApgarScore As Double
        ''' <summary>
        ''' BMI is stored as given; this class does not compute it from Height and Weight.
        ''' </summary>
        Public Property BMI As Double
        Public Property BowelWash As String
        Public Property CVP As Double
        Public Property DataFrom As String
        Public Property DBP As Integer
        Public Property DoCode As String
        Public Property ETCO2 As Double
        Public Property FHS As Double
        ''' <summary>
        ''' haveDate is a separate flag beside VitalDate, which holds Date.MinValue until set;
        ''' nothing here keeps the two in step.
        ''' </summary>
        Public Property haveDate As Boolean
        Public Property HCO3 As Double
        Public Property HeadCircumference As Double
        Public Property Height As Double
        Public Property IpNo As String
        Public Property MultiHospitalCode As String
        Public Property PCO2 As Double
        Public Property pH As Double
        Public Property Pulse As Integer
        Public Property Respiration As Integer
        Public Property SBP As Integer
        Public Property SPO2 As Integer
        Public Property Temperatue As Double
        Public Property UserCode As String
        Public Property VitalDate As Date
        Public Property Weight As Double

    End Class

End Namespace

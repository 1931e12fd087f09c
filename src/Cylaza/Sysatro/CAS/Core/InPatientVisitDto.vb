Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class InPatientVisitDto

        Public Property BedCode As String
        ''' <summary>
        ''' Each amount and its percentage, for co-pay and for discount, are separate Doubles;
        ''' nothing here derives one from the other, so a caller that changes one must update the
        ''' other itself.
        ''' </summary>
        Public Property CoPayAmount As Double
        Public Property CoPayPersent As Double
        Public Property Da_Code As String
        Public Property DC_Code As String
        Public Property DiscountAmount As Double
        Public Property DiscountPerecnt As Double
        Public Property DoctorCode As String
        Public Property DoctorName As String
        Public Property GSTMode As String
        Public Property InPatientNo As String
        Public Property InsurSlNo As String
        ''' <summary>
        ''' InsurStatus starts False and is not tied to InsurSlNo.
        ''' </summary>
        Public Property InsurStatus As Boolean
        Public Property MultiHospitalCode As String
        Public Property OutletCode As String
        ''' <summary>
        ''' PACKAGERATE is a String, while VisitRate and VSN_HOSRATE are Doubles that start at 0.
        ''' </summary>
        Public Property PACKAGERATE As String
        Public Property PatientCode As String
        Public Property RpcSchem As String
        Public Property SVC_PACKAGE As String
        ''' <summary>
        ''' TaxPer, TotTax, TotTaxCh and TotTaxCr are independent Doubles that start at 0; no total
        ''' here is computed from its parts.
        ''' </summary>
        Public Property TaxCode As String
        Public Property TaxDesc As String
        Public Property TaxOnNet As String
        Public Property TaxPer As Double
        Public Property TotTax As Double
        Public Property TotTaxCh As Double
        Public Property TotTaxCr As Double
        Public Property UserCode As String
        Public Property VisitCode As String
        Public Property VisitConsult As String
        Public Property VisitDate As Date
        Public Property VisitEntryStatus As String
        Public Property VisitRate As Double
        Public Property VisitSlno As String
        Public Property VSC_PKCODE As String
        Public Property VSN_HOSRATE As Double

    End Class

End Namespace

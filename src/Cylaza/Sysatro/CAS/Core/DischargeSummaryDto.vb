Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class DischargeSummaryDto

        ''' <summary>
        ''' The Date properties have no initial value, so an unset approval, cancellation, discharge
        ''' or entry date reads as Date.MinValue; test against that value, not Nothing, to tell
        ''' whether one was filled.
        ''' </summary>
        Public Property ApprCancelDate As Date
        Public Property ApprCancelUserCode As String
        Public Property ApprovedDate As Date
        Public Property ApprovedDocode As String
        Public Property ApprovedUserCode As String
        Public Property ColumnName As String
        Public Property DeathSumSel As String
        Public Property DepartmentCode As String
        Public Property DeptDesc As String
        Public Property Description As String
        ''' <summary>
        ''' DisChargeApproval, Selected and SigAuthorisation are Booleans that start False; nothing
        ''' here keeps the approval flag in step with ApprovedDate, ApprovedDocode or
        ''' ApprovedUserCode.
        ''' </summary>
        Public Property DisChargeApproval As Boolean
        Public Property DischrgeDate As Date
        ''' <summary>
        ''' DisplayDesc and DisplayDescRpt, like SortOrder and SortOrderRpt, are independent pairs;
        ''' setting one member leaves the other at its default, Nothing or 0.
        ''' </summary>
        Public Property DisplayDesc As String
        Public Property DisplayDescRpt As String
        Public Property DoctorCode As String
        Public Property DoctorName As String
        Public Property DoctorQual As String
        Public Property DpCode As String
        Public Property DSSlno As String
        Public Property EDate As Date
        Public Property EmpPrepared As String
        Public Property mainDoctCode As String
        Public Property MainDoctoName As String
        Public Property PreparedDoCode As String
        Public Property QualHeadAsst As String
        Public Property Rank As String
        Public Property RefDocname As String
        Public Property RefDoCode As String
        Public Property Selected As Boolean
        Public Property SigAuthorisation As Boolean
        Public Property SignedUserCode As String
        Public Property SlNo As String
        Public Property SortOrder As Integer
        Public Property SortOrderRpt As Integer
        Public Property SourceType As String
        Public Property spcDesc As String
        Public Property Status As String
        Public Property TemplateReqd As String
        Public Property Type As String
        Public Property TypeHeadAsst As String
        Public Property USCode As String

    End Class

End Namespace

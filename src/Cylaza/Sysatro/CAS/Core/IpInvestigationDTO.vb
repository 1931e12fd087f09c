Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Namespace Global.Cylaza.Sysatro.CAS.Core

    Partial Public Class IpInvestigationDTO

        ''' <summary>
        ''' ApprovalReq, DocRateEdited and InsuranceCoverd are Strings that start as Nothing, while
        ''' ItemEditted and Removed are Booleans that start False.
        ''' </summary>
        Public Property ApprovalReq As String
        Public Property CVSlno As String
        Public Property DocRateEdited As String
        ''' <summary>
        ''' FutureReqDate, Requesteddate and VisitDate read as Date.MinValue until set.
        ''' </summary>
        Public Property FutureReqDate As Date
        Public Property InsuranceCoverd As String
        Public Property InsuranceSlno As String
        Public Property ItemEditted As Boolean
        Public Property OutletCode As String
        Public Property ProcdPriority As String
        Public Property ProcedureCode As String
        Public Property ProcedureName As String
        Public Property PRSlno As String
        ''' <summary>
        ''' RadChecklist is a list created with each instance; the property has the same name as its
        ''' element type, RadChecklist.
        ''' </summary>
        Public Property RadChecklist As New List(Of RadChecklist)
        Public Property Rate As Double
        Public Property Remarks As String
        Public Property Removed As Boolean
        Public Property Requesteddate As Date
        Public Property RoomCode As String
        Public Property Schemecode As String
        Public Property Serialno As String
        Public Property TRSlno As String
        Public Property UserCode As String
        Public Property VisitDate As Date

    End Class

End Namespace

' Defines a paged procedure search request and its response, whose data wraps a list of procedure
' rows carrying rate, category, discount, copay and tax fields as strings.
Namespace EmrAPI
Public Class MultipleOrEquipmentProcedureListRequest
    Public Property ipNo As String
    Public Property hospitalCode As String
    Public Property type As String
    Public Property searchTerm As String = ""
    ''' <summary>
    ''' Unless set, a request asks for 50 rows at pageIndex 1; ipNo, hospitalCode and type have no
    ''' default and stay Nothing.
    ''' </summary>
    Public Property listCount As Integer = 50
    Public Property pageIndex As Integer = 1
End Class
Public Class MultipleOrEquipmentProcedureListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As New MultipleOrEquipmentProcedureListWrap
    Public Property errorinfo As New ErrorInfo

End Class
Public Class MultipleOrEquipmentProcedureListWrap
    ''' <summary>
    ''' Unlike the response's data and errorinfo, this list is not created up front, so it is
    ''' Nothing until assigned and must be checked before iterating.
    ''' </summary>
    Public Property multipleOrEquipmentProcedureList As List(Of MultipleOrEquipmentProcedureList)
End Class
''' <summary>
''' Each instance is one procedure row; rates, percentages and hours are strings that are neither
''' parsed nor validated here.
''' </summary>
Public Class MultipleOrEquipmentProcedureList
    Public Property procedureCode As String
    Public Property procedureDescription As String
    Public Property procedureAlias As String
    Public Property procedureRate As String
    Public Property categoryCode As String
    Public Property insured As String
    Public Property cptCode As String
    Public Property taxSplitter As String
    Public Property discountCategoryCode As String
    Public Property discountAuthorityCode As String
    Public Property discountCategory As String
    Public Property discountAuthority As String
    Public Property rateEdit As String
    Public Property procedureCategory As String
    Public Property taxCode As String
    Public Property taxDescription As String
    Public Property taxPercentage As String
    Public Property taxMrpPercentage As String
    Public Property outletCode As String
    Public Property equipment As String
    Public Property hour As String
    Public Property minimumHour As String
    Public Property copayPercentage As String
    Public Property discountPercentage As String
    Public Property schemeRate As String

End Class
End Namespace

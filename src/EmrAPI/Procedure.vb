' Plain data classes for three EMR API calls: a searchable procedure list, adding investigation
' orders for a patient, and fetching a patient's investigations. Each call pairs a request class
' with a response class that carries a success flag, an API version string, a data payload and an
' error record. The classes hold only auto-properties and their defaults, with no logic. When they
' are serialized, property names become field names, so renaming a property changes the message
' shape.
Imports System.Web.Script.Serialization

Namespace EmrAPI

#Region "Procedure List Method"

    Public Class ProcedureListRequest

        ''To search procedure options
        Public Property investigationType As String
        Public Property schemeCode As String
        '' For IP Radiology Orders
        Public Property roomCode As String
        Public Property doCode As String
        ''' <summary>
        ''' Starts as True, so a request that never sets it asks for favourites.
        ''' </summary>
        Public Property favourites As Boolean = True
        Public Property insured As Boolean
        Public Property hospitalCode As String
        Public Property outletCode As String
        Public Property deptWiseProcedure As Boolean
        ''' <summary>
        ''' Defaults are 50 for the count and 1 for the page index, so a request that sets neither
        ''' gets the first block of 50.
        ''' </summary>
        Public Property listCount As Integer = 50
        Public Property pageIndex As Integer = 1
        Public Property searchTerm As String
        ''' <summary>
        ''' Unlike the other strings, these two start as "" rather than Nothing, so an unset request
        ''' carries an empty string instead of a null.
        ''' </summary>
        Public Property anyWhereSearch As String = ""
        Public Property ipNo As String = ""
    End Class

    Public Class ProcedureListResponse
        ''' <summary>
        ''' Stays False unless the handler sets it. The data and errorinfo objects are created up
        ''' front, so neither is Nothing unless replaced.
        ''' </summary>
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New ProcedureListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class ProcedureListWrap
        ''' <summary>
        ''' Not initialized, so the list is Nothing until a handler assigns one.
        ''' </summary>
        Public Property procedureList As List(Of Procedure)
    End Class

    Public Class Procedure
        ''' <summary>
        ''' Every field here is a string, including the rates, flags and rank, so values travel as
        ''' text and any arithmetic or comparison must parse them first.
        ''' </summary>
        Public Property pdCode As String
        Public Property description As String
        ''Procedure alias
        Public Property procedureAlias As String
        Public Property couCode As String
        Public Property procedureRate As String
        Public Property outlet As String
        Public Property procName As String
        Public Property outletCode As String
        Public Property defSelect As String
        Public Property cpt As String
        Public Property favourite As String
        Public Property ipRate As String
        Public Property ipApproved As String
        Public Property ipSchemeCovered As String
        Public Property pdnRate As String
        Public Property drRank As String
        Public Property clinicalProcCode As String
        Public Property reportType As String
        Public Property duration As String
        Public Property template As String
        Public Property coCode As String
        Public Property schemeCode As String
        Public Property approvalRequired As String
        Public Property scheme As String
        Public Property rate As String
        Public Property roomCode As String
        Public Property orderCheckList As String
        Public Property checkListMandatory As String
        Public Property rateEdit As String
        Public Property pickUpColor As String
        Public Property pickUpBy As String
        Public Property pickUpCode As String
    End Class


#End Region

#Region "Investigation Add Method"


    Public Class InvestigationAddListRequest
        Public Property ipNo As String
        Public Property patientId As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property visitDate As String
        Public Property cvSlNo As String
        Public Property trSlNo As String
        Public Property insuranceNo As String
        Public Property ipOtherInvestigation As String
        ''' <summary>
        ''' Created empty with the request, so items can be added without first assigning a list.
        ''' </summary>
        Public Property investigationList As New List(Of InvestigationList)

    End Class
    Public Class InvestigationList
        Public Property procedureCode As String
        Public Property procedureName As String
        Public Property remarks As String
        Public Property outletCode As String
        Public Property approvalRequired As String
        Public Property prSlNo As String
        Public Property itemSlNo As String
        Public Property scheme As String
        Public Property rate As String
        Public Property pdnRate As String
        Public Property schemeCode As String
        ''For inserting orders in IP Radiology Orders
        Public Property roomCode As String
        Public Property futureRequestDate As String
        Public Property requestedDate As String
        Public Property procedurePriority As String
        Public Property checkListMandatory As String
        ''' <summary>
        ''' Both flags default to False, so an item that sets neither counts as unedited and not
        ''' removed.
        ''' </summary>
        Public Property itemEdited As Boolean
        Public Property removed As Boolean
        ''' <summary>
        ''' Created with each item, so its check box fields can be set directly even when no
        ''' checklist is sent.
        ''' </summary>
        Public Property radiologyCheckList As New RadiologyCheckList
    End Class
    Public Class RadiologyCheckList
        ''Check box items
        Public Property plain As String
        Public Property ivContrast As String
        Public Property rectalContrast As String
        Public Property oralContrast As String
        Public Property mannitol As String
    End Class



    Public Class InvestigationAddListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        ''' <summary>
        ''' The payload reuses the add-request type, so the response has the same shape as the order
        ''' that was submitted.
        ''' </summary>
        Public Property data As New InvestigationAddListRequest
        Public Property errorinfo As New ErrorInfo
    End Class


#End Region

#Region "Investigation List Get"
    Public Class InvestigationListRequest
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property cvSlNo As String
        Public Property trSlNo As String
        Public Property admitDate As String
    End Class
    ''' <summary>
    ''' Same fields as InvestigationListRequest, except that templateCode takes the place of
    ''' admitDate.
    ''' </summary>
    Public Class InvestigationTemplateListRequest
        Public Property patientId As String
        Public Property ipNo As String
        Public Property doCode As String
        Public Property hospitalCode As String
        Public Property templateCode As String
        Public Property cvSlNo As String
        Public Property trSlNo As String
    End Class

    Public Class InvestigationListResponse
        Public Property success As Boolean = False
        Public Property apiVersion As String = ""
        Public Property data As New InvestigationListWrap
        Public Property errorinfo As New ErrorInfo
    End Class

    Public Class InvestigationListWrap
        ''' <summary>
        ''' Nothing until assigned, unlike the list in InvestigationAddListRequest. The free-text
        ''' otherInvestigation value is kept next to it, outside the list.
        ''' </summary>
        Public Property investigationList As List(Of Investigation)
        Public Property otherInvestigation As String
    End Class



#End Region

End Namespace

Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A receipt (RECEIPTMAST) for fees paid through the portal, with its lines in LstDetlDto.
    ''' </summary>
    Partial Public Class PortalReceiptMastDTO
        Inherits DTO

        Public Property Blcode As String = ""
        Public Property CnCode As String = ""
        Public Property BKC_CODE As String = ""
        Public Property PtNo As String = ""
        Public Property Sacode As String = ""
        Public Property Ptname As String = ""
        ''' <summary>V for a visit of a registered patient, N for a new one.</summary>
        Public Property RpcEnt As String = ""
        Public Property RPMGROAMT As Decimal
        Public Property RPNDISAMT As Decimal
        Public Property RPNNETAMT As Decimal
        Public Property RPNCARD As Decimal
        Public Property RpcCACR As String = ""
        Public Property RpcType As String = ""
        Public Property RPCPATIENT As String = ""
        Public Property DO_CODE As String = ""
        Public Property LstDetlDto As New List(Of PortalReceiptDetlDTO)
    End Class

End Namespace

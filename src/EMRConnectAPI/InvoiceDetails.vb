' Defines a query of a date range, hospital and visit type as strings, alongside a response type
' that holds a status, a message and a list of per-bill rows.
Imports Microsoft.VisualBasic

Namespace EMRConnectAPI
    Public Class InvoiceDetails
        Public Property FromDate As String = ""
        Public Property ToDate As String = ""
        Public Property HospitalCode As String = ""
        Public Property VisitType As String = ""
    End Class
    Public Class GenerateInvoiceResponse
        Public Property status As String = ""
        ''' <summary>
        ''' Left as Nothing when no list is assigned, so check it before iterating.
        ''' </summary>
        Public Property result_data As List(Of InvoiceResult)
        Public Property message As String = ""

    End Class

    Public Class InvoiceResult
        Public Property created_at As String = ""
        ''' <summary>
        ''' Unlike the other string properties, updated_at and discharge_date have no initializer
        ''' and stay Nothing when unset, so don't assume an empty string.
        ''' </summary>
        Public Property updated_at As String
        Public Property uhid As String = ""
        Public Property khid As String = ""
        Public Property patient_name As String = ""
        Public Property bill_no As String = ""
        Public Property bill_date As String = ""
        Public Property visit_id As String = ""
        Public Property visit_date As String = ""
        Public Property visit_status As String = ""
        Public Property discharge_date As String
        Public Property doctor_name As String = ""
        Public Property dept_name As String = ""
        Public Property service_name As String = ""
        ''' <summary>
        ''' Amounts are stored as strings, so they must be parsed before any arithmetic.
        ''' </summary>
        Public Property gross_amount As String = ""
        Public Property refund As String = ""
        Public Property net_amount As String = ""
    End Class

End Namespace

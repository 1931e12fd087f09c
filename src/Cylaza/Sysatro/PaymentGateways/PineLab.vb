' Defines three request shapes for PineLab calls: starting a transaction, querying its status and
' cancelling it. Each is a set of auto-implemented properties with no logic, so unset numbers read
' as zero and unset strings as Nothing.
Imports Cylaza.Sysatro.RestAPI
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization


Namespace Global.Cylaza.Sysatro.PaymentGateways

    'Sysatro class to handle PineLab requests

    Public Class PineLabTxnRequest

        Public Property TransactionNumber() As String
        Public Property SequenceNumber() As Long
        Public Property AllowedPaymentMode() As String
        Public Property MerchantStorePosCode() As String
        Public Property Amount() As String
        Public Property UserID() As String
        Public Property MerchantID() As Long
        Public Property SecurityToken() As String
        Public Property IMEI() As String
        ''' <summary>
        ''' An Integer with no initialiser, so an unset duration reads as 0.
        ''' </summary>
        Public Property AutoCancelDurationInMinutes() As Integer


    End Class

    Public Class PineLabTxnStatusRequest

        Public Property MerchantID() As Long
        Public Property SecurityToken() As String
        Public Property IMEI() As String
        Public Property MerchantStorePosCode() As String
        Public Property PlutusTransactionReferenceID() As Long

    End Class

    Public Class PineLabCancelTxnRequest

        Public Property MerchantID() As Long
        Public Property SecurityToken() As String
        Public Property IMEI() As String
        Public Property MerchantStorePosCode() As String
        Public Property PlutusTransactionReferenceID() As Long
        ''' <summary>
        ''' Amount is a Double here but a String in PineLabTxnRequest, so moving an amount from one
        ''' request to the other needs a conversion.
        ''' </summary>
        Public Property Amount() As Double
    End Class


End Namespace

' Declares plain data holders for payment gateway results. StatusHDFCSuccess carries one status
' record, CCAvenueOrderStatus wraps a single Order_Status_Result, and PGResponseData holds
' transaction fields. None of the classes has methods beyond property accessors, and each property
' just reads or writes its own private backing field with no parsing or checks. Amounts, dates and
' codes therefore stay as text, so any conversion happens in the code that fills or reads these
' objects. StatusHDFCSuccess and Order_Status_Result fields start as Nothing, while PGResponseData
' string fields start as empty strings.
Imports Cylaza.Sysatro.RestAPI
Imports System
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Xml.XPath
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Script.Serialization

Namespace Global.Cylaza.Sysatro.PaymentGateways
''' <summary>
''' Every member is a String property over an underscore-prefixed field of the same name, and a new
''' instance has all of them as Nothing, so readers must allow for values that were never set.
''' </summary>
Public Class StatusHDFCSuccess

    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns this field unchanged, so its casing and spacing are exactly what the
    ''' setter received.
    ''' </summary>
    Private _status As String

    Public Property mihpayid() As String
        Get
            Return _mihpayid
        End Get
        Set(ByVal value As String)
            _mihpayid = value
        End Set
    End Property
    Private _mihpayid As String


    Public Property request_id() As String
        Get
            Return _request_id
        End Get
        Set(ByVal value As String)
            _request_id = value
        End Set
    End Property
    Private _request_id As String

    ''' <summary>
    ''' amt and transaction_amount are stored separately, and nothing here keeps them equal or
    ''' checks that either is numeric.
    ''' </summary>
    Public Property amt() As String
        Get
            Return _amt
        End Get
        Set(ByVal value As String)
            _amt = value
        End Set
    End Property
    Private _amt As String
    Public Property transaction_amount() As String
        Get
            Return _transaction_amount
        End Get
        Set(ByVal value As String)
            _transaction_amount = value
        End Set
    End Property

    Private _transaction_amount As String
    Public Property txnid() As String
        Get
            Return _txnid
        End Get
        Set(ByVal value As String)
            _txnid = value
        End Set
    End Property

    Private _txnid As String
    ''' <summary>
    ''' additional_charges is kept apart from both amounts, and this class computes no total from
    ''' them.
    ''' </summary>
    Public Property additional_charges() As String
        Get
            Return _additional_charges
        End Get
        Set(ByVal value As String)
            _additional_charges = value
        End Set
    End Property

    Private _additional_charges As String
    Public Property productinfo() As String
        Get
            Return _productinfo
        End Get
        Set(ByVal value As String)
            _productinfo = value
        End Set
    End Property

    Private _productinfo As String
    Public Property firstname() As String
        Get
            Return _firstname
        End Get
        Set(ByVal value As String)
            _firstname = value
        End Set
    End Property

    Private _firstname As String
    Public Property bankcode() As String
        Get
            Return _bankcode
        End Get
        Set(ByVal value As String)
            _bankcode = value
        End Set
    End Property

    Private _bankcode As String
    ''' <summary>
    ''' udf1 to udf5 are five independent string slots with identical accessors, and the class gives
    ''' them no meaning beyond holding text.
    ''' </summary>
    Public Property udf1() As String
        Get
            Return _udf1
        End Get
        Set(ByVal value As String)
            _udf1 = value
        End Set
    End Property
    Private _udf1 As String
    Public Property udf2() As String
        Get
            Return _udf2
        End Get
        Set(ByVal value As String)
            _udf2 = value
        End Set
    End Property


    Private _udf2 As String
    Public Property udf3() As String
        Get
            Return _udf3
        End Get
        Set(ByVal value As String)
            _udf3 = value
        End Set
    End Property

    Private _udf3 As String
    Public Property udf4() As String
        Get
            Return _udf4
        End Get
        Set(ByVal value As String)
            _udf4 = value
        End Set
    End Property

    Private _udf4 As String
    Public Property udf5() As String
        Get
            Return _udf5
        End Get
        Set(ByVal value As String)
            _udf5 = value
        End Set
    End Property

    Private _udf5 As String

    ''' <summary>
    ''' error_code and error_Message are not tied to status in this class, so a record can carry
    ''' error text alongside any status value.
    ''' </summary>
    Public Property error_code() As String
        Get
            Return _error_code
        End Get
        Set(ByVal value As String)
            _error_code = value
        End Set
    End Property

    Private _error_code As String

    ''' <summary>
    ''' addedon is a string, not a date, so any date handling must parse it first.
    ''' </summary>
    Public Property addedon() As String
        Get
            Return _addedon
        End Get
        Set(ByVal value As String)
            _addedon = value
        End Set
    End Property

    Private _addedon As String

    Public Property payment_source() As String
        Get
            Return _payment_source
        End Get
        Set(ByVal value As String)
            _payment_source = value
        End Set
    End Property

    Private _payment_source As String
    Public Property card_type() As String
        Get
            Return _card_type
        End Get
        Set(ByVal value As String)
            _card_type = value
        End Set
    End Property

    Private _card_type As String
    Public Property PG_TYPE() As String
        Get
            Return _PG_TYPE
        End Get
        Set(ByVal value As String)
            _PG_TYPE = value
        End Set
    End Property

    Private _PG_TYPE As String
    Public Property bank_ref_num() As String
        Get
            Return _bank_ref_num
        End Get
        Set(ByVal value As String)
            _bank_ref_num = value
        End Set
    End Property

    Private _bank_ref_num As String

    Public Property error_Message() As String
        Get
            Return _error_Message
        End Get
        Set(ByVal value As String)
            _error_Message = value
        End Set
    End Property
    Private _error_Message As String

End Class

''' <summary>
''' Holds exactly one Order_Status_Result, and the property is Nothing until assigned, so reading a
''' field through it needs a null check first.
''' </summary>
Public Class CCAvenueOrderStatus

    Public Property Order_Status_Result() As Order_Status_Result
        Get
            Return _Order_Status_Result
        End Get
        Set(ByVal value As [Order_Status_Result])
            _Order_Status_Result = value
        End Set
    End Property
    Private _Order_Status_Result As [Order_Status_Result]


End Class

''' <summary>
''' Three string fields describing an order; order_amt is text, so comparing it numerically with
''' another amount needs parsing.
''' </summary>
Public Class Order_Status_Result

    Public Property order_status() As String
        Get
            Return _order_status
        End Get
        Set(ByVal value As String)
            _order_status = value
        End Set
    End Property
    Private _order_status As String

    Public Property order_no() As String
        Get
            Return _order_no
        End Get
        Set(ByVal value As String)
            _order_no = value
        End Set
    End Property
    Private _order_no As String

    Public Property order_amt() As String
        Get
            Return _order_amt
        End Get
        Set(ByVal value As String)
            _order_amt = value
        End Set
    End Property

    Private _order_amt As String

End Class

''' <summary>
''' Unlike the classes above, every string field here is initialised to an empty string, so an unset
''' value reads as an empty string rather than Nothing.
''' </summary>
Public Class PGResponseData


    Public Property strPG_TxnStatus() As String
        Get
            Return _strPG_TxnStatus
        End Get
        Set(ByVal value As String)
            _strPG_TxnStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Because of the empty default, code comparing the status text against a value never receives
    ''' Nothing unless a caller assigns it.
    ''' </summary>
    Private _strPG_TxnStatus As String = ""

    Public Property strPG_ClintTxnRefNo() As String
        Get
            Return _strPG_ClintTxnRefNo
        End Get
        Set(ByVal value As String)
            _strPG_ClintTxnRefNo = value
        End Set
    End Property
    Private _strPG_ClintTxnRefNo As String = ""

    Public Property strPG_TPSLTxnBankCode() As String
        Get
            Return _strPG_TPSLTxnBankCode
        End Get
        Set(ByVal value As String)
            _strPG_TPSLTxnBankCode = value
        End Set
    End Property
    Private _strPG_TPSLTxnBankCode As String = ""

    Public Property strPG_TPSLTxnID() As String
        Get
            Return _strPG_TPSLTxnID
        End Get
        Set(ByVal value As String)
            _strPG_TPSLTxnID = value
        End Set
    End Property

    Private _strPG_TPSLTxnID As String = ""

    ''' <summary>
    ''' strPG_TxnAmount is text with an empty default, so an empty result can mean either that it
    ''' was never set or that a caller stored an empty value.
    ''' </summary>
    Public Property strPG_TxnAmount() As String
        Get
            Return _strPG_TxnAmount
        End Get
        Set(ByVal value As String)
            _strPG_TxnAmount = value
        End Set
    End Property
    Private _strPG_TxnAmount As String = ""

    ''' <summary>
    ''' strPG_TxnDateTime, strPG_TxnDate, strPG_TxnTime and strArrPG_TxnDateTime are separate
    ''' stores, and nothing in this class derives one from another or keeps them consistent.
    ''' </summary>
    Public Property strPG_TxnDateTime() As String
        Get
            Return _strPG_TxnDateTime
        End Get
        Set(ByVal value As String)
            _strPG_TxnDateTime = value
        End Set
    End Property
    Private _strPG_TxnDateTime As String = ""

    Public Property strPG_TxnDate() As String
        Get
            Return _strPG_TxnDate
        End Get
        Set(ByVal value As String)
            _strPG_TxnDate = value
        End Set
    End Property
    Private _strPG_TxnDate As String = ""

    Public Property strPG_TxnTime() As String
        Get
            Return _strPG_TxnTime
        End Get
        Set(ByVal value As String)
            _strPG_TxnTime = value
        End Set
    End Property

    Private _strPG_TxnTime As String = ""

    Public Property strArrPG_TxnDateTime() As String()
        Get
            Return _strArrPG_TxnDateTime
        End Get
        Set(ByVal value As String())
            _strArrPG_TxnDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' This is the only field here without an initialiser, so it is Nothing until set. The getter
    ''' hands back this same array reference, so element changes made by one caller are seen by
    ''' every other reader.
    ''' </summary>
    Private _strArrPG_TxnDateTime As String()

End Class
End Namespace

' Declares the finance API's wire types: records for branches, ledgers, cost centres and books, a
' paging request, voucher request and response bodies, and one list envelope per record kind. Each
' envelope pairs a success flag and apiVersion with a data wrapper that holds the list, plus an
' ErrorInfo for failures. A caller sets success and fills either data or errorinfo. Nothing here
' holds logic; the data contract serializer reads and writes every DataMember property under its
' spelled name within the FinanceAPI namespace.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization

Namespace FinanceAPI


    ''' <summary>
    ''' Branch and the other master records derive from Model. Code here is an Integer, matching the
    ''' BranchCode fields on ledgers, cost centres and books, while those three records use Long
    ''' codes.
    ''' </summary>
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class Branch
        Inherits Model
        <DataMember()>
        Public Property Code As Integer
        <DataMember()>
        Public Property Name As String = ""
        <DataMember()>
        Public Property Shortname As String = ""
        <DataMember()>
        Public Property Address1 As String = ""
        <DataMember()>
        Public Property Address2 As String = ""
        <DataMember()>
        Public Property Address3 As String = ""
        <DataMember()>
        Public Property Phone As String = ""
    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class Ledger
        Inherits Model
        <DataMember()>
        Public Property Code As Long
        <DataMember()>
        Public Property Name As String = ""
        <DataMember()>
        Public Property Shortname As String = ""
        <DataMember()>
        Public Property LedgerType As LedgerType
        <DataMember()>
        Public Property BranchCode As Integer
        <DataMember()>
        Public Property CostCentreRequired As Boolean
        <DataMember()>
        Public Property BlackListed As Boolean
        ''' <summary>
        ''' Active, BlackListed and CostCentreRequired have no initializer, so they are False unless
        ''' set.
        ''' </summary>
        <DataMember()>
        Public Property Active As Boolean

    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class CostCentre
        Inherits Model
        <DataMember()>
        Public Property Code As Long
        <DataMember()>
        Public Property Name As String = ""
        <DataMember()>
        Public Property Shortname As String = ""
        <DataMember()>
        Public Property BranchCode As Integer
        <DataMember()>
        Public Property Active As Boolean

    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class Books
        Inherits Model
        <DataMember()>
        Public Property Code As Long
        <DataMember()>
        Public Property Name As String = ""
        <DataMember()>
        Public Property Shortname As String = ""
        <DataMember()>
        Public Property BookType As BookType
        <DataMember()>
        Public Property BranchCode As Integer
        ''' <summary>
        ''' AccountCode is a Long, the same width as Ledger.Code and CostCentre.Code.
        ''' </summary>
        <DataMember()>
        Public Property AccountCode As Long
        <DataMember()>
        Public Property Active As Boolean
    End Class

    ''' <summary>
    ''' Neither member has an initializer, so message serializes as null and code as zero unless the
    ''' caller assigns them.
    ''' </summary>
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class ErrorInfo
        <DataMember()>
        Public Property code As Integer
        <DataMember()>
        Public Property message As String
    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class AccountListData
        <DataMember()>
        Public Property Ledgers As List(Of Ledger)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class AccountListResponse
        <DataMember()>
        Public Property success As Boolean

        <DataMember()>
        Public Property apiVersion As String

        ''' <summary>
        ''' data starts as a fresh AccountListData, so callers can assign data.Ledgers without a
        ''' null check. Ledgers itself stays Nothing until set and then serializes as null.
        ''' errorinfo likewise stays Nothing on success.
        ''' </summary>
        <DataMember()>
        Public Property data As AccountListData = New AccountListData()
        <DataMember()>
        Public Property errorinfo As ErrorInfo
    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class CostCentreData
        <DataMember()>
        Public Property CostCentres As List(Of CostCentre)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class CostCentreListResponse
        <DataMember()>
        Public Property success As Boolean

        <DataMember()>
        Public Property apiVersion As String

        ''' <summary>
        ''' Same envelope shape as AccountListResponse: the wrapper is created eagerly, but its
        ''' CostCentres list is not.
        ''' </summary>
        <DataMember()>
        Public Property data As CostCentreData = New CostCentreData()
        <DataMember()>
        Public Property errorinfo As ErrorInfo
    End Class
    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class BooksData
        <DataMember()>
        Public Property Books As List(Of Books)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class BookListResponse
        <DataMember()>
        Public Property success As Boolean

        <DataMember()>
        Public Property apiVersion As String

        <DataMember()>
        Public Property data As BooksData = New BooksData()
        <DataMember()>
        Public Property errorinfo As ErrorInfo
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class BranchData
        <DataMember()>
        Public Property Branches As List(Of Branch)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class BranchListResponse
        <DataMember()>
        Public Property success As Boolean

        <DataMember()>
        Public Property apiVersion As String

        <DataMember()>
        Public Property data As BranchData = New BranchData()
        <DataMember()>
        Public Property errorinfo As ErrorInfo
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class CompanyData
        <DataMember()>
        Public Property Companies As List(Of Company)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class CompanyListResponse
        <DataMember()>
        Public Property success As Boolean

        <DataMember()>
        Public Property apiVersion As String

        <DataMember()>
        Public Property data As CompanyData = New CompanyData()
        <DataMember()>
        Public Property errorinfo As ErrorInfo
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class GeneralRequest
        ''' <summary>
        ''' CompanyCode and BranchCode have no default and arrive as zero when a request omits them.
        ''' </summary>
        <DataMember()>
        Public Property CompanyCode As Integer
        <DataMember()>
        Public Property BranchCode As Integer
        ''' <summary>
        ''' ReturnCount starting at 50 and PageNumber at 1 hold only for requests built in code.
        ''' When the data contract serializer rebuilds a request from a body, initializers do not
        ''' run, so an omitted member arrives as zero.
        ''' </summary>
        <DataMember()>
        Public Property ReturnCount As Integer = 50
        <DataMember()>
        Public Property PageNumber As Integer = 1
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class VoucherRequest
        ''' <summary>
        ''' Voucher request and response bodies carry CAS.Core.Voucher items directly, so changing
        ''' that type changes what these messages accept and return.
        ''' </summary>
        <DataMember()>
        Public Property Vouchers As List(Of CAS.Core.Voucher)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class VoucherResponseData
        <DataMember()>
        Public Property Vouchers As List(Of CAS.Core.Voucher)
    End Class

    <DataContract([Namespace]:="Cylaza.Sysatro.RestAPI.FinanceAPI")>
    Public Class VoucherResponse
        <DataMember()>
        Public Property success As Boolean

        <DataMember()>
        Public Property apiVersion As String

        <DataMember()>
        Public Property data As VoucherResponseData = New VoucherResponseData
        <DataMember()>
        Public Property errorinfo As ErrorInfo

        ''' <summary>
        ''' Vouchers here is a separate member from data.Vouchers. Both are written out, each as
        ''' null unless the caller fills it, so a client reading one sees nothing of the other.
        ''' </summary>
        <DataMember()>
        Public Property Vouchers As List(Of CAS.Core.Voucher)
    End Class

End Namespace

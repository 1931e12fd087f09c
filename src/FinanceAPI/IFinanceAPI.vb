' Declares the WCF contract for the finance REST endpoints. Five operations read reference lists
' and one posts a voucher. Every operation uses WebInvoke with no Method set, so it answers HTTP
' POST, and its request and response objects travel bare (unwrapped) in JSON. The account,
' cost-centre and book lists all take the same GeneralRequest, while the company and branch lists
' take no body. The two integer enums are declared alongside the contract in the same namespace.
Imports Cylaza.Sysatro.RestAPI.FinanceAPI
Imports System.ServiceModel
Imports System.ServiceModel.Web
Namespace FinanceAPI
    ''' <summary>
    ''' Each member has a fixed number, so renumbering or reordering would change what any stored or
    ''' transmitted integer means.
    ''' </summary>
    Public Enum BookType As Integer
        Cash = 0
        Bank = 1
        PurchaseJournal = 2
        SaleJournal = 3
        Journal = 4
    End Enum

    <ServiceContract()>
    Public Interface IFinanceAPI

#Region "Get Company "
        ''' <summary>
        ''' Getting available company list
        ''' </summary>
        ''' <returns>list of compaby</returns>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
         ResponseFormat:=WebMessageFormat.Json, _
         UriTemplate:="/v1/home/company_list")> _
        <OperationContract()> _
        Function GetCompanyList() As CompanyListResponse


        ''' <summary>
        ''' The attribute order differs from GetCompanyList, but WCF reads attributes regardless of
        ''' their order, so both operations behave alike.
        ''' </summary>
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
         ResponseFormat:=WebMessageFormat.Json, _
         UriTemplate:="/v1/home/branch_list")> _
        Function GetBranchList() As BranchListResponse

#End Region

#Region "Account List"
        ''' <summary>
        ''' Because the body style is Bare, the client posts the GeneralRequest object itself as the
        ''' JSON body, with no outer property named after the parameter.
        ''' </summary>
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
        ResponseFormat:=WebMessageFormat.Json, _
        UriTemplate:="/v1/home/account_list")> _
        <OperationContract()> _
        Function GetAccountList(ByVal generalRequest As GeneralRequest) As AccountListResponse

#End Region

#Region "cost centre list"
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
       ResponseFormat:=WebMessageFormat.Json, _
       UriTemplate:="/v1/home/costcentre_list")> _
        <OperationContract()> _
        Function GetCostCentreList(ByVal generalRequest As GeneralRequest) As CostCentreListResponse

#End Region

#Region "Get book [cash bank] list"

        ''' <summary>
        ''' Getting available Book list
        ''' </summary>
        ''' <param name="generalRequest">It contains Company and branch ID</param>
        ''' <returns>list of Book</returns>
        <OperationContract()> _
     <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
         ResponseFormat:=WebMessageFormat.Json, _
         UriTemplate:="/v1/home/book_list")> _
        Function GetBookList(ByVal generalRequest As GeneralRequest) As BookListResponse

#End Region

        ''' <summary>
        ''' This is the only operation here that writes rather than lists, and its URI sits under
        ''' /v1/voucher instead of /v1/home.
        ''' </summary>
        <OperationContract()> _
        <WebInvoke(BodyStyle:=WebMessageBodyStyle.Bare, _
     ResponseFormat:=WebMessageFormat.Json, _
     UriTemplate:="/v1/voucher/add_voucher")> _
        Function CreateVoucher(voucherRequest As VoucherRequest) As VoucherResponse


    End Interface

    ''' <summary>
    ''' Numbering runs from 0 to 5 in steps of one, the same scheme as BookType, so the Cash and
    ''' Bank values match in both enums.
    ''' </summary>
    Public Enum LedgerType As Integer
        Cash = 0
        Bank = 1
        Debtor = 2
        Creditor = 3
        Staff = 4
        Other = 5
    End Enum
End Namespace

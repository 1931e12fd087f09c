Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Domain

Namespace FinanceAPI

    ''' <summary>
    ''' The accounts system's side of the hospital: companies, branches, ledgers, cost centres and
    ''' books page by page, and the vouchers it posts.
    ''' </summary>
    <System.ServiceModel.Activation.AspNetCompatibilityRequirements(RequirementsMode:=System.ServiceModel.Activation.AspNetCompatibilityRequirementsMode.Required)>
    Public Class FinanceAPI
        Implements IFinanceAPI

        ''' <summary>
        ''' Reads every company row from FinanceBLL and maps it into data.Companies. Any exception
        ''' on the way, from the query or from a column conversion, is caught and answered as a 500
        ''' response rather than left to propagate to the caller.
        ''' </summary>
        Public Function GetCompanyList() As CompanyListResponse Implements IFinanceAPI.GetCompanyList
            Dim _response As New CompanyListResponse
            Dim _financeBLL As New FinanceBLL
            Dim _GenFunction As New GenFunction()
            Try
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                ' Writes into data without creating it, so the response's data object must already
                ' exist after New; if it were Nothing, the NullReferenceException would land in
                ' the Catch and come back as a 500.
                _response.data.Companies = New List(Of Company)
                For Each dr As DataRow In _financeBLL.GetCompanyList().Rows
                    ' Appending & "" turns a DBNull text column into an empty string, since VB
                    ' concatenation treats DBNull as empty; CM_CODE is assigned without that
                    ' guard, so a null code is left to the property's own conversion.
                    _response.data.Companies.Add(New Company With {.Code = dr("CM_CODE"), .Name = dr("CMC_NAME") & "", .Shortname = dr("CMC_SHORTNAME") & "",
                                                                   .Address1 = dr("CMC_ADDRESS1") & "", .Address2 = dr("CMC_ADDRESS2") & "", .Address3 = dr("CMC_ADDRESS3") & ""})
                Next
                ' Set only after the loop finishes, so success True means every row was mapped.
                _response.success = True
                _response.errorinfo = Nothing
            Catch ex As Exception
                ' On any failure the partial list is dropped: data becomes Nothing, success is
                ' False, and only the generic message goes back, while the exception detail goes
                ' to the log file instead.
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing
                ' HttpContext.Current is reachable here because the class demands ASP.NET
                ' compatibility mode; the log entry names the type, the method, the exception
                ' message and the raw request URL.
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            ' Reached on both paths: after success, or after the Catch has replaced data with
            ' Nothing.
            Return _response
        End Function

        ''' <summary>
        ''' Same shape as GetCompanyList for branch rows, adding the phone column. It takes no
        ''' company or paging input, so every branch row the BLL returns comes back in one response.
        ''' </summary>
        Public Function GetBranchList() As BranchListResponse Implements IFinanceAPI.GetBranchList
            Dim _response As New BranchListResponse
            Dim _financeBLL As New FinanceBLL
            Dim _GenFunction As New GenFunction()
            Try
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.data.Branches = New List(Of Branch)
                For Each dr As DataRow In _financeBLL.GetBranchList().Rows
                    _response.data.Branches.Add(New Branch With {.Code = dr("BR_CODE"), .Name = dr("BRC_NAME") & "", .Shortname = dr("BRC_SHORTNAME") & "",
                                                                 .Address1 = dr("BRC_ADDRESS1") & "", .Address2 = dr("BRC_ADDRESS2") & "", .Address3 = dr("BRC_ADDRESS3") & "",
                                                                 .Phone = dr("BRC_PHONE") & ""})
                Next
                _response.success = True
                _response.errorinfo = Nothing
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Pages through the ledgers of one company and branch; a Nothing generalRequest fails on
        ''' its first member access and is answered as a 500.
        ''' </summary>
        Public Function GetAccountList(generalRequest As GeneralRequest) As AccountListResponse Implements IFinanceAPI.GetAccountList
            Dim _response As New AccountListResponse
            Dim _financeBLL As New FinanceBLL
            Dim _GenFunction As New GenFunction()
            Try
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.data.Ledgers = New List(Of Ledger)
                ' The paging values pass through GetReturnCount and GetPageNumber before reaching
                ' FinanceBLL, so a zero or negative value sent by the caller is replaced rather
                ' than passed on.
                For Each dr As DataRow In _financeBLL.GetAccountList(generalRequest.CompanyCode, generalRequest.BranchCode, GetReturnCount(generalRequest), GetPageNumber(generalRequest)).Rows
                    ' LDN_TYPE is cast straight to the LedgerType enum, so a DBNull there throws
                    ' and turns the whole page into a 500 response.
                    _response.data.Ledgers.Add(New Ledger With {.Code = dr("LD_CODE"), .Name = dr("LDC_NAME") & "", .Shortname = dr("LDC_SHORTNAME") & "",
                                                                .LedgerType = CType(dr("LDN_TYPE"), LedgerType), .BranchCode = dr("BR_CODE"),
                                                                .CostCentreRequired = (dr("LDC_COSTCENTRE") & "" = "Y"), .BlackListed = (dr("LDC_BLACKLISTED") & "" = "Y"),
                                                                .Active = (dr("LDC_ACTIVE") & "" = "Y")})
                Next
                _response.success = True
                _response.errorinfo = Nothing
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Paged the same way as GetAccountList, mapping cost centre rows with the same "Y" rule
        ''' for Active.
        ''' </summary>
        Public Function GetCostCentreList(generalRequest As GeneralRequest) As CostCentreListResponse Implements IFinanceAPI.GetCostCentreList
            Dim _response As New CostCentreListResponse
            Dim _financeBLL As New FinanceBLL
            Dim _GenFunction As New GenFunction()
            Try
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.data.CostCentres = New List(Of CostCentre)
                For Each dr As DataRow In _financeBLL.GetCostCentreList(generalRequest.CompanyCode, generalRequest.BranchCode, GetReturnCount(generalRequest), GetPageNumber(generalRequest)).Rows
                    ' BR_CODE is assigned without & "", unlike the name columns, so a null branch
                    ' code is left to the property's conversion.
                    _response.data.CostCentres.Add(New CostCentre With {.Code = dr("CC_CODE"), .Name = dr("CCC_NAME") & "", .Shortname = dr("CCC_SHORTNAME") & "",
                                                                        .BranchCode = dr("BR_CODE"), .Active = (dr("CCC_ACTIVE") & "" = "Y")})
                Next
                _response.success = True
                _response.errorinfo = Nothing
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Paged the same way as GetAccountList; each book also carries the ledger code LD_CODE as
        ''' AccountCode and its BKN_TYPE cast to BookType.
        ''' </summary>
        Public Function GetBookList(generalRequest As GeneralRequest) As BookListResponse Implements IFinanceAPI.GetBookList
            Dim _response As New BookListResponse
            Dim _financeBLL As New FinanceBLL
            Dim _GenFunction As New GenFunction()
            Try
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.data.Books = New List(Of Books)
                For Each dr As DataRow In _financeBLL.GetBookList(generalRequest.CompanyCode, generalRequest.BranchCode, GetReturnCount(generalRequest), GetPageNumber(generalRequest)).Rows
                    _response.data.Books.Add(New Books With {.Code = dr("BK_CODE"), .Name = dr("BKC_NAME") & "", .Shortname = dr("BKC_SHORTNAME") & "",
                                                             .BookType = CType(dr("BKN_TYPE"), BookType), .BranchCode = dr("BR_CODE"), .AccountCode = dr("LD_CODE"),
                                                             .Active = (dr("BKC_ACTIVE") & "" = "Y")})
                Next
                _response.success = True
                _response.errorinfo = Nothing
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' Saves each voucher in turn (its date dd/MM/yyyy) and answers them in data.Vouchers with
        ''' the key each got.
        ''' </summary>
        Public Function CreateVoucher(voucherRequest As VoucherRequest) As VoucherResponse Implements IFinanceAPI.CreateVoucher
            Dim _response As New VoucherResponse
            Dim _financeBLL As New FinanceBLL
            Dim _GenFunction As New GenFunction()
            ' Shared by both loops and overwritten by every ConvertToDate call.
            Dim _voucherDate As Date
            Try
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                ' Both input errors return 107 before anything is saved. success is not set on
                ' these paths, so it stays as the response was constructed, and data is left
                ' untouched.
                If IsNothing(voucherRequest) OrElse IsNothing(voucherRequest.Vouchers) OrElse voucherRequest.Vouchers.Count = 0 Then
                    _response.errorinfo = SetError(107, "No vouchers to add")
                    Return _response
                End If
                ' The first pass only validates: every date must pass ConvertToDate with the
                ' dd/MM/yyyy pattern before any voucher is saved, so one bad date among three
                ' vouchers saves none of them.
                For Each _voucher As CAS.Core.Voucher In voucherRequest.Vouchers
                    If Not _GenFunction.ConvertToDate(_voucher.VoucherDate, _voucherDate, "dd/MM/yyyy") Then
                        _response.errorinfo = SetError(107, "Invalid voucher date")
                        Return _response
                    End If
                Next
                ' The date is parsed again because _voucherDate holds only the last voucher's
                ' value after the first pass. The result is ignored here because the first pass
                ' already showed that every date converts.
                For Each _voucher As CAS.Core.Voucher In voucherRequest.Vouchers
                    _GenFunction.ConvertToDate(_voucher.VoucherDate, _voucherDate, "dd/MM/yyyy")
                    ' SaveVoucher's result is written back onto the request's own voucher object.
                    ' If a later save throws, the earlier saves are not undone here, and the 500
                    ' response returns no numbers for them.
                    _voucher.VoucherNo = _financeBLL.SaveVoucher(_voucher, _voucherDate)
                Next
                ' The request's own list is returned, now with VoucherNo filled in for each entry,
                ' in the order the caller sent them.
                _response.data.Vouchers = voucherRequest.Vouchers
                _response.success = True
                _response.errorinfo = Nothing
            Catch ex As Exception
                _response.errorinfo = SetError(500, "internal server error")
                _response.apiVersion = AssemblyInfo.GetVersionNumber()
                _response.success = False
                _response.data = Nothing
                _GenFunction.AddToLogFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End Try
            Return _response
        End Function

        ''' <summary>
        ''' A request that left ReturnCount or PageNumber out holds 0: the type's own defaults apply.
        ''' </summary>
        Private Function GetReturnCount(ByVal generalRequest As GeneralRequest) As Integer
            ' Any value above zero is used as given, so ReturnCount 25 stays 25. A negative value
            ' such as -5 also falls back to whatever a freshly constructed GeneralRequest holds,
            ' so the defaults live in that type's initialisation.
            Return If(generalRequest.ReturnCount > 0, generalRequest.ReturnCount, New GeneralRequest().ReturnCount)
        End Function

        Private Function GetPageNumber(ByVal generalRequest As GeneralRequest) As Integer
            ' The page follows the same rule: PageNumber 3 stays 3, while 0 or -1 takes the
            ' PageNumber of a fresh GeneralRequest.
            Return If(generalRequest.PageNumber > 0, generalRequest.PageNumber, New GeneralRequest().PageNumber)
        End Function

        ''' <summary>
        ''' Builds the errorinfo payload from a raw integer; the 107 and 500 passed in this class
        ''' are the same numbers that ErrorNumber names InvalidInputParameters and
        ''' InternalServerError.
        ''' </summary>
        Private Function SetError(ByVal code As Integer, ByVal message As String) As ErrorInfo
            Dim errorData As New ErrorInfo
            errorData.code = code
            errorData.message = message
            Return errorData
        End Function

    End Class

End Namespace

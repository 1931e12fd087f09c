Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.IO
Imports System.Security.Cryptography

Imports System

Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core

Namespace BankInterfaceAPI

''' <summary>
''' ASP.NET compatibility mode is required because the catch blocks read
''' HttpContext.Current.Request.RawUrl, and HttpContext.Current is only populated for WCF calls when
''' the service runs in that mode.
''' </summary>
<AspNetCompatibilityRequirements(RequirementsMode:=AspNetCompatibilityRequirementsMode.Required)> _
Public Class BankInterfaceAPI
    Implements IBankInterfaceAPI

    ''' <summary>
    ''' Processes the alerts in order, and any failure returns immediately, so later alerts are
    ''' never touched. Each accepted alert is saved as a payment, then an advance entry is built and
    ''' saved against it, and then the payment is saved again. One response object is reused for all
    ''' alerts, so on full success the caller sees only the last alert's result. Codes: "0" means
    ''' success or duplicate, and "1" means Technical Reject.
    ''' </summary>
    Public Function GenericCorporateAlertData(ByVal Details As GenericCorporateAlert) As GenericCorporateAlertResponse Implements IBankInterfaceAPI.GenericCorporateAlertData
        Dim funclass As New GenFunction()
        Dim corporateAlertResponse As New GenericCorporateAlertResponse()
        Dim corporateAlertResponseObject As New GenericCorporateAlertResponseObject()


        ' This holds the sequence number of the alert being processed, so the catch block can
        ' report which alert failed. It stays "" if the failure happens before any alert gets past
        ' validation.
        Dim crSeqNo As String = ""
        Try
            Dim opBll As New OnlinePaymentBLL()

            Dim errormessage As String = ""
            Dim StXml As New GenericCorporateAlert
            Dim dict As New Dictionary(Of String, String)()
            Dim appLog As New ApplogDto
            ' This default is always overwritten from the bank row before use, because a missing
            ' bank row returns early.
            Dim paytype As String = "C"
            Dim bptype As String = ""


            For Each Alert In Details.GenericCorporateAlertRequest
                ' Or does not short-circuit, so every field is trimmed. If any of these strings is
                ' Nothing, Trim throws and the catch block answers Technical Reject. Only an
                ' Amount of exactly 0 is rejected here.
                If Alert.AlertSequenceNo.Trim = "" Or Alert.UserReferenceNumber.Trim = "" Or Alert.BenefDetails2.Trim = "" Or Alert.Amount = 0 Or Alert.Accountnumber.Trim = "" Or Alert.DebitCredit.Trim = "" Then
                    corporateAlertResponseObject.errorCode = "1"
                    corporateAlertResponseObject.errorMessage = "Technical Reject"
                    corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo
                    corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
                    Return corporateAlertResponse
                End If

                crSeqNo = Alert.AlertSequenceNo
                Dim opDto As New OnlinePaymentDto()
                Dim OPAdvDto As New OPAdvanceDto()

                opDto.PortalUser = 0
                ' Mid is 1-based, so this keeps everything from the 7th character on and left-pads
                ' it with zeros to 10 characters. For example, "ABCDEF1234" becomes "1234" and
                ' then "0000001234". A value of 6 characters or fewer yields "", which pads to
                ' "0000000000".
                opDto.PtNo = Mid(Alert.BenefDetails2.Trim, 7).PadLeft(10, "0"c)
                opDto.IpNo = ""
                opDto.TransactionType = "Advance"
                opDto.TransactionID = Alert.AlertSequenceNo
                opDto.TransactionInfo = Alert.UserReferenceNumber
                opDto.MultiHospitalCode = "VA"
                opDto.Amount = Alert.Amount
                opDto.UserCode = ""
                opDto.TransactionFrom = ""

                'check Duplicate Pay Request

                Dim dtBank As New DataTable()
                ' The bank setup is looked up with fixed keys, and only the first returned row is
                ' used.
                dtBank = opBll.GetBankDetails("LAKEADVANCE", "VA")


                If dtBank.Rows.Count > 0 Then
                    OPAdvDto.Bkc_Code = dtBank.Rows(0)("BKC_CODE").ToString
                    OPAdvDto.Bp_Code = dtBank.Rows(0)("BP_CODE").ToString
                    paytype = dtBank.Rows(0)("PGC_PAYTYPE").ToString
                    bptype = dtBank.Rows(0)("Bpc_Transtype").ToString

                    ' A row that exists but has a blank BKC_CODE is rejected just like a missing
                    ' row, and the reason is logged.
                    If OPAdvDto.Bkc_Code.Trim = "" Then
                        corporateAlertResponseObject.errorCode = "1"
                        corporateAlertResponseObject.errorMessage = "Technical Reject"
                        corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo
                        funclass.AddToLogFile("BankInterfaceAPI : Bank Payment Code Not found", Nothing, "", "")
                        corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
                        Return corporateAlertResponse
                    End If

                Else
                    corporateAlertResponseObject.errorCode = "1"
                    corporateAlertResponseObject.errorMessage = "Technical Reject"
                    corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo
                    funclass.AddToLogFile("BankInterfaceAPI : Bank Payment master Not found", Nothing, "", "")
                    corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
                    Return corporateAlertResponse
                End If



                Dim dup As Integer = 0
                ' A duplicate is detected by the pair of bank sequence number and padded patient
                ' number. The same sequence number for a different PtNo is not treated as a
                ' duplicate.
                dup = opBll.CheckDuplicatePayment(opDto.TransactionID, opDto.PtNo)

                ' A duplicate gets code "0", the same as success, so a resent alert is
                ' acknowledged without being saved twice.
                If dup > 0 Then
                    corporateAlertResponseObject.errorCode = "0"
                    corporateAlertResponseObject.errorMessage = "Duplicate"
                    corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo

                    corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
                    Return corporateAlertResponse
                End If

                ' SavePayment returns the DTO carrying the new key. Under VB string comparison, a
                ' Nothing key equals "", so it also falls through to Technical Reject.
                opDto = opBll.SavePayment(opDto)
                If opDto.OpcKey <> "" Then
                    OPAdvDto.OnlinePaymentKey = opDto.OpcKey
                    OPAdvDto.PT_NO = opDto.PtNo
                    OPAdvDto.CashAmount = 0
                    OPAdvDto.CheqAmount = Alert.Amount
                    OPAdvDto.TotAdvAmount = Alert.Amount
                    OPAdvDto.CardAmount = 0
                    OPAdvDto.CheqNo = Alert.ChequeNo
                    OPAdvDto.AdvType = paytype

                    ' The date text is expected in "yyyy-MM-dd HH:mm" form.
                    If Alert.TransactionDate <> "" Then
                        funclass.ConvertToDate(Alert.TransactionDate, OPAdvDto.AdvDate, "yyyy-MM-dd HH:mm")
                    End If

                    ' If no date was sent, or AdvDate is still the default DateTime after
                    ' conversion, the current server time is used instead.
                    If OPAdvDto.AdvDate = Nothing Then
                        OPAdvDto.AdvDate = System.DateTime.Now
                    End If

                    ' The whole amount is booked as a cheque amount, so the cheque date simply
                    ' mirrors the advance date.
                    OPAdvDto.CheqDate = OPAdvDto.AdvDate

                    OPAdvDto.CheqNo = Alert.ChequeNo
                    OPAdvDto.Chqref = Alert.UserReferenceNumber
                    OPAdvDto.AdvDescription = Alert.TransactionDescription
                    ' GetFinYear returns "" if its own lookup throws, and that empty value is
                    ' stored as is.
                    OPAdvDto.FinYear = GetFinYear()
                    OPAdvDto.Opc_Banktranstype = bptype
                    OPAdvDto.US_CODE = ""
                    OPAdvDto.ARD_SETTLED = 0
                    OPAdvDto.CN_CODE = ""
                    OPAdvDto.BL_CODE = ""
                    OPAdvDto.MH_CODE = "VA"
                    OPAdvDto.OPC_OP = "N"
                    OPAdvDto.OPC_IP = "Y"
                    OPAdvDto.OPC_BILL = "Y"
                    OPAdvDto.OPC_PHARM = "Y"

                    Dim dtouts As New DataTable()
                    ' The outlet comes from the first row for the hospital code. When there are no
                    ' rows, OU_CODE keeps whatever value the DTO started with.
                    dtouts = (New InPatientBLL()).GetOutletIp(OPAdvDto.MH_CODE)
                    If dtouts.Rows.Count > 0 Then
                        OPAdvDto.OU_CODE = dtouts.Rows(0)("OU_CODE").ToString
                    End If

                    OPAdvDto.OPC_IPCNCODE = ""
                    OPAdvDto.OPC_BLCNCODE = ""
                    OPAdvDto.OPC_PHCNCODE = ""
                    OPAdvDto.Ip_No = ""
                    appLog.APC_MACHINE = funclass.GetClientIPAddress()
                    ' The module tag includes the assembly version, so logged entries can be
                    ' matched to the build that made them.
                    appLog.APC_MODULEFROM = "WEBMODULE-API " + AssemblyInfo.GetVersionNumber()
                    Dim advbll As New OPAdvanceBLL
                    ' Any non-blank returned string counts as a successful advance save. A blank
                    ' string means Technical Reject, and the payment row written above is left in
                    ' place.
                    Dim savestr As String = advbll.SaveAdvanceEntry(OPAdvDto, appLog, "S")
                    If savestr.Trim.Length > 0 Then
                        ' After the advance exists, the payment is saved a second time. The
                        ' returned DTO replaces opDto, but its key is not checked again.
                        opDto = opBll.SavePayment(opDto)
                        corporateAlertResponseObject.errorCode = "0"
                        corporateAlertResponseObject.errorMessage = "Success"
                        corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo
                    Else
                        corporateAlertResponseObject.errorCode = "1"
                        corporateAlertResponseObject.errorMessage = "Technical Reject"
                        corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo
                        corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
                        Return corporateAlertResponse
                    End If
                Else
                    corporateAlertResponseObject.errorCode = "1"
                    corporateAlertResponseObject.errorMessage = "Technical Reject"
                    corporateAlertResponseObject.domainReferenceNo = Alert.AlertSequenceNo
                    corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
                    Return corporateAlertResponse
                End If


            Next

            ' An empty alert list skips the loop and returns a response with all three fields
            ' still "". A Nothing list throws in For Each and ends in the catch block.
            corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
            Return corporateAlertResponse


        Catch ex As Exception

            ' Only the first failure is logged. The caller receives Technical Reject with the
            ' sequence number of the alert being processed.
            funclass.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")

            corporateAlertResponseObject.errorCode = "1"
            corporateAlertResponseObject.errorMessage = "Technical Reject"
            corporateAlertResponseObject.domainReferenceNo = crSeqNo
            corporateAlertResponse.GenericCorporateAlertResponse = corporateAlertResponseObject
            Return corporateAlertResponse
        End Try
    End Function

    ''' <summary>
    ''' This builds the financial-year label from the current month and the start month returned by
    ''' GetHON_FMONTH. A start month of 1 gives the four-digit calendar year. Otherwise the label
    ''' joins two two-digit years. For example, with a start month of 4, a current month of 2 and a
    ''' two-digit year of "30", the result is "29" + "30" = "2930". The numeric part loses any
    ''' leading zero, so a two-digit year of "07" in that case gives "6" + "07".
    ''' </summary>
    Private Function GetFinYear() As String
        Dim advbll As New OPAdvanceBLL
        Dim finyear As String = ""
        Try

            Dim date1 As DateTime

            date1 = DateTime.Now

            Dim lastyearshir As Integer
            lastyearshir = advbll.GetHON_FMONTH

            If lastyearshir = 1 Then
                finyear = date1.Year
            Else
                ' A month equal to the start month already belongs to the new financial year, so
                ' the label runs from this year to the next.
                If Convert.ToInt32(date1.Month) >= lastyearshir Then
                    finyear = date1.ToString("yy") + (Convert.ToInt64(date1.ToString("yy")) + 1).ToString()
                Else
                    finyear = (Convert.ToInt64(date1.ToString("yy")) - 1).ToString + date1.ToString("yy")
                End If
            End If

            Return finyear
        Catch ex As Exception
            Dim genfunc = New GenFunction()
            genfunc.AddToLogFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On any failure the label falls back to "", and the caller stores that value without
            ' checking it.
            Return ""
        End Try
    End Function

End Class

''' <summary>
''' The DataMember names contain spaces, so the wire keys (for example "Alert Sequence No") differ
''' from the property names. Clients must send the spaced names exactly. String members start as ""
''' when the object is created in code.
''' </summary>
<System.Runtime.Serialization.DataContract()> Public Class GenericCorporateAlertRequest
    <System.Runtime.Serialization.DataMember(Name:="Alert Sequence No")> Public Property AlertSequenceNo() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="BenefDetails2")> Public Property BenefDetails2() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Accountnumber")> Public Property Accountnumber() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="DebitCredit")> Public Property DebitCredit() As String = ""
    ''' <summary>
    ''' Amount is a Double. The handler rejects only 0 and copies the value straight into both the
    ''' cheque amount and the total advance amount.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Name:="Amount")> Public Property Amount() As Double
    <System.Runtime.Serialization.DataMember(Name:="Remitter Name")> Public Property RemitterName() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Remitter Account")> Public Property RemitterAccount() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Remitter Bank")> Public Property RemitterBank() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Remitter IFSC")> Public Property RemitterIFSC() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Cheque No")> Public Property ChequeNo() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="User Reference Number")> Public Property UserReferenceNumber() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Mnemonic Code")> Public Property MnemonicCode() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Transaction Description")> Public Property TransactionDescription() As String = ""
    <System.Runtime.Serialization.DataMember(Name:="Transaction Date")> Public Property TransactionDate() As String = ""

End Class

''' <summary>
''' This wrapper holds the batch of alerts, which the handler walks in list order.
''' </summary>
Public Class GenericCorporateAlert
    Public Property GenericCorporateAlertRequest() As List(Of GenericCorporateAlertRequest)
End Class

Public Class GenericCorporateAlertResponse

    ''' <summary>
    ''' This holds one result for the whole batch rather than one result per alert.
    ''' </summary>
    Public Property GenericCorporateAlertResponse() As GenericCorporateAlertResponseObject

End Class
Public Class GenericCorporateAlertResponseObject

    ''' <summary>
    ''' "0" is sent for success and for a duplicate, and "1" for every Technical Reject. The value
    ''' stays "" only when no alert was processed.
    ''' </summary>
    Public Property errorCode() As String = ""
    Public Property errorMessage() As String = ""
    ''' <summary>
    ''' This echoes the bank's Alert Sequence No for the alert the result refers to.
    ''' </summary>
    Public Property domainReferenceNo() As String = ""

End Class
Public Class GenericCorporateAlertObject

    Public Property GenericCorporateAlertRequest() As Object

End Class

End Namespace

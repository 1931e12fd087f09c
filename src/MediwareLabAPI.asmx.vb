' Exposes an ASMX web service through which a lab interface reads pending lab procedures, the
' procedure catalogue and lab outlets, and writes instrument results back. Each public web method
' first checks the user name and authorisation ID through CheckAuthorizationID, then calls
' LabResultBLL, and passes the returned DataTable to a private Generate method that maps each row
' onto a result class. Every result class inherits LabMasterClass, so each item carries Success
' and ReturnMessage. Errors are caught, logged through GenFunction and reported inside the
' response, for lists as an item with Success False, instead of being thrown to the caller.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core


''' <summary>
''' Marks the class as a SOAP web service under the given namespace, and only the methods tagged
''' WebMethod below are callable by clients; the nested classes are serialised as the response
''' shapes.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class MediwareLabAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' LAB Pending Procedure list Class
    ''' </summary>
    ''' <remarks>Master Class Inhereted for Return value Status</remarks>
    Public NotInheritable Class PendingLabProcedures
        Inherits LabMasterClass
        ''' <summary>
        ''' Sample, main test, sub test and bill serial are copied from the row without a DBNull
        ''' check, so a null in any of those columns makes the mapping throw and the call return a
        ''' failure item instead.
        ''' </summary>
        Public Property SampleNo() As String
        Public Property MainTestCode() As String
        Public Property SubTestCode() As String
        Public Property BillSerial() As String

        ''' <summary>
        ''' Patient fields from here down are null-tolerant: a DBNull column becomes an empty string
        ''' or, for the three age parts, zero.
        ''' </summary>
        Public Property PatientNo() As String
        Public Property PatientName() As String
        Public Property Gender() As String
        ''' <summary>
        ''' Ages are split into day, month and year parts, each filled by Val from its own column,
        ''' so "12" gives 12 and a null gives 0.
        ''' </summary>
        Public Property DayAge() As Integer
        Public Property MonthAge() As Integer
        Public Property YearAge() As Integer
        Public Property Repeat() As String
        Public Property Processed() As String

        ''' <summary>
        ''' When their columns are null, HL7Update falls back to "N" and SerialNo to "001" rather
        ''' than to an empty string, so callers always get a value in these two.
        ''' </summary>
        Public Property DeviceName() As String
        Public Property InstanceName() As String
        Public Property HL7Update() As String
        Public Property SampleTypeCode() As String
        Public Property SerialNo() As String
        ''' <summary>
        ''' Taken from SMD_INSDATE with no null check, so a row without an insert date fails the
        ''' whole list.
        ''' </summary>
        Public Property SampleInsertDate() As DateTime
    End Class
    ''' <summary>
    ''' Class Properties For Generate Lab Procedure List
    ''' </summary>
    ''' <remarks>Master Class inheriting for Return value of status</remarks>
    Public NotInheritable Class LabProcedureList
        Inherits LabMasterClass
        ''' <summary>
        ''' Code, description, alias and group are read without DBNull checks and must be present in
        ''' every row.
        ''' </summary>
        Public Property ProcedureCode() As String
        Public Property ProcedureDescription() As String
        Public Property ProcedureAlias() As String
        Public Property ProcedureGroup() As String
        ''' <summary>
        ''' Amount and rate are Double, while cost, order, minimum and maximum rate are strings that
        ''' receive the text of a Val result, so a cost column of "12.5" arrives as "12.5" and a
        ''' null one as "0".
        ''' </summary>
        Public Property ProcedureAmount() As Double
        Public Property ProcedureRate() As Double
        Public Property ProcedureRateBased() As String
        Public Property ProcedureCost() As String
        Public Property ProcedureCostBased() As String
        Public Property NormalValueType() As String
        Public Property ReportType() As String
        Public Property ClinicalProcedure() As String
        Public Property ISHL7() As String
        Public Property OutletCode() As String
        Public Property InBillingScreen() As String
        Public Property COutletCode() As String
        Public Property Status() As String
        Public Property ProcedureOrder() As String
        Public Property ProcedureDedCons() As String
        Public Property ProcedureCPTCode() As String
        Public Property ISResultEntry() As String
        Public Property ProcedureMinRate() As String
        Public Property ProcedureMaximumRate() As String
        Public Property IsHour() As String
        Public Property Equipment() As String
        Public Property ProcedureMinhour() As String
        Public Property IsNurseProcedure() As String
        Public Property IsOutsideTest() As String
        Public Property Interpretation() As String
        Public Property IsGroup() As String
    End Class

    ''' <summary>
    ''' Class Properties For Generate Lab Outlet List
    ''' </summary>
    ''' <remarks>Master Class inheriting for Return value of the Status</remarks>
    Public NotInheritable Class LabOutletClas
        Inherits LabMasterClass
        ''' <summary>
        ''' All four outlet fields are mapped from MH_CODE, MHC_DESC, LABOUTLET and OUC_DESC with no
        ''' null handling.
        ''' </summary>
        Public Property LabOutletCode() As String
        Public Property LabOutletName() As String
        Public Property HospitalCode() As String
        Public Property HospitalName() As String
    End Class
    ''' <summary>
    ''' Mater Class for Return Message Handling 
    ''' </summary>
    Public Class LabMasterClass
        ''' <summary>
        ''' Set True on every mapped data item and False on the single item built in a catch block,
        ''' so callers test this before reading the data fields.
        ''' </summary>
        Public Property Success() As Boolean
        ''' <summary>
        ''' Holds "Success" on mapped items, "Failure" when the update call returns False, or the
        ''' exception text on errors.
        ''' </summary>
        Public Property ReturnMessage() As String
        ''' <summary>
        ''' In this class, only the pending-procedure mapping fills this, from IFC_MHCODE, falling
        ''' back to an empty string.
        ''' </summary>
        Public Property MultiHospitalCode() As String
    End Class
    ''' <summary>
    ''' Return the List of Pending Procedures
    ''' </summary>
    ''' <param name="UserName">User Name</param>
    ''' <param name="AuthorisationID">Authorization id Genereted </param>
    ''' <param name="SampleDate">Sample Date</param>
    ''' <param name="HospitalCode">Hospital Code</param>
    <WebMethod()>
    Public Function GetPendingLabProcedures(ByVal UserName As String, ByVal AuthorisationID As String, ByVal SampleDate As String, ByVal HospitalCode As String) As List(Of PendingLabProcedures)
        ' Created before the Try so the catch block can log through it.
        Dim _Genf As New GenFunction
        Try
            ' CheckAuthorizationID also returns False when its own lookup fails, so a data error
            ' there reaches the caller as this same message.
            If CheckAuthorizationID(UserName, AuthorisationID) = False Then Throw New Exception("Invalid Authorisation ID.")
            ' Nothing is checked separately before the Trim call so that a missing code gives this
            ' message and not a null reference error.
            If IsNothing(HospitalCode) Then Throw New Exception("Hospital Code Cannot be Null.")
            If HospitalCode.Trim.Length = 0 Then Throw New Exception("Invalid Hospital Code.")
            'Check COnfigured OUtlet
            Dim _DtPendingProcedures As New DataTable()
            Dim _Outlet As String = ""
            Dim _DtOutlets As DataTable
            ' An empty outlet filter is passed, so the lookup is driven by the hospital code
            ' alone.
            _DtOutlets = New LabResultBLL().GetLabOutletList("", HospitalCode)
            ' Only the first outlet row is used; when the hospital has no outlet row, the empty
            ' string stays in _Outlet and is passed to the pending query as is.
            If Not IsNothing(_DtOutlets) AndAlso _DtOutlets.Rows.Count > 0 Then
                _Outlet = _DtOutlets.Rows(0)("LABOUTLET")
            End If
            Dim DDate As Date
            ' Expected format is day first with a 12-hour clock and an AM/PM marker. A date left
            ' at its default value after the conversion is rejected.
            _Genf.ConvertToDate(SampleDate, DDate, "dd/MM/yyyy hh:mm:ss tt")
            ' MinValue is the default of the local, so this also catches a conversion that left
            ' the date unassigned.
            If DDate = Date.MinValue Then Throw New Exception("Invalid Sample Date.")
            ' The pending rows are selected by the parsed sample date together with the outlet
            ' found above.
            _DtPendingProcedures = New LabResultBLL().GetPendingLabProceduresForInterface(DDate, _Outlet)
            Return GeneratePendingProcdureList(_DtPendingProcedures)

        Catch ex As Exception
            ' The log entry joins the method name, the exception message and the raw request URL,
            ' which needs a live HTTP request context.
            _Genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The failure is returned as a list of one otherwise empty item, keeping the response
            ' type the same as on success.
            Dim _PPendingList As New List(Of PendingLabProcedures)
            Dim PendingPro As New PendingLabProcedures
            PendingPro.Success = False
            PendingPro.ReturnMessage = ex.Message
            _PPendingList.Add(PendingPro)
            Return _PPendingList
        End Try
    End Function

    ''' <summary>
    ''' Generate Pending Procedure list
    ''' </summary>
    Private Function GeneratePendingProcdureList(DtPendingProcedures As DataTable) As List(Of PendingLabProcedures)
        ' Called only after authorisation, with the table from
        ' GetPendingLabProceduresForInterface.
        Dim _genf As New GenFunction
        Dim _labList As New List(Of PendingLabProcedures)
        Try
            ' A Nothing table and an empty table are told apart by their messages, but both end as
            ' one failure item.
            If IsNothing(DtPendingProcedures) Then Throw New Exception("Error In Fetching Data.")
            If DtPendingProcedures.Rows.Count = 0 Then Throw New Exception("No Data found.")
            For Each row As DataRow In DtPendingProcedures.Rows
                Dim Labpending As New PendingLabProcedures
                With Labpending
                    ' These four plain assignments rely on VB conversion from the row's object
                    ' value to String; a DBNull there throws and sends control to the catch block.
                    .SampleNo = row("SMC_SLNO")
                    .MainTestCode = row("PD_CODE")
                    .SubTestCode = row("TSC_PDCODESUB")
                    .BillSerial = row("BMC_SLNO")
                    If IsDBNull(row("PT_NO")) = False Then
                        .PatientNo = row("PT_NO")
                    Else
                        .PatientNo = ""
                    End If

                    If IsDBNull(row("PTC_PTNAME")) = False Then
                        .PatientName = row("PTC_PTNAME")
                    Else
                        .PatientName = ""
                    End If

                    If IsDBNull(row("PTC_SEX")) = False Then
                        .Gender = row("PTC_SEX")
                    Else
                        .Gender = ""
                    End If

                    If IsDBNull(row("PTN_DAYAGE")) = False Then
                        ' Val reads the leading number of the column text, so "25" gives 25, and
                        ' the Double result is converted to the Integer property.
                        .DayAge = Val(row("PTN_DAYAGE"))
                    Else
                        .DayAge = 0
                    End If

                    If IsDBNull(row("PTN_MONTHAGE")) = False Then
                        .MonthAge = Val(row("PTN_MONTHAGE"))
                    Else
                        .MonthAge = 0
                    End If

                    If IsDBNull(row("PTN_YEARAGE")) = False Then
                        .YearAge = Val(row("PTN_YEARAGE"))
                    Else
                        .YearAge = 0
                    End If

                    If IsDBNull(row("PTC_REPEAT")) = False Then
                        .Repeat = row("PTC_REPEAT")
                    Else
                        .Repeat = ""
                    End If

                    If IsDBNull(row("PTC_PROCESSED")) = False Then
                        .Processed = row("PTC_PROCESSED")
                    Else
                        .Processed = ""
                    End If

                    If IsDBNull(row("DEVICENAME")) = False Then
                        .DeviceName = row("DEVICENAME")
                    Else
                        .DeviceName = ""
                    End If

                    If IsDBNull(row("INSTANCENAME")) = False Then
                        .InstanceName = row("INSTANCENAME")
                    Else
                        .InstanceName = ""
                    End If

                    If IsDBNull(row("BMC_HL7UPDATE")) = False Then
                        .HL7Update = row("BMC_HL7UPDATE")
                    Else
                        .HL7Update = "N"
                    End If

                    If IsDBNull(row("SM_CODE")) = False Then
                        .SampleTypeCode = row("SM_CODE")
                    Else
                        .SampleTypeCode = ""
                    End If

                    If IsDBNull(row("IFC_MHCODE")) = False Then
                        ' MultiHospitalCode comes from the base class, so it travels on the same
                        ' item as the procedure data.
                        .MultiHospitalCode = row("IFC_MHCODE")
                    Else
                        .MultiHospitalCode = ""
                    End If

                    ' BMC_CNT feeds SerialNo, the value UpdateLabResult later expects back.
                    If IsDBNull(row("BMC_CNT")) = False Then
                        .SerialNo = row("BMC_CNT")
                    Else
                        .SerialNo = "001"
                    End If

                    .SampleInsertDate = row("SMD_INSDATE")
                    ' Each mapped item is flagged as a success on its own, so a list returned from
                    ' here without error has Success True on every item.
                    .Success = True
                    .ReturnMessage = "Success"
                End With
                ' Rows already added are discarded if a later row fails, so a failure returns
                ' only one item with Success set to False.
                _labList.Add(Labpending)
            Next
            Return _labList
        Catch ex As Exception
            _genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The list is emptied first so that the caller sees only the failure item.
            _labList.Clear()
            Dim LabPendingPro As New PendingLabProcedures()
            LabPendingPro.Success = False
            LabPendingPro.ReturnMessage = ex.Message
            _labList.Add(LabPendingPro)
            Return _labList
        End Try
    End Function

    ''' <summary>
    ''' Update Lab Result calls the GenerateLabResult Property and Returns the resutl.
    ''' </summary>
    ''' <param name="EquipmentID">Equipment Code</param>
    ''' <param name="PortNo">Port Number</param>
    ''' <param name="SampleNo">Sample Number</param>
    ''' <param name="SubTestCode">Sub test code</param>
    ''' <param name="CharacterResult">Character Result</param>
    ''' <param name="NumericResult">Numeric Result</param>
    ''' <param name="SerialNo">Serial No</param>
    ''' <param name="BillSerial">Bill Serial</param>
    ''' <param name="MainTestCode">Main test code</param>
    ''' <returns>Lab Result</returns>
    <WebMethod()>
    Public Function UpdateLabResult(ByVal UserName As String, ByVal AuthorizationID As String, ByVal EquipmentID As String,
                                    ByVal PortNo As String, ByVal SampleNo As String, ByVal SubTestCode As String, ByVal CharacterResult As String,
                                    ByVal NumericResult As Double, ByVal SerialNo As String, ByVal BillSerial As String, ByVal MainTestCode As String) As LabMasterClass
        ' The same status object is returned on every validation failure, with the message of the
        ' first check that failed.
        Dim _Genf As New GenFunction
        Dim _StatusLabResult As New LabMasterClass
        Try
            ' Authorisation is checked before any field so an unauthorised call never reaches the
            ' input checks or the update.
            If CheckAuthorizationID(UserName, AuthorizationID) = False Then Throw New Exception("Invalid Authorisation ID.")

            ' OrElse stops before Trim when the value is Nothing, so each check is safe on null;
            ' the trimmed length is used only for checking and the untrimmed value is what gets
            ' passed on.
            If IsNothing(EquipmentID) = True OrElse EquipmentID.Trim.Length = 0 Then Throw New Exception("Invalid Equipment Code.")
            ' With leading and trailing spaces ignored, " AB12 " passes as four characters, but
            ' the spaced value is still sent to the update.
            If EquipmentID.Trim.Length > 4 Then Throw New Exception("Equipment Code Length Exceeds 4 Characters.")
            If IsNothing(PortNo) = True OrElse PortNo.Trim.Length = 0 Then Throw New Exception("Invalid Port Number.")
            If IsNothing(SampleNo) = True OrElse SampleNo.Trim.Length = 0 Then Throw New Exception("Invalid Sample Number.")
            If IsNothing(SubTestCode) = True OrElse SubTestCode.Trim.Length = 0 Then Throw New Exception("Invalid Sub Test.")
            ' Only Nothing is rejected here, so an empty character result is accepted, while
            ' NumericResult is not checked at all.
            If IsNothing(CharacterResult) Then Throw New Exception("Invalid Character Result.")
            If IsNothing(SerialNo) = True OrElse SerialNo.Trim.Length = 0 Then Throw New Exception("Invalid Serial Number.")
            If IsNothing(BillSerial) = True OrElse BillSerial.Trim.Length = 0 Then Throw New Exception("Invalid Bill Serial Number.")
            If IsNothing(MainTestCode) = True OrElse MainTestCode.Trim.Length = 0 Then Throw New Exception("Invalid Main Test.")
            ' Any failure inside GenerateLabResult is already turned into a status object there,
            ' so this return never throws for an update error.
            Return GenerateLabResult(EquipmentID, PortNo, SampleNo, SubTestCode, CharacterResult, NumericResult, SerialNo, BillSerial, MainTestCode)
        Catch ex As Exception
            _Genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _StatusLabResult.Success = False
            _StatusLabResult.ReturnMessage = ex.Message
            Return _StatusLabResult
        End Try
    End Function
    ''' <summary>
    ''' Generate Lab Result Calls the Domain Layer To Update the Lab Result
    ''' </summary>
    ''' <param name="EquipmentID">Equipment Code</param>
    ''' <param name="PortNo">Port Number</param>
    ''' <param name="SampleNo">Sample Number</param>
    ''' <param name="SubTestCode">Sub Test Code</param>
    ''' <param name="CharacterResult">Char Result</param>
    ''' <param name="NumericResult">Numeric Result</param>
    ''' <param name="SerialNo">Serial No</param>
    ''' <param name="BillNo">Bill No</param>
    ''' <param name="MainTestCode">Main test Code</param>
    ''' <returns>Lab Lesult</returns>
    Private Function GenerateLabResult(ByVal EquipmentID As String, _
                                    ByVal PortNo As String, _
                                    ByVal SampleNo As String, _
                                    ByVal SubTestCode As String, _
                                    ByVal CharacterResult As String, _
                                    ByVal NumericResult As Double, _
                                    ByVal SerialNo As String, _
                                    ByVal BillNo As String, _
                                    ByVal MainTestCode As String) As LabMasterClass

        ' The parameters are copied onto a LabResultUpdation object and handed to the domain layer
        ' in a single call.
        Dim _Genf As New GenFunction
        Dim _StatusLabResult As New LabMasterClass
        Dim _LabResultUpdation As New LabResultUpdation
        Dim ResultFromCore As Boolean
        Try
            With _LabResultUpdation
                .EquipmentID = EquipmentID
                .PortNo = PortNo
                .SampleNo = SampleNo
                .SubTestCode = SubTestCode
                .CharacterResult = CharacterResult
                .NumericResult = NumericResult
                .SerialNo = SerialNo
                ' The public BillSerial parameter arrives here as BillNo and is stored under that
                ' name.
                .BillNo = BillNo
                .MainTestCode = MainTestCode
            End With
            'Call Domain Class

            ResultFromCore = New LabResultBLL().UpdateLabResultFromInterface(_LabResultUpdation)
            ' A False return from the domain layer gives the fixed message "Failure" with no
            ' further detail, while an exception gives its own message.
            If ResultFromCore = True Then
                _StatusLabResult.Success = True
                _StatusLabResult.ReturnMessage = "Success"
            Else
                _StatusLabResult.Success = False
                _StatusLabResult.ReturnMessage = "Failure"
            End If
            Return _StatusLabResult
        Catch ex As Exception
            ' Logged here under this method's name, so an update error is logged once and then
            ' returned as a status object instead of being rethrown.
            _Genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            _StatusLabResult.Success = False
            _StatusLabResult.ReturnMessage = ex.Message
            Return _StatusLabResult
        End Try
    End Function
    ''' <summary>
    ''' Get Lab Procedures
    ''' </summary>
    ''' <param name="UserName">User Name</param>
    ''' <param name="AuthorisationID">Auth id</param>
    ''' <param name="ProcedureCode">Procedure Code</param>
    ''' <returns>List of Lab Procedure</returns>
    <WebMethod()>
    Public Function GetLabProcedureList(ByVal UserName As String, ByVal AuthorisationID As String, ByVal ProcedureCode As String) As List(Of LabProcedureList)
        ' Unlike the pending query, no input other than the authorisation is checked, and
        ' ProcedureCode goes to the domain layer as received, including Nothing.
        Dim _Genf As New GenFunction
        Try
            If CheckAuthorizationID(UserName, AuthorisationID) = False Then Throw New Exception("Invalid Authorisation ID.")
            Dim _dtProcedureList As New DataTable()
            ' The DataTable created above is replaced by this result, so only the table from the
            ' domain layer is mapped.
            _dtProcedureList = New LabResultBLL().GetLabProcedureListForInterface(ProcedureCode)
            Return GenerateProcdureList(_dtProcedureList)
        Catch ex As Exception
            _Genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The failure is returned as a list of one item so the response keeps the same type as
            ' the success case.
            Dim _LList As New List(Of LabProcedureList)
            Dim _LabList As New LabProcedureList
            _LabList.Success = False
            _LabList.ReturnMessage = ex.Message
            _LList.Add(_LabList)
            Return _LList
        End Try
    End Function

    ''' <summary>
    ''' Get The List of Lab Outlet
    ''' </summary>
    ''' <param name="UserName">User Name</param>
    ''' <param name="AuthorisationID">Authorisation Id</param>
    ''' <param name="LabOutlet">Lab Outlet</param>
    ''' <param name="HospitalCode">Hospital Code</param>
    ''' <returns>List of Lab Outlets</returns>
    <WebMethod()>
    Public Function GetLabOutletList(ByVal UserName As String, ByVal AuthorisationID As String, ByVal LabOutlet As String, ByVal HospitalCode As String) As List(Of LabOutletClas)
        ' Neither LabOutlet nor HospitalCode is validated here; both go to the same domain lookup
        ' that GetPendingLabProcedures calls with an empty outlet.
        Dim _Genf As New GenFunction
        Try
            If CheckAuthorizationID(UserName, AuthorisationID) = False Then Throw New Exception("Invalid Authorisation ID.")
            Dim _DtLabOutletList As New DataTable
            _DtLabOutletList = New LabResultBLL().GetLabOutletList(LabOutlet, HospitalCode)
            Return GenerateLabOutletList(_DtLabOutletList)
        Catch ex As Exception
            _Genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' On failure a single LabOutletClas carries Success False and the message.
            Dim _LList As New List(Of LabOutletClas)
            Dim _LabOutlet As New LabOutletClas
            _LabOutlet.Success = False
            _LabOutlet.ReturnMessage = ex.Message
            _LList.Add(_LabOutlet)
            Return _LList
        End Try

    End Function

    ''' <summary>
    ''' Generate Lab outlet List
    ''' </summary>
    ''' <param name="_DtOutletList">Outlet List</param>
    ''' <returns>Lab Outlet List</returns>
    Private Function GenerateLabOutletList(_DtOutletList As DataTable) As List(Of LabOutletClas)
        ' The outlet table is mapped one row per item; every column read here must be non-null for
        ' the row to map.
        Dim _genf As New GenFunction
        Dim _LabOutletList As New List(Of LabOutletClas)
        Try
            If IsNothing(_DtOutletList) Then Throw New Exception("Error In Fetching Data.")
            If _DtOutletList.Rows.Count = 0 Then Throw New Exception("No Data found.")
            For Each row As DataRow In _DtOutletList.Rows
                Dim _Loutlet As New LabOutletClas()
                With _Loutlet
                    ' These assignments convert the row values to String without DBNull checks, so
                    ' a null hospital or outlet column throws into the catch block.
                    .HospitalCode = row("MH_CODE")
                    .HospitalName = row("MHC_DESC")
                    .LabOutletCode = row("LABOUTLET")
                    .LabOutletName = row("OUC_DESC")
                    .Success = True
                    .ReturnMessage = "Success"
                End With
                _LabOutletList.Add(_Loutlet)
            Next
            Return _LabOutletList
        Catch ex As Exception
            _genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' This catch does not clear the list, so if a later row fails, items already mapped
            ' stay ahead of the failure item, e.g. two good outlets then one with Success False.
            Dim _Outlet As New LabOutletClas
            _Outlet.Success = False
            _Outlet.ReturnMessage = ex.Message
            _LabOutletList.Add(_Outlet)
            Return _LabOutletList
        End Try
    End Function
    ''' <summary>
    ''' Generate Procedure List
    ''' </summary>
    ''' <param name="DtProcedures">LabProcedures</param>
    ''' <returns>List - generics</returns>
    Private Function GenerateProcdureList(DtProcedures As DataTable) As List(Of LabProcedureList)
        ' Maps the procedure catalogue rows in the same way as the pending list: required columns
        ' are read directly and optional ones fall back to defaults.
        Dim _genf As New GenFunction
        Dim _labList As New List(Of LabProcedureList)
        Try
            If IsNothing(DtProcedures) Then Throw New Exception("Error In Fetching Data.")
            If DtProcedures.Rows.Count = 0 Then Throw New Exception("No Data found.")
            For Each row As DataRow In DtProcedures.Rows
                Dim Labpro As New LabProcedureList
                With Labpro
                    .ProcedureCode = row("PD_CODE")
                    .ProcedureDescription = row("PDC_DESC")
                    .ProcedureAlias = row("PDC_ALIAS")
                    .ProcedureGroup = row("PG_CODE")

                    ' Val parses the leading number of the column text, so "150" gives 150.0 and a
                    ' null gives 0.0.
                    If IsDBNull(row("PDN_AMOUNT")) = False Then
                        .ProcedureAmount = Val(row("PDN_AMOUNT"))
                    Else
                        .ProcedureAmount = 0.0
                    End If

                    If IsDBNull(row("PDN_RATE")) = False Then
                        .ProcedureRate = Val(row("PDN_RATE"))
                    Else
                        .ProcedureRate = 0.0
                    End If

                    If IsDBNull(row("PDN_COST")) = False Then
                        ' Val returns a Double, which is stored as text in the string property, so
                        ' a cost of 75 becomes "75".
                        .ProcedureCost = Val(row("PDN_COST"))
                    Else
                        .ProcedureCost = 0
                    End If

                    If IsDBNull(row("PDC_NORMTYPE")) = False Then
                        .NormalValueType = row("PDC_NORMTYPE")
                    Else
                        .NormalValueType = ""
                    End If

                    If IsDBNull(row("PDC_REPTYPE")) = False Then
                        .ReportType = row("PDC_REPTYPE")
                    Else
                        .ReportType = ""
                    End If

                    If IsDBNull(row("CLINICALPROCCODE")) = False Then
                        .ClinicalProcedure = row("CLINICALPROCCODE")
                    Else
                        .ClinicalProcedure = ""
                    End If

                    If IsDBNull(row("PRD_HL7")) = False Then
                        .ISHL7 = row("PRD_HL7")
                    Else
                        .ISHL7 = ""
                    End If

                    If IsDBNull(row("OU_CODE")) = False Then
                        .OutletCode = row("OU_CODE")
                    Else
                        .OutletCode = ""
                    End If

                    If IsDBNull(row("PDC_REQINBILLSCRN")) = False Then
                        .InBillingScreen = row("PDC_REQINBILLSCRN")
                    Else
                        .InBillingScreen = ""
                    End If

                    If IsDBNull(row("COUCODE")) = False Then
                        .COutletCode = row("COUCODE")
                    Else
                        .COutletCode = ""
                    End If

                    ' Status and, further down, PDC_DEDCONS are read without a null check, so a
                    ' null in either makes the list fail.
                    .Status = row("PDC_STATUS")

                    If IsDBNull(row("PDN_ORDER")) = False Then
                        ' Order is numeric text: a column value "3" arrives as "3", and a null one
                        ' as "0".
                        .ProcedureOrder = Val(row("PDN_ORDER"))
                    Else
                        .ProcedureOrder = 0
                    End If

                    .ProcedureDedCons = row("PDC_DEDCONS")

                    If IsDBNull(row("CPT_CODE")) = False Then
                        .ProcedureCPTCode = row("CPT_CODE")
                    Else
                        .ProcedureCPTCode = ""
                    End If

                    If IsDBNull(row("PDC_RESULTENTRY")) = False Then
                        .ISResultEntry = row("PDC_RESULTENTRY")
                    Else
                        .ISResultEntry = ""
                    End If

                    ' Minimum and maximum rate follow the same Val-then-text path as cost, each
                    ' defaulting to "0".
                    If IsDBNull(row("PDN_MINIMUMRATE")) = False Then
                        .ProcedureMinRate = Val(row("PDN_MINIMUMRATE"))
                    Else
                        .ProcedureMinRate = 0
                    End If

                    If IsDBNull(row("PDN_MAXIMUMRATE")) = False Then
                        .ProcedureMaximumRate = Val(row("PDN_MAXIMUMRATE"))
                    Else
                        .ProcedureMaximumRate = 0
                    End If

                    If IsDBNull(row("PDC_HOUR")) = False Then
                        .IsHour = row("PDC_HOUR")
                    Else
                        .IsHour = ""
                    End If

                    If IsDBNull(row("EQUIPMENT")) = False Then
                        .Equipment = row("EQUIPMENT")
                    Else
                        .Equipment = ""
                    End If

                    If IsDBNull(row("PDC_MINHOUR")) = False Then
                        .ProcedureMinhour = row("PDC_MINHOUR")
                    Else
                        .ProcedureMinhour = ""
                    End If

                    If IsDBNull(row("PDC_NURSPROCEDURE")) = False Then
                        .IsNurseProcedure = row("PDC_NURSPROCEDURE")
                    Else
                        .IsNurseProcedure = ""
                    End If

                    If IsDBNull(row("PDC_INTERPRETATION")) = False Then
                        .Interpretation = row("PDC_INTERPRETATION")
                    Else
                        .Interpretation = ""
                    End If

                    If IsDBNull(row("PDC_GROUP")) = False Then
                        .IsGroup = row("PDC_GROUP")
                    Else
                        .IsGroup = ""
                    End If

                    ' Reached only when every column read above succeeded for this row.
                    .Success = True
                    .ReturnMessage = "Success"
                End With
                _labList.Add(Labpro)
            Next
            Return _labList
        Catch ex As Exception
            _genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' The partly filled list is cleared so the failure item is the only one returned.
            _labList.Clear()
            Dim LabPro As New LabProcedureList()
            LabPro.Success = False
            LabPro.ReturnMessage = ex.Message
            _labList.Add(LabPro)
            Return _labList
        End Try
    End Function

    ''' <summary>
    ''' Check The Authorization id For the Request
    ''' </summary>
    ''' <param name="UserName">User Name</param>
    ''' <param name="gAuthorizationID">Authorization id</param>
    Private Function CheckAuthorizationID(ByVal UserName As String, ByVal gAuthorizationID As String) As Boolean
        ' Returns True only for a positive result from AuthenticateUser, and False for anything
        ' else including errors.
        Dim _Genf As New GenFunction
        Try
            Dim _value As Object
            ' The result is held as Object and compared to numbers below through late binding, so
            ' a value that cannot be read as a number throws and ends in the catch as False.
            _value = New LabResultBLL().AuthenticateUser(UserName, gAuthorizationID)
            ' A Nothing result is treated as a data error and, through the catch, as a failed
            ' authorisation.
            If IsNothing(_value) Then Throw New Exception("Error In Fetching Data")
            ' Zero or a negative count means no match; both 1 and any larger value are accepted,
            ' so 3 returns True just as 1 does.
            If _value <= 0 Then
                Return False
            ElseIf _value = 1 Then
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            _Genf.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl, ex, "", "")
            ' Errors are logged and turned into False, so callers cannot tell a lookup error from
            ' a rejected ID.
            Return False
        End Try

    End Function

End Class

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.Script.Services
Imports System.Xml.Serialization
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Configuration

''' <summary>
''' Exposes an ASMX web service that, after a GenFunction authentication check, routes named
''' requests to lookups of a patient's outpatient visits and returns the results as JSON strings.
''' DataService is the single dispatch entry: it validates the authentication id, then passes PtNo
''' and MhCode to one of two public helpers that query MHTreatmentSummaryBLL. Each helper builds DTO
''' lists from DataTable rows and serializes them with JavaScriptSerializer. Failures are logged
''' through GenFunction.AddToLogFile rather than raised to the caller.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ScriptService()> _
Public Class PatientService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Callers distinguish outcomes by the returned string: Nothing for a rejected id, "Invalid
    ''' Service" for an unknown name, "" after a logged exception, otherwise the helper's JSON or
    ''' its own empty result.
    ''' </summary>
    <WebMethod()> _
    <ScriptMethod(ResponseFormat:=ResponseFormat.Json)> _
    Public Function DataService(ByVal sAuthenticationId As String, ByVal ServiceName As String, ByVal PtNo As String, ByVal MhCode As String) As String
        Dim ObjServerSync As New GenFunction
        Try
            If ObjServerSync.IsServiceAuthenticationId(sAuthenticationId) Then
                ' Service names are matched exactly and case-sensitively, so
                ' "emr-GetMHOPPatientDataExist" falls through to Case Else.
                Select Case ServiceName
                    Case "EMR-GetMHOPPatientDataExist"
                        Return EMR_GetMHOPPatientDataExist(PtNo, MhCode)
                    Case "EMR-GetMHOPPatientConsultList"
                        Return EMR_GetMHOPPatientConsultList(PtNo, MhCode)
                    Case Else
                        Return "Invalid Service"
                End Select
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ObjServerSync.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-element JSON array describing the hospital for MhCode when the patient has any
    ''' visits, "" when there are none, and Nothing on an exception.
    ''' </summary>
    Public Function EMR_GetMHOPPatientDataExist(ByVal PtNo As String, ByVal MhCode As String) As String
        Dim ObjServerSync As New GenFunction
        Dim ClinicalUser As String
        Try
            Try
                ClinicalUser = ConfigurationManager.AppSettings("ClinicalUser").ToString() + "."
            Catch ex As Exception
                ClinicalUser = "Clinical."
            End Try
            Dim DbFun As New ClassDbFunctions
            Dim rObj As New HospWebServiceDto
            Dim rlist As New List(Of HospWebServiceDto)
            Dim Dt_List As New DataTable
            Dim Ds_List, Ds_Reply As New DataSet
            Dim sSql As String = ""
            Dim objData As New MHTreatmentSummaryBLL
            Dim dtPatient As New DataTable
            Dt_List = objData.GetHospitalUrl(MhCode)
            ' Each row overwrites the same rObj, so only the last row's hospital is kept; with no
            ' rows the hospital fields stay unset.
            For Each dr As DataRow In Dt_List.Rows
                rObj.MhCode = dr("mhcode")
                rObj.HospName = dr("hocname")
                rObj.ServiceUrl = "http://" & dr("hosUrl") & "/PatientService.asmx/DataService"
            Next
            rObj.PatinetId = PtNo
            ' An empty MhCode is passed here, unlike the consult list, which filters by MhCode.
            dtPatient = objData.GetOpVisits(rObj.PatinetId, "", "")
            If dtPatient.Rows.Count > 0 Then
                rlist.Add(rObj)
                Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer
                Return jss.Serialize(rlist)
            Else
                Return ""
            End If
        Catch ex As Exception
            ObjServerSync.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try
    End Function

    Public Function EMR_GetMHOPPatientConsultList(ByVal PtNo As String, ByVal MhCode As String) As String
        Dim ObjServerSync As New GenFunction
        Try
            Dim DbFun As New ClassDbFunctions
            Dim Dt_List As New DataTable
            Dim sSql As String = ""
            Dim Ds_List As New DataSet
            Dim objData As New MHTreatmentSummaryBLL
            Dim ClinicalUser As String
            Try
                ClinicalUser = ConfigurationManager.AppSettings("ClinicalUser").ToString() + "."
            Catch ex As Exception
                ClinicalUser = "Clinical."
            End Try
            Dim i As Long = 0
            ' Rows are read positionally, so each visit's previous date depends on the order
            ' GetOpVisits returns.
            Dt_List = objData.GetOpVisits(PtNo, MhCode, "")
            Dim rlist As New List(Of PtWebServiceDto)
            If Dt_List.Rows.Count > 0 Then
                For Each dr As DataRow In Dt_List.Rows
                    Dim rObj As New PtWebServiceDto
                    ' Every column is guarded against DBNull, so a null column leaves that DTO
                    ' property at its default instead of throwing.
                    If Not IsDBNull(dr("PtNo")) Then
                        rObj.PatinetId = dr("PtNo")
                    End If
                    If Not IsDBNull(dr("OpnKey")) Then
                        rObj.OpnKey = dr("OpnKey")
                    End If
                    If Not IsDBNull(dr("VisitDate")) Then
                        rObj.VisitDate = dr("VisitDate")
                        Dim JsDt As String = dr("VisitDate").ToString
                        ' Reorders day/month/year into year-month-day and pads the month to two
                        ' digits, e.g. "05/3/2020" becomes "2020-03-05".
                        rObj.JSVisitDate = JsDt.Split("/")(2) & "-" & Format(Val(JsDt.Split("/")(1)), "0#") & "-" & JsDt.Split("/")(0)
                        ' i tracks the current row index, so a row other than the last takes the
                        ' following row's VisitDate as PrevVisitDate; the last row leaves it
                        ' unset.
                        If i = Dt_List.Rows.Count Then
                            rObj.PrevVisitDate = Dt_List.Rows(i)("VisitDate")
                        ElseIf i < Dt_List.Rows.Count - 1 Then
                            rObj.PrevVisitDate = Dt_List.Rows(i + 1)("VisitDate")
                        End If
                    End If

                    If Not IsDBNull(dr("VisitSlNo")) Then
                        rObj.VisitKey = dr("VisitSlNo")
                    End If
                    If Not IsDBNull(dr("MhCode")) Then
                        rObj.MhCode = dr("MhCode")
                    End If
                    If Not IsDBNull(dr("HospName")) Then
                        rObj.HosDesc = dr("HospName")
                    End If
                    If Not IsDBNull(dr("DoCode")) Then
                        rObj.DoCode = dr("DoCode")
                    End If
                    If Not IsDBNull(dr("SalutAlieas")) Then
                        rObj.DocName = dr("SalutAlieas")
                    End If
                    If Not IsDBNull(dr("Doctor")) Then
                        ' When SalutAlieas is null, DocName is Nothing and the result is the
                        ' doctor name with a leading space.
                        rObj.DocName = rObj.DocName + " " & dr("Doctor")
                    End If
                    If Not IsDBNull(dr("HospIp")) Then
                        rObj.HospIp = "http://" & dr("HospIp")
                    End If
                    rlist.Add(rObj)
                    ' Must be incremented for every row so it stays aligned with the current row
                    ' index used for PrevVisitDate.
                    i = i + 1
                Next
            End If
            ' With no visits this serializes an empty list as "[]", which differs from the ""
            ' returned by EMR_GetMHOPPatientDataExist.
            Dim jss As New System.Web.Script.Serialization.JavaScriptSerializer
            Return jss.Serialize(rlist)
        Catch ex As Exception
            ObjServerSync.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            Return Nothing
        End Try
    End Function

End Class
''' <summary>
''' Plain class with public id and name fields and no behaviour.
''' </summary>
Public Class TestObj
    Public id As Int64
    Public name As String
End Class

' DischargeRequestList serves both as a query and as one result row. As a query it holds a
' hospital code, admit and discharge date ranges, a patient ID and paging values. As a row it
' holds the per-patient fields. DischargeRequestListWrap gathers the rows, and
' DischargeRequestListResponse returns them in the success/apiVersion/data/errorinfo envelope with
' paging values.
Imports Microsoft.VisualBasic

Namespace EmrAPI
Public Class DischargeRequestList
    Public Property HospitalCode As String
    ''' <summary>
    ''' Every date here is a plain string, so any format checks or parsing fall to the code that
    ''' reads them.
    ''' </summary>
    Public Property AdmitDateFrom As String
    Public Property AdmitDateTo As String
    Public Property DisDateFrom As String
    Public Property DisDateTo As String
    Public Property PatientID As String
    Public Property IPD_DATE As String
    Public Property IP_NO As String
    Public Property DOC_NAME As String
    Public Property DO_CODE As String
    Public Property DP_CODE As String
    Public Property PTC_SEX As String
    Public Property PTN_YEARAGE As String
    Public Property PTN_MONTHAGE As String
    Public Property PTN_DAYAGE As String
    Public Property BDC_NO As String
    Public Property NSC_ALIAS As String
    Public Property IPC_STATUS As String
    Public Property IPD_DISC As String
    Public Property TRD_DATE As String
    Public Property CV_SLNO As String
    Public Property CVC_CLOSE As String
    Public Property TR_SLNO As String
    Public Property NSC_DESC As String
    Public Property PTC_PTNAME As String
    Public Property PTNO As String
    Public Property PTD_DOB As String
    Public Property PTC_MOBILE As String
    Public Property PATIENTPHOTO As String
    Public Property PATSTATUS As String
    Public Property DISPREPAID As String
    Public Property DS_SLNO As String
    Public Property SAC_ALIAS As String
    Public Property SC_STATUS As String
    Public Property CU_CODE As String
    Public Property SummaryURL As String
    Public Property EditSummaryURL As String
    ''' <summary>
    ''' When the caller sets neither paging field, a request defaults to a ListCount of 50 and a
    ''' PageIndex of 1.
    ''' </summary>
    Public Property ListCount As Integer = 50
    Public Property PageIndex As Integer = 1
End Class
Public Class DischargeRequestListWrap
    ''' <summary>
    ''' The list has no initializer and stays Nothing until assigned.
    ''' </summary>
    Public Property dischargeRequestList As List(Of DischargeRequestList)
End Class
Public Class DischargeRequestListResponse
    Public Property success As Boolean = False
    Public Property apiVersion As String = ""
    Public Property data As DischargeRequestListWrap = New DischargeRequestListWrap()
    Public Property errorinfo As ErrorInfo = New ErrorInfo()
    ''' <summary>
    ''' Unlike the request, these paging fields have no initializer and start at 0.
    ''' </summary>
    Public Property ListCount As Integer
    Public Property PageIndex As Integer
End Class
End Namespace

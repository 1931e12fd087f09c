' Builds an HTML notice telling the call center that a patient asked for an appointment, then
' emails it to the given address. The hospital row is found by HoCode and the doctor row by
' sDoctor, and the first row of each supplies the location, doctor and department shown in the
' message. Each inserted value is HTML-encoded, and lines are separated with <br/>. The method
' returns the mail sender's success flag, or False once any exception is logged.
Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Web.Configuration
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Net.Mime
Namespace PatientAPI
    Partial Public Class PatientAPI
        Implements IPatientAPI
        ''' <summary>
        ''' Both lookups must return at least one row; otherwise Rows(0) throws, the Catch block
        ''' logs it, and the caller gets False instead of an exception.
        ''' </summary>
        Private Shared Function SendApntSlipAsMail(ByVal sCallcentermail As String, ByVal sPatientName As String, ByVal sPatientNo As String, ByVal appointmentDate As String, ByVal sToken As String, ByVal slottime As String, ByVal HoCode As String, ByVal sDoctor As String, ByVal sMobile As String) As Boolean
            Dim oGenFunc As New GenFunction
            Try
                Dim sMailbody As String = ""
                Dim ol_portaluser As New PortalUserBLL()

                Dim ds As New DataTable
                Dim dsdoc As New DataTable
                Dim oHospitalBLL As New HospitalBLL()
                Dim oDoctorBLL As New DoctorBLL()
                Dim oCriteria As New Criteria()
                ' An empty Criteria is passed, and only HospitalName from the first returned row
                ' is used.
                ds = oHospitalBLL.RetrieveAsDt(oCriteria, HoCode)
                ' This row supplies both DOC_NAME, which appears twice in the message, and
                ' Dpc_Desc.
                dsdoc = oDoctorBLL.GetDoctorInfo(sDoctor)
                Dim objStringBuilder As New StringBuilder()
                objStringBuilder.Append("Hi Call center,")
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.AppendLine("<br/>")
                ' Encoding keeps patient text from being read as markup; for example, "A&B"
                ' becomes "A&amp;B". Convert.ToString turns a DBNull column into an empty string.
                objStringBuilder.Append("Patient " & HttpUtility.HtmlEncode(sPatientName) & "  has requested for appointment with Dr. " & HttpUtility.HtmlEncode(Convert.ToString(dsdoc.Rows(0).Item("DOC_NAME"))) & ". Request information follows:")
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Patient number: " & HttpUtility.HtmlEncode(sPatientNo))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Patient name  : " & HttpUtility.HtmlEncode(sPatientName))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Mobile number: " & HttpUtility.HtmlEncode(sMobile))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Location: " & HttpUtility.HtmlEncode(Convert.ToString(ds.Rows(0).Item("HospitalName"))))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Department  : " & HttpUtility.HtmlEncode(Convert.ToString(dsdoc.Rows(0).Item("Dpc_Desc"))))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Doctor : " & HttpUtility.HtmlEncode(Convert.ToString(dsdoc.Rows(0).Item("DOC_NAME"))))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append(" Date & Time : " & HttpUtility.HtmlEncode(appointmentDate) & " " & HttpUtility.HtmlEncode(slottime))
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.AppendLine("<br/>")
                objStringBuilder.Append("Note: Appointment request is through Mobile App/Patient portal")

                ' SendMail's Boolean result becomes this method's result unchanged.
                If (oGenFunc.SendMail(sCallcentermail, "Appointment Request from Mobile App/Patient portal ", objStringBuilder.ToString(), "", "")) Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' The log entry records the method name, the exception message, the current
                ' request URL and the exception source.
                oGenFunc.AddToLogFile("Method Name : " & Reflection.MethodBase.GetCurrentMethod.Name & " , Exception Name: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " Exception Source : " & ex.Source, Nothing, "", "")

                Return False
            End Try
        End Function
    End Class
End Namespace

Imports Microsoft.VisualBasic
Imports System.Web

Public Class AssemblyInfo
    Public Shared Function GetVersionNumber() As String
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(4)
    End Function
    Public Shared Function AssemblyCopyright() As String
        Return "Copyright © Contoso Software Pvt. Ltd. India 2017"
    End Function
    Public Shared Function GetProductLogo() As String
        Select Case HttpContext.Current.Application("LicenseType")
            Case 0
                Return "ElliderLogo.png"
            Case 1
                Return "ElliderPersonal.png"
            Case 2
                Return "ElliderLite.png"
            Case Else
                Return "ElliderLogo.png"
        End Select
    End Function
    Public Shared Function GetLicenseType() As String
        Select Case HttpContext.Current.Application("LicenseType")
            Case -1
                Return "Demo"
            Case 0
                Return "Enterprise"
            Case 1
                Return "Personal"
            Case 2
                Return "Lite"
            Case Else
                Return "Enterprise"
        End Select
    End Function
    Public Shared Function GetApplicationFooterNote() As String
        Return ("Ellíder " & GetLicenseType() & " " + GetVersionNumber() & " <span>|</span> " & AssemblyCopyright() & " <span>|</span> <span title='Client IP/Name' style='color:white;'>" & New GenFunction().GetClientIPAddress() & "</span> <span>|</span> Session Counter : " & HttpContext.Current.Application("UserCount") & " &nbsp;")
    End Function

End Class

Namespace Global.Cylaza.Sysatro.CAS.Core

    ''' <summary>
    ''' A document filed for a patient (PATIENTFILE), kept on the FTP path ftpFilePathID under the
    ''' physical file category physlno.
    ''' </summary>
    Partial Public Class PatientFileDto
        Public Property PtNo As String = ""
        Public Property IpNo As String = ""
        Public Property VisitSlno As String = ""
        Public Property DocCode As String = ""
        Public Property DocumentDate As Date
        Public Property PatientDescription As String = ""
        Public Property PatientFileName As String = ""
        Public Property PatientFileType As String = ""
        Public Property PatientFileSize As Double
        Public Property UserCode As String = ""
        Public Property physlno As Long
        Public Property ftpFilePathID As Long
        Public Property ftpFileName As String = ""
    End Class

End Namespace

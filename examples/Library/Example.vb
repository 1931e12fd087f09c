' Runs the project's library classes from an input file: TeleConsultation (GenerateInvitation, then
' GetMeetingInfo of the meeting it got back) and Crc32.ComputeChecksum.
' The input holds blocks of key=value lines parted by blank lines ('#' starts a comment):
'   app, url, owner, key, secret: the TeleConsultInfo (TeleConsultApp, TeleConsultAppUrl, OwnerId,
'   OwnerKey, OwnerSecret); id, subject, start (yyyy-MM-dd HH:mm), duration, password, doctor,
'   patient, patientname: the TeleConsultMeeting;  crc=TEXT: the checksum of TEXT's UTF-8 bytes.
' Run: mono Example.exe INPUT
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.PaymentGateways
Imports Cylaza.Sysatro.TeleConsultation

Module Example

    Sub Main(args As String())
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        ' TeleConsultation logs the request's RawUrl when it fails: the host's part, a request of our own
        ' in an application at "/" (from where Mono's System.Web reads this program's .config).
        AppDomain.CurrentDomain.SetData(".appVPath", "/") : AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/example", ""), New HttpResponse(TextWriter.Null))
        Dim block As New Dictionary(Of String, String)
        For Each line In File.ReadAllLines(args(0)).Concat({""})
            If line.StartsWith("#") Then Continue For
            Dim i = line.IndexOf("="c)
            If i > 0 Then block(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim() : Continue For
            If block.ContainsKey("crc") Then
                Dim crc = Crc32.ComputeChecksum(Text.Encoding.UTF8.GetBytes(block("crc")))
                Console.WriteLine($"Crc32 ""{block("crc")}"" = 0x{crc:X8} = {crc}")
            ElseIf block.ContainsKey("app") Then
                RunMeeting(block)
            End If
            block.Clear()
        Next
    End Sub

    Private Sub RunMeeting(b As Dictionary(Of String, String))
        Dim info As New TeleConsultInfo With {.TeleConsultApp = Value(b, "app"), .TeleConsultAppUrl = Value(b, "url"),
            .OwnerId = Value(b, "owner"), .OwnerKey = Value(b, "key"), .OwnerSecret = Value(b, "secret")}
        Dim meeting As New TeleConsultMeeting With {.MeetingId = Value(b, "id"), .MeetingSubject = Value(b, "subject"),
            .Duration = Value(b, "duration"), .Password = Value(b, "password"), .DoctorName = Value(b, "doctor"),
            .PatientID = Value(b, "patient"), .PatientName = Value(b, "patientname")}
        If b.ContainsKey("start") Then meeting.StartTime = Date.ParseExact(b("start"), "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
        Dim tele As New TeleConsultation()
        Print(info.TeleConsultApp & " GenerateInvitation", tele.GenerateInvitation(info, meeting))
        ' The lookup knows the meeting by its id, time and people (from which Jitsi links are made).
        Dim lookup As New TeleConsultMeeting With {.MeetingId = meeting.MeetingId, .StartTime = meeting.StartTime,
            .DoctorName = meeting.DoctorName, .PatientID = meeting.PatientID, .PatientName = meeting.PatientName}
        Print(info.TeleConsultApp & " GetMeetingInfo", tele.GetMeetingInfo(info, lookup))
    End Sub

    Private Function Value(b As Dictionary(Of String, String), key As String) As String
        Return If(b.ContainsKey(key), b(key), Nothing)
    End Function

    Private Sub Print(title As String, m As TeleConsultMeeting)
        If Not m.Success Then Console.WriteLine($"{title}: Success=False Message={m.ResponseMessage}") : Return
        Console.WriteLine($"{title}: Success=True MeetingId={m.MeetingId} Subject={m.MeetingSubject} Start={m.StartTime:yyyy-MM-dd HH:mm} Duration={m.Duration} Password={m.Password}")
        Console.WriteLine($"  JoinUrl={m.MeetingJoinUrl}")
        Console.WriteLine($"  StartUrl={m.MeetingStartUrl}")
    End Sub

End Module

Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The library classes TeleConsultation and Crc32, through the example of examples/Library run under
''' mono (as scripts/test.sh builds it), Zoom through the stand-in of stubs/Zoom at CYLAZA_ZOOM_URL.
''' </summary>
Public Class LibraryTests

    ''' <summary>
    ''' Base address of the Zoom API that the example calls. It is the CYLAZA_ZOOM_URL environment
    ''' variable when that is set, else a local default, with "/v2" appended. The Zoom test removes
    ''' "/v2" again to build the expected join link.
    ''' </summary>
    Private Shared ReadOnly ZoomUrl As String = If(Environment.GetEnvironmentVariable("CYLAZA_ZOOM_URL"), "http://127.0.0.1:9180") & "/v2"

    ''' <summary>Runs the example on the given input lines and returns its output lines.</summary>
    Private Shared Function RunExample(ParamArray input As String()) As String()
        Dim root = New DirectoryInfo(AppContext.BaseDirectory)
        ' Climbs parent directories from the test output folder until one holds examples/Library.
        ' The loop has no other exit, so that folder must exist somewhere above the output
        ' directory.
        Do Until Directory.Exists(Path.Combine(root.FullName, "examples", "Library")) : root = root.Parent : Loop
        ' Each input string becomes one line of a temporary file, and the path of that file is the
        ' example's only command-line argument.
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllLines(file, input)
        ' UTF-8 decoding of the output matters for the Crc32 test, whose text contains the
        ' multi-byte rupee sign.
        Dim start As New ProcessStartInfo("mono", {Path.Combine(root.FullName, "examples", "Library", "bin", "Example.exe"), file}) With {.RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p = Process.Start(start)
            ' All output is read before waiting, so the child can finish even when it writes more
            ' than the pipe buffer holds.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            IO.File.Delete(file)
            ' Empty lines are dropped, so callers index only the non-empty output lines.
            Return output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    Private Shared Function Payload(url As String) As String
        ' Takes the second dot-separated segment of the token after "&jwt=" and maps base64url
        ' characters to standard base64. Padding then rounds the length up to a multiple of four:
        ' 10 characters give ((10 + 3) \ 4) * 4 = 12, so two "=" are added.
        Dim part = url.Substring(url.IndexOf("&jwt=") + 5).Split("."c)(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(part.PadRight(((part.Length + 3) \ 4) * 4, "="c)))
    End Function

    <Fact>
    Public Sub JitsiInvitationLinksCarryTheRoomAndPeople()
        Dim room = Unique("ROOM-")
        Dim lines = RunExample("app=JITSI", "url=https://meet.example.org/c?t=1", "id=" & room, "doctor=Dr. O'Hara", "patient=P7", "patientname=Asha")
        ' The expected id is the room name's UTF-8 bytes in base64url form without padding, as it
        ' appears in both the join URL and the token payload.
        Dim id = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(room)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        Assert.StartsWith("JITSI GenerateInvitation: Success=True MeetingId=" & room, lines(0))
        Assert.StartsWith("  JoinUrl=https://meet.example.org/c?t=1&id=" & id & "&jwt=", lines(1))
        ' The first link's payload carries type "G" and the doctor name without its apostrophe.
        ' The second link, checked next, carries type "M".
        Assert.Equal("{""mid"":""" & id & """,""doc"":""Dr. OHara"",""type"":""G"",""ptn"":""P7"",""ptName"":""Asha""}", Payload(lines(1)))
        Assert.Contains("""type"":""M""", Payload(lines(2)))
        ' The lookup builds the same links again.
        Assert.StartsWith("JITSI GetMeetingInfo: Success=True", lines(3))
        ' GetMeetingInfo must print exactly the same two links as GenerateInvitation, so the token
        ' content may not vary between the two calls.
        Assert.Equal(lines.Skip(1).Take(2), lines.Skip(4).Take(2))
    End Sub

    <Fact>
    Public Sub ZoomMeetingCreatedAndReadBack()
        Dim block = {"app=ZOOM", "url=" & ZoomUrl, "owner=example-account|dr-" & Unique("U"), "key=example-client", "subject=Skin check", "start=2026-12-20 10:00", "duration=45", "password=Pw9"}
        ' The input is the block with the right secret, an empty line to separate the requests,
        ' then the same block with a wrong secret. Output elements 0 to 5 belong to the first
        ' request and element 6 to the second.
        Dim lines = RunExample(block.Concat({"secret=example-secret", ""}).Concat(block).Concat({"secret=wrong"}).ToArray())
        ' The meeting id is the text between "MeetingId=" and the next space. It is reused to
        ' check the join URL and the lookup.
        Dim id = lines(0).Split({"MeetingId="}, StringSplitOptions.None)(1).Split(" "c)(0)
        Assert.Matches("^ZOOM GenerateInvitation: Success=True MeetingId=\d{10,11} Subject=Skin check .* Duration=45 Password=Pw9$", lines(0))
        Assert.Equal("  JoinUrl=" & ZoomUrl.Replace("/v2", "") & "/j/" & id & "?pwd=Pw9", lines(1))
        Assert.StartsWith("ZOOM GetMeetingInfo: Success=True MeetingId=" & id & " Subject=Skin check ", lines(3))
        Assert.EndsWith(" Duration=45 Password=Pw9", lines(3))
        Assert.Equal(lines.Skip(1).Take(2), lines.Skip(4).Take(2))
        ' The stand-in refuses a secret it was not given: no token, no meeting.
        Assert.Equal("ZOOM GenerateInvitation: Success=False Message=Failed to get access token", lines(6))
    End Sub

    <Fact>
    Public Sub AnotherAppIsNotSupported()
        ' Both operations fail for an unknown app, each with the same message naming the app.
        Assert.Equal({"TEAMS GenerateInvitation: Success=False Message=UnSupported meeting App :TEAMS",
                      "TEAMS GetMeetingInfo: Success=False Message=UnSupported meeting App :TEAMS"}, RunExample("app=TEAMS", "id=R1"))
    End Sub

    ''' <summary>
    ''' 0xCBF43926 is the well-known CRC-32 check value of "123456789". Each hex value is also
    ''' printed as its unsigned decimal, so 0xCBF43926 = 3421780262. The empty input line separates
    ''' the two texts.
    ''' </summary>
    <Fact>
    Public Sub Crc32OfTheTextsBytes()
        ' The values of python3's zlib.crc32 of the UTF-8 bytes.
        Assert.Equal({"Crc32 ""123456789"" = 0xCBF43926 = 3421780262", "Crc32 ""Payment ref 2026/12 ₹ 1500"" = 0x4AB80F35 = 1253576501"},
                     RunExample("crc=123456789", "", "crc=Payment ref 2026/12 ₹ 1500"))
    End Sub

End Class

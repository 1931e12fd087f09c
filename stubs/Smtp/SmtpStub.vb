' Stand-in for the mail server (SMTP) that GenFunction.SendMail sends through (appSettings SmtpHost,
' SmtpPort), which can't be had here. It speaks just enough SMTP for SmtpClient: the greeting,
' EHLO/HELO, MAIL FROM, RCPT TO, DATA, RSET, NOOP and QUIT, and writes each message it takes, as
' received (headers and body, after its envelope), to a file NNNN.eml of the folder given.
' Run: dotnet SmtpStub.dll --port P --folder DIR
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module SmtpStub

    Private Folder As String
    Private Count As Integer

    Sub Main(args As String())
        Dim port = CInt(Arg(args, "--port", "2525"))
        Folder = Arg(args, "--folder", "mail")
        Directory.CreateDirectory(Folder)
        ' Numbers go on from the mail already in the folder.
        Count = Directory.GetFiles(Folder, "*.eml").Length
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"SMTP stand-in on 127.0.0.1:{port}, mail to {Path.GetFullPath(Folder)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream = client.GetStream()
                Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim sender = "", recipients As New List(Of String)
                writer.WriteLine("220 localhost SMTP stand-in")
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim verb = line.Split(" "c)(0).ToUpperInvariant()
                    Select Case verb
                        Case "EHLO", "HELO" : writer.WriteLine("250 localhost")
                        Case "MAIL" : sender = line.Substring(line.IndexOf(":"c) + 1).Trim() : recipients.Clear() : writer.WriteLine("250 OK")
                        Case "RCPT" : recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim()) : writer.WriteLine("250 OK")
                        Case "DATA"
                            If recipients.Count = 0 Then writer.WriteLine("503 RCPT first") : Continue Do
                            writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim message As New Text.StringBuilder()
                            Do
                                Dim data = reader.ReadLine()
                                If data Is Nothing OrElse data = "." Then Exit Do
                                message.Append(If(data.StartsWith("."), data.Substring(1), data)).Append(vbCrLf)
                            Loop
                            Dim name = Path.Combine(Folder, Interlocked.Increment(Count).ToString("D4") & ".eml")
                            File.WriteAllText(name & ".part", $"X-Envelope-From: {sender}{vbCrLf}X-Envelope-To: {String.Join(", ", recipients)}{vbCrLf}{message}")
                            File.Move(name & ".part", name)
                            Console.WriteLine($"{sender} -> {String.Join(", ", recipients)}: {name}")
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        Case "RSET" : sender = "" : recipients.Clear() : writer.WriteLine("250 OK")
                        Case "NOOP" : writer.WriteLine("250 OK")
                        Case "QUIT" : writer.WriteLine("221 Bye") : Exit Do
                        Case Else : writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            End Using
        Catch ex As IOException
            Console.WriteLine("connection lost: " & ex.Message)
        End Try
    End Sub

    Private Function Arg(args As String(), name As String, fallback As String) As String
        Dim i = Array.IndexOf(args, name)
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), fallback)
    End Function

End Module

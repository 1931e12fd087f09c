Imports System.Net
Imports System.Net.Sockets
Imports System.IO

''' <summary>
''' A small FTP server on 127.0.0.1 for the tests of files the program keeps on FTP: it takes any
''' user, makes every folder asked for and keeps what is stored, by path.
''' </summary>
Friend Class FtpStub

    ''' <summary>
    ''' A single shared server is built when the class is first used. Its constructor starts
    ''' listening, so all tests share one port.
    ''' </summary>
    Public Shared ReadOnly Instance As New FtpStub()
    ''' <summary>
    ''' Folders and Files are keyed by full path and are concurrent, because each client is served
    ''' on its own thread.
    ''' </summary>
    Public ReadOnly Folders As New Concurrent.ConcurrentDictionary(Of String, Boolean)
    Public ReadOnly Files As New Concurrent.ConcurrentDictionary(Of String, Byte())
    Public ReadOnly Port As Integer
    ''' <summary>
    ''' Port 0 lets the system choose a free port, which the constructor reads back after Start.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)

    Private Sub New()
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        ' The accept loop runs on a background thread so it does not keep the process alive. Each
        ' connection gets its own background thread, so clients can be served at once.
        Dim accept As New Threading.Thread(Sub()
                                               While True
                                                   Dim client = Listener.AcceptTcpClient()
                                                   Call New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}.Start()
                                               End While
                                           End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "ftp://127.0.0.1:" & Port
        End Get
    End Property

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim cwd = "/", data As TcpListener = Nothing
            writer.WriteLine("220 ready")
            Do
                Dim line = reader.ReadLine()
                If line Is Nothing Then Exit Do
                ' The verb is the text before the first space, upper-cased. The argument is
                ' everything after that space, or empty when there is none. For example, "STOR
                ' a.txt" gives verb STOR and argument a.txt.
                Dim verb = line.Split(" "c)(0).ToUpperInvariant(), arg = If(line.Length > verb.Length, line.Substring(verb.Length + 1), "")
                ' A relative argument is joined to the current folder. TrimEnd stops the root from
                ' doubling the slash: with cwd "/" and argument "f" the path is "/f", and with cwd
                ' "/x" it is "/x/f".
                Dim path = If(arg.StartsWith("/"), arg, cwd.TrimEnd("/"c) & "/" & arg)
                Select Case verb
                    Case "USER" : writer.WriteLine("331 password")
                    Case "PASS" : writer.WriteLine("230 logged in")
                    Case "PWD" : writer.WriteLine($"257 ""{cwd}""")
                    ' CWD accepts any path without checking Folders.
                    Case "CWD" : cwd = path : writer.WriteLine("250 ok")
                    Case "MKD" : Folders(path) = True : writer.WriteLine($"257 ""{path}"" created")
                    Case "PASV"
                        data = New TcpListener(IPAddress.Loopback, 0)
                        data.Start()
                        Dim p = CType(data.LocalEndpoint, IPEndPoint).Port
                        ' The passive reply splits the port into high and low bytes. For port
                        ' 50000 this gives 195 and 80, because 195 × 256 = 49920 and 50000 − 49920
                        ' = 80.
                        writer.WriteLine($"227 Entering Passive Mode (127,0,0,1,{p \ 256},{p Mod 256})")
                    Case "STOR"
                        writer.WriteLine("150 opening")
                        ' STOR reads the data connection until the client closes it, then keeps
                        ' the bytes under the path. It relies on a PASV earlier on the same
                        ' control connection to set data.
                        Using conn = data.AcceptTcpClient(), buffer As New MemoryStream()
                            conn.GetStream().CopyTo(buffer)
                            Files(path) = buffer.ToArray()
                        End Using
                        ' The data listener is stopped after each transfer, so every upload needs
                        ' its own PASV.
                        data.Stop()
                        writer.WriteLine("226 stored")
                    Case "QUIT" : writer.WriteLine("221 bye") : Exit Do
                    ' Any other command, such as TYPE, gets a plain 200 and has no effect.
                    Case Else : writer.WriteLine("200 ok")
                End Select
            Loop
        End Using
    End Sub

End Class

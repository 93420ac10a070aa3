' Small local stand-ins for two outside servers that can't be had here: the local-calling-guide
' XML service (www.localcallingguide.com, ports 80 and 443) and the SMTP relay
' (tls12.smtp.sendgrid.net / smtp.sendgrid.net, port 587). /etc/hosts points those names at
' 127.0.0.1 and stubs/start.sh builds and starts this program.
'
' Usage: mono StandIns.exe [--spool DIR] [--data FILE] [--cert PFX] [--cert-password PW]
'   --spool          folder the relay saves each message into (default /var/spool/almeria-mail)
'   --data           exchange data file (default exchanges.txt beside the project)
'   --cert           PKCS#12 file with the server certificate and its key
'                    (default /var/lib/almeria-stand-ins/server.pfx)
'   --cert-password  its password (default almeria-stand-ins)

Module Program

    Public ServerCertificate As X509Certificate2

    Sub Main(args As String())
        Dim spool As String = "/var/spool/almeria-mail"
        Dim data As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "exchanges.txt"))
        Dim certFile As String = "/var/lib/almeria-stand-ins/server.pfx"
        Dim certPassword As String = "almeria-stand-ins"

        Dim i As Integer = 0
        While i < args.Length
            Dim value As String = If(i + 1 < args.Length, args(i + 1), "")
            Select Case args(i)
                Case "--spool" : spool = value
                Case "--data" : data = value
                Case "--cert" : certFile = value
                Case "--cert-password" : certPassword = value
                Case Else
                    Console.Error.WriteLine("Unknown argument: " & args(i))
                    Environment.Exit(2)
            End Select
            i += 2
        End While

        ServerCertificate = New X509Certificate2(certFile, certPassword, X509KeyStorageFlags.Exportable)
        If Not ServerCertificate.HasPrivateKey Then Throw New Exception("No private key in " & certFile)
        Directory.CreateDirectory(spool)

        CallingGuide.DataFile = data
        SmtpRelay.SpoolFolder = spool

        Listen(80, Sub(c) CallingGuide.Serve(c, False))
        Listen(443, Sub(c) CallingGuide.Serve(c, True))
        Listen(587, Sub(c) SmtpRelay.Serve(c))
        Log("Listening on 127.0.0.1:80, :443, :587; data " & data & "; spool " & spool &
            "; certificate " & ServerCertificate.Subject)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Accepts connections on 127.0.0.1:port and hands each to handler on its own thread.
    Sub Listen(port As Integer, handler As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptLoop As New Thread(
            Sub()
                While True
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim worker As New Thread(
                        Sub()
                            Try
                                handler(client)
                            Catch ex As Exception
                                Dim text As String = "port " & port & ": " & ex.GetType().Name & ": " & ex.Message
                                Dim inner As Exception = ex.InnerException
                                While inner IsNot Nothing
                                    text &= " <- " & inner.GetType().Name & ": " & inner.Message
                                    inner = inner.InnerException
                                End While
                                Log(text)
                            Finally
                                client.Close()
                            End Try
                        End Sub)
                    worker.IsBackground = True
                    worker.Start()
                End While
            End Sub)
        acceptLoop.IsBackground = True
        acceptLoop.Start()
    End Sub

    Private ReadOnly LogLock As New Object

    Sub Log(text As String)
        SyncLock LogLock
            Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & text)
            Console.Out.Flush()
        End SyncLock
    End Sub

End Module

' Reads CRLF (or LF) terminated lines as raw bytes from a stream, keeping its own buffer.
Public Class LineReader
    Private ReadOnly Source As Stream
    Private ReadOnly Buffer(8191) As Byte
    Private Count As Integer = 0
    Private Position As Integer = 0

    Public Sub New(source As Stream)
        Me.Source = source
    End Sub

    ' The next line with its line end, or Nothing at end of stream.
    Public Function ReadLineBytes() As Byte()
        Dim line As New MemoryStream()
        While True
            If Position >= Count Then
                Count = Source.Read(Buffer, 0, Buffer.Length)
                Position = 0
                If Count <= 0 Then
                    Count = 0
                    Return If(line.Length > 0, line.ToArray(), Nothing)
                End If
            End If
            Dim b As Byte = Buffer(Position)
            Position += 1
            line.WriteByte(b)
            If b = 10 Then Return line.ToArray()
        End While
        Return Nothing
    End Function

    ' The next line as text without its line end, or Nothing at end of stream.
    Public Function ReadLine() As String
        Dim bytes As Byte() = ReadLineBytes()
        If bytes Is Nothing Then Return Nothing
        Return Encoding.UTF8.GetString(bytes).TrimEnd(ChrW(13), ChrW(10))
    End Function
End Class

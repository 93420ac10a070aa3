' A small local stand-in for the SMTP relay (tls12.smtp.sendgrid.net / smtp.sendgrid.net, port
' 587), an outside server that can't be had here. It speaks enough SMTP for System.Net.Mail and
' MailKit: EHLO/HELO, STARTTLS, AUTH PLAIN/LOGIN (any login is accepted), MAIL, RCPT, DATA,
' RSET, NOOP, QUIT. Nothing is relayed: each message is saved whole (the exact DATA content,
' dot-stuffing undone) as an .eml file in the spool folder.

Module SmtpRelay

    Public SpoolFolder As String
    Const HostName As String = "smtp.sendgrid.net"
    Private MessageCounter As Integer = 0

    Sub Serve(client As TcpClient)
        Dim stream As Stream = client.GetStream()
        Dim reader As New LineReader(stream)
        Dim secure As Boolean = False
        Dim sender As String = Nothing
        Dim recipients As New List(Of String)

        Dim reply = Sub(text As String)
                        Dim bytes As Byte() = Encoding.ASCII.GetBytes(text & vbCrLf)
                        stream.Write(bytes, 0, bytes.Length)
                        stream.Flush()
                    End Sub

        reply("220 " & HostName & " ESMTP local stand-in ready")
        Try
            While True
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Return
                Dim space As Integer = line.IndexOf(" "c)
                Dim verb As String = If(space >= 0, line.Substring(0, space), line).ToUpperInvariant()
                Dim arg As String = If(space >= 0, line.Substring(space + 1).Trim(), "")
                Program.Log("smtp < " & If(verb = "AUTH", "AUTH " & arg.Split(" "c)(0) & " ...", line))
    
                Select Case verb
                    Case "EHLO"
                        sender = Nothing : recipients.Clear()
                        If secure Then
                            reply("250-" & HostName & " greets " & arg)
                            reply("250-AUTH PLAIN LOGIN")
                            reply("250 8BITMIME")
                        Else
                            reply("250-" & HostName & " greets " & arg)
                            reply("250 STARTTLS")
                        End If
                    Case "HELO"
                        sender = Nothing : recipients.Clear()
                        reply("250 " & HostName)
                    Case "STARTTLS"
                        If secure Then
                            reply("503 5.5.1 TLS already active")
                        Else
                            reply("220 2.0.0 Ready to start TLS")
                            Dim ssl As New SslStream(stream, False)
                            ' TLS 1.2 is what MailKit negotiates. Mono's System.Net.Mail.SmtpClient offers only
                            ' SslProtocols.Default (SSL 3 / TLS 1.0) after STARTTLS, whatever
                            ' ServicePointManager.SecurityProtocol says, so TLS 1.0 and 1.1 are accepted too.
                            ssl.AuthenticateAsServer(Program.ServerCertificate, False,
                                                     SslProtocols.Tls12 Or SslProtocols.Tls11 Or SslProtocols.Tls, False)
                            Program.Log("smtp   TLS " & ssl.SslProtocol.ToString())
                            stream = ssl
                            reader = New LineReader(ssl)
                            secure = True
                            sender = Nothing : recipients.Clear()
                        End If
                    ' AUTH is accepted again after an earlier success, with a fresh 235 each time.
                    ' RFC 4954 has a server reject a second AUTH in one session with 503.
                    Case "AUTH"
                        Dim words As String() = arg.Split(" "c)
                        Dim mechanism As String = words(0).ToUpperInvariant()
                        Dim initial As String = If(words.Length > 1, words(1), Nothing)
                        Dim user As String = Nothing
                        If mechanism = "PLAIN" Then
                            If initial Is Nothing Then
                                reply("334 ")
                                initial = reader.ReadLine()
                            End If
                            If initial Is Nothing OrElse initial = "*" Then
                                reply("501 5.7.0 Authentication cancelled")
                                Continue While
                            End If
                            ' authzid NUL authcid NUL password
                            Dim fields As String() = Decode(initial).Split(ChrW(0))
                            user = If(fields.Length > 1, fields(1), "")
                        ElseIf mechanism = "LOGIN" Then
                            If initial Is Nothing Then
                                reply("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Username:")))
                                initial = reader.ReadLine()
                            End If
                            If initial Is Nothing OrElse initial = "*" Then
                                reply("501 5.7.0 Authentication cancelled")
                                Continue While
                            End If
                            user = Decode(initial)
                            reply("334 " & Convert.ToBase64String(Encoding.ASCII.GetBytes("Password:")))
                            Dim password As String = reader.ReadLine()
                            If password Is Nothing OrElse password = "*" Then
                                reply("501 5.7.0 Authentication cancelled")
                                Continue While
                            End If
                        Else
                            reply("504 5.5.4 Unrecognized authentication type")
                            Continue While
                        End If
                        Program.Log("smtp   signed in as " & user & " (" & mechanism & ")")
                        reply("235 2.7.0 Authentication successful")
                    ' MAIL is accepted whether or not AUTH has succeeded. SendGrid refuses mail
                    ' from a client that has not authenticated.
                    Case "MAIL"
                        sender = arg
                        recipients.Clear()
                        reply("250 2.1.0 Ok")
                    Case "RCPT"
                        If sender Is Nothing Then
                            reply("503 5.5.1 MAIL first")
                        Else
                            recipients.Add(arg)
                            reply("250 2.1.5 Ok")
                        End If
                    Case "DATA"
                        If recipients.Count = 0 Then
                            reply("503 5.5.1 RCPT first")
                            Continue While
                        End If
                        reply("354 End data with <CR><LF>.<CR><LF>")
                        Dim message As New MemoryStream()
                        While True
                            Dim bytes As Byte() = reader.ReadLineBytes()
                            If bytes Is Nothing Then Return
                            Dim text As String = Encoding.ASCII.GetString(bytes).TrimEnd(ChrW(13), ChrW(10))
                            If text = "." Then Exit While
                            Dim start As Integer = If(bytes.Length > 0 AndAlso bytes(0) = AscW("."c), 1, 0)
                            message.Write(bytes, start, bytes.Length - start)
                        End While
                        Dim saved As String = Save(message.ToArray())
                        Program.Log("smtp   saved " & saved & " (" & message.Length & " bytes, MAIL " & sender &
                                    ", RCPT " & String.Join(" ", recipients) & ")")
                        sender = Nothing : recipients.Clear()
                        reply("250 2.0.0 Ok: queued as " & Path.GetFileNameWithoutExtension(saved))
                    Case "RSET"
                        sender = Nothing : recipients.Clear()
                        reply("250 2.0.0 Ok")
                    Case "NOOP"
                        reply("250 2.0.0 Ok")
                    Case "QUIT"
                        reply("221 2.0.0 Bye")
                        Return
                    Case Else
                        reply("502 5.5.2 Command not recognized")
                End Select
            End While
        Finally
            stream.Close() ' the TLS layer too, when there is one
        End Try
    End Sub

    Function Decode(base64 As String) As String
        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(base64.Trim()))
        Catch ex As FormatException
            Return ""
        End Try
    End Function

    ' Writes the message to the spool under a unique, time-ordered name and returns its path.
    Function Save(content As Byte()) As String
        Dim n As Integer = Interlocked.Increment(MessageCounter)
        Dim name As String = DateTime.UtcNow.ToString("yyyyMMdd-HHmmss-fff") & "-" &
            System.Diagnostics.Process.GetCurrentProcess().Id.ToString("000000") & "-" & n.ToString("000000")
        Dim temp As String = Path.Combine(SpoolFolder, "." & name & ".tmp")
        Dim target As String = Path.Combine(SpoolFolder, name & ".eml")
        File.WriteAllBytes(temp, content)
        File.Move(temp, target)
        Return target
    End Function

End Module

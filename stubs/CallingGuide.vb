' A small local stand-in for the local-calling-guide XML service (www.localcallingguide.com),
' an outside server that can't be had here. It answers the two XML queries the site makes,
' computing each answer from the exchange data file (exchanges.txt) read anew per request:
'   GET /xmllocalprefix.php?npa=NPA&nxx=NXX  every exchange in that exchange's local calling area
'   GET /xmlprefix.php?npa=NPA               every exchange of that NPA
' Plain HTTP on port 80 and HTTPS on port 443; one request per connection.

Module CallingGuide

    Public DataFile As String

    Class Exchange
        Public Npa, Nxx, RateCenter, Region, Ocn, Company, Area As String
    End Class

    Sub Serve(client As TcpClient, secure As Boolean)
        Dim stream As Stream = client.GetStream()
        If secure Then
            Dim ssl As New SslStream(stream, False)
            ssl.AuthenticateAsServer(Program.ServerCertificate, False, SslProtocols.Tls12, False)
            stream = ssl
        End If
        Dim reader As New LineReader(stream)
        Dim requestLine As String = reader.ReadLine()
        If String.IsNullOrEmpty(requestLine) Then Return
        ' Headers are read and not needed.
        Dim header As String = reader.ReadLine()
        While Not String.IsNullOrEmpty(header)
            header = reader.ReadLine()
        End While

        Dim parts As String() = requestLine.Split(" "c)
        Dim target As String = If(parts.Length > 1, parts(1), "/")
        Dim pathPart As String = target
        Dim query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim q As Integer = target.IndexOf("?"c)
        If q >= 0 Then
            pathPart = target.Substring(0, q)
            For Each pair As String In target.Substring(q + 1).Split("&"c)
                If pair = "" Then Continue For
                Dim eq As Integer = pair.IndexOf("="c)
                Dim name As String = If(eq >= 0, pair.Substring(0, eq), pair)
                Dim value As String = If(eq >= 0, pair.Substring(eq + 1), "")
                query(Uri.UnescapeDataString(name.Replace("+", " "))) = Uri.UnescapeDataString(value.Replace("+", " "))
            Next
        End If

        Dim status As String = "200 OK"
        Dim body As String
        ' The request method is never checked, so HEAD, POST or any other method gets the same
        ' full answer as GET. A standard web server, such as the real site's, sends no body at all
        ' for HEAD.
        Select Case pathPart
            Case "/xmllocalprefix.php"
                body = LocalPrefix(Param(query, "npa"), Param(query, "nxx"))
            Case "/xmlprefix.php"
                body = NpaPrefixes(Param(query, "npa"))
            Case Else
                status = "404 Not Found"
                body = "<html><body>Not found: " & Security.SecurityElement.Escape(pathPart) & "</body></html>"
        End Select
        Program.Log(If(secure, "https ", "http ") & requestLine & " -> " & status)

        Dim content As Byte() = Encoding.UTF8.GetBytes(body)
        Dim head As String = "HTTP/1.1 " & status & vbCrLf &
            "Content-Type: " & If(status.StartsWith("200"), "text/xml", "text/html") & vbCrLf &
            "Content-Length: " & content.Length & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf
        Dim headBytes As Byte() = Encoding.ASCII.GetBytes(head)
        stream.Write(headBytes, 0, headBytes.Length)
        stream.Write(content, 0, content.Length)
        stream.Flush()
        stream.Close()
    End Sub

    Function Param(query As Dictionary(Of String, String), name As String) As String
        Dim value As String = Nothing
        If query.TryGetValue(name, value) Then Return value.Trim()
        Return ""
    End Function

    ' The local calling area of one exchange, or an error naming the prefix.
    Function LocalPrefix(npa As String, nxx As String) As String
        Dim exchanges As List(Of Exchange) = Nothing
        Dim localAreas As Dictionary(Of String, List(Of String)) = Nothing
        LoadData(exchanges, localAreas)

        Dim own As Exchange = exchanges.Find(Function(e) e.Npa = npa AndAlso e.Nxx = nxx)
        Dim sb As New StringBuilder()
        sb.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<root><lca-data>")
        If own Is Nothing Then
            sb.Append("<error>" & Esc("No local calling area found for prefix " & npa & "-" & nxx) & "</error>")
        Else
            Dim areas As New List(Of String) From {own.Area}
            If localAreas.ContainsKey(own.Area) Then areas.AddRange(localAreas(own.Area))
            Dim members As List(Of Exchange) = exchanges.FindAll(Function(e) areas.Contains(e.Area))
            members.Sort(Function(a, b) String.CompareOrdinal(a.Npa & a.Nxx, b.Npa & b.Nxx))
            For Each e As Exchange In members
                sb.Append("<prefix><npa>" & Esc(e.Npa) & "</npa><nxx>" & Esc(e.Nxx) & "</nxx>")
                If e Is own Then
                    sb.Append("<rc>" & Esc(e.RateCenter) & "</rc><region>" & Esc(e.Region) & "</region>" &
                              "<ocn>" & Esc(e.Ocn) & "</ocn><company-name>" & Esc(e.Company) & "</company-name>")
                End If
                sb.Append("</prefix>")
            Next
        End If
        sb.Append("</lca-data></root>" & vbLf)
        Return sb.ToString()
    End Function

    ' Every exchange code of one NPA; an unknown NPA gives an empty root.
    Function NpaPrefixes(npa As String) As String
        Dim exchanges As List(Of Exchange) = Nothing
        Dim localAreas As Dictionary(Of String, List(Of String)) = Nothing
        LoadData(exchanges, localAreas)

        Dim members As List(Of Exchange) = exchanges.FindAll(Function(e) e.Npa = npa)
        members.Sort(Function(a, b) String.CompareOrdinal(a.Nxx, b.Nxx))
        Dim sb As New StringBuilder()
        sb.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & "<root>")
        For Each e As Exchange In members
            sb.Append("<prefixdata><nxx>" & Esc(e.Nxx) & "</nxx></prefixdata>")
        Next
        sb.Append("</root>" & vbLf)
        Return sb.ToString()
    End Function

    Function Esc(text As String) As String
        Return Security.SecurityElement.Escape(text)
    End Function

    ' Reads the data file: one Exchange per NXX code, and Area -> Areas declared local to it.
    Sub LoadData(ByRef exchanges As List(Of Exchange), ByRef localAreas As Dictionary(Of String, List(Of String)))
        exchanges = New List(Of Exchange)
        localAreas = New Dictionary(Of String, List(Of String))
        For Each rawLine As String In File.ReadAllLines(DataFile)
            Dim line As String = rawLine.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            Dim f As String() = Text.RegularExpressions.Regex.Split(line, "\t+")
            If f(0) = "local" Then
                Dim list As New List(Of String)
                If f.Length > 2 Then
                    For Each a As String In f(2).Split(","c)
                        If a.Trim() <> "" Then list.Add(a.Trim())
                    Next
                End If
                localAreas(f(1).Trim()) = list
            ElseIf f.Length >= 7 Then
                For Each nxx As String In ExpandList(f(1))
                    exchanges.Add(New Exchange With {
                        .Npa = f(0).Trim(), .Nxx = nxx, .RateCenter = f(2).Trim(), .Region = f(3).Trim(),
                        .Ocn = f(4).Trim(), .Company = f(5).Trim(), .Area = f(6).Trim()})
                Next
            Else
                Program.Log("exchanges: skipped line: " & line)
            End If
        Next
    End Sub

    ' "550-552,555" -> 550, 551, 552, 555
    Function ExpandList(list As String) As List(Of String)
        Dim result As New List(Of String)
        For Each item As String In list.Split(","c)
            Dim piece As String = item.Trim()
            If piece = "" Then Continue For
            Dim dash As Integer = piece.IndexOf("-"c)
            If dash < 0 Then
                result.Add(piece)
            Else
                For n As Integer = CInt(piece.Substring(0, dash)) To CInt(piece.Substring(dash + 1))
                    result.Add(n.ToString("000"))
                Next
            End If
        Next
        Return result
    End Function

End Module

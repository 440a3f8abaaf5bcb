' STAND-IN, not part of the product: small working replacements, on this machine, for the servers
' that the belsania code talks to and that can't be had here.
'   HTTP on 127.0.0.1:<port>: the update server (GET of any file under <folder>) and the log server
'   (GET /ip answers the caller's address; POST /log_app2.php decodes its form fields, '+' as a
'   space, then their Base64, appends them as one line to <folder>/log_app2.txt and answers with
'   that line).
'   SMTP on each <address:port> (127.0.0.1:587 and 127.0.0.1:465 when none is given): EHLO with
'   STARTTLS and AUTH LOGIN/PLAIN (refused before STARTTLS), MAIL, RCPT, DATA; each message is
'   saved whole as one file in <folder>/mail.
' Usage: mono standin.exe <folder> <http port> <certificate.pfx> [address:port ...]
' The settings BELSANIA_UPGRADES_URL, BELSANIA_LOG_SERVER and BELSANIA_SMTP_HOST point the code here.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Module StandIn

    Private folder As String
    Private certificate As X509Certificate2
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding("ISO-8859-1")

    Sub Main(args As String())
        folder = Path.GetFullPath(args(0))
        Directory.CreateDirectory(Path.Combine(folder, "mail"))
        certificate = New X509Certificate2(args(2), "standin")
        ' Both default endpoints start as plain SMTP and offer STARTTLS. A real server on port 465
        ' expects TLS from the first byte.
        Dim endpoints As String() = If(args.Length > 3, args.Skip(3).ToArray(), {"127.0.0.1:587", "127.0.0.1:465"})
        For Each endpoint As String In endpoints
            Dim parts As String() = endpoint.Split(":"c)
            Dim listener As New TcpListener(IPAddress.Parse(parts(0)), Integer.Parse(parts(1)))
            listener.Start()
            StartThread(Sub()
                            While True
                                Dim client As TcpClient = listener.AcceptTcpClient()
                                StartThread(Sub() SmtpSession(client))
                            End While
                        End Sub)
        Next
        Dim http As New HttpListener()
        http.Prefixes.Add("http://127.0.0.1:" & args(1) & "/")
        http.Start()
        Console.WriteLine("standin ready")
        While True
            Dim context As HttpListenerContext = http.GetContext()
            StartThread(Sub() HttpRequest(context))
        End While
    End Sub

    Private Sub StartThread(work As ThreadStart)
        Dim thread As New Thread(work)
        thread.IsBackground = True
        thread.Start()
    End Sub

    Private Sub HttpRequest(context As HttpListenerContext)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Try
            Dim name As String = Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c)
            Dim body As Byte() = Nothing
            If name = "ip" Then
                body = Encoding.UTF8.GetBytes(request.RemoteEndPoint.Address.ToString())
            ElseIf name = "log_app2.php" AndAlso request.HttpMethod = "POST" Then
                Dim form As String = New StreamReader(request.InputStream).ReadToEnd()
                Dim fields As New List(Of String)
                For Each pair As String In form.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim keyValue As String() = pair.Split({"="c}, 2)
                    Dim value As String = Encoding.UTF8.GetString(Convert.FromBase64String(WebUtility.UrlDecode(keyValue(1))))
                    fields.Add(keyValue(0) & "=" & value)
                Next
                Dim line As String = String.Join(vbTab, fields)
                SyncLock folder
                    File.AppendAllText(Path.Combine(folder, "log_app2.txt"), line & vbLf)
                End SyncLock
                body = Encoding.UTF8.GetBytes(line)
            ElseIf File.Exists(Path.Combine(folder, name)) Then
                body = File.ReadAllBytes(Path.Combine(folder, name))
            Else
                response.StatusCode = 404
            End If
            If body IsNot Nothing Then
                response.ContentLength64 = body.Length
                If request.HttpMethod <> "HEAD" Then response.OutputStream.Write(body, 0, body.Length)
            End If
        Catch ex As Exception
            Console.WriteLine("standin http: " & ex.Message)
            response.StatusCode = 500
        End Try
        response.Close()
    End Sub

    Private Sub SmtpSession(client As TcpClient)
        Dim stream As Stream = client.GetStream()
        Dim reader As New StreamReader(stream, Latin1)
        Dim writer As New StreamWriter(stream, Latin1) With {.AutoFlush = True, .NewLine = vbCrLf}
        Dim secure As Boolean = False
        Dim user As String = Nothing
        Dim sender As String = Nothing
        Dim recipients As New List(Of String)
        Try
            writer.WriteLine("220 127.0.0.1 stand-in ESMTP")
            Dim line As String = reader.ReadLine()
            While line IsNot Nothing
                Dim words As String() = line.Split(" "c)
                Select Case words(0).ToUpperInvariant()
                    Case "EHLO", "HELO"
                        writer.WriteLine("250-127.0.0.1")
                        If Not secure Then writer.WriteLine("250-STARTTLS")
                        writer.WriteLine("250 AUTH LOGIN PLAIN")
                    Case "STARTTLS"
                        writer.WriteLine("220 Ready to start TLS")
                        Dim ssl As New SslStream(client.GetStream())
                        ssl.AuthenticateAsServer(certificate)
                        stream = ssl
                        reader = New StreamReader(stream, Latin1)
                        writer = New StreamWriter(stream, Latin1) With {.AutoFlush = True, .NewLine = vbCrLf}
                        secure = True
                    Case "AUTH"
                        If Not secure Then
                            writer.WriteLine("538 Encryption required for requested authentication mechanism")
                        ElseIf words(1).ToUpperInvariant() = "PLAIN" Then
                            ' PLAIN carries "authzid NUL user NUL password", now or after a 334.
                            Dim token As String = If(words.Length > 2, words(2), Ask(reader, writer, ""))
                            user = Encoding.UTF8.GetString(Convert.FromBase64String(token)).Split(ChrW(0))(1)
                        Else
                            user = Encoding.UTF8.GetString(Convert.FromBase64String(Ask(reader, writer, "VXNlcm5hbWU6")))
                            ' The password is read but never checked, so any password
                            ' authenticates. A real server would answer 535 to a wrong one.
                            Ask(reader, writer, "UGFzc3dvcmQ6")
                        End If
                        If user IsNot Nothing Then writer.WriteLine("235 Authenticated as " & user)
                    Case "MAIL"
                        If user Is Nothing Then
                            writer.WriteLine("530 Authentication required")
                        Else
                            sender = line.Substring(line.IndexOf(":"c) + 1).Trim()
                            recipients.Clear()
                            writer.WriteLine("250 OK")
                        End If
                    Case "RCPT"
                        ' RCPT is accepted before MAIL and without authentication, and no address
                        ' is checked. A real server answers 503 to RCPT before MAIL.
                        recipients.Add(line.Substring(line.IndexOf(":"c) + 1).Trim())
                        writer.WriteLine("250 OK")
                    Case "DATA"
                        writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim message As New StringBuilder()
                        Dim data As String = reader.ReadLine()
                        While data IsNot Nothing AndAlso data <> "."
                            message.Append(If(data.StartsWith(".."), data.Substring(1), data)).Append(vbCrLf)
                            data = reader.ReadLine()
                        End While
                        Dim file As String = Path.Combine(folder, "mail", DateTime.Now.ToString("yyyyMMddHHmmssfff") & "-" & Guid.NewGuid().ToString("N") & ".eml")
                        IO.File.WriteAllText(file, "X-Stand-In-From: " & sender & vbCrLf & "X-Stand-In-To: " & String.Join(", ", recipients) & vbCrLf & message.ToString(), Latin1)
                        writer.WriteLine("250 OK saved")
                    Case "RSET", "NOOP"
                        writer.WriteLine("250 OK")
                    Case "QUIT"
                        writer.WriteLine("221 Bye")
                        Exit While
                    Case Else
                        writer.WriteLine("502 Command not implemented")
                End Select
                line = reader.ReadLine()
            End While
        Catch ex As Exception
            Console.WriteLine("standin smtp: " & ex.Message)
        End Try
        client.Close()
    End Sub

    Private Function Ask(reader As StreamReader, writer As StreamWriter, prompt As String) As String
        writer.WriteLine("334 " & prompt)
        Return reader.ReadLine()
    End Function
End Module

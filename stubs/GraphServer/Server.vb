' Stand-in for two services that can't be had here: the Microsoft sign-in service (MSAL's instance
' discovery and the client-credentials token call, refusing a wrong client secret) and the Microsoft
' Graph mail API, on 127.0.0.1:443 for login.microsoftonline.com and graph.microsoft.com (hosts entries
' and the test CA of servers.sh). The mailboxes are folders of .eml files:
' <root>\<mailbox>\<folder id>\<message id>.eml, with <message id>.read beside a message that is read.
' Usage: GraphServer.exe <certificate.pfx> <root> <client id> <client secret>
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports MimeKit
Imports Newtonsoft.Json.Linq

''' <summary>
''' Main accepts each loopback connection on port 443 and hands it to Serve on a pool task, which
''' reads one request, answers it and closes the connection. Serve routes requests for a login. host
''' to SignIn, and all others, once their bearer token is in the tokens set that SignIn fills, to
''' Mail, which maps the path onto folders and .eml files. Any exception becomes a 404 reply. Tokens
''' are kept until the process ends, unlike the 3599 seconds the token response claims.
''' </summary>
Module Server

    Private certificate As X509Certificate2
    Private root, clientId, clientSecret As String
    Private ReadOnly tokens As New HashSet(Of String)

    Sub Main(ByVal args() As String)
        certificate = New X509Certificate2(args(0), "")
        root = args(1)
        clientId = args(2)
        clientSecret = args(3)
        Dim listener As New TcpListener(IPAddress.Loopback, 443)
        listener.Start()
        Console.WriteLine("Graph stand-in listens on 127.0.0.1:443")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Task.Run(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using ssl As New SslStream(client.GetStream())
                ssl.AuthenticateAsServer(certificate)
                Dim head As String = ReadHead(ssl)
                Dim lines() As String = head.Split({vbCrLf}, StringSplitOptions.None)
                Dim headers = lines.Skip(1).Where(Function(l) l.Contains(":")).ToDictionary(Function(l) l.Substring(0, l.IndexOf(":")).Trim().ToLower(), Function(l) l.Substring(l.IndexOf(":") + 1).Trim())
                If headers.ContainsKey("expect") Then Send(ssl, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                Dim body(If(headers.ContainsKey("content-length"), CInt(headers("content-length")), 0) - 1) As Byte
                Dim read As Integer = 0
                While read < body.Length
                    read += ssl.Read(body, read, body.Length - read)
                End While
                Dim parts() As String = lines(0).Split(" "c)
                Dim status As Integer = 200
                Dim answer As Object
                Console.WriteLine(lines(0))
                Try
                    If headers("host").StartsWith("login.") Then
                        answer = SignIn(parts(0), New Uri("https://login" & parts(1)), Encoding.UTF8.GetString(body), status)
                    ElseIf Not headers.ContainsKey("authorization") OrElse Not tokens.Contains(headers("authorization").Replace("Bearer ", "")) Then
                        status = 401
                        answer = New JObject From {{"error", New JObject From {{"code", "InvalidAuthenticationToken"}}}}
                    Else
                        ' Only the path before ? is used, so query options such as $filter, $top
                        ' or $select are ignored and a listing returns every item in one page,
                        ' where Graph filters and pages it.
                        answer = Mail(parts(0), Uri.UnescapeDataString(parts(1).Split("?"c)(0)).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries).Skip(1).ToArray(), Encoding.UTF8.GetString(body), status)
                    End If
                Catch ex As Exception
                    status = 404
                    answer = New JObject From {{"error", New JObject From {{"code", "ErrorItemNotFound"}, {"message", ex.Message}}}}
                End Try
                Dim content() As Byte = If(TypeOf answer Is Byte(), answer, Encoding.UTF8.GetBytes(answer.ToString()))
                Send(ssl, "HTTP/1.1 " & status & " " & CType(status, HttpStatusCode).ToString() & vbCrLf &
                     "Content-Type: " & If(TypeOf answer Is Byte(), "message/rfc822", "application/json") & vbCrLf &
                     "Content-Length: " & content.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                ssl.Write(content, 0, content.Length)
            End Using
        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.Message)
        End Try
    End Sub

    Private Function ReadHead(ByVal stream As Stream) As String
        Dim head As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Exit Do
            head.Append(ChrW(b))
        Loop Until head.Length > 3 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString()
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal text As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ' MSAL's instance discovery and the client-credentials token call
    Private Function SignIn(ByVal method As String, ByVal url As Uri, ByVal body As String, ByRef status As Integer) As JObject
        If url.AbsolutePath.EndsWith("/discovery/instance") Then
            Dim tenant As String = New Uri(Web.HttpUtility.ParseQueryString(url.Query)("authorization_endpoint")).Segments(1).Trim("/"c)
            Return New JObject From {
                {"tenant_discovery_endpoint", "https://login.microsoftonline.com/" & tenant & "/v2.0/.well-known/openid-configuration"},
                {"metadata", New JArray From {New JObject From {{"preferred_network", "login.microsoftonline.com"}, {"preferred_cache", "login.windows.net"},
                    {"aliases", New JArray From {"login.microsoftonline.com", "login.windows.net"}}}}}}
        End If
        Dim form = Web.HttpUtility.ParseQueryString(body)
        If method <> "POST" OrElse form("grant_type") <> "client_credentials" OrElse form("client_id") <> clientId OrElse form("client_secret") <> clientSecret Then
            status = 401
            Return New JObject From {{"error", "invalid_client"}, {"error_description", "AADSTS7000215: Invalid client secret provided."}}
        End If
        Dim token As String = Guid.NewGuid().ToString("N")
        SyncLock tokens
            tokens.Add(token)
        End SyncLock
        Return New JObject From {{"token_type", "Bearer"}, {"expires_in", 3599}, {"ext_expires_in", 3599}, {"access_token", token}}
    End Function

    ' users/<mailbox>/mailFolders[/<id>/messages] and users/<mailbox>/messages/<id>[/$value|/attachments|/move]
    Private Function Mail(ByVal method As String, ByVal segments() As String, ByVal body As String, ByRef status As Integer) As Object
        Dim mailbox As String = System.IO.Path.Combine(root, segments(1))
        If segments(2).ToLower() = "mailfolders" Then
            If segments.Length = 3 Then
                ' Each folder's id is its directory name, the same as its display name; Graph
                ' gives folders opaque ids apart from their names.
                Return Page(Directory.GetDirectories(mailbox).Select(Function(d) New JObject From {{"id", System.IO.Path.GetFileName(d)}, {"displayName", System.IO.Path.GetFileName(d)}}))
            End If
            Return Page(Directory.GetFiles(System.IO.Path.Combine(mailbox, segments(3)), "*.eml").OrderBy(Function(f) f).Select(Function(f) Describe(f)))
        End If
        Dim file As String = Directory.GetFiles(mailbox, segments(3) & ".eml", SearchOption.AllDirectories).Single()
        Dim action As String = If(segments.Length > 4, segments(4).ToLower(), "")
        If action = "$value" Then Return System.IO.File.ReadAllBytes(file)
        If action = "attachments" Then
            Return Page(MimeMessage.Load(file).Attachments.OfType(Of MimePart).Select(Function(p) New JObject From {
                {"@odata.type", "#microsoft.graph.fileAttachment"}, {"name", p.FileName}, {"contentBytes", Decode(p)}}))
        End If
        Dim read As String = System.IO.Path.ChangeExtension(file, ".read")
        If action = "move" Then
            Dim target As String = System.IO.Path.Combine(mailbox, CStr(JObject.Parse(body)("destinationId")), System.IO.Path.GetFileName(file))
            System.IO.File.Move(file, target)
            If System.IO.File.Exists(read) Then System.IO.File.Move(read, System.IO.Path.ChangeExtension(target, ".read"))
            status = 201
            Return Describe(target)
        ElseIf method = "PATCH" Then
            If CBool(JObject.Parse(body)("isRead")) Then System.IO.File.WriteAllText(read, "") Else System.IO.File.Delete(read)
            Return Describe(file)
        ElseIf method = "DELETE" Then
            System.IO.File.Delete(file)
            System.IO.File.Delete(read)
            status = 204
            Return ""
        End If
        Return Describe(file)
    End Function

    Private Function Page(ByVal items As IEnumerable(Of JObject)) As JObject
        Return New JObject From {{"value", New JArray(items)}}
    End Function

    Private Function Describe(ByVal file As String) As JObject
        Dim message As MimeMessage = MimeMessage.Load(file)
        Return New JObject From {
            {"id", System.IO.Path.GetFileNameWithoutExtension(file)},
            {"subject", message.Subject},
            {"isRead", System.IO.File.Exists(System.IO.Path.ChangeExtension(file, ".read"))},
            {"sentDateTime", message.Date.ToString("o")},
            {"from", Recipient(message.From.Mailboxes.FirstOrDefault())},
            {"toRecipients", New JArray(message.To.Mailboxes.Select(AddressOf Recipient))},
            {"body", New JObject From {{"contentType", If(message.HtmlBody Is Nothing, "text", "html")}, {"content", If(message.HtmlBody, message.TextBody)}}}}
    End Function

    Private Function Recipient(ByVal address As MailboxAddress) As JObject
        Return New JObject From {{"emailAddress", New JObject From {{"name", address.Name}, {"address", address.Address}}}}
    End Function

    Private Function Decode(ByVal part As MimePart) As String
        Using ms As New MemoryStream
            part.Content.DecodeTo(ms)
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

End Module

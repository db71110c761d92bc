' Replacement of Limilabs Mail.dll, which no registry here serves: only the members the service
' calls, with the same namespaces. POP3, IMAP and SMTP go through MailKit, messages through MimeKit.
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports MailKit
Imports MailKit.Search
Imports MimeKit
Imports Limilabs.Mail
Imports Limilabs.Mail.Headers

Namespace Limilabs.Client

    ''' <summary>While Enabled, the protocol trace of new clients goes to Trace with the category "Mail.dll".</summary>
    Public Class Log
        Public Shared Property Enabled As Boolean

        Friend Shared Function Logger() As IProtocolLogger
            Return If(Enabled, CType(New TraceLogger(), IProtocolLogger), New NullProtocolLogger())
        End Function
    End Class

    Friend Class TraceLogger
        Implements IProtocolLogger

        Public Property AuthenticationSecretDetector As IAuthenticationSecretDetector Implements IProtocolLogger.AuthenticationSecretDetector

        Public Sub LogConnect(uri As Uri) Implements IProtocolLogger.LogConnect
            Trace.WriteLine("Connected to " & uri.ToString(), "Mail.dll")
        End Sub

        Public Sub LogClient(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogClient
            Trace.Write("C: " & System.Text.Encoding.UTF8.GetString(buffer, offset, count), "Mail.dll")
        End Sub

        Public Sub LogServer(buffer() As Byte, offset As Integer, count As Integer) Implements IProtocolLogger.LogServer
            Trace.Write("S: " & System.Text.Encoding.UTF8.GetString(buffer, offset, count), "Mail.dll")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs
        Public Property Certificate As X509Certificate
        Public Property SslPolicyErrors As SslPolicyErrors
        Public Property IsValid As Boolean
    End Class

    ''' <summary>
    ''' Connection and login shared by Pop3, Imap and Smtp. A certificate is taken when it has no
    ''' errors, or, when a ServerCertificateValidate handler is added, when the handler sets IsValid.
    ''' </summary>
    Public MustInherit Class ClientBase(Of TClient As MailService)
        Implements IDisposable

        Protected ReadOnly Client As TClient
        Private host As String
        Private port As Integer
        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Protected Sub New(ByVal client As TClient)
            Me.Client = client
            client.ServerCertificateValidationCallback = AddressOf Validate
        End Sub

        Private Function Validate(sender As Object, certificate As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
            Dim e As New ServerCertificateValidateEventArgs With {.Certificate = certificate, .SslPolicyErrors = errors, .IsValid = (errors = SslPolicyErrors.None)}
            RaiseEvent ServerCertificateValidate(Me, e)
            Return e.IsValid
        End Function

        Public Sub Connect(ByVal host As String, ByVal port As Integer)
            Open(host, port, Security.SecureSocketOptions.None)
        End Sub

        Public Sub ConnectSSL(ByVal host As String, ByVal port As Integer)
            Open(host, port, Security.SecureSocketOptions.SslOnConnect)
        End Sub

        ''' <summary>Connects again on the same port, upgraded with STARTTLS.</summary>
        Public Sub StartTLS()
            ' Unlike Mail.dll, which sends STARTTLS on the open connection, this closes the
            ' session and opens a new one, so a login made before this call is lost.
            Client.Disconnect(True)
            Open(host, port, Security.SecureSocketOptions.StartTls)
        End Sub

        Private Sub Open(ByVal host As String, ByVal port As Integer, ByVal options As Security.SecureSocketOptions)
            Me.host = host
            Me.port = port
            Client.Connect(host, port, options)
        End Sub

        Public Sub UseBestLogin(ByVal user As String, ByVal password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub Login(ByVal user As String, ByVal password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub Close()
            Client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Dispose()
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.POP3

    Public Class Pop3
        Inherits ClientBase(Of MailKit.Net.Pop3.Pop3Client)

        Private uids As IList(Of String) = New List(Of String)

        Public Sub New()
            MyBase.New(New MailKit.Net.Pop3.Pop3Client(Log.Logger()))
        End Sub

        Public Function GetAll() As List(Of String)
            uids = Client.GetMessageUids()
            Return uids.ToList()
        End Function

        Public Function GetMessageByUID(ByVal uid As String) As Byte()
            Using ms As New MemoryStream
                Client.GetStream(uids.IndexOf(uid)).CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>Marks the message; the server deletes it when Close ends the session.</summary>
        Public Sub DeleteMessageByUID(ByVal uid As String)
            Client.DeleteMessage(uids.IndexOf(uid))
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.IMAP

    Public Class Flag
        Friend ReadOnly Query As SearchQuery

        Private Sub New(ByVal query As SearchQuery)
            Me.Query = query
        End Sub

        Public Shared ReadOnly All As New Flag(SearchQuery.All)
        Public Shared ReadOnly Unseen As New Flag(SearchQuery.NotSeen)
        Public Shared ReadOnly Seen As New Flag(SearchQuery.Seen)
        Public Shared ReadOnly Flagged As New Flag(SearchQuery.Flagged)
    End Class

    Public Class Imap
        Inherits ClientBase(Of MailKit.Net.Imap.ImapClient)

        Private folder As IMailFolder

        Public Sub New()
            MyBase.New(New MailKit.Net.Imap.ImapClient(Log.Logger()))
        End Sub

        Public Sub SelectInbox()
            folder = Client.Inbox
            folder.Open(FolderAccess.ReadWrite)
        End Sub

        Public Sub [Select](ByVal folderName As String)
            folder = Client.GetFolder(folderName)
            folder.Open(FolderAccess.ReadWrite)
        End Sub

        Public Function Search(ByVal flag As Flag) As List(Of Long)
            Return folder.Search(flag.Query).Select(Function(u) CLng(u.Id)).ToList()
        End Function

        Public Function GetMessageByUID(ByVal uid As Long) As Byte()
            Using ms As New MemoryStream
                folder.GetMessage(New UniqueId(CUInt(uid))).WriteTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        Public Sub MarkMessageSeenByUID(ByVal uid As Long)
            folder.AddFlags(New UniqueId(CUInt(uid)), MessageFlags.Seen, True)
        End Sub

        Public Sub MoveByUID(ByVal uid As Long, ByVal folderName As String)
            folder.MoveTo(New UniqueId(CUInt(uid)), Client.GetFolder(folderName))
        End Sub

        Public Sub DeleteMessageByUID(ByVal uid As Long)
            folder.AddFlags(New UniqueId(CUInt(uid)), MessageFlags.Deleted, True)
            folder.Expunge(New UniqueId() {New UniqueId(CUInt(uid))})
        End Sub
    End Class

End Namespace

Namespace Limilabs.Client.SMTP

    Public Class Smtp
        Inherits ClientBase(Of MailKit.Net.Smtp.SmtpClient)

        Public Sub New()
            MyBase.New(New MailKit.Net.Smtp.SmtpClient(Log.Logger()))
        End Sub

        Public Sub SendMessage(ByVal email As IMail)
            ' Returns nothing, whereas Mail.dll's SendMessage returns a result of the send.
            Client.Send(email.Message)
        End Sub
    End Class

End Namespace

Namespace Limilabs.Mail.Headers

    Public Class MailBox
        Public ReadOnly Property Address As String
        Public ReadOnly Property Name As String

        Public Sub New(ByVal address As String, ByVal name As String)
            Me.Address = address
            Me.Name = name
        End Sub
    End Class

End Namespace

Namespace Limilabs.Mail.MIME

    Public Class MimeData
        Private ReadOnly part As MimePart

        Friend Sub New(ByVal part As MimePart)
            Me.part = part
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return If(part.FileName, "")
            End Get
        End Property

        ''' <summary>The file name without folders and without characters a file name cannot hold.</summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Dim name As String = FileName.Split("\"c, "/"c).Last()
                For Each c As Char In Path.GetInvalidFileNameChars().Concat({":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
                    name = name.Replace(c, "_"c)
                Next
                Return name
            End Get
        End Property

        Public Sub Save(ByVal fileName As String)
            Using fs As New FileStream(fileName, FileMode.Create)
                part.Content.DecodeTo(fs)
            End Using
        End Sub
    End Class

End Namespace

Namespace Limilabs.Mail

    Public Class IMail
        Friend ReadOnly Message As MimeMessage

        Friend Sub New(ByVal message As MimeMessage)
            Me.Message = message
        End Sub

        Public ReadOnly Property From As List(Of MailBox)
            Get
                Return ToMailBoxes(Message.From)
            End Get
        End Property

        Public ReadOnly Property [To] As List(Of MailBox)
            Get
                Return ToMailBoxes(Message.To)
            End Get
        End Property

        Private Shared Function ToMailBoxes(ByVal list As InternetAddressList) As List(Of MailBox)
            Return list.Mailboxes.Select(Function(m) New MailBox(m.Address, m.Name)).ToList()
        End Function

        Public ReadOnly Property Subject As String
            Get
                Return Message.Subject
            End Get
        End Property

        Public ReadOnly Property [Date] As DateTime?
            Get
                If Message.Date = DateTimeOffset.MinValue Then Return Nothing
                Return Message.Date.LocalDateTime
            End Get
        End Property

        Public ReadOnly Property Attachments As List(Of MIME.MimeData)
            Get
                Return Message.Attachments.OfType(Of MimePart)().Select(Function(p) New MIME.MimeData(p)).ToList()
            End Get
        End Property

        ''' <summary>The plain text body, or the HTML body without its tags.</summary>
        Public Function GetBodyAsText() As String
            If Message.TextBody IsNot Nothing Then Return Message.TextBody
            Return System.Net.WebUtility.HtmlDecode(Regex.Replace(If(Message.HtmlBody, ""), "<[^>]*>", ""))
        End Function
    End Class

    Public Class MailBuilder
        Public ReadOnly Property From As New List(Of MailBox)
        Public ReadOnly Property [To] As New List(Of MailBox)
        Public Property Subject As String
        Public Property Html As String

        Public Function CreateFromEml(ByVal eml() As Byte) As IMail
            Return New IMail(MimeMessage.Load(New MemoryStream(eml)))
        End Function

        Public Function Create() As IMail
            Dim message As New MimeMessage()
            message.From.AddRange(From.Select(Function(m) New MailboxAddress(m.Name, m.Address)))
            message.To.AddRange([To].Select(Function(m) New MailboxAddress(m.Name, m.Address)))
            message.Subject = Subject
            message.Body = New BodyBuilder With {.HtmlBody = Html}.ToMessageBody()
            Return New IMail(message)
        End Function
    End Class

End Namespace

Namespace Limilabs.Mail.Fluent

    Public Class Mail
        Private ReadOnly builder As New MailBuilder

        Public Shared Function Html(ByVal text As String) As Mail
            Dim fluent As New Mail
            fluent.builder.Html = text
            Return fluent
        End Function

        Public Function From(ByVal mailbox As MailBox) As Mail
            builder.From.Add(mailbox)
            Return Me
        End Function

        Public Function [To](ByVal mailbox As MailBox) As Mail
            builder.To.Add(mailbox)
            Return Me
        End Function

        Public Function Subject(ByVal text As String) As Mail
            builder.Subject = text
            Return Me
        End Function

        Public Function Create() As IMail
            Return builder.Create()
        End Function
    End Class

End Namespace

Namespace Limilabs.Mail.Templates

    ''' <summary>
    ''' A text with [Name] fields, filled from the properties of the data object, else of the
    ''' permanent data, and [foreach List]...[end] blocks, repeated once per item of that list.
    ''' </summary>
    Public Class Template
        Private ReadOnly text As String
        Private data As Object
        Private permanent As Object

        Private Sub New(ByVal text As String)
            Me.text = text
        End Sub

        Public Shared Function FromFile(ByVal fileName As String) As Template
            Return New Template(File.ReadAllText(fileName))
        End Function

        Public Function DataFrom(ByVal data As Object) As Template
            Me.data = data
            Return Me
        End Function

        Public Function PermanentDataFrom(ByVal data As Object) As Template
            permanent = data
            Return Me
        End Function

        Public Function Render() As String
            Return Fill(text, data)
        End Function

        Private Function Fill(ByVal part As String, ByVal item As Object) As String
            part = Regex.Replace(part, "\[foreach (\w+)\](.*?)\[end\]",
                Function(m) String.Concat(CType(Value(item, m.Groups(1).Value), System.Collections.IEnumerable).Cast(Of Object).Select(Function(i) Fill(m.Groups(2).Value, i))),
                RegexOptions.Singleline)
            Return Regex.Replace(part, "\[(\w+)\]", Function(m) System.Net.WebUtility.HtmlEncode(Convert.ToString(If(Value(item, m.Groups(1).Value), m.Value))))
        End Function

        Private Function Value(ByVal item As Object, ByVal name As String) As Object
            For Each source As Object In {item, permanent}
                Dim p = If(source Is Nothing, Nothing, source.GetType().GetProperty(name))
                If p IsNot Nothing Then Return p.GetValue(source)
            Next
            Return Nothing
        End Function
    End Class

End Namespace

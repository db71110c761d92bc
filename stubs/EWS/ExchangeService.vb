' Replacement of the EWS Managed API (Microsoft.Exchange.WebServices.Data), which no registry here
' serves: only the members the service calls. The mailbox work is handed on to MailKit, over IMAP to
' the host and port of the service's Url (SSL for https); folder ids are IMAP folder names there, and
' another user's mailbox is opened by logging in as "user\mailbox".
Imports System.IO
Imports System.Net
Imports MailKit
Imports MailKit.Net.Imap
Imports MimeKit

Namespace Microsoft.Exchange.WebServices.Data

    Public Enum WellKnownFolderName
        Inbox
    End Enum

    Public Enum BasePropertySet
        FirstClassProperties
    End Enum

    Public Enum DeleteMode
        HardDelete
    End Enum

    Public Class WebCredentials
        Friend ReadOnly Credential As NetworkCredential

        Public Sub New(ByVal username As String, ByVal password As String)
            Credential = New NetworkCredential(username, password)
        End Sub
    End Class

    Public Class Mailbox
        Public ReadOnly Property Address As String

        Public Sub New(ByVal smtpAddress As String)
            Address = smtpAddress
        End Sub
    End Class

    Public Class FolderId
        Friend ReadOnly Name As String
        Friend ReadOnly Mailbox As Mailbox

        Public Sub New(ByVal folderName As WellKnownFolderName, ByVal mailbox As Mailbox)
            ' The folder name argument is ignored and INBOX is always opened. In the EWS Managed
            ' API this constructor names the given well-known folder of that mailbox.
            Name = "INBOX"
            Me.Mailbox = mailbox
        End Sub

        Public Sub New(ByVal uniqueId As String)
            Name = uniqueId
        End Sub
    End Class

    Public Class ItemView
        Friend ReadOnly PageSize As Integer

        Public Sub New(ByVal pageSize As Integer)
            Me.PageSize = pageSize
        End Sub
    End Class

    Public Class PropertyDefinitionBase
    End Class

    Public Class ItemSchema
        Public Shared ReadOnly MimeContent As New PropertyDefinitionBase
    End Class

    Public Class PropertySet
        ''' <summary>
        ''' Both arguments are ignored, and Load below always reads the whole message. In the EWS
        ''' Managed API a property set limits what Load fetches.
        ''' </summary>
        Public Sub New(ByVal basePropertySet As BasePropertySet, ByVal ParamArray additionalProperties() As PropertyDefinitionBase)
        End Sub
    End Class

    Public Class ExchangeService
        Public Property Credentials As WebCredentials
        Public Property Url As Uri

        Public Function FindItems(ByVal parentFolderId As FolderId, ByVal view As ItemView) As List(Of EmailMessage)
            Return Use(parentFolderId,
                Function(client, folder) folder.Fetch(0, -1, MessageSummaryItems.UniqueId Or MessageSummaryItems.Flags).Take(view.PageSize).
                    Select(Function(s) New EmailMessage(Me, parentFolderId, s.UniqueId, s.Flags.Value.HasFlag(MessageFlags.Seen))).ToList())
        End Function

        ''' <summary>Opens the folder in a session of its own, runs the action on it and logs out.</summary>
        Friend Function Use(Of T)(ByVal folderId As FolderId, ByVal action As Func(Of ImapClient, IMailFolder, T)) As T
            Using client As New ImapClient()
                client.Connect(Url.Host, Url.Port, If(Url.Scheme = "https", Security.SecureSocketOptions.SslOnConnect, Security.SecureSocketOptions.None))
                Dim user As String = Credentials.Credential.UserName
                If folderId.Mailbox IsNot Nothing AndAlso folderId.Mailbox.Address <> user Then user &= "\" & folderId.Mailbox.Address
                client.Authenticate(user, Credentials.Credential.Password)
                Dim folder As IMailFolder = client.GetFolder(folderId.Name)
                folder.Open(FolderAccess.ReadWrite)
                Dim result As T = action(client, folder)
                client.Disconnect(True)
                Return result
            End Using
        End Function
    End Class

    Public Class EmailAddress
        Public Property Address As String
    End Class

    Public Class MessageBody
        Public Property Text As String
    End Class

    Public Class MimeContent
        Public Property Content As Byte()
    End Class

    Public Class Attachment
        Public Property Name As String
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Public Property Content As Byte()

        ''' <summary>The content comes with the message here.</summary>
        Public Sub Load()
        End Sub
    End Class

    Public Class EmailMessage
        Private ReadOnly service As ExchangeService
        Private ReadOnly folderId As FolderId
        Private ReadOnly uid As UniqueId

        Public ReadOnly Property IsRead As Boolean
        Public Property Subject As String
        Public Property From As EmailAddress
        Public Property ToRecipients As New List(Of EmailAddress)
        Public Property DateTimeSent As DateTime
        Public Property Body As MessageBody
        Public Property Attachments As New List(Of Attachment)
        Public Property MimeContent As MimeContent

        Friend Sub New(ByVal service As ExchangeService, ByVal folderId As FolderId, ByVal uid As UniqueId, ByVal isRead As Boolean)
            Me.service = service
            Me.folderId = folderId
            Me.uid = uid
            Me.IsRead = isRead
        End Sub

        Public Sub Load(ByVal propertySet As PropertySet)
            Dim message As MimeMessage = service.Use(folderId, Function(client, folder) folder.GetMessage(uid))
            Subject = message.Subject
            From = New EmailAddress With {.Address = message.From.Mailboxes.Select(Function(m) m.Address).FirstOrDefault()}
            ToRecipients = message.To.Mailboxes.Select(Function(m) New EmailAddress With {.Address = m.Address}).ToList()
            DateTimeSent = message.Date.LocalDateTime
            Body = New MessageBody With {.Text = If(message.HtmlBody, message.TextBody)}
            ' Only MimePart attachments are kept, so attached mails are left out of Attachments
            ' and of its count. The EWS Managed API lists them as ItemAttachment entries.
            Attachments = message.Attachments.OfType(Of MimePart).Select(Function(p) CType(New FileAttachment With {.Name = p.FileName, .Content = Decode(p)}, Attachment)).ToList()
            Using ms As New MemoryStream
                message.WriteTo(ms)
                MimeContent = New MimeContent With {.Content = ms.ToArray()}
            End Using
        End Sub

        Private Shared Function Decode(ByVal part As MimePart) As Byte()
            Using ms As New MemoryStream
                part.Content.DecodeTo(ms)
                Return ms.ToArray()
            End Using
        End Function

        Public Sub Move(ByVal destinationFolderId As FolderId)
            service.Use(folderId, Function(client, folder) folder.MoveTo(uid, client.GetFolder(destinationFolderId.Name)))
        End Sub

        Public Sub Delete(ByVal deleteMode As DeleteMode)
            service.Use(folderId, Function(client, folder)
                                      folder.AddFlags(uid, MessageFlags.Deleted, True)
                                      folder.Expunge({uid})
                                      Return True
                                  End Function)
        End Sub
    End Class

End Namespace

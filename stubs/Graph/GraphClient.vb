' Replacement of the Microsoft Graph SDK v4, whose Microsoft.Graph.Core 2.x no registry here serves:
' only the members the service calls. Each request is a real Graph REST call over HttpClient at the
' client's base URL, with the header the authentication provider sets; JSON is read with Newtonsoft.Json.
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Serialization

Namespace Microsoft.Graph

    Public Interface IAuthenticationProvider
        Function AuthenticateRequestAsync(ByVal request As HttpRequestMessage) As Task
    End Interface

    Public Delegate Function AuthenticateRequestAsyncDelegate(ByVal request As HttpRequestMessage) As Task

    Public Class DelegateAuthenticationProvider
        Implements IAuthenticationProvider

        Private ReadOnly authenticate As AuthenticateRequestAsyncDelegate

        Public Sub New(ByVal authenticateRequestAsyncDelegate As AuthenticateRequestAsyncDelegate)
            authenticate = authenticateRequestAsyncDelegate
        End Sub

        Public Function AuthenticateRequestAsync(ByVal request As HttpRequestMessage) As Task Implements IAuthenticationProvider.AuthenticateRequestAsync
            Return authenticate(request)
        End Function
    End Class

    Public Class ServiceException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class GraphServiceClient
        Private Shared ReadOnly Http As New HttpClient
        Private ReadOnly baseUrl As String
        Private ReadOnly provider As IAuthenticationProvider

        Public Sub New(ByVal baseUrl As String, ByVal authenticationProvider As IAuthenticationProvider)
            Me.baseUrl = baseUrl.TrimEnd("/"c)
            provider = authenticationProvider
        End Sub

        Public ReadOnly Property Users As New UsersRequestBuilder(Me, "/users")

        Friend Async Function SendAsync(ByVal method As HttpMethod, ByVal url As String, Optional ByVal body As Object = Nothing) As Task(Of HttpResponseMessage)
            Dim request As New HttpRequestMessage(method, baseUrl & url)
            If body IsNot Nothing Then
                Dim settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .ContractResolver = New CamelCasePropertyNamesContractResolver()}
                request.Content = New StringContent(JsonConvert.SerializeObject(body, settings), Text.Encoding.UTF8, "application/json")
            End If
            Await provider.AuthenticateRequestAsync(request)
            Dim response As HttpResponseMessage = Await Http.SendAsync(request)
            If Not response.IsSuccessStatusCode Then
                ' The status code is kept only in the message text. The SDK's ServiceException
                ' also carries it as a StatusCode property, with a parsed Error.
                Throw New ServiceException("Code: " & CInt(response.StatusCode) & " " & Await response.Content.ReadAsStringAsync())
            End If
            Return response
        End Function
    End Class

    ''' <summary>A URL under the client, to which each builder adds its segment.</summary>
    Public Class RequestBuilder
        Protected ReadOnly Client As GraphServiceClient
        Protected ReadOnly Url As String

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String)
            Me.Client = client
            Me.Url = url
        End Sub

        Protected Function Child(ByVal segment As String) As String
            Return Url & "/" & Uri.EscapeDataString(segment)
        End Function
    End Class

    ''' <summary>A URL whose request answers a T, with the body a POST sends.</summary>
    Public Class RequestBuilder(Of T)
        Inherits RequestBuilder

        Private ReadOnly body As Object

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String, Optional ByVal body As Object = Nothing)
            MyBase.New(client, url)
            Me.body = body
        End Sub

        Public Function Request() As GraphRequest(Of T)
            Return New GraphRequest(Of T)(Client, Url, body)
        End Function
    End Class

    Public Class UsersRequestBuilder
        Inherits RequestBuilder

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String)
            MyBase.New(client, url)
        End Sub

        Default Public ReadOnly Property Item(ByVal id As String) As UserRequestBuilder
            Get
                Return New UserRequestBuilder(Client, Child(id))
            End Get
        End Property
    End Class

    ''' <summary>A user, or a mail folder of it: both have Messages.</summary>
    Public Class UserRequestBuilder
        Inherits RequestBuilder

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String)
            MyBase.New(client, url)
        End Sub

        Public ReadOnly Property MailFolders As MailFoldersRequestBuilder
            Get
                Return New MailFoldersRequestBuilder(Client, Url & "/mailFolders")
            End Get
        End Property

        Public ReadOnly Property Messages As MessagesRequestBuilder
            Get
                Return New MessagesRequestBuilder(Client, Url & "/messages")
            End Get
        End Property
    End Class

    Public Class MailFoldersRequestBuilder
        Inherits RequestBuilder(Of IUserMailFoldersCollectionPage)

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String)
            MyBase.New(client, url)
        End Sub

        Default Public ReadOnly Property Item(ByVal id As String) As UserRequestBuilder
            Get
                Return New UserRequestBuilder(Client, Child(id))
            End Get
        End Property
    End Class

    Public Class MessagesRequestBuilder
        Inherits RequestBuilder(Of IMailFolderMessagesCollectionPage)

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String)
            MyBase.New(client, url)
        End Sub

        Default Public ReadOnly Property Item(ByVal id As String) As MessageRequestBuilder
            Get
                Return New MessageRequestBuilder(Client, Child(id))
            End Get
        End Property
    End Class

    Public Class MessageRequestBuilder
        Inherits RequestBuilder(Of Message)

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String)
            MyBase.New(client, url)
        End Sub

        Public ReadOnly Property Content As RequestBuilder(Of Stream)
            Get
                Return New RequestBuilder(Of Stream)(Client, Url & "/$value")
            End Get
        End Property

        Public ReadOnly Property Attachments As RequestBuilder(Of IMessageAttachmentsCollectionPage)
            Get
                Return New RequestBuilder(Of IMessageAttachmentsCollectionPage)(Client, Url & "/attachments")
            End Get
        End Property

        Public Function Move(ByVal destinationId As String) As RequestBuilder(Of Message)
            Return New RequestBuilder(Of Message)(Client, Url & "/move", New With {.DestinationId = destinationId})
        End Function
    End Class

    ''' <summary>One request: GET reads the JSON answer (its "value" list for a page) or the raw stream.</summary>
    Public Class GraphRequest(Of T)
        Private ReadOnly client As GraphServiceClient
        Private ReadOnly url As String
        Private ReadOnly body As Object

        Friend Sub New(ByVal client As GraphServiceClient, ByVal url As String, Optional ByVal body As Object = Nothing)
            Me.client = client
            Me.url = url
            Me.body = body
        End Sub

        Public Async Function GetAsync() As Task(Of T)
            Dim response As HttpResponseMessage = Await client.SendAsync(HttpMethod.Get, url)
            If GetType(T) Is GetType(Stream) Then Return CObj(Await response.Content.ReadAsStreamAsync())
            Dim json As JToken = JToken.Parse(Await response.Content.ReadAsStringAsync())
            ' Only the first page of a collection is returned: @odata.nextLink is dropped and the
            ' page has no NextPageRequest, unlike the SDK's collection pages.
            Return If(json("value"), json).ToObject(Of T)()
        End Function

        Public Async Function UpdateAsync(ByVal message As Message) As Task(Of T)
            Dim response As HttpResponseMessage = Await client.SendAsync(New HttpMethod("PATCH"), url, message)
            Return JToken.Parse(Await response.Content.ReadAsStringAsync()).ToObject(Of T)()
        End Function

        Public Async Function PostAsync() As Task(Of T)
            Dim response As HttpResponseMessage = Await client.SendAsync(HttpMethod.Post, url, body)
            Return JToken.Parse(Await response.Content.ReadAsStringAsync()).ToObject(Of T)()
        End Function

        Public Function DeleteAsync() As Task
            Return client.SendAsync(HttpMethod.Delete, url)
        End Function
    End Class

    Public Class IUserMailFoldersCollectionPage
        Inherits List(Of MailFolder)
    End Class

    Public Class IMailFolderMessagesCollectionPage
        Inherits List(Of Message)
    End Class

    Public Class IMessageAttachmentsCollectionPage
        Inherits List(Of Attachment)
    End Class

    Public Class MailFolder
        Public Property Id As String
        Public Property DisplayName As String
    End Class

    Public Class EmailAddress
        Public Property Address As String
    End Class

    Public Class Recipient
        Public Property EmailAddress As EmailAddress
    End Class

    Public Class ItemBody
        Public Property Content As String
    End Class

    Public Class Message
        Public Property Id As String
        Public Property Subject As String
        Public Property IsRead As Boolean?
        Public Property From As Recipient
        Public Property ToRecipients As List(Of Recipient)
        Public Property SentDateTime As DateTimeOffset?
        Public Property Body As ItemBody
    End Class

    <JsonConverter(GetType(AttachmentConverter))>
    Public Class Attachment
        Public Property Name As String
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Public Property ContentBytes As Byte()
    End Class

    ''' <summary>Reads an attachment as a FileAttachment when its @odata.type says so.</summary>
    Friend Class AttachmentConverter
        Inherits JsonConverter

        Public Overrides ReadOnly Property CanWrite As Boolean = False

        Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
            Return GetType(Attachment).IsAssignableFrom(objectType)
        End Function

        Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
            Dim item As JObject = JObject.Load(reader)
            ' Any other attachment type, such as an item or reference attachment, becomes a plain
            ' Attachment here. The SDK gives its ItemAttachment or ReferenceAttachment instead.
            Dim attachment As Attachment = If(CStr(item("@odata.type")) = "#microsoft.graph.fileAttachment", New FileAttachment(), New Attachment())
            serializer.Populate(item.CreateReader(), attachment)
            Return attachment
        End Function

        Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
            Throw New NotSupportedException()
        End Sub
    End Class

End Namespace

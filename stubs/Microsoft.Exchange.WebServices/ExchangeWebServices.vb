' Stand-in for the EWS Managed API (Microsoft.Exchange.WebServices.Data): the members src/comprobar_reservas.vb uses,
' working on the mail store on disk (MailStore.vb). The mailbox is the impersonated address.
Imports System.IO
Imports MimeKit

Namespace Microsoft.Exchange.WebServices.Data
    Public Enum WellKnownFolderName
        MsgFolderRoot
        Inbox
    End Enum
    Public Enum ConnectingIdType
        SmtpAddress
    End Enum
    Public Enum BasePropertySet
        IdOnly
        FirstClassProperties
    End Enum
    Public Enum BodyType
        HTML
        Text
    End Enum
    Public Enum DeleteMode
        MoveToDeletedItems
    End Enum

    Public Class OAuthCredentials
        Public Sub New(token As String)
            ' The token is only checked for being non-empty and is then dropped; no request ever
            ' carries it, whereas the real class sends it as the bearer token.
            If String.IsNullOrEmpty(token) Then Throw New ArgumentNullException(NameOf(token))
        End Sub
    End Class
    Public Class ImpersonatedUserId
        Public ReadOnly Property Id As String
        ''' <summary>
        ''' idType is ignored, and the id is always taken as the mailbox's address in the store.
        ''' </summary>
        Public Sub New(idType As ConnectingIdType, id As String)
            Me.Id = id
        End Sub
    End Class

    Public Class PropertyDefinition
    End Class
    Public NotInheritable Class ItemSchema
        Public Shared ReadOnly Subject As New PropertyDefinition, DateTimeReceived As New PropertyDefinition
    End Class
    Public Class PropertySet
        Public Property RequestedBodyType As BodyType?
        ''' <summary>
        ''' Both arguments are ignored and RequestedBodyType is never read: summaries always carry
        ''' Subject and DateTimeReceived, and Load takes HTML whenever the message has it, whereas
        ''' the real API returns the requested properties and body type.
        ''' </summary>
        Public Sub New(basePropertySet As BasePropertySet, ParamArray additionalProperties As PropertyDefinition())
        End Sub
    End Class
    Public Class FolderView
        Public Property PageSize As Integer
        Public Sub New(pageSize As Integer)
            Me.PageSize = pageSize
        End Sub
    End Class
    Public Class ItemView
        Inherits FolderView
        Public Property PropertySet As PropertySet
        Public Sub New(pageSize As Integer)
            MyBase.New(pageSize)
        End Sub
    End Class

    Public Class Folder
        Public ReadOnly Property DisplayName As String
        Friend Sub New(displayName As String)
            Me.DisplayName = displayName
        End Sub
    End Class
    Public Class FindFoldersResults
        Inherits ObjectModel.ReadOnlyCollection(Of Folder)
        Friend Sub New(carpetas As IList(Of Folder))
            MyBase.New(carpetas)
        End Sub
    End Class
    Public Class FindItemsResults(Of TItem As Item)
        Public ReadOnly Property Items As New ObjectModel.Collection(Of TItem)
    End Class

    Public Class ExchangeService
        Public Property Url As Uri
        Public Property Credentials As OAuthCredentials
        Public Property ImpersonatedUserId As ImpersonatedUserId
        ''' <summary>
        ''' Headers put here are never read; the real service sends them with each request.
        ''' </summary>
        Public ReadOnly Property HttpHeaders As New Dictionary(Of String, String)

        Friend ReadOnly Property Buzon As String
            Get
                If Url Is Nothing OrElse Credentials Is Nothing Then Throw New InvalidOperationException("Url and Credentials must be set")
                If String.IsNullOrEmpty(ImpersonatedUserId?.Id) Then Throw New InvalidOperationException("No mailbox: ImpersonatedUserId is not set")
                Return ImpersonatedUserId.Id
            End Get
        End Property

        ' The mailbox's folders (it always has Inbox, Deleted Items and Sent Items).
        Public Function FindFolders(parentFolderName As WellKnownFolderName, view As FolderView) As FindFoldersResults
            ' parentFolderName is ignored and no server is contacted: the result is the mailbox's
            ' top-level store folders by name, not the hierarchy under the given root.
            MailStore.Carpeta(Buzon, MailStore.DeletedItems) : MailStore.Carpeta(Buzon, MailStore.SentItems)
            Dim raiz = Path.GetDirectoryName(MailStore.Carpeta(Buzon, MailStore.Inbox))
            Dim nombres = Directory.GetDirectories(raiz).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d, StringComparer.Ordinal)
            Return New FindFoldersResults(nombres.Take(view.PageSize).Select(Function(d) New Folder(d)).ToList())
        End Function

        ' Inbox messages in arrival order with their summary (no body until Load).
        Public Function FindItems(parentFolderName As WellKnownFolderName, view As ItemView) As FindItemsResults(Of Item)
            ' parentFolderName and view.PropertySet are ignored, so items always come from the
            ' store's Inbox.
            Dim r As New FindItemsResults(Of Item)
            For Each f In MailStore.Listar(Buzon, MailStore.Inbox).Take(view.PageSize)
                Dim m As New EmailMessage(Me) With {.Fichero = f}
                m.Leer(False)
                r.Items.Add(m)
            Next
            Return r
        End Function
    End Class

    Public Class MessageBody
        Public Property BodyType As BodyType
        Public Property Text As String
        Public Sub New(bodyType As BodyType, text As String)
            Me.BodyType = bodyType : Me.Text = text
        End Sub
    End Class
    Public Class EmailAddress
        Public Property Address As String
    End Class
    Public Class EmailAddressCollection
        Inherits List(Of EmailAddress)
        Public Overloads Function Add(smtpAddress As String) As EmailAddress
            Dim d As New EmailAddress With {.Address = smtpAddress}
            MyBase.Add(d)
            Return d
        End Function
    End Class

    Public Class Item
        Friend ReadOnly Service As ExchangeService
        Friend Fichero As String ' the message's file in the store (Nothing until saved)
        Public Property Subject As String
        Public Property Body As MessageBody
        Public ReadOnly Property DateTimeReceived As DateTime

        Friend Sub New(service As ExchangeService)
            Me.Service = service
        End Sub

        ' Reads the stored message: the summary, and the body (HTML where it has one, else text) when asked.
        Friend Overridable Function Leer(conCuerpo As Boolean) As MimeMessage
            Dim m = MimeMessage.Load(Fichero)
            Subject = m.Subject
            _DateTimeReceived = MailStore.Llegada(Fichero)
            If conCuerpo Then Body = If(m.HtmlBody IsNot Nothing, New MessageBody(BodyType.HTML, m.HtmlBody), New MessageBody(BodyType.Text, If(m.TextBody, "")))
            Return m
        End Function

        Public Sub Load()
            Leer(True)
        End Sub

        Public Sub Delete(deleteMode As DeleteMode)
            If Fichero Is Nothing Then Throw New InvalidOperationException("This item has not been saved")
            Fichero = MailStore.Mover(Fichero, Service.Buzon, MailStore.DeletedItems)
        End Sub
    End Class

    Public Class EmailMessage
        Inherits Item
        Public Property From As EmailAddress
        Public ReadOnly Property ToRecipients As New EmailAddressCollection
        Public ReadOnly Property BccRecipients As New EmailAddressCollection

        Public Sub New(service As ExchangeService)
            MyBase.New(service)
        End Sub

        Friend Overrides Function Leer(conCuerpo As Boolean) As MimeMessage
            Dim m = MyBase.Leer(conCuerpo)
            From = m.From.Mailboxes.Select(Function(d) New EmailAddress With {.Address = d.Address}).FirstOrDefault()
            Return m
        End Function

        ' Sends from the mailbox: delivered to each To and Bcc Inbox, a copy (with Bcc) kept in its Sent Items.
        Public Sub SendAndSaveCopy()
            Dim buzon = Service.Buzon
            If ToRecipients.Count + BccRecipients.Count = 0 Then Throw New InvalidOperationException("At least one recipient is required")
            Dim m As New MimeMessage With {.Subject = If(Subject, ""), .Date = DateTimeOffset.Now}
            m.From.Add(MailboxAddress.Parse(buzon))
            m.To.AddRange(ToRecipients.Select(Function(d) MailboxAddress.Parse(d.Address)))
            Dim cuerpo As New TextPart(If(Body?.BodyType = BodyType.Text, "plain", "html"))
            cuerpo.SetText("utf-8", If(Body?.Text, ""))
            m.Body = cuerpo
            For Each d In ToRecipients.Concat(BccRecipients)
                MailStore.Guardar(d.Address, MailStore.Inbox, m)
            Next
            m.Bcc.AddRange(BccRecipients.Select(Function(d) MailboxAddress.Parse(d.Address)))
            Fichero = MailStore.Guardar(buzon, MailStore.SentItems, m)
            From = New EmailAddress With {.Address = buzon}
        End Sub
    End Class
End Namespace

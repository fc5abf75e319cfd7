' Stand-in for OpenPop.NET (OpenPop.Pop3, OpenPop.Mime): the members src/funciones_publicas.vb uses, working on the
' mail store on disk (MailStore.vb). The mailbox is the authenticated user's Inbox; host, port and password are not used.
Imports System.IO
Imports MimeKit

Namespace OpenPop.Pop3
    Public Class Pop3Client
        Implements IDisposable
        Private ficheros As String() ' the maildrop numbered at authentication: message n = ficheros(n - 1), arrival order
        Private ReadOnly marcados As New HashSet(Of Integer)
        ' Maildrops held by a session: as in POP3, the lock is taken at authentication and let go at QUIT.
        Private Shared ReadOnly bloqueados As New HashSet(Of String)
        Private buzon As String

        Public Sub Connect(hostname As String, port As Integer, useSsl As Boolean)
        End Sub

        Public Sub Authenticate(username As String, password As String)
            SyncLock bloqueados
                If Not bloqueados.Add(username.ToLowerInvariant()) Then Throw New InvalidOperationException("-ERR maildrop already locked")
            End SyncLock
            buzon = username.ToLowerInvariant()
            ficheros = MailStore.Listar(username, MailStore.Inbox)
        End Sub

        Private Function Fichero(messageNumber As Integer) As String
            If messageNumber < 1 OrElse messageNumber > ficheros.Length OrElse marcados.Contains(messageNumber) Then
                Throw New ArgumentOutOfRangeException(NameOf(messageNumber), messageNumber, "No such message")
            End If
            Return ficheros(messageNumber - 1)
        End Function

        ' Like STAT: messages marked for deletion are not counted.
        Public Function GetMessageCount() As Integer
            Return ficheros.Length - marcados.Count
        End Function

        Public Function GetMessage(messageNumber As Integer) As OpenPop.Mime.Message
            Return New OpenPop.Mime.Message(MimeMessage.Load(Fichero(messageNumber)))
        End Function

        ' Marks only; the message leaves the mailbox when the client is disposed (QUIT), which also lets go of the lock.
        Public Sub DeleteMessage(messageNumber As Integer)
            Fichero(messageNumber)
            marcados.Add(messageNumber)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If ficheros IsNot Nothing Then
                For Each n In marcados
                    File.Delete(ficheros(n - 1))
                Next
            End If
            ficheros = Nothing : marcados.Clear()
            SyncLock bloqueados
                If buzon IsNot Nothing Then bloqueados.Remove(buzon)
            End SyncLock
            buzon = Nothing
        End Sub
    End Class
End Namespace

Namespace OpenPop.Mime
    Public Class Message
        Private ReadOnly mime As MimeMessage
        Public ReadOnly Property Headers As Header.MessageHeader

        Friend Sub New(m As MimeMessage)
            mime = m
            Headers = New Header.MessageHeader(m)
        End Sub

        Public Function FindFirstHtmlVersion() As MessagePart
            Dim p = mime.BodyParts.OfType(Of TextPart)().FirstOrDefault(Function(t) t.IsHtml)
            Return If(p Is Nothing, Nothing, New MessagePart(p))
        End Function
    End Class

    Public Class MessagePart
        Private ReadOnly parte As TextPart
        Friend Sub New(p As TextPart)
            parte = p
        End Sub
        Public Function GetBodyAsText() As String
            Return parte.Text
        End Function
    End Class
End Namespace

Namespace OpenPop.Mime.Header
    Public Class MessageHeader
        Public ReadOnly Property From As RfcMailAddress
        Public ReadOnly Property Subject As String
        ' The Date header in UTC; DateTime.MinValue when there is none.
        Public ReadOnly Property DateSent As DateTime

        Friend Sub New(m As MimeMessage)
            Dim d = m.From.Mailboxes.FirstOrDefault()
            If d IsNot Nothing Then From = New RfcMailAddress(d.Address)
            Subject = If(m.Subject, "")
            DateSent = If(m.Headers.Contains(HeaderId.Date), m.Date.UtcDateTime, DateTime.MinValue)
        End Sub
    End Class

    Public Class RfcMailAddress
        Public ReadOnly Property Address As String
        Friend Sub New(address As String)
            Me.Address = address
        End Sub
    End Class
End Namespace

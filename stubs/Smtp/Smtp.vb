' Stand-in for the SMTP server smtp.office365.com:587: STARTTLS, AUTH LOGIN/PLAIN, and delivery of each message
' into the mail store (MailStore.vb): one copy in the Inbox of every envelope recipient (RCPT TO, so Bcc too).
' Certificate $STUBS_RUN/certs/smtp.office365.com.pem/.key (stubs/certs.sh); env MAIL_STORE is the store's root.
Imports System.Buffers
Imports System.IO
Imports System.Net
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MimeKit
Imports SmtpServer
Imports SmtpServer.Authentication
Imports SmtpServer.ComponentModel
Imports SmtpServer.Mail
Imports SmtpServer.Protocol
Imports SmtpServer.Storage

Module Smtp
    Function Certificado(nombre As String) As String
        Return Path.Combine(If(Environment.GetEnvironmentVariable("STUBS_RUN"), "/tmp/comprobarreservas-run"), "certs", nombre)
    End Function

    Class Buzones
        Inherits MessageStore
        Public Overrides Function SaveAsync(contexto As ISessionContext, transaccion As IMessageTransaction, datos As ReadOnlySequence(Of Byte), ct As CancellationToken) As Task(Of SmtpResponse)
            Dim mensaje = MimeMessage.Load(New MemoryStream(datos.ToArray()))
            For Each destino In transaccion.To
                Console.WriteLine($"{transaccion.From.AsAddress()} -> {destino.AsAddress()}: {mensaje.Subject}")
                MailStore.Guardar(destino.AsAddress(), MailStore.Inbox, mensaje)
            Next
            Return Task.FromResult(SmtpResponse.Ok)
        End Function
    End Class

    Function Aceptar(usuario As String, clave As String) As Boolean
        Return usuario <> "" AndAlso clave <> ""
    End Function

    <System.Runtime.InteropServices.DllImport("libc")>
    Function setenv(nombre As String, valor As String, sobrescribir As Integer) As Integer
    End Function

    Sub Main(args As String())
        ' Mono's SmtpClient speaks only TLS 1.0 after STARTTLS; OpenSSL 3 allows it only at security level 0.
        ' OpenSSL reads OPENSSL_CONF when first used, so it is set (in the native environment) before any TLS work.
        Dim cnf = Path.Combine(Path.GetTempPath(), "smtp-stand-in-openssl.cnf")
        File.WriteAllText(cnf, String.Join(vbLf, {"openssl_conf = c", "[c]", "ssl_conf = s", "[s]", "system_default = d", "[d]",
                                             "MinProtocol = TLSv1", "CipherString = DEFAULT:@SECLEVEL=0", ""}))
        setenv("OPENSSL_CONF", cnf, 1)
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("MAIL_STORE")) Then Console.Error.WriteLine("MAIL_STORE is not set") : Environment.Exit(2)
        Dim cert = X509Certificate2.CreateFromPemFile(Certificado("smtp.office365.com.pem"), Certificado("smtp.office365.com.key"))
        Dim opciones = New SmtpServerOptionsBuilder().ServerName("smtp.office365.com").
            Endpoint(Sub(b) b.Endpoint(New IPEndPoint(IPAddress.Loopback, 587)).IsSecure(False).Certificate(cert).
                         AuthenticationRequired(True).AllowUnsecureAuthentication(False).
                         SupportedSslProtocols(SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12 Or SslProtocols.Tls13)).Build()
        Dim servicios As New ServiceProvider()
        servicios.Add(New Buzones())
        servicios.Add(New DelegatingUserAuthenticator(AddressOf Aceptar))
        Dim servidor As New SmtpServer.SmtpServer(opciones, servicios)
        Console.WriteLine("SMTP on 127.0.0.1:587")
        servidor.StartAsync(CancellationToken.None).Wait()
    End Sub
End Module

' Stand-in for the SMTP server smtp.office365.com:587: STARTTLS, AUTH LOGIN/PLAIN, and delivery of each message
' into the mail store (MailStore.vb): one copy in the Inbox of every envelope recipient (RCPT TO, so Bcc too).
' Args: [cert.pem key.pem]  (else env SMTP_CERT/SMTP_KEY, else $STUBS_RUN/certs/smtp.office365.com.pem/.key)
' Env MAIL_STORE (required); optional SMTP_USER / SMTP_PASSWORD: when set, only those credentials are accepted.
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
    Function Opcion(args As String(), i As Integer, env As String, nombre As String) As String
        If args.Length > i Then Return args(i)
        If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable(env)) Then Return Environment.GetEnvironmentVariable(env)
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
        Dim u = Environment.GetEnvironmentVariable("SMTP_USER"), c = Environment.GetEnvironmentVariable("SMTP_PASSWORD")
        Return usuario <> "" AndAlso clave <> "" AndAlso (String.IsNullOrEmpty(u) OrElse String.Equals(u, usuario, StringComparison.OrdinalIgnoreCase)) AndAlso
               (String.IsNullOrEmpty(c) OrElse c = clave)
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
        Dim cert = X509Certificate2.CreateFromPemFile(Opcion(args, 0, "SMTP_CERT", "smtp.office365.com.pem"),
                                                      Opcion(args, 1, "SMTP_KEY", "smtp.office365.com.key"))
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

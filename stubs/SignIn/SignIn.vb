' Stand-in for Microsoft's sign-in service (login.microsoftonline.com): what MSAL's AcquireTokenForClient asks for,
' i.e. instance discovery (GET /common/discovery/instance) and the client-credentials token (POST /<tenant>/oauth2/v2.0/token).
' HTTPS on 127.0.0.1:443 with $STUBS_RUN/certs/login.microsoftonline.com.pem/.key (stubs/certs.sh).
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Logging

Module SignIn
    Function Certificado(nombre As String) As String
        Return IO.Path.Combine(If(Environment.GetEnvironmentVariable("STUBS_RUN"), "/tmp/comprobarreservas-run"), "certs", nombre)
    End Function

    Sub Main(args As String())
        Dim cert = X509Certificate2.CreateFromPemFile(Certificado("login.microsoftonline.com.pem"), Certificado("login.microsoftonline.com.key"))
        Dim builder = WebApplication.CreateBuilder(New WebApplicationOptions With {.ContentRootPath = AppContext.BaseDirectory})
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        builder.WebHost.ConfigureKestrel(Sub(k) k.Listen(IPAddress.Loopback, 443, Sub(l) l.UseHttps(cert)))
        Dim app = builder.Build()
        app.Run(AddressOf Atender)
        app.Start()
        System.Console.WriteLine("Sign-in on https://127.0.0.1:443")
        app.WaitForShutdown()
    End Sub

    ' A JSON object from name/value pairs.
    Function Obj(ParamArray nv As Object()) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        For i = 0 To nv.Length - 2 Step 2
            d(CStr(nv(i))) = nv(i + 1)
        Next
        Return d
    End Function

    Function Json(ctx As HttpContext, estado As Integer, datos As Object) As Task
        ctx.Response.StatusCode = estado
        ctx.Response.ContentType = "application/json; charset=utf-8"
        Return ctx.Response.WriteAsync(JsonSerializer.Serialize(datos))
    End Function

    Function Fallo(ctx As HttpContext, estado As Integer, codigo As String, texto As String) As Task
        Return Json(ctx, estado, Obj("error", codigo, "error_description", texto))
    End Function

    Function B64(texto As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(texto)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Async Function Atender(ctx As HttpContext) As Task
        Dim req = ctx.Request
        System.Console.WriteLine($"{req.Method} {req.Path}{req.QueryString}")
        Dim raiz = "https://" & req.Host.Value, host = req.Host.Host
        Dim partes = req.Path.Value.Trim("/"c).Split("/"c)
        Dim tenant = partes(0), ruta = String.Join("/", partes.Skip(1))

        If req.Method = "GET" AndAlso ruta = "discovery/instance" Then
            Dim aut As Uri = Nothing ' authorization_endpoint=https://host/<tenant>/oauth2/v2.0/authorize
            If Not Uri.TryCreate(req.Query("authorization_endpoint").ToString(), UriKind.Absolute, aut) Then
                Await Fallo(ctx, 400, "invalid_request", "authorization_endpoint missing") : Return
            End If
            Await Json(ctx, 200, Obj("tenant_discovery_endpoint", $"{raiz}/{aut.Segments(1).Trim("/"c)}/v2.0/.well-known/openid-configuration",
                                     "api-version", "1.1", "metadata", {Obj("preferred_network", host, "preferred_cache", host, "aliases", {host})}))
        ElseIf req.Method = "POST" AndAlso ruta = "oauth2/v2.0/token" Then
            If Not req.HasFormContentType Then Await Fallo(ctx, 400, "invalid_request", "form body expected") : Return
            Dim f = Await req.ReadFormAsync()
            Dim id = f("client_id").ToString(), secreto = f("client_secret").ToString(), scope = f("scope").ToString()
            ' Any non-empty client_id and client_secret are accepted and the tenant is not
            ' checked, whereas the real service rejects credentials that do not belong to a
            ' registered application.
            If id = "" OrElse secreto = "" OrElse Not scope.EndsWith("/.default") Then
                Await Fallo(ctx, 401, "invalid_client", "client_id, client_secret and a <resource>/.default scope expected") : Return
            End If
            ' An unsigned JWT issued to the client that asked (nothing here checks its signature).
            Dim ahora = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
            Dim carga = JsonSerializer.Serialize(Obj("aud", scope.Substring(0, scope.Length - 9), "iss", $"{raiz}/{tenant}/v2.0", "iat", ahora,
                                                     "nbf", ahora, "exp", ahora + 3600, "appid", id, "tid", tenant, "jti", Guid.NewGuid().ToString()))
            Await Json(ctx, 200, Obj("token_type", "Bearer", "expires_in", 3599, "ext_expires_in", 3599,
                                     "access_token", B64("{""alg"":""none"",""typ"":""JWT""}") & "." & B64(carga) & "."))
        Else
            ' Only the two endpoints above answer; every other path gets 404, including the
            ' openid-configuration document that the discovery answer points to.
            Await Fallo(ctx, 404, "invalid_request", "no such endpoint: " & req.Method & " " & req.Path.Value)
        End If
    End Function
End Module

' Stand-in for the mailboxes behind Exchange Online (EWS), POP3 and SMTP: a mail store on disk.
' $MAIL_STORE/<address lower-case>/<folder>/<yyyyMMddHHmmssfffffff>-<guid>.eml ; names sort in arrival order.
Imports System
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports MimeKit

Friend Module MailStore
    Public Const Inbox As String = "Inbox", DeletedItems As String = "Deleted Items", SentItems As String = "Sent Items"
    Private ReadOnly bloqueo As New Object
    Private ultimo As DateTime

    ' Folder of an address (created if missing).
    Public Function Carpeta(direccion As String, nombre As String) As String
        Dim raiz = Environment.GetEnvironmentVariable("MAIL_STORE")
        If String.IsNullOrEmpty(raiz) Then Throw New InvalidOperationException("MAIL_STORE is not set")
        Dim ruta = Path.Combine(raiz, direccion.Trim().ToLowerInvariant(), nombre)
        Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    ' A new file name, later than any given before by this process.
    Private Function NuevoNombre() As String
        Dim t = DateTime.Now
        SyncLock bloqueo
            If t <= ultimo Then t = ultimo.AddTicks(1)
            ultimo = t
        End SyncLock
        Return t.ToString("yyyyMMddHHmmssfffffff", CultureInfo.InvariantCulture) & "-" & Guid.NewGuid().ToString() & ".eml"
    End Function

    ' Saves a message into an address's folder; returns its file.
    Public Function Guardar(direccion As String, nombre As String, mensaje As MimeMessage) As String
        Dim ruta = Path.Combine(Carpeta(direccion, nombre), NuevoNombre())
        mensaje.WriteTo(ruta & ".tmp")
        File.Move(ruta & ".tmp", ruta)
        Return ruta
    End Function

    ' Files of an address's folder, in arrival order.
    Public Function Listar(direccion As String, nombre As String) As String()
        Dim ruta = Carpeta(direccion, nombre)
        Dim ficheros = Directory.GetFiles(ruta).Where(Function(f) Path.GetExtension(f) = ".eml").ToArray()
        Array.Sort(ficheros, StringComparer.Ordinal)
        Return ficheros
    End Function

    ' Moves a message file into another folder of the address (same name: arrival time kept).
    Public Function Mover(fichero As String, direccion As String, nombre As String) As String
        Dim ruta = Path.Combine(Carpeta(direccion, nombre), Path.GetFileName(fichero))
        File.Move(fichero, ruta)
        Return ruta
    End Function

    ' Arrival time (local) from the file name.
    Public Function Llegada(fichero As String) As DateTime
        Dim t As DateTime
        If DateTime.TryParseExact(Path.GetFileName(fichero).Split("-"c)(0), "yyyyMMddHHmmssfffffff", CultureInfo.InvariantCulture, DateTimeStyles.None, t) Then Return t
        Return File.GetLastWriteTime(fichero)
    End Function
End Module

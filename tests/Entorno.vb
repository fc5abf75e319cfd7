Imports System.IO
Imports System.Net.Mail
Imports Microsoft.Data.SqlClient
Imports MimeKit

' Las pruebas comparten la base de datos y el almacén de correo: una tras otra.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lo que las pruebas preparan y leen: filas a través de ExecuteCMD del módulo, correos a través del SMTP y el almacén.
''' </summary>
Public Module Entorno
    Public ReadOnly Saga As String = "Server=127.0.0.1,1433;Database=saga;User Id=sa;Password=sa;Encrypt=False"

    ''' <summary>Ejecuta una sentencia con sus valores como parámetros @p0, @p1...</summary>
    Public Function Consultar(sql As String, ParamArray valores() As Object) As DataTable
        Dim comando As New SqlCommand(sql)
        For i = 0 To valores.Length - 1
            comando.Parameters.AddWithValue("@p" & i, If(valores(i), DBNull.Value))
        Next
        Dim datos = funciones_publicas.ExecuteCMD(comando)
        Return If(datos.Tables.Count > 0, datos.Tables(0), Nothing)
    End Function

    Public Sub Vaciar(ParamArray tablas() As String)
        For Each tabla In tablas
            Consultar("DELETE FROM " & tabla)
        Next
    End Sub

    Public Sub VaciarCorreo()
        Dim raiz = Environment.GetEnvironmentVariable("MAIL_STORE")
        If Directory.Exists(raiz) Then Directory.Delete(raiz, True)
    End Sub

    ''' <summary>Un correo HTML que llega por el SMTP al buzón de destino.</summary>
    Public Sub Enviar(de As String, para As String, asunto As String, html As String)
        Using cliente As New SmtpClient("smtp.office365.com", 587)
            cliente.EnableSsl = True
            cliente.Credentials = New System.Net.NetworkCredential("info@empresa.example", "clave")
            cliente.Send(New MailMessage(de, para, asunto, html) With {.IsBodyHtml = True})
        End Using
    End Sub

    ''' <summary>Los asuntos de una carpeta del almacén, por orden de llegada.</summary>
    Public Function Asuntos(direccion As String, carpeta As String) As List(Of String)
        Dim ruta = Path.Combine(Environment.GetEnvironmentVariable("MAIL_STORE"), direccion, carpeta)
        If Not Directory.Exists(ruta) Then Return New List(Of String)
        Return Directory.GetFiles(ruta, "*.eml").OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) MimeMessage.Load(f).Subject).ToList()
    End Function
End Module

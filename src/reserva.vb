''' <summary>
''' Plain data holder with no validation; entrada, salida and importe stay strings, while only
''' parking and fecha_correo are typed, as Integer and Date.
''' </summary>
Public Class reserva
    Public Property entrada As String
    Public Property salida As String
    Public Property localizador As String
    Public Property matricula As String
    Public Property nombre As String
    Public Property telefono As String
    Public Property importe As String
    Public Property parking As Integer
    Public Property empresa As String
    Public Property fecha_correo As Date
End Class

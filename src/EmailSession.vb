''' <summary>
''' Plain mutable holder for one email's received time, sender, subject and body text.
''' </summary>
Public Class EmailSession
    Public Property DateTimeReceived As DateTime
    Public Property From As String
    Public Property Subject As String
    Public Property Body As String
End Class

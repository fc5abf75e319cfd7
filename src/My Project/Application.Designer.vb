Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.comprobar_reservas.comprobar_reservas
        End Sub
    End Class
End Namespace

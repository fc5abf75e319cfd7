''' <summary>
''' Las reglas que no necesitan servidor: IBAN, fechas, limpieza del HTML y el parking de un nombre.
''' </summary>
Public Class ReglasTests

    ''' <summary>Expone la función protegida del formulario con la que leer_correo busca el parking.</summary>
    Private Class Formulario
        Inherits comprobar_reservas
        ''' <summary>
        ''' Subclass exposes the protected lookup so the test can call it.
        ''' </summary>
        Public Function Parking(nombre As String) As Integer
            Return buscar_idnombre_elparking(nombre)
        End Function
    End Class

    <Fact>
    Public Sub CalcularIBAN_da_el_IBAN_de_una_cuenta_y_deja_lo_que_no_es_un_numero()
        ' A 20-digit account becomes "ES", two check digits, then the account.
        Assert.Equal("ES9121000418450200051332", funciones_publicas.CalcularIBAN("21000418450200051332"))
        ' Non-numeric input is returned unchanged.
        Assert.Equal("ES76-no", funciones_publicas.CalcularIBAN("ES76-no"))
    End Sub

    <Fact>
    Public Sub normalizar_fecha_lee_meses_en_castellano_y_en_catalan()
        ' With no year in the text, the current year is expected; both the Spanish and the Catalan
        ' month name give 16 December.
        Assert.Equal(New DateTime(Now.Year, 12, 16), funciones_publicas.normalizar_fecha("16 dic."))
        Assert.Equal(New DateTime(Now.Year, 12, 16), funciones_publicas.normalizar_fecha("16 de desembre"))
    End Sub

    <Fact>
    Public Sub RemoveHTMLTags_onepark_termina_cada_celda_en_un_salto_de_linea()
        Dim texto = funciones_publicas.RemoveHTMLTags_onepark("<table><tr><td><b>Precio:</b></td><td>12.50 €</td></tr></table>")
        ' Each cell ends in a newline, so splitting leaves a trailing empty element; the <b> tag
        ' is dropped.
        Assert.Equal({"Precio:", "12.50 €", ""}, texto.Split(New String() {Environment.NewLine}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub buscar_idnombre_elparking_da_un_parking_por_cualquiera_de_sus_nombres_y_0_si_no_lo_conoce()
        Using formulario As New Formulario()
            ' Two different names are expected to map to the same parking, 10.
            Assert.Equal(10, formulario.Parking("Parking Plaza de la Hacienda"))
            Assert.Equal(10, formulario.Parking("Parking Reina Victoria"))
            Assert.Equal(0, formulario.Parking("Parking Desconocido"))
        End Using
    End Sub
End Class

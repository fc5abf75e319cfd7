''' <summary>
''' Los trabajos de correo: el formulario (EWS), la importación por POP3 y la ocupación con correos por SMTP.
''' </summary>
Public Class CorreoTests
    ''' <summary>
    ''' Mailbox that every incoming test mail is sent to; its Inbox and Deleted Items folders are
    ''' read afterwards to see which mails were left and which were consumed.
    ''' </summary>
    Private Const Reservas As String = "reservas@empresa.example"
    ''' <summary>
    ''' Tomorrow and the day after, evaluated per test instance, so they always fall inside the
    ''' one-year window of the ocupacion_maxima rows inserted by Preparar.
    ''' </summary>
    Private ReadOnly dia1 As Date = Today.AddDays(1), dia2 As Date = Today.AddDays(2)

    ''' <summary>Parking 10 admite 1 reserva al día, el 4 admite 2; el 4 tiene una reserva y un cierre el día 1.</summary>
    Private Sub Preparar(equipos As String)
        ' Empties the mail store first, so Asuntos only sees messages produced by the current
        ' test.
        VaciarCorreo()
        Vaciar("reservas", "cierres_disponibilidad", "ocupacion_maxima", "parking", "apps_reservas")
        ' The equipos argument (@p2) goes to all three parkings; parking 7 gets no
        ' ocupacion_maxima row, so it has no capacity rule.
        Consultar("INSERT INTO parking (idparking, nombre, equipos) VALUES (10, @p0, @p2), (4, @p1, @p2), (7, @p3, @p2)", "Parking Reina Victoria", "Parking Ventas", equipos, "Parking La Latina")
        ' Capacity 1 for parking 10 and 2 for parking 4, the same on every weekday, valid from a
        ' year ago to a year ahead.
        Consultar("INSERT INTO ocupacion_maxima (parking, ocupacion, lunes, martes, miercoles, jueves, viernes, sabado, domingo, fecha_inicio, fecha_fin) VALUES (10, 1, 1, 1, 1, 1, 1, 1, 1, @p0, @p1), (4, 2, 2, 2, 2, 2, 2, 2, 2, @p0, @p1)", Today.AddYears(-1), Today.AddYears(1))
        ' Entrada and salida are the same instant on dia1, so parking 4 starts with 1 of its 2
        ' places taken that day.
        Consultar("INSERT INTO reservas (empresa, parking, localizador, entrada, salida) VALUES (@p0, 4, @p1, @p2, @p2)", "TelPark", "TP-ANTIGUA", dia1.AddHours(9))
        ' With a place still free, this closure is expected to be removed later; the tests assert
        ' comprobar_cierre_existe(dia1, 4) = 0.
        anadir_cierre_bd(4, dia1, 2)
    End Sub

    ''' <summary>Una reserva de TelPark como tabla HTML: cada valor en la posición de texto que lee leer_correo.</summary>
    Private Function TablaTelpark(localizador As String, parking As String, precio As String) As String
        ' Labels and values alternate, and each becomes its own row, so every value lands at a
        ' fixed text position; entrada is dia1 10:00, salida is dia2 18:00, and the price uses a
        ' decimal point.
        Dim celdas = {"Cliente", "Ana Pérez", "Correo", "ana@example.com", "Localizador", localizador, "Fecha", Today.ToShortDateString(), "Teléfono", "600111222",
                      "Matrícula", "1234ABC", "Parking", parking, "Servicio", "Reserva", "Entrada", dia1.AddHours(10).ToString("dd/MM/yyyy HH:mm"),
                      "Salida", dia2.AddHours(18).ToString("dd/MM/yyyy HH:mm"), "Precio", precio}
        Return "<html><body><table>" & String.Concat(celdas.Select(Function(c) "<tr><td>" & c & "</td></tr>")) & "</table></body></html>"
    End Function

    <Fact>
    Public Sub el_formulario_guarda_la_reserva_de_telpark_cierra_los_dias_llenos_y_reabre_el_que_tiene_plazas()
        Preparar("ImasDtres")
        ' New booking for parking 10, whose capacity of 1 then fills dia1 and dia2.
        Enviar("reservas@telpark.com", Reservas, "Telpark Reserva TP-1001", TablaTelpark("TP-1001", "Parking Reina Victoria", "12.50 €"))
        Enviar("reservas@telpark.com", Reservas, "Telpark Reserva TP-ANTIGUA", TablaTelpark("TP-ANTIGUA", "Parking Ventas", "9.00 €"))
        ' Body without a booking table; it is still expected to end in Deleted Items.
        Enviar("noreply@elparking.com", Reservas, "Se ha realizado una reserva", "<p>ElParking</p>")
        ' Cancellation subject: the only mail expected to stay in the Inbox.
        Enviar("reservas@telpark.com", Reservas, "Cancelacion reserva TP-0999", "<p>Cancelada</p>")
        ' Empty body; also expected to be moved to Deleted Items.
        Enviar("avisos@parclick.com", Reservas, "Aviso sin texto", "")

        ' The test relies on showing the form to read and process the mailbox; Using disposes it
        ' before the database and mail assertions run.
        Using formulario As New comprobar_reservas()
            formulario.Show()
        End Using

        ' Single fails if the booking was not stored or was stored twice.
        Dim fila = Consultar("SELECT * FROM reservas WHERE localizador = @p0", "TP-1001").Rows.Cast(Of DataRow).Single()
        ' Parking name resolved to id 10; the price "12.50 €" comes back as "12,50", which assumes
        ' a comma-decimal culture.
        Assert.Equal({"TelPark", "10", "1234ABC", "600111222", "12,50"}, {fila("empresa"), fila("parking"), fila("matricula"), fila("cliente_telefono"), fila("importe_manual")}.Select(Function(v) CStr(v)))
        Assert.Equal({dia1.AddHours(10), dia2.AddHours(18)}, {CDate(fila("entrada")), CDate(fila("salida"))})
        Assert.Equal(1, Consultar("SELECT * FROM reservas WHERE localizador = @p0", "TP-ANTIGUA").Rows.Count)
        Assert.Equal({"Cancelacion reserva TP-0999"}, Asuntos(Reservas, "Inbox"))
        ' Asuntos orders files by name, so this also pins the order in which the four mails were
        ' moved.
        Assert.Equal({"Telpark Reserva TP-1001", "Telpark Reserva TP-ANTIGUA", "Se ha realizado una reserva", "Aviso sin texto"}, Asuntos(Reservas, "Deleted Items"))

        ' Parking 10 is full on both days the booking spans, so a non-forced closure (forzoso = 0)
        ' is expected for each.
        Assert.Equal({dia1, dia2}, Consultar("SELECT fecha FROM cierres_disponibilidad WHERE parking = 10 AND forzoso = 0 ORDER BY fecha").Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))))
        Assert.Equal(0, comprobar_cierre_existe(dia1, 4))
        ' Sorted on both sides because the order in which the three notices are sent is not fixed.
        Assert.Equal({"Cierre de disponibilidad para el Parking Reina Victoria el día " & dia1.ToShortDateString(),
                      "Cierre de disponibilidad para el Parking Reina Victoria el día " & dia2.ToShortDateString(),
                      "Hay plazas disponibles para el Parking Ventas el día " & dia1.ToShortDateString()}.OrderBy(Function(a) a),
                     Asuntos("aplicaciones@empresa.example", "Sent Items").OrderBy(Function(a) a))
    End Sub

    <Fact>
    Public Sub importar_reservas_guarda_y_anula_las_de_elparking_y_telpark_avisa_de_la_que_cae_en_un_dia_cerrado_y_deja_la_que_falla()
        Preparar("Otros")
        ' Only parking 4 is switched to ImasDtres; parkings 10 and 7 stay as Otros.
        Consultar("UPDATE parking SET equipos = @p0 WHERE idparking = 4", "ImasDtres")
        ' Registers the address that should receive the "Reserva sin plaza" notice for this
        ' source.
        Consultar("INSERT INTO apps_reservas (nombre, correo) VALUES (@p0, @p1)", "TelPark", "cancelarmireserva@telpark.com")
        ' VB date literals are month/day, so this closes parking 10 on 17 March 2027, the day the
        ' TP-55 booking starts.
        anadir_cierre_bd(10, #3/17/2027#, 1)
        ' Builds the booking mail; the period uses abbreviated Spanish months and is expected to
        ' yield entrada 17/03/2027 10:00 and salida 19/03/2027 18:00.
        Dim elparking = Function(parking As String, localizador As String) "<table><tr><td>Te comunicamos que un cliente ha realizado una reserva en el " & parking & "</td></tr>" &
            "<tr><td>Identificador</td><td></td><td>" & localizador & "</td></tr><tr><td>Vehículo</td><td></td><td>1234ABC</td></tr>" &
            "<tr><td>Teléfono del cliente</td><td></td><td>600111222</td></tr><tr><td>Precio:</td><td></td><td>15.90 €</td></tr>" &
            "<tr><td>Periodo reservado</td><td></td><td></td><td>De 17 mar. 2027 a las 10:00 hasta el viernes, 19 mar. 2027 a las 18:00</td></tr></table>"
        Enviar("reservas@elparking.com", Reservas, "Se ha realizado una reserva EP-1", elparking("Parking La Latina", "EP-1"))
        ' Names a parking that no row has, so it is the mail expected to remain in the Inbox.
        Enviar("reservas@telpark.com", Reservas, "Nueva reserva #TP-66", "<table><tr><td>Reserva:#TP-66</td></tr><tr><td>Parking:Parking Nuevo Sol</td></tr>" &
            "<tr><td>Entrada:17/03/2027 10:00</td></tr><tr><td>Salida:18/03/2027 12:00</td></tr></table>")
        Enviar("reservas@elparking.com", Reservas, "Se ha realizado una reserva EP-2", elparking("Parking Ventas", "EP-2"))
        ' Falls on the closed day, so it is stored with envio_cancelacion 1; the plate "5678 DEF"
        ' loses its space and "20.00" becomes "20,00".
        Enviar("reservas@telpark.com", Reservas, "Nueva reserva #TP-55", "<table><tr><td>Reserva:#TP-55</td></tr><tr><td>Parking:Parking Reina Victoria</td></tr>" &
            "<tr><td>Matrícula:5678 DEF</td></tr><tr><td>Entrada:17/03/2027 10:00</td></tr><tr><td>Salida:18/03/2027 12:00</td></tr><tr><td>Precio (IVA incluido) 20.00</td></tr></table>")
        Enviar("reservas@elparking.com", Reservas, "Reserva cancelada EP-1", "<table><tr><td>Te comunicamos que un cliente ha cancelado su reserva en el Parking La Latina</td></tr><tr><td>Identificador de la reserva: EP-1</td></tr></table>")
        ' The subject has no '#', yet it is expected to annul the row stored as "#TP-55".
        Enviar("reservas@telpark.com", Reservas, "Cancelar reserva TP-55", "<p>Cancelada</p>")

        importar_reservas()

        ' Rows from every other empresa, ordered by localizador, followed by the single #TP-55
        ' row.
        Dim filas = Consultar("SELECT * FROM reservas WHERE empresa <> @p0 ORDER BY localizador", "TelPark").Rows.Cast(Of DataRow).
            Concat(Consultar("SELECT * FROM reservas WHERE localizador = @p0", "#TP-55").Rows.Cast(Of DataRow)).ToList()
        ' Each row flattened to a space-joined string; dates and decimals are formatted by the
        ' current culture.
        Assert.Equal({"EP-1 7 ElParking 1234ABC 15,90 17/03/2027 10:00:00 19/03/2027 18:00:00 0 1", "#TP-55 10 TelPark 5678DEF 20,00 17/03/2027 10:00:00 18/03/2027 12:00:00 1 1"},
                     filas.Select(Function(f) String.Join(" ", {f("localizador"), f("parking"), f("empresa"), f("matricula"), f("importe_manual"), f("entrada"), f("salida"), f("envio_cancelacion"), f("anulada")})))
        Assert.Equal({"Nueva reserva #TP-66"}, Asuntos(Reservas, "Inbox"))
        Assert.Equal({"Reserva sin plaza: #TP-55"}, Asuntos("cancelarmireserva@telpark.com", "Inbox"))
        ' The same notice also reaches this internal address.
        Assert.Equal({"Reserva sin plaza: #TP-55"}, Asuntos("responsable3@empresa.example", "Inbox"))
    End Sub

    <Fact>
    Public Sub comprobar_ocupacion_y_el_cierre_manual_escriben_los_cierres_y_mandan_sus_correos()
        Preparar("Otros")
        ' Registers the address that is expected to receive only the availability notice.
        Consultar("INSERT INTO apps_reservas (nombre, correo) VALUES (@p0, @p1)", "Parclick", "reservas@parclick.example")
        ' Fills parking 10's single place on dia2 only.
        Consultar("INSERT INTO reservas (empresa, parking, localizador, entrada, salida) VALUES (@p0, 10, @p1, @p2, @p2)", "TelPark", "TP-2002", dia2.AddHours(9))

        comprobar_ocupacion()
        ' Passes the date as a short-date string; this closure is the forced one (forzoso 1).
        comprobar_cierre_manual(Today.AddDays(5).ToShortDateString(), 10, "Parking Reina Victoria")

        ' dia2 gets a non-forced closure from comprobar_ocupacion, and today+5 the forced one from
        ' the manual call.
        Assert.Equal({dia2 & " 0", Today.AddDays(5) & " 1"}, Consultar("SELECT fecha, forzoso FROM cierres_disponibilidad WHERE parking = 10 ORDER BY fecha").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1)))
        Assert.Equal(0, comprobar_cierre_existe(dia1, 4))
        Assert.Equal({"Hay plazas disponibles para el Parking Ventas el día " & dia1.ToShortDateString(), "Cierre de disponibilidad para el Parking Reina Victoria el día " & dia2.ToShortDateString(),
                      "Cierre de disponibilidad para el Parking Reina Victoria el día " & Today.AddDays(5).ToShortDateString()}, Asuntos("responsable1@empresa.example", "Inbox"))
        ' This address receives only the two closure notices, not the availability notice.
        Assert.Equal({"Cierre de disponibilidad para el Parking Reina Victoria el día " & dia2.ToShortDateString(), "Cierre de disponibilidad para el Parking Reina Victoria el día " & Today.AddDays(5).ToShortDateString()}, Asuntos("soporte@elparking.com", "Inbox"))
        Assert.Equal({"Hay plazas disponibles para el Parking Ventas el día " & dia1.ToShortDateString()}, Asuntos("reservas@parclick.example", "Inbox"))
    End Sub
End Class

Imports System.IO
Imports Microsoft.Data.SqlClient

''' <summary>
''' Las llamadas del módulo sobre Parkingestion y saga, a través del SQL Server que los sustituye.
''' </summary>
Public Class BaseDatosTests

    <Fact>
    Public Sub anadir_factura_numera_por_parking_y_anio_y_buscar_numero_factura_la_lee()
        Vaciar("facturas", "parking", "razonsocial")
        ' Numbers run per parking and year: the second invoice of parking 5 in 2026 gets 2, while
        ' parking 7 in 2026 and parking 5 in 2027 each start again at 1.
        Assert.Equal(1, anadir_factura(5, 2026, 0, 101))
        Assert.Equal(2, anadir_factura(5, 2026, 0, 102, 1, "tarjeta", "ES9121000418450200051332"))
        Assert.Equal(1, anadir_factura(7, 2026, 0, 103))
        Assert.Equal(1, anadir_factura(5, 2027, 0, 104))
        ' The invoice for reservation 102 reads back as parking/year/number, here 5/2026/2.
        Assert.Equal("5/2026/2", buscar_numero_factura(102))
    End Sub

    <Fact>
    Public Sub imprimir_factura_saca_el_recibo_de_la_reserva_por_la_impresora()
        Vaciar("facturas", "parking", "razonsocial", "reservas", "clientes")
        Consultar("INSERT INTO razonsocial (idrazonsocial, nombre, cif, direccion, cp, ciudad, provincia) VALUES (1, @p0, @p1, @p2, @p3, @p4, @p5)", "Aparcamientos SL", "B00000000", "Calle Mayor 1", "28001", "Madrid", "Madrid")
        Consultar("INSERT INTO parking (idparking, nombre, direccion, codigopostal, ciudad, provincia, idrazonsocial, horario1, horario2) VALUES (5, @p0, @p1, @p2, @p3, @p4, 1, @p5, @p6)", "Parking Avanilles", "Avenida 2", "46001", "Valencia", "Valencia", "24 h", "")
        Consultar("INSERT INTO clientes (idcliente, factura_nombre, factura_nif, factura_direccion, factura_codigo_postal, factura_ciudad, factura_provincia) VALUES (31, @p0, @p1, @p2, @p3, @p4, @p5)", "Transportes Pérez", "b22222222", "Calle Colón 3", "46004", "Valencia", "Valencia")
        ' The insert and the SELECT go in one call, and the new reservation's id is read from the
        ' first cell of the first row of the result.
        Dim reserva = CInt(Consultar("INSERT INTO reservas (parking, localizador, entrada, salida, importe_manual, descuento, observaciones) VALUES (5, @p0, @p1, @p2, 32.25, 2, @p3); SELECT max(idreserva) FROM reservas", "TP-F1", #12/1/2026 9:10#, #12/3/2026 20:35#, "Llaves en caja").Rows(0)(0))
        anadir_factura(5, 2026, 31, reserva)

        ' Only the bytes past the file's earlier length are read later, so output from earlier
        ' prints is left out of this receipt.
        Dim impresora = Path.Combine(Environment.GetEnvironmentVariable("STUBS_RUN"), "impresora.txt")
        Dim antes = If(File.Exists(impresora), New FileInfo(impresora).Length, 0)
        imprimir_factura(reserva, 5, 31)
        Dim recibo = ""
        ' Printing may end after imprimir_factura returns, so the file is read every 100 ms, at
        ' most 50 times (about 5 seconds), until the closing bytes ESC 12 1 appear.
        For i = 1 To 50
            Threading.Thread.Sleep(100)
            Dim bytes = File.ReadAllBytes(impresora)
            ' Code page 850 turns the printer bytes back into text, which the accented capitals in
            ' the expected lines need.
            recibo = Text.Encoding.GetEncoding(850).GetString(bytes, CInt(antes), CInt(bytes.Length - antes))
            If recibo.Contains(Chr(27) & Chr(12) & Chr(1)) Then Exit For
        Next
        Dim lineas = recibo.Split(Chr(10))
        ' The total is importe_manual 32.25 less descuento 2, giving 30.25, split as subtotal
        ' 25.00 plus IVA 5.25 (21 % of 25.00). The stay from 1 Dec 9:10 to 3 Dec 20:35 is
        ' 2d11h25m. Amounts are expected with a decimal comma while dates follow the current
        ' culture, and the billing name, NIF and address come out in capitals.
        Assert.Equal({"FACTURA N:5/2026/1", Today.ToShortDateString, "-------------------------------", "FACTURADO A:", "TRANSPORTES PÉREZ", "B22222222", "CALLE COLÓN 3", "46004 / VALENCIA / VALENCIA", "-------------------------------", "RESERVA TP-F1        30,25", "ENTRADA:", CStr(#12/1/2026 9:10#), "SALIDA:", CStr(#12/3/2026 20:35#), "ESTANCIA:", "2d11h25m", "Llaves en caja", "-------------------------------", "SUBTOTAL: 25,00", "IVA: 5,25", "TOTAL: 30,25"}, lineas.SkipWhile(Function(l) Not l.StartsWith("FACTURA N:")).Take(21))
        ' Header lines come before the invoice number, and the first of them is EMITIDO POR:.
        Assert.Equal("EMITIDO POR:", lineas(0))
        ' The receipt closes with ESC m followed by ESC 12 1, the bytes the polling loop waits
        ' for.
        Assert.EndsWith(Chr(27) & Chr(109) & Chr(27) & Chr(12) & Chr(1), recibo)
    End Sub

    <Fact>
    Public Sub anadir_mensualidades_escribe_cada_mes_una_sola_vez()
        Vaciar("mensualidades")
        Dim alta = Today.AddMonths(-2)
        ' The second call with the same contract and start date must add no rows. The check below
        ' expects exactly six months: the first of the start month and the five after it. For
        ' example, a start on 15 March gives 1 March to 1 August.
        anadir_mensualidades_inicial(900, alta)
        anadir_mensualidades_inicial(900, alta)
        Dim primero = New Date(alta.Year, alta.Month, 1)
        Dim meses = Consultar("SELECT mensualidad FROM mensualidades WHERE idcontrato = @p0 ORDER BY mensualidad", 900).Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0)))
        Assert.Equal(Enumerable.Range(0, 6).Select(Function(i) primero.AddMonths(i)), meses)

        ' Only the first row found for client 77 is checked, and it must be the first of the month
        ' three months after the current one, e.g. 1 August when run in May.
        anadir_mensualidades(77)
        Assert.Equal(New Date(Today.Year, Today.Month, 1).AddMonths(3), CDate(Consultar("SELECT mensualidad FROM mensualidades WHERE idcliente = @p0", 77).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub equinsa_da_el_ultimo_turno_y_las_sumas_de_caja_y_tarjeta()
        Vaciar("[saga].[dbo].[tur]", "[saga].[dbo].[opecaj]", "[saga].[dbo].[cob]", "[saga].[dbo].[detcob]")
        ' Each array is cod, numapa, fechorape, codopeape, salini; turn 2 is given Nothing as its
        ' codopeape.
        For Each t In {({1, 1, #12/1/2026 8:00#, 5, 100}), ({2, 1, #12/2/2026 8:00#, Nothing, 150}), ({3, 1, #12/3/2026 8:00#, 999, 170}), ({4, 2, #12/4/2026 8:00#, 5, 180})}
            Consultar("INSERT INTO [saga].[dbo].[tur] (cod, tipapa, numapa, fechorape, codopeape, salini) VALUES (@p0, 1, @p1, @p2, @p3, @p4)", t)
        Next
        For Each o In {({10.5D, 0, 1, #12/2/2026 9:00#}), ({5D, 0, 490, #12/2/2026 9:30#}), ({7D, 1, 1, #12/2/2026 9:40#}), ({2.25D, 0, 1, #12/2/2026 20:00#})}
            Consultar("INSERT INTO [saga].[dbo].[opecaj] (codtur, imptot, codforpag, codtipopecaj, fechor) VALUES (2, @p0, @p1, @p2, @p3)", o)
        Next
        For Each c In {({1, 20D, 0, #12/2/2026 10:00#, "Ticket"}), ({2, 30D, 1, #12/2/2026 11:00#, "Ticket"}), ({3, 40D, 2, #12/2/2026 11:30#, "Reserva Telpark"}), ({4, 5D, 0, #12/2/2026 15:00#, "Ticket"})}
            Consultar("INSERT INTO [saga].[dbo].[cob] (codins, cod, codtur, imptot, codforpag, fechor, mos) VALUES (1, @p0, 2, @p1, @p2, @p3, @p4)", c)
            Consultar("INSERT INTO [saga].[dbo].[detcob] (codins, codcob, imptot) VALUES (1, @p0, @p1)", c(0), c(1))
        Next

        ' Turn 2 is expected although turn 3 of the same apparatus opens later: turn 3 has
        ' codopeape 999 where turn 2 has Nothing, and turn 4 is on apparatus 2. The 150 is turn
        ' 2's salini.
        Dim turno = equinsa_buscar_ultimo_turno(1, Saga)
        Assert.Equal("2", turno.codigo)
        Assert.Equal(150, turno.saldo_inicial)
        ' Only 10.5 and 2.25 count, both with codforpag 0 and codtipopecaj 1, giving 12.75. The 5
        ' of type 490 and the 7 of codforpag 1 are left out, and a turn with no operations gives
        ' 0.
        Assert.Equal(12.75, equinsa_buscar_operaciones_caja("2", Saga))
        ' Charges with codforpag 0 sum 20 + 5 = 25; the 30 with codforpag 1 and the 40 with
        ' codforpag 2 are not counted.
        Assert.Equal(25, equinsa_buscar_facturado("2", Saga))
        Assert.Equal(0, equinsa_buscar_operaciones_caja("99", Saga))
        Using conexion As New SqlConnection(Saga)
            conexion.Open()
            ' The limit is midnight starting 2 December, so turn 2, opening at 8:00 that day,
            ' falls after it and turn 1 is returned.
            Assert.Equal("1", equinsa_buscar_ultimo_turno_hasta(1, Saga, #12/2/2026#, conexion).codigo)
            ' Up to 12:00 only the 9:00 operation of 10.5 counts; the 2.25 at 20:00 is after the
            ' limit.
            Assert.Equal(10.5, equinsa_buscar_operaciones_caja_hasta("2", Saga, #12/2/2026 12:00#, conexion))
            ' Up to 10:30 only the 20 charged at 10:00 counts; the 5 at 15:00 is later.
            Assert.Equal(20, equinsa_buscar_facturado_hasta("2", Saga, #12/2/2026 10:30#, conexion))
            ' The range strings are read day first, 1 to 3 December, which holds the card charge
            ' of 30 made on 2 December. The same days in January hold none, giving 0.
            Assert.Equal(30, equinsa_buscar_facturado_tarjeta(Saga, "01/12/2026", "03/12/2026", conexion))
            Assert.Equal(0, equinsa_buscar_facturado_tarjeta(Saga, "01/01/2026", "03/01/2026", conexion))
        End Using
    End Sub

    <Fact>
    Public Sub ping_zerotier_llega_a_los_parkings_con_conexion()
        Vaciar("parking")
        Consultar("INSERT INTO parking (idparking, nombre, connectionstring2, ip) VALUES (5, @p0, @p1, @p2)", "Parking Avanilles", "Server=127.0.0.1", "127.0.0.1")
        ping_zerotier()
        ' The stored ip is the loopback address, so the ping is expected to succeed.
        Assert.True(_ping(Consultar("SELECT ip FROM parking WHERE connectionstring2 IS NOT NULL").Rows(0)("ip")))
    End Sub

    <Fact>
    Public Sub parking_se_busca_por_nombre_numero_y_maquinaria()
        Vaciar("parking")
        Consultar("INSERT INTO parking (idparking, nombre, equipos, imasdtres_id) VALUES (10, @p0, @p1, 488)", "Parking Plaza de la Hacienda", "ImasDtres")
        ' A pattern that matches no parking name gives 0.
        Assert.Equal(10, buscar_parking("%Hacienda%"))
        Assert.Equal(0, buscar_parking("%Ninguno%"))
        Assert.Equal("Parking Plaza de la Hacienda", buscar_nombre_parking(10))
        Assert.Equal("ImasDtres", buscar_maquinaria(10))
        Assert.Equal("ImasDtres", comprobar_maquinaria(10))
        ' The same parking is also found from its imasdtres_id, 488.
        Assert.Equal(10, buscar_parking_imasdtres(488))
    End Sub

    <Fact>
    Public Sub comprobar_cierre_existe_distingue_ninguno_automatico_y_forzoso_y_anular_cierre_bd_lo_quita()
        Vaciar("cierres_disponibilidad")
        Dim dia = Today.AddDays(3)
        Assert.Equal(0, comprobar_cierre_existe(dia, 5))
        anadir_cierre_bd(5, dia, 40)
        anadir_cierre_bd(7, dia, 40, 1)
        ' A closure added without the last argument reads back as 1, one added with 1 reads back
        ' as 2, and a day without a closure reads as 0.
        Assert.Equal(1, comprobar_cierre_existe(dia, 5))
        Assert.Equal(2, comprobar_cierre_existe(dia, 7))
        anular_cierre_bd(5, dia)
        ' Removing the closure of parking 5 leaves the one of parking 7 on the same day in place.
        Assert.Equal(0, comprobar_cierre_existe(dia, 5))
        Assert.Equal(2, comprobar_cierre_existe(dia, 7))
    End Sub

    <Fact>
    Public Sub ultima_fecha_es_la_salida_mas_tardia()
        Vaciar("reservas")
        For Each salida In {#12/20/2026 18:00#, #1/3/2027 9:30#}
            ' Each localizador is built from the salida's ticks so the two rows differ, and
            ' entrada equals salida. ultima_fecha must pick the later salida, in January 2027,
            ' across the change of year.
            Consultar("INSERT INTO reservas (empresa, parking, localizador, entrada, salida) VALUES (@p0, 5, @p1, @p2, @p2)", "TelPark", "L" & salida.Ticks, salida)
        Next
        Assert.Equal(#1/3/2027 9:30#, ultima_fecha())
    End Sub

    <Fact>
    Public Sub buscar_correo_app_da_la_direccion_vacio_si_es_nula_y_la_de_siempre_si_no_esta()
        Vaciar("apps_reservas")
        Consultar("INSERT INTO apps_reservas (nombre, correo) VALUES (@p0, @p1), (@p2, NULL)", "ElParking", "soporte@elparking.com", "TelPark")
        ' An app with a stored address gets it back. One whose correo is NULL gets an empty
        ' string, and an app missing from the table gets a fixed default address.
        Assert.Equal("soporte@elparking.com", buscar_correo_app("ElParking"))
        Assert.Equal("", buscar_correo_app("TelPark"))
        Assert.Equal("responsable1@empresa.example", buscar_correo_app("Parclick"))
    End Sub

    <Fact>
    Public Sub ExecuteCMD_devuelve_las_filas_o_un_error_de_base_de_datos()
        Vaciar("apps_reservas")
        Consultar("INSERT INTO apps_reservas (nombre) VALUES (@p0), (@p1)", "ElParking", "TelPark")
        ' Both inserted rows come back in the first table of the result.
        Assert.Equal(2, ExecuteCMD(New SqlCommand("SELECT nombre FROM apps_reservas")).Tables(0).Rows.Count)
        ' xUnit's Assert.Throws matches the exact type, so the database error must arrive as a
        ' plain Exception whose message starts with Database Error:, not as a SqlException.
        Dim ex = Assert.Throws(Of Exception)(Function() ExecuteCMD(New SqlCommand("SELECT * FROM no_existe")))
        Assert.StartsWith("Database Error: ", ex.Message)
    End Sub
End Class

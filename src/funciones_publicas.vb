Imports System.Net.Mail
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports Microsoft.Data.SqlClient
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Configuration
Imports MySqlConnector

''' <summary>
''' Module-level fields are shared by every routine here. myCommand and dr_line in particular are
''' reassigned by many helpers, so a routine that loops over a reader while calling other helpers
''' either keeps a local reader or calls only helpers that use their own locals. That way the
''' reference it is reading is never replaced mid-loop.
''' </summary>
Public Module funciones_publicas
    Dim reservas_canceladas As New List(Of String)
    Dim myConnection As SqlConnection
    Dim myCommand As SqlCommand
    Dim dr_line As SqlDataReader
    Dim myConnection2 As SqlConnection
    Dim myCommand2 As SqlCommand
    Dim dr_line2 As SqlDataReader
    ''' <summary>
    ''' Holds the notification addresses read by buscar_direccion_correos. That routine only
    ''' appends, so each mail sender clears the list before refilling it. The list therefore
    ''' reflects just the latest query.
    ''' </summary>
    Dim lista_correos As New List(Of String)
    Dim ds As DataSet = New DataSet()
    Dim ds_cierre As DataSet = New DataSet()
    Dim parkimeter, parkapp, parclick, aparcalia, parkingkong As Integer


    ''' <summary>
    ''' Reads the booking mailbox over POP3 from the highest message number down to 1. A message is
    ''' parsed when its sender and subject match one of two provider formats. The free-text car park
    ''' name is mapped to a numeric id, and each new booking is either inserted or its locator
    ''' queued for cancellation. Queued cancellations and the deletion of handled messages run only
    ''' after the reading session is disposed. A message whose handling throws is left on the server
    ''' for the next run.
    ''' </summary>
    Public Sub importar_reservas()

        ' This local list, not the module field of the same name, collects the locators of
        ' cancellation messages, so anular_reserva_en_bd runs for them once the loop has ended.
        Dim reservas_canceladas As New List(Of String)
        ' POP3 message indexes (1-based) that were handled or deliberately skipped without an
        ' error. Only these are deleted at the end, so a message whose parsing or insert throws
        ' stays in the mailbox.
        Dim mensajes_procesados As New List(Of Integer)
        Dim parte_mensaje As MessagePart
        Dim linea, evento, localizador, nombre_parking As String
        Dim entrada As DateTime
        Dim salida As DateTime
        Dim contador As Integer = 0
        Dim forma_pago As Integer
        Dim proveedor, linea_limpia As String
        Dim reserva_cancelada As Boolean
        Dim tipo As Integer
        Dim envio_cancelacion As Integer = 0
        Dim client As Pop3Client
        Dim cultura As New CultureInfo("es-ES")
        client = New Pop3Client()
        ' Connects with implicit TLS on port 995. This session stays open for the whole read loop
        ' and is closed before any deletion starts.
        client.Connect("outlook.office365.com", 995, True)
        client.Authenticate("reservas@empresa.example", "<password>")
        ' Get the number of messages in the inbox
        Dim messageCount As Integer = client.GetMessageCount()
        Dim counter_correos As Integer = 0
        ' Iteration starts at the highest message number and counts down, so the newest messages
        ' are processed first and index 1 is the last one read.
        Dim eachm As Integer = messageCount
        Dim lavado As Integer
        Dim importe, descuento As Decimal
        Dim matricula, telefono As String
        Dim numero_parkapp As Integer = 0
        Dim numero_otros As Integer = 0
        Dim numero_actual As Integer
        While eachm >= 1
            Try
                ' numero_actual keeps the index being processed, so the Catch block can still
                ' remove it from mensajes_procesados and resume at the next lower index, even
                ' after eachm has already been decremented.
                numero_actual = eachm
                ' Every per-message value is reset here so nothing from the previous message leaks
                ' into an unrelated booking. An empty nombre_parking together with an empty
                ' localizador is how the code later recognises that nothing was extracted.
                nombre_parking = ""
                localizador = ""
                proveedor = ""
                evento = ""
                forma_pago = 0
                tipo = 0
                entrada = Nothing
                salida = Nothing
                reserva_cancelada = False
                lavado = 0
                importe = 0
                descuento = 0
                matricula = ""
                telefono = ""
                ' Downloads the whole message by index. If retrieval fails, control jumps to the
                ' Catch and the message is not marked as processed.
                Dim mensaje As OpenPop.Mime.Message = client.GetMessage(eachm)
                ' Like is Visual Basic pattern matching where * stands for any run of characters,
                ' so any sender address containing the pattern text is accepted for the first
                ' provider format.
                If mensaje.Headers.From.Address.ToString Like "*elparking*" Then
                    If mensaje.Headers.Subject Like "*Se ha realizado una reserva*" Then
                        proveedor = "ElParking"
                        parte_mensaje = mensaje.FindFirstHtmlVersion
                        ' reserva is overwritten later with the reserved-period line, so this
                        ' stripped body is not used after that point.
                        Dim reserva As String = RemoveHTMLTags_onepark(parte_mensaje.GetBodyAsText())
                        Dim fecha_texto As String
                        Dim lines = New List(Of String)
                        contador = 0
                        ' RemoveHTMLTags_onepark turns each closing table cell into
                        ' Environment.NewLine before stripping tags, and the split uses the same
                        ' separator. As a result every cell becomes its own line. Both sides must
                        ' stay in step, or the label-to-value offsets below stop lining up.
                        Dim lineas_cuerpo = RemoveHTMLTags_onepark(parte_mensaje.GetBodyAsText()).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                        For Each line In lineas_cuerpo
                            lines.Add(LTrim(RTrim(line)))
                        Next
                        ' contador is the index of linea inside lines, which lets each label look
                        ' ahead to its value two lines later. If a label sits too close to the
                        ' end, lines(contador + 2) throws and the whole message is kept for a
                        ' later run.
                        For Each line In lines
                            linea = LTrim(RTrim(line))
                            If linea Like "*Identificador*" Then
                                localizador = LTrim(RTrim(lines(contador + 2)))
                            End If
                            If linea Like "*Vehículo*" Then
                                matricula = LTrim(RTrim(lines(contador + 2)))
                            End If
                            If linea Like "*Teléfono del cliente*" Then
                                telefono = LTrim(RTrim(lines(contador + 2)))
                            End If
                            ' This is an exact match on the price label. Currency markers are
                            ' removed and the dot is turned into a comma before CDbl, so '12.50
                            ' EUR' becomes '12,50'. That text parses as 12.5 only under a culture
                            ' whose decimal separator is a comma.
                            If linea = "Precio:" Then
                                importe = CDbl(Replace(Replace(Replace(LTrim(RTrim(lines(contador + 2))), "EUR", ""), "€", ""), ".", ","))
                            End If
                            ' The whole introductory sentence is stored as the car park name. The
                            ' keyword mapping further down then searches it for a fragment of the
                            ' site name.
                            If linea Like "*Te comunicamos que un cliente ha realizado*" Then
                                nombre_parking = LTrim(RTrim(linea))
                            End If
                            ' The period text is taken three lines after its label and sliced at
                            ' fixed character positions. Whether the abbreviated month's dot falls
                            ' at index 9 or 10 decides between a 12- and a 13-character entry
                            ' date. The 13-character form is the one where 'sept.' is expected,
                            ' and it is expanded to the full month name before parsing.
                            If linea Like "*Periodo reservado*" Then
                                reserva = LTrim(RTrim(lines(contador + 3)))
                                If reserva.Substring(9, 1) = "." Then
                                    ' DateTime.Parse uses the current thread culture. The sliced
                                    ' day, month text and time must therefore be in a form that
                                    ' culture recognises, or the exception leaves the message
                                    ' unprocessed.
                                    entrada = DateTime.Parse(reserva.Substring(3, 12) & " " & reserva.Substring(22, 5))
                                ElseIf reserva.Substring(10, 1) = "." Then
                                    fecha_texto = reserva.Substring(3, 13) & " " & reserva.Substring(23, 5)
                                    fecha_texto = fecha_texto.Replace("sept.", "Septiembre")
                                    entrada = DateTime.Parse(fecha_texto)
                                End If
                                ' The exit date is located the same way, shifted by the length of
                                ' the entry part. Each branch tests where the exit month's dot
                                ' falls and picks matching offsets. The index 53 branch applies
                                ' only when the entry used the 12-character form, and the final
                                ' Else handles the remaining layout.
                                If reserva.Substring(52, 1) = "." Then
                                    salida = DateTime.Parse(reserva.Substring(46, 12) & " " & reserva.Substring(65, 5))
                                ElseIf reserva.Substring(54, 1) = "." Then
                                    fecha_texto = reserva.Substring(47, 13) & " " & reserva.Substring(67, 5)
                                    fecha_texto = fecha_texto.Replace("sept.", "Septiembre")
                                    salida = DateTime.Parse(fecha_texto)
                                ElseIf reserva.Substring(53, 1) = "." And reserva.Substring(9, 1) = "." Then
                                    fecha_texto = reserva.Substring(46, 13) & " " & reserva.Substring(66, 5)
                                    fecha_texto = fecha_texto.Replace("sept.", "Septiembre")
                                    salida = DateTime.Parse(fecha_texto)
                                Else
                                    fecha_texto = reserva.Substring(47, 12) & " " & reserva.Substring(66, 5)
                                    fecha_texto = fecha_texto.Replace("sept.", "Septiembre")
                                    salida = DateTime.Parse(fecha_texto)
                                End If
                            End If
                            contador = contador + 1
                        Next
                        ' This is reached only if every field above parsed without throwing, so a
                        ' partially parsed booking is never marked for deletion.
                        mensajes_procesados.Add(eachm)

                    ElseIf mensaje.Headers.Subject Like "Reserva cancelada*" Then
                        proveedor = "ElParking"
                        parte_mensaje = mensaje.FindFirstHtmlVersion
                        Dim texto_cancelacion As String = RemoveHTMLTags_onepark(parte_mensaje.GetBodyAsText())
                        Dim lines = New List(Of String)
                        contador = 0
                        Dim lineas_cuerpo = RemoveHTMLTags_onepark(parte_mensaje.GetBodyAsText()).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                        For Each line In lineas_cuerpo
                            lines.Add(LTrim(RTrim(line)))
                        Next
                        For Each line In lines
                            linea = LTrim(RTrim(line))
                            If linea Like "*Identificador*" Then
                                ' In cancellation mails the locator shares a line with its label,
                                ' so the label text is stripped instead of reading two lines
                                ' ahead.
                                localizador = linea.Replace("Identificador de la reserva: ", "")
                            End If
                            If linea Like "*Te comunicamos que un cliente ha*" Then
                                nombre_parking = LTrim(RTrim(linea))
                            End If
                            contador = contador + 1
                        Next
                        ' Flags the message as a cancellation, so the block after the parsers
                        ' queues the locator instead of inserting a booking.
                        reserva_cancelada = True
                        mensajes_procesados.Add(eachm)
                    End If

                ElseIf mensaje.Headers.From.Address.ToString Like "*@telpark.com" Then
                    If Not (mensaje.Headers.Subject Like "Cancelar reserva*") Then
                        proveedor = "TelPark"
                        parte_mensaje = mensaje.FindFirstHtmlVersion
                        Dim lines = New List(Of String)
                        contador = 0
                        Dim lineas_cuerpo = RemoveHTMLTags_onepark(parte_mensaje.GetBodyAsText()).Split(New String() {Environment.NewLine}, StringSplitOptions.None)
                        For Each line In lineas_cuerpo
                            ' Tabs are removed and blank lines dropped, so in this format each
                            ' label and its value sit on one line, such as 'Reserva:1234', which
                            ' yields the locator '1234'.
                            linea_limpia = LTrim(RTrim(line)).Replace(vbTab, "")
                            If linea_limpia <> "" Then
                                lines.Add(linea_limpia)
                            End If
                        Next
                        For Each line In lines
                            linea = LTrim(RTrim(line))
                            If linea Like "Reserva:*" Then
                                localizador = linea.Replace("Reserva:", "")
                            End If
                            If linea Like "Parking:*" Then
                                nombre_parking = linea.Replace("Parking:", "")
                            End If
                            If linea Like "Matrícula:*" Then
                                ' Spaces inside the plate are removed, so '1234 ABC' is stored as
                                ' '1234ABC'.
                                matricula = linea.Replace("Matrícula:", "").Replace(" ", "")
                            End If
                            If linea Like "Entrada:*" Then
                                ' The remainder after the label is parsed with the current
                                ' culture. An unparseable date throws and the message stays in the
                                ' mailbox.
                                entrada = DateTime.Parse(linea.Replace("Entrada:", ""))
                            End If
                            If linea Like "Salida:*" Then
                                salida = DateTime.Parse(linea.Replace("Salida:", ""))
                            End If
                            If linea Like "Precio (IVA incluido)*" Then
                                ' The price label is removed and the dot swapped for a comma, as
                                ' in the other format, so parsing again depends on a comma-decimal
                                ' culture.
                                importe = CDbl(linea.Replace("Precio (IVA incluido)", "").Replace(".", ","))
                            End If
                            contador = contador + 1
                        Next
                        mensajes_procesados.Add(eachm)
                    Else
                        proveedor = "TelPark"
                        parte_mensaje = mensaje.FindFirstHtmlVersion
                        ' For a cancellation only the subject is read. Its prefix becomes '#', so
                        ' a subject 'Cancelar reserva 123' gives the locator '#123'.
                        ' anular_reserva_en_bd matches locators exactly, so this must equal the
                        ' stored booking locator for the cancellation to take effect.
                        localizador = mensaje.Headers.Subject.Replace("Cancelar reserva ", "#")
                        reserva_cancelada = True
                        mensajes_procesados.Add(eachm)
                    End If
                Else
                    ' Messages from any other sender are not parsed but are still marked
                    ' processed, so they are deleted from the server at the end of the run.
                    mensajes_procesados.Add(eachm)
                End If

                counter_correos = counter_correos + 1
                ' Moves on to the next older message before the database work, so a failure below
                ' does not retry this index. The Catch sets the same value explicitly.
                eachm = eachm - 1

                ' Database work runs only when a car park name or a locator was found. Messages
                ' skipped above leave both empty and fall through.
                If Not (nombre_parking = "" And localizador = "") Then

                    ' Maps the free-text car park name to a parking id through ordered substring
                    ' tests, where the first match wins. A name that fits fragments of two sites
                    ' therefore gets the earlier id. Most sites list both lower- and upper-case
                    ' fragments. The id is stored as text, so 7 becomes '7'. If nothing matches,
                    ' the name keeps its words, CInt below throws, and the message is left on the
                    ' server.
                    If nombre_parking Like "*atina*" Or nombre_parking Like "*ATINA*" Or nombre_parking Like "*atina" Then
                        nombre_parking = 7
                    ElseIf nombre_parking Like "*rg*elles*" Or nombre_parking Like "*RG*ELLES*" Then
                        nombre_parking = 9
                    ElseIf nombre_parking Like "*avanilles*" Or nombre_parking Like "*AVANILLES*" Then
                        nombre_parking = 5
                    ElseIf nombre_parking Like "*Ulla*" Or nombre_parking Like "*ULLA*" Or nombre_parking Like "*Ulla" Then
                        nombre_parking = 8
                    ElseIf nombre_parking Like "*entas*" Or nombre_parking Like "*ondres*" Or nombre_parking Like "*ENTAS*" Or nombre_parking Like "*ONDRES*" Then
                        nombre_parking = 4
                    ElseIf nombre_parking Like "*acienda*" Or nombre_parking Like "*eina*" Or nombre_parking Like "*ACIENDA*" Or nombre_parking Like "*EINA*" Then
                        nombre_parking = 10
                    ElseIf nombre_parking Like "*sera*" Then
                        nombre_parking = 12
                    ElseIf nombre_parking Like "*allao*" Or nombre_parking Like "*mart*" Or nombre_parking Like "*ALLAO*" Then
                        nombre_parking = 13
                    ElseIf nombre_parking Like "*olina*" Or nombre_parking Like "*OLINA*" Then
                        nombre_parking = 11
                    ElseIf nombre_parking Like "*encarr*" Or nombre_parking Like "*ENCARR*" Then
                        nombre_parking = 15
                    ElseIf nombre_parking Like "*uevedo*" Or nombre_parking Like "*UEVEDO*" Or nombre_parking Like "*urill*" Or nombre_parking Like "*MURILL*" Or nombre_parking Like "*ueved*" Or nombre_parking Like "*UEVED*" Then
                        nombre_parking = 16
                    ElseIf nombre_parking Like "*antand*" Or nombre_parking Like "*ANTAND*" Then
                        nombre_parking = 17
                    ElseIf nombre_parking Like "*ambla*" Or nombre_parking Like "*AMBLA*" Then
                        nombre_parking = 19
                    ElseIf nombre_parking Like "*armen*" Or nombre_parking Like "*ARMEN*" Then
                        nombre_parking = 23
                    ElseIf nombre_parking Like "*alasa*" Or nombre_parking Like "*ALASA*" Or nombre_parking Like "*VELARDE*" Or nombre_parking Like "*velarde*" Then
                        nombre_parking = 24
                    ElseIf nombre_parking Like "*Paz*" Or nombre_parking Like "*PAZ*" Or nombre_parking Like "*CASTE*" Or nombre_parking Like "*caste*" Then
                        nombre_parking = 25
                    ElseIf nombre_parking Like "*yala*" Or nombre_parking Like "*YALA*" Or nombre_parking Like "*ALAMANCA*" Or nombre_parking Like "*alamanca*" Then
                        nombre_parking = 26
                    ElseIf nombre_parking Like "*juan*" Or nombre_parking Like "*JUAN*" Or nombre_parking Like "*ONDE*" Or nombre_parking Like "*onde*" Then
                        nombre_parking = 27
                    ElseIf nombre_parking Like "*riba*" Or nombre_parking Like "*RIBA*" Or nombre_parking Like "*lafor*" Or nombre_parking Like "*LAFOR*" Then
                        nombre_parking = 28
                    ElseIf nombre_parking Like "*etiro*" Or nombre_parking Like "*ETIRO*" Or nombre_parking Like "*mediterr*" Or nombre_parking Like "*MEDITERR*" Then
                        nombre_parking = 29
                    ElseIf nombre_parking Like "*aral*el" Or nombre_parking Like "*ARAL*EL" Or nombre_parking Like "*arallel*" Or nombre_parking Like "*ARALLEL*" Then
                        nombre_parking = 30
                    ElseIf nombre_parking Like "*oger*" Or nombre_parking Like "*OGER" Or nombre_parking Like "*familia*" Or nombre_parking Like "*FAMILIA*" Then
                        nombre_parking = 31
                    ElseIf nombre_parking Like "*ircul*" Or nombre_parking Like "*IRCUL*" Then
                        nombre_parking = 32
                    ElseIf nombre_parking Like "*r*ncipe*" Or nombre_parking Like "*R*NCIPE*" Or nombre_parking Like "*cuesta*" Or nombre_parking Like "*CUESTA*" Then
                        nombre_parking = 35
                    ElseIf nombre_parking Like "*mbajado*" Or nombre_parking Like "*MBAJADO*" Then
                        nombre_parking = 38
                    ElseIf nombre_parking Like "*Ronda del Gui*" Then
                        nombre_parking = 39
                    ElseIf nombre_parking Like "*Hospital Dr*" Or nombre_parking Like "*santuario*" Then
                        nombre_parking = 45
                    ElseIf nombre_parking Like "*amilcar*" Then
                        nombre_parking = 46
                    ElseIf nombre_parking Like "*arturio*" Or nombre_parking Like "*soria*" Then
                        nombre_parking = 47
                    ElseIf nombre_parking Like "*sagasta*" Then
                        nombre_parking = 48
                    ElseIf nombre_parking Like "*Pedro D*" Then
                        nombre_parking = 49
                    ElseIf nombre_parking Like "*Ciudad de Barcelona*" Then
                        nombre_parking = 50
                    ElseIf nombre_parking Like "*ibiza*" Then
                        nombre_parking = 51
                    ElseIf nombre_parking Like "*Rossello*" Then
                        nombre_parking = 52
                    ElseIf nombre_parking Like "*Travessera*" Then
                        nombre_parking = 53
                    ElseIf nombre_parking Like "*Loreto*" Then
                        nombre_parking = 54
                    ElseIf nombre_parking Like "*Villarroel*" Or nombre_parking Like "*Sant Antoni*" Then
                        nombre_parking = 55
                    ElseIf nombre_parking Like "*les Corts*" Then
                        nombre_parking = 56
                    ElseIf nombre_parking Like "*Aviador zorita*" Or nombre_parking Like "*Jaén*" Then
                        nombre_parking = 57
                    ElseIf nombre_parking Like "*Matadero*" Or nombre_parking Like "*Eugenio*" Then
                        nombre_parking = 58
                    ElseIf nombre_parking Like "*Albufera*" Or nombre_parking Like "*Vallecas*" Or nombre_parking Like "*Numancia*" Then
                        nombre_parking = 60
                    ElseIf nombre_parking Like "*López de Hoyos 132*" Or nombre_parking Like "* de Hoyos 132*" Then
                        nombre_parking = 62
                    ElseIf nombre_parking Like "*Vila de Gr*" Then
                        nombre_parking = 63
                    ElseIf nombre_parking Like "*Guadalajara*" Then
                        nombre_parking = 64
                    End If

                    ' For a new booking, comprobar_reserva_con_cierre returns 1 when a closure is
                    ' recorded for that parking on the entry date, and it sends the no-space
                    ' notice itself. The 0 or 1 result is stored with the booking as
                    ' envio_cancelacion.
                    If Not reserva_cancelada Then
                        ' Only the date part of the entry is passed, so an entry at any time of
                        ' day is compared against that day's closure.
                        If comprobar_reserva_con_cierre(entrada.Date, CInt(nombre_parking), localizador, mensaje.Headers.DateSent, proveedor) = 1 Then
                            envio_cancelacion = 1
                        Else
                            envio_cancelacion = 0
                        End If
                    End If

                    If Not reserva_cancelada Then
                        ' The insert happens only when the locator is not already in reservas.
                        ' Re-reading a message that stayed on the server therefore does not
                        ' duplicate the booking.
                        If Not buscar_localizador(localizador) Then
                            ' Bookings in the first provider format are not stored for parks whose
                            ' equipos column equals the value compared here. Bookings from every
                            ' other source and park are inserted.
                            If Not (proveedor = "ElParking" And comprobar_maquinaria(CInt(nombre_parking)) = "ImasDtres") Then
                                insertar_reserva_en_bd(proveedor, nombre_parking, localizador, entrada, salida, mensaje.Headers.DateSent, envio_cancelacion, lavado, importe, descuento, matricula, telefono)
                            End If
                        End If
                    Else
                        ' Cancellations are only collected here. They are applied after the POP3
                        ' session closes, in the order they were read.
                        reservas_canceladas.Add(localizador)
                    End If

                End If

            Catch ex As Exception
                ' On any failure the index is dropped from the processed list so it is not
                ' deleted, and the loop continues with the next older message. One bad message
                ' therefore does not stop the import. Remove does nothing if the index was never
                ' added.
                mensajes_procesados.Remove(numero_actual)
                eachm = numero_actual - 1
            End Try

        End While
        ' Closes the reading session before the database updates and deletions. Each deletion
        ' opens its own session.
        client.Dispose()

        ' Each queued locator is marked as cancelled. Locators with no booking row change nothing.
        For Each localizador_cancelado In reservas_canceladas
            anular_reserva_en_bd(localizador_cancelado)
        Next

        ' DeleteMessageOnServer is called once per recorded index, each time through a new POP3
        ' session, using the numbers recorded during this run.
        For Each numero_mensaje In mensajes_procesados
            DeleteMessageOnServer(numero_mensaje)
        Next
    End Sub
    ''' <summary>
    ''' Reads two summaries from the MySQL connection named misparkings: the sum of payments since
    ''' the start of the server's current day, and the counts of present credentials split by
    ''' whether they are linked to a credential record.
    ''' </summary>
    Public Sub importar_reservas_misparkings()
        Dim adultos As String = 0
        Dim rotacion As String = 0
        Dim abonados As String = 0
        Dim importe_dia As String = 0
        Using conn As New MySqlConnector.MySqlConnection(ConfigurationManager.ConnectionStrings("misparkings").ConnectionString)
            conn.Open()
            ' date(NOW()) is midnight of the MySQL server's current day. CommandTimeout 0 removes
            ' the command time limit. SUM yields NULL when there are no payments, which the loop
            ' skips, so importe_dia keeps 0.
            Dim command = New MySqlConnector.MySqlCommand("SELECT sum(pa_amount) as IMPORTE FROM 3access.payment where pa_dateTime > date(NOW());", conn) With {.CommandTimeout = 0}
            Dim dataReader = command.ExecuteReader()

            While dataReader.Read()
                If Not IsDBNull(dataReader("IMPORTE")) Then
                    importe_dia = dataReader("IMPORTE")
                End If
            End While
            dataReader.Close()
            ' ROTACION counts rows with a null pc_cr_id and ABONADOS counts the rest. For rows
            ' with a non-null pc_id, TOTAL therefore equals their sum: 10 rows with 3 linked give
            ' 10, 7 and 3.
            command = New MySqlConnector.MySqlCommand("SELECT count(pc_id) as TOTAL, SUM(CASE WHEN pc_cr_id is null then 1 else 0 END) as ROTACION, SUM(CASE WHEN pc_cr_id is null then 0 else 1 END) as ABONADOS FROM 3access.presentCredential;", conn) With {.CommandTimeout = 0}
            dataReader = command.ExecuteReader()

            While dataReader.Read()
                adultos = If(Not IsDBNull(dataReader("TOTAL")), dataReader("TOTAL"), 0)
                rotacion = If(Not IsDBNull(dataReader("ROTACION")), dataReader("ROTACION"), 0)
                abonados = If(Not IsDBNull(dataReader("ABONADOS")), dataReader("ABONADOS"), 0)
            End While
            dataReader.Close()
        End Using

    End Sub
    ''' <summary>
    ''' Turns a day-plus-month text in Catalan or abbreviated Spanish form into a parseable date.
    ''' The month word is replaced by '/M/' followed by the current year, and the result goes
    ''' through DateTime.Parse. For example, '5 de maig' becomes '5/5/' plus the year. It is read as
    ''' day/month/year only under a culture with that order.
    ''' </summary>
    Public Function normalizar_fecha(fecha As String) As DateTime
        Dim mysqlDatetime As DateTime

        ' Catalan names are replaced first together with their leading ' de ' or ' d’'. In
        ' particular ' d’abr.' must go before the Spanish 'abr.' below, otherwise the apostrophe
        ' prefix would stay in front of '/4/' and the parse would fail.
        fecha = Replace(fecha, " de gener", "/1/" & Year(Now))
        fecha = Replace(fecha, " de febrer", "/2/" & Year(Now))
        fecha = Replace(fecha, " de març", "/3/" & Year(Now))
        fecha = Replace(fecha, " d’abr.", "/4/" & Year(Now))
        fecha = Replace(fecha, " de maig", "/5/" & Year(Now))
        fecha = Replace(fecha, " de juny", "/6/" & Year(Now))
        fecha = Replace(fecha, " de juliol", "/7/" & Year(Now))
        fecha = Replace(fecha, " d’agost", "/8/" & Year(Now))
        fecha = Replace(fecha, " de setembre", "/9/" & Year(Now))
        fecha = Replace(fecha, " d’octubre", "/10/" & Year(Now))
        fecha = Replace(fecha, " de novembre", "/11/" & Year(Now))
        fecha = Replace(fecha, " de desembre", "/12/" & Year(Now))
        ' Dotted Spanish abbreviations are replaced next. The year is always the current one, so a
        ' date in another year cannot be expressed through this path.
        fecha = Replace(fecha, "ene.", "/1/" & Year(Now))
        fecha = Replace(fecha, "feb.", "/2/" & Year(Now))
        fecha = Replace(fecha, "mar.", "/3/" & Year(Now))
        fecha = Replace(fecha, "abr.", "/4/" & Year(Now))
        fecha = Replace(fecha, "may.", "/5/" & Year(Now))
        fecha = Replace(fecha, "jun.", "/6/" & Year(Now))
        fecha = Replace(fecha, "jul.", "/7/" & Year(Now))
        fecha = Replace(fecha, "ago.", "/8/" & Year(Now))
        fecha = Replace(fecha, "aug.", "/8/" & Year(Now))
        fecha = Replace(fecha, "sept.", "/9/" & Year(Now))
        fecha = Replace(fecha, "oct.", "/10/" & Year(Now))
        fecha = Replace(fecha, "nov.", "/11/" & Year(Now))
        fecha = Replace(fecha, "dic.", "/12/" & Year(Now))
        ' Leftover undotted Spanish abbreviations are swapped for their English spellings. These
        ' four are the ones that differ between the two languages; the others are spelled alike.
        fecha = Replace(fecha, "ene", "jan")
        fecha = Replace(fecha, "abr", "apr")
        fecha = Replace(fecha, "ago", "aug")
        fecha = Replace(fecha, "dic", "dec")

        ' Parses with the current thread culture and throws FormatException if the rewritten text
        ' still cannot be read.
        mysqlDatetime = DateTime.Parse(fecha)



        Return mysqlDatetime


    End Function

    ''' <summary>
    ''' Returns the equipos column of the parking row with this id. This is the value
    ''' importar_reservas compares to decide whether a booking is skipped. With several rows the
    ''' last one read wins, and with none the result is Nothing.
    ''' </summary>
    Function comprobar_maquinaria(parking As Integer) As String
        Dim myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
        Dim ReturnValue As String
        Try
            ' Open the connection
            myConnection.Open()

            ' Create a SqlCommand object and pass the constructor the connection string and the query string.
            myCommand = New SqlCommand("SELECT * FROM parking where idparking = @idparking", myConnection)
            myCommand.Parameters.AddWithValue("@idparking", parking)

            ' Create a DataReader and Execute the SqlCommand.
            Dim DataReader As SqlDataReader = myCommand.ExecuteReader

            While DataReader.Read
                ReturnValue = DataReader("equipos")
            End While

            DataReader.Close()

        Finally
            ' The Finally block releases the connection even when the query throws, and the
            ' exception still propagates to the caller.
            If myConnection IsNot Nothing Then
                myConnection.Dispose()
            End If
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Opens a fresh POP3 session, asks the server to delete the numbered message, and ends the
    ''' session through the Using block. Errors are swallowed, so one failed deletion does not stop
    ''' the remaining ones.
    ''' </summary>
    Sub DeleteMessageOnServer(ByVal messageNumber As Integer)

        Try
            Using client As New Pop3Client()
                client.Connect("outlook.office365.com", 995, True)
                client.Authenticate("reservas@empresa.example", "<password>")
                client.DeleteMessage(messageNumber)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one booking row with evento, facturado and cobrado set to 0. The parking id arrives
    ''' as text, such as '7', produced by the name mapping in importar_reservas.
    ''' </summary>
    Public Sub insertar_reserva_en_bd(empresa As String, parking As String, localizador As String, entrada As DateTime, salida As DateTime, fecha_correo As DateTime, envio_cancelacion As Integer, lavado As Integer, importe As Decimal, descuento As Decimal, matricula As String, telefono As String)

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()
            ' With no price, the statement leaves out importe_manual and descuento entirely.
            ' Otherwise both are written from the parameters.
            If importe = 0 Then

                myCommand = New SqlCommand("INSERT INTO reservas (empresa, parking, localizador, entrada, salida, evento, facturado, cobrado, fecha_correo,envio_cancelacion,lavado, matricula, cliente_telefono) VALUES (@empresa,@parking,@localizador,@entrada,@salida, 0, 0, 0 ,@fecha_correo,@envio_cancelacion,@lavado, @matricula, @cliente_telefono)", conn)
                myCommand.Parameters.AddWithValue("@empresa", empresa)
                myCommand.Parameters.AddWithValue("@parking", parking)
                myCommand.Parameters.AddWithValue("@localizador", localizador)
                myCommand.Parameters.AddWithValue("@entrada", entrada)
                myCommand.Parameters.AddWithValue("@salida", salida)
                myCommand.Parameters.AddWithValue("@fecha_correo", fecha_correo)
                myCommand.Parameters.AddWithValue("@envio_cancelacion", envio_cancelacion)
                myCommand.Parameters.AddWithValue("@lavado", lavado)
                myCommand.Parameters.AddWithValue("@matricula", matricula)
                myCommand.Parameters.AddWithValue("@cliente_telefono", telefono)
            Else
                myCommand = New SqlCommand("INSERT INTO reservas (empresa, parking, localizador, entrada, salida, evento, facturado, cobrado, fecha_correo,envio_cancelacion,lavado, importe_manual, descuento, matricula, cliente_telefono) VALUES (@empresa,@parking,@localizador,@entrada,@salida, 0, 0, 0 ,@fecha_correo,@envio_cancelacion,@lavado, @importe, @descuento, @matricula, @cliente_telefono)", conn)
                myCommand.Parameters.AddWithValue("@empresa", empresa)
                myCommand.Parameters.AddWithValue("@parking", parking)
                myCommand.Parameters.AddWithValue("@localizador", localizador)
                myCommand.Parameters.AddWithValue("@entrada", entrada)
                myCommand.Parameters.AddWithValue("@salida", salida)
                myCommand.Parameters.AddWithValue("@fecha_correo", fecha_correo)
                myCommand.Parameters.AddWithValue("@envio_cancelacion", envio_cancelacion)
                myCommand.Parameters.AddWithValue("@lavado", lavado)
                myCommand.Parameters.AddWithValue("@importe", importe)
                myCommand.Parameters.AddWithValue("@descuento", descuento)
                myCommand.Parameters.AddWithValue("@matricula", matricula)
                myCommand.Parameters.AddWithValue("@cliente_telefono", telefono)

            End If


            ' A single execution serves both statement variants. A constraint or conversion error
            ' propagates to importar_reservas, whose Catch keeps the message for a retry.
            myCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Sets anulada = 1 on every reservas row with this exact locator. A locator with no row
    ''' changes nothing and raises no error.
    ''' </summary>
    Public Sub anular_reserva_en_bd(localizador As String)


        Using myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            myConnection.Open()

            myCommand = New SqlCommand("UPDATE reservas SET anulada=1 WHERE localizador=@localizador", myConnection)
            myCommand.Parameters.AddWithValue("@localizador", localizador)
            myCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The flag becomes True as soon as any row with the locator exists. How many rows match does
    ''' not matter.
    ''' </summary>
    Public Function buscar_localizador(localizador As String) As Boolean
        Dim resultado As Boolean = False
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()
            myCommand = New SqlCommand("SELECT * FROM reservas where localizador = @localizador", conn)
            myCommand.Parameters.AddWithValue("@localizador", localizador)


            dr_line = myCommand.ExecuteReader


            While dr_line.Read
                resultado = True
            End While

            dr_line.Close()

        End Using

        Return resultado
    End Function
    ''' <summary>
    ''' Looks up a parking id with SQL LIKE on nombre, so the caller supplies any % wildcards in
    ''' patern. With several matches the last row read wins, and with none the result is 0.
    ''' </summary>
    Public Function buscar_parking(patern As String) As Integer
        Dim resultado As Integer = 0
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()
            myCommand = New SqlCommand("SELECT * FROM parking where nombre like @patern", conn)
            myCommand.Parameters.AddWithValue("@patern", patern)


            dr_line = myCommand.ExecuteReader


            While dr_line.Read
                resultado = dr_line("idparking")
            End While

            dr_line.Close()

        End Using

        Return resultado
    End Function
    ''' <summary>
    ''' Deletes every '&lt;...&gt;' span up to the first '&gt;', so '&lt;b&gt;Hola&lt;/b&gt;'
    ''' becomes 'Hola'. Character entities are left as they are.
    ''' </summary>
    Public Function RemoveHTMLTags(ByVal HTMLCode As String) As String
        Dim result As String = Regex.Replace(HTMLCode, "<[^>]*>", "")

        Return result
    End Function
    ''' <summary>
    ''' Removes tabs, then removes every '&amp;' while one remains. Regex.Replace strips all
    ''' occurrences in one pass, so 'a&amp;amp;b' becomes 'aamp;b'. Entity names are not decoded.
    ''' </summary>
    Public Function limpiar_caracteres(ByVal HTMLCode As String) As String
        Dim result As String = HTMLCode.Replace(vbTab, "")
        While result Like "*&*"
            result = Regex.Replace(result, vbTab, "")
            result = Regex.Replace(result, "&", "")
        End While
        Return result
    End Function
    ''' <summary>
    ''' Turns each '&lt;/td&gt;' into a newline before stripping the other tags, so
    ''' '&lt;td&gt;Precio:&lt;/td&gt;&lt;td&gt;10&lt;/td&gt;' becomes 'Precio:' and '10' on separate
    ''' lines. The match is case-sensitive, so '&lt;/TD&gt;' is only stripped and does not split.
    ''' </summary>
    Public Function RemoveHTMLTags_onepark(ByVal HTMLCode As String) As String
        Dim result As String = Regex.Replace(HTMLCode, "</td>", Environment.NewLine)
        result = Regex.Replace(result, "<[^>]*>", "")
        Return result
    End Function

    ''' <summary>
    ''' Returns the latest exit date in reservas, which comprobar_ocupacion uses as the last day of
    ''' its scan. On an empty table MAX gives NULL, and assigning that value to the DateTime throws.
    ''' </summary>
    Public Function ultima_fecha() As DateTime
        Dim mydate As DateTime
        Dim myCommand As SqlCommand
        Dim myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)

        Try
            myConnection.Open()
            myCommand = New SqlCommand("SELECT max(salida) as fecha FROM reservas", myConnection)
            Dim myReader As SqlDataReader = myCommand.ExecuteReader

            While myReader.Read
                mydate = myReader("fecha")

            End While

            myReader.Close()
        Finally
            If myConnection IsNot Nothing Then
                myConnection.Dispose()
            End If
        End Try
        Return mydate
    End Function
    ''' <summary>
    ''' Walks each day from today to the last booked exit date. For every parking it compares the
    ''' day's count of non-washing bookings with that weekday's capacity from ocupacion_maxima. When
    ''' bookings reach capacity and no closure exists, a closure is stored and mailed. When they
    ''' drop below capacity and an automatic closure exists, it is deleted and an opening mail is
    ''' sent.
    ''' </summary>
    Public Sub comprobar_ocupacion()
        ' Converting the short-date string back to DateTime drops the time, so the scan compares
        ' whole days starting at today's midnight.
        Dim fecha_desde As DateTime = FormatDateTime(Now(), DateFormat.ShortDate)
        Dim fecha_hasta As New DateTime
        fecha_hasta = ultima_fecha()

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()

            ' The bound is inclusive, so the last exit day is also checked. If ultima_fecha lies
            ' before today, the loop does not run.
            While fecha_desde <= fecha_hasta
                ' DATEPART(dw) numbering follows the server's DATEFIRST setting. Mapping 1 to
                ' lunes matches a Monday-first setting. Because of the inner join with reservas,
                ' only parks with at least one booking on the day produce a row.
                myCommand = New SqlCommand("SELECT equipos,dbo.ocupacion_maxima.parking, COUNT(dbo.reservas.parking) AS reservas, CASE WHEN DATEPART(dw,@fecha) = 1 then lunes WHEN DATEPART(dw,@fecha) =2 then martes when DATEPART(dw,@fecha) =3 then miercoles when DATEPART(dw,@fecha) = 4 then jueves when DATEPART(dw,@fecha) =5 then viernes when DATEPART(dw,@fecha) =6 then sabado when DATEPART(dw,@fecha) =7 then domingo  END as ocupacion, dbo.parking.nombre  FROM dbo.ocupacion_maxima   INNER JOIN dbo.reservas ON dbo.ocupacion_maxima.parking = dbo.reservas.parking and reservas.lavado=0   INNER JOIN dbo.parking ON dbo.reservas.parking = dbo.parking.idparking   WHERE (@fecha BETWEEN CONVERT(date, dbo.reservas.entrada)  AND CONVERT(date, dbo.reservas.salida))   and @fecha BETWEEN CONVERT(date, dbo.ocupacion_maxima.fecha_inicio) and CONVERT(date, dbo.ocupacion_maxima.fecha_fin) and lavado=0  GROUP BY dbo.ocupacion_maxima.parking, dbo.ocupacion_maxima.ocupacion, dbo.parking.nombre, lunes, martes, miercoles, jueves, viernes, sabado, domingo,equipos", conn)
                myCommand.Parameters.AddWithValue("@fecha", fecha_desde)
                dr_line = myCommand.ExecuteReader


                While dr_line.Read
                    ' comprobar_cierre_existe returns 0 for none, 1 for automatic and 2 for
                    ' forced, so a forced closure is neither duplicated nor removed here. With
                    ' capacity 20 and 20 bookings and no closure, the park is closed; with 19
                    ' bookings and an automatic closure, it is reopened.
                    If dr_line("reservas") >= dr_line("ocupacion") And comprobar_cierre_existe(fecha_desde, dr_line("parking")) = 0 Then
                        ' The booking count at the moment of closing is stored as
                        ' ocupacion_para_cierre.
                        anadir_cierre_bd(dr_line("parking"), fecha_desde, dr_line("reservas"))
                        enviar_mail_cierre(dr_line("nombre"), fecha_desde, dr_line("equipos"))
                    ElseIf dr_line("reservas") < dr_line("ocupacion") And comprobar_cierre_existe(fecha_desde, dr_line("parking")) = 1 Then

                        anular_cierre_bd(dr_line("parking"), fecha_desde)
                        enviar_mail_apertura(dr_line("nombre"), fecha_desde)
                    End If
                End While

                dr_line.Close()
                ' Moves on by one calendar day. The reader is closed first because the next
                ' iteration reuses the same connection and the shared dr_line.
                fecha_desde = fecha_desde.AddDays(1)
            End While
        End Using
    End Sub
    ''' <summary>
    ''' Forces a closure for one parking and date whatever the occupancy. The occupancy query
    ''' restricted to this park supplies the booking count and equipos, then a closure with forzoso
    ''' 1 is stored and mailed. If the park has no booking that day, the query returns nothing, and
    ''' the closure stores 0 bookings with an empty equipos.
    ''' </summary>
    Public Sub comprobar_cierre_manual(fecha As String, parking As Integer, nombre As String)
        Dim reservas As Integer = 0
        Dim equipos As String = ""
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()
            myCommand = New SqlCommand("SELECT equipos,dbo.ocupacion_maxima.parking, COUNT(dbo.reservas.parking) AS reservas, CASE WHEN DATEPART(dw,@fecha) = 1 then lunes WHEN DATEPART(dw,@fecha) =2 then martes when DATEPART(dw,@fecha) =3 then miercoles when DATEPART(dw,@fecha) = 4 then jueves when DATEPART(dw,@fecha) =5 then viernes when DATEPART(dw,@fecha) =6 then sabado when DATEPART(dw,@fecha) =7 then domingo  END as ocupacion, dbo.parking.nombre  FROM dbo.ocupacion_maxima   INNER JOIN dbo.reservas ON dbo.ocupacion_maxima.parking = dbo.reservas.parking   INNER JOIN dbo.parking ON dbo.reservas.parking = dbo.parking.idparking   WHERE idparking= @parking and (@fecha BETWEEN CONVERT(date, dbo.reservas.entrada)  AND CONVERT(date, dbo.reservas.salida))   and @fecha BETWEEN CONVERT(date, dbo.ocupacion_maxima.fecha_inicio) and CONVERT(date, dbo.ocupacion_maxima.fecha_fin) and lavado=0  GROUP BY dbo.ocupacion_maxima.parking, dbo.ocupacion_maxima.ocupacion, dbo.parking.nombre, lunes, martes, miercoles, jueves, viernes, sabado, domingo,equipos", conn)
            myCommand.Parameters.AddWithValue("@fecha", fecha)
            myCommand.Parameters.AddWithValue("@parking", parking)
            dr_line = myCommand.ExecuteReader


            While dr_line.Read
                reservas = dr_line("reservas")
                equipos = dr_line("equipos")

            End While
            ' This runs while dr_line is still open on conn. anadir_cierre_bd and
            ' enviar_mail_cierre open their own connections and local commands, so the open reader
            ' does not affect them.
            anadir_cierre_bd(parking, fecha, reservas, 1)
            enviar_mail_cierre(nombre, fecha, equipos)
            dr_line.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Stores one closure: forzoso 0 for automatic closures and 1 for manual ones, which
    ''' comprobar_cierre_existe later reports as 2. fecha_creacion receives today's short date
    ''' string, so no time of day is kept. That date is the one quoted by the no-space mail.
    ''' </summary>
    Public Sub anadir_cierre_bd(parking As Integer, fecha As DateTime, ocupacion As Integer, Optional forzoso As Integer = 0)
        Dim conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
        ' The connection is opened before the command is built. The Finally block below closes it
        ' whether or not the insert succeeds.
        conn.Open()

        Dim myCommand As New SqlCommand("INSERT INTO cierres_disponibilidad (parking, fecha, ocupacion_para_cierre, forzoso,fecha_creacion) VALUES (@parking, @fecha, @ocupacion,@forzoso,@fecha_creacion)", conn)
        myCommand.Parameters.AddWithValue("@parking", parking)
        myCommand.Parameters.AddWithValue("@fecha", fecha)
        myCommand.Parameters.AddWithValue("@ocupacion", ocupacion)
        myCommand.Parameters.AddWithValue("@forzoso", forzoso)
        myCommand.Parameters.AddWithValue("@fecha_creacion", Now.ToShortDateString)
        Try
            myCommand.ExecuteNonQuery()
        Finally
            conn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every closure for the parking whose fecha equals the given value exactly.
    ''' comprobar_ocupacion passes midnight values, which match the ones it inserted.
    ''' </summary>
    Public Sub anular_cierre_bd(parking As Integer, fecha As DateTime)
        Dim conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
        conn.Open()

        Dim myCommand As New SqlCommand("DELETE FROM cierres_disponibilidad  WHERE parking=@parking and fecha= @fecha", conn)
        myCommand.Parameters.AddWithValue("@parking", parking)
        myCommand.Parameters.AddWithValue("@fecha", fecha)

        Try
            myCommand.ExecuteNonQuery()
        Finally
            conn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Sends the closure notice over SMTP on port 587 with EnableSsl, which upgrades the connection
    ''' to TLS. The To recipients are fixed. Blind copies depend on equipos, and lista_correos is
    ''' refilled from apps_reservas during the call.
    ''' </summary>
    Public Sub enviar_mail_cierre(parking As String, fecha As DateTime, equipos As String)

        Dim mailClient As New SmtpClient("smtp.office365.com", 587)
        Dim msg As New MailMessage()

        msg.To.Add("responsable1@empresa.example")

        msg.To.Add("responsable2@empresa.example")
        If lista_correos IsNot Nothing Then
            lista_correos.Clear()
        End If
        buscar_direccion_correos()
        msg.Bcc.Add("cancelarmireserva@telpark.com")
        ' Parks whose equipos equals the compared value notify only the first blind-copy
        ' recipient. All other parks add four more.
        If equipos <> "ImasDtres" Then
            msg.Bcc.Add("contacto1@socio.example")
            msg.Bcc.Add("contacto2@socio.example")
            msg.Bcc.Add("soporte@elparking.com")
            msg.Bcc.Add("contacto3@socio.example")
        End If

        msg.From = New MailAddress("aplicaciones@empresa.example")
        msg.IsBodyHtml = True
        ' The date is concatenated through the default DateTime-to-String conversion, so its text
        ' follows the current culture and includes the time part.
        msg.Subject = "Cierre de disponibilidad para el " & parking & " el día " & fecha
        msg.Body = "Debido a la gran cantidad de reservas tenemos que cerrar disponibilidad en el " & parking & " el día " & fecha


        mailClient.Credentials = New System.Net.NetworkCredential("info@empresa.example", "<password>")
        mailClient.EnableSsl = True
        mailClient.Send(msg)
    End Sub
    ''' <summary>
    ''' Uses the same SMTP setup as the closure mail, but the blind copies come from apps_reservas.
    ''' Adding a row with a correo there therefore adds a recipient to every opening notice.
    ''' </summary>
    Public Sub enviar_mail_apertura(parking As String, fecha As DateTime)

        Dim mailClient As New SmtpClient("smtp.office365.com", 587)
        Dim msg As New MailMessage()

        msg.To.Add("responsable1@empresa.example")

        msg.To.Add("responsable2@empresa.example")
        ' The list is cleared before refilling. Without this, each call would append the table's
        ' addresses again and the same recipient would appear several times.
        If lista_correos IsNot Nothing Then
            lista_correos.Clear()
        End If
        buscar_direccion_correos()

        For Each lista In lista_correos
            msg.Bcc.Add(lista)

        Next
        msg.From = New MailAddress("aplicaciones@empresa.example")
        msg.IsBodyHtml = True
        msg.Subject = "Hay plazas disponibles para el " & parking & " el día " & fecha
        msg.Body = "Debido a algunas canelaciones de reservas, volvemos a disponer de plazas en el " & parking & " el día " & fecha


        mailClient.Credentials = New System.Net.NetworkCredential("info@empresa.example", "<password>")
        mailClient.EnableSsl = True
        mailClient.Send(msg)
    End Sub
    ''' <summary>
    ''' Appends every non-null correo from apps_reservas to the module list. It never clears the
    ''' list, so callers clear it first.
    ''' </summary>
    Public Sub buscar_direccion_correos()
        Dim cmd As SqlCommand
        Dim dr As SqlDataReader
        Dim correo As String

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()

            cmd = New SqlCommand("SELECT * FROM apps_reservas", conn)
            dr = cmd.ExecuteReader()

            While dr.Read()
                If Not IsDBNull(dr("correo")) Then
                    correo = dr("correo")

                    lista_correos.Add(correo)

                End If
            End While
            dr.Close()

        End Using
    End Sub
    ''' <summary>
    ''' Returns 0 when there is no closure row for the exact fecha and parking, 1 for an automatic
    ''' one, and 2 when forzoso is 1. With several rows, the last row read decides.
    ''' </summary>
    Public Function comprobar_cierre_existe(fecha As DateTime, parking As Integer) As Integer
        Dim resultado As Integer = 0
        Dim myCommand As SqlCommand

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()

            myCommand = New SqlCommand("SELECT * FROM cierres_disponibilidad where fecha= @fecha and parking= @parking", conn)
            myCommand.Parameters.AddWithValue("@fecha", fecha)
            myCommand.Parameters.AddWithValue("@parking", parking)

            Dim myReader As SqlDataReader

            ' Create a DataReader and Execute the SqlCommand.
            myReader = myCommand.ExecuteReader

            While myReader.Read()
                If myReader("forzoso") = 1 Then
                    resultado = 2
                Else
                    resultado = 1
                End If

            End While

            myReader.Close()
        End Using
        Return resultado
    End Function
    ''' <summary>
    ''' Runs the caller's command on the main database and returns every result set in a DataSet.
    ''' Text without any space is treated as a stored procedure name, so 'listar' runs as a
    ''' procedure and 'SELECT * FROM x' as SQL. Because CMD is ByRef, the caller's object keeps the
    ''' new Connection and CommandType. Errors are rethrown as a plain Exception carrying the
    ''' original message.
    ''' </summary>
    Public Function ExecuteCMD(ByRef CMD As SqlCommand) As DataSet
        Dim connectionString As String
        Dim datos As New DataSet
        connectionString = System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString


        Try
            Dim myConnection As SqlConnection = New SqlConnection(connectionString)
            CMD.Connection = myConnection
            If CMD.CommandText.Contains(" ") Then
                CMD.CommandType = CommandType.Text
            Else
                CMD.CommandType = CommandType.StoredProcedure
            End If

            Dim adapter As SqlDataAdapter = New SqlDataAdapter(CMD)
            ' SelectCommand is the same CMD object, so this 300-second limit applies to the
            ' caller's command. Fill opens and closes the connection itself because it receives it
            ' closed.
            adapter.SelectCommand.CommandTimeout = 300
            adapter.Fill(datos)
            myConnection.Close()
        Catch ex As Exception
            Throw New Exception("Database Error: " & ex.Message)
        End Try
        Return datos
    End Function
    ''' <summary>
    ''' Returns the car park's name, or an empty string if no parking row has that id.
    ''' </summary>
    Public Function buscar_nombre_parking(numero As Integer) As String

        Dim resultado As String = ""
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()
            myCommand = New SqlCommand("select nombre from parking where idparking= @idparking", conn)
            myCommand.Parameters.AddWithValue("@idparking", numero)
            dr_line = myCommand.ExecuteReader
            While dr_line.Read
                resultado = dr_line("nombre")
            End While
            dr_line.Close()
        End Using
        Return resultado


    End Function
    ''' <summary>
    ''' Returns 1 if a closure exists for the parking on the date of fecha, and 0 otherwise. For
    ''' each closure row found it sends the no-space notice, except for first-provider bookings at
    ''' parks with the compared equipos value. The date is sent as a short date string and both
    ''' sides are converted to date on the server, so the server must read the client's short date
    ''' format.
    ''' </summary>
    Public Function comprobar_reserva_con_cierre(fecha As DateTime, parking As Integer, localizador As String, fecha_correo As DateTime, empresa As String) As Integer
        Dim resultado As Integer = 0
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()
            myCommand = New SqlCommand("SELECT * FROM cierres_disponibilidad where CONVERT(date, fecha)= CONVERT(date, @fecha) and parking=@parking", conn)
            myCommand.Parameters.AddWithValue("@fecha", fecha.ToShortDateString)
            myCommand.Parameters.AddWithValue("@parking", parking)
            Dim dr_line As SqlDataReader
            dr_line = myCommand.ExecuteReader
            While dr_line.Read
                resultado = 1
                ' buscar_maquinaria opens its own connection and reader, so this local reader
                ' stays valid while the notice is sent.
                If Not (empresa = "ElParking" And buscar_maquinaria(parking) = "ImasDtres") Then
                    enviar_mail_reserva_sin_plaza(localizador, empresa, dr_line("fecha_creacion"), parking)
                End If


            End While

            dr_line.Close()

        End Using
        Return resultado


    End Function
    ''' <summary>
    ''' Returns the equipos value for the parking id through its own connection. The last row wins,
    ''' and Nothing is returned when the id has no row.
    ''' </summary>
    Public Function buscar_maquinaria(idparking As Integer) As String
        Dim resultado As String

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()

            myCommand = New SqlCommand("SELECT equipos FROM parking where idparking=@idparking", conn)
            myCommand.Parameters.AddWithValue("@idparking", idparking)
            Dim dr_line As SqlDataReader
            dr_line = myCommand.ExecuteReader
            While dr_line.Read
                resultado = dr_line("equipos")

            End While

            dr_line.Close()
        End Using


        Return resultado
    End Function
    ''' <summary>
    ''' Mails the fixed recipients plus the address registered for the booking application, saying
    ''' the booking cannot be honoured and when the closure was sent. The parking id arrives as text
    ''' and is converted back when buscar_nombre_parking looks up the display name.
    ''' </summary>
    Public Sub enviar_mail_reserva_sin_plaza(localizador As String, aplicacion As String, fecha_envio_cierre As DateTime, parking As String)
        Dim mailClient As New SmtpClient("smtp.office365.com", 587)
        Dim nombre_parking As String = buscar_nombre_parking(parking)
        Dim msg As New MailMessage()

        msg.To.Add("responsable1@empresa.example")

        msg.To.Add("responsable2@empresa.example")

        msg.To.Add("responsable3@empresa.example")

        ' buscar_correo_app returns its default address when the application has no row, and an
        ' empty string when the row's correo is NULL, in which case no extra recipient is added.
        If buscar_correo_app(aplicacion) <> "" Then
            msg.To.Add(buscar_correo_app(aplicacion))
        End If

        msg.From = New MailAddress("aplicaciones@empresa.example")
        msg.IsBodyHtml = True
        msg.Subject = "Reserva sin plaza: " & localizador
        msg.Body = "No podemos aceptar la reserva " & localizador & ", en el " & nombre_parking & " , porque no tenemos plazas disponibles. El cierre de disponibilidad se envió el día " & fecha_envio_cierre


        mailClient.Credentials = New System.Net.NetworkCredential("info@empresa.example", "<password>")
        mailClient.EnableSsl = True
        mailClient.Send(msg)
    End Sub
    ''' <summary>
    ''' Returns the correo of the apps_reservas row whose nombre equals aplicacion. The default
    ''' address is returned when no row matches, an empty string when correo is NULL, and the last
    ''' row's value when several match.
    ''' </summary>
    Public Function buscar_correo_app(aplicacion As String) As String
        Dim resultado As String = "responsable1@empresa.example"

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()

            myCommand = New SqlCommand("SELECT * FROM apps_reservas where nombre=@nombre", conn)
            myCommand.Parameters.AddWithValue("@nombre", aplicacion)


            Dim dr_line As SqlDataReader
            dr_line = myCommand.ExecuteReader
            While dr_line.Read
                If IsDBNull(dr_line("correo")) = True Then
                    resultado = ""
                Else
                    resultado = dr_line("correo")

                End If
            End While
            dr_line.Close()
        End Using
        Return resultado
    End Function
    ''' <summary>
    ''' Inserts an invoice and returns its number, calculated in the same batch as the highest
    ''' numero_factura for that year and parking plus sumatorio. With no prior invoice and the
    ''' default step the first number is 1; after 41 it is 42. The sentinel defaults mean 'not
    ''' given': 0 ids become NULL, 'ninguna' or an empty cuenta becomes NULL, and the 1/1/1900 fecha
    ''' becomes the current time.
    ''' </summary>
    Public Function anadir_factura(parking As Integer, anio As Integer, idcliente As Integer, idoperacion As Integer, Optional sumatorio As Integer = 1, Optional forma_pago As String = "ninguna", Optional cuenta As String = "ninguna", Optional fecha As DateTime = #1/1/1900#) As Integer
        Dim resultado As String
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()
            ' The batch ends with a SELECT of the new maximum. ExecuteScalar returns the first
            ' column of the first row it produces, because the INSERT itself returns no rows.
            myCommand = New SqlCommand("INSERT INTO facturas (anio,parking,numero_factura,idcliente,idoperacion,fecha,forma_pago,cuenta) VALUES(@anio,@parking, ISNULL((SELECT max(numero_factura) from facturas where anio=@anio and parking=@parking),0) + @sumatorio,@idcliente,@idoperacion,@fecha, @forma_pago, @cuenta);SELECT max(numero_factura) from facturas where anio=@anio and parking=@parking", conn)
            myCommand.Parameters.AddWithValue("@anio", anio)
            myCommand.Parameters.AddWithValue("@parking", parking)
            If idcliente = 0 Then
                myCommand.Parameters.AddWithValue("@idcliente", DBNull.Value)
            Else
                myCommand.Parameters.AddWithValue("@idcliente", idcliente)
            End If
            If idoperacion = 0 Then
                myCommand.Parameters.AddWithValue("@idoperacion", DBNull.Value)
            Else
                myCommand.Parameters.AddWithValue("@idoperacion", idoperacion)
            End If
            If forma_pago = "ninguna" Then
                myCommand.Parameters.AddWithValue("@forma_pago", DBNull.Value)
            Else
                myCommand.Parameters.AddWithValue("@forma_pago", forma_pago)
            End If
            If cuenta = "ninguna" Or cuenta = "" Then
                myCommand.Parameters.AddWithValue("@cuenta", DBNull.Value)
            Else
                myCommand.Parameters.AddWithValue("@cuenta", cuenta)
            End If

            myCommand.Parameters.AddWithValue("@sumatorio", sumatorio)
            If fecha = #1/1/1900# Then
                myCommand.Parameters.AddWithValue("@fecha", Now)
            Else
                myCommand.Parameters.AddWithValue("@fecha", fecha)
            End If

            resultado = myCommand.ExecuteScalar
        End Using

        Return resultado
    End Function
    ''' <summary>
    ''' Creates unpaid monthly fee rows for a contract, one per first-of-month date, from the month
    ''' of fecha_alta to three months after the current month. Nothing is created when fecha_baja is
    ''' before today. If alta fell two months ago, DateDiff gives 2 and i runs from 0 to 5, which
    ''' creates six months.
    ''' </summary>
    Public Sub anadir_mensualidades_inicial(contrato As Integer, fecha_alta As DateTime, Optional fecha_baja As DateTime = #1/1/5000#)
        Dim fecha3 As DateTime
        ' The first-of-month date is built as text and converted through the current culture, so
        ' that culture must read it as day/month/year.
        fecha3 = "1/" & Month(fecha_alta) & "/" & Year(fecha_alta)
        Dim resultado As String
        If fecha_baja >= Today() Then
            ' The upper bound is evaluated once before the loop starts, so the number of months is
            ' fixed by today's date at the time of the call.
            For i As Long = 0 To DateDiff(DateInterval.Month, fecha3, Today()) + 3

                ' Each month has its own Try, so a failure for one month is kept in resultado and
                ' the following months are still attempted.
                Try
                    Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
                        conn.Open()
                        ' The IF NOT EXISTS check in the same statement skips months already
                        ' present for the contract, so calling this again for the same contract
                        ' adds only missing months.
                        myCommand = New SqlCommand("if not exists (SELECT * from mensualidades where idcontrato=@idcontrato and mensualidad=@mensualidad) INSERT INTO mensualidades (idcontrato,mensualidad,pagado) VALUES (@idcontrato,@mensualidad,@pagado)", conn)
                        myCommand.Parameters.Add("@idcontrato", SqlDbType.Int).Value = contrato
                        myCommand.Parameters.AddWithValue("@pagado", 0)
                        myCommand.Parameters.Add("@mensualidad", SqlDbType.Date).Value = fecha3

                        myCommand.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    resultado = ex.ToString
                End Try
                ' Advances by one calendar month. Day 1 exists in every month, so no day clamping
                ' happens.
                fecha3 = DateAdd(DateInterval.Month, 1, fecha3)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Adds a single unpaid fee row for the client dated the first day of the month three months
    ''' after the current one, but only when fecha_baja falls after that date. With the far-future
    ''' default, the condition always holds. There is no existence check, so each call inserts a
    ''' row.
    ''' </summary>
    Public Sub anadir_mensualidades(cliente As Integer, Optional fecha_baja As DateTime = #1/1/5000#)
        Dim fecha2 As DateTime
        fecha2 = "1/" & Month(Now) & "/" & Year(Now)

        fecha2 = DateAdd(DateInterval.Month, 3, fecha2)
        Dim resultado As String
        If fecha_baja > fecha2 Then
            Try
                Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
                    conn.Open()
                    myCommand = New SqlCommand("INSERT INTO mensualidades (idcliente,mensualidad,pagado) VALUES (@cliente, @mensualidad,@pagado)", conn)
                    myCommand.Parameters.Add("@cliente", SqlDbType.Int).Value = cliente
                    myCommand.Parameters.AddWithValue("@pagado", 0)
                    myCommand.Parameters.Add("@mensualidad", SqlDbType.Date).Value = fecha2
                    myCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Database errors are caught and kept in resultado instead of propagating to the
                ' caller.
                resultado = ex.ToString
            End Try

        End If
    End Sub


    ''' <summary>
    ''' Prints an invoice receipt on a serial printer. Issuer and site details for the parking are
    ''' read first, then the header, invoice number and today's date are written. Next come the
    ''' billed-to block and each line of vista_imprimir_recibo for the operation. Finally, subtotal,
    ''' VAT and total are derived from the summed amounts.
    ''' </summary>
    Public Sub imprimir_factura(operacion As Integer, parking As Integer, idcliente As Integer)
        Dim nombre, direccionp, codigo, ciudad, provincia, razonsocial, razonsocial_direccion, razonsocial_ciudad, razonsocial_provincia, razonsocial_cp, cif As String
        Dim precio_total As Double
        Dim horario1, horario2 As String
        nombre = ""
        direccionp = ""
        codigo = ""
        ciudad = ""
        provincia = ""
        razonsocial = ""
        razonsocial_direccion = ""
        razonsocial_ciudad = ""
        razonsocial_provincia = ""
        razonsocial_cp = ""
        cif = ""
        precio_total = Nothing
        horario1 = ""
        horario2 = ""

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()


            myCommand = New SqlCommand("SELECT     parking.nombre as parkingnombre, parking.direccion, parking.codigopostal, parking.ciudad, parking.provincia, parking.idrazonsocial, parking.horario1, parking.horario2, razonsocial.nombre as razonsocialnombre,  razonsocial.cif, razonsocial.direccion as razonsocial_direccion, razonsocial.ciudad as razonsocial_ciudad, razonsocial.provincia as razonsocial_provincia, razonsocial.cp as razonsocial_cp  FROM         parking INNER JOIN  razonsocial ON parking.idrazonsocial = razonsocial.idrazonsocial where idparking=@parking", conn)
            myCommand.Parameters.AddWithValue("@parking", parking)
            dr_line = myCommand.ExecuteReader
            While dr_line.Read


                nombre = dr_line("parkingnombre")
                direccionp = dr_line("direccion")
                codigo = dr_line("codigopostal")
                ciudad = dr_line("ciudad")
                provincia = dr_line("provincia")
                razonsocial = dr_line("razonsocialnombre")
                cif = dr_line("cif")
                horario1 = dr_line("horario1")
                horario2 = dr_line("horario2")
                razonsocial_direccion = dr_line("razonsocial_direccion")
                razonsocial_ciudad = dr_line("razonsocial_ciudad")
                razonsocial_provincia = dr_line("razonsocial_provincia")
                razonsocial_cp = dr_line("razonsocial_cp")
            End While
            dr_line.Close()

            ' The port is opened at 19200 baud with 8 data bits, no parity and one stop bit. Code
            ' page 850 sends each accented character as a single byte.
            Dim sp As New System.IO.Ports.SerialPort("COM2", 19200, System.IO.Ports.Parity.None, 8, System.IO.Ports.StopBits.One)
            sp.Encoding = System.Text.Encoding.GetEncoding(850)
            sp.Open()
            ' The Finally block releases the serial port even if a read or write throws, so the
            ' next print can open it again.
            Try
                sp.WriteLine("EMITIDO POR:")
                sp.WriteLine(razonsocial)
                sp.WriteLine(cif)
                sp.WriteLine(razonsocial_direccion)
                sp.WriteLine(razonsocial_cp & " / " & razonsocial_ciudad & " / " & razonsocial_provincia)
                sp.WriteLine("-------------------------------")
                sp.WriteLine("EXPEDIDO EN:")
                sp.WriteLine(nombre)
                sp.WriteLine(direccionp)
                sp.WriteLine(codigo & " / " & ciudad & " / " & provincia)
                ' buscar_numero_factura replaces the module dr_line. It is called before the
                ' detail reader below is opened, so it cannot disturb that reader.
                sp.WriteLine("FACTURA N:" & buscar_numero_factura(operacion))
                sp.WriteLine(System.DateTime.Now.ToShortDateString)
                sp.WriteLine("-------------------------------")
                myCommand = New SqlCommand("SELECT * from vista_imprimir_recibo where idoperaciones=@idoperaciones", conn)
                myCommand.Parameters.AddWithValue("@idoperaciones", operacion)
                dr_line = myCommand.ExecuteReader
                ' The billed-to header is printed only on the first detail row. Later rows add
                ' only their amounts and notes.
                Dim cabecera_impresa As Integer = 0

                While dr_line.Read
                    If cabecera_impresa = 0 Then
                        sp.WriteLine("FACTURADO A:")
                        ' When the receipt row carries a customer name, it is printed directly.
                        ' Otherwise the billing data comes from clientes by idcliente, through a
                        ' second connection because conn still has dr_line open.
                        If Not IsDBNull(dr_line("nombre")) Then

                            sp.WriteLine(dr_line("nombre").ToString.ToUpper)

                            sp.WriteLine(dr_line("cif").ToString.ToUpper)
                            sp.WriteLine(dr_line("direccion").ToString.ToUpper)
                            ' Each missing part is left out together with its separator. With cp
                            ' and ciudad present but no provincia, the line reads 'cp / CIUDAD /
                            ' '.
                            sp.WriteLine(If(IsDBNull(dr_line("cp")), "", dr_line("cp") & " / ") & If(IsDBNull(dr_line("ciudad")), "", dr_line("ciudad").ToString.ToUpper & " / ") & If(IsDBNull(dr_line("provincia")), "", dr_line("provincia").ToString.ToUpper))
                        Else

                            Using conn2 As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
                                ' Open the connection

                                conn2.Open()


                                myCommand2 = New SqlCommand("SELECT * from clientes where idcliente=@idcliente", conn2)
                                myCommand2.Parameters.AddWithValue("@idcliente", idcliente)
                                dr_line2 = myCommand2.ExecuteReader

                                While dr_line2.Read

                                    sp.WriteLine(dr_line2("factura_nombre").ToString.ToUpper)
                                    sp.WriteLine(dr_line2("factura_nif").ToString.ToUpper)
                                    sp.WriteLine(dr_line2("factura_direccion").ToString.ToUpper)
                                    sp.WriteLine(If(IsDBNull(dr_line2("factura_codigo_postal")), "", dr_line2("factura_codigo_postal") & " / ") & If(IsDBNull(dr_line2("factura_ciudad")), "", dr_line2("factura_ciudad").ToString.ToUpper & " / ") & If(IsDBNull(dr_line2("factura_provincia")), "", dr_line2("factura_provincia").ToString.ToUpper))

                                End While

                                dr_line2.Close()
                            End Using

                        End If
                        sp.WriteLine("-------------------------------")
                        cabecera_impresa = 1
                    End If
                    sp.WriteLine(dr_line("concepto") & "        " & dr_line("importe"))
                    ' precio_total starts at 0, because Nothing assigned to a Double is zero, and
                    ' accumulates the VAT-inclusive amount of every line.
                    precio_total = precio_total + CDbl(dr_line("importe"))
                    If Not IsDBNull(dr_line("dia_entrada")) Then
                        sp.WriteLine("ENTRADA:")
                        sp.WriteLine(dr_line("dia_entrada"))
                        sp.WriteLine("SALIDA:")
                        sp.WriteLine(dr_line("dia_salida"))
                        sp.WriteLine("ESTANCIA:")

                        sp.WriteLine(dr_line("Days") & "d" & dr_line("Hours") & "h" & dr_line("Minutes") & "m")


                    End If
                    If Not IsDBNull(dr_line("Mensualidad")) Then
                        sp.WriteLine(dr_line("Mensualidad"))
                    End If
                    ' Observations are printed only for lines without a monthly-fee description,
                    ' so a fee line never shows both.
                    If Not IsDBNull(dr_line("observaciones")) And IsDBNull(dr_line("Mensualidad")) Then
                        sp.WriteLine(dr_line("observaciones"))
                    End If

                End While

                dr_line.Close()
                sp.WriteLine("-------------------------------")
                ' Amounts are taken as including 21% VAT. A total of 121.00 gives SUBTOTAL
                ' 121/1.21 = 100.00, IVA 100 × 0.21 = 21.00 and TOTAL 121.00.
                sp.WriteLine("SUBTOTAL: " & Format(precio_total / 1.21, "##,##0.00"))
                sp.WriteLine("IVA: " & Format(precio_total / 1.21 * 0.21, "##,##0.00"))
                sp.WriteLine("TOTAL: " & Format(precio_total, "##,##0.00"))
                sp.WriteLine("-------------------------------")
                sp.WriteLine("GRACIAS POR SU CONFIANZA")
                sp.WriteLine("")
                sp.WriteLine("")
                sp.WriteLine("")
                sp.WriteLine("")
                sp.WriteLine("")

                sp.Write(Chr(27) & Chr(109))
                sp.Write(Chr(27) & Chr(12) & Chr(1))

            Finally
                sp.Close()
            End Try

        End Using


    End Sub
    ''' <summary>
    ''' Returns the factura value from vista_facturas for the operation, or an empty string if there
    ''' is none. It uses the module dr_line.
    ''' </summary>
    Public Function buscar_numero_factura(idoperacion As Integer) As String
        Dim resultado As String = ""
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()

            myCommand = New SqlCommand("SELECT factura from vista_facturas where idoperacion=@idoperacion", conn)
            myCommand.Parameters.AddWithValue("@idoperacion", idoperacion)
            dr_line = myCommand.ExecuteReader
            While dr_line.Read


                resultado = dr_line("factura")

            End While
            dr_line.Close()
        End Using
        Return resultado
    End Function
    ''' <summary>
    ''' Builds a Spanish IBAN from a numeric account string. It appends the fixed suffix 142800,
    ''' computes the remainder mod 97 of the whole digit string in pieces small enough for Integer,
    ''' and prefixes 'ES' plus 98 minus that remainder. Non-numeric input is returned unchanged.
    ''' </summary>
    Public Function CalcularIBAN(NumeroCuenta As String) As String

        If IsNumeric(NumeroCuenta) Then
            Dim CuentaOriginal As String = NumeroCuenta
            Dim Control As String

            NumeroCuenta &= "142800"

            ' The first piece is nine digits, which always stays below Integer's 2,147,483,647
            ' limit.
            Control = String.Format("{0:00}", Integer.Parse(NumeroCuenta.Substring(0, 9)) Mod 97)
            NumeroCuenta = NumeroCuenta.Substring(9, NumeroCuenta.Length - 9)

            While NumeroCuenta <> String.Empty
                ' Each round puts the two-digit remainder in front of the next digits. Eight
                ' digits follow when the remainder is under 10, because of its leading zero, and
                ' seven otherwise, so the parsed number never exceeds nine significant digits.
                ' '07' plus 8 digits is at most 799,999,999, and '42' plus 7 is at most
                ' 429,999,999.
                If Integer.Parse(Control) < 10 Then
                    If NumeroCuenta.Length < 8 Then
                        Control &= NumeroCuenta
                        NumeroCuenta = String.Empty
                    Else
                        Control &= NumeroCuenta.Substring(0, 8)
                        NumeroCuenta = NumeroCuenta.Substring(8, NumeroCuenta.Length - 8)
                    End If
                Else
                    If NumeroCuenta.Length < 7 Then
                        Control &= NumeroCuenta
                        NumeroCuenta = String.Empty
                    Else
                        Control &= NumeroCuenta.Substring(0, 7)
                        NumeroCuenta = NumeroCuenta.Substring(7, NumeroCuenta.Length - 7)
                    End If
                End If

                Control = String.Format("{0:00}", Integer.Parse(Control) Mod 97)
            End While

            ' {0:00} pads the check digits to two, so a final remainder of 90 gives 8, which is
            ' written as '08'.
            Return "ES" & String.Format("{0:00}", 98 - Integer.Parse(Control)) & CuentaOriginal
        Else
            Return NumeroCuenta
        End If


    End Function
    ''' <summary>
    ''' The pair returned by the shift lookups: the shift code and its starting balance. Both keep
    ''' their defaults, Nothing and 0, when no shift is found.
    ''' </summary>
    Structure turno_inicial
        Dim codigo As String
        Dim saldo_inicial As Double
    End Structure
    ''' <summary>
    ''' Finds the most recent shift for machine type tipapa opened before hasta, restricted to
    ''' numapa 1. It runs on myConn, which the caller must already have opened.
    ''' </summary>
    Function equinsa_buscar_ultimo_turno_hasta(tipapa As Integer, conn As String, hasta As DateTime, myConn As SqlConnection) As turno_inicial
        Dim resultado As turno_inicial
        ' TOP 1 with ORDER BY fechorape DESC picks the latest opening. 'codopeape is null' is
        ' listed separately because != 999 is not true for NULL values.
        Dim myCommand As New SqlCommand("SELECT top 1 * FROM [saga].[dbo].[tur] where tipapa=@tipapa and fechorape < @hasta and (codopeape !=999 or codopeape is null) and numapa=1 order by fechorape DESC", myConn)
        myCommand.Parameters.AddWithValue("@tipapa", tipapa)
        myCommand.Parameters.AddWithValue("@hasta", hasta)
        Dim dr_line As SqlDataReader
        dr_line = myCommand.ExecuteReader
        While dr_line.Read
            resultado.codigo = dr_line("cod")
            resultado.saldo_inicial = dr_line("salini")
        End While

        dr_line.Close()

        Return resultado
    End Function
    ''' <summary>
    ''' Same lookup without the time limit. It opens its own connection from the connection string
    ''' and returns the latest qualifying shift.
    ''' </summary>
    Function equinsa_buscar_ultimo_turno(tipapa As Integer, conn As String) As turno_inicial
        Dim resultado As turno_inicial

        Using myConn As New SqlConnection(conn)

            ' Open the connection
            myConn.Open()

            Using myCommand As New SqlCommand("SELECT top 1 * FROM [saga].[dbo].[tur] where tipapa=@tipapa and (codopeape !=999 or codopeape is null) and numapa=1 order by fechorape DESC", myConn)
                myCommand.Parameters.AddWithValue("@tipapa", tipapa)

                ' Create a DataReader and Execute the SqlCommand.

                Using dr_line = myCommand.ExecuteReader

                    While dr_line.Read
                        resultado.codigo = dr_line("cod")
                        resultado.saldo_inicial = dr_line("salini")

                    End While

                End Using

            End Using

        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Sums imptot of cash operations with codforpag 0 for the shift, excluding type 490, recorded
    ''' before hasta, on the caller's open connection. It gives 0 when SUM returns NULL.
    ''' </summary>
    Function equinsa_buscar_operaciones_caja_hasta(turno As String, conn As String, hasta As DateTime, myConn As SqlConnection) As Double
        Dim resultado As Double = 0

        Dim myCommand As New SqlCommand("SELECT SUM([imptot]) as importe FROM [saga].[dbo].[opecaj] where codforpag =0 and codtur=@turno and [codtipopecaj] !=490 and fechor < @hasta", myConn)
        myCommand.Parameters.AddWithValue("@turno", turno)
        myCommand.Parameters.AddWithValue("@hasta", hasta)

        Dim dr_line As SqlDataReader

        dr_line = myCommand.ExecuteReader

        While dr_line.Read
            If IsDBNull(dr_line("importe")) Then
                resultado = 0
            Else
                resultado = dr_line("importe")

            End If

        End While

        dr_line.Close()

        Return resultado
    End Function
    ''' <summary>
    ''' Same cash-operation sum for the whole shift without a cutoff, on a connection it opens
    ''' itself.
    ''' </summary>
    Function equinsa_buscar_operaciones_caja(turno As String, conn As String) As Double
        Dim resultado As Double = 0

        Using myConn As New SqlConnection(conn)

            ' Open the connection
            myConn.Open()

            Dim myCommand As New SqlCommand("SELECT SUM([imptot]) as importe FROM [saga].[dbo].[opecaj] where codforpag =0 and codtur=@turno and [codtipopecaj] !=490", myConn)
            myCommand.Parameters.AddWithValue("@turno", turno)

            Dim dr_line As SqlDataReader

            ' Create a DataReader and Execute the SqlCommand.


            dr_line = myCommand.ExecuteReader

            While dr_line.Read
                If IsDBNull(dr_line("importe")) Then
                    resultado = 0
                Else
                    resultado = dr_line("importe")

                End If

            End While

            dr_line.Close()

        End Using
        Return resultado
    End Function
    ''' <summary>
    ''' Sums imptot of charges with codforpag 0 for the shift before hasta, on the caller's
    ''' connection. It gives 0 when there are none.
    ''' </summary>
    Function equinsa_buscar_facturado_hasta(turno As String, conn As String, hasta As DateTime, myConn As SqlConnection) As Double
        Dim resultado As Double = 0

        Dim myCommand As New SqlCommand("SELECT sum([imptot]) as importe FROM [saga].[dbo].[cob] where codforpag =0 and codtur=@turno and fechor < @hasta", myConn)
        myCommand.Parameters.AddWithValue("@turno", turno)
        myCommand.Parameters.AddWithValue("@hasta", hasta)

        Dim dr_line As SqlDataReader

        dr_line = myCommand.ExecuteReader

        While dr_line.Read
            If IsDBNull(dr_line("importe")) Then
                resultado = 0
            Else
                resultado = dr_line("importe")

            End If

        End While

        dr_line.Close()

        Return resultado
    End Function
    ''' <summary>
    ''' Same charge sum for the whole shift, on its own connection. A NULL SUM gives 0.
    ''' </summary>
    Function equinsa_buscar_facturado(turno As String, conn As String) As Double
        Dim resultado As Double = 0

        Using myConn As New SqlConnection(conn)

            ' Open the connection
            myConn.Open()

            Dim myCommand As New SqlCommand("SELECT sum([imptot]) as importe FROM [saga].[dbo].[cob] where codforpag =0 and codtur=@turno", myConn)
            myCommand.Parameters.AddWithValue("@turno", turno)

            Dim dr_line As SqlDataReader

            ' Create a DataReader and Execute the SqlCommand.


            dr_line = myCommand.ExecuteReader

            While dr_line.Read
                If IsDBNull(dr_line("importe")) Then
                    resultado = 0
                Else
                    resultado = dr_line("importe")

                End If

            End While

            dr_line.Close()

        End Using
        Return resultado
    End Function
    ''' <summary>
    ''' Sums the detail amounts whose payment form is 1, 2 or 6, rounded to two decimals, for
    ''' charges between desde and hasta inclusive. Rows whose mos column matches the LIKE pattern
    ''' are excluded. The range arrives as text and is converted by the server.
    ''' </summary>
    Function equinsa_buscar_facturado_tarjeta(conn As String, desde As String, hasta As String, myConn As SqlConnection) As Double
        Dim resultado As Double = 0

        Dim myCommand As New SqlCommand("SELECT ROUND(SUM((CASE WHEN codforpag in (1,2,6) THEN dbo.detcob.imptot ELSE 0 END)), 2) AS TARJETA FROM     dbo.cob INNER JOIN dbo.detcob ON dbo.cob.codins = dbo.detcob.codins AND dbo.cob.cod = dbo.detcob.codcob WHERE  (dbo.cob.fechor BETWEEN @desde AND @hasta) and mos not like '%Telpark%' ", myConn)
        myCommand.Parameters.AddWithValue("@desde", desde)
        myCommand.Parameters.AddWithValue("@hasta", hasta)

        Dim dr_line As SqlDataReader

        dr_line = myCommand.ExecuteReader

        While dr_line.Read
            If IsDBNull(dr_line("TARJETA")) Then
                resultado = 0
            Else
                resultado = dr_line("TARJETA")

            End If

        End While

        dr_line.Close()


        Return resultado
    End Function
    ''' <summary>
    ''' Pings up to eleven times, with i running from 0 to 10, and stops at the first reply. The
    ''' result is False only if every attempt fails.
    ''' </summary>
    Function _ping(direccion As String) As Boolean
        Dim responde As Boolean = False
        Dim i As Integer
        Do Until i > 10 Or responde = True
            If My.Computer.Network.Ping(direccion) Then
                responde = True

            End If
            i = i + 1
        Loop
        Return responde
    End Function
    ''' <summary>
    ''' Pings the ip of every parking that has connectionstring2 set, in name order. Each host gets
    ''' its attempts before the next one is tried.
    ''' </summary>
    Public Sub ping_zerotier()
        Dim myCommand As SqlCommand

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()

            myCommand = New SqlCommand("SELECT * FROM parking where connectionstring2 is not null order by nombre", conn)
            dr_line = myCommand.ExecuteReader
            While dr_line.Read
                _ping(dr_line("ip"))
            End While
            dr_line.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Imports bookings from the MySQL parkapp schema created after creation_datetime, limited to
    ''' booking state 2 and payment method 1, into reservas. Times are converted from UTC to
    ''' Europe/Madrid by CONVERT_TZ. External parking id 1002 is remapped to 488 before the local id
    ''' is looked up.
    ''' </summary>
    Public Sub importar_reservas_misparkings(creation_datetime As DateTime)
        Dim idparking As Integer
        Dim descuento As Double
        Using conn As New MySqlConnector.MySqlConnection(ConfigurationManager.ConnectionStrings("misparkings").ConnectionString)
            conn.Open()
            ' Joining bookings_credentials yields one row per credential. A booking with several
            ' plates produces several rows, and the insert's existence check keeps only the first
            ' of them.
            Dim command = New MySqlConnector.MySqlCommand("SELECT parkings.name as parking, reference as localizador, CONVERT_TZ(start_datetime, 'UTC', 'Europe/Madrid') as entrada,CONVERT_TZ(end_datetime, 'UTC', 'Europe/Madrid') as salida, final_price as importe_manual, purchase_datetime as fecha_correo, users.name as cliente_nombre, customers.surname as cliente_apellidos, phone_contact as cliente_telefono, users.email as cliente_email, bookings_credentials.number as matricula, observations as observaciones, CASE WHEN id_parking=1002 then 488 else id_parking END as id_parking  FROM parkapp.bookings inner join bookings_credentials on bookings.id=bookings_credentials.id_booking and id_payment_method=1  inner join parkings on bookings.id_parking=parkings.id inner join customers on bookings.id_customer=customers.id inner join users on customers.id_user=users.id where id_booking_state=2 and creation_datetime>@creation_datetime", conn) With {.CommandTimeout = 0}
            command.Parameters.AddWithValue("@creation_datetime", creation_datetime)
            Dim dataReader = command.ExecuteReader

            While dataReader.Read
                ' Translates the external id through the imasdtres_id column of parking. An
                ' unmapped id gives 0.
                idparking = buscar_parking_imasdtres(dataReader("id_parking"))
                If IsDBNull(dataReader("importe_manual")) Then
                    descuento = 0
                Else
                    ' This value is final_price. It is passed in the importe position and lands in
                    ' importe_manual, while the descuento column receives 0.
                    descuento = dataReader("importe_manual")
                End If
                insertar_reserva_en_bd_misparkings("MisParkings", idparking, dataReader("localizador"), dataReader("entrada"), dataReader("salida"), dataReader("fecha_correo"), 0, 0, descuento, 0, dataReader("cliente_nombre"), dataReader("cliente_apellidos"), dataReader("cliente_telefono"), dataReader("cliente_email"), dataReader("matricula"), dataReader("observaciones"))
            End While
            dataReader.Close()
        End Using
    End Sub
    ''' <summary>
    ''' The IF NOT EXISTS guard on localizador in the same batch makes the import idempotent.
    ''' Re-reading an overlapping time window inserts no booking twice.
    ''' </summary>
    Public Sub insertar_reserva_en_bd_misparkings(empresa As String, parking As String, localizador As String, entrada As DateTime, salida As DateTime, fecha_correo As DateTime, envio_cancelacion As Integer, lavado As Integer, importe As Decimal, descuento As Decimal, cliente_nombre As String, cliente_apellidos As String,
                                         cliente_telefono As String, cliente_email As String, matricula As String, observaciones As String)

        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            conn.Open()

            myCommand = New SqlCommand("IF NOT EXISTS (SELECT localizador FROM reservas WHERE localizador = @localizador) BEGIN INSERT INTO reservas (empresa, parking, localizador, entrada, salida, evento, facturado, cobrado, fecha_correo,envio_cancelacion,lavado, importe_manual, descuento, cliente_nombre, cliente_apellidos,cliente_telefono, cliente_email, matricula, observaciones) VALUES (@empresa,@parking,@localizador,@entrada,@salida, 0, 0, 0 ,@fecha_correo,@envio_cancelacion,@lavado, @importe, @descuento, @cliente_nombre, @cliente_apellidos,@cliente_telefono, @cliente_email, @matricula, @observaciones) END", conn)
            myCommand.Parameters.AddWithValue("@empresa", empresa)
            myCommand.Parameters.AddWithValue("@parking", parking)
            myCommand.Parameters.AddWithValue("@localizador", localizador)
            myCommand.Parameters.AddWithValue("@entrada", entrada)
            myCommand.Parameters.AddWithValue("@salida", salida)
            myCommand.Parameters.AddWithValue("@fecha_correo", fecha_correo)
            myCommand.Parameters.AddWithValue("@envio_cancelacion", envio_cancelacion)
            myCommand.Parameters.AddWithValue("@lavado", lavado)
            myCommand.Parameters.AddWithValue("@importe", importe)
            myCommand.Parameters.AddWithValue("@descuento", descuento)
            myCommand.Parameters.AddWithValue("@cliente_nombre", cliente_nombre)
            myCommand.Parameters.AddWithValue("@cliente_apellidos", cliente_apellidos)
            myCommand.Parameters.AddWithValue("@cliente_telefono", cliente_telefono)
            myCommand.Parameters.AddWithValue("@cliente_email", cliente_email)
            myCommand.Parameters.AddWithValue("@matricula", matricula)
            myCommand.Parameters.AddWithValue("@observaciones", observaciones)
            myCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Returns the local idparking whose imasdtres_id equals the given external id, or 0 if none
    ''' matches. The last row wins when several match.
    ''' </summary>
    Public Function buscar_parking_imasdtres(idparking As Integer) As Integer
        Dim resultado As Integer
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()

            myCommand = New SqlCommand("SELECT [idparking] FROM [Parkingestion].[dbo].[parking] where imasdtres_id=@idparking", conn)
            myCommand.Parameters.AddWithValue("@idparking", idparking)
            Dim dr_line As SqlDataReader = myCommand.ExecuteReader
            While dr_line.Read
                resultado = dr_line("idparking")

            End While

            dr_line.Close()
        End Using

        Return resultado
    End Function
    ''' <summary>
    ''' Returns the latest fecha_correo among bookings of this source. With no such bookings, MAX
    ''' gives NULL and the assignment throws.
    ''' </summary>
    Public Function buscar_fecha_ultima_misparkings() As DateTime
        Dim resultado As DateTime
        Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            conn.Open()

            myCommand = New SqlCommand("SELECT MAX(fecha_correo) as fecha_correo FROM [Parkingestion].[dbo].[reservas] where empresa='MisParkings'", conn)

            Dim dr_line As SqlDataReader = myCommand.ExecuteReader
            While dr_line.Read
                resultado = dr_line("fecha_correo")

            End While

            dr_line.Close()
        End Using

        Return resultado
    End Function
    ''' <summary>
    ''' Reads the references of bookings cancelled after creation_datetime and marks each one as
    ''' cancelled locally while the MySQL reader stays open. Each update uses its own SQL Server
    ''' connection.
    ''' </summary>
    Public Sub anular_reservas_misparkings(creation_datetime As DateTime)
        Using conn As New MySqlConnector.MySqlConnection(ConfigurationManager.ConnectionStrings("misparkings").ConnectionString)
            conn.Open()
            Dim command = New MySqlConnector.MySqlCommand("SELECT reference FROM parkapp.booking_cancellations inner join bookings on id_booking=bookings.id where cancellation_datetime>@creation_datetime", conn) With {.CommandTimeout = 0}
            command.Parameters.AddWithValue("@creation_datetime", creation_datetime)
            Dim dataReader = command.ExecuteReader


            While dataReader.Read

                actualizar_reserva_en_bd_misparkings(dataReader("reference"))
            End While
            dataReader.Close()
        End Using


    End Sub


    ''' <summary>
    ''' Sets anulada = 1 on every reservas row with this locator. A reference not present locally
    ''' changes nothing.
    ''' </summary>
    Public Sub actualizar_reserva_en_bd_misparkings(localizador As String)


        Using myConnection As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            ' Open the connection
            myConnection.Open()

            myCommand = New SqlCommand("UPDATE reservas SET anulada = 1 WHERE localizador=@localizador;", myConnection)
            myCommand.Parameters.AddWithValue("@localizador", localizador)
            myCommand.ExecuteNonQuery()
        End Using
    End Sub
End Module

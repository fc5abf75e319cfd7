Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports Microsoft.Exchange.WebServices.Data
Imports System.IO
Imports Microsoft.Identity.Client
Imports Microsoft.Exchange.WebServices.Autodiscover
Imports Microsoft.Data.SqlClient
Imports System.Configuration

Public Class comprobar_reservas
    ''' <summary>
    ''' Shared command and reader fields that comprobar_ocupacion reuses on every day of its loop.
    ''' Methods that write to the database create their own local objects, so they don't replace
    ''' these while a reader is open.
    ''' </summary>
    Dim myConnection As SqlConnection
    Dim myCommand As SqlCommand
    Dim dr_line As SqlDataReader

    Dim reservas_canceladas As New List(Of String)

    Dim parkimeter As Integer
    Dim parkapp As Integer
    Dim parclick As Integer
    Dim aparcalia As Integer
    Dim parkingkong As Integer
    ''' <summary>
    ''' Emptied by both mail methods before sending.
    ''' </summary>
    Dim lista_correos As New List(Of String)
    ''' <summary>
    ''' Runs the whole job as soon as the form loads. It imports new reservations first so that they
    ''' count in the occupancy check, then closes and disposes the form, which never stays open for
    ''' the user.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        importar_reservas_nuevo()

        comprobar_ocupacion()
        Me.Close()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Walks day by day from today to funciones_publicas.ultima_fecha. On each day it compares
    ''' every parking's count of non-washing reservations with its capacity for that weekday. It
    ''' records and announces a closure when the count reaches capacity, and removes and announces
    ''' the closure when the count drops back below it.
    ''' </summary>
    Protected Sub comprobar_ocupacion()

        Dim fecha_cierre_hoy As DateTime
        ' FormatDateTime returns a short-date string, and assigning it to a DateTime parses it
        ' back with the current culture, which drops the time. For example, today at 14:35 becomes
        ' today at 00:00, so the comparison with the end date and the @fecha parameter work on
        ' whole days.
        fecha_cierre_hoy = FormatDateTime(Now(), DateFormat.ShortDate)
        Dim fech_max As DateTime = funciones_publicas.ultima_fecha()

        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
            connection.Open()

            ' The end date is inclusive. If ultima_fecha returns a date earlier than today, the
            ' loop body never runs.
            Do Until fecha_cierre_hoy > fech_max
                ' The inner joins mean only parkings that have at least one reservation with
                ' lavado=0 covering @fecha, and a capacity row whose date range contains @fecha,
                ' produce a row. The CASE maps DATEPART(dw) values 1 to 7 onto the columns lunes
                ' to domingo, and DATEPART numbering follows the session's DATEFIRST setting.
                myCommand = New SqlCommand("SELECT equipos,dbo.ocupacion_maxima.parking, COUNT(dbo.reservas.parking) AS reservas, CASE WHEN DATEPART(dw,@fecha) = 1 then lunes WHEN DATEPART(dw,@fecha) =2 then martes when DATEPART(dw,@fecha) =3 then miercoles when DATEPART(dw,@fecha) = 4 then jueves when DATEPART(dw,@fecha) =5 then viernes when DATEPART(dw,@fecha) =6 then sabado when DATEPART(dw,@fecha) =7 then domingo  END as ocupacion, dbo.parking.nombre  FROM dbo.ocupacion_maxima   INNER JOIN dbo.reservas ON dbo.ocupacion_maxima.parking = dbo.reservas.parking and reservas.lavado=0   INNER JOIN dbo.parking ON dbo.reservas.parking = dbo.parking.idparking   WHERE (@fecha BETWEEN CONVERT(date, dbo.reservas.entrada)  AND CONVERT(date, dbo.reservas.salida))   and @fecha BETWEEN CONVERT(date, dbo.ocupacion_maxima.fecha_inicio) and CONVERT(date, dbo.ocupacion_maxima.fecha_fin) and lavado=0  GROUP BY dbo.ocupacion_maxima.parking, dbo.ocupacion_maxima.ocupacion, dbo.parking.nombre, lunes, martes, miercoles, jueves, viernes, sabado, domingo,equipos", connection)
                myCommand.Parameters.AddWithValue("@fecha", fecha_cierre_hoy)
                ' The reader stays open on the shared connection until it is closed below, so the
                ' calls inside the loop open their own connections.
                dr_line = myCommand.ExecuteReader()
                Do While dr_line.Read
                    ' VB's And evaluates both sides, so comprobar_cierre_existe is queried for
                    ' every row. Example: with a weekday capacity of 40, the 40th reservation
                    ' triggers a closure only if none is recorded yet (0). The ElseIf reopens only
                    ' when the count is below 40 and a closure exists (1).
                    If dr_line("reservas") >= dr_line("ocupacion") And funciones_publicas.comprobar_cierre_existe(fecha_cierre_hoy, dr_line("parking")) = 0 Then
                        ' anadimos a la tabla de reservas canceladas
                        anadir_cierre_bd(dr_line("parking"), fecha_cierre_hoy, dr_line("reservas"))
                        ' Closure is stored before the mail is sent, so a failed send still leaves
                        ' the closure recorded, and the next run will not resend it.
                        enviar_mail_cierre(dr_line("nombre"), fecha_cierre_hoy, dr_line("equipos"))
                    ElseIf dr_line("reservas") < dr_line("ocupacion") And funciones_publicas.comprobar_cierre_existe(fecha_cierre_hoy, dr_line("parking")) = 1 Then
                        funciones_publicas.anular_cierre_bd(dr_line("parking"), fecha_cierre_hoy)
                        enviar_mail_apertura(dr_line("nombre"), fecha_cierre_hoy)
                    End If
                Loop
                ' Must be closed before the next day's ExecuteReader, because a SqlConnection
                ' without MARS allows only one open reader.
                dr_line.Close()

                fecha_cierre_hoy = fecha_cierre_hoy.AddDays(1)
            Loop

        End Using
    End Sub

    ''' <summary>
    ''' Gets an app-only token with the client-credentials flow from the appId, clientSecret and
    ''' tenantId settings. It then sends an HTML mail through EWS as the impersonated mailbox and
    ''' keeps a copy in its Sent Items.
    ''' </summary>
    Sub enviar_mail_cierre(parking As String, fecha As Date, equipos As String)
        Dim appId As String = ConfigurationManager.AppSettings("appId")
        Dim client_secret As String = ConfigurationManager.AppSettings("clientSecret")
        Dim tenantId As String = ConfigurationManager.AppSettings("tenantId")


        Dim clientApp As IConfidentialClientApplication = ConfidentialClientApplicationBuilder.Create(appId).WithClientSecret(client_secret).WithTenantId(tenantId).Build()
        Dim scopes = New String() {"https://outlook.office365.com/.default"}
        ' Calling .Result blocks until the token arrives, and any MSAL failure surfaces here as an
        ' AggregateException.
        Dim auth As AuthenticationResult = clientApp.AcquireTokenForClient(scopes).ExecuteAsync().Result


        Dim service As New ExchangeService()
        service.Url = New Uri("https://outlook.office365.com/EWS/Exchange.asmx")
        service.Credentials = New OAuthCredentials(auth.AccessToken)

        Dim direccion As String = "aplicaciones@empresa.example"
        ' Impersonation makes the message come from this mailbox, and the X-AnchorMailbox header
        ' routes the EWS request to the server hosting that mailbox.
        service.ImpersonatedUserId = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, direccion)
        service.HttpHeaders.Add("X-AnchorMailbox", direccion)

        Dim ExchangeEmail As New EmailMessage(service)
        ' Concatenating a Date converts it with the current culture, and because the time is
        ' midnight only the date part appears in the text.
        ExchangeEmail.Subject = "Cierre de disponibilidad para el " + parking + " el día " + fecha
        ExchangeEmail.Body = New MessageBody(BodyType.HTML, "Debido a la gran cantidad de reservas tenemos que cerrar disponibilidad en el " + parking + " el día " + fecha)
        ExchangeEmail.ToRecipients.Add("gestor1@empresa.example")
        ExchangeEmail.ToRecipients.Add("gestor2@empresa.example")
        If IsNothing(lista_correos) = False Then
            lista_correos.Clear()
        End If

        funciones_publicas.buscar_direccion_correos()

        ExchangeEmail.BccRecipients.Add("cancelaciones@operador.example")

        ' Sends the message and saves a copy in the impersonated mailbox's Sent Items folder; EWS
        ' errors propagate to comprobar_ocupacion and stop its loop.
        ExchangeEmail.SendAndSaveCopy()


    End Sub

    ''' <summary>
    ''' Same token, impersonation and send sequence as enviar_mail_cierre, but with the reopening
    ''' text and without the call to funciones_publicas.buscar_direccion_correos.
    ''' </summary>
    Sub enviar_mail_apertura(parking As String, fecha As Date)
        Dim appId As String = ConfigurationManager.AppSettings("appId")
        Dim client_secret As String = ConfigurationManager.AppSettings("clientSecret")
        Dim tenantId As String = ConfigurationManager.AppSettings("tenantId")


        Dim clientApp As IConfidentialClientApplication = ConfidentialClientApplicationBuilder.Create(appId).WithClientSecret(client_secret).WithTenantId(tenantId).Build()
        Dim scopes = New String() {"https://outlook.office365.com/.default"}
        Dim auth As AuthenticationResult = clientApp.AcquireTokenForClient(scopes).ExecuteAsync().Result


        Dim service As New ExchangeService()
        service.Url = New Uri("https://outlook.office365.com/EWS/Exchange.asmx")
        service.Credentials = New OAuthCredentials(auth.AccessToken)

        Dim direccion As String = "aplicaciones@empresa.example"
        service.ImpersonatedUserId = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, direccion)
        service.HttpHeaders.Add("X-AnchorMailbox", direccion)

        Dim ExchangeEmail As New EmailMessage(service)
        ExchangeEmail.Subject = "Hay plazas disponibles para el " + parking + " el día " + fecha
        ExchangeEmail.Body = New MessageBody(BodyType.HTML, "Debido a algunas canelaciones de reservas, volvemos a disponer de plazas en el " + parking + " el día " + fecha)
        ExchangeEmail.ToRecipients.Add("gestor1@empresa.example")
        ExchangeEmail.ToRecipients.Add("gestor2@empresa.example")
        If IsNothing(lista_correos) = False Then
            lista_correos.Clear()
        End If


        ExchangeEmail.BccRecipients.Add("cancelaciones@operador.example")

        ExchangeEmail.SendAndSaveCopy()


    End Sub

    ''' <summary>
    ''' Inserts one closure row on its own connection, because the caller still has a reader open on
    ''' the shared one. The reservation count at the moment of closing is stored as
    ''' ocupacion_para_cierre; forzoso defaults to 0, and the only call shown here uses that
    ''' default.
    ''' </summary>
    Protected Sub anadir_cierre_bd(parking As Integer, fecha As Date, ocupacion As Integer, Optional forzoso As Integer = 0)

        Dim myConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)
        myConnection.Open()
        Dim myCommand As New SqlCommand("INSERT INTO cierres_disponibilidad (parking, fecha, ocupacion_para_cierre, forzoso,fecha_creacion) VALUES (@parking, @fecha, @ocupacion,@forzoso,@fecha_creacion)", myConnection)
        myCommand.Parameters.AddWithValue("@parking", parking)
        myCommand.Parameters.AddWithValue("@fecha", fecha)
        myCommand.Parameters.AddWithValue("@ocupacion", ocupacion)
        myCommand.Parameters.AddWithValue("@forzoso", forzoso)
        ' Passed as a short-date string, so the stored creation value carries no time of day.
        myCommand.Parameters.AddWithValue("@fecha_creacion", Now.ToShortDateString)
        ' The Finally closes the connection even when the insert fails, and the exception still
        ' propagates to the caller.
        Try
            myCommand.ExecuteNonQuery()
        Finally
            myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the import step; it only delegates to leer_correo.
    ''' </summary>
    Protected Sub importar_reservas_nuevo()


        leer_correo()
    End Sub


    ''' <summary>
    ''' Reads up to 100 inbox items of the impersonated reservations mailbox and flattens each body
    ''' into a list of text-node strings. For messages from the first sender pattern with a
    ''' reservation subject, it reads fields by fixed position, inserts the reservation if its
    ''' localizador is new, and moves the mail to Deleted Items. Mails from the other listed senders
    ''' are moved to Deleted Items without being read.
    ''' </summary>
    Protected Sub leer_correo()

        Dim wtabla As DataTable

        wtabla = FormatDataTable()
        Dim elements As New List(Of String)

        Dim appId As String = ConfigurationManager.AppSettings("appId")
        Dim client_secret As String = ConfigurationManager.AppSettings("clientSecret")
        Dim tenantId As String = ConfigurationManager.AppSettings("tenantId")


        Dim clientApp As IConfidentialClientApplication = ConfidentialClientApplicationBuilder.Create(appId).WithClientSecret(client_secret).WithTenantId(tenantId).Build()
        Dim scopes = New String() {"https://outlook.office365.com/.default"}
        Dim auth As AuthenticationResult = clientApp.AcquireTokenForClient(scopes).ExecuteAsync().Result

        Dim service As New ExchangeService()
        service.Url = New Uri("https://outlook.office365.com/EWS/Exchange.asmx")
        service.Credentials = New OAuthCredentials(auth.AccessToken)

        service.ImpersonatedUserId = New ImpersonatedUserId(ConnectingIdType.SmtpAddress, "reservas@empresa.example")

        service.HttpHeaders.Add("X-AnchorMailbox", "reservas@empresa.example")

        ' Encontrar los Folders 
        Dim findFolderResults As FindFoldersResults = service.FindFolders(WellKnownFolderName.MsgFolderRoot, New FolderView(10))
        ' Only writes the display names of up to 10 root folders to the console; nothing later
        ' uses them.
        For Each folder As Folder In findFolderResults
            Console.WriteLine(String.Format("Folder: {0}", folder.DisplayName))
        Next

        Dim findResults As FindItemsResults(Of Item)

        Dim properties As PropertySet = New PropertySet(BasePropertySet.FirstClassProperties)
        properties.RequestedBodyType = BodyType.Text
        'paginacion
        Dim view As ItemView = New ItemView(100)
        ' The view fetches only id, subject and received time, and at most 100 items. Anything
        ' beyond the first 100 stays in the inbox until a later run.
        view.PropertySet = New PropertySet(BasePropertySet.IdOnly, ItemSchema.Subject, ItemSchema.DateTimeReceived)
        findResults = service.FindItems(WellKnownFolderName.Inbox, view)

        For Each item In findResults.Items

            'necesito el correo enviado y el cuerpo
            Dim reserva = New reserva()

            ' Loads the first-class properties, including Body, which the ID-only view did not
            ' fetch.
            item.Load()
            ' The list is reused across messages, so it must be cleared before each message's text
            ' nodes are added.
            elements.Clear()
            Dim myEmailSession = New EmailSession()

            myEmailSession.Body = item.Body.Text.Trim
            myEmailSession.Subject = item.Subject

            myEmailSession.DateTimeReceived = item.DateTimeReceived
            ' Assumes each inbox item is an EmailMessage; any other item type throws an
            ' InvalidCastException here and ends the whole run.
            myEmailSession.From = CType(item, EmailMessage).From.Address
            Dim doc As HtmlDocument = New HtmlDocument()
            doc.LoadHtml(myEmailSession.Body)

            Dim myDivs As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//div")
            ' SelectNodes returns Nothing when nothing matches, so the If substitutes an empty
            ' collection. Whitespace-only text nodes are added too, and they count toward the
            ' fixed positions read below.
            For Each node As HtmlNode In If(doc.DocumentNode.SelectNodes("//text()"), New HtmlNodeCollection(doc.DocumentNode))
                elements.Add(node.InnerText)
            Next

            ' Like uses * as "any characters" and, under the default binary comparison, is
            ' case-sensitive. This test is not lowercased, unlike the ElseIf below.
            If myEmailSession.From Like "*telpark*" Then
                If myEmailSession.Subject Like "*ancela*" Then
                    ' Takes the localizador from the subject by removing the prefix. For example,
                    ' "Cancelacion reserva ABC123" gives "ABC123"; if the subject has another
                    ' wording, the whole subject is kept.
                    reserva.localizador = Replace(myEmailSession.Subject, "Cancelacion reserva ", "")
                ElseIf myEmailSession.Subject Like "Telpark Reserva*" Then
                    Dim listado As List(Of String)
                    listado = tabla_telpark(elements)
                    ' Positions 5, 9, 11, 13, 17, 19 and 21 are fixed offsets in the raw text-node
                    ' list, so they depend on the exact layout of the mail template. A shorter
                    ' list throws ArgumentOutOfRangeException and ends the run.
                    reserva.telefono = elements(9)
                    reserva.matricula = elements(11)
                    reserva.localizador = elements(5)
                    ' DateTime.Parse uses the current culture, so day/month order in the mail must
                    ' match the machine's culture.
                    reserva.entrada = DateTime.Parse(elements(17))
                    reserva.salida = DateTime.Parse(elements(19))
                    reserva.importe = elements(21).Replace(" €", "")
                    ' An unrecognised parking name yields 0, and the reservation is still stored
                    ' with that id.
                    reserva.parking = buscar_idnombre_elparking(elements(13))
                    reserva.fecha_correo = myEmailSession.DateTimeReceived
                    reserva.empresa = "TelPark"
                    ' Skips the insert when the localizador already exists, so reprocessing a mail
                    ' does not duplicate the reservation.
                    If buscar_localizador(reserva.localizador) = "0" Then
                        anadir_reserva_bd(reserva)
                    End If

                    ' Runs whether or not the insert happened, so duplicates are also cleared from
                    ' the inbox. An exception earlier in this branch leaves the mail in place for
                    ' the next run.
                    item.Delete(DeleteMode.MoveToDeletedItems)
                End If
            ElseIf myEmailSession.From.ToLower Like "*elparking*" Or
         myEmailSession.From.ToLower Like "*parclick*" Or
        myEmailSession.From.ToLower Like "*parkapp*" Or
        myEmailSession.From.ToLower Like "*misparkings*" Or
        myEmailSession.From.ToLower Like "*wesmartpark*" Or
        myEmailSession.From.ToLower Like "*parkimeter*" Then
                ' ToLower makes these sender checks case-insensitive. Mail from any other sender
                ' stays in the inbox untouched.
                item.Delete(DeleteMode.MoveToDeletedItems)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Inserta la reserva en la tbla reservas de la Base de datos Parkingestion
    ''' </summary>
    ''' <param name="wreserva"></param>
    Protected Sub anadir_reserva_bd(wreserva As reserva)
        ' The reservation is stored with evento, facturado, cobrado, envio_cancelacion and lavado
        ' set to 0. lavado=0 is what makes comprobar_ocupacion count it against capacity.
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)

            connection.Open()

            Dim myCommand As SqlCommand

            myCommand = New SqlCommand("INSERT INTO reservas (empresa, parking, localizador, entrada, salida, evento, facturado, cobrado, fecha_correo, envio_cancelacion, lavado, matricula, cliente_telefono, importe_manual) VALUES (@empresa, @parking, @localizador, @entrada, @salida, 0, 0, 0, @fecha_correo, @envio_cancelacion, @lavado, @matricula, @cliente_telefono, @importe_manual)", connection)
            myCommand.Parameters.AddWithValue("@empresa", wreserva.empresa)
            myCommand.Parameters.AddWithValue("@parking", wreserva.parking)
            myCommand.Parameters.AddWithValue("@localizador", wreserva.localizador)
            myCommand.Parameters.AddWithValue("@entrada", wreserva.entrada)
            myCommand.Parameters.AddWithValue("@salida", wreserva.salida)
            myCommand.Parameters.AddWithValue("@fecha_correo", wreserva.fecha_correo)
            myCommand.Parameters.AddWithValue("@envio_cancelacion", 0)
            myCommand.Parameters.AddWithValue("@lavado", 0)
            myCommand.Parameters.AddWithValue("@matricula", wreserva.matricula)
            myCommand.Parameters.AddWithValue("@cliente_telefono", wreserva.telefono)
            myCommand.Parameters.AddWithValue("@importe_manual", wreserva.importe)
            myCommand.ExecuteNonQuery()

        End Using
    End Sub

    ''' <summary>
    ''' comprobar el parking de la reserva
    ''' </summary>
    ''' <param name="nombre"></param>
    ''' <returns></returns>
    Protected Function buscar_idnombre_elparking(nombre As String) As Integer

        Dim parking_id As Integer
        parking_id = 0

        Dim waux As String


        ' Upper-casing with the current culture lets the upper-case patterns match names in any
        ' case. A Nothing name would throw here.
        waux = nombre.ToUpper()

        ' Select Case True evaluates each Like in turn, so order matters. For example, "Parking
        ' Castellana" becomes "PARKING CASTELLANA", fails every earlier pattern, and first matches
        ' "*CASTE*", giving 25; any name containing "PAZ" stops at that Case before later patterns
        ' are tried.
        Select Case True
            Case waux Like "*AVANILLES*"
                parking_id = 5
            Case waux Like "*ENTAS*", waux Like "*ONDRES*"
                parking_id = 4
            Case waux Like "*ENCARR*"
                parking_id = 15
            Case waux Like "*ATINA*"
                parking_id = 7
            Case waux Like "*ULLA*"
                parking_id = 8
            Case waux Like "*RG*ELLES*"
                parking_id = 9
            Case waux Like "*ACIENDA*", waux Like "*EINA*"
                parking_id = 10
            Case waux Like "*OLINA*"
                parking_id = 11
            Case waux Like "*USERA*"
                parking_id = 12
            Case waux Like "*CALLAO*", waux Like "*ALLAO*"
                parking_id = 13
            Case waux Like "*UEVEDO*", waux Like "*URILL*"
                parking_id = 16
            Case waux Like "*ANTAND*"
                parking_id = 17
            Case waux Like "*AMBLA*"
                parking_id = 19
            Case waux Like "*ARMEN*"
                parking_id = 23
            Case waux Like "*ALASA*", waux Like "*VELARDE*"
                parking_id = 24
            Case waux Like "*PAZ*", waux Like "*CASTE*"
                parking_id = 25
            Case waux Like "*YALA*", waux Like "*ALAMANCA*"
                parking_id = 26
            Case waux Like "*JUAN*", waux Like "*ONDE*"
                parking_id = 27
            Case waux Like "*RIBA*", waux Like "*LAFOR*"
                parking_id = 28
            Case waux Like "*ETIRO*", waux Like "*MEDITERR*"
                parking_id = 29
            Case waux Like "*ARAL*EL*"
                parking_id = 30
            Case waux Like "*OGER DE FLOR*"
                parking_id = 31
            Case waux Like "*IRCUL*"
                parking_id = 32
            ' A * inside a fragment stands in for any run of characters, so "*R*NCIPE*" matches
            ' spellings with or without an accented letter in that position; the same holds for
            ' patterns such as "*JER*NIMA*".
            Case waux Like "*R*NCIPE*", waux Like "*CUESTA*"
                parking_id = 35
            Case waux Like "*MBAJADO*"
                parking_id = 38
            Case waux Like "*ONDA DE*"
                parking_id = 39
            Case waux Like "*OSPITAL*PASCUAL*"
                parking_id = 45
            Case waux Like "*MILCAR*", waux Like "*MARAGALL*"
                parking_id = 46
            Case waux Like "*ARTURO*"
                parking_id = 47
            Case waux Like "*AGASTA*", waux Like "*SILVELA*"
                parking_id = 48
            Case waux Like "*EDRO D*"
                parking_id = 49
            Case waux Like "*IUDAD*BARCELONA*"
                parking_id = 50
            Case waux Like "*IBIZA*"
                parking_id = 51
            Case waux Like "*CLINIC*"
                parking_id = 52
            Case waux Like "*TRAVESSERA*GRACIA*"
                parking_id = 53
            Case waux Like "*LORETO*"
                parking_id = 54
            Case waux Like "*VILLARROEL*"
                parking_id = 55
            Case waux Like "*CORTS CATALANES*"
                parking_id = 56
            Case waux Like "*ZORITA*"
                parking_id = 57
            Case waux Like "*MATADERO*"
                parking_id = 58
            Case waux Like "*ALBUFERA*"
                parking_id = 60
            Case waux Like "*HOYOS 132*"
                parking_id = 62
            Case waux Like "*VILA DE GR*"
                parking_id = 63
            Case waux Like "*GUADALAJARA*"
                parking_id = 64
            Case waux Like "*SANTA ROSA*"
                parking_id = 65
            Case waux Like "*RICARDOS 136*"
                parking_id = 68
            Case waux Like "*SANT PAU*", waux Like "*PADILLA*"
                parking_id = 69
            Case waux Like "*VITAL AZA*", waux Like "*FERRARI*"
                parking_id = 70
            Case waux Like "*SAN ENRIQUE*"
                parking_id = 73
            Case waux Like "*RAMBLA NOVA*", waux Like "*TARRAGONA CENTRO*"
                parking_id = 74
            Case waux Like "*JER*NIMA*", waux Like "*LLORENTE*"
                parking_id = 75
            Case waux Like "*SANT CUGAT*"
                parking_id = 77
            Case waux Like "*SEBASTI*N CENTRO*", waux Like "*BIZKAIA*"
                parking_id = 78
            Case waux Like "*DIEGO DE LE*N*", waux Like "*PARDI*AS*"
                parking_id = 79
            Case waux Like "*FAMILIA*ROSELL*", waux Like "*FAMILIA*ROSSELL*"
                parking_id = 86
            Case waux Like "*PLA*A DE SANTS*", waux Like "*ALMER*A*"
                parking_id = 90
            Case waux Like "*EQUADOR*"
                parking_id = 91
            Case waux Like "*LAVAPI*S*", waux Like "*AMPARO*"
                parking_id = 92
            Case waux Like "*SANT ISIDRE*"
                parking_id = 93
            Case waux Like "*ARAG*78*", waux Like "*CALABRIA*"
                parking_id = 94
            Case waux Like "*ARAG*20*", waux Like "*ENTEN*A*"
                parking_id = 95
            Case waux Like "*ACACIAS*", waux Like "*PIR*MIDES*"
                parking_id = 96
            Case waux Like "*CUBOS*", waux Like "*HEROS*"
                parking_id = 97
            Case waux Like "*SARRI*CORT*"
                parking_id = 98
            Case waux Like "*TARRACO*", waux Like "*PRAT DE LA RIBA*"
                parking_id = 99
            Case waux Like "*CLARET*"
                parking_id = 100
            Case waux Like "*SEGOVIA CENTRO*"
                parking_id = 101
            Case waux Like "*BURJASSOT*", waux Like "*MESTALLA*"
                parking_id = 102
            Case waux Like "*SANL*CAR*"
                parking_id = 103
            Case waux Like "*MIL*LENARI*"
                parking_id = 104
            Case waux Like "*VENEZUELA*", waux Like "*PIZARRO*"
                parking_id = 105
            Case waux Like "*PESMO*", waux Like "*GARA*"
                parking_id = 106
            Case waux Like "*VALLADOLID CENTRO*", waux Like "*DOCTRINOS*"
                parking_id = 107
            Case waux Like "*MERCEDES 53*", waux Like "*CASTRILLO*"
                parking_id = 108
            Case waux Like "*CASERO*"
                parking_id = 109
            Case waux Like "*VALLPARAD*S*", waux Like "*COLOM*"
                parking_id = 110
            Case waux Like "*SARDENYA*MART*"
                parking_id = 111
            Case waux Like "*TETU*N*"
                parking_id = 112
            Case waux Like "*VILLAMART*N*", waux Like "*MONTA*AS*"
                parking_id = 113
            Case waux Like "*BUENOS AIRES*"
                parking_id = 115
            Case waux Like "*BELL*LLOC*"
                parking_id = 116
        End Select


        Return parking_id

    End Function


    ''' <summary>
    ''' Compruebas si el localizado ya esta en la tabla reservas 
    ''' </summary>
    ''' <param name="localizador"></param>
    ''' <returns></returns>
    Protected Function buscar_localizador(localizador As String) As String
        ' Assigning to the function name sets the return value, so "0" is returned when the query
        ' yields no rows.
        buscar_localizador = "0"
        Dim myCommand As SqlCommand
        Dim dr_line As SqlDataReader
        Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("ParkingestionConnectionString").ConnectionString)

            connection.Open()
            myCommand = New SqlCommand("SELECT * FROM reservas where localizador = @localizador", connection)
            myCommand.Parameters.AddWithValue("@localizador", localizador)
            dr_line = myCommand.ExecuteReader

            ' Any row at all turns the result into "1"; the column values are never read.
            Do While dr_line.Read
                buscar_localizador = "1"
            Loop
            ' Closed before the Using disposes the connection.
            dr_line.Close()

        End Using

    End Function

    ''' <summary>
    ''' Builds an empty table of ten string columns whose names are the ones tabla writes into, in
    ''' the same order.
    ''' </summary>
    Protected Function FormatDataTable() As DataTable

        Dim tabla As New DataTable

        tabla.Columns.Add("Nombre", Type.GetType("System.String"))
        tabla.Columns.Add("Telefono", Type.GetType("System.String"))
        tabla.Columns.Add("Entrada", Type.GetType("System.String"))
        tabla.Columns.Add("Salida", Type.GetType("System.String"))
        tabla.Columns.Add("Identificador", Type.GetType("System.String"))
        tabla.Columns.Add("Matricula", Type.GetType("System.String"))
        tabla.Columns.Add("Precio", Type.GetType("System.String"))
        tabla.Columns.Add("Columna8", Type.GetType("System.String"))
        tabla.Columns.Add("Columna9", Type.GetType("System.String"))
        tabla.Columns.Add("Columna10", Type.GetType("System.String"))

        Return tabla

    End Function

    ''' <summary>
    ''' Las celdas de la tabla de una reserva de TelPark: el texto de cada nodo, sin espacios y sin los vacíos
    ''' </summary>
    Protected Function tabla_telpark(elementos As List(Of String)) As List(Of String)
        ' Returns a new list and leaves the input untouched. For example, {" ", "ABC ", ""}
        ' becomes {"ABC"}.
        Dim listado As New List(Of String)
        For Each elemento In elementos
            ' Microsoft.VisualBasic Trim returns "" for Nothing, so Nothing entries are dropped
            ' along with blank ones.
            If Trim(elemento) <> "" Then
                listado.Add(Trim(elemento))
            End If
        Next
        Return listado
    End Function

    ''' <summary>
    ''' Parses an HTML body and adds one row to wtabla for each div element. Each row takes trimmed
    ''' text from fixed positions among that div's p elements.
    ''' </summary>
    Protected Sub tabla(html As String, wtabla As DataTable)

        Dim texto As String = ""
        Dim doc As HtmlDocument = New HtmlDocument()
        doc.LoadHtml(html)
        Dim myDivs As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//div")


        For Each node As HtmlNode In If(doc.DocumentNode.SelectNodes("//text()"), New HtmlNodeCollection(doc.DocumentNode))
            texto = texto + vbCrLf + node.InnerText
        Next

        Dim divs As HtmlNodeCollection

        ' Leaves the table unchanged when the HTML contains no div.
        If Not myDivs Is Nothing AndAlso myDivs.Count > 0 Then 'quits when there are no divs in there.
            ' "//div" is an absolute XPath, so it selects every div in the document, not just
            ' those inside the first one. Nested divs each produce their own row.
            divs = myDivs(0).SelectNodes("//div")

            If Not divs Is Nothing Then

                Console.WriteLine("filas: " & divs.Count)
                For Each div As HtmlNode In divs

                    Dim row As DataRow = wtabla.NewRow

                    ' Relative ".//p" indexes count p elements inside this div in document order.
                    ' A div with no p makes SelectNodes return Nothing, and one with fewer than 18
                    ' throws on indexing.
                    row("Nombre") = Trim(div.SelectNodes(".//p")(7).InnerText)
                    row("Telefono") = Trim(div.SelectNodes(".//p")(9).InnerText)
                    row("Entrada") = Trim(div.SelectNodes(".//p")(11).InnerText)
                    row("Salida") = Trim(div.SelectNodes(".//p")(11).InnerText)
                    row("Identificador") = Trim(div.SelectNodes(".//p")(13).InnerText)
                    row("Matricula") = Trim(div.SelectNodes(".//p")(15).InnerText)
                    row("Precio") = Trim(div.SelectNodes(".//p")(17).InnerText)
                    row("Columna8") = Trim(div.SelectNodes(".//p")(3).InnerText)
                    row("Columna9") = Trim(div.SelectNodes(".//p")(4).InnerText)
                    row("Columna10") = Trim(div.SelectNodes(".//p")(6).InnerText)


                    ' The row becomes part of the table only once it is added here; NewRow alone
                    ' does not attach it.
                    wtabla.Rows.Add(row)
                Next

            End If

        End If




    End Sub


End Class

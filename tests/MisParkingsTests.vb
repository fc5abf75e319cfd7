Imports System.Configuration
Imports MySqlConnector

''' <summary>
''' La sincronización con MisParkings: de la base MySQL parkapp a las reservas de Parkingestion.
''' </summary>
Public Class MisParkingsTests

    ''' <summary>
    ''' Opens a new connection from the "misparkings" connection string for each statement; unlike
    ''' Consultar, Nothing values are not converted to DBNull.
    ''' </summary>
    Private Sub MySql(sql As String, ParamArray valores() As Object)
        Using conexion As New MySqlConnection(ConfigurationManager.ConnectionStrings("misparkings").ConnectionString)
            conexion.Open()
            Dim comando As New MySqlCommand(sql, conexion)
            For i = 0 To valores.Length - 1
                comando.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            comando.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub las_reservas_pagadas_despues_de_la_fecha_se_importan_una_vez_y_sus_cancelaciones_las_anulan()
        ' Clears the parkapp source tables so only the bookings below exist.
        For Each tabla In {"bookings", "bookings_credentials", "parkings", "customers", "users", "booking_cancellations"}
            MySql("DELETE FROM parkapp." & tabla)
        Next
        Vaciar("reservas", "parking")
        ' Target parking 20 for the imported bookings.
        Consultar("INSERT INTO parking (idparking, nombre, imasdtres_id) VALUES (20, @p0, 488)", "Parking MisParkings")
        MySql("INSERT INTO parkapp.parkings (id, name) VALUES (1002, @p0)", "Parking 1002")
        MySql("INSERT INTO parkapp.users (id, name, email) VALUES (1, @p0, @p1)", "Luis", "luis@example.com")
        MySql("INSERT INTO parkapp.customers (id, id_user, surname) VALUES (1, 1, @p0)", "García")
        ' VB literals are month/day: MP-1 was bought on 10 Dec 2026 and MP-2 on 11 Dec 2026, after
        ' the 1 Dec 2026 cutoff, while MP-ANTIGUA was bought on 1 Nov 2026, before it, and is
        ' expected to be skipped.
        For Each b In {New Object() {1, "MP-1", #7/1/2027 8:00#, #12/10/2026 10:00#}, New Object() {2, "MP-ANTIGUA", #7/1/2027 8:00#, #11/1/2026 10:00#}, New Object() {3, "MP-2", #1/15/2027 8:00#, #12/11/2026 9:00#}}
            ' end_datetime is start plus one day, and purchase and creation share the same
            ' timestamp.
            MySql("INSERT INTO parkapp.bookings (id, reference, id_parking, id_customer, id_payment_method, id_booking_state, start_datetime, end_datetime, final_price, purchase_datetime, creation_datetime, phone_contact, observations) " &
                  "VALUES (@p0, @p1, 1002, 1, 1, 2, @p2, DATE_ADD(@p2, INTERVAL 1 DAY), 20.00, @p3, @p3, @p4, @p5)", b(0), b(1), b(2), b(3), "600111222", "")
            MySql("INSERT INTO parkapp.bookings_credentials (id_booking, number) VALUES (@p0, @p1)", b(0), "1111AAA")
        Next
        ' Cancels MP-2 after its purchase, so anular_reservas_misparkings should mark it anulada.
        MySql("INSERT INTO parkapp.booking_cancellations (id_booking, cancellation_datetime) VALUES (3, @p0)", #12/12/2026#)

        importar_reservas_misparkings(#12/1/2026#)
        importar_reservas_misparkings(#12/1/2026#)
        anular_reservas_misparkings(#12/1/2026#)

        ' Entrada is shifted from start_datetime: 8:00 becomes 10:00 for the July date and 9:00
        ' for the January date.
        Assert.Equal({"MP-1 20 01/07/2027 10:00:00 0", "MP-2 20 15/01/2027 9:00:00 1"},
                     Consultar("SELECT * FROM reservas WHERE empresa = @p0 ORDER BY localizador", "MisParkings").Rows.Cast(Of DataRow).
                     Select(Function(f) String.Join(" ", {f("localizador"), f("parking"), f("entrada"), f("anulada")})))
        ' The latest purchase time among the imported bookings (MP-2), expected with no hour
        ' shift.
        Assert.Equal(#12/11/2026 9:00#, buscar_fecha_ultima_misparkings())
    End Sub

    <Fact>
    Public Sub las_cifras_del_dia_de_3access_se_leen_sin_error()
        MySql("INSERT INTO 3access.payment (pa_amount, pa_dateTime) VALUES (12.50, NOW())")
        ' Includes a NULL credential so the import must read it without failing.
        MySql("INSERT INTO 3access.presentCredential (pc_cr_id) VALUES (NULL), (7)")
        ' No assertion: the test only checks that the call runs without an exception.
        importar_reservas_misparkings()
    End Sub
End Class

' Stand-in for Microsoft SQL Server for the program's tests and runs: a TDS 7.4 server on 127.0.0.1:1433 executing on PostgreSQL.
' This part is one client connection: TDS packets, PRELOGIN (no encryption), LOGIN7, SQL batches, sp_executesql RPCs
' and attention, answered with the TDS tokens Microsoft.Data.SqlClient reads.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Public Class Sesion
    Private ReadOnly cliente As TcpClient
    Private ReadOnly red As NetworkStream
    Private tamPaquete As Integer = 4096
    Private ej As Ejecutor
    Private Shared ReadOnly Intercalacion As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Base1900 As New DateTime(1900, 1, 1)

    Public Sub New(c As TcpClient)
        cliente = c
        red = c.GetStream()
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo As Byte
                Dim datos = LeerMensaje(tipo)
                If datos Is Nothing Then Exit Do
                Select Case tipo
                    Case &H12 : Enviar(PreLogin())
                    Case &H10 : Enviar(Login(datos))
                    Case 1 : Enviar(Lote(Encoding.Unicode.GetString(datos, CInt(BitConverter.ToUInt32(datos, 0)), datos.Length - CInt(BitConverter.ToUInt32(datos, 0))), Nothing))
                    Case 3 : Enviar(Rpc(datos))
                    ' The attention is answered at once with a DONE carrying the attention flag,
                    ' and nothing is cancelled: each batch has already run to its end on this
                    ' thread before the next message is read. SQL Server instead stops the request
                    ' that is running.
                    Case 6 : Enviar(Done(&HFD, &H20, 0, 0))
                    Case Else : Exit Do
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("TDS: " & ex.ToString())
        Finally
            If ej IsNot Nothing Then ej.Dispose()
            cliente.Close()
        End Try
    End Sub

    ' A client message: its packets' payloads up to the one with End Of Message; Nothing when the client is gone.
    Private Function LeerMensaje(ByRef tipo As Byte) As Byte()
        Dim todo As New MemoryStream
        Do
            Dim cab = Leer(8)
            If cab Is Nothing Then Return Nothing
            tipo = cab(0)
            Dim cuerpo = Leer((CInt(cab(2)) << 8 Or cab(3)) - 8)
            If cuerpo Is Nothing Then Return Nothing
            todo.Write(cuerpo, 0, cuerpo.Length)
            If (cab(1) And 1) = 1 Then Return todo.ToArray()
        Loop
    End Function

    Private Function Leer(n As Integer) As Byte()
        Dim b(n - 1) As Byte, hecho = 0
        While hecho < n
            Dim k = red.Read(b, hecho, n - hecho)
            If k <= 0 Then Return Nothing
            hecho += k
        End While
        Return b
    End Function

    ' Sends a response as tabular-result packets no larger than the negotiated packet size.
    Private Sub Enviar(datos As Byte())
        Dim carga = tamPaquete - 8, pos = 0, id = 1
        Do
            Dim n = Math.Min(carga, datos.Length - pos)
            Dim ultimo = pos + n >= datos.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(ultimo, 1, 0) : p(2) = (n + 8) >> 8 : p(3) = (n + 8) And &HFF : p(6) = id And &HFF
            Array.Copy(datos, pos, p, 8, n)
            red.Write(p, 0, p.Length)
            pos += n : id += 1
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Function PreLogin() As Byte()
        ' VERSION 16.0.1000, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS off
        Dim opciones = {New Byte() {0, 16, 0, 3, &HE8, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3, 0, 0, 0, 0}, New Byte() {4, 0}}
        Dim m As New MemoryStream, datos As New MemoryStream, desplaza = opciones.Length * 5 + 1
        For Each o In opciones
            m.WriteByte(o(0))
            m.WriteByte((desplaza + datos.Length) >> 8) : m.WriteByte((desplaza + datos.Length) And &HFF)
            m.WriteByte(0) : m.WriteByte(o.Length - 1)
            datos.Write(o, 1, o.Length - 1)
        Next
        m.WriteByte(&HFF)
        datos.WriteTo(m)
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' Only the database name is used and the user name is just printed; the password is never read
    ''' and the user is never checked. SQL Server checks the credentials and can refuse the login.
    ''' </summary>
    Private Function Login(d As Byte()) As Byte()
        Dim campo = Function(off As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, off), BitConverter.ToUInt16(d, off + 2) * 2)
        Dim bd = campo(68)
        ' An empty database name falls back to master, whereas SQL Server uses the login's default
        ' database.
        If bd = "" Then bd = "master"
        Dim pedido = BitConverter.ToInt32(d, 8)
        Console.WriteLine("TDS login: user " & campo(40) & ", database " & bd)
        ej = New Ejecutor(bd)
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        Cambio(w, 1, Cadena(bd), Cadena("master"))
        Cambio(w, 7, {CByte(5)}.Concat(Intercalacion).ToArray(), {0})
        Cambio(w, 2, Cadena("Español"), Cadena(""))
        Dim ack As New MemoryStream, a As New BinaryWriter(ack)
        a.Write(CByte(1)) : a.Write(New Byte() {&H74, 0, 0, 4}) : a.Write(Cadena("Microsoft SQL Server")) : a.Write(New Byte() {16, 0, 3, &HE8})
        w.Write(CByte(&HAD)) : w.Write(CUShort(ack.Length)) : w.Write(ack.ToArray())
        If pedido >= 512 AndAlso pedido <= 32767 Then tamPaquete = pedido
        Cambio(w, 4, Cadena(tamPaquete.ToString()), Cadena("4096"))
        w.Write(Done(&HFD, 0, 0, 0))
        Return m.ToArray()
    End Function

    ' B_VARCHAR: length in characters (1 byte) and UCS-2 text.
    Private Shared Function Cadena(s As String) As Byte()
        Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Shared Sub Cambio(w As BinaryWriter, tipo As Byte, nuevo As Byte(), viejo As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(1 + nuevo.Length + viejo.Length)) : w.Write(tipo) : w.Write(nuevo) : w.Write(viejo)
    End Sub

    Private Shared Function Done(token As Byte, estado As Integer, comando As Integer, cuenta As Long) As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        w.Write(token) : w.Write(CUShort(estado)) : w.Write(CUShort(comando)) : w.Write(cuenta)
        Return m.ToArray()
    End Function

    ' sp_executesql: @stmt, @params (declarations; the values carry their own types), then the parameters.
    Private Function Rpc(d As Byte()) As Byte()
        Dim p = CInt(BitConverter.ToUInt32(d, 0))
        Dim largo = BitConverter.ToUInt16(d, p) : p += 2
        Dim nombre As String
        If largo = &HFFFF Then
            nombre = If(BitConverter.ToUInt16(d, p) = 10, "sp_executesql", "proc " & BitConverter.ToUInt16(d, p)) : p += 2
        Else
            nombre = Encoding.Unicode.GetString(d, p, largo * 2) : p += largo * 2
        End If
        p += 2
        Dim sql As String = Nothing, ps As New List(Of NpgsqlParameter), orden = 0
        While p < d.Length AndAlso d(p) <> &H80 AndAlso d(p) <> &HFF
            Dim nom = Encoding.Unicode.GetString(d, p + 1, d(p) * 2) : p += 1 + d(p) * 2 + 1
            Dim tipo As NpgsqlDbType
            Dim dato = Valor(d, p, tipo)
            If orden = 0 OrElse nom.Equals("@stmt", StringComparison.OrdinalIgnoreCase) Then
                sql = dato
            ElseIf orden > 1 AndAlso Not nom.Equals("@params", StringComparison.OrdinalIgnoreCase) Then
                ps.Add(New NpgsqlParameter(nom.TrimStart("@"c), tipo) With {.Value = dato})
            End If
            orden += 1
        End While
        ' A call to any other procedure is not run and gets error 50000 back, while SQL Server
        ' runs stored procedures. Any name ending in sp_executesql, such as one with a schema
        ' prefix, is taken as sp_executesql.
        If Not nombre.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return Lote(Nothing, ps, "Procedimiento no soportado por el sustituto de SQL Server: " & nombre)
        End If
        Return Lote(sql, ps)
    End Function

    ' Runs a batch (ps Nothing) or an RPC's statement and writes its results, counts, errors and final DONE.
    Private Function Lote(sql As String, ps As List(Of NpgsqlParameter), Optional fallo As String = Nothing) As Byte()
        Dim rpc = ps IsNot Nothing
        Dim res As New List(Of Resultado)
        If sql IsNot Nothing Then
            Try
                ej.Ejecutar(sql, If(ps, New List(Of NpgsqlParameter)), res)
            Catch ex As Exception
                Dim pg = TryCast(ex, PostgresException)
                fallo = If(pg Is Nothing, ex.Message, pg.MessageText)
                Console.Error.WriteLine("TDS error: " & If(pg Is Nothing, ex.ToString(), pg.SqlState & " " & fallo) & vbLf & "  in: " & sql)
            End Try
        End If
        Dim m As New MemoryStream, w As New BinaryWriter(m), ultimoDone = -1
        For Each r In res
            If r.Nombres IsNot Nothing Then Tabla(w, r)
            w.Flush() : ultimoDone = m.Position
            w.Write(Done(If(rpc, &HFF, &HFD), 1 Or If(r.Comando <> 0, &H10, 0), r.Comando, r.Cuenta))
        Next
        If fallo IsNot Nothing Then
            Dim e As New MemoryStream, x As New BinaryWriter(e)
            x.Write(50000) : x.Write(CByte(1)) : x.Write(CByte(16))
            x.Write(CUShort(fallo.Length)) : x.Write(Encoding.Unicode.GetBytes(fallo))
            x.Write(Cadena("127.0.0.1")) : x.Write(Cadena("")) : x.Write(1)
            w.Write(CByte(&HAA)) : w.Write(CUShort(e.Length)) : w.Write(e.ToArray())
        End If
        If rpc Then
            w.Write(CByte(&H79)) : w.Write(If(fallo Is Nothing, 0, 1))
            w.Write(Done(&HFE, If(fallo Is Nothing, 0, 2), 0, 0))
        ElseIf fallo IsNot Nothing OrElse ultimoDone < 0 Then
            w.Write(Done(&HFD, If(fallo Is Nothing, 0, 2), 0, 0))
        Else
            w.Flush() : m.GetBuffer()(ultimoDone + 1) = m.GetBuffer()(ultimoDone + 1) And Not 1 ' last DONE: no DONE_MORE
        End If
        w.Flush()
        Return m.ToArray()
    End Function

    ' COLMETADATA and ROW tokens of one result set.
    Private Shared Sub Tabla(w As BinaryWriter, r As Resultado)
        Dim n = r.Nombres.Length
        Dim largos(n - 1) As Boolean ' nvarchar(max) when a value exceeds 4000 characters
        For i = 0 To n - 1
            For Each f In r.Filas
                If r.Tipos(i) = TipoColumna.Texto AndAlso Not IsDBNull(f(i)) AndAlso f(i).Length > 4000 Then largos(i) = True
            Next
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            ' Each column is declared nullable with user type 0: text as nvarchar of 8000 bytes or
            ' max in the fixed collation, and decimals with precision 38. SQL Server reports each
            ' column's declared type, length, precision and nullability.
            w.Write(0) : w.Write(CUShort(1))
            Select Case r.Tipos(i)
                Case TipoColumna.Int : w.Write(New Byte() {&H26, 4})
                Case TipoColumna.BigInt : w.Write(New Byte() {&H26, 8})
                Case TipoColumna.Float : w.Write(New Byte() {&H6D, 8})
                Case TipoColumna.Bit : w.Write(New Byte() {&H68, 1})
                Case TipoColumna.FechaHora : w.Write(New Byte() {&H6F, 8})
                Case TipoColumna.Fecha : w.Write(CByte(&H28))
                Case TipoColumna.Decimal : w.Write(New Byte() {&H6A, 17, 38, CByte(r.Escalas(i))})
                Case Else : w.Write(CByte(&HE7)) : w.Write(If(largos(i), CUShort(&HFFFF), CUShort(8000))) : w.Write(Intercalacion)
            End Select
            w.Write(Cadena(r.Nombres(i)))
        Next
        For Each f In r.Filas
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = f(i), nulo = IsDBNull(v)
                Select Case r.Tipos(i)
                    Case TipoColumna.Int : If nulo Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CInt(v))
                    Case TipoColumna.BigInt : If nulo Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(v))
                    Case TipoColumna.Float : If nulo Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CDbl(v))
                    Case TipoColumna.Bit : If nulo Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(v, 1, 0)))
                    Case TipoColumna.FechaHora
                        If nulo Then
                            w.Write(CByte(0))
                        Else
                            Dim t = CLng(Math.Round(CDate(v).TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)), dias = (CDate(v).Date - Base1900).Days
                            If t >= 300L * 86400 Then t = 0 : dias += 1
                            w.Write(CByte(8)) : w.Write(dias) : w.Write(CUInt(t))
                        End If
                    Case TipoColumna.Fecha
                        If nulo Then w.Write(CByte(0)) Else w.Write(CByte(3)) : w.Write(BitConverter.GetBytes((CDate(v).Date - DateTime.MinValue).Days), 0, 3)
                    Case TipoColumna.Decimal
                        If nulo Then
                            w.Write(CByte(0))
                        Else
                            Dim b = Decimal.GetBits(v), escala = (b(3) >> 16) And &HFF
                            Dim mag = (New BigInteger(CUInt(b(2))) << 64) + (New BigInteger(CUInt(b(1))) << 32) + New BigInteger(CUInt(b(0)))
                            mag *= BigInteger.Pow(10, r.Escalas(i) - escala)
                            Dim bytes(15) As Byte, crudo = mag.ToByteArray()
                            Array.Copy(crudo, bytes, Math.Min(16, crudo.Length))
                            w.Write(CByte(17)) : w.Write(CByte(If(b(3) < 0, 0, 1))) : w.Write(bytes)
                        End If
                    Case Else
                        If largos(i) Then
                            If nulo Then
                                w.Write(ULong.MaxValue)
                            Else
                                Dim b = Encoding.Unicode.GetBytes(CStr(v))
                                w.Write(CULng(b.Length))
                                If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                                w.Write(0)
                            End If
                        ElseIf nulo Then
                            w.Write(CUShort(&HFFFF))
                        Else
                            Dim b = Encoding.Unicode.GetBytes(CStr(v))
                            w.Write(CUShort(b.Length)) : w.Write(b)
                        End If
                End Select
            Next
        Next
    End Sub

    ' A 3-byte little-endian day count (DATEN, DATETIME2N).
    Private Shared Function Tres(d As Byte(), i As Integer) As Integer
        Return d(i) Or CInt(d(i + 1)) << 8 Or CInt(d(i + 2)) << 16
    End Function

    ' One RPC parameter value (TYPE_INFO then value) at p; tipo gets how PostgreSQL should take it.
    Private Shared Function Valor(d As Byte(), ByRef p As Integer, ByRef tipo As NpgsqlDbType) As Object
        Dim t = d(p) : p += 1
        Select Case t
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR: sent untyped, PostgreSQL converts by context
                tipo = NpgsqlDbType.Unknown
                Dim max = BitConverter.ToUInt16(d, p) : p += 2 + 5
                Dim b As New MemoryStream
                If max = &HFFFF Then
                    Dim total = BitConverter.ToUInt64(d, p) : p += 8
                    If total = ULong.MaxValue Then Return DBNull.Value
                    Do
                        Dim trozo = CInt(BitConverter.ToUInt32(d, p)) : p += 4
                        If trozo = 0 Then Exit Do
                        b.Write(d, p, trozo) : p += trozo
                    Loop
                Else
                    Dim n = BitConverter.ToUInt16(d, p) : p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    b.Write(d, p, n) : p += n
                End If
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(b.ToArray())
            Case &H28 ' DATEN
                tipo = NpgsqlDbType.Date
                Dim n = d(p) : p += 1 + n
                If n = 0 Then Return DBNull.Value
                Return DateTime.MinValue.AddDays(Tres(d, p - 3))
            Case &H2A ' DATETIME2N
                tipo = NpgsqlDbType.Timestamp
                Dim escala = d(p), n = d(p + 1) : p += 2 + n
                If n = 0 Then Return DBNull.Value
                Dim hora As Long = 0
                For k = n - 4 To 0 Step -1
                    hora = hora << 8 Or d(p - n + k)
                Next
                Return DateTime.MinValue.AddDays(Tres(d, p - 3)).AddTicks(hora * CLng(10 ^ (7 - escala)))
        End Select
        Dim largo = d(p), escalaDec = 0
        If t = &H6A OrElse t = &H6C Then escalaDec = d(p + 2) : p += 2
        p += 1
        Dim v = d(p) : p += 1 + v
        Dim i = p - v
        Select Case t
            Case &H26 : tipo = If(largo = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
            Case &H68 : tipo = NpgsqlDbType.Boolean
            Case &H6D : tipo = If(largo = 4, NpgsqlDbType.Real, NpgsqlDbType.Double)
            Case &H6A, &H6C, &H6E : tipo = NpgsqlDbType.Numeric
            Case &H6F : tipo = NpgsqlDbType.Timestamp
            ' Other parameter types, such as binary or uniqueidentifier values, throw here;
            ' Atender then logs the exception and closes the connection. SQL Server accepts those
            ' types.
            Case Else : Throw New NotSupportedException("Tipo TDS de parámetro no soportado: 0x" & t.ToString("X2"))
        End Select
        If v = 0 Then Return DBNull.Value
        Select Case t
            Case &H26
                Select Case v
                    Case 1 : Return CInt(d(i))
                    Case 2 : Return CInt(BitConverter.ToInt16(d, i))
                    Case 4 : Return BitConverter.ToInt32(d, i)
                    Case Else : Return BitConverter.ToInt64(d, i)
                End Select
            Case &H68 : Return d(i) <> 0
            Case &H6D : Return If(v = 4, CObj(BitConverter.ToSingle(d, i)), BitConverter.ToDouble(d, i))
            Case &H6A, &H6C
                Dim mag = New BigInteger(d.Skip(i + 1).Take(v - 1).Concat({CByte(0)}).ToArray())
                Dim r = CDec(mag) / CDec(BigInteger.Pow(10, escalaDec))
                Return If(d(i) = 0, -r, r)
            Case &H6E
                Return If(v = 4, BitConverter.ToInt32(d, i), CLng(BitConverter.ToInt32(d, i)) << 32 Or BitConverter.ToUInt32(d, i + 4)) / 10000D
            Case Else ' DATETIMN: days since 1900 and 1/300 s, or smalldatetime: days and minutes
                If v = 4 Then Return Base1900.AddDays(BitConverter.ToUInt16(d, i)).AddMinutes(BitConverter.ToUInt16(d, i + 2))
                Return Base1900.AddDays(BitConverter.ToInt32(d, i)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(d, i + 4) * TimeSpan.TicksPerSecond / 300.0)))
        End Select
    End Function
End Class

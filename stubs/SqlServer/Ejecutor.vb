' Stand-in for Microsoft SQL Server for the program's tests and runs: a TDS 7.4 server on 127.0.0.1:1433 executing on PostgreSQL.
' This part runs T-SQL batches on PostgreSQL (one database per SQL Server database, lower-case), translating
' just the T-SQL the program and its schemas use.
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Npgsql

Public Enum TipoColumna
    Int
    BigInt
    [Decimal]
    Float
    Texto
    FechaHora
    Fecha
    Bit
End Enum

' One statement's outcome: a result set (Nombres not Nothing) and/or a row count for DONE.
Public Class Resultado
    Public Nombres As String(), Tipos As TipoColumna(), Escalas As Integer()
    Public Filas As New List(Of Object())
    Public Cuenta As Long
    Public Comando As Integer ' TDS CurCmd: &HC1 SELECT, &HC3 INSERT, &HC4 DELETE, &HC5 UPDATE, 0 other (no count)
End Class

Public Class Ejecutor
    Implements IDisposable
    Private Const Opciones As RegexOptions = RegexOptions.IgnoreCase
    Private Shared ReadOnly Creadas As New ConcurrentDictionary(Of String, Boolean)
    Private ReadOnly conexiones As New Dictionary(Of String, NpgsqlConnection)
    Public BaseDatos As String

    Public Sub New(bd As String)
        BaseDatos = bd.ToLowerInvariant()
    End Sub

    Shared Function Cadena(bd As String) As String
        Dim b As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("PG_CONNECTION"),
            "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres"))
        b.Database = bd
        b.Options = "-c DateStyle=ISO,DMY"
        b.Pooling = False
        Return b.ConnectionString
    End Function

    ' Creates the PostgreSQL database if missing (recrear: drops it first).
    Shared Sub Asegurar(bd As String, Optional recrear As Boolean = False)
        If Not Regex.IsMatch(bd, "^\w+$") Then Throw New Exception("Nombre de base de datos no válido: " & bd)
        If Not recrear AndAlso Creadas.ContainsKey(bd) Then Return
        Using c As New NpgsqlConnection(Cadena("postgres"))
            c.Open()
            If recrear Then Call New NpgsqlCommand("DROP DATABASE IF EXISTS """ & bd & """ WITH (FORCE)", c).ExecuteNonQuery()
            Dim q As New NpgsqlCommand("SELECT count(*) FROM pg_database WHERE datname = @n", c)
            q.Parameters.AddWithValue("n", bd)
            If CLng(q.ExecuteScalar()) = 0 Then
                Try
                    Call New NpgsqlCommand("CREATE DATABASE """ & bd & """", c).ExecuteNonQuery()
                Catch ex As PostgresException When ex.SqlState = "42P04" OrElse ex.SqlState = "23505"
                End Try
            End If
        End Using
        Creadas(bd) = True
    End Sub

    ' The session's PostgreSQL connection to bd (no pooling: a reloaded database leaves no stale connections behind).
    Private Function Conexion(bd As String) As NpgsqlConnection
        Dim c As NpgsqlConnection = Nothing
        If conexiones.TryGetValue(bd, c) AndAlso c.FullState = Data.ConnectionState.Open Then Return c
        If c IsNot Nothing Then c.Dispose()
        Asegurar(bd)
        c = New NpgsqlConnection(Cadena(bd))
        c.Open()
        conexiones(bd) = c
        Return c
    End Function

    ' Runs a statement; once more on a new connection if the old one was broken (e.g. its database was reloaded).
    Private Function Lector(sql As String, bd As String, ps As List(Of NpgsqlParameter)) As NpgsqlDataReader
        Try
            Return Comando(sql, bd, ps).ExecuteReader()
        Catch ex As NpgsqlException When conexiones(bd).FullState <> Data.ConnectionState.Open
            Creadas.Clear()
            Return Comando(sql, bd, ps).ExecuteReader()
        End Try
    End Function

    ' Runs a batch: statements separated by ';', and IF [NOT] EXISTS (subquery) [BEGIN ... END | statement].
    ' Each statement's outcome is added to res; an error is thrown as it happens (earlier outcomes stay in res).
    Public Sub Ejecutar(sql As String, ps As List(Of NpgsqlParameter), res As List(Of Resultado))
        Dim pos = 0
        Do
            Dim salto = Regex.Match(sql.Substring(pos), "^(\s|;|--[^\n]*)*")
            pos += salto.Length
            If pos >= sql.Length Then Exit Do
            ' Only IF [NOT] EXISTS is recognised as control flow; ELSE, WHILE, DECLARE and any
            ' other T-SQL statement are translated and run as plain statements.
            Dim si = Regex.Match(sql.Substring(pos), "^IF\s+(NOT\s+)?EXISTS\s*\(", Opciones)
            If si.Success Then
                Dim abre = pos + si.Length - 1
                Dim cierra = Buscar(sql, abre + 1, Function(i, d) d < 0)
                Dim b = BaseDatos
                Dim cond = Traducir("SELECT EXISTS(" & sql.Substring(abre + 1, cierra - abre - 1) & ")", b)
                Dim existe As Boolean
                Using l = Lector(cond, b, ps)
                    l.Read()
                    existe = l.GetBoolean(0)
                End Using
                pos = cierra + 1
                Dim cuerpo As String
                Dim bloque = Regex.Match(sql.Substring(pos), "^\s*BEGIN\b", Opciones)
                If bloque.Success Then
                    Dim ini = pos + bloque.Length, nivel = 0
                    Dim fin = Buscar(sql, ini, Function(i, d)
                                                   If Palabra(sql, i, "BEGIN") OrElse Palabra(sql, i, "CASE") Then nivel += 1
                                                   If Palabra(sql, i, "END") Then nivel -= 1
                                                   Return nivel < 0
                                               End Function)
                    cuerpo = sql.Substring(ini, fin - ini)
                    pos = Math.Min(fin + 3, sql.Length)
                Else
                    Dim fin = Buscar(sql, pos, Function(i, d) d = 0 AndAlso sql(i) = ";"c)
                    cuerpo = sql.Substring(pos, fin - pos)
                    pos = fin
                End If
                If existe Xor si.Groups(1).Success Then Ejecutar(cuerpo, ps, res)
            Else
                Dim fin = Buscar(sql, pos, Function(i, d) d = 0 AndAlso sql(i) = ";"c)
                res.Add(Sentencia(sql.Substring(pos, fin - pos), ps))
                pos = fin
            End If
        Loop
    End Sub

    Private Function Comando(sql As String, bd As String, ps As List(Of NpgsqlParameter)) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, Conexion(bd))
        For Each p In ps
            If Regex.IsMatch(sql, "@" & p.ParameterName & "\b", Opciones) Then cmd.Parameters.Add(p.Clone())
        Next
        Return cmd
    End Function

    Private Function Sentencia(texto As String, ps As List(Of NpgsqlParameter)) As Resultado
        Dim bd = BaseDatos
        Dim sql = Traducir(texto, bd)
        Dim r As New Resultado
        Select Case Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
            Case "SELECT" : r.Comando = &HC1
            Case "INSERT" : r.Comando = &HC3
            Case "DELETE" : r.Comando = &HC4
            Case "UPDATE" : r.Comando = &HC5
        End Select
        Using rd = Lector(sql, bd, ps)
            Dim n = rd.FieldCount
            If n > 0 Then
                ReDim r.Nombres(n - 1), r.Tipos(n - 1), r.Escalas(n - 1)
                For i = 0 To n - 1
                    r.Nombres(i) = rd.GetName(i)
                    Dim nombreTipo = rd.GetDataTypeName(i)
                    Select Case Type.GetTypeCode(rd.GetFieldType(i))
                        Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte : r.Tipos(i) = TipoColumna.Int
                        Case TypeCode.Int64 : r.Tipos(i) = TipoColumna.BigInt
                        Case TypeCode.Double, TypeCode.Single : r.Tipos(i) = TipoColumna.Float
                        Case TypeCode.Boolean : r.Tipos(i) = TipoColumna.Bit
                        Case TypeCode.DateTime : r.Tipos(i) = If(nombreTipo = "date", TipoColumna.Fecha, TipoColumna.FechaHora)
                        Case TypeCode.Decimal
                            r.Tipos(i) = TipoColumna.Decimal
                            Dim m = Regex.Match(nombreTipo, "\(\d+,\s*(\d+)\)")
                            If m.Success Then r.Escalas(i) = CInt(m.Groups(1).Value)
                        ' Any other type, such as uuid or bytea, is sent as text through ToString,
                        ' where SQL Server would send uniqueidentifier or binary.
                        Case Else : r.Tipos(i) = TipoColumna.Texto
                    End Select
                Next
                While rd.Read()
                    Dim fila(n - 1) As Object
                    rd.GetValues(fila)
                    For i = 0 To n - 1
                        If fila(i) Is Nothing Then fila(i) = DBNull.Value
                        ' When the type name carries no declared scale, the scale reported is the
                        ' largest among the returned values, whereas SQL Server reports the
                        ' column's declared scale.
                        If TypeOf fila(i) Is Decimal Then r.Escalas(i) = Math.Max(r.Escalas(i), CInt((Decimal.GetBits(fila(i))(3) >> 16) And &HFF))
                        If r.Tipos(i) = TipoColumna.Texto AndAlso Not IsDBNull(fila(i)) Then fila(i) = fila(i).ToString()
                    Next
                    r.Filas.Add(fila)
                End While
                r.Cuenta = r.Filas.Count
            End If
            rd.Close()
            If r.Comando <> &HC1 Then r.Cuenta = Math.Max(rd.RecordsAffected, 0)
        End Using
        Return r
    End Function

    ' T-SQL to PostgreSQL for one statement; bd becomes the database a [db].[dbo]. prefix names.
    Public Shared Function Traducir(s As String, ByRef bd As String) As String
        Dim tres = Regex.Match(s, "\[?(\w+)\]?\.\[?dbo\]?\.", Opciones)
        ' Only the first db.dbo. prefix picks the database, and every prefix is then removed, so a
        ' statement naming two databases runs wholly in the first, unlike a SQL Server
        ' cross-database query.
        If tres.Success Then bd = tres.Groups(1).Value.ToLowerInvariant()
        s = Regex.Replace(s, "(\[?\w+\]?\.)?\[?\bdbo\]?\.", "", Opciones)
        s = Regex.Replace(s, "\[(\w+)\]", "$1")
        s = Regex.Replace(s, "\bISNULL\s*\(", "COALESCE(", Opciones)
        s = Funcion(s, "CONVERT", Function(a) "CAST(" & a(1) & " AS " & Tipos(a(0)) & ")")
        s = Funcion(s, "DATEPART", Function(a)
                                       If Not Regex.IsMatch(a(0), "^\s*(dw|weekday)\s*$", Opciones) Then Throw New Exception("DATEPART(" & a(0) & ") no soportado")
                                       ' ISODOW gives Monday 1 to Sunday 7 whatever SET DATEFIRST
                                       ' says, whereas SQL Server under its default us_english
                                       ' setting counts Sunday as 1, so Monday is 2 there.
                                       Return "CAST(EXTRACT(ISODOW FROM CAST(" & a(1) & " AS timestamp)) AS int)"
                                   End Function)
        s = Funcion(s, "DATEDIFF", Function(a)
                                       If Not Regex.IsMatch(a(0), "^\s*(minute|mi|n)\s*$", Opciones) Then Throw New Exception("DATEDIFF(" & a(0) & ") no soportado")
                                       Return "(CAST(EXTRACT(EPOCH FROM date_trunc('minute', CAST(" & a(2) & " AS timestamp)) - date_trunc('minute', CAST(" & a(1) & " AS timestamp))) AS int) / 60)"
                                   End Function)
        ' TOP is rewritten only at the very start of the statement; a TOP inside a subquery or
        ' after DISTINCT is left as it stands.
        Dim top = Regex.Match(s, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", Opciones)
        If top.Success Then s = "SELECT " & s.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        If Regex.IsMatch(s, "^\s*(CREATE|ALTER)\s+TABLE\b", Opciones) Then s = Tipos(s)
        Return s
    End Function

    ' SQL Server column types in DDL to PostgreSQL ones.
    Private Shared Function Tipos(s As String) As String
        ' Seed and increment are dropped, so every identity column starts at 1 and steps by 1.
        s = Regex.Replace(s, "\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", Opciones)
        s = Regex.Replace(s, "\bn?varchar\s*\(\s*max\s*\)", "text", Opciones)
        s = Regex.Replace(s, "\bnvarchar\b", "varchar", Opciones)
        s = Regex.Replace(s, "\bnchar\b", "char", Opciones)
        ' timestamp(3) keeps whole milliseconds, whereas SQL Server's datetime rounds to steps of
        ' 1/300 second (.000, .003, .007).
        Return Regex.Replace(s, "\bdatetime\b", "timestamp(3)", Opciones)
    End Function

    ' Rewrites every call NAME(arg, ...) with f(args).
    Private Shared Function Funcion(s As String, nombre As String, f As Func(Of List(Of String), String)) As String
        Dim rx As New Regex("\b" & nombre & "\s*\(", Opciones)
        Dim m = rx.Match(s)
        While m.Success
            Dim ini = m.Index + m.Length, comas As New List(Of Integer)
            Dim fin = Buscar(s, ini, Function(i, d)
                                         If d = 0 AndAlso s(i) = ","c Then comas.Add(i)
                                         Return d < 0
                                     End Function)
            Dim args As New List(Of String), desde = ini
            For Each c In comas.Append(fin)
                args.Add(s.Substring(desde, c - desde).Trim())
                desde = c + 1
            Next
            s = s.Substring(0, m.Index) & f(args) & s.Substring(Math.Min(fin + 1, s.Length))
            m = rx.Match(s)
        End While
        Return s
    End Function

    ' First index from desde, outside quotes and comments, where fin(index, parenthesis depth) holds; else the length.
    Private Shared Function Buscar(s As String, desde As Integer, fin As Func(Of Integer, Integer, Boolean)) As Integer
        Dim i = desde, prof = 0
        While i < s.Length
            Dim c = s(i)
            If c = "'"c OrElse c = """"c Then
                Dim j = s.IndexOf(c, i + 1)
                While j > 0 AndAlso j + 1 < s.Length AndAlso s(j + 1) = c
                    j = s.IndexOf(c, j + 2)
                End While
                i = If(j < 0, s.Length, j + 1)
                Continue While
            End If
            If c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                Dim j = s.IndexOf(vbLf, i)
                i = If(j < 0, s.Length, j + 1)
                Continue While
            End If
            If c = "("c Then prof += 1
            If c = ")"c Then prof -= 1
            If fin(i, prof) Then Return i
            i += 1
        End While
        Return s.Length
    End Function

    Private Shared Function Palabra(s As String, i As Integer, w As String) As Boolean
        Return (i = 0 OrElse Not (Char.IsLetterOrDigit(s(i - 1)) OrElse s(i - 1) = "_"c)) AndAlso
            String.Compare(s, i, w, 0, w.Length, StringComparison.OrdinalIgnoreCase) = 0 AndAlso
            (i + w.Length >= s.Length OrElse Not (Char.IsLetterOrDigit(s(i + w.Length)) OrElse s(i + w.Length) = "_"c))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each c In conexiones.Values
            c.Dispose()
        Next
    End Sub
End Class

' Stand-in for Microsoft SQL Server for the program's tests and runs: a TDS 7.4 server on 127.0.0.1:1433 executing on PostgreSQL.
' Entry point. "SqlServer [port]" serves (port also from SQLSERVER_PORT, default 1433);
' "SqlServer --load <database> <file.sql>" recreates the database and runs the file's batches (split on GO lines).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        If args.Length = 3 AndAlso args(0) = "--load" Then Return Cargar(args(1), args(2))
        Dim puerto = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
        Dim escucha As New TcpListener(IPAddress.Loopback, CInt(puerto))
        escucha.Start()
        Console.WriteLine("SQL Server stand-in (TDS 7.4 on PostgreSQL) listening on 127.0.0.1:" & puerto)
        Do
            Dim cliente = escucha.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Call New Sesion(cliente).Atender()) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Function

    Function Cargar(bd As String, fichero As String) As Integer
        Try
            Ejecutor.Asegurar(bd.ToLowerInvariant(), True)
            Using ej As New Ejecutor(bd)
                For Each lote In Regex.Split(File.ReadAllText(fichero), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If lote.Trim() <> "" Then ej.Ejecutar(lote, New List(Of Npgsql.NpgsqlParameter), New List(Of Resultado))
                Next
            End Using
            Console.WriteLine("Loaded " & fichero & " into " & bd)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(fichero & ": " & ex.Message)
            Return 1
        End Try
    End Function
End Module

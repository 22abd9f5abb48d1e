' Stand-in for Microsoft SQL Server (a test double written for this project, not the real server).
' Usage: SqlServer.exe <data folder> [file.sql ...]
' Listens on 127.0.0.1 port 1433. A new data folder is loaded with the SQL files in their order (the
' schema first), whose batches are separated by GO lines.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Namespace SqlServer

    Public Module Programa

        Public Sub Main(ByVal args() As String)
            Dim carpeta As String = Path.GetFullPath(args(0))
            SqliteFunction.RegisterFunction(GetType(FuncionFecha))
            Directory.CreateDirectory(carpeta)
            If Directory.GetFiles(carpeta, "*.db").Length = 0 Then
                Using motor As New Motor(carpeta)
                    motor.Usar("master")
                    For Each fichero As String In args.Skip(1)
                        For Each lote As String In Regex.Split(File.ReadAllText(fichero), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                            If lote.Trim() <> "" Then motor.Ejecutar(lote, Nothing, Sub(r)
                                                                               End Sub)
                        Next
                    Next
                End Using
            End If
            Dim escucha As New TcpListener(IPAddress.Loopback, 1433)
            escucha.Start()
            Console.WriteLine("SqlServer escuchando")
            Do
                Dim cliente As New Cliente(escucha.AcceptTcpClient(), carpeta)
                Dim hilo As New Thread(AddressOf cliente.Atender)
                hilo.IsBackground = True
                hilo.Start()
            Loop
        End Sub

    End Module

End Namespace

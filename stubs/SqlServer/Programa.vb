' A stand-in for SQL Server, for runs and tests of SentRangoComprobanteDetalle where no SQL Server is
' at hand: it serves the part of TDS 7.4 that System.Data.SqlClient sends for the library's calls, on
' 127.0.0.1, and hands the statements to SQLite, one SQLite connection per client connection.
' Use: SqlServer PORT DATABASE-FILE [SCRIPT.sql ...]; the scripts run once when it starts.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Programa

    Sub Main(ByVal args As String())
        Dim cadena As String = "Data Source=" & args(1)
        Using conexion As New SqliteConnection(cadena)
            conexion.Open()
            Using cmd = conexion.CreateCommand()
                ' WAL lets a second connection read while another one's transaction is open.
                cmd.CommandText = "PRAGMA journal_mode=WAL"
                cmd.ExecuteNonQuery()
                For Each script In args.Skip(2)
                    cmd.CommandText = File.ReadAllText(script)
                    cmd.ExecuteNonQuery()
                Next
            End Using
        End Using

        Dim oyente As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        oyente.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & args(0))
        Do
            Dim cliente = oyente.AcceptTcpClient()
            Dim hilo As New Thread(Sub() Call New Sesion(cliente, cadena).Atender())
            hilo.IsBackground = True
            hilo.Start()
        Loop
    End Sub
End Module

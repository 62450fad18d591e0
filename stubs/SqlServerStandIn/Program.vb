' Stand-in for SQL Server: listens for SqlClient on 127.0.0.1 and hands the work to PostgreSQL.
' Settings (environment): STANDIN_PORT (1433), STANDIN_POSTGRES (the PostgreSQL connection string).
' "--load FILE..." runs T-SQL files, each one batch, through the same translation, then exits.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Module Program
    Public ReadOnly Property PostgresConnection As String
        Get
            Return If(Environment.GetEnvironmentVariable("STANDIN_POSTGRES"), "Host=127.0.0.1;Port=5432;Username=postgres;Database=sentproducto")
        End Get
    End Property

    Function Main(args As String()) As Integer
        If args.Length > 0 AndAlso args(0) = "--load" Then
            Using db As New NpgsqlConnection(PostgresConnection)
                db.Open()
                Dim translator As New Translator(db)
                For Each file In args.Skip(1)
                    For Each failed In translator.Run(IO.File.ReadAllText(file), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)).Where(Function(r) r.Err IsNot Nothing)
                        Console.Error.WriteLine(file & ": " & failed.Err)
                        Return 1
                    Next
                Next
            End Using
            Return 0
        End If
        Dim port = CInt(If(Environment.GetEnvironmentVariable("STANDIN_PORT"), "1433"))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        While True
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Serve) With {.IsBackground = True}
            worker.Start()
        End While
        Return 0
    End Function
End Module

' Stand-in for Microsoft SQL Server (the program's SMS and IXRORIO databases). It listens on
' 127.0.0.1 (port from the command line, default 1433), speaks TDS 7.4 without encryption to
' System.Data.SqlClient, translates the T-SQL it receives into PostgreSQL and runs it on a real
' PostgreSQL server through Npgsql. Each Database=... of a connection string is a PostgreSQL
' database of that name (lower case), created on first use. The PostgreSQL connection comes from
' the environment variable SQLSERVER_STANDIN_PG (default: postgres/postgres on 127.0.0.1:5432).
' Run: dotnet run --project stubs/SqlServer -- 1433
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Npgsql

Public Module Program
    Private ReadOnly PgBase As String = If(Environment.GetEnvironmentVariable("SQLSERVER_STANDIN_PG"), "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres")
    Private ReadOnly Ready As New HashSet(Of String)

    Public Function Main(args As String()) As Integer
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port)
        Do
            Dim c = listener.AcceptTcpClient()
            c.NoDelay = True
            Dim s As New Session(c)
            Dim th As New Thread(AddressOf s.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function

    ''' <summary>Opens a connection to the named database, creating and preparing it on first use.</summary>
    Public Function Connect(db As String) As NpgsqlConnection
        db = db.ToLowerInvariant
        SyncLock Ready
            If Not Ready.Contains(db) Then
                Using admin As New NpgsqlConnection(PgBase & ";Database=postgres;Pooling=false")
                    admin.Open()
                    Using c As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @d", admin)
                        c.Parameters.AddWithValue("d", db)
                        If c.ExecuteScalar() Is Nothing Then
                            Using cr As New NpgsqlCommand("CREATE DATABASE " & Translator.Q(db), admin)
                                cr.ExecuteNonQuery()
                            End Using
                        End If
                    End Using
                End Using
                Using init As New NpgsqlConnection(PgBase & ";Database=" & db & ";Pooling=false")
                    init.Open()
                    Using c As New NpgsqlCommand(Catalog.InitSql, init)
                        c.ExecuteNonQuery()
                    End Using
                End Using
                Ready.Add(db)
            End If
        End SyncLock
        Dim conn As New NpgsqlConnection(PgBase & ";Database=" & db & ";Pooling=false;Include Error Detail=true")
        conn.Open()
        Return conn
    End Function
End Module

' A stand-in for SQL Server, for machines that have none: it speaks the part of TDS (MS-TDS)
' that System.Data.SqlClient uses for this library's calls, and hands the SQL to SQLite
' (Microsoft.Data.Sqlite), which does the real work. Usage: SqlServerStub <port> <schema.sql>
' It makes a new SQLite database file, runs the schema in it and listens on 127.0.0.1:port.

''' <summary>Starts the stand-in: the database, its schema and the listener.</summary>
Public Module Server

    Public Sub Main(ByVal args As String())
        Start(Integer.Parse(args(0)), args(1))
        Console.WriteLine("SqlServerStub listening on 127.0.0.1:" & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Makes the database file, runs the schema in it and serves each client on a thread of its own.</summary>
    Public Sub Start(ByVal port As Integer, ByVal schemaPath As String)
        Dim file As String = Path.Combine(Path.GetTempPath(), "SqlServerStub" & port & ".db")
        IO.File.Delete(file)
        Dim connectionString As String = "Data Source=" & file

        Using db As New SqliteConnection(connectionString), cmd As SqliteCommand = db.CreateCommand()
            db.Open()
            cmd.CommandText = IO.File.ReadAllText(schemaPath)
            cmd.ExecuteNonQuery()
        End Using

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim session As New Session(client, New SqliteConnection(connectionString))
                    Dim serve As New Thread(AddressOf session.Run) With {.IsBackground = True}
                    serve.Start()
                Loop
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

End Module

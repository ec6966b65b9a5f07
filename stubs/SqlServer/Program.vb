' Stand-in for Microsoft SQL Server (TDS) used for development and tests; it is not the real server.
' Usage: mono SqlServerStandIn.exe <port> <dataFolder> [scriptFolder ...]
' Each database is a SQLite file <dataFolder>/<name>.db; a new one runs <name>.sql from the script folders.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Private DataFolder As String
    Private ReadOnly ScriptFolders As New List(Of String)
    Private ReadOnly CreateLock As New Object

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <port> <dataFolder> [scriptFolder ...]")
            Return 2
        End If
        Dim port As Integer = CInt(args(0))
        DataFolder = Path.GetFullPath(args(1))
        Directory.CreateDirectory(DataFolder)
        For i As Integer = 2 To args.Length - 1
            ScriptFolders.Add(args(i))
        Next
        If ScriptFolders.Count = 0 Then ScriptFolders.Add(AppDomain.CurrentDomain.BaseDirectory)

        ' Accepts connections only on the loopback address, unlike SQL Server, which can also
        ' listen on the machine's other network interfaces.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            client.NoDelay = True
            Using client
                Dim session As New TdsSession(client.GetStream())
                session.Run()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("connection ended: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Opens (creating and scripting it when new) the SQLite file of a database.</summary>
    Public Function OpenDatabase(name As String) As SqliteConnection
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
            Throw New ArgumentException("Cannot open database """ & name & """: invalid name.")
        End If
        Dim file As String = Path.Combine(DataFolder, name & ".db")
        SyncLock CreateLock
            ' A database that does not exist is created on its first open, unlike SQL Server,
            ' which refuses a login whose database is missing.
            Dim isNew As Boolean = Not IO.File.Exists(file)
            ' WAL lets several connections work at once; a locked database is retried for up to 20 s.
            Dim db As New SqliteConnection("Data Source=" & file & ";Journal Mode=WAL;Default Timeout=20")
            db.Open()
            Try
                If isNew Then RunScripts(db, name)
            Catch
                db.Dispose()
                If isNew Then
                    For Each suffix As String In {"", "-wal", "-shm"}
                        IO.File.Delete(file & suffix)
                    Next
                End If
                Throw
            End Try
            Return db
        End SyncLock
    End Function

    Private Sub RunScripts(db As SqliteConnection, name As String)
        For Each folder As String In ScriptFolders
            Dim script As String = Path.Combine(folder, name & ".sql")
            If Not IO.File.Exists(script) Then Continue For
            For Each statement As String In SqlRewriter.SplitStatements(IO.File.ReadAllText(script))
                Try
                    Execute(db, SqlRewriter.Rewrite(statement, name))
                Catch ex As Exception
                    Throw New Exception(script & ": " & ex.Message & " in: " & statement.Trim(), ex)
                End Try
            Next
        Next
    End Sub

    Public Sub Execute(db As SqliteConnection, sql As String)
        Using cmd As SqliteCommand = db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module

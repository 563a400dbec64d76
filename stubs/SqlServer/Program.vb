' Stand-in for Microsoft SQL Server: a small TDS 7.4 server on 127.0.0.1 for NFETaltatix, whose
' System.Data.SqlClient (Mono's managed client) talks to it as to SQL Server. The data lives in a
' SQLite file (Mono.Data.Sqlite); each T-SQL statement is translated (Sql.vb) and run by SQLite.
'
'   SqlServer.exe <port> <database-file> <schema.sql> [more.sql ...]
'
' When <database-file> does not exist it is created: <schema.sql> runs first, then each further
' script (rows), each once; a failing script removes the file again and the exit code is 1. When
' the file exists it is only opened and the scripts are not run. Once ready it prints
' "SqlServer listening on 127.0.0.1:<port>" and serves each connection on its own thread.
' Scripts are T-SQL batches separated by GO lines or ";".
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: SqlServer.exe <port> <database-file> <schema.sql> [more.sql ...]")
            Return 2
        End If
        Dim db = Path.GetFullPath(args(1))
        If Not File.Exists(db) Then
            Dim e As New Engine(db)
            For i = 2 To args.Length - 1
                For Each batch In Regex.Split(File.ReadAllText(args(i)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim bad = e.Run(batch, Nothing).FirstOrDefault(Function(r) r.ErrMsg IsNot Nothing)
                    If bad IsNot Nothing Then
                        Console.Error.WriteLine(args(i) & ": " & bad.ErrMsg)
                        e.Db.Close()
                        File.Delete(db)
                        Return 1
                    End If
                Next
            Next
            e.Db.Close()
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SqlServer listening on 127.0.0.1:" & args(0))
        Console.Out.Flush()
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), db)
            Dim t As New Thread(Sub() session.Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module

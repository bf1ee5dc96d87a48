' Stand-in for SQL Server (a host this machine lacks): a minimal TDS server on 127.0.0.1 that hands each statement to SQLite. Not part of the program.
' This file: the command line, the listener, and the two kinds of SQLite database it serves.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Private DatabaseFile, Folder As String

    ' SqlServer --port N --database dest.db --schema Destination.sql   (one SQLite file)
    ' SqlServer --port N --folder dir                                   (each .csv/.txt file a table)
    Function Main(args As String()) As Integer
        Dim opt As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 2 Step 2
            opt(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        opt.TryGetValue("database", DatabaseFile)
        opt.TryGetValue("folder", Folder)
        If Not opt.ContainsKey("port") OrElse (DatabaseFile Is Nothing) = (Folder Is Nothing) Then
            Console.Error.WriteLine("usage: SqlServer --port N (--database file.db --schema script.sql | --folder dir)")
            Return 2
        End If
        If DatabaseFile IsNot Nothing AndAlso Not File.Exists(DatabaseFile) Then
            If Not opt.ContainsKey("schema") OrElse Not CreateDatabase(opt("schema")) Then Return 1
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(opt("port")))
        listener.Start()
        Console.Out.WriteLine("listening on 127.0.0.1:" & opt("port"))
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                client.NoDelay = True   ' a packet header and its payload are two writes: no waiting between them
                Call New TdsSession(client.GetStream(), AddressOf OpenDatabase).Run()
            End Using
        Catch ex As IOException When TypeOf ex.InnerException Is SocketException
            ' The client went away.
        Catch ex As Exception
            Console.Error.WriteLine("connection closed: " & ex.ToString())
        End Try
    End Sub

    ' A new SQLite connection for one client connection (or for a pooled connection being reset).
    Function OpenDatabase() As SqliteConnection
        If Folder IsNot Nothing Then Return OpenFolder()
        Dim con As New SqliteConnection("Data Source=" & DatabaseFile)
        con.Open()
        Return con
    End Function

    ' Creates the database file by running the schema script, statement by statement.
    Private Function CreateDatabase(schema As String) As Boolean
        Using con As New SqliteConnection("Data Source=" & DatabaseFile & ";Pooling=False")
            con.Open()
            Using tx = con.BeginTransaction()
                For Each statement In SqlText.Split(File.ReadAllText(schema))
                    If SqlText.IsSet(statement) Then Continue For
                    Try
                        Execute(con, SqlText.Translate(statement))
                    Catch ex As SqliteException
                        Console.Error.WriteLine("schema statement failed: " & ex.Message & Environment.NewLine & statement)
                        con.Close()
                        File.Delete(DatabaseFile)
                        Return False
                    End Try
                Next
                tx.Commit()
            End Using
        End Using
        Return True
    End Function

    Private Sub Execute(con As SqliteConnection, sql As String)
        Using cmd = con.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Folder mode: an in-memory database holding every .csv/.txt file of the folder as a table named
    ' by its file name, every column TEXT compared without regard to case, an empty value NULL as the
    ' text driver reads it; each file also as a view named by its stem when that name is free.
    Private Function OpenFolder() As SqliteConnection
        Dim con As New SqliteConnection("Data Source=:memory:")
        con.Open()
        Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim files = Directory.GetFiles(Folder).Where(Function(f) {".csv", ".txt"}.Contains(Path.GetExtension(f).ToLowerInvariant())).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        Using tx = con.BeginTransaction()
            For Each f In files
                Dim rows = ReadCsv(File.ReadAllText(f, Encoding.Latin1))
                If rows.Count = 0 OrElse Not names.Add(Path.GetFileName(f)) Then Continue For
                Dim columns As New List(Of String)
                Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To rows(0).Count - 1
                    Dim name = rows(0)(i).Trim()
                    If name = "" OrElse Not seen.Add(name) Then name = "F" & (i + 1)
                    columns.Add(name)
                Next
                Dim table = Quote(Path.GetFileName(f))
                Execute(con, "CREATE TABLE " & table & " (" & String.Join(", ", columns.Select(Function(c) Quote(c) & " TEXT COLLATE NOCASE")) & ")")
                Using insert = con.CreateCommand()
                    insert.CommandText = "INSERT INTO " & table & " VALUES (" & String.Join(", ", columns.Select(Function(c, i) "$p" & i)) & ")"
                    For i = 0 To columns.Count - 1
                        insert.Parameters.Add("$p" & i, SqliteType.Text)
                    Next
                    For Each row In rows.Skip(1)
                        For i = 0 To columns.Count - 1
                            insert.Parameters(i).Value = If(i < row.Count AndAlso row(i) <> "", CObj(row(i)), DBNull.Value)
                        Next
                        insert.ExecuteNonQuery()
                    Next
                End Using
            Next
            For Each f In files
                Dim stem = Path.GetFileNameWithoutExtension(f)
                If names.Add(stem) Then Execute(con, "CREATE VIEW " & Quote(stem) & " AS SELECT * FROM " & Quote(Path.GetFileName(f)))
            Next
            tx.Commit()
        End Using
        Return con
    End Function

    Private Function Quote(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ' Comma-separated values; "double quotes" around a value that holds commas, quotes or line breaks.
    Function ReadCsv(text As String) As List(Of List(Of String))
        Dim rows As New List(Of List(Of String)), row As New List(Of String), field As New StringBuilder
        Dim quoted = False, i = 0
        Do While i <= text.Length
            Dim c = If(i < text.Length, text(i), ControlChars.Lf)
            If quoted Then
                If c <> """"c Then
                    field.Append(c)
                ElseIf i + 1 < text.Length AndAlso text(i + 1) = """"c Then
                    field.Append(c)
                    i += 1
                Else
                    quoted = False
                End If
            ElseIf c = """"c AndAlso field.Length = 0 Then
                quoted = True
            ElseIf c = ","c Then
                row.Add(field.ToString())
                field.Clear()
            ElseIf c = ControlChars.Cr OrElse c = ControlChars.Lf Then
                If c = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                row.Add(field.ToString())
                field.Clear()
                If row.Count > 1 OrElse row(0) <> "" Then rows.Add(row)
                row = New List(Of String)
            Else
                field.Append(c)
            End If
            i += 1
        Loop
        Return rows
    End Function
End Module

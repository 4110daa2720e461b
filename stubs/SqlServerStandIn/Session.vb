' Stand-in for SQL Server: one client connection. It answers PRELOGIN and LOGIN7, then runs the
' SQL of each batch or sp_executesql call: the catalogue, session and database-file statements
' here, the rest in SQLite against the current database's file.
Imports System.Net.Sockets
Imports System.Globalization

''' <summary>
''' Each accepted connection runs a Session on its own thread, with its own SQLite connection to the
''' current database, and the shared Live list joins the logged-in sessions for in-use checks and
''' master.sysprocesses. Unlike SQL Server, statements are recognised by regular expressions over
''' their text. The catalogue views are in-memory SQLite tables attached to each connection and
''' refilled just before a statement that names them.
''' </summary>
Friend Class Session

    Private Shared ReadOnly Live As New List(Of Session)
    Private Shared NextSpid As Integer = 51

    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Spid As Integer
    Private HostName As String = "", UserName As String = "", AppName As String = ""
    Private LoginTime As Date
    Private Db As SqliteConnection
    Private DbName As String
    Private FmtOnly, BrowseMode As Boolean

    Public Sub New(ByVal client As TcpClient)
        Me.Client = client
        Net = client.GetStream
        Spid = Threading.Interlocked.Increment(NextSpid)
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Integer
                Dim Body As Byte() = ReadMessage(Type)
                If Body Is Nothing Then Exit Do
                Dim Response As TdsWriter
                Try
                    Select Case Type
                        Case &H12 : Response = PreLogin()
                        Case &H10 : Response = Login(Body)
                        Case &H1 : Response = Batch(Body)
                        Case &H3 : Response = Rpc(Body)
                        Case Else
                            Response = New TdsWriter
                            Response.Done(TdsWriter.DONETOKEN, If(Type = 6, TdsWriter.DONE_ATTN, 0), 0)
                    End Select
                Catch ex As Exception
                    ' A request the stand-in cannot read is answered with an error; the connection
                    ' and the server go on.
                    Response = New TdsWriter
                    Response.Error(50000, ex.Message)
                    Response.Done(TdsWriter.DONETOKEN, TdsWriter.DONE_ERROR, 0)
                End Try
                Send(Response)
            Loop
        Catch ex As IOException
        Finally
            SyncLock Live
                Live.Remove(Me)
            End SyncLock
            If Db IsNot Nothing Then Db.Dispose()
            Client.Close()
        End Try
    End Sub

#Region "Packets"

    Private Function ReadFully(ByVal count As Integer) As Byte()
        Dim Data(count - 1) As Byte
        Dim Done As Integer = 0
        While Done < count
            Dim Got As Integer = Net.Read(Data, Done, count - Done)
            If Got = 0 Then Return Nothing
            Done += Got
        End While
        Return Data
    End Function

    ''' <summary>
    ''' One message: the packets up to the one marked end of message. Nothing when the client has
    ''' gone.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Integer) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header As Byte() = ReadFully(8)
            If Header Is Nothing Then Return Nothing
            type = Header(0)
            Dim Body As Byte() = ReadFully(Header(2) * 256 + Header(3) - 8)
            If Body Is Nothing Then Return Nothing
            Message.Write(Body, 0, Body.Length)
            If (Header(1) And 1) = 1 Then Return Message.ToArray
        Loop
    End Function

    ''' <summary>
    ''' Sends a response in packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send(ByVal w As TdsWriter)
        Dim Data As Byte() = w.ToArray
        Dim Offset As Integer = 0, Number As Integer = 1
        Do
            Dim Size As Integer = Math.Min(4088, Data.Length - Offset)
            Dim Last As Boolean = Offset + Size = Data.Length
            Dim Packet(Size + 7) As Byte
            Packet(0) = 4
            Packet(1) = CByte(If(Last, 1, 0))
            Packet(2) = CByte((Size + 8) >> 8)
            Packet(3) = CByte((Size + 8) And &HFF)
            ' Header bytes 4 and 5 stay zero, where SQL Server puts the session's SPID.
            Packet(6) = CByte(Number And &HFF)
            Array.Copy(Data, Offset, Packet, 8, Size)
            Net.Write(Packet, 0, Packet.Length)
            Offset += Size
            Number += 1
            If Last Then Exit Do
        Loop
    End Sub

#End Region

#Region "Login"

    ''' <summary>
    ''' Version, no encryption, no MARS.
    ''' </summary>
    Private Function PreLogin() As TdsWriter
        Dim w As New TdsWriter
        Dim Options As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 4}, New Integer() {4, 1}}
        Dim Offset As Integer = Options.Length * 5 + 1
        For Each o As Integer() In Options
            w.Byte(o(0))
            w.Byte(Offset >> 8) : w.Byte(Offset)
            w.Byte(0) : w.Byte(o(1))
            Offset += o(1)
        Next
        w.Byte(&HFF)
        w.Bytes(New Byte() {15, 0, 0, 0, 0, 0})
        ' Encryption 2 means not supported, so LOGIN7 and everything after it travel unencrypted;
        ' SQL Server normally encrypts at least the login.
        w.Byte(2)
        w.Byte(0)
        w.Int32(Spid)
        w.Byte(0)
        Return w
    End Function

    Private Function Login(ByVal body As Byte()) As TdsWriter
        Dim r As New TdsReader(body)
        Dim Version As Byte() = body.Skip(4).Take(4).Reverse.ToArray
        ' The password is never read, so any login whose database opens succeeds, unlike SQL
        ' Server.
        HostName = r.Ucs2At(0, 36)
        UserName = r.Ucs2At(0, 40)
        AppName = r.Ucs2At(0, 48)
        Dim Database As String = r.Ucs2At(0, 68)
        Dim w As New TdsWriter
        Try
            UseDatabase(If(Database = "", "master", Database))
        Catch ex As Exception
            w.Error(4060, ex.Message)
            w.Done(TdsWriter.DONETOKEN, TdsWriter.DONE_ERROR, 0)
            Return w
        End Try
        w.EnvChange(1, DbName, "master")
        w.CollationChange()
        ' The packet size is answered as 4096 whatever the client asked for, and Send always uses
        ' that size.
        w.EnvChange(4, "4096", "4096")
        w.LoginAck(Version, "SqlServerStandIn")
        w.Done(TdsWriter.DONETOKEN, 0, 0)
        LoginTime = Date.Now
        SyncLock Live
            Live.Add(Me)
        End SyncLock
        Return w
    End Function

    ''' <summary>
    ''' Opens the database's SQLite file, with the catalogue views attached as the schemas sys,
    ''' INFORMATION_SCHEMA and master.
    ''' </summary>
    Private Sub UseDatabase(ByVal name As String)
        Dim Entry As DatabaseEntry = Catalog.Find(name)
        If Entry Is Nothing Then Throw New Exception("Cannot open database """ & name & """ requested by the login. The login failed.")
        Dim State As String = Nothing
        If Entry.Options.TryGetValue("STATE", State) AndAlso State = "OFFLINE" Then Throw New Exception("Database '" & Entry.Name & "' cannot be opened because it is offline.")
        Dim Connection As New SqliteConnection("Data Source=" & Entry.DataFile)
        Connection.Open()
        Exec(Connection, "ATTACH ':memory:' AS sys; CREATE TABLE sys.tables (name TEXT, object_id INT); " &
                         "CREATE TABLE sys.databases (name TEXT, database_id INT, state_desc TEXT, recovery_model_desc TEXT, user_access_desc TEXT); " &
                         "ATTACH ':memory:' AS INFORMATION_SCHEMA; CREATE TABLE INFORMATION_SCHEMA.COLUMNS (TABLE_NAME TEXT, COLUMN_NAME TEXT, ORDINAL_POSITION INT, DATA_TYPE TEXT, CHARACTER_MAXIMUM_LENGTH INT, IS_NULLABLE TEXT); " &
                         "ATTACH ':memory:' AS master; CREATE TABLE master.sysprocesses (spid INT, hostname TEXT, loginame TEXT, login_time DATETIME, program_name TEXT, status TEXT)")
        If Db IsNot Nothing Then Db.Dispose()
        Db = Connection
        DbName = Entry.Name
    End Sub

    Private Shared Function Exec(ByVal connection As SqliteConnection, ByVal sql As String, ParamArray values As Object()) As Integer
        Using Cmd As New SqliteCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                Cmd.Parameters.AddWithValue("@" & i, values(i))
            Next
            Return Cmd.ExecuteNonQuery
        End Using
    End Function

#End Region

#Region "Batches and calls"

    Private Function Batch(ByVal body As Byte()) As TdsWriter
        Dim Headers As Integer = BitConverter.ToInt32(body, 0)
        Return Execute(Encoding.Unicode.GetString(body, Headers, body.Length - Headers), New List(Of KeyValuePair(Of String, Object)), False)
    End Function

    ''' <summary>
    ''' An RPC call: sp_executesql, whose first parameter is the SQL and whose third on are its
    ''' parameters.
    ''' </summary>
    Private Function Rpc(ByVal body As Byte()) As TdsWriter
        Dim r As New TdsReader(body)
        r.Position = BitConverter.ToInt32(body, 0)
        Dim NameLength As Integer = r.UInt16
        Dim Procedure As String = If(NameLength = &HFFFF, "#" & r.UInt16, r.Ucs2(NameLength))
        r.UInt16()
        Dim Parameters As New List(Of KeyValuePair(Of String, Object))
        While Not r.AtEnd
            Dim Name As String = r.Ucs2(r.Byte)
            ' The status byte that marks OUTPUT parameters is dropped and no RETURNVALUE token is
            ' sent, so output parameters get no value back.
            r.Byte()
            Parameters.Add(New KeyValuePair(Of String, Object)(Name, r.TypedValue))
        End While
        If Procedure <> "#10" AndAlso Not Procedure.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Return Execute("EXEC " & Procedure, Parameters, True)
        End If
        Return Execute(Parameters(0).Value.ToString, Parameters.Skip(2).ToList, True)
    End Function

    ''' <summary>
    ''' Runs each statement and answers with its results and a DONE (DONEINPROC in a call) with its
    ''' row count. An error ends the batch with an ERROR token.
    ''' </summary>
    Private Function Execute(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal rpc As Boolean) As TdsWriter
        Dim w As New TdsWriter
        Dim Statements As List(Of String) = SplitStatements(sql)
        Dim DoneToken As Integer = If(rpc, TdsWriter.DONEINPROCTOKEN, TdsWriter.DONETOKEN)
        Dim Failed As Boolean = False
        For i As Integer = 0 To Statements.Count - 1
            Dim Part As New TdsWriter
            Try
                Dim Count As Long = RunStatement(Statements(i), parameters, Part)
                Dim More As Boolean = rpc OrElse i < Statements.Count - 1
                Part.Done(DoneToken, If(More, TdsWriter.DONE_MORE, 0) Or If(Count >= 0, TdsWriter.DONE_COUNT, 0), Math.Max(Count, 0))
                w.Bytes(Part.ToArray)
            Catch ex As Exception
                w.Error(50000, If(ex.InnerException, ex).Message)
                w.Done(DoneToken, TdsWriter.DONE_ERROR Or If(rpc, TdsWriter.DONE_MORE, 0), 0)
                Failed = True
                Exit For
            End Try
        Next
        If rpc Then
            w.ReturnStatus(If(Failed, -6, 0))
            w.Done(TdsWriter.DONEPROCTOKEN, If(Failed, TdsWriter.DONE_ERROR, 0), 0)
        ElseIf Statements.Count = 0 Then
            w.Done(TdsWriter.DONETOKEN, 0, 0)
        End If
        Return w
    End Function

    ''' <summary>
    ''' The statements of a batch, split at the semicolons outside quotes and brackets.
    ''' </summary>
    Private Shared Function SplitStatements(ByVal sql As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim Current As New StringBuilder
        Dim Closing As Char = Nothing
        For Each c As Char In sql
            If Closing <> Nothing Then
                If c = Closing Then Closing = Nothing
            ElseIf c = "'"c OrElse c = """"c Then
                Closing = c
            ElseIf c = "["c Then
                Closing = "]"c
            ElseIf c = ";"c Then
                If Current.ToString.Trim <> "" Then Result.Add(Current.ToString.Trim)
                Current.Clear()
                Continue For
            End If
            Current.Append(c)
        Next
        If Current.ToString.Trim <> "" Then Result.Add(Current.ToString.Trim)
        ' T-SQL needs no semicolon before a statement, as in "SELECT ... SET FMTONLY OFF".
        For i As Integer = Result.Count - 1 To 0 Step -1
            Dim Trailing As Match = Regex.Match(Result(i), "^(.*\S)\s+(SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF))$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Trailing.Success Then
                Result(i) = Trailing.Groups(1).Value
                Result.Insert(i + 1, Trailing.Groups(2).Value)
            End If
        Next
        Return Result
    End Function

    Private Shared Function Unquote(ByVal text As String) As String
        Return text.Replace("''", "'")
    End Function

    Private Const Quoted As String = "'((?:[^']|'')*)'"
    Private Const DbNamePattern As String = "\[?(\w+)\]?"

    Private Shared Function Matches(ByVal statement As String, ByVal pattern As String, ByRef m As Match) As Boolean
        m = Regex.Match(statement, "^" & pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return m.Success
    End Function

    ''' <summary>
    ''' Runs one statement, writing any result set. Returns its row count, or -1 for none.
    ''' </summary>
    Private Function RunStatement(ByVal statement As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal w As TdsWriter) As Long
        Dim m As Match = Nothing
        If Matches(statement, "SET\s+(\w+)\s+(ON|OFF)\s*$", m) Then
            If m.Groups(1).Value.ToUpperInvariant = "FMTONLY" Then FmtOnly = m.Groups(2).Value.ToUpperInvariant = "ON"
            If m.Groups(1).Value.ToUpperInvariant = "NO_BROWSETABLE" Then BrowseMode = m.Groups(2).Value.ToUpperInvariant = "ON"
            Return -1
        ElseIf Matches(statement, "SET\s", m) OrElse Matches(statement, "DBCC\s+SHRINKFILE", m) Then
            Return -1
        ElseIf Matches(statement, "EXEC(UTE)?\s+(\w+\.)*sp_helpfile\s*$", m) Then
            Return HelpFile(w)
        ElseIf Matches(statement, "(EXEC(UTE)?\s+)?(master\.dbo\.)?sp_detach_db\s+@dbname\s*=\s*" & Quoted, m) Then
            Catalog.Remove(NotInUse(Unquote(m.Groups(4).Value)).Name)
        ElseIf Matches(statement, "CREATE\s+DATABASE\s+" & DbNamePattern & "(.*)$", m) Then
            CreateDatabase(m.Groups(1).Value, m.Groups(2).Value)
        ElseIf Matches(statement, "DROP\s+DATABASE\s+" & DbNamePattern & "\s*$", m) Then
            Dim Entry As DatabaseEntry = NotInUse(m.Groups(1).Value)
            Catalog.Remove(Entry.Name)
            SqliteConnection.ClearAllPools()
            File.Delete(Entry.DataFile)
            File.Delete(Entry.LogFile)
        ElseIf Matches(statement, "BACKUP\s+DATABASE\s+" & DbNamePattern & "\s+TO\s+DISK\s*=\s*" & Quoted, m) Then
            Using Source As New SqliteConnection("Data Source=" & Existing(m.Groups(1).Value).DataFile)
                Source.Open()
                Exec(Source, "VACUUM INTO @0", Unquote(m.Groups(2).Value))
            End Using
        ElseIf Matches(statement, "RESTORE\s+DATABASE\s+" & DbNamePattern & "\s+FROM\s+DISK\s*=\s*" & Quoted & "(.*)$", m) Then
            RestoreDatabase(m.Groups(1).Value, Unquote(m.Groups(2).Value), m.Groups(3).Value)
        ElseIf Matches(statement, "DBCC\s+SHRINKDATABASE\s*\(\s*" & DbNamePattern, m) Then
            Using Target As New SqliteConnection("Data Source=" & Existing(m.Groups(1).Value).DataFile)
                Target.Open()
                Exec(Target, "VACUUM")
            End Using
        ElseIf Matches(statement, "ALTER\s+DATABASE\s+" & DbNamePattern & "\s+SET\s+(\w+)(\s+(\w+))?", m) Then
            Dim Entry As DatabaseEntry = Existing(m.Groups(1).Value)
            Dim Setting As String = m.Groups(2).Value.ToUpperInvariant
            If m.Groups(4).Success Then
                Entry.Options(Setting) = m.Groups(4).Value.ToUpperInvariant
            Else
                Entry.Options(If(Setting.EndsWith("_USER"), "USER_ACCESS", "STATE")) = Setting
            End If
            ' Only the stored option changes: sessions already in the database stay there, and
            ' USER_ACCESS is never checked at login, whereas SQL Server enforces SINGLE_USER and
            ' RESTRICTED_USER.
            Catalog.Add(Entry)
        Else
            Return Query(statement, parameters, w)
        End If
        Return -1
    End Function

    Private Shared Function Existing(ByVal name As String) As DatabaseEntry
        Dim Entry As DatabaseEntry = Catalog.Find(name)
        If Entry Is Nothing Then Throw New Exception("Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Return Entry
    End Function

    Private Shared Function NotInUse(ByVal name As String) As DatabaseEntry
        Dim Entry As DatabaseEntry = Existing(name)
        SyncLock Live
            If Entry.Name.ToLowerInvariant = "master" OrElse Live.Any(Function(s) String.Equals(s.DbName, Entry.Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New Exception("Cannot drop or detach database """ & Entry.Name & """ because it is currently in use.")
            End If
        End SyncLock
        Return Entry
    End Function

    ''' <summary>
    ''' CREATE DATABASE ... ON (NAME=, FILENAME=) LOG ON (NAME=, FILENAME=), or FOR ATTACH to take
    ''' existing files.
    ''' </summary>
    Private Sub CreateDatabase(ByVal name As String, ByVal files As String)
        If Catalog.Find(name) IsNot Nothing Then Throw New Exception("Database '" & name & "' already exists. Choose a different database name.")
        Dim FileNames As List(Of String) = Regex.Matches(files, "FILENAME\s*=\s*" & Quoted, RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(f) Unquote(f.Groups(1).Value)).ToList
        Dim Logical As List(Of String) = Regex.Matches(files, "(?<![A-Z])NAME\s*=\s*\[?([^,\s\)\]]+)", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(f) f.Groups(1).Value).ToList
        If FileNames.Any(Function(f) f = "") Then Throw New Exception("A file name must be given for each file of database '" & name & "'.")
        Dim Entry As New DatabaseEntry With {
            .Name = name,
            .DataFile = If(FileNames.Count > 0, FileNames(0), Path.Combine(Catalog.DataFolder, name & ".mdf")),
            .LogFile = If(FileNames.Count > 1, FileNames(1), Path.Combine(Catalog.DataFolder, name & "_log.ldf")),
            .DataName = If(Logical.Count > 0, Logical(0), name),
            .LogName = If(Logical.Count > 1, Logical(1), name & "_log")}
        If Regex.IsMatch(files, "FOR\s+ATTACH", RegexOptions.IgnoreCase) Then
            If Not File.Exists(Entry.DataFile) Then Throw New Exception("Unable to open the physical file """ & Entry.DataFile & """.")
        ElseIf File.Exists(Entry.DataFile) Then
            Throw New Exception("Cannot create file '" & Entry.DataFile & "' because it already exists.")
        End If
        Catalog.CreateFiles(Entry)
        Catalog.Add(Entry)
    End Sub

    ''' <summary>
    ''' Replaces the database's tables and rows with those of a backup (a copy of a database file),
    ''' at the files that WITH MOVE names or where the database already is.
    ''' </summary>
    Private Sub RestoreDatabase(ByVal name As String, ByVal backup As String, ByVal options As String)
        If Not File.Exists(backup) Then Throw New Exception("Cannot open backup device '" & backup & "'.")
        ' MOVE clauses are taken by position, first data then log, and their logical names are
        ' just stored. SQL Server matches each MOVE to the backup's file of that logical name;
        ' REPLACE and the other options are not checked here.
        Dim Moves As List(Of Match) = Regex.Matches(options, "MOVE\s+" & Quoted & "\s+TO\s+" & Quoted, RegexOptions.IgnoreCase).Cast(Of Match).ToList
        Dim Entry As DatabaseEntry = If(Catalog.Find(name), New DatabaseEntry With {.Name = name, .DataFile = Path.Combine(Catalog.DataFolder, name & ".mdf"), .LogFile = Path.Combine(Catalog.DataFolder, name & "_log.ldf"), .DataName = name, .LogName = name & "_log"})
        If Moves.Count > 0 Then
            Entry.DataName = Unquote(Moves(0).Groups(1).Value)
            Entry.DataFile = Unquote(Moves(0).Groups(2).Value)
        End If
        If Moves.Count > 1 Then
            Entry.LogName = Unquote(Moves(1).Groups(1).Value)
            Entry.LogFile = Unquote(Moves(1).Groups(2).Value)
        End If
        Using Target As New SqliteConnection("Data Source=" & Entry.DataFile)
            Target.Open()
            Exec(Target, "ATTACH @0 AS bak", backup)
            Using Trans As SqliteTransaction = Target.BeginTransaction
                For Each Table As String In Strings(Target, "SELECT name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'")
                    Exec(Target, "DROP TABLE main.[" & Table.Replace("]", "]]") & "]")
                Next
                For Each Table As String In Strings(Target, "SELECT name FROM bak.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'")
                    Exec(Target, Strings(Target, "SELECT sql FROM bak.sqlite_master WHERE name = @0", Table)(0))
                    Exec(Target, "INSERT INTO main.[" & Table.Replace("]", "]]") & "] SELECT * FROM bak.[" & Table.Replace("]", "]]") & "]")
                Next
                For Each Sql As String In Strings(Target, "SELECT sql FROM bak.sqlite_master WHERE type IN ('index', 'view', 'trigger') AND sql IS NOT NULL")
                    Exec(Target, Sql)
                Next
                Trans.Commit()
            End Using
            Exec(Target, "DETACH bak")
        End Using
        Catalog.CreateFiles(Entry)
        Catalog.Add(Entry)
    End Sub

    Private Shared Function Strings(ByVal connection As SqliteConnection, ByVal sql As String, ParamArray values As Object()) As List(Of String)
        Dim Result As New List(Of String)
        Using Cmd As New SqliteCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                Cmd.Parameters.AddWithValue("@" & i, values(i))
            Next
            Using Reader As SqliteDataReader = Cmd.ExecuteReader
                While Reader.Read
                    Result.Add(Reader.GetString(0))
                End While
            End Using
        End Using
        Return Result
    End Function

    ''' <summary>
    ''' sp_helpfile: the current database's data and log files, sizes as "N KB".
    ''' </summary>
    Private Function HelpFile(ByVal w As TdsWriter) As Long
        Dim Entry As DatabaseEntry = Existing(DbName)
        Dim Columns As List(Of ResultColumn) = {"name", "fileid", "filename", "filegroup", "size", "maxsize", "growth", "usage"}.Select(
            Function(n) New ResultColumn With {.Name = n, .Kind = If(n = "fileid", ColumnKind.Int, ColumnKind.NVarChar), .Size = 260}).ToList
        Dim Size As Func(Of String, String) = Function(f) If(File.Exists(f), (New FileInfo(f).Length + 1023) \ 1024, 0) & " KB"
        w.ColumnMetadata(Columns, Nothing)
        ' Growth and maximum size are fixed texts, and size is the file length rounded up to whole
        ' KB, so a 5000-byte file shows as 5 KB.
        w.Row(Columns, New Object() {Entry.DataName, 1, Entry.DataFile, "PRIMARY", Size(Entry.DataFile), "Unlimited", "512 KB", "data only"})
        w.Row(Columns, New Object() {Entry.LogName, 2, Entry.LogFile, DBNull.Value, Size(Entry.LogFile), "Unlimited", "32 KB", "log only"})
        Return 2
    End Function

#End Region

#Region "SQLite"

    ''' <summary>
    ''' Runs a statement in SQLite, after turning the T-SQL that SQLite lacks into its own.
    ''' </summary>
    Private Function Query(ByVal statement As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal w As TdsWriter) As Long
        ' last_insert_rowid() gives this connection's last inserted rowid in any table, identity
        ' column or not, and GETDATE() turns into local time as text.
        Dim Sql As String = Regex.Replace(statement, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "master\.\.sysprocesses", "master.sysprocesses", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "^DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
        RefreshViews(Sql.ToUpperInvariant)
        Using Cmd As New SqliteCommand(Sql, Db)
            For Each p As KeyValuePair(Of String, Object) In parameters
                Cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Using Reader As SqliteDataReader = Cmd.ExecuteReader
                If Reader.FieldCount = 0 Then
                    Reader.Close()
                    ' SQLite keeps the last INSERT, UPDATE or DELETE's count; other statements change no rows.
                    Return If(Regex.IsMatch(Sql, "^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase), Reader.RecordsAffected, -1)
                End If
                Dim Rows As New List(Of Object())
                While Reader.Read
                    Dim Values(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Values)
                    Rows.Add(Values)
                End While
                Dim Tables As New List(Of String)
                Dim Columns As List(Of ResultColumn) = Describe(Db, Reader, Rows, Tables)
                w.ColumnMetadata(Columns, If(BrowseMode, Tables, Nothing))
                ' With FMTONLY ON the query still runs and its rows are read and then dropped; SQL
                ' Server sends the metadata without running the statement.
                If FmtOnly Then Return 0
                For Each Values As Object() In Rows
                    w.Row(Columns, Values)
                Next
                Return Rows.Count
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Fills the catalogue views that the statement reads: sys.tables and sys.databases,
    ''' INFORMATION_SCHEMA.COLUMNS, and master.sysprocesses (this server's live connections).
    ''' </summary>
    Private Sub RefreshViews(ByVal sql As String)
        If sql.Contains("SYS.") Then
            Exec(Db, "DELETE FROM sys.tables; INSERT INTO sys.tables SELECT name, rowid FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'; DELETE FROM sys.databases")
            ' database_id is the entry's place in catalogue order, counted from 1, so ids shift
            ' when a database is removed, and there are no tempdb, model or msdb rows.
            Dim Id As Integer = 1
            For Each Entry As DatabaseEntry In Catalog.All
                Dim State As String = Nothing, Recovery As String = Nothing, Access As String = Nothing
                Entry.Options.TryGetValue("STATE", State)
                Entry.Options.TryGetValue("RECOVERY", Recovery)
                Entry.Options.TryGetValue("USER_ACCESS", Access)
                Exec(Db, "INSERT INTO sys.databases VALUES (@0, @1, @2, @3, @4)", Entry.Name, Id, If(State, "ONLINE"), If(Recovery, "FULL"), If(Access, "MULTI_USER"))
                Id += 1
            Next
        End If
        If sql.Contains("INFORMATION_SCHEMA.") Then
            Exec(Db, "DELETE FROM INFORMATION_SCHEMA.COLUMNS")
            For Each Table As String In Strings(Db, "SELECT name FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite_%'")
                Using Cmd As New SqliteCommand("PRAGMA main.table_info([" & Table.Replace("]", "]]") & "])", Db)
                    Using Reader As SqliteDataReader = Cmd.ExecuteReader
                        While Reader.Read
                            Dim Declared As String = Reader("type").ToString
                            Dim Length As Match = Regex.Match(Declared, "CHAR\s*\(\s*(\d+)", RegexOptions.IgnoreCase)
                            Exec(Db, "INSERT INTO INFORMATION_SCHEMA.COLUMNS VALUES (@0, @1, @2, @3, @4, @5)", Table, Reader("name"), CInt(Reader("cid")) + 1,
                                 Declared.Split("("c)(0).Trim.ToLowerInvariant, If(Length.Success, CObj(CInt(Length.Groups(1).Value)), DBNull.Value), If(CInt(Reader("notnull")) = 0, "YES", "NO"))
                        End While
                    End Using
                End Using
            Next
        End If
        If sql.Contains("MASTER.SYSPROCESSES") Then
            Exec(Db, "DELETE FROM master.sysprocesses")
            SyncLock Live
                For Each s As Session In Live
                    Exec(Db, "INSERT INTO master.sysprocesses VALUES (@0, @1, @2, @3, @4, @5)", s.Spid, s.HostName, s.UserName, s.LoginTime, s.AppName, If(s Is Me, "runnable", "sleeping"))
                Next
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The SQL Server type of each result column: from its declared type, or for an expression
    ''' from its values. With it, the base table and key that browse information reports.
    ''' </summary>
    Private Shared Function DeclaredType(ByVal connection As SqliteConnection, ByVal table As String, ByVal column As String) As String
        Using Cmd As New SqliteCommand("SELECT type FROM pragma_table_info(@0) WHERE name = @1 COLLATE NOCASE", connection)
            Cmd.Parameters.AddWithValue("@0", table)
            Cmd.Parameters.AddWithValue("@1", column)
            Return Convert.ToString(Cmd.ExecuteScalar).ToUpperInvariant
        End Using
    End Function

    Private Shared Function Describe(ByVal connection As SqliteConnection, ByVal reader As SqliteDataReader, ByVal rows As List(Of Object()), ByVal tables As List(Of String)) As List(Of ResultColumn)
        Dim Schema As DataTable = reader.GetSchemaTable
        Dim Result As New List(Of ResultColumn)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim Column As New ResultColumn With {.Name = reader.GetName(i)}
            Dim Info As DataRow = Schema.Rows(i)
            Dim Declared As String = If(IsDBNull(Info("DataTypeName")), "", Info("DataTypeName").ToString).ToUpperInvariant
            Dim BaseTable As String = If(IsDBNull(Info("BaseTableName")), "", Info("BaseTableName").ToString)
            ' The reader gives the type without its size, so the table's own declaration is read.
            If BaseTable = "" Then Declared = "" Else Declared = DeclaredType(connection, BaseTable, Info("BaseColumnName").ToString)
            Dim Index As Integer = i
            Dim Values As List(Of Object) = rows.Select(Function(r) r(Index)).Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList
            Dim Size As Match = Regex.Match(Declared, "\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)")
            If Declared.Contains("INT") Then
                Column.Kind = If(Declared.Contains("BIG") OrElse Values.Any(Function(v) Convert.ToInt64(v) > Integer.MaxValue OrElse Convert.ToInt64(v) < Integer.MinValue), ColumnKind.BigInt, ColumnKind.Int)
            ElseIf Declared.Contains("BIT") OrElse Declared.Contains("BOOL") Then
                Column.Kind = ColumnKind.Bit
            ElseIf Declared.Contains("CHAR") OrElse Declared.Contains("TEXT") OrElse Declared.Contains("CLOB") Then
                Column.Kind = ColumnKind.NVarChar
                If Size.Success Then Column.Size = Math.Min(4000, CInt(Size.Groups(1).Value))
            ElseIf Declared.Contains("REAL") OrElse Declared.Contains("FLOA") OrElse Declared.Contains("DOUB") Then
                Column.Kind = ColumnKind.Float
            ElseIf Declared.Contains("DEC") OrElse Declared.Contains("NUM") OrElse Declared.Contains("MONEY") Then
                Column.Kind = ColumnKind.Decimal
                If Declared.Contains("MONEY") Then Column.Precision = 19 : Column.Scale = 4
                If Size.Success Then Column.Precision = CByte(Size.Groups(1).Value)
                If Size.Groups(2).Success Then Column.Scale = CByte(Size.Groups(2).Value)
            ElseIf Declared.Contains("DATE") OrElse Declared.Contains("TIME") Then
                Column.Kind = ColumnKind.DateTime
            ElseIf Declared.Contains("BLOB") OrElse Declared.Contains("BINARY") OrElse Declared.Contains("IMAGE") Then
                Column.Kind = ColumnKind.VarBinary
            ElseIf Values.Count > 0 AndAlso Values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then
                Column.Kind = If(Values.Any(Function(v) Convert.ToInt64(v) > Integer.MaxValue OrElse Convert.ToInt64(v) < Integer.MinValue), ColumnKind.BigInt, ColumnKind.Int)
            ElseIf Values.Count > 0 AndAlso Values.All(Function(v) TypeOf v Is Double OrElse TypeOf v Is Long) Then
                Column.Kind = ColumnKind.Float
            ElseIf Values.Count > 0 AndAlso Values.All(Function(v) TypeOf v Is Byte()) Then
                Column.Kind = ColumnKind.VarBinary
            ElseIf Values.Count > 0 AndAlso Values.All(Function(v) TypeOf v Is Date OrElse Regex.IsMatch(v.ToString, "^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d+)?$")) Then
                Column.Kind = ColumnKind.DateTime
            Else
                Column.Kind = ColumnKind.NVarChar
            End If
            If BaseTable <> "" Then
                If Not tables.Contains(BaseTable) Then tables.Add(BaseTable)
                Column.TableNumber = tables.IndexOf(BaseTable) + 1
                Column.BaseName = Info("BaseColumnName").ToString
                Column.IsKey = Info("IsKey") IsNot DBNull.Value AndAlso CBool(Info("IsKey"))
                Column.IsIdentity = Info("IsAutoIncrement") IsNot DBNull.Value AndAlso CBool(Info("IsAutoIncrement"))
            End If
            Result.Add(Column)
        Next
        Return Result
    End Function

#End Region

End Class

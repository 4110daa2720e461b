' Stand-in for SQL Server: the server's list of databases (kept in catalog.db in the data folder)
' and the SERVERPROPERTY function.

Friend Class DatabaseEntry
    ''' <summary>
    ''' Unlike SQL Server's system tables, each entry's ALTER DATABASE options are kept here as one
    ''' semicolon-joined text of name=value pairs, which All reads back into the Options dictionary.
    ''' </summary>
    Public Name, DataFile, LogFile, DataName, LogName As String
    ''' <summary>
    ''' The ALTER DATABASE settings, by option: STATE, RECOVERY, USER_ACCESS, AUTO_CLOSE, ...
    ''' </summary>
    Public Options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Friend Module Catalog

    Private Store As SqliteConnection
    Public DataFolder As String

    Public Sub Open(ByVal folder As String)
        DataFolder = folder
        Directory.CreateDirectory(folder)
        SqliteFunction.RegisterFunction(GetType(ServerProperty))
        Store = New SqliteConnection("Data Source=" & Path.Combine(folder, "catalog.db"))
        Store.Open()
        Run("CREATE TABLE IF NOT EXISTS databases (name TEXT PRIMARY KEY COLLATE NOCASE, datafile TEXT, logfile TEXT, dataname TEXT, logname TEXT, options TEXT)")
        If Find("master") Is Nothing Then
            Dim Master As New DatabaseEntry With {.Name = "master", .DataFile = Path.Combine(folder, "master.mdf"), .LogFile = Path.Combine(folder, "mastlog.ldf"), .DataName = "master", .LogName = "mastlog"}
            CreateFiles(Master)
            Add(Master)
        End If
    End Sub

    ''' <summary>
    ''' Makes a database's SQLite file and its log file beside it.
    ''' </summary>
    Public Sub CreateFiles(ByVal entry As DatabaseEntry)
        Using Db As New SqliteConnection("Data Source=" & entry.DataFile)
            Db.Open()
            Using Cmd As New SqliteCommand("PRAGMA user_version = 1", Db)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log file is only an empty placeholder; SQL Server's .ldf holds the transaction log,
        ' while here SQLite keeps its own journal beside the data file.
        If Not File.Exists(entry.LogFile) Then File.WriteAllBytes(entry.LogFile, New Byte() {})
    End Sub

    Private Sub Run(ByVal sql As String, ParamArray values As Object())
        SyncLock Store
            Using Cmd As New SqliteCommand(sql, Store)
                For i As Integer = 0 To values.Length - 1
                    Cmd.Parameters.AddWithValue("@" & i, values(i))
                Next
                Cmd.ExecuteNonQuery()
            End Using
        End SyncLock
    End Sub

    Public Function All() As List(Of DatabaseEntry)
        Dim Result As New List(Of DatabaseEntry)
        SyncLock Store
            Using Cmd As New SqliteCommand("SELECT name, datafile, logfile, dataname, logname, options FROM databases ORDER BY rowid", Store)
                Using Reader As SqliteDataReader = Cmd.ExecuteReader
                    While Reader.Read
                        Dim Entry As New DatabaseEntry With {.Name = Reader.GetString(0), .DataFile = Reader.GetString(1), .LogFile = Reader.GetString(2), .DataName = Reader.GetString(3), .LogName = Reader.GetString(4)}
                        For Each Pair As String In Reader.GetString(5).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                            Entry.Options(Pair.Split("="c)(0)) = Pair.Split("="c)(1)
                        Next
                        Result.Add(Entry)
                    End While
                End Using
            End Using
        End SyncLock
        Return Result
    End Function

    Public Function Find(ByVal name As String) As DatabaseEntry
        Return All.FirstOrDefault(Function(e) String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Sub Add(ByVal entry As DatabaseEntry)
        Run("INSERT OR REPLACE INTO databases VALUES (@0, @1, @2, @3, @4, @5)", entry.Name, entry.DataFile, entry.LogFile, entry.DataName, entry.LogName,
            String.Join(";", entry.Options.Select(Function(o) o.Key & "=" & o.Value)))
    End Sub

    Public Sub Remove(ByVal name As String)
        Run("DELETE FROM databases WHERE name = @0", name)
    End Sub

End Module

''' <summary>
''' SERVERPROPERTY(name): what this server is. Its product version is the SQLite library's.
''' </summary>
<SqliteFunction(Name:="SERVERPROPERTY", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class ServerProperty
    Inherits SqliteFunction

    Public Overrides Function Invoke(ByVal args As Object()) As Object
        Select Case Convert.ToString(args(0)).ToLowerInvariant
            Case "productversion"
                Return SqliteConnection.SQLiteVersion
            Case "machinename", "servername"
                Return Environment.MachineName
            Case "edition"
                ' A fixed text, where SQL Server names its real edition.
                Return "SQLite stand-in"
            Case Else
                Return DBNull.Value
        End Select
    End Function
End Class

' Wraps one SqlConnection to a SQL Server instance and builds database maintenance tasks on top of
' it. The constructors only store server, database, login, log-name and extra-option values in
' fields. Open turns those fields into a connection string, replaces m_Connection, and, unless it
' is asked for a server-only connection, reads the data and log file paths through sp_helpfile.
' Nearly every query helper runs on the current m_Connection through FillDataTable, ExecuteCmd or
' ExecuteScalar, so a successful Open must come first. The attach, create and move routines close
' the connection and reopen it with Open(True) so that it has no database selected, and many
' helpers rethrow errors with the method name and SQL text added to the message.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports IXRORIO.Controls.Enums
Public NotInheritable Class SqlServer


#Region "Global Variables"
    'Our Connection String, Server Name And Custom SQL Connection Properties
    Private m_ConnectionString As String
    ''' <summary>
    ''' Server name placed after "Server=" in the built connection string.
    ''' </summary>
    Private m_ServerName As String
    ''' <summary>
    ''' Windows is the default; the connection-string constructor switches this to SqlServer as soon
    ''' as it sees a "user id" token.
    ''' </summary>
    Private m_Authentication As SQLAuthentication = SQLAuthentication.Windows
    Private m_UserID As String
    Private m_Password As String
    Private m_DatabaseName As String
    ''' <summary>
    ''' Logical log file name used by SHRINKFILE, CREATE DATABASE and RESTORE ... MOVE, and also as
    ''' the .ldf file name in LocateDb; only the full constructor sets it.
    ''' </summary>
    Private m_LogName As String
    Private m_ApplicationName As String
    ''' <summary>
    ''' Unrecognised tokens, or a caller's extra options, appended verbatim to the end of every
    ''' connection string that Open builds.
    ''' </summary>
    Private m_AdditionalOptions As String
    ''' <summary>
    ''' Full path of the data file; filled by GetPhysicalNames after a database-level Open, chosen
    ''' by LocateDb, or changed by MoveDatabase.
    ''' </summary>
    Private m_MdfPath As String
    Private m_LdfPath As String

    'The SQL Connection
    Private m_Connection As New SqlConnection()
#End Region

#Region "Overloaded New()"
    ''' <summary>
    ''' Set Defaults When Object Is Created
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        Dim tokens() As String
        Dim item() As String

        'Separate Out The Parts Of The Connection String And Build Our Properties
        tokens = Split(connectionString, ";")
        ' Each token is split at "=" and the key is lower-cased but not trimmed; e.g.
        ' "Server=SRV1;Database=App;User Id=u;Password=p;Timeout=30" gives server SRV1, database
        ' App, SQL login u/p, and "Timeout=30;" in the additional options.
        For x As Integer = 0 To tokens.Length - 1
            ' Empty tokens, such as the one after a trailing ";", are skipped.
            If tokens(x) <> "" Then
                item = Split(tokens(x), "=")
                Select Case item(0).ToLower()
                    Case "server", "data source"
                        m_ServerName = item(1)
                    Case "database"
                        m_DatabaseName = item(1)
                    Case "application name"
                        m_ApplicationName = item(1)
                    Case "password"
                        m_Password = item(1)
                    Case "user id"
                        m_UserID = item(1)
                        ' A user id selects SQL login authentication whatever order the tokens
                        ' come in.
                        m_Authentication = SQLAuthentication.SqlServer
                    Case Else
                        ' The whole token is kept with its ";", so the additional options always
                        ' end in a semicolon.
                        m_AdditionalOptions &= tokens(x) & ";"
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Set Properties When Object Is Created
    ''' </summary>
    Public Sub New(ByVal serverName As String, ByVal applicationName As String)
        ' No database is named, so Open connects to the login's default database.
        Call Me.New(SQLAuthentication.Windows, serverName, applicationName, "", "", "", "", "")
    End Sub

    ''' <summary>
    ''' Set Properties When Object Is Created
    ''' </summary>
    Public Sub New(ByVal serverName As String, ByVal applicationName As String, ByVal database As String)
        Call Me.New(SQLAuthentication.Windows, serverName, applicationName, database, "", "", "", "")
    End Sub

    ''' <summary>
    ''' Set Properties When Object Is Created
    ''' </summary>
    Public Sub New(ByVal serverName As String, ByVal applicationName As String, ByVal userName As String, ByVal password As String)
        ' The user name and password select SQL login authentication; no database or log name is
        ' set.
        Call Me.New(SQLAuthentication.SqlServer, serverName, applicationName, "", userName, password, "", "")
    End Sub

    ''' <summary>
    ''' Set Properties When Object Is Created
    ''' </summary>
    Public Sub New(ByVal authentication As SQLAuthentication, ByVal serverName As String, ByVal applicationName As String, ByVal database As String, ByVal userID As String, ByVal password As String, ByVal logName As String, ByVal additionalOptions As String)
        ' Values are stored unchecked, and m_ConnectionString stays Nothing until Open builds it.
        m_Authentication = authentication
        m_ServerName = serverName
        m_ApplicationName = applicationName
        m_DatabaseName = database
        m_UserID = userID
        m_Password = password
        m_LogName = logName
        m_AdditionalOptions = additionalOptions
    End Sub

#End Region

#Region "Read Only Properties"
    ''' <summary>
    ''' Nothing before the first Open; afterwards it is the exact string passed to SqlConnection,
    ''' which includes the password for SQL logins.
    ''' </summary>
    <System.ComponentModel.Description("The Most Recent SQL Connection String To The Database That We Have Built")> _
    <System.ComponentModel.Category("SqlServer Properties")> _
    Public ReadOnly Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
    End Property
    ''' <summary>
    ''' Empty until Open(False), LocateDb or MoveDatabase sets it.
    ''' </summary>
    <System.ComponentModel.Description("The SQL Database Path After Its Been Created, i.e: C:\WinBaseNETData\SQLData\WinBase_Data.mdf")> _
    <System.ComponentModel.Category("SqlServer Properties")> _
    Public ReadOnly Property MdfPath() As String
        Get
            Return m_MdfPath
        End Get
    End Property
    <System.ComponentModel.Description("The SQL Database Log File Path After Its Been Created, i.e: C:\WinBaseNETData\SQLData\WinBase_Log.ldf")> _
    <System.ComponentModel.Category("SqlServer Properties")> _
    Public ReadOnly Property LdfPath() As String
        Get
            Return m_LdfPath
        End Get
    End Property
#End Region

#Region "Read/Write Properties"
    ''' <summary>
    ''' Read/Write Access To Our Provider
    ''' </summary>
    <System.ComponentModel.Description("Allows The Caller To Access The Connection Outside This Class, i.e For Reading Data Etc.")> _
    <System.ComponentModel.Category("SqlServer Properties")> _
    Public Property Connection() As SqlConnection
        Get
            ' Open replaces this object on every call, so a reference a caller keeps from here
            ' stops being the live connection after a reopen.
            Return m_Connection
        End Get
        Set(ByVal Value As SqlConnection)
            ' Every helper in this class uses whatever connection is assigned here.
            m_Connection = Value
        End Set
    End Property
#End Region

#Region "Open or Close The Connection"
    ''' <summary>
    ''' Open A Connection To The Server
    ''' </summary>
    Public Function Open() As Boolean
        ' Same as Open(False): includes the database and reads the physical file paths.
        Return Open(False)
    End Function
    ''' <summary>
    ''' Open A Connection To The Server
    ''' </summary>
    Public Function Open(ByVal serverOnly As Boolean) As Boolean

        Dim ex As Exception
        ' An open connection is closed first, which clears its pool and disposes it, before a new
        ' one is built.
        If m_Connection.State = ConnectionState.Open Then Close()

        'Build Our Connection String Depending On The Authentication Type, And Set The Multiple Active Result Sets Option
        m_ConnectionString = "Server=" & m_ServerName & ";Application Name=" & m_ApplicationName & ";"
        ' Server-only mode leaves out Database so that the session is not using a database that is
        ' about to be created, detached or moved.
        If serverOnly = False Then
            If m_DatabaseName <> "" Then
                m_ConnectionString &= "Database=" & m_DatabaseName & ";"
            End If
        End If
        ' Example: server SRV1, application App, database Data and Windows authentication give
        ' "Server=SRV1;Application Name=App;Database=Data;Integrated
        ' Security=SSPI;MultipleActiveResultSets=True;"; any other enum value adds no credentials.
        Select Case m_Authentication
            Case SQLAuthentication.Windows
                m_ConnectionString &= "Integrated Security=SSPI;"
            Case SQLAuthentication.SqlServer
                m_ConnectionString &= "User Id=" & m_UserID & ";Password=" & m_Password & ";"
        End Select
        ' MARS lets several readers stay open on the single shared connection at the same time.
        m_ConnectionString &= "MultipleActiveResultSets=True;"
        If m_AdditionalOptions <> "" Then
            m_ConnectionString &= m_AdditionalOptions & ";"
        End If

        Try
            'Open The Connection
            m_Connection = New SqlConnection(m_ConnectionString)
            m_Connection.Open()
            ' sp_helpfile reports files of the current database, so paths are only read when a
            ' database was named.
            If serverOnly = False Then
                'Get The Location Of Our Database Files
                Call GetPhysicalNames()
            End If
            Return True
        Catch ex
            ' Failures are reported in a message box with the connection string, less its password,
            ' and False is returned instead of an exception.
            MsgBox("Error Opening SQL Server: " & vbCr & vbCr & Replace(m_ConnectionString, ";Password=" & m_Password & ";", ";") & vbCr & vbCr & ex.Message, MsgBoxStyle.Critical, Common.OEMNAME)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Close The Server Connection
    ''' </summary>
    Public Sub Close()
        ' Nothing happens when the connection is already closed.
        If m_Connection.State <> ConnectionState.Closed Then
            Try
                'Close The Connection
                SqlConnection.ClearPool(m_Connection)
                m_Connection.Close()
                m_Connection.Dispose()
            Catch ex As Exception
                Throw New Exception("Close: " & vbCr & vbCr & ex.Message)
            End Try
        End If
    End Sub
#End Region

#Region "Retrieve, Insert, Delete or Update Data"
    ''' <summary>
    ''' Fills The Caller The Specified Datatable
    ''' </summary>
    Public Function FillDataTable(ByRef dt As DataTable, ByVal sqlStr As String) As Integer
        ' The adapter is thrown away; use the overload below when the rows will be written back.
        Dim da As New SqlDataAdapter
        Return FillDataTable(da, dt, sqlStr)
    End Function
    ''' <summary>
    ''' Fills The Caller With The Dataadapter And Datatable Specified
    ''' </summary>
    Public Function FillDataTable(ByRef da As SqlDataAdapter, ByRef dt As DataTable, ByVal sqlStr As String) As Integer
        ' The new adapter is handed back through ByRef; its SELECT lets a SqlCommandBuilder in
        ' Insert, Update or Delete generate matching commands later.
        Try
            'Create The DataAdapter And Fill The DataTable
            da = New SqlDataAdapter(sqlStr, m_Connection)
            ' Clear drops old rows but keeps the columns, and BeginLoadData/EndLoadData suspend
            ' constraints and notifications while Fill runs; the return is the row count after the
            ' fill, 0 for an empty result.
            dt.Clear()
            dt.BeginLoadData()
            da.Fill(dt)
            dt.EndLoadData()
            Return dt.Rows.Count
        Catch ex As Exception
            Throw New Exception("SqlServer:FillDataTable: " & sqlStr & vbCr & vbCr & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Insert A DataRow Into Our Table
    ''' </summary>
    Public Function Insert(ByRef da As SqlDataAdapter, ByRef dt As DataTable) As Integer
        ' SqlCommandBuilder needs the adapter's SelectCommand, from FillDataTable(da, ...), and a
        ' primary key or unique column for update and delete commands.
        Try
            'Create The SqlCommandBuilder And Insert The DataTable Into The Database
            Vbl.ClearNulls(dt)
            Dim scb = New SqlCommandBuilder(da)
            scb.GetInsertCommand()
            ' The builder stays attached to da, so Update applies every pending row change by
            ' RowState, not only inserts; Insert, Update and Delete(da, dt) differ only in
            ' ClearNulls and in the error prefix.
            Return da.Update(dt)
        Catch ex As Exception
            Throw New Exception("Insert: " & dt.TableName & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Update Our Table With Our DataRows
    ''' </summary>
    Public Function Update(ByRef da As SqlDataAdapter, ByRef dt As DataTable) As Integer
        Try
            'Create The SqlCommandBuilder And Update The DataTable In The Database
            Dim scb = New SqlCommandBuilder(da)
            scb.GetUpdateCommand()
            ' Returns the number of rows the adapter changed.
            Return da.Update(dt)
        Catch ex As Exception
            Throw New Exception("Update: " & dt.TableName & vbCr & vbCr & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Delete The Specified Record From The DataTable
    ''' </summary>
    Public Function Delete(ByVal sqlStr As String) As Integer
        ' Loads the rows selected by sqlStr, marks each one Deleted, and lets the adapter issue
        ' one DELETE per row; e.g. a SELECT matching 3 rows normally returns 3, and no match
        ' returns 0 without building any command.
        Dim da As New SqlDataAdapter
        Dim dt As New DataTable

        'Delete The Record (Via The DeleteRow Command)
        If FillDataTable(da, dt, sqlStr) > 0 Then
            For X As Integer = 0 To dt.Rows.Count - 1
                dt.Rows(X).Delete()
            Next
            Return Delete(da, dt)
        End If
        'No Records So There Is Nothing To Do
        Return 0
    End Function
    ''' <summary>
    ''' Delete The Specified Record From DataTable
    ''' </summary>
    Public Function Delete(ByRef da As SqlDataAdapter, ByRef dt As DataTable) As Integer
        Try
            'Create The SqlCommandBuilder And Delete The DataRow From The Database
            Dim scb = New SqlCommandBuilder(da)
            scb.GetDeleteCommand()
            Return da.Update(dt)
        Catch ex As Exception
            Throw New Exception("Delete: " & dt.TableName & vbCr & vbCr & ex.Message)
        End Try
    End Function
#End Region

#Region "Server Helper Functions"
    ''' <summary>
    ''' Return The Version Of SQL Server
    ''' </summary>
    ''' 
    Public Function Version() As String
        ' A property string that SERVERPROPERTY returns empty becomes "Unknown", giving "Unknown
        ' (SQL Server Unknown)"; a space is always added before the label.
        Dim vers As String = GetServerProperty("productversion") & " "
        If vers.StartsWith("9") Then
            vers &= "(SQL Server 2005)"
        ElseIf vers.StartsWith("10.5") Then
            vers &= "(SQL Server 2008 R2)"
        ElseIf vers.StartsWith("10.") Then
            vers &= "(SQL Server 2008)"
        ElseIf vers.StartsWith("11.") Then
            vers &= "(SQL Server 2012)"
        ElseIf vers.StartsWith("12.") Then
            vers &= "(SQL Server 2014)"
        ElseIf vers.StartsWith("13.") Then
            vers &= "(SQL Server 2016)"
        ElseIf vers.StartsWith("14.") Then
            vers &= "(SQL Server 2017)"
        ElseIf vers.StartsWith("15.") Then
            vers &= "(SQL Server 2019)"
        Else
            vers &= "(SQL Server Unknown)"
        End If
        Return vers
    End Function
    ''' <summary>
    ''' Compact The Database
    ''' </summary>
    ''' 
    Public Function CompactDb(ByVal statusText As System.Windows.Forms.StatusBarPanel, ByVal askFirst As Boolean, ByVal showOkMessage As Boolean) As Boolean
        ' The steps run in order: confirm, require a single user, measure, set simple recovery,
        ' shrink the database, shrink the log, and measure again if asked.
        If askFirst = True Then
            If MsgBox("Compact The " & m_DatabaseName & " Database, Are You Sure?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Common.OEMNAME) = MsgBoxResult.No Then
                Return False
            End If
        End If

        'Make Sure No One Else Is Modifying Data
        If LoggedInUsers(True) > 1 Then
            Return False
        End If

        ' A throwaway panel lets the status assignments below run when the caller has no status
        ' bar.
        If statusText Is Nothing Then
            statusText = New System.Windows.Forms.StatusBarPanel
        End If

        Dim SizeBeforeCompact As Integer = 0
        Dim LogSizeBeforeCompact As Integer = 0
        Call GetDbFileSizes(SizeBeforeCompact, LogSizeBeforeCompact)

        statusText.Text = "Compacting The Database, Please Wait..."
        ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET RECOVERY SIMPLE")
        ExecuteCmd("DBCC SHRINKDATABASE (" & m_DatabaseName & ")")
        statusText.Text = "Shrinking The Log File, Please Wait..."
        ' The log is shrunk by its logical name toward a 1 MB target, so m_LogName must match the
        ' database's log file.
        ExecuteCmd("DBCC SHRINKFILE (" & m_LogName & ",1)")
        statusText.Text = ""

        If showOkMessage Then
            Dim SizeAfterCompact As Integer = 0
            Dim LogSizeAfterCompact As Integer = 0
            Call GetDbFileSizes(SizeAfterCompact, LogSizeAfterCompact)
            ' Data and log savings are added; e.g. 5,242,880→3,145,728 and 1,048,576→524,288 give
            ' 2,621,440 bytes.
            Dim SizeDiff As Integer = SizeBeforeCompact - SizeAfterCompact + (LogSizeBeforeCompact - LogSizeAfterCompact)
            MsgBox("Database Compacted Ok (" & Format(SizeDiff, "#,##0 Bytes Saved") & ")", MsgBoxStyle.Information, Common.OEMNAME)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Return The Number Of Users Connected To This Database
    ''' </summary>
    ''' 
    Public Function LoggedInUsers() As Integer
        ' Counts the sessions only, with no message.
        Return LoggedInUsers(False, Nothing, False)
    End Function
    ''' <summary>
    ''' Return The Number Of Users Connected To This Database
    ''' </summary>
    ''' 
    Public Function LoggedInUsers(ByVal singleUserMessage As Boolean) As Integer
        ' One flag both enables the single-user check and shows its message.
        Return LoggedInUsers(singleUserMessage, Nothing, singleUserMessage)
    End Function
    ''' <summary>
    ''' Return The Number Of Users Connected To This Database
    ''' </summary>
    Public Function LoggedInUsers(ByVal singleUserMessage As Boolean, ByRef dt As DataTable, ByVal showMessage As Boolean) As Integer
        Dim Users As Integer = 0

        'Count The Server Processes Running Under This Application Name
        dt = New DataTable
        ' Sessions are filtered on the client by trimmed program_name equal to the Application
        ' Name that Open puts in the connection string; the raw session list goes back through dt.
        FillDataTable(dt, "SELECT hostname,loginame,login_time,program_name,status " & _
                          "FROM master..sysprocesses WHERE program_name <> ''")
        For X As Integer = 0 To dt.Rows.Count - 1
            If dt.Rows(X)("program_name").ToString.Trim = m_ApplicationName Then
                Users += 1
            End If
        Next

        If singleUserMessage Then
            ' The message appears only when both flags are set and more than one session is found.
            If Users > 1 Then
                If showMessage Then
                    MsgBox("You Cannot Perform This Task When Other User(s) Are Logged In", MsgBoxStyle.Critical, Common.OEMNAME)
                End If
            End If
        End If
        Return Users
    End Function
    ''' <summary>
    ''' Returns Whether The Column Is The Specified Col Type
    ''' </summary>
    ''' 
    Public Function ColumnIsType(ByVal tblNam As String, ByVal colNam As String, ByVal colTyp As String) As Boolean
        ' The type is compared upper-cased, with the length added only for varchar; e.g.
        ' varchar(50) gives "VARCHAR(50)" and nvarchar gives "NVARCHAR", so colTyp must be written
        ' in that form.
        Try
            Dim dt As New DataTable
            FillDataTable(dt, "SELECT DATA_TYPE,CHARACTER_MAXIMUM_LENGTH " & _
                              "FROM INFORMATION_SCHEMA.COLUMNS " & _
                              "WHERE TABLE_NAME='" & Replace(tblNam, "'", "''") & "' AND COLUMN_NAME='" & Replace(colNam, "'", "''") & "'")
            If dt.Rows.Count = 0 Then
                Return False
            Else
                ' Only the first matching row is checked when the table name exists in more than
                ' one schema.
                With dt.Rows(0)
                    Dim Type = .Item("DATA_TYPE").ToString.ToUpper
                    If Type = "VARCHAR" Then
                        Type &= "(" & .Item("CHARACTER_MAXIMUM_LENGTH").ToString & ")"
                    End If
                    If Type = colTyp Then Return True
                End With
            End If
            Return False
        Catch ex As Exception
            Throw New Exception("ColumnIsType: " & tblNam & "," & colNam & "," & colTyp & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Remove Nulls From This Table
    ''' </summary>
    ''' 
    Public Function RemoveNulls(ByVal tblNam As String, ByVal statusText As System.Windows.Forms.StatusBarPanel) As Integer
        If statusText Is Nothing Then
            statusText = New System.Windows.Forms.StatusBarPanel
        End If
        statusText.Text = "Removing Null's From " & tblNam & "..."
        ' DoEvents lets the status text repaint before the whole table is loaded.
        Application.DoEvents()

        Dim Da As New SqlDataAdapter
        Dim Dt As New DataTable(tblNam)
        ' The whole table is loaded, ClearNulls changes the rows in memory, and Update writes back
        ' only the rows it changed, returning their number.
        FillDataTable(Da, Dt, "SELECT * FROM " & QuoteName(tblNam))
        Vbl.ClearNulls(Dt)
        Dim RecordsUpdated As Integer = Update(Da, Dt)
        Da.Dispose()
        Dt.Dispose()
        statusText.Text = ""
        Return RecordsUpdated
    End Function
    ''' <summary>
    ''' Returns Whether The Database Exists On The Server
    ''' </summary>
    ''' 
    Public Function DbExists() As Boolean
        Dim Dt As New DataTable
        ' COUNT(*) always returns one row, so the real answer is the value in that row; the
        ' row-count check only guards against an empty result.
        Dim ExistCount As Integer = FillDataTable(Dt, "SELECT COUNT(*) FROM sys.databases WHERE [name]='" & m_DatabaseName & "'")
        If ExistCount = 0 Then Return False
        If CInt(Dt.Rows(0)(0)) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Get The Database And Log File Size
    ''' </summary>
    ''' 
    Public Sub GetDbFileSizes(ByRef mdfSize As Integer, ByRef ldfSize As Integer)
        ' Assumes sp_helpfile lists the data file first and the log second and returns at least
        ' two rows; each "size" value like "5120 KB" is converted to bytes.
        Dim dt As New DataTable
        FillDataTable(dt, "exec sp_helpfile")
        mdfSize = FileSizeToBytes(dt.Rows(0).Item("size").ToString)
        ldfSize = FileSizeToBytes(dt.Rows(1).Item("size").ToString)
    End Sub
    ''' <summary>
    ''' Get The Row Count For This Sql Table
    ''' </summary>
    ''' 
    Public Function GetRecordCount(ByVal tblNam As String) As Integer
        Try
            Dim Result As Integer = 0
            Dim dt As New DataTable
            FillDataTable(dt, "SELECT COUNT(*) FROM " & QuoteName(tblNam))
            ' TryParse leaves Result at 0 if the value does not parse.
            Integer.TryParse(dt.Rows(0)(0).ToString, Result)
            dt.Dispose()
            Return Result
        Catch ex As Exception
            Throw New Exception("GetRecordCount: " & tblNam & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Get The Server Property
    ''' </summary>
    ''' 
    Public Function GetServerProperty(ByVal getWhat As String) As String
        Dim dt As New DataTable
        ' The property name is sent as a parameter, and Nothing is sent as an empty string.
        Using cmd As New SqlCommand("SELECT SERVERPROPERTY(@propertyName)", m_Connection)
            cmd.Parameters.AddWithValue("@propertyName", If(getWhat, ""))
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        ' A NULL result, e.g. for an unrecognised property, converts to "" and is reported as
        ' "Unknown".
        If dt.Rows(0).Item(0).ToString = "" Then Return "Unknown"
        Return dt.Rows(0).Item(0).ToString
    End Function
    ''' <summary>
    ''' Get The Server Date And Time
    ''' </summary>
    ''' 
    Public Function GetDateTime() As DateTime
        Dim Timed_Stamp As DateTime
        Dim TimeStamp = ExecuteScalar("Select GetDate()")
        ' A value that is not a date gives the default DateTime value.
        If IsDate(TimeStamp) Then Timed_Stamp = TimeStamp Else Timed_Stamp = Nothing
        Return Timed_Stamp
    End Function
    ''' <summary>
    ''' Returns "A" when existing files were attached, "C" when a new database was created, and ""
    ''' when the user cancels or declines; the file paths are built from the chosen folder,
    ''' m_DatabaseName and m_LogName.
    ''' </summary>
    Public Function LocateDb(ByVal defaultPath As String, ByVal statusText As System.Windows.Forms.StatusBarPanel) As String
        Dim lResult As Boolean = True

        Try
            Dim FBD As New FolderBrowserDialog
            FBD.Description = "Please Select The Location To Store Your " & m_DatabaseName & " SQL Database"
            FBD.RootFolder = Environment.SpecialFolder.Desktop
            ' A default path that does not exist falls back to the root of drive C.
            If IO.Directory.Exists(defaultPath) = False Then defaultPath = "C:\"
            FBD.SelectedPath = defaultPath
            If FBD.ShowDialog() = DialogResult.Cancel Then Return ""

            If IO.Directory.Exists(FBD.SelectedPath) = False Then
                MsgBox("Folder " & FBD.SelectedPath & " Does Not Exist", MsgBoxStyle.Critical, Common.OEMNAME)
                Return ""
            End If
            m_MdfPath = Path.Combine(FBD.SelectedPath, m_DatabaseName & ".mdf")
            m_LdfPath = Path.Combine(FBD.SelectedPath, m_LogName & ".ldf")
            FBD = Nothing

            'If The Database Is Already Created Then Attach It - Else Create A New One...
            If File.Exists(m_MdfPath) = True Then
                If lResult = True Then
                    If MsgBox("SQL Database Already Exists" & vbCr & vbCr & m_MdfPath & vbCr & vbCr & "Do You Wish To Use It?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Common.OEMNAME) = MsgBoxResult.No Then
                        Return ""
                    End If

                    statusText.Text = "Attaching " & m_DatabaseName & ", Please Wait..."
                    Application.DoEvents()
                    ' Attaching runs on the connection as it is, with no reopen.
                    Call AttachDb()
                    Return "A"
                End If
            Else
                If MsgBox("Create SQL Database In" & vbCr & vbCr & m_MdfPath & vbCr & vbCr & "Are You Sure?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Common.OEMNAME) = MsgBoxResult.No Then
                    Return ""
                End If

                'The Database Did Not Exist - Create The New Database
                statusText.Text = "Creating " & m_DatabaseName & ", Please Wait..."
                Application.DoEvents()
                ' Reconnecting without a database lets CREATE DATABASE run from a neutral
                ' database.
                Close()
                Open(True)
                Call CreateDb()
                Return "C"
            End If

        Catch ex As Exception
            Throw New Exception("LocateDb: " & defaultPath & vbCr & vbCr & ex.Message)
        End Try

        Return ""
    End Function
    ''' <summary>
    ''' Backup The Database To The Specified File
    ''' </summary>
    ''' 
    Public Function BackupDb(ByVal toFile As String) As Integer
        Try
            ' Deleting the old file first means the backup starts a new file instead of adding to
            ' an existing backup set.
            If File.Exists(toFile) Then File.Delete(toFile)
            Return ExecuteCmd("BACKUP DATABASE " & m_DatabaseName & " TO DISK='" & Replace(toFile, "'", "''") & "'")
        Catch ex As Exception
            Throw New Exception("BackupDb: " & toFile & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Restore The Database From The Specified File
    ''' </summary>
    ''' 
    Public Function RestoreDb(ByVal fromFile As String) As Integer
        Try
            ' MOVE needs the backup's logical file names to equal m_DatabaseName and m_LogName,
            ' and REPLACE overwrites an existing database of that name; single quotes in the paths
            ' are doubled.
            Dim Sql As String = "RESTORE DATABASE " & m_DatabaseName & " FROM DISK='" & Replace(fromFile, "'", "''") & "' WITH MOVE '" & m_DatabaseName & "' To '" & Replace(m_MdfPath, "'", "''") & "', MOVE '" & m_LogName & "'  To '" & Replace(m_LdfPath, "'", "''") & "', REPLACE"
            Return ExecuteCmd(Sql)
        Catch ex As Exception
            Throw New Exception("RestoreDb: " & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Delete The Database
    ''' </summary>
    ''' 
    Public Function DeleteDb() As Integer
        Try
            Return ExecuteCmd("DROP DATABASE " & m_DatabaseName & ";")
        Catch ex As Exception
            Throw New Exception("DeleteDb: " & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Move The Database Files To A Different Directory
    ''' </summary>
    Public Function MoveDatabase() As Boolean

        'Make Sure We Are Running On The Server
        If IsRunningOnClientPC(True) Then
            Return False
        End If

        Dim fbd As New FolderBrowserDialog

        Dim CurrentFolder As String = Path.GetDirectoryName(m_MdfPath)
        Dim NewFolder As String = ""
        With fbd
            .Description = "Please Select The NEW Location To Store Your " & m_DatabaseName & " SQL Database (Currently Stored In: '" & CurrentFolder & "')"
            .SelectedPath = CurrentFolder
            If .ShowDialog = DialogResult.Cancel Then
                Return False
            End If
            NewFolder = .SelectedPath
        End With

        ' Folders are compared without regard to case.
        If NewFolder.ToUpper = CurrentFolder.ToUpper Then
            MsgBox("You Must Choose A Different Location", MsgBoxStyle.Exclamation, Common.OEMNAME)
            Return False
        End If

        If MsgBox("Move Your Database From: " & vbCr & vbCr & CurrentFolder & vbCr & vbCr & "To:" & vbCr & vbCr & NewFolder & vbCr & vbCr & "Are You Sure?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Common.OEMNAME) = MsgBoxResult.No Then
            Return False
        End If

        'Make Sure No One Else Is Modifying Data
        If LoggedInUsers(True) > 1 Then
            Return False
        End If

        Dim NewMdf As String = Path.Combine(NewFolder, Path.GetFileName(m_MdfPath))
        Dim NewLdf As String = Path.Combine(NewFolder, Path.GetFileName(m_LdfPath))
        ' Moving stops before anything is detached if either target file exists.
        If File.Exists(NewMdf) = True Or File.Exists(NewLdf) = True Then
            MsgBox("Can't Move To That Location, The Database Already Exists There", MsgBoxStyle.Information, Common.OEMNAME)
            Return False
        End If

        'Reconnect As Admin, Detach, Move Files And Reattach...
        Close()
        ' The database is detached from a session with no database selected, then both files move,
        ' the paths are updated, it is reattached at the new paths, and the connection is closed.
        Open(True)
        DetachDb()

        File.Move(m_MdfPath, NewMdf)
        File.Move(m_LdfPath, NewLdf)
        m_MdfPath = NewMdf
        m_LdfPath = NewLdf
        AttachDb()

        Close()

        MsgBox(m_ApplicationName & " Will Now Terminate, Please Log Back In", MsgBoxStyle.Information, Common.OEMNAME)
        Return True

    End Function
    ''' <summary>
    ''' Returns Whether The Column Exists
    ''' </summary>
    ''' 
    Public Function ColumnExists(ByVal tblNam As String, ByVal colNam As String) As Boolean
        Dim dt As New DataTable
        FillDataTable(dt, "SELECT COLUMN_NAME " & _
                          "FROM INFORMATION_SCHEMA.COLUMNS " & _
                          "WHERE TABLE_NAME='" & Replace(tblNam, "'", "''") & "' AND COLUMN_NAME='" & Replace(colNam, "'", "''") & "'")

        ' Any matching INFORMATION_SCHEMA row, in any schema, counts as existing.
        If dt.Rows.Count = 0 Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Returns Whether The Table Exists
    ''' </summary>
    Public Function TableExists(ByVal tblNam As String) As Boolean
        Dim dt As New DataTable
        ' Matches the table name alone in sys.tables, in any schema.
        FillDataTable(dt, "SELECT name FROM sys.tables WHERE name='" & Replace(tblNam, "'", "''") & "'")

        If dt.Rows.Count = 0 Then Return False Else Return True
    End Function
    ''' <summary>
    ''' Delete The Table From This Database
    ''' </summary>
    Public Function DeleteTable(ByVal tblNam As String) As Boolean
        ' Returns False without running any SQL when the table is absent.
        If TableExists(tblNam) = False Then Return False
        Try
            ExecuteCmd("DROP TABLE " & QuoteName(tblNam))
            Return True
        Catch ex As Exception
            Throw New Exception("DeleteTable: " & tblNam & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Clears The Table And Returns The Number Of Deleted Rows
    ''' </summary>
    Public Function ClearTable(ByVal tblNam As String) As Integer
        ' The count is read before the DELETE, and that earlier count is what is returned.
        Dim RecordCount As Integer = GetRecordCount(tblNam)
        ExecuteCmd("DELETE " & QuoteName(tblNam))
        Return RecordCount
    End Function
    ''' <summary>
    ''' Returns Whether The Record Exists
    ''' </summary>
    ''' 
    Public Function Find(ByVal tblNam As String, ByRef colNam As String, ByVal value As String) As Boolean
        Dim dt As New DataTable
        ' Table and column go through QuoteName and the value is sent as a quoted string literal;
        ' any matching row returns True.
        Dim Sql As String = "SELECT * FROM " & QuoteName(tblNam) & " WHERE " & QuoteName(colNam) & "='" & Replace(value, "'", "''") & "'"
        If FillDataTable(dt, Sql) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Is The Current Application Being Run From A Server Or Client Pc?
    ''' </summary>
    Public Function IsRunningOnClientPC(ByVal dispMessage As Boolean) As Boolean
        ' The path comes from the server's own file list, so the file exists locally only when
        ' this machine can reach it at that path; an empty path also counts as a client PC.
        If File.Exists(m_MdfPath) = False Then
            If dispMessage Then
                MsgBox("You Cannot Run This Option From An SQL Server Client PC", MsgBoxStyle.Exclamation, Common.OEMNAME)
            End If
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Detach or Attach Database"
    ''' <summary>
    ''' Detach The Database From The Server
    ''' </summary>
    Public Function DetachDb() As Integer
        ' Needs a session that is not using the database, which is why MoveDatabase reopens with
        ' Open(True) first.
        Return ExecuteCmd("master.dbo.sp_detach_db @dbname='" & m_DatabaseName & "'")
    End Function
    ''' <summary>
    ''' Attach The Database To The Server
    ''' </summary>
    Public Function AttachDb() As Integer
        ' Attaches the existing files at m_MdfPath and m_LdfPath under m_DatabaseName.
        Return ExecuteCmd("CREATE DATABASE " & m_DatabaseName & " " & _
                          "ON     " & _
                          "(FILENAME='" & Replace(m_MdfPath, "'", "''") & "') " & _
                          "LOG ON " & _
                          "(FILENAME='" & Replace(m_LdfPath, "'", "''") & "') " & _
                          "FOR ATTACH")
    End Function
#End Region

#Region "Create The Database And Tables If They Don't Exist"
    ''' <summary>
    ''' Create The Database If It Doesn't Exist
    ''' </summary>
    Public Function CreateDb() As Boolean
        ' The logical names become m_DatabaseName and m_LogName, which SHRINKFILE and RESTORE ...
        ' MOVE rely on; the data file starts at 5 MB growing by 512 KB, and the log at 512 KB
        ' growing by 32 KB.
        ExecuteCmd("CREATE DATABASE  " & m_DatabaseName & " " & _
                   "ON PRIMARY " & _
                   "(NAME=" & m_DatabaseName & ", FILENAME='" & Replace(m_MdfPath, "'", "''") & "',SIZE=5MB,   MAXSIZE=UNLIMITED, FILEGROWTH=512KB) " & _
                   "LOG ON     " & _
                   "(NAME=" & m_LogName & ", FILENAME='" & Replace(m_LdfPath, "'", "''") & "',SIZE=512KB, MAXSIZE=UNLIMITED, FILEGROWTH=32KB)")
        ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET RECOVERY SIMPLE")
        SetDbAutoCloseOff()
        ' Always True; a failed ExecuteCmd throws instead.
        Return True
    End Function
#End Region

#Region "Execute A Sql Command"
    ''' <summary>
    ''' Execute The Command Against The Database
    ''' </summary>
    Public Function ExecuteCmd(ByVal sqlStr As String) As Integer
        Try
            Dim cmd As New SqlCommand(sqlStr, m_Connection)
            ' Allows 60 seconds instead of the default 30; ExecuteNonQuery returns rows affected,
            ' or -1 for statements that affect no rows.
            cmd.CommandTimeout = 60
            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("ExecuteCmd: " & sqlStr & vbCr & vbCr & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Execute The Command Against The Database
    ''' </summary>
    Public Function ExecuteScalar(ByVal sqlStr As String) As Object
        Try
            Dim cmd As New SqlCommand(sqlStr, m_Connection)
            ' Returns the first column of the first row, or Nothing when there are no rows; the
            ' default timeout applies.
            Dim RetVal As Object = cmd.ExecuteScalar
            Return RetVal
        Catch ex As Exception
            Throw New Exception("ExecuteScalar: " & sqlStr & vbCr & vbCr & ex.Message)
        End Try
    End Function
#End Region

#Region "Profiler Commands"
    ''' <summary>
    ''' Take The Database Offline
    ''' </summary>
    Public Function SetDbOffline() As Integer
        Return ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET OFFLINE")
    End Function
    ''' <summary>
    ''' Bring The Database Online
    ''' </summary>
    Public Function SetDbOnline() As Integer
        Return ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET ONLINE")
    End Function
    ''' <summary>
    ''' Turn The Database Auto Close Option Off
    ''' </summary>
    Public Function SetDbAutoCloseOff() As Integer
        Return ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET AUTO_CLOSE OFF")
    End Function
    ''' <summary>
    ''' Set The Database To Multi User Or Single User Mode
    ''' </summary>
    Public Function SetDbMultiUser(ByVal makeMultUser As Boolean) As Integer
        ' True sets MULTI_USER and False sets SINGLE_USER on m_DatabaseName.
        If makeMultUser Then
            Return ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET MULTI_USER")
        Else
            Return ExecuteCmd("ALTER DATABASE " & m_DatabaseName & " SET SINGLE_USER")
        End If
    End Function
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Reads the full "filename" paths from sp_helpfile for the current database, taking the first
    ''' row as data and the second as log.
    ''' </summary>
    Private Sub GetPhysicalNames()
        'Get The Database And Log File Locations
        Dim dt As New DataTable
        FillDataTable(dt, "exec sp_helpfile")
        m_MdfPath = dt.Rows(0).Item("filename").ToString
        m_LdfPath = dt.Rows(1).Item("filename").ToString
    End Sub
    ''' <summary>
    ''' Brackets each dot-separated part, removing existing brackets first; e.g. "dbo.My]Table"
    ''' becomes "[dbo].[My]]Table]" and "[dbo].[Orders]" stays the same, and every dot counts as a
    ''' separator.
    ''' </summary>
    Private Function QuoteName(ByVal name As String) As String
        Dim parts() As String = name.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            Dim part As String = parts(i).Trim()
            If part.Length >= 2 AndAlso part.StartsWith("[") AndAlso part.EndsWith("]") Then
                part = part.Substring(1, part.Length - 2).Replace("]]", "]")
            End If
            parts(i) = "[" & part.Replace("]", "]]") & "]"
        Next
        Return String.Join(".", parts)
    End Function
    ''' <summary>
    ''' The last three characters, such as " KB", are cut off before parsing; e.g. "5120 KB" gives
    ''' 5120×1024 = 5,242,880, a value containing "MB" uses 1024×1024, and text that does not parse
    ''' gives 0.
    ''' </summary>
    Private Function FileSizeToBytes(ByVal sizeStr As String) As Integer
        Dim MultiplyFactor As Integer = 1024
        Dim returnValue As Integer = 0
        If sizeStr.Contains("MB") Then MultiplyFactor *= MultiplyFactor
        sizeStr = sizeStr.Substring(0, sizeStr.Length - 3)
        Integer.TryParse(sizeStr, returnValue)
        Return returnValue * MultiplyFactor
    End Function
#End Region

    ''' <summary>
    ''' What Was The Last Identity Added To This Table
    ''' </summary>
    Public Function GetLastIdentity() As String
        ' @@IDENTITY is the last identity value made in this connection's session, in any table;
        ' NULL comes back as an empty string.
        Dim dt As New DataTable
        FillDataTable(dt, "SELECT @@Identity")
        Return dt.Rows(0).Item(0).ToString
    End Function

End Class

Imports System.Data.SqlClient

''' <summary>
''' Runs against the SQL Server stand-in that test.sh starts (IXRORIO_SQL_SERVER).
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SqlServerTests

    ''' <summary>
    ''' Read once when the class is first used, so every connection in the fixture points at this
    ''' one server name.
    ''' </summary>
    Private Shared ReadOnly Server As String = Environment.GetEnvironmentVariable("IXRORIO_SQL_SERVER")

    <SetUp>
    Public Sub NeedsTheStandIn()
        ' Assume makes each test inconclusive rather than failed when the server variable is
        ' unset.
        Assume.That(Server, [Is].Not.Null, "run through test.sh, which starts the SQL Server stand-in")
    End Sub

    Private Function Connect(ByVal application As String, Optional ByVal database As String = "", Optional ByVal logName As String = "") As SqlServer
        Dim Sql As New SqlServer(Enums.SQLAuthentication.SqlServer, Server, application, database, "sa", "secret", logName, "")
        Assert.IsTrue(Sql.Open())
        Return Sql
    End Function

    <Test>
    Public Sub OpenWithEitherCredentials()
        Dim Sql As SqlServer = Connect("OpenTest")
        Assert.AreEqual(ConnectionState.Open, Sql.Connection.State)
        ' GetFullPath resolves the relative folder against the current working directory; with no
        ' database named, MdfPath is expected to point at master.mdf there.
        Assert.AreEqual(IO.Path.Combine(IO.Path.GetFullPath("tests/bin/sqldata"), "master.mdf"), Sql.MdfPath)
        Sql.Close()

        Sql = New SqlServer("Server=" & Server & ";User Id=sa;Password=secret;Application Name=OpenTest")
        Assert.IsTrue(Sql.Open())
        StringAssert.Contains("User Id=sa;Password=secret;", Sql.ConnectionString)
        Sql.Close()

        ' MsgBoxCloser gathers the text of each message box shown inside the Using, and Single
        ' fails unless exactly one appeared.
        Using Closer As New MsgBoxCloser
            ' The two-argument constructor uses Windows authentication, which cannot sign in here,
            ' so Open returns False and shows one error box.
            Assert.IsFalse(New SqlServer(Server, "OpenTest").Open(), "no sign-in service for Windows authentication")
            StringAssert.StartsWith("Error Opening SQL Server", Closer.Texts.Single)
        End Using
        Using Closer As New MsgBoxCloser
            ' Connect0 builds without opening, so Open can be watched failing on an unknown
            ' database; the error text must name the database yet leave the password out.
            Assert.IsFalse(Connect0("NoSuchDb").Open())
            StringAssert.Contains("NoSuchDb", Closer.Texts.Single)
            StringAssert.DoesNotContain("secret", Closer.Texts.Single, "the password is not shown")
        End Using
    End Sub

    Private Function Connect0(ByVal database As String) As SqlServer
        Return New SqlServer(Enums.SQLAuthentication.SqlServer, Server, "OpenTest", database, "sa", "secret", "", "")
    End Function

    <Test>
    Public Sub FillInsertUpdateDeleteRoundTrip()
        Dim Sql As SqlServer = Connect("RoundTrip")
        Sql.ExecuteCmd("CREATE TABLE Stock (Code VARCHAR(10) PRIMARY KEY, Name VARCHAR(30), Added DATETIME, Price DECIMAL(10,2), Qty INT)")
        ' da starts as Nothing and the same variable then goes to Insert and Update, so those work
        ' through whatever adapter FillDataTable leaves in it.
        Dim da As SqlDataAdapter = Nothing
        Dim dt As New DataTable("Stock")
        ' Filling from the empty table returns 0 rows but gives dt the table's five columns, which
        ' the Rows.Add calls below depend on.
        Assert.AreEqual(0, Sql.FillDataTable(da, dt, "SELECT * FROM Stock"))
        dt.Rows.Add("A1", "Apples", #1/2/2024#, 1.25D, 10)
        dt.Rows.Add("B2", Nothing, #3/4/2024 10:30:00 AM#, 20D, 3)
        Assert.AreEqual(2, Sql.Insert(da, dt))

        dt = New DataTable("Stock")
        ' A fresh DataTable is filled so the asserts read what the server stored rather than the
        ' rows still in memory; ORDER BY fixes A1 as row 0.
        Sql.FillDataTable(da, dt, "SELECT * FROM Stock ORDER BY Code")
        Assert.AreEqual(New Object() {"A1", "Apples", #1/2/2024#, 1.25D, 10}, dt.Rows(0).ItemArray)
        dt.PrimaryKey = New DataColumn() {dt.Columns("Code")}
        ' Once the key is set on the filled table, adding a second A1 row breaks uniqueness and
        ' throws.
        Assert.Throws(Of ConstraintException)(Sub() dt.Rows.Add("A1"), "the filled table keeps its constraints")
        ' The row went in with Nothing as its name; reading it back from the server gives an empty
        ' string, not DBNull.
        Assert.AreEqual("", dt.Rows(1)("Name"), "Insert clears the nulls first")
        Assert.AreEqual(#3/4/2024 10:30:00 AM#, dt.Rows(1)("Added"))

        dt.Rows(1)("Name") = "Bananas"
        dt.Rows(1)("Qty") = 4
        Assert.AreEqual(1, Sql.Update(da, dt))
        ' Delete takes a SELECT that picks the rows and returns how many went, leaving only B2 for
        ' the final fill.
        Assert.AreEqual(1, Sql.Delete("SELECT * FROM Stock WHERE Code = 'A1'"))
        dt = New DataTable
        Sql.FillDataTable(dt, "SELECT Name, Qty FROM Stock")
        Assert.AreEqual(New Object() {"Bananas", 4}, dt.Rows.Cast(Of DataRow).Single.ItemArray)
        Sql.Close()
    End Sub

    <Test>
    Public Sub TableAndColumnQueries()
        Dim Sql As SqlServer = Connect("Queries")
        Sql.ExecuteCmd("CREATE TABLE [Odd Name] (Id INTEGER PRIMARY KEY AUTOINCREMENT, Label VARCHAR(20), Note TEXT)")
        Sql.ExecuteCmd("INSERT INTO [Odd Name] (Label) VALUES ('x'); INSERT INTO [Odd Name] (Label) VALUES ('it''s')")
        Assert.AreEqual("2", Sql.GetLastIdentity)
        Assert.AreEqual(-1, Sql.ExecuteCmd("CREATE INDEX LabelIndex ON [Odd Name] (Label)"), "no rows change")
        ' TableExists and ColumnExists take the bare name with its space, while ClearTable below
        ' is given the bracketed form.
        Assert.IsTrue(Sql.TableExists("Odd Name"))
        Assert.IsFalse(Sql.TableExists("Missing"))
        Assert.IsTrue(Sql.ColumnExists("Odd Name", "Label"))
        Assert.IsFalse(Sql.ColumnExists("Odd Name", "Nope"))
        Assert.IsTrue(Sql.ColumnIsType("Odd Name", "Label", "VARCHAR(20)"))
        Assert.IsFalse(Sql.ColumnIsType("Odd Name", "Label", "VARCHAR(10)"))
        Assert.IsTrue(Sql.ColumnIsType("Odd Name", "Note", "TEXT"))
        Assert.AreEqual(2, Sql.GetRecordCount("Odd Name"))
        ' Find is given the raw value with its apostrophe, which the insert above stored from a
        ' doubled quote.
        Assert.IsTrue(Sql.Find("Odd Name", "Label", "it's"))
        Assert.IsFalse(Sql.Find("Odd Name", "Label", "y"))
        Assert.AreEqual(2, Sql.ClearTable("[Odd Name]"))
        Assert.AreEqual(0, Sql.GetRecordCount("Odd Name"))
        ' DeleteTable returns True when it drops the table and False once the table no longer
        ' exists.
        Assert.IsTrue(Sql.DeleteTable("Odd Name"))
        Assert.IsFalse(Sql.DeleteTable("Odd Name"))
        ' NUnit's Assert.Throws wants the exact type, so ExecuteCmd must raise a plain Exception
        ' whose message carries the server's error text.
        Dim Ex As Exception = Assert.Throws(Of Exception)(Sub() Sql.ExecuteCmd("SELECT * FROM Missing"))
        StringAssert.Contains("no such table: Missing", Ex.Message)
        Sql.Close()
    End Sub

    <Test>
    Public Sub VersionAndDateTime()
        Dim Sql As SqlServer = Connect("Version")
        ' Version is expected to be productversion followed by " (SQL Server Unknown)", and an
        ' unknown property name yields "Unknown".
        Dim Version As String = Sql.GetServerProperty("productversion")
        Assert.AreEqual(Version & " (SQL Server Unknown)", Sql.Version)
        Assert.AreEqual("Unknown", Sql.GetServerProperty("NoSuchProperty"))
        Assert.That(Sql.GetDateTime, [Is].EqualTo(Date.Now).Within(1).Minutes)
        Sql.Close()
    End Sub

    <Test>
    Public Sub CreateBackupAndRestoreADatabase()
        ' The apostrophe in the folder name checks that paths survive quoting inside the SQL the
        ' class builds; the Guid keeps runs apart.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "ixrorio-o'neil-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Dim Sql As New SqlServer(Enums.SQLAuthentication.SqlServer, Server, "Backup", "Shop", "sa", "secret", "Shop_log", "")
        Assert.IsTrue(Sql.Open(True))
        Assert.IsFalse(Sql.DbExists)
        ' Every message box is answered Yes: first the folder browser, then the prompt to create
        ' the database in that folder.
        Using Closer As New MsgBoxCloser(DialogResult.Yes)
            Assert.AreEqual("C", Sql.LocateDb(Folder, New StatusBarPanel))
            Assert.AreEqual("Browse For Folder", Closer.Texts(0))
            StringAssert.StartsWith("Create SQL Database In", Closer.Texts(1))
        End Using
        Assert.IsTrue(Sql.DbExists)
        Assert.IsTrue(IO.File.Exists(IO.Path.Combine(Folder, "Shop_log.ldf")))

        Sql.Close()
        Assert.IsTrue(Sql.Open())
        Assert.AreEqual(IO.Path.Combine(Folder, "Shop.mdf"), Sql.MdfPath)
        Sql.ExecuteCmd("CREATE TABLE Orders (Id INT PRIMARY KEY, Item VARCHAR(20))")
        Sql.ExecuteCmd("INSERT INTO Orders VALUES (1, 'Tea'); INSERT INTO Orders VALUES (2, 'Cake')")
        Dim Backup As String = IO.Path.Combine(Folder, "Shop.bak")
        ' Backup, delete one row, restore: the count going from 1 back to 2 shows the restore
        ' replaced the live data.
        Sql.BackupDb(Backup)
        Sql.ExecuteCmd("DELETE FROM Orders WHERE Id = 2")
        Assert.AreEqual(1, Sql.GetRecordCount("Orders"))
        Sql.RestoreDb(Backup)
        Assert.AreEqual(2, Sql.GetRecordCount("Orders"))
        Assert.IsTrue(Sql.Find("Orders", "Item", "Cake"))
        Dim Data As Integer, Log As Integer
        Sql.GetDbFileSizes(Data, Log)
        Assert.AreEqual(New IO.FileInfo(Sql.MdfPath).Length, Data)

        Sql.Close()
        Sql.Open(True)
        Sql.DetachDb()
        Assert.IsFalse(Sql.DbExists)
        Sql.AttachDb()
        Assert.IsTrue(Sql.DbExists)
        Sql.DeleteDb()
        Assert.IsFalse(Sql.DbExists)
        Assert.IsFalse(IO.File.Exists(IO.Path.Combine(Folder, "Shop.mdf")))
        Sql.Close()
        IO.Directory.Delete(Folder, True)
    End Sub

    <Test>
    Public Sub LoggedInUsersCountsOneApplication()
        Dim First As SqlServer = Connect("Counted")
        Dim Second As SqlServer = Connect("Counted")
        Dim Other As SqlServer = Connect("NotCounted")
        Dim Users As DataTable = Nothing
        ' Only the two Counted connections are counted, yet the Users table lists every session,
        ' NotCounted included.
        Assert.AreEqual(2, First.LoggedInUsers(False, Users, False))
        Assert.IsTrue(Users.Rows.Cast(Of DataRow).Any(Function(r) r("program_name").ToString = "NotCounted"))
        Using Closer As New MsgBoxCloser
            ' With True, another Counted user present brings up a refusal message, and the count
            ' is still returned.
            Assert.AreEqual(2, First.LoggedInUsers(True))
            StringAssert.StartsWith("You Cannot Perform This Task", Closer.Texts.Single)
        End Using
        Second.Close()
        ' Closing Second drops the count to 1, so the caller's own connection is part of the
        ' count.
        Assert.AreEqual(1, First.LoggedInUsers())
        First.Close()
        Other.Close()
    End Sub

End Class

Imports System.IO

<TestFixture>
Public Class VblTests

    <Test>
    Public Sub TextNumberAndDateFunctions()
        ' NiceText trims both ends and title-cases each word, with a capital after a Mc prefix and
        ' after an apostrophe.
        Assert.AreEqual("John McDonald O'Neil", Vbl.NiceText("  JOHN MCDONALD o'neil "))
        ' The argument is seconds: 65 is one minute five, and 3725 is 3600 + 120 + 5, which adds
        ' an hours field.
        Assert.AreEqual("1:05", Vbl.FormatTime(65))
        Assert.AreEqual("1:02:05", Vbl.FormatTime(3725))
        Assert.AreEqual(9600, Vbl.BaudRate(5))
        Assert.AreEqual(0, Vbl.BaudRate(2.5))
        ' The digits after the point are minutes, not a fraction: 1.30 is 60 + 30 = 90.
        Assert.AreEqual(90, Vbl.HrsToMin("1.30"))
        ' 105 minutes is 1 hour 45, written 1.45 by default or as decimal hours 1.75 with True;
        ' -90.5 keeps its sign and loses the half minute, giving -1.30.
        Assert.AreEqual(1.45, Vbl.MinToHrs(105), 0.0001)
        Assert.AreEqual(1.75, Vbl.MinToHrs(105, True), 0.0001)
        Assert.AreEqual(-1.3, Vbl.MinToHrs(-90.5, False), 0.0001)
        Assert.AreEqual("10", Vbl.CalculateAge(Date.Today.AddYears(-10), True))
        Assert.AreEqual("5 Days Ago", Vbl.CalculateAge(Date.Today.AddDays(-5)))
        Assert.AreEqual(#2/29/2024#, Vbl.LastDayOfMonth(#2/10/2024#))
        Assert.AreEqual(#12/31/2023#, Vbl.LastDayOfMonth(#12/1/2023#))
        ' Each pair brackets the input where the result steps from 0 to 15: between 2 and 3 when
        ' the second argument is 2, between 12 and 13 when it is 1.
        Assert.AreEqual(15, Vbl.RoundHours(3, 2, 2, 15))
        Assert.AreEqual(0, Vbl.RoundHours(2, 2, 2, 15))
        Assert.AreEqual(15, Vbl.RoundHours(13, 1, 2, 15))
        Assert.AreEqual(0, Vbl.RoundHours(12, 1, 2, 15))
        Assert.IsTrue(Vbl.IsValidDate(#1/1/2000#))
        Assert.IsFalse(Vbl.IsValidDate(Date.MinValue))
        Assert.IsFalse(Vbl.IsValidDate("not a date"))
        ' A drive-rooted path with backslashes passes; an empty segment from a doubled backslash,
        ' or a relative path with forward slashes, fails.
        Assert.IsTrue(Vbl.IsValidPath("C:\temp\file.txt"))
        Assert.IsFalse(Vbl.IsValidPath("C:\temp\\file.txt"))
        Assert.IsFalse(Vbl.IsValidPath("temp/file.txt"))
    End Sub

    <Test>
    Public Sub ReadCsvThenClearNulls()
        Dim FileName As String = Path.GetTempFileName
        ' The quoted name holds a comma that must not split the field, and the second data row
        ' breaks both typed columns.
        File.WriteAllText(FileName, "Id,Name,Born" & vbLf & "1,""Smith, John"",2000-01-31" & vbLf & "x2,Jones,never" & vbLf)
        ' True reads the first line as headers; with the given type array, Id comes back as
        ' Integer and Born as a date.
        Dim dt As DataTable = Vbl.ReadCSVIntoDataTable(FileName, True, New Integer() {1, 0, 4})
        File.Delete(FileName)
        Assert.AreEqual(2, dt.Rows.Count)
        Assert.AreEqual(GetType(Integer), dt.Columns("Id").DataType)
        Assert.AreEqual("Smith, John", dt.Rows(0)("Name"))
        Assert.AreEqual(#1/31/2000#, dt.Rows(0)("Born"))
        ' An unparsable value in the Integer column becomes 0, while an unparsable date becomes
        ' DBNull.
        Assert.AreEqual(0, dt.Rows(1)("Id"))
        Assert.IsTrue(IsDBNull(dt.Rows(1)("Born")))

        dt.Rows(0)("Name") = DBNull.Value
        ' ClearNulls turns the null text field into "" and clears this early date to DBNull,
        ' leaving the already-null date null.
        dt.Rows(0)("Born") = #6/1/1900#
        Vbl.ClearNulls(dt)
        Assert.AreEqual("", dt.Rows(0)("Name"))
        Assert.IsTrue(IsDBNull(dt.Rows(0)("Born")))
        Assert.IsTrue(IsDBNull(dt.Rows(1)("Born")))
    End Sub

    <Test>
    Public Sub FillTableCountriesAndCurrencies()
        Dim Countries As DataTable = Vbl.FillTable(Enums.FillWith.Countries)
        Assert.AreEqual("", Countries.Rows(0)("Code"))
        Dim UK As DataRow = Countries.Select("Code = 'GB'")(0)
        Assert.AreEqual("United Kingdom", UK("Name"))
        Assert.AreEqual("GBR", UK("3DigitCode"))
        ' Select with no filter returns every row, the blank one included; its empty code passes
        ' because ToUpperInvariant leaves it empty.
        Assert.IsTrue(Countries.Select.All(Function(r) r("Code").ToString = r("Code").ToString.ToUpperInvariant), "ISO codes are capitals")
        Dim Currencies As DataTable = Vbl.FillTable(Enums.FillWith.CurrencyCodes)
        Assert.AreEqual(New String() {"Code", "Currency"}, Currencies.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.AreEqual("UAE Dirham", Currencies.Select("Code = 'AED'")(0)("Currency"))
    End Sub

    <Test>
    Public Sub FilesAndTables()
        ' The named form returns that name inside the temp folder; the no-argument form must name
        ' a file that does not exist.
        Dim FileName As String = Vbl.GetTempFileName("ixrorio-size.txt")
        Assert.AreEqual(Path.Combine(Path.GetTempPath, "ixrorio-size.txt"), FileName)
        File.WriteAllText(FileName, New String("x"c, 1234))
        Assert.AreEqual(1234, Vbl.GetFileSize(FileName))
        Assert.AreEqual(String.Format("{0:N0} Bytes", 1234), Vbl.FileSize(FileName))
        Vbl.GetTempFileName("ixrorio-size.txt")
        Assert.IsFalse(File.Exists(FileName), "an existing file of that name is removed")
        Assert.IsFalse(File.Exists(Vbl.GetTempFileName))

        Dim Library As String = GetType(Vbl).Assembly.Location
        ' True puts the file name and ", v" before the version read from the file; a missing file
        ' gives the marker text instead.
        Assert.AreEqual("IXRORIO.Controls.dll, v" & FileVersionInfo(Library), Vbl.GetFileVersion(Library, True))
        Assert.AreEqual("*** Missing ***", Vbl.GetFileVersion("no-such-file.dll", False))

        Dim Writer As New StreamWriter(New MemoryStream)
        Assert.IsTrue(Vbl.IsSWOpen(Writer))
        Writer.Close()
        Assert.IsFalse(Vbl.IsSWOpen(Writer))
        Assert.IsFalse(Vbl.IsSWOpen(Nothing))

        Assert.AreEqual(0, Vbl.FillTable(Enums.FillWith.Normal).Columns.Count)
        Assert.AreEqual(New Object() {"SMTP", "Outlook"}, Vbl.FillTable(Enums.FillWith.EmailMethod).Rows.Cast(Of DataRow).Select(Function(r) r(0)).ToArray)
        Assert.AreEqual(3, Vbl.FillTable(Enums.FillWith.SMTPDeliveryMethod).Rows.Count)
        Assert.AreEqual("SQL Server Authentication", Vbl.FillTable(Enums.FillWith.SQLAuthentication).Rows(1)(0))
        Dim Colours As DataRow() = Vbl.FillTable(Enums.FillWith.KnownColors).Select
        Assert.AreEqual("", Colours(0)(0))
        Assert.IsTrue(Colours.Any(Function(r) r(0).ToString = "Red"))
        Assert.IsFalse(Colours.Any(Function(r) r(0).ToString = "Transparent" OrElse r(0).ToString = "Control"))
        Dim Printers As DataTable = Vbl.FillTable(Enums.FillWith.InstalledPrinters)
        Assert.AreEqual("", Printers.Rows(0)(0))
        Assert.IsTrue(Printers.Select.Any(Function(r) r(0).ToString = "IXRORIO_Test"), "the CUPS queue that test.sh adds")
    End Sub

    ''' <summary>
    ''' Full qualification is needed because this helper's own name hides the Diagnostics type
    ''' inside the class.
    ''' </summary>
    Private Shared Function FileVersionInfo(ByVal fileName As String) As String
        Return Diagnostics.FileVersionInfo.GetVersionInfo(fileName).FileVersion
    End Function

    <Test>
    Public Sub SystemQueries()
        ' The full version has four dotted parts and the short form is a prefix of it; given an
        ' assembly, that assembly's own version is reported.
        Assert.AreEqual(4, Vbl.AppVersion(True).Split("."c).Length)
        StringAssert.StartsWith(Vbl.AppVersion & ".", Vbl.AppVersion(True))
        Assert.AreEqual(GetType(Vbl).Assembly.GetName.Version.ToString, Vbl.AppVersion(True, GetType(Vbl).Assembly))
        ' ShellAndWait returns the program's exit code, here 3, and throws when the program cannot
        ' be started.
        Assert.AreEqual(3, Vbl.ShellAndWait("/bin/sh", "-c ""exit 3"""))
        Assert.Throws(Of Exception)(Sub() Vbl.ShellAndWait("/no/such/program"))
        ' Running the call on a task with a ten-second Wait turns a hang on 200000 bytes of output
        ' into a failed assert instead of a stuck run.
        Dim Chatty As Threading.Tasks.Task(Of Integer) = Threading.Tasks.Task.Run(Function() Vbl.ShellAndWait("/bin/sh", "-c ""head -c 200000 /dev/zero"""))
        Assert.IsTrue(Chatty.Wait(10000), "a program that writes more than a pipe holds")
        Assert.AreEqual(Net.Sockets.AddressFamily.InterNetwork, Net.IPAddress.Parse(Vbl.GetLocalIPV4).AddressFamily)
        Assert.IsFalse(Vbl.IsRunningInIDE)
        Dim Wow64 As Integer = -1
        Assert.IsTrue(Api32.IsWow64Process(Api32.GetCurrentProcess, Wow64), "kernel32 calls reach their stand-in")
        Assert.AreEqual(Environment.Is64BitOperatingSystem, Vbl.Is64BitSystem)
        Environment.SetEnvironmentVariable("ProgramFiles(x86)", "/opt/x86")
        ' A 64-bit process, where IntPtr.Size is 8, reports the variable just set; a 32-bit one
        ' gets ProgramFiles.
        Assert.AreEqual(If(IntPtr.Size = 8, "/opt/x86", Environment.GetEnvironmentVariable("ProgramFiles")), Vbl.ProgramFilesx86)
        ' Passing an ordinary object that is not a COM object must not throw.
        Vbl.ReleaseCOMObject(New Object)

        Dim Mail As String = "SOFTWARE\Clients\Mail"
        ' DeleteSubKeyTree with False does not throw when the key is absent, so the no-client text
        ' is checked from a known start; the key's default value is then read as the client name.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Mail, False)
        Assert.AreEqual("(No Email Client Installed)", Vbl.EmailClient)
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Mail).SetValue("", "Mail Reader")
        Assert.AreEqual("Mail Reader", Vbl.EmailClient)
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Mail, False)
    End Sub

    <Test>
    Public Sub ResourcesAndSound()
        Dim Find As Bitmap = Vbl.LoadResourceBmp("Find.png")
        Assert.AreEqual(New Size(16, 16), Find.Size)
        ' Half of 16 is 8; at 0.01 the size falls under one pixel and the call throws.
        Assert.AreEqual(New Size(8, 8), Vbl.ResizeBmp(Find, 0.5).Size)
        Assert.Throws(Of Exception)(Sub() Vbl.ResizeBmp(Find, 0.01))
        Dim Missing As Exception = Assert.Throws(Of Exception)(Sub() Vbl.LoadResourceBmp("Nothing.png"))
        StringAssert.StartsWith("LoadResourceBitmap: Nothing.png", Missing.Message)

        Dim SoundFile As String = Environment.GetEnvironmentVariable("IXRORIO_SOUND_FILE")
        Assume.That(SoundFile, [Is].Not.Null, "run through test.sh, which sets the sound stand-in")
        Dim Wave As String = Path.Combine(Path.GetTempPath, "ixrorio-tone.wav")
        Using Source As Stream = GetType(Vbl).Assembly.GetManifestResourceStream("IXRORIO.Controls.Buzzer.wav"), Target As FileStream = File.Create(Wave)
            Source.CopyTo(Target)
        End Using
        ' Deleting the output file first means a non-empty file afterwards shows this PlaySound
        ' call wrote it.
        File.Delete(SoundFile)
        Vbl.PlaySound(Wave, True)
        Assert.Greater(New FileInfo(SoundFile).Length, 0)
        Assert.Throws(Of Exception)(Sub() Vbl.PlaySound("/no/such.wav", True))
    End Sub

End Class

Imports System.IO

<TestFixture>
Public Class VblTests

    <Test>
    Public Sub TextNumberAndDateFunctions()
        Assert.AreEqual("John McDonald O'Neil", Vbl.NiceText("  JOHN MCDONALD o'neil "))
        Assert.AreEqual("1:05", Vbl.FormatTime(65))
        Assert.AreEqual("1:02:05", Vbl.FormatTime(3725))
        Assert.AreEqual(9600, Vbl.BaudRate(5))
        Assert.AreEqual(0, Vbl.BaudRate(2.5))
        Assert.AreEqual(90, Vbl.HrsToMin("1.30"))
        Assert.AreEqual(1.45, Vbl.MinToHrs(105), 0.0001)
        Assert.AreEqual(1.75, Vbl.MinToHrs(105, True), 0.0001)
        Assert.AreEqual(-1.3, Vbl.MinToHrs(-90.5, False), 0.0001)
        Assert.AreEqual("10", Vbl.CalculateAge(Date.Today.AddYears(-10), True))
        Assert.AreEqual("5 Days Ago", Vbl.CalculateAge(Date.Today.AddDays(-5)))
        Assert.AreEqual(#2/29/2024#, Vbl.LastDayOfMonth(#2/10/2024#))
        Assert.AreEqual(#12/31/2023#, Vbl.LastDayOfMonth(#12/1/2023#))
        Assert.AreEqual(15, Vbl.RoundHours(3, 2, 2, 15))
        Assert.AreEqual(0, Vbl.RoundHours(2, 2, 2, 15))
        Assert.AreEqual(15, Vbl.RoundHours(13, 1, 2, 15))
        Assert.AreEqual(0, Vbl.RoundHours(12, 1, 2, 15))
        Assert.IsTrue(Vbl.IsValidDate(#1/1/2000#))
        Assert.IsFalse(Vbl.IsValidDate(Date.MinValue))
        Assert.IsFalse(Vbl.IsValidDate("not a date"))
        Assert.IsTrue(Vbl.IsValidPath("C:\temp\file.txt"))
        Assert.IsFalse(Vbl.IsValidPath("C:\temp\\file.txt"))
        Assert.IsFalse(Vbl.IsValidPath("temp/file.txt"))
    End Sub

    <Test>
    Public Sub ReadCsvThenClearNulls()
        Dim FileName As String = Path.GetTempFileName
        File.WriteAllText(FileName, "Id,Name,Born" & vbLf & "1,""Smith, John"",2000-01-31" & vbLf & "x2,Jones,never" & vbLf)
        Dim dt As DataTable = Vbl.ReadCSVIntoDataTable(FileName, True, New Integer() {1, 0, 4})
        File.Delete(FileName)
        Assert.AreEqual(2, dt.Rows.Count)
        Assert.AreEqual(GetType(Integer), dt.Columns("Id").DataType)
        Assert.AreEqual("Smith, John", dt.Rows(0)("Name"))
        Assert.AreEqual(#1/31/2000#, dt.Rows(0)("Born"))
        Assert.AreEqual(0, dt.Rows(1)("Id"))
        Assert.IsTrue(IsDBNull(dt.Rows(1)("Born")))

        dt.Rows(0)("Name") = DBNull.Value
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
        Dim Currencies As DataTable = Vbl.FillTable(Enums.FillWith.CurrencyCodes)
        Assert.AreEqual(New String() {"Code", "Currency"}, Currencies.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray)
        Assert.AreEqual("UAE Dirham", Currencies.Select("Code = 'AED'")(0)("Currency"))
    End Sub

End Class

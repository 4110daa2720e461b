Imports IXRORIO.LorraNix
Imports Itp.WinForms.ListControls

''' <summary>
''' Checks the ItComboBox family and the ItComboFillers helpers: file-name, checked, colour and
''' plain multi-column combos, the fill routines, and the search that steps through matches. Host
''' comes from HostedTests, and Add sizes each combo and places it there so that drop-downs and
''' screen clicks work. ClickCheckBox turns a row number into a screen point on the dropped-down
''' list and clicks it. The checked-combo rules are therefore tested through the same mouse path a
''' user takes.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class LorraNixTests
    Inherits HostedTests

    ''' <summary>
    ''' Returns the same instance it was given, so a combo can be created, placed and assigned in
    ''' one line.
    ''' </summary>
    Private Function Add(Of T As Control)(ByVal combo As T) As T
        combo.SetBounds(10, 10, 240, 21)
        Host.Controls.Add(combo)
        Return combo
    End Function

    ''' <summary>
    ''' Drops the list down and clicks a row's check box with the pointer, as a user does.
    ''' </summary>
    Private Shared Sub ClickCheckBox(ByVal combo As ItComboBox, ByVal row As Integer)
        If Not combo.DroppedDown Then combo.DroppedDown = True
        Pump(200)
        ' x is half a row height in, on the check box; y starts below the combo, skips the header
        ' when ColumnHeaders is on, then adds whole rows and half a row. With row height 16, no
        ' header and height 21, row 2 gives y = 21 + 1 + 32 + 8 = 62.
        Dim Target As Point = combo.PointToScreen(New Point(1 + combo.PreferredRowHeight \ 2, combo.Height + 1 + If(combo.ColumnHeaders, combo.HeaderHeight, 0) + row * combo.PreferredRowHeight + combo.PreferredRowHeight \ 2))
        ClickAt(Target)
    End Sub

    <Test>
    Public Sub FileNameComboSortsByNameAndListsPaths()
        Dim Combo As ItFileNameCombo = Add(New ItFileNameCombo)
        ' Fill with True sorts on file name (alpha, mid, zeta) while column 1 keeps the full
        ' paths; column 0 has zero width and carries the sort indicator.
        Combo.Fill(New String() {"/tmp/b/zeta.txt", "/usr/alpha.doc", "/var/log/mid.log"}, True)
        Assert.AreEqual(3, Combo.Rows)
        Assert.AreEqual(New Object() {"/usr/alpha.doc", "/var/log/mid.log", "/tmp/b/zeta.txt"}, Enumerable.Range(0, 3).Select(Function(r) Combo.Columns(1)(r)).ToArray)
        Assert.AreEqual(0, Combo.Columns(0).Width)
        Assert.AreEqual(SortIndicator.Ascending, Combo.Columns(0).SortIndicator)
        ' Column 1 is as wide as the longest path's text plus 3 pixels.
        Assert.AreEqual(TextRenderer.MeasureText("/var/log/mid.log", Combo.Font).Width + 3, Combo.Columns(1).Width)
        Assert.AreEqual(Combo.Width, Combo.DropDownWidth)
    End Sub

    <Test>
    Public Sub CheckedComboRulesWithTheAllRow()
        Dim Combo As ItCheckedCombo = Add(New ItCheckedCombo With {.DisplayColumn = 1})
        Dim dt As New DataTable("Regions")
        dt.Columns.Add("Code")
        dt.Columns.Add("Name")
        dt.Rows.Add("N", "North")
        dt.Rows.Add("S", "South")
        dt.Rows.Add("E", "East")
        ' The string lists codes to check; CheckedItems returns codes in sorted order, and Text
        ' joins the display column with a comma and a space.
        Combo.Fill(dt, "N,E", True)
        Assert.AreEqual("E,N", Combo.CheckedItems)
        Assert.AreEqual("East, North", Combo.Text)

        ' Rows after the key sort: (All Regions), E, N, S.
        ClickCheckBox(Combo, 3)
        Assert.AreEqual("E,N,S", Combo.CheckedItems)
        ' Clicking the All row clears every code and shows the All caption instead of an empty
        ' text.
        ClickCheckBox(Combo, 0)
        Assert.AreEqual("", Combo.CheckedItems)
        Assert.AreEqual("(All Regions)", Combo.Text)
        ClickCheckBox(Combo, 0)
        Assert.AreEqual("(All Regions)", Combo.Text, "the All row stays checked")
        ' Row 2 is N, and checking it while All is checked leaves N alone.
        ClickCheckBox(Combo, 2)
        Assert.AreEqual("N", Combo.CheckedItems)
        Assert.AreEqual("North", Combo.Text)
        ClickCheckBox(Combo, 2)
        Assert.AreEqual("(All Regions)", Combo.Text, "unchecking the last row checks All again")
        Assert.AreEqual(-1, Combo.SelectedIndex, "a check box click does not select")
    End Sub

    <Test>
    Public Sub CheckedComboLimits()
        ' With MaxCheckedItems 1, checking c replaces b, and clicking c again cannot leave nothing
        ' checked.
        Dim Combo As ItCheckedCombo = Add(New ItCheckedCombo With {.MaxCheckedItems = 1})
        Combo.Fill(New String() {"a", "b", "c", "d"}, "b")
        Assert.AreEqual("b", Combo.CheckedItems)
        ClickCheckBox(Combo, 2)
        Assert.AreEqual("c", Combo.CheckedItems, "one at a time")
        ClickCheckBox(Combo, 2)
        Assert.AreEqual("c", Combo.CheckedItems, "the last checked row stays")

        ' With a limit of 3, CheckItems keeps the first three listed, and a click on a fourth row
        ' is refused.
        Combo.MaxCheckedItems = 3
        Combo.CheckItems("a,b,c,d")
        Assert.AreEqual("a,b,c", Combo.CheckedItems)
        ClickCheckBox(Combo, 3)
        Assert.AreEqual("a,b,c", Combo.CheckedItems)
        Assert.AreEqual("a, b, c", Combo.Text)
        Combo.CheckItems("x")
        Assert.AreEqual("a", Combo.CheckedItems, "nothing found checks the first row")
    End Sub

    <Test>
    Public Sub ColorComboWithAndWithoutTransparent()
        Dim Combo As ItColorCombo = Add(New ItColorCombo)
        ' Fill(True) includes Transparent and Fill(False) leaves out exactly that one row.
        Combo.Fill(True)
        Dim All As Integer = Combo.Rows
        Assert.AreNotEqual(-1, Combo.Find(0, "Transparent", CompareMethod.EqualTo, False))
        Combo.Fill(False)
        Assert.AreEqual(All - 1, Combo.Rows)
        Assert.AreEqual(-1, Combo.Find(0, "Transparent", CompareMethod.EqualTo, False))
        Assert.AreEqual(Common.TXTColorName, Combo.Columns(0).HeaderText)
        Assert.AreEqual("ActiveBorder", Combo.Columns(0)(0).ToString)

        Combo.SelectedIndex = Combo.Find(0, "Red", CompareMethod.EqualTo, False)
        Assert.AreEqual("Red", Combo.Text)
        ' EditImage is the swatch for the selected colour, and pixel (5, 6) lies inside its filled
        ' part.
        Dim Swatch As Bitmap = CType(Combo.EditImage, Bitmap)
        Assert.AreEqual(Color.Red.ToArgb, Swatch.GetPixel(5, 6).ToArgb)
    End Sub

    <Test>
    Public Sub SearchFindsTheNextMatchAndRestarts()
        Dim Combo As ItComboBox = Add(New ItComboBox)
        ' Options are split on the tilde, giving four rows sorted on column 0.
        ItComboFillers.FillUserOptions(Combo, "Alpha~Beta~Gamma (old)~Alphabet")
        Combo.Sort(0, True, True)
        Dim Box As New SmartBox With {.Text = "alp"}
        ' Each call searches case-insensitively from the row after the current one: alp finds
        ' Alpha, then Alphabet. The third call finds nothing further and asks whether to restart
        ' at the top, and Yes returns to Alpha.
        Assert.IsTrue(ItComboFillers.Search(Host, Combo, Box))
        Assert.AreEqual("Alpha", Combo.Text)
        Assert.IsTrue(ItComboFillers.Search(Host, Combo, Box))
        Assert.AreEqual("Alphabet", Combo.Text)
        Using Closer As New MsgBoxCloser(DialogResult.Yes)
            Assert.IsTrue(ItComboFillers.Search(Host, Combo, Box))
            StringAssert.Contains(Common.TXTNotFoundRestartTop, Closer.Texts.Single)
        End Using
        Assert.AreEqual("Alpha", Combo.Text)
        Box.Text = "zz"
        ' With no match anywhere, a single message is shown, and answering No makes Search return
        ' False.
        Using Closer As New MsgBoxCloser(DialogResult.No)
            Assert.IsFalse(ItComboFillers.Search(Host, Combo, Box))
            Assert.AreEqual(1, Closer.Texts.Count)
        End Using
        ' (old has an unbalanced parenthesis, so Search must match it as plain text rather than as
        ' a pattern.
        Box.Text = "(old"
        Assert.IsTrue(ItComboFillers.Search(Host, Combo, Box), "text that is no pattern")
        Assert.AreEqual("Gamma (old)", Combo.Text)
    End Sub

    <Test>
    Public Sub Fillers()
        Dim Combo As ItComboBox = Add(New ItComboBox)
        ItComboFillers.FillCultures(Combo)
        Assert.AreEqual(6, Combo.Columns.Count)
        Assert.AreEqual(Common.TXTNumberFormat, Combo.Columns(5).HeaderText)
        Dim Names As String() = Enumerable.Range(0, Combo.Rows).Select(Function(r) Combo.Columns(1)(r).ToString).ToArray
        ' FillCultures lists each specific culture once, sorted on column 1 ignoring case.
        Assert.AreEqual(Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures).Length, Names.Length)
        Assert.AreEqual(Names.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToArray, Names)

        Combo = Add(New ItComboBox)
        ' 1/10/2 runs from 1 to 10 in steps of 2, giving 1, 3, 5, 7 and 9, and the second argument
        ' selects 5.
        ItComboFillers.FillNumbers(Combo, "1/10/2", "5")
        Assert.AreEqual(New Object() {"1", "3", "5", "7", "9"}, Column0(Combo))
        Assert.AreEqual("5", Combo.Text)
        ' FillUserOptions appends to what is there: 5 numbers plus 2 options make 7 rows.
        ItComboFillers.FillUserOptions(Combo, "A~B")
        Assert.AreEqual(7, Combo.Rows)

        Combo = Add(New ItComboBox)
        ItComboFillers.FillEmailMethod(Combo)
        Assert.AreEqual(New Object() {"MAPI", "Outlook Integration", "SMTP Client"}, Column0(Combo))
        Combo = Add(New ItComboBox)
        ItComboFillers.FillSQLAuthentication(Combo)
        Assert.AreEqual(New Object() {"Windows Authentication", "SQL Server Authentication"}, Column0(Combo))
        Combo = Add(New ItComboBox)
        ItComboFillers.FillEmailSMTPDeliveryMethods(Combo)
        Assert.AreEqual(New Object() {"Network", "SpecifiedPickupDirectory", "PickupDirectoryFromIIS"}, Column0(Combo))
        Combo = Add(New ItComboBox)
        ItComboFillers.FillPrinters(Combo)
        ' The first printer row is empty, a blank choice ahead of the installed queues.
        Assert.AreEqual("", Combo.Columns(0)(0))
        Assert.Contains("IXRORIO_Test", Column0(Combo), "the CUPS queue that test.sh adds")

        Combo = Add(New ItComboBox)
        ' Per the last assertion, the argument 2 makes column 2, the IP address, the text shown in
        ' the edit area.
        ItComboFillers.FillNetworkUsers(Combo, 2)
        Assert.AreEqual(New String() {"PC Name", "Description", "IP Address"}, Combo.Columns.Select(Function(c) c.HeaderText).ToArray)
        Assert.Contains(Net.Dns.GetHostName, Column0(Combo))
        Assert.AreEqual(352, Combo.DropDownWidth)
        Assert.AreEqual(SortIndicator.Ascending, Combo.Columns(0).SortIndicator)
        Combo.SelectedIndex = 0
        Assert.AreEqual(Combo.Columns(2)(0), Combo.Text, "the edit area shows EditCol")
    End Sub

    Private Shared Function Column0(ByVal combo As ItComboBox) As Object()
        Return Enumerable.Range(0, combo.Rows).Select(Function(r) combo.Columns(0)(r)).ToArray
    End Function

    <Test>
    Public Sub LocalSqlServersFromTheRegistry()
        ' The test writes both instance names itself; the filler prefixes each with the machine
        ' name and a backslash, after an empty first row.
        Dim Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
        Key.SetValue("InstalledInstances", New String() {"SQLEXPRESS", "MSSQLSERVER"}, Microsoft.Win32.RegistryValueKind.MultiString)
        Key.Close()
        Dim Combo As ItComboBox = Add(New ItComboBox)
        ItComboFillers.FillLocalSQLServersFromReg(Combo)
        Assert.AreEqual(New Object() {"", Environment.MachineName & "\SQLEXPRESS", Environment.MachineName & "\MSSQLSERVER"}, Column0(Combo))
    End Sub

End Class

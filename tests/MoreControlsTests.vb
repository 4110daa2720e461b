''' <summary>
''' Exercises the combo boxes, the list view, the marquee and the progress bar on a host form,
''' checking fills, key matching, column widths, sorting and drawing. Controls are added to Host
''' before Setup or filling, and the tests call Pump before reading anything that is laid out or
''' painted. Two nested subclasses call the protected OnKeyPress and OnKeyDown, so a key runs
''' through the box's own handling and then reaches any handler a form attached. Screenshot and
''' Pixels compare what the screen shows, while NewList and DesignedFileName build controls that
''' several tests share.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class MoreControlsTests
    Inherits HostedTests

    <Test>
    Public Sub SmartComboBoxColourPrinterAndKeyFills()
        Dim Colours As New SmartComboBox With {.Width = 150}
        Host.Controls.Add(Colours)
        ' A known-colour fill binds each item's value to its Color, and the box paints itself in
        ' whichever colour is selected.
        Colours.Setup(New SmartComboBoxStructure(Enums.FillWith.KnownColors))
        Assert.AreEqual("Color", Colours.ValueMember)
        ' FindStringExact matches the display text, so this selects Navy itself; the box then
        ' takes it as its back colour and picks a text colour that contrasts with it.
        Colours.SelectedIndex = Colours.FindStringExact("Navy")
        Assert.AreEqual(Color.Navy.ToArgb, Colours.BackColor.ToArgb)
        Assert.AreEqual(Color.White, Colours.ForeColor, "light text on a dark colour")
        ' A pale colour turns the text back to black.
        Colours.SelectedIndex = Colours.FindStringExact("LightYellow")
        Assert.AreEqual(Color.Black, Colours.ForeColor)

        Dim Printers As New SmartComboBox With {.Width = 150}
        Host.Controls.Add(Printers)
        ' The printer fill lists the queues installed on the machine that runs the test, so the
        ' named queue must exist there.
        Printers.Setup(New SmartComboBoxStructure(Enums.FillWith.InstalledPrinters))
        Assert.AreEqual(300, Printers.Columns(0).Width)
        Assert.AreNotEqual(-1, Printers.FindStringExact("IXRORIO_Test"), "the CUPS queue that test.sh adds")

        Dim Methods As New KeyedComboBox With {.Width = 150}
        Host.Controls.Add(Methods)
        ' Down returns e.Handled, so True means the box took Escape even with an empty list.
        Assert.IsTrue(Methods.Down(Keys.Escape), "Escape with no rows yet")
        Methods.Setup(New SmartComboBoxStructure(Enums.FillWith.SMTPDeliveryMethod))
        Dim Heard As New List(Of Object)
        ' The handlers are attached after Setup and record key codes and characters in the order
        ' they are raised.
        AddHandler Methods.KeyDown, Sub(s, e) Heard.Add(e.KeyCode)
        AddHandler Methods.KeyPress, Sub(s, e) Heard.Add(e.KeyChar)
        ' Press returns e.Handled: a letter selects the first item that starts with it instead of
        ' being typed into the text.
        Assert.IsTrue(Methods.Press("p"c), "a key is matched, not typed")
        Assert.AreEqual("PickupDirectoryFromIIS", Methods.Text)
        ' A second letter jumps to the item that starts with it.
        Methods.Press("s"c)
        Assert.AreEqual("SpecifiedPickupDirectory", Methods.Text)
        ' Delete is handled through KeyDown, not KeyPress, and it also changes the selection.
        Methods.Down(Keys.Delete)
        Assert.AreEqual("Network", Methods.Text)
        ' Heard holds Char and Keys values together, so the expected array mixes them in the order
        ' they were raised.
        Assert.AreEqual(New Object() {"p"c, "s"c, Keys.Delete}, Heard, "the form's handlers hear each key")
        ' With AllowInput on, a letter is left for typing, so Press reports it as not handled.
        Methods.AllowInput = True
        Assert.IsFalse(Methods.Press("n"c))

        Dim Countries As New SmartComboBox With {.Width = 150}
        Host.Controls.Add(Countries)
        Countries.Setup(New SmartComboBoxStructure(Enums.FillWith.Countries))
        Assert.AreEqual(247, Countries.Items.Count)
        ' Setup also takes a FillWith value directly, and a second fill replaces the rows instead
        ' of adding to them, so the count drops.
        Countries.Setup(Enums.FillWith.CurrencyCodes)
        Assert.AreEqual(167, Countries.Items.Count)
    End Sub

    ''' <summary>
    ''' Presses a key in the box as the keyboard does (Mono's SendKeys needs a window manager).
    ''' </summary>
    Private Class KeyedComboBox
        Inherits SmartComboBox
        ''' <summary>
        ''' Calls the protected OnKeyPress, so any override in the box runs and the KeyPress event
        ''' reaches attached handlers; the result tells whether anything marked the key handled.
        ''' </summary>
        Public Function Press(ByVal key As Char) As Boolean
            Dim e As New KeyPressEventArgs(key)
            OnKeyPress(e)
            Return e.Handled
        End Function
        ''' <summary>
        ''' Does the same for KeyDown, which is where non-character keys such as Escape and Delete
        ''' arrive.
        ''' </summary>
        Public Function Down(ByVal key As Keys) As Boolean
            Dim e As New KeyEventArgs(key)
            OnKeyDown(e)
            Return e.Handled
        End Function
    End Class

    ''' <summary>
    ''' Sends keys to an IXRORIOComboBox in the same way, but returns nothing, because its test
    ''' checks only the selection and the keys that were heard.
    ''' </summary>
    Private Class KeyedIXRORIOComboBox
        Inherits IXRORIOComboBox
        Public Sub Press(ByVal key As Char)
            OnKeyPress(New KeyPressEventArgs(key))
        End Sub
        Public Sub Down(ByVal key As Keys)
            OnKeyDown(New KeyEventArgs(key))
        End Sub
    End Class

    <Test>
    Public Sub SmartFileNameWidensItsListToTheLongestName()
        Dim Files As New SmartFileName With {.Width = 80, .ListRowHeight = 19}
        Host.Controls.Add(Files)
        Files.Items.AddRange(New Object() {"/a.txt", "/a/much/longer/path/name.txt"})
        ' The widening is checked only after focus and a Pump, not straight after AddRange.
        Files.Focus()
        Pump(50)
        ' The expected width is the measured width of the longest path plus 3 pixels.
        Assert.AreEqual(TextRenderer.MeasureText("/a/much/longer/path/name.txt", Files.Font).Width + 3, Files.DropDownWidth)
        ' Asking for a width below the box's own 80 brings it back up to 80.
        Files.DropDownWidth = 10
        Assert.AreEqual(80, Files.DropDownWidth, "never narrower than the box")
    End Sub

    <Test>
    Public Sub IXRORIOComboBoxColoursAndColumns()
        Dim Combo As New KeyedIXRORIOComboBox With {.Width = 100, .FocusColor = Color.White}
        Host.Controls.Add(Combo)
        Assert.DoesNotThrow(Sub() Combo.Down(Keys.Escape), "Escape with no items yet")
        ' AllColors holds every colour and WebColors a subset, so the count must fall after the
        ' refill.
        Combo.SetupSpecial(IXRORIOComboBox.SpecialFill.AllColors)
        Dim All As Integer = Combo.Items.Count
        Combo.SetupSpecial(IXRORIOComboBox.SpecialFill.WebColors)
        Assert.Less(Combo.Items.Count, All)
        Assert.AreEqual(-1, Combo.Find("Transparent"))
        Assert.AreEqual(-1, Combo.Find("Control"), "no system colours among web colours")
        ' Find returns an index into Items, and the item stored there is the plain name string.
        Assert.AreEqual("Red", Combo.Items(Combo.Find("Red")))
        ' Refilling leaves nothing selected, so the two assignments that follow are both real
        ' changes.
        Assert.AreEqual(-1, Combo.SelectedIndex)
        Dim Changes As Integer = 0
        AddHandler Combo.SelectedIndexChanged, Sub() Changes += 1
        Combo.SelectedIndex = Combo.Find("Red")
        Combo.SelectedIndex = Combo.Find("Navy")
        Assert.AreEqual(2, Changes, "a program's handler hears each selection")
        Dim Heard As New List(Of Object)
        AddHandler Combo.KeyDown, Sub(s, e) Heard.Add(e.KeyCode)
        AddHandler Combo.KeyPress, Sub(s, e) Heard.Add(e.KeyChar)
        Combo.Press("r"c)
        Combo.Down(Keys.Escape)
        ' Whatever r picked, Escape leaves the first row selected.
        Assert.AreEqual(0, Combo.SelectedIndex)
        Assert.AreEqual(New Object() {"r"c, Keys.Escape}, Heard, "a program's handlers hear each key")

        Dim dt As New DataTable
        dt.Columns.Add("Code")
        dt.Columns.Add("Name")
        ' The quote in O'Neil checks that a search by display column copes with an apostrophe in
        ' the value.
        dt.Rows.Add("A", "O'Neil")
        dt.Rows.Add("B", "Smith")
        Combo.DataSource = dt
        Combo.ValueMember = "Code"
        Combo.DisplayMember = "Name"
        ' Each row gives a column's name, width, alignment and format.
        Combo.Setup(New Object(,) {{"Code", 30, HorizontalAlignment.Left, ""}, {"Name", 40, HorizontalAlignment.Left, ""}})
        ' The widths ask for 30 and 40, but the last column is stretched to fill the 100-wide box:
        ' 100 − 30 = 70.
        Assert.AreEqual(70, Combo.Columns.Item(1).Width, "the last column takes the rest of the box")
        ' With no column named, Find searches the value member Code; naming a column searches that
        ' column instead.
        Assert.AreEqual(1, Combo.Find("B"))
        Assert.AreEqual(0, Combo.Find("O'Neil", "Name"))
    End Sub

    ''' <summary>
    ''' Codes and quantities are out of order, with one zero price and one price in the thousands,
    ''' so tests can check blank zeros, number formatting and text-versus-number sorting.
    ''' </summary>
    Private Function NewList() As SmartList
        Dim List As New SmartList With {.Bounds = New Rectangle(10, 10, 400, 200)}
        Host.Controls.Add(List)
        Dim dt As New DataTable
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Qty", GetType(Integer))
        dt.Columns.Add("Price", GetType(Decimal))
        dt.Rows.Add("b", 9, 0D)
        dt.Rows.Add("a", 10, 1234.5D)
        dt.Rows.Add("c", 1, 2.25D)
        List.Fill(dt)
        Return List
    End Function

    <Test>
    Public Sub SmartListFillSelectAndRemove()
        Dim List As SmartList = NewList()
        Assert.AreEqual(New String() {"Code", "Qty", "Price"}, List.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray)
        ' After a fill the first row is selected, and SelectedValue is the text of its first
        ' column.
        Assert.AreEqual("b", List.SelectedValue)
        Assert.AreEqual("", List.GetValue(0, 2), "a zero shows blank")
        Assert.AreEqual("1,234.50", List.GetValue(1, "Price"))
        Assert.IsTrue(List.Find("c"))
        ' GetValue with only a column name reads from the selected row, which Find just moved to
        ' c.
        Assert.AreEqual("1", List.GetValue("Qty"))
        Assert.IsFalse(List.Find("zz"))
        ' c was the last row (index 2); removing it leaves two rows and selects a, now the last.
        List.RemoveSelectedRow()
        Assert.AreEqual(2, List.Items.Count)
        Assert.AreEqual("a", List.SelectedValue, "the last row removed selects the new last row")

        Dim ByName As New DataTable
        ByName.Columns.Add("Code", GetType(String))
        ByName.Columns.Add("Price", GetType(Decimal))
        ByName.Rows.Add("x", 5D)
        ' FillEx matches table columns to the list's existing headers by name rather than by
        ' position.
        List.FillEx(ByName)
        Assert.AreEqual("x", List.Items(0).Text)
        Assert.AreEqual("5.00", List.GetValue(0, 1), "Price found by name; Qty, missing, adds no cell")

        Dim Undated As New DataTable
        Undated.Columns.Add("When", GetType(Date))
        Undated.Rows.Add(DBNull.Value)
        List.Fill(Undated)
        Assert.AreEqual("", List.Items(0).Text, "a null date in the first column")
    End Sub

    <Test>
    Public Sub SmartListScrollAndSearch()
        Dim List As SmartList = NewList()
        Using Closer As New MsgBoxCloser
            ' Prev on the first row refuses and shows a message, which the closer answers.
            Assert.IsFalse(List.Scroll(Enums.ToolOption.Prev))
            Assert.AreEqual("The First Record Is Already Selected", Closer.Texts.Single)
        End Using
        Assert.IsTrue(List.Scroll(Enums.ToolOption.Last))
        Assert.AreEqual("c", List.SelectedValue)
        ' Rows stay in fill order b, a, c, so Prev from c lands on a.
        Assert.IsTrue(List.Scroll(Enums.ToolOption.Prev))
        Assert.AreEqual("a", List.SelectedValue)

        Dim Box As New SmartBox With {.Text = "b"}
        Using Closer As New MsgBoxCloser(DialogResult.Yes)
            ' The search starts below the selected a and finds no b, so it asks to restart;
            ' answering Yes searches from the top, where b is row 0.
            Assert.IsTrue(List.Search(Box))
            Assert.AreEqual("'b' Not Found, Re-Start From The Top?", Closer.Texts.Single)
        End Using
        Assert.AreEqual("b", List.SelectedValue)
        Box.Text = ""
        Using Closer As New MsgBoxCloser
            Assert.IsFalse(List.Search(Box))
            Assert.AreEqual("You Must Enter Some Text To Search On", Closer.Texts.Single)
        End Using
    End Sub

    <Test>
    Public Sub SmartListColumnClickSortsBothWays()
        Dim List As SmartList = NewList()
        Pump(200)
        ' The x lies 20 pixels past the first column, inside the Qty header, and the y lies inside
        ' the header row.
        Dim Header As Point = List.PointToScreen(New Point(List.Columns(0).Width + 20, 8))
        ClickAt(Header)
        ' Integers with no format sort as text.
        Assert.AreEqual(New String() {"1", "10", "9"}, Enumerable.Range(0, 3).Select(Function(r) List.GetValue(r, 1)).ToArray)
        ' A second click on the same header reverses the order.
        ClickAt(Header)
        Assert.AreEqual(SortOrder.Descending, List.SortOrder)
        Assert.AreEqual(New String() {"9", "10", "1"}, Enumerable.Range(0, 3).Select(Function(r) List.GetValue(r, 1)).ToArray)
    End Sub

    <Test>
    Public Sub MarqueeAndProgressBarDraw()
        Dim Banner As New Marquee With {.Size = New Size(300, 40), .MarqueeText = "WWWW", .ForeColor = Color.Blue, .ShadowColor = Color.Red, .BackColor = Color.White, .Font = New Font("Tahoma", 14)}
        Banner.ScrollSpeed = 20
        ' The setter limits the speed, so 20 reads back as 10.
        Assert.AreEqual(10, Banner.ScrollSpeed)
        Dim Bmp As New Bitmap(300, 40)
        Banner.DrawToBitmap(Bmp, New Rectangle(0, 0, 300, 40))
        ' HasColour looks for any pixel of the colour: blue comes from the text and red from its
        ' shadow.
        Assert.IsTrue(ControlsTests.HasColour(Bmp, Color.Blue))
        Assert.IsTrue(ControlsTests.HasColour(Bmp, Color.Red))
        Banner.TextShadow = False
        ' The same bitmap is redrawn, so the red from the first drawing must be painted over for
        ' this assert to hold.
        Banner.DrawToBitmap(Bmp, New Rectangle(0, 0, 300, 40))
        Assert.IsFalse(ControlsTests.HasColour(Bmp, Color.Red))

        Dim Bar As New SmartProgressBar With {.Bounds = New Rectangle(10, 10, 200, 20)}
        Host.Controls.Add(Bar)
        ' A later Value of 500 reads back as 200, so 200 is the bar's upper bound after this call.
        Frm.ZeroProgressBar(Bar, 200)
        Assert.IsTrue(Bar.CustomDraw)
        Bar.Value = 150
        Bar.DrawToBitmap(Bmp, New Rectangle(0, 0, 200, 20))
        Dim Highlight As Integer = SystemColors.Highlight.ToArgb
        ' 150 of 200 fills 75% of 200 pixels, that is 150 pixels, so x = 140 is inside the fill
        ' and x = 160 is outside it.
        Assert.AreEqual(Highlight, Bmp.GetPixel(140, 3).ToArgb, "75% filled")
        Assert.AreNotEqual(Highlight, Bmp.GetPixel(160, 3).ToArgb)
        Bar.Value = 500
        Assert.AreEqual(200, Bar.Value)
        Bar.Value = 50
        Pump(200)
        Dim Shown As Integer() = Pixels(Screenshot(Bar))
        ' The capture taken before Refresh must match the one taken after it, so the screen was
        ' already showing 50 of 200 and not the earlier 75%.
        Bar.Refresh()
        Assert.AreEqual(Pixels(Screenshot(Bar)), Shown, "the screen showed 25%, not the percentage before")
        ' Width is set through the ProgressBar type, so the base property runs just as a plain
        ' resize would.
        CType(Bar, ProgressBar).Width = 100
        Bar.DrawToBitmap(Bmp, New Rectangle(0, 0, 100, 20))
        ' At 100 pixels wide, 50 of 200 fills 25 pixels, so x = 20 is filled and x = 40 is not.
        Assert.AreEqual(Highlight, Bmp.GetPixel(20, 3).ToArgb)
        Assert.AreNotEqual(Highlight, Bmp.GetPixel(40, 3).ToArgb, "a quarter of the bar at its new width")
    End Sub

    ''' <summary>
    ''' Copies the screen area under the control, so it holds what was actually shown, including
    ''' anything lying on top.
    ''' </summary>
    Private Function Screenshot(ByVal ctl As Control) As Bitmap
        Dim Shot As New Bitmap(ctl.Width, ctl.Height)
        Using g As Graphics = Graphics.FromImage(Shot)
            g.CopyFromScreen(ctl.PointToScreen(Point.Empty), Point.Empty, ctl.Size)
        End Using
        Return Shot
    End Function

    Private Function Pixels(ByVal bmp As Bitmap) As Integer()
        ' Flattens the bitmap row by row: index i maps to x = i Mod width and y = i \ width, so
        ' with a width of 200, i = 205 gives (5, 1).
        Return Enumerable.Range(0, bmp.Width * bmp.Height).Select(Function(i) bmp.GetPixel(i Mod bmp.Width, i \ bmp.Width).ToArgb).ToArray
    End Function

    ''' <summary>
    ''' A SmartFileName as a form's designer sets it up.
    ''' </summary>
    Private Function DesignedFileName() As SmartFileName
        ' The list rows (ListRowHeight 19) are taller than the closed box's item height (15).
        Return New SmartFileName With {.DropDownStyle = ComboBoxStyle.DropDownList, .DrawMode = DrawMode.OwnerDrawVariable, .ItemHeight = 15, .ListRowHeight = 19, .MaxDropDownItems = 16}
    End Function

    <Test>
    Public Sub SmartFileNameShowsTheNameWhenClosed()
        Dim Files As SmartFileName = DesignedFileName()
        Files.Bounds = New Rectangle(10, 10, 240, 21)
        Host.Controls.Add(Files)
        Files.Items.Add("/a/much/longer/path/name.txt")
        Files.SelectedIndex = 0
        Pump(200)
        Dim Shot As Bitmap = Screenshot(Files)
        ' The file name's measured width plus an 8-pixel margin is as far right as the drawn text
        ' may reach.
        Dim NameEnds As Integer = TextRenderer.MeasureText("name.txt", Files.Font).Width + 8
        ' Collects dark pixels, leaving out the 20 pixels at the right and 3 pixels at the top and
        ' bottom.
        Dim Text As IEnumerable(Of Point) = From x In Enumerable.Range(0, Files.Width - 20), y In Enumerable.Range(3, Files.Height - 6)
                                            Where Shot.GetPixel(x, y).GetBrightness < 0.5 Select New Point(x, y)
        Assert.IsNotEmpty(Text)
        ' A full path would reach past NameEnds, so the rightmost dark pixel staying inside it
        ' shows only the name was drawn.
        Assert.Less(Text.Max(Function(p) p.X), NameEnds, "the name, not the whole path")
    End Sub

    <Test>
    Public Sub ShortDropDownListsShowEveryRow()
        Dim Four As New DataTable
        Four.Columns.Add("Name")
        For Each Name As String In {"a", "b", "c", "d"}
            Four.Rows.Add(Name)
        Next
        Dim Smart As New SmartComboBox
        Host.Controls.Add(Smart)
        Smart.Setup(New SmartComboBoxStructure(Four))
        Dim Files As SmartFileName = DesignedFileName()
        Files.Items.AddRange({"/a", "/b", "/c", "/d"})
        Dim Plain As New IXRORIOComboBox With {.FocusColor = Color.White, .ItemHeight = 15, .ListRowHeight = 19}
        Plain.Items.AddRange({"a", "b", "c", "d"})
        Plain.Setup()
        ' Each box is built its own way, yet each holds four rows, and each is dropped down in
        ' turn on top of the form.
        For Each Combo As ComboBox In {Smart, Files, Plain}
            Host.Controls.Add(Combo)
            Combo.Bounds = New Rectangle(10, 10, 150, 21)
            Combo.BringToFront()
            Combo.DroppedDown = True
            Pump(200)
            ' With rows 19 high starting under the 21-high box, y = 21 + 3 × 19 + 10 = 88 falls
            ' inside the fourth row.
            ClickAt(Combo.PointToScreen(New Point(20, Combo.Height + 3 * 19 + 10)))
            Assert.AreEqual(3, Combo.SelectedIndex, Combo.GetType.Name & ": the fourth row is there to click")
        Next
    End Sub

End Class

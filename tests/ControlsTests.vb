''' <summary>
''' Exercises the library's Windows Forms controls: the combo box bound to a DataTable, the date
''' picker, the chart, and the grid whose columns are built from a table of column specifications.
''' Most tests drive a control through Setup, Display and Save, or through direct property changes,
''' and then check its state. Two tests run a real message loop instead. In these, a timer dequeues
''' one queued step every 500 ms, and each step clicks or types at screen coordinates. A FormClosing
''' handler captures the grid values before the form goes away. People supplies the shared three-row
''' table and GridColumns the shared seven-column layout.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class ControlsTests

    ''' <summary>
    ''' Builds a three-column table whose rows are out of code order (B, C, A), so sorting on column
    ''' 0 changes which row an index reaches: before Sort(0) index 1 is Charlie, after it index 0 is
    ''' Alpha.
    ''' </summary>
    Private Function People() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Born", GetType(Date))
        dt.Rows.Add("B", "Bravo", #2/1/1990#)
        dt.Rows.Add("C", "Charlie", #3/1/1990#)
        dt.Rows.Add("A", "Alpha", #1/1/1990#)
        Return dt
    End Function

    <Test>
    Public Sub SmartComboBoxItemFollowsSelectionAndSort()
        Dim Form As New Form
        Dim Combo As New SmartComboBox
        Form.Controls.Add(Combo)
        Combo.Setup(New SmartComboBoxStructure(People))
        ' Setup leaves nothing selected, so the column indexer has no row to read and returns
        ' Nothing.
        Assert.AreEqual(-1, Combo.SelectedIndex)
        Assert.IsNull(Combo("Name"))
        Assert.AreEqual(3, Combo.Columns.Count)
        Assert.AreEqual("Name", Combo.DisplayMember)
        Assert.AreEqual("Code", Combo.ValueMember)
        ' A Date column takes its display format from the culture helper Common.CUL rather than
        ' from the table.
        Assert.AreEqual(Common.CUL.DateFormatStr(1), Combo.Columns("Born").FormatStr)

        Combo.SelectedIndex = 1
        Assert.AreEqual("Charlie", Combo("Name"))
        ' Sort(0) reorders by Code, so the selection is set again afterwards to reach the A row at
        ' index 0.
        Combo.Sort(0)
        Combo.SelectedIndex = 0
        Assert.AreEqual("A", Combo.SelectedValue)
        Assert.AreEqual("Alpha", Combo("Name"))
        ' Assigning through the indexer writes into the selected row's cell, and reading it back
        ' shows the new text at once.
        Combo("Name") = "Able"
        Assert.AreEqual("Able", Combo("Name"))
        Form.Dispose()
    End Sub

    <Test>
    Public Sub SmartPickerDisplayAndSave()
        Dim Picker As New SmartPicker
        Picker.Setup(New SmartPickerStructure(Enums.SmartPickerInputType.ddMMMyyyy, True))
        ' While the picker is checked, Save writes a string in the custom format; once Display has
        ' cleared the check, Save writes DBNull instead.
        Picker.Display(#3/5/2021#)
        Assert.AreEqual("dd/MMM/yyyy", Picker.CustomFormat)
        ' The same width is expected after the picker is ticked from the keyboard in
        ' SmartPickerTickedFromTheKeyboardShowsItsDate.
        Assert.AreEqual(89 + 15, Picker.Width)
        Dim Saved As Object = Nothing
        Picker.Save(Saved)
        Assert.AreEqual(Format(#3/5/2021#, "dd/MMM/yyyy"), Saved)

        ' Display takes 1899-12-31 as no date, leaving the picker unchecked.
        Picker.Display("1899-12-31")
        Assert.IsFalse(Picker.Checked)
        Picker.Save(Saved)
        Assert.AreEqual(DBNull.Value, Saved)
    End Sub

    <Test>
    Public Sub ChartDrawsTwoSeries()
        Dim Chart As New Chart With {.Size = New Size(400, 300), .BackColor = Color.White, .DrawGridLines = True, .DrawWidth = 3}
        Chart.Items.Add("Red", Color.Red, New Integer() {10, 20, 30})
        Chart.Items.Add("Blue", Color.Blue, New Integer() {30, 5, 0})
        Dim Bmp As New Bitmap(400, 300)
        ' The bitmap is reused, so the render after Draw overwrites this one and the colours found
        ' later come from that second call.
        Chart.DrawToBitmap(Bmp, New Rectangle(0, 0, 400, 300))
        Assert.IsFalse(HasColour(Bmp, Color.Red), "nothing is drawn before Draw")
        Chart.Draw()
        Chart.DrawToBitmap(Bmp, New Rectangle(0, 0, 400, 300))
        Assert.IsTrue(HasColour(Bmp, Color.Red))
        Assert.IsTrue(HasColour(Bmp, Color.Blue))
        Chart.Clear()
        Assert.AreEqual(0, Chart.Items.Count)
    End Sub

    ''' <summary>
    ''' Scans column by column and stops at the first exact ARGB match; a 400 by 300 bitmap with no
    ''' match costs 120,000 GetPixel calls.
    ''' </summary>
    Friend Shared Function HasColour(ByVal bmp As Bitmap, ByVal c As Color) As Boolean
        For x As Integer = 0 To bmp.Width - 1
            For y As Integer = 0 To bmp.Height - 1
                If bmp.GetPixel(x, y).ToArgb = c.ToArgb Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each row is one column: editor type, alignment letter, width, column name, a structure or
    ''' button text, and a final flag; the TextBox row, with width 0 and flag True, is the one later
    ''' asserted invisible and read-only.
    ''' </summary>
    Private Function GridColumns() As Object(,)
        Return New Object(,) {
            {"SmartBox", "L", 80, "Name", New SmartBoxStructure(Enums.SmartBoxInputType.StringBox, 10), False},
            {"FolderBox", "L", 80, "Folder", Nothing, False},
            {"SmartPicker", "C", 90, "Date", New SmartPickerStructure(Enums.SmartPickerInputType.ddMMMyyyy, True), False},
            {"CheckBox", "C", 30, "Done", Nothing, False},
            {"TextBox", "R", 0, "Hidden", Nothing, True},
            {"SmartComboBox", "L", 100, "Pick", New SmartComboBoxStructure(People), False},
            {"DisableButton", "C", 60, "Go", "Run", False}}
    End Function

    <Test>
    Public Sub SmartGridSetupMakesEachColumnType()
        Dim Grid As New SmartGrid
        ' The second argument sets the row count, and NumbersInRowHeaders labels each header with
        ' # and a one-based number, so row index 2 reads #3.
        Grid.Setup(GridColumns, 3, False, Enums.DGVSpecial.NumbersInRowHeaders)
        Dim Types As Type() = Grid.Columns.Cast(Of DataGridViewColumn).Select(Function(c) c.GetType).ToArray
        ' FolderBox also yields a DGVSmartBoxColumn, so two of the seven types are the same.
        Assert.AreEqual(New Type() {GetType(DGVSmartBoxColumn), GetType(DGVSmartBoxColumn), GetType(DGVSmartPickerColumn), GetType(DataGridViewCheckBoxColumn),
                                    GetType(DataGridViewTextBoxColumn), GetType(DGVSmartComboBoxColumn), GetType(DGVDisableButtonColumn)}, Types)
        Assert.AreEqual(3, Grid.Rows.Count)
        Assert.AreEqual("#3", Grid.Rows(2).HeaderCell.Value)
        Assert.IsFalse(Grid.Columns("Hidden").Visible)
        Assert.IsTrue(Grid.Columns("Hidden").ReadOnly)
        Assert.AreEqual(DataGridViewContentAlignment.MiddleCenter, Grid.Columns("Date").DefaultCellStyle.Alignment)
        Assert.AreEqual("Run", CType(Grid.Columns("Go"), DGVDisableButtonColumn).Text)
        Assert.IsTrue(Grid.Enabled)
        ' Setup with Nothing and zero rows restyles without rebuilding, so the seven columns
        ' remain.
        Grid.Setup(Nothing, 0, False, Enums.DGVSpecial.None)
        Assert.IsTrue(Grid.Enabled, "styling alone leaves the grid enabled")
        Assert.AreEqual(7, Grid.Columns.Count)
    End Sub

    <Test>
    Public Sub SmartGridSmartBoxCellTakesAnEdit()
        Dim Form As New Form
        Dim Grid As New SmartGrid With {.Dock = DockStyle.Fill}
        Form.Controls.Add(Grid)
        ' The form is shown so the grid can create editing controls; BeginEdit(True) then exposes
        ' the cell's SmartBox through EditingControl.
        Form.Show()
        Grid.Setup(GridColumns, 2, False, Enums.DGVSpecial.None)
        Grid.CurrentCell = Grid(0, 1)
        Grid.BeginEdit(True)
        Dim Editor As SmartBox = CType(Grid.EditingControl, SmartBox)
        Assert.AreEqual(10, Editor.MaxLength)
        ' MaxLength 10 comes from the SmartBoxStructure in GridColumns; text set in code is
        ' longer, and the committed value keeps its first 10 characters.
        Editor.Text = "a name that is too long"
        Assert.IsTrue(Grid.EndEdit())
        Assert.AreEqual("a name tha", Grid(0, 1).Value)

        ' No BeginEdit is called: entering the date column's cell is enough for EditingControl to
        ' be a SmartPicker.
        Grid.CurrentCell = Grid(2, 1)
        Dim Picker As SmartPicker = CType(Grid.EditingControl, SmartPicker)
        Assert.AreEqual("dd/MMM/yyyy", Picker.CustomFormat)
        Picker.Checked = True
        Picker.Value = #7/4/2022#
        Assert.IsTrue(Grid.EndEdit())
        Assert.AreEqual(#7/4/2022#, Grid(2, 1).Value)
        Grid.BeginEdit(True)
        CType(Grid.EditingControl, SmartPicker).Checked = False
        Assert.IsTrue(Grid.EndEdit())
        Assert.AreEqual(DBNull.Value, Grid(2, 1).Value, "an unchecked date")

        ' The cell is set to DBNull first so that the combo editor opens on a null value.
        Grid(5, 1).Value = DBNull.Value
        Grid.CurrentCell = Grid(5, 1)
        Grid.BeginEdit(True)
        Dim Combo As SmartComboBox = CType(Grid.EditingControl, SmartComboBox)
        Assert.AreEqual("", Combo.Text, "a null cell")
        ' Index 2 is Alpha because the combo's table rows are B, C, A; committing also writes its
        ' code A into column 4, the hidden TextBox column.
        Combo.SelectedIndex = 2
        Assert.IsTrue(Grid.EndEdit())
        Assert.AreEqual("Alpha", Grid(5, 1).Value)
        Assert.AreEqual("A", Grid(4, 1).Value)
        ' Row 0 was never touched, so its cell holds Nothing rather than DBNull.
        Assert.IsNull(Grid(5, 0).Value, "a cell never edited")
        Form.Dispose()
    End Sub

    ''' <summary>
    ''' A user's clicks and keys, under the message loop: each cell entered takes what is typed.
    ''' </summary>
    <Test>
    Public Sub SmartGridCellsTakeTypedKeys()
        ' A fixed position and size keep the screen points computed from cell rectangles on the
        ' grid.
        Dim Form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(700, 300)}
        Dim Grid As New SmartGrid With {.Dock = DockStyle.Fill}
        Form.Controls.Add(Grid)
        Grid.Setup(GridColumns, 2, False, Enums.DGVSpecial.None)
        ' Converts a point 10 pixels inside the cell's top-left corner to screen coordinates,
        ' moves the pointer there and clicks.
        Dim Click As Action(Of Integer, Integer) = Sub(c, r)
                                                      MoveTo(Grid.PointToScreen(Grid.GetCellDisplayRectangle(c, r, False).Location + New Size(10, 10)))
                                                      Frm.MouseClick()
                                                  End Sub
        ' One step runs per timer tick, a click followed by its typing. Clicking row 0 leaves row
        ' 1 before the form closes, and Close ends Application.Run.
        Dim Steps As New Queue(Of Action)({
            Sub() Click(0, 1), Sub() Typing(Form, "type zed"),
            Sub() Click(5, 1), Sub() Typing(Form, "type c"),
            Sub() Click(2, 1), Sub() Typing(Form, "key space"),
            Sub() Click(0, 0), Sub() Form.Close()})
        Dim Values As Object() = Nothing
        ' Values are read in FormClosing because the grid still holds them then.
        AddHandler Form.FormClosing, Sub() Values = {Grid(0, 1).Value, Grid(5, 1).Value, Grid(4, 1).Value, TypeOf Grid(2, 1).Value Is Date, Grid(5, 0).Value}
        Dim Ticker As New Timer With {.Interval = 500}
        AddHandler Ticker.Tick, Sub() Steps.Dequeue()()
        AddHandler Form.Shown, Sub() Ticker.Start()
        Application.Run(Form)
        Ticker.Dispose()
        Assert.AreEqual(New Object() {"zed", "Charlie", "C", True, Nothing}, Values, "typed name, picked person and its code, date checked by its space key, and a cell never edited")
    End Sub

    <Test>
    Public Sub SmartPickerTickedFromTheKeyboardShowsItsDate()
        Dim Form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(700, 300)}
        Dim First As New TextBox
        Dim Picker As New SmartPicker With {.Top = 30}
        Dim Grid As New SmartGrid With {.Top = 60, .Size = New Size(650, 150)}
        Form.Controls.AddRange({First, Picker, Grid})
        Picker.Setup(New SmartPickerStructure(Enums.SmartPickerInputType.ddMMMyyyy, True))
        ' DBNull starts the picker unchecked, so the Space key is what ticks it.
        Picker.Display(DBNull.Value)
        Grid.Setup(GridColumns, 2, False, Enums.DGVSpecial.None)
        Dim Ticked As Object() = Nothing
        ' Tab moves focus from First to the picker, the next control in add order. The grid steps
        ' tick the date cell with Space and click its day part, and Up then adds one day to the
        ' date ticking supplied.
        Dim Steps As New Queue(Of Action)({
            Sub() ClickAt(First.PointToScreen(New Point(5, 5))),
            Sub() Typing(Form, "key Tab"),
            Sub() Typing(Form, "key space"),
            Sub() Ticked = {Picker.Checked, Picker.Width},
            Sub() ClickAt(Grid.PointToScreen(Grid.GetCellDisplayRectangle(2, 1, False).Location + New Size(10, 10))),
            Sub() Typing(Form, "key space"),
            Sub() ClickAt(Grid.EditingControl.PointToScreen(New Point(22, 10))),
            Sub() Typing(Form, "key Up"),
            Sub() Grid.CurrentCell = Grid(0, 0),
            Sub() Form.Close()})
        Dim Committed As Object = Nothing
        AddHandler Form.FormClosing, Sub() Committed = Grid(2, 1).Value
        Dim Ticker As New Timer With {.Interval = 500}
        AddHandler Ticker.Tick, Sub() Steps.Dequeue()()
        AddHandler Form.Shown, Sub() Ticker.Start()
        Application.Run(Form)
        Ticker.Dispose()
        Assert.AreEqual(New Object() {True, 89 + 15}, Ticked, "checked width after Tab and Space")
        Assert.AreEqual(Date.Today.AddDays(1), Committed, "a grid cell ticked by Space, its day clicked and raised by Up")
    End Sub

End Class

''' <summary>
''' One form that puts the controls of IXRORIO.Controls and IXRORIO.LorraNix to use with a little
''' sample data.
''' </summary>
Public Class Program

    ''' <summary>
    ''' WinForms needs the main thread in a single-threaded apartment; the clipboard, drag and drop
    ''' and the common dialogs fail without it.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main()
        ' This must run before the first window is created, or the visual styles are not applied
        ' to it.
        Application.EnableVisualStyles()
        ' Blocks until the form closes; the form's constructor builds every control before the
        ' message loop starts.
        Application.Run(New ExampleForm)
    End Sub

End Class

''' <summary>
''' Lays out one group box per control family in three columns: the left one at x 5, the middle one
''' at x 300 and the right one at x 765. All three hang from the same top edge under the tool strip.
''' </summary>
Public Class ExampleForm
    Inherits Form

    ''' <summary>
    ''' Not created here: the constructor uses it straight after passing it to Frm.SetupToolStrip,
    ''' so that call must leave it set. StatusBar and StatusText depend on Frm.SetupStatusBar in the
    ''' same way.
    ''' </summary>
    Private ToolStrip As ToolStrip
    Private ReadOnly PanSearch As New Panel
    Private ReadOnly SmbSearch As New SmartBox
    Private ReadOnly BtnSearch As New Button
    Private StatusBar As StatusBar
    Private StatusText As StatusBarPanel
    Private StatusMode As New StatusBarPanel
    Private ProgressBar As New SmartProgressBar
    ''' <summary>
    ''' An upper bound of 1 gives two slots, one for each of the Ok and Cancel buttons asked for in
    ''' the constructor.
    ''' </summary>
    Private Buttons(1) As Button
    ''' <summary>
    ''' Shared by the search button's handler and by ToolClicked, so both act on this one list.
    ''' </summary>
    Private ReadOnly List As New SmartList

    Public Sub New()
        Text = "IXRORIO Controls Example"
        Size = New Size(1180, 800)
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        FormBorderStyle = FormBorderStyle.FixedSingle

        ' The toolbar items come in this order; ToolClicked later turns each clicked item's Name
        ' back into one of these values.
        Dim Tools As Enums.ToolOption() = {Enums.ToolOption.First, Enums.ToolOption.Prev, Enums.ToolOption.Next, Enums.ToolOption.Last, Enums.ToolOption.Search,
                                           Enums.ToolOption.Separator, Enums.ToolOption.Insert, Enums.ToolOption.Edit, Enums.ToolOption.Delete, Enums.ToolOption.Help}
        Frm.SetupToolStrip(Me, ToolStrip, Tools)
        AddHandler ToolStrip.ItemClicked, AddressOf ToolClicked
        Frm.SetupSearch(Me, ToolStrip, PanSearch, SmbSearch, BtnSearch)
        ' The lambda reads the fields only when the button is clicked, so it searches the form's
        ' one list with whatever is in the search box at that moment.
        AddHandler BtnSearch.Click, Sub() List.Search(SmbSearch)
        Frm.SetupStatusBar(Me, StatusBar, StatusText, StatusMode, ProgressBar)
        StatusText.Text = "Ready"
        Frm.SetupButtons(Me, Buttons, New Enums.EditButton() {Enums.EditButton.Ok, Enums.EditButton.Cancel}, True)

        ' The height of the first tool item plus a 10-pixel gap; every group's top edge derives
        ' from it. The SmartBox group is 180 high, so the pickers start at Top + 190, which keeps
        ' the same 10-pixel gap.
        Dim Top As Integer = ToolStrip.Items(0).Height + 10
        AddSmartBoxes(Top)
        AddCombos(Top + 190)
        AddListAndGrid(Top)
        AddChartAndMore(Top)
        ' Runs last, once every group box built by the Add methods is on the form.
        Frm.ColorGroupBox(Me)
    End Sub

    ''' <summary>
    ''' Adds the box straight to the form and returns it, so the caller can put its own controls
    ''' inside.
    ''' </summary>
    Private Function Group(ByVal title As String, ByVal bounds As Rectangle) As GroupBox
        Dim Box As New GroupBox With {.Text = title, .Bounds = bounds}
        Controls.Add(Box)
        Return Box
    End Function

    ''' <summary>
    ''' The label sits at x 8 and is 100 wide, with the control at x 110. The label is 3 pixels
    ''' lower so its text lines up with the control. Controls narrower than 160 are widened, so they
    ''' end at 270, inside the 290-wide group boxes.
    ''' </summary>
    Private Sub AddLabelled(ByVal parent As Control, ByVal caption As String, ByVal ctl As Control, ByVal top As Integer)
        parent.Controls.Add(New Label With {.Text = caption, .Left = 8, .Top = top + 3, .Width = 100})
        ctl.Left = 110
        ctl.Top = top
        If ctl.Width < 160 Then ctl.Width = 160
        parent.Controls.Add(ctl)
    End Sub

    Private Sub AddSmartBoxes(ByVal top As Integer)
        ' Each row of Samples pairs an input type with the text shown in that box; the enum's name
        ' also serves as the label.
        Dim Box As GroupBox = Group("SmartBox", New Rectangle(5, top, 290, 180))
        Dim Samples As Object(,) = {{Enums.SmartBoxInputType.StringBox, "john mcdonald"}, {Enums.SmartBoxInputType.NumberBox, "1234.5"},
                                    {Enums.SmartBoxInputType.TimeBox, "7.45"}, {Enums.SmartBoxInputType.HoursBox, "37.30"}, {Enums.SmartBoxInputType.FolderBox, "/tmp"}}
        For i As Integer = 0 To Samples.GetUpperBound(0)
            Dim Struct As New SmartBoxStructure(CType(Samples(i, 0), Enums.SmartBoxInputType), 12)
            ' Only rows 1 to 3 (NumberBox, TimeBox, HoursBox) get two decimal places. The
            ' StringBox at row 0 is capitalised instead, and the FolderBox at row 4 keeps the
            ' defaults.
            If i > 0 AndAlso i < 4 Then Struct.DecimalPlaces = 2
            If i = 0 Then Struct.CharacterCasing = Enums.SmartBoxCharacterCasing.Capitalise
            Struct.FocusColor = Color.LightYellow
            Dim Smart As New SmartBox
            Smart.Setup(Struct)
            Smart.Text = Samples(i, 1).ToString
            ' Rows are 30 pixels apart starting at 20, so the fifth box sits at 140, which fits
            ' inside the 180-high group.
            AddLabelled(Box, Samples(i, 0).ToString, Smart, 20 + i * 30)
        Next
    End Sub

    ''' <summary>
    ''' Builds a new table on every call, so each control filled from it gets its own copy; the grid
    ''' loop below calls it twice per row.
    ''' </summary>
    Private Function People() As DataTable
        Dim dt As New DataTable("People")
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Born", GetType(Date))
        dt.Columns.Add("Salary", GetType(Decimal))
        dt.Rows.Add("AB", "Ann Baker", #3/14/1985#, 31250.5D)
        dt.Rows.Add("CD", "Carl Davies", #7/2/1979#, 28900D)
        dt.Rows.Add("EF", "Emma Fox", #11/23/1992#, 35100.25D)
        dt.Rows.Add("GH", "Gary Hill", #1/30/1988#, 27000D)
        dt.Rows.Add("IJ", "Ivy Jones", #5/9/1995#, 30500D)
        Return dt
    End Function

    Private Sub AddCombos(ByVal top As Integer)
        Dim Box As GroupBox = Group("Pickers And Drop-Downs", New Rectangle(5, top, 290, 280))
        Dim Picker As New SmartPicker
        Picker.Setup(New SmartPickerStructure(Enums.SmartPickerInputType.ddMMMyyyy, True))
        Picker.Display(#6/15/2024#)
        AddLabelled(Box, "SmartPicker", Picker, 20)

        ' Unlike the other controls, this one is put in the box before Setup runs, with its width
        ' given up front.
        Dim Smart As New SmartComboBox With {.Width = 160}
        Box.Controls.Add(Smart)
        Smart.Setup(New SmartComboBoxStructure(People, Nothing, True, Enums.FillWith.Normal, 160, ""))
        Smart.SelectedIndex = 2
        AddLabelled(Box, "SmartComboBox", Smart, 50)

        Dim Colours As New IXRORIOComboBox With {.Width = 160, .FocusColor = Color.White}
        Colours.SetupSpecial(IXRORIOComboBox.SpecialFill.WebColors)
        Colours.SelectedIndex = Colours.Find("CornflowerBlue")
        AddLabelled(Box, "IXRORIOComboBox", Colours, 80)

        ' Set up as a form's designer sets a SmartFileName.
        Dim Files As New SmartFileName With {.DropDownStyle = ComboBoxStyle.DropDownList, .DrawMode = DrawMode.OwnerDrawVariable, .ItemHeight = 15,
                                             .ListRowHeight = 19, .MaxDropDownItems = 16, .Width = 160, .FocusColor = Color.White}
        ' SelectedIndex 1 then shows the second path.
        Files.Items.AddRange(New Object() {"/etc/hostname", "/etc/hosts", "/usr/share/common-licenses/GPL-3"})
        Files.SelectedIndex = 1
        AddLabelled(Box, "SmartFileName", Files, 110)

        Dim FileCombo As New ItFileNameCombo
        FileCombo.Fill(New String() {"/var/log/syslog", "/etc/fstab", "/usr/bin/mono"}, True)
        FileCombo.SelectedIndex = 0
        AddLabelled(Box, "ItFileNameCombo", FileCombo, 150)

        ' DisplayColumn 1 is the Region column of the table built below; Code is column 0.
        Dim Checked As New ItCheckedCombo With {.DisplayColumn = 1}
        AddLabelled(Box, "ItCheckedCombo", Checked, 180)
        Dim Regions As New DataTable("Regions")
        Regions.Columns.Add("Code")
        Regions.Columns.Add("Region")
        For Each Region As String In {"N,North", "S,South", "E,East", "W,West"}
            ' Split gives a two-element array, so "N,North" fills Code with N and Region with
            ' North.
            Regions.Rows.Add(Region.Split(","c))
        Next
        Checked.Fill(Regions, "N,E", True)

        Dim Colour As New ItColorCombo
        ' This combo and ItCheckedCombo are placed in the box before they are filled, the reverse
        ' of the order used above.
        AddLabelled(Box, "ItColorCombo", Colour, 210)
        Colour.Fill(False)
        ' Looks in column 0 for an entry equal to SeaGreen and selects that row.
        Colour.SelectedIndex = Colour.Find(0, "SeaGreen", Itp.WinForms.ListControls.CompareMethod.EqualTo, False)
    End Sub

    Private Sub AddListAndGrid(ByVal top As Integer)
        Dim ListBox As GroupBox = Group("SmartList", New Rectangle(300, top, 460, 230))
        ' Inset 8 from the left and 18 from the top, so the list ends at 452 by 220 inside the 460
        ' by 230 group. The grid below uses the same bounds.
        List.Bounds = New Rectangle(8, 18, 444, 202)
        ListBox.Controls.Add(List)
        List.Fill(People)

        ' Starts 240 below the list group, which is its 230 height plus a 10-pixel gap.
        Dim GridBox As GroupBox = Group("SmartGrid", New Rectangle(300, top + 240, 460, 230))
        Dim Grid As New SmartGrid With {.Bounds = New Rectangle(8, 18, 444, 202)}
        GridBox.Controls.Add(Grid)
        ' Each row of the array describes one grid column: cell type, alignment letter, width,
        ' header text, a setup object (or the button's text) and a flag. The Key column is 0 wide
        ' and is the only one flagged True. The 4 after the array matches the four rows filled
        ' below.
        Grid.Setup(New Object(,) {
            {"SmartBox", "L", 90, "Name", New SmartBoxStructure(Enums.SmartBoxInputType.StringBox, 20), False},
            {"SmartPicker", "C", 100, "Date", New SmartPickerStructure(Enums.SmartPickerInputType.ddMMMyyyy, True), False},
            {"TextBox", "L", 0, "Key", Nothing, True},
            {"SmartComboBox", "L", 100, "Person", New SmartComboBoxStructure(People), False},
            {"CheckBox", "C", 45, "Done", Nothing, False},
            {"DisableButton", "C", 60, "Go", "Run", False}}, 4, False, Enums.DGVSpecial.NumbersInRowHeaders)
        For r As Integer = 0 To 3
            ' Cells are addressed column first, then row, in the order the columns were set up:
            ' Name, Date, Key, Person, Done.
            Grid(0, r).Value = "Task " & (r + 1)
            ' The dates are a week apart, so row 3 lands 21 days after row 0.
            Grid(1, r).Value = #6/1/2024#.AddDays(r * 7)
            Grid(2, r).Value = People.Rows(r)("Code")
            Grid(3, r).Value = People.Rows(r)("Name")
            ' Done is ticked on rows 0 and 2, where r Mod 2 is 0.
            Grid(4, r).Value = r Mod 2 = 0
        Next
        ' Column 5 is the DisableButton column, and only the last row's button is disabled. The
        ' cast needs that cell to be a DGVDisableButtonCell.
        CType(Grid(5, 3), DGVDisableButtonCell).Enabled = False
    End Sub

    Private Sub AddChartAndMore(ByVal top As Integer)
        Dim ChartBox As GroupBox = Group("Chart", New Rectangle(765, top, 400, 250))
        Dim Chart As New Chart With {.Bounds = New Rectangle(8, 18, 384, 224), .BackColor = Color.White, .DrawGridLines = True, .DrawPlotPoints = True, .DrawWidth = 2, .DrawStyle = Enums.ChartStyle.Curve}
        ChartBox.Controls.Add(Chart)
        ' Two series of seven points each, with one colour per series.
        Chart.Items.Add("Sales", Color.SteelBlue, New Integer() {12, 19, 15, 27, 31, 24, 36})
        Chart.Items.Add("Costs", Color.IndianRed, New Integer() {10, 14, 13, 18, 22, 21, 25})
        ' Called once both series have been added.
        Chart.Draw()

        Dim Banner As GroupBox = Group("Marquee", New Rectangle(765, top + 260, 400, 70))
        Banner.Controls.Add(New Marquee With {.Bounds = New Rectangle(8, 18, 384, 44), .MarqueeText = "IXRORIO Controls Under Mono", .ScrollSpeed = 3,
                                             .TextShadow = True, .ShadowColor = Color.Silver, .ForeColor = Color.Navy, .Font = New Font("Tahoma", 14)})

        Dim Progress As GroupBox = Group("SmartProgressBar", New Rectangle(765, top + 340, 400, 60))
        Dim Bar As New SmartProgressBar With {.Bounds = New Rectangle(8, 22, 384, 24)}
        Progress.Controls.Add(Bar)
        Frm.ZeroProgressBar(Bar, 100)
        Bar.Value = 65
    End Sub

    Private Sub ToolClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs)
        ' Relies on each tool item's Name holding its ToolOption value as a number; that value
        ' picks the case below.
        Select Case CType(CInt(e.ClickedItem.Name), Enums.ToolOption)
            Case Enums.ToolOption.First, Enums.ToolOption.Prev, Enums.ToolOption.Next, Enums.ToolOption.Last
                ' The four navigation buttons pass their option on to the list unchanged.
                List.Scroll(CType(CInt(e.ClickedItem.Name), Enums.ToolOption))
            Case Enums.ToolOption.Search
                ' Toggles the search panel; BringToFront keeps it above any controls it overlaps
                ' while it is shown.
                PanSearch.Visible = Not PanSearch.Visible
                PanSearch.BringToFront()
            Case Enums.ToolOption.Insert, Enums.ToolOption.Edit, Enums.ToolOption.Delete
                ' Insert, Edit and Delete change no data here: they only show the mode text in the
                ' status bar and play a buzzer.
                StatusMode.Text = Frm.EditModeText(CType(CInt(e.ClickedItem.Name), Enums.ToolOption))
                Vbl.PlaySound(Enums.StandardSound.Buzzer, False)
            Case Enums.ToolOption.Help
                Frm.ShowHelp(HelpNavigator.TableOfContents, "")
        End Select
    End Sub

End Class

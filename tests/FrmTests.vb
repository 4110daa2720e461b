''' <summary>
''' Checks the Frm helpers that add tool strips, status bars, buttons, lists, panels and tabs to a
''' form, and the helpers that walk and reset child controls. Also checks sound playback through
''' Vbl.PlaySound. Tests that lower Common.USERLEVEL to Restricted restore Supervisor in a Finally
''' block, because the level is shared state that later calls and tests read. Message boxes raised
''' by the helpers are answered by MsgBoxCloser, whose Texts holds their messages in order.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class FrmTests

    <Test>
    Public Sub ToolStripButtonsPerOption()
        Dim Form As New Form
        Dim Strip As ToolStrip = Nothing
        Common.USERLEVEL = Enums.SecurityLevel.Restricted
        Try
            ' SetupToolStrip creates the strip, adds it to the form under the name ToolStrip and
            ' hands it back through the ByRef argument, with one item per option and a
            ' ToolStripSeparator for Separator.
            Frm.SetupToolStrip(Form, Strip, New Enums.ToolOption() {Enums.ToolOption.First, Enums.ToolOption.Separator, Enums.ToolOption.ImportCSV, Enums.ToolOption.ClearData, Enums.ToolOption.ReadKeyfob})
        Finally
            Common.USERLEVEL = Enums.SecurityLevel.Supervisor
        End Try
        Assert.AreSame(Strip, Form.Controls("ToolStrip"))
        Assert.AreEqual(5, Strip.Items.Count)
        Assert.IsInstanceOf(Of ToolStripSeparator)(Strip.Items(1))
        Dim First As ToolStripItem = Strip.Items(0)
        Assert.AreEqual("First", First.Text)
        Assert.AreEqual("Move To The First Record", First.ToolTipText)
        Assert.AreEqual(New Size(40, 57), First.Size)
        Assert.AreEqual("Import CSV", Strip.Items(2).Text)
        Assert.AreEqual("Read Fob", Strip.Items(4).Text)
        Assert.IsTrue(Strip.Items.Cast(Of ToolStripItem).Where(Function(i) TypeOf i Is ToolStripButton).All(Function(i) i.Image IsNot Nothing))
        Assert.IsTrue(Strip.Items(2).Enabled)
        Assert.IsFalse(Strip.Items(3).Enabled, "Clear Data is disabled for a Restricted user")
        Form.Dispose()
    End Sub

    <Test>
    Public Sub BuzzerPlaysThroughTheSoundDevice()
        ' The variable names the file the sound device writes to; when it is unset, Assume marks
        ' the test inconclusive rather than failed.
        Dim SoundFile As String = Environment.GetEnvironmentVariable("IXRORIO_SOUND_FILE")
        Assume.That(SoundFile, [Is].Not.Null, "run through test.sh, which sets the sound stand-in")
        IO.File.Delete(SoundFile)
        ' With True the call waits for playback, so the file can be checked at once; with False it
        ' returns early, so the later check follows 1500 ms of Pump.
        Vbl.PlaySound(Enums.StandardSound.Buzzer, True)
        ' The device writes whole buffers while it plays; the last part follows when it closes.
        Assert.Greater(New IO.FileInfo(SoundFile).Length, 0)
        IO.File.Delete(SoundFile)
        Vbl.PlaySound(Enums.StandardSound.Buzzer, False)
        Pump(1500)
        Assert.Greater(New IO.FileInfo(SoundFile).Length, 0, "played in the background")
    End Sub

    <Test>
    Public Sub FormLayoutHelpers()
        Dim Form As New Form With {.Size = New Size(800, 600), .FormBorderStyle = FormBorderStyle.FixedSingle}
        Form.Show()
        Dim Strip As ToolStrip = Nothing
        Frm.SetupToolStrip(Form, Strip, New Enums.ToolOption() {Enums.ToolOption.First})
        Dim Bar As StatusBar = Nothing, Text As StatusBarPanel = Nothing, Mode As New StatusBarPanel, Progress As New SmartProgressBar
        ' Bar and Text are created by the helper and returned by reference, while the given Mode
        ' panel and progress bar are placed on the form, the progress bar hidden.
        Frm.SetupStatusBar(Form, Bar, Text, Mode, Progress)
        Assert.AreSame(Bar, Form.Controls("StatusBar"))
        Assert.AreEqual(New String() {"StatusText", "StatusMode"}, Bar.Panels.Cast(Of StatusBarPanel).Select(Function(p) p.Name).ToArray)
        Assert.AreSame(Progress, Form.Controls("ProgressBar"))
        Assert.IsFalse(Progress.Visible)

        ' Buttons(1) declares two elements, one per EditButton passed.
        Dim Buttons(1) As Button
        Common.USERLEVEL = Enums.SecurityLevel.Restricted
        Try
            Frm.SetupButtons(Form, Buttons, New Enums.EditButton() {Enums.EditButton.Ok, Enums.EditButton.Cancel}, True)
            Assert.AreEqual("&Ok", Buttons(0).Text)
            Assert.IsFalse(Buttons(0).Enabled, "Restricted users cannot confirm")
            Assert.AreEqual(67, Buttons(1).Left - Buttons(0).Left)
            ' EnableControls(False) disables the strip and shows the busy text in Mode; with True
            ' the Ok button stays off because the user level is still applied.
            Frm.EnableControls(Strip, Buttons, Mode, False)
            Assert.AreEqual("Busy, Please Wait...", Mode.Text)
            Assert.IsFalse(Strip.Enabled)
            Frm.EnableControls(Strip, Buttons, Mode, True)
            Assert.IsFalse(Buttons(0).Enabled, "Ok stays disabled for Restricted users")
            Assert.IsTrue(Buttons(1).Enabled, "Cancel")
        Finally
            Common.USERLEVEL = Enums.SecurityLevel.Supervisor
        End Try
        Dim Abort As Button = Nothing
        Frm.SetupAbortButton(Form, Abort)
        Assert.AreEqual("&Abort", Abort.Text)
        Frm.ButtonVisible(New Button() {Abort})
        Assert.IsTrue(Abort.Visible)

        Dim List As New SmartList
        Frm.SetupSmartList(Form, List, Strip, Bar)
        ' The list sits 3 pixels and the edit panel 2 pixels below the height of the strip's first
        ' item.
        Assert.AreEqual(Strip.Items(0).Height + 3, List.Top)
        Dim Edit As New Panel With {.Name = "PanEdit"}
        Form.Controls.Add(Edit)
        Frm.SetupEditPanel(Form, Edit, True)
        Assert.AreEqual(Strip.Items(0).Height + 2, Edit.Top)
        Dim Tabs As New TabControl
        Frm.SetupTabControl(Form, Tabs)
        Assert.AreEqual(Edit.Width - 4, Tabs.Width)
        Assert.AreEqual("Import CSV", Frm.EditModeText(Enums.ToolOption.ImportCSV))
        ' An option with no edit-mode text maps to Unknown.
        Assert.AreEqual("Unknown", Frm.EditModeText(Enums.ToolOption.First))
        Form.Dispose()
    End Sub

    <Test>
    Public Sub ChildControlHelpers()
        Dim Form As New Form
        Dim Group As New GroupBox
        Dim Label As New Label
        Dim Box As New SmartBox With {.Text = "text"}
        Dim Check As New CheckBox With {.Checked = True}
        Dim Combo As New ComboBox
        Combo.Items.AddRange(New Object() {"one", "two"})
        Combo.SelectedIndex = 1
        Dim Grid As New DataGridView
        Grid.Columns.Add(New DataGridViewCheckBoxColumn)
        Grid.Columns.Add(New DataGridViewTextBoxColumn)
        Grid.Rows.Add(True, "cell")
        Group.Controls.AddRange(New Control() {Label, Box})
        Form.Controls.AddRange(New Control() {Group, Check, Combo, Grid})
        Form.Show()

        ' The walk is depth first, so Group is followed by its Label and Box before Check, Combo
        ' and Grid.
        Dim All As Control() = Frm.GetChildControls(Form)
        Assert.AreEqual(New Control() {Group, Label, Box}, All.Take(3).ToArray, "each control before its own children")
        ' Only group boxes are recoloured; the Label inside keeps ControlText.
        Frm.ColorGroupBox(Form)
        Assert.AreEqual(Color.FromArgb(0, 70, 213), Group.ForeColor)
        Assert.AreEqual(Color.FromKnownColor(KnownColor.ControlText), Label.ForeColor)
        Frm.ChildGroupBoxesVisible(Form, False)
        Assert.IsFalse(Group.Visible)

        ' ClearControls resets by control type: text emptied, check boxes cleared, combos set to
        ' index 0 rather than -1, and grid cells set to False or an empty string.
        Frm.ClearControls(Form)
        Assert.AreEqual("", Box.Text)
        Assert.IsFalse(Check.Checked)
        Assert.AreEqual(0, Combo.SelectedIndex)
        Assert.AreEqual(False, Grid(0, 0).Value)
        Assert.AreEqual("", Grid(1, 0).Value)

        Using Closer As New MsgBoxCloser
            Frm.CantReadSelectedMsg()
            ' With an empty file name ShowHelp shows the no-help-file message instead of opening
            ' help.
            Frm.ShowHelp(HelpNavigator.TableOfContents, "")
            StringAssert.StartsWith("Cannot Read The Selected Record", Closer.Texts(0))
            Assert.AreEqual(Common.TXTNoHelpFile, Closer.Texts(1))
        End Using
        Form.Dispose()
    End Sub

End Class

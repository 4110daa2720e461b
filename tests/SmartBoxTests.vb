''' <summary>
''' Builds each SmartBox on a fresh, shown form and drives it the way a user would: setting its
''' text, clicking its button, leaving it so it validates and, for Escape, sending a real key. Leave
''' focuses the inner TextBox and validates the form while MsgBoxCloser answers any message box, so
''' each test can assert what was said. CloseHost runs after every test and before every new box, so
''' only one host form is open at a time. Inner controls are found by their names, "TextBox" and
''' "Button".
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SmartBoxTests

    Private Host As Form

    <TearDown>
    Public Sub CloseHost()
        If Host IsNot Nothing Then Host.Dispose()
        Host = Nothing
    End Sub

    Private Function NewBox(ByVal struct As SmartBoxStructure) As SmartBox
        ' Disposes of any earlier host so boxes from earlier tests cannot take part in validation.
        CloseHost()
        Host = New Form
        Dim Box As New SmartBox
        Host.Controls.Add(Box)
        Box.Setup(struct)
        Host.Show()
        Return Box
    End Function

    ''' <summary>
    ''' Leaves the box as a user would: its TextBox is validated, and any message box is answered
    ''' and its text kept.
    ''' </summary>
    Private Function Leave(ByVal box As SmartBox, ByVal messages As List(Of String), Optional ByVal answer As DialogResult = DialogResult.OK) As Boolean
        box.Controls("TextBox").Focus()
        Using Closer As New MsgBoxCloser(answer)
            ' ValidateChildren is False if any validating handler cancelled, which the tests read
            ' as the box refusing the entry.
            Dim Valid As Boolean = Host.ValidateChildren()
            messages.AddRange(Closer.Texts)
            Return Valid
        End Using
    End Function

    <Test>
    Public Sub CasingAndToggleButton()
        Dim Box As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.StringBox, 30))
        Dim Toggle As Button = CType(Box.Controls("Button"), Button)
        Assert.IsTrue(Toggle.Visible And Toggle.Enabled)
        Box.Text = "JOHN MCDONALD o'neil"
        Assert.AreEqual("JOHN MCDONALD o'neil", Box.Text)
        ' Each click moves to the next casing: proper case, which keeps Mc and O' names right,
        ' then upper, then lower.
        Toggle.PerformClick()
        Assert.AreEqual("John McDonald O'Neil", Box.Text)
        Toggle.PerformClick()
        Assert.AreEqual("JOHN MCDONALD O'NEIL", Box.Text)
        Toggle.PerformClick()
        Assert.AreEqual("john mcdonald o'neil", Box.Text)

        ' Forced upper case disables the toggle and converts text as it is assigned.
        Box.CharacterCasing = Enums.SmartBoxCharacterCasing.Upper
        Assert.IsFalse(Toggle.Enabled)
        Box.Text = "mixed Case"
        Assert.AreEqual("MIXED CASE", Box.Text)
    End Sub

    <Test>
    Public Sub ButtonToolTipUnderTheMessageLoop()
        Dim Box As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.StringBox, 30))
        ' Parking the pointer at the origin makes the move onto the button a real entry.
        MoveTo(Point.Empty)
        Dim Ticks As Integer = 0
        Dim Ticker As New Timer With {.Interval = 300}
        ' Ticks come every 300 ms: the first puts the pointer on the button and the sixth closes
        ' the form, so the pointer rests there for about 1.5 seconds under Application.Run's real
        ' message loop.
        AddHandler Ticker.Tick, Sub()
                                    Ticks += 1
                                    If Ticks = 1 Then MoveTo(Box.Controls("Button").PointToScreen(New Point(5, 5)))
                                    If Ticks = 6 Then Host.Close()
                                End Sub
        Ticker.Start()
        Application.Run(Host)
        Ticker.Dispose()
        Assert.AreEqual(6, Ticks, "the pointer rested on the button and the program ran on")
    End Sub

    <Test>
    Public Sub NumberBoxFormatting()
        ' MaxLength 6 with two decimals: 12.346 rounds to 12.35, and zeros pad it to six
        ' characters, giving 012.35.
        Dim Struct As New SmartBoxStructure(Enums.SmartBoxInputType.NumberBox, 6)
        Struct.DecimalPlaces = 2
        Struct.PadLeadingZeros = True
        Dim Box As SmartBox = NewBox(Struct)
        Assert.IsFalse(Box.Controls("Button").Visible)
        Box.Text = "12.346"
        Assert.AreEqual("012.35", Box.Text)
        Box.Text = "-5"
        Assert.AreEqual("-05.00", Box.Text, "the zeros go after the sign")
        ' A zero shows blank unless ShowZero is set; with it set, text that is not a number shows
        ' as a padded zero.
        Box.Text = "0"
        Assert.AreEqual("", Box.Text)
        Box.ShowZero = True
        Box.Text = "abc"
        Assert.AreEqual("000.00", Box.Text)
    End Sub

    <Test>
    Public Sub RangeMinutesAndRequiredChecks()
        Dim Messages As New List(Of String)
        ' In a time box the decimals are minutes, so 1.75 holds 75 minutes and is refused, and a
        ' five-character box with two decimals tops out at 99.59.
        Dim Struct As New SmartBoxStructure(Enums.SmartBoxInputType.TimeBox, 5)
        Struct.DecimalPlaces = 2
        Struct.MinimumValue = 1
        Dim Box As SmartBox = NewBox(Struct)

        Box.Text = "0.5"
        Assert.IsFalse(Leave(Box, Messages))
        StringAssert.Contains(Common.TXTValueIsLess & " 1", Messages.Last)
        Box.Text = "1.75"
        Assert.IsFalse(Leave(Box, Messages))
        StringAssert.Contains(Common.TXTInvalidMinutes, Messages.Last)
        Box.Text = "99.60"
        Assert.IsFalse(Leave(Box, Messages))
        StringAssert.Contains(Common.TXTValueIsGreater & " 99.59", Messages.Last)
        Box.Text = "1.45"
        Assert.IsTrue(Leave(Box, Messages))
        ' Only the three refusals added messages; the valid 1.45 added none.
        Assert.AreEqual(3, Messages.Count)

        Box.MustMakeEntry = True
        Box.Text = ""
        Assert.IsFalse(Leave(Box, Messages))
        Assert.AreEqual(Common.TXTValueRequired, Messages.Last)

        ' The number box has no length limit, so six digits pass and no message is added.
        Dim Unlimited As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.NumberBox, 0))
        Unlimited.Text = "123456"
        Assert.IsTrue(Leave(Unlimited, Messages), "MaxLength 0 sets no maximum")
        Assert.AreEqual(4, Messages.Count)

        Dim Text As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.StringBox, 10))
        Text.MustMakeEntry = True
        Assert.IsFalse(Leave(Text, Messages))
        Assert.AreEqual(Common.TXTTextRequired, Messages.Last)
    End Sub

    <Test>
    Public Sub HoursBoxOffersMinutesForHalfHours()
        Dim Messages As New List(Of String)
        Dim Struct As New SmartBoxStructure(Enums.SmartBoxInputType.HoursBox, 5)
        Struct.DecimalPlaces = 2
        Dim Box As SmartBox = NewBox(Struct)
        Box.Text = "7.5"
        ' 7.5 is read as half an hour, and the box offers 7.30; answering Yes takes the offer.
        Assert.IsTrue(Leave(Box, Messages, DialogResult.Yes))
        StringAssert.Contains("Change It To 7.30", Messages.Single)
        Assert.AreEqual("7.30", Box.Text)

        ' The shared setting is restored in Finally, so other tests see it reset even if an assert
        ' fails.
        Common.WARN50MINS = False
        Try
            Box = NewBox(Struct)
            Box.Text = "7.25"
            Assert.IsTrue(Leave(Box, Messages, DialogResult.Yes))
            Assert.AreEqual(1, Messages.Count, "the shared setting turns the offer off")
            Assert.AreEqual("7.25", Box.Text)
        Finally
            Common.WARN50MINS = Nothing
        End Try
    End Sub

    <Test>
    Public Sub FolderBoxBrowsesAndEscapeRestores()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "ixrorio-folder")
        ' The folder must exist, because the browse dialog opens at the box's text.
        IO.Directory.CreateDirectory(Folder)
        Dim Box As SmartBox = NewBox(New SmartBoxStructure(Enums.SmartBoxInputType.FolderBox, 200, "Pick A Folder", False))
        Box.Text = Folder
        Using Closer As New MsgBoxCloser
            CType(Box.Controls("Button"), Button).PerformClick()
            Dim Until As Date = Date.Now.AddSeconds(3)
            ' The click returns only after the dialog closes, and the loop keeps handling events
            ' for up to three seconds in case the closer has not seen it yet.
            Do While Closer.Texts.Count = 0 AndAlso Date.Now < Until
                Application.DoEvents()
            Loop
            Assert.AreEqual("Browse For Folder", Closer.Texts.Single)
        End Using
        Assert.AreEqual(Folder, Box.Text)

        ' A user's Escape, through the X server: the text goes back to what it was on entry.
        Host.Text = "SmartBoxEscape"
        ' Moving focus away and back makes the text on entry the folder path, which Escape
        ' restores.
        Box.Controls("Button").Focus()
        Box.Controls("TextBox").Focus()
        Application.DoEvents()
        Box.Controls("TextBox").Text = "typed"
        ' xdotool focuses the window and sends Escape through the X server, so the key arrives as
        ' a user's would.
        Dim Key As Process = Process.Start("sh", "-c ""xdotool search --name SmartBoxEscape | head -1 | xargs -I{} xdotool windowfocus {} key Escape""")
        Key.WaitForExit()
        Dim Wait As Date = Date.Now.AddSeconds(1)
        Do While Box.Text = "typed" AndAlso Date.Now < Wait
            Application.DoEvents()
        Loop
        Assert.AreEqual(Folder, Box.Text)

        ' A read-only box disables its browse button, which is checked after a resize.
        Box.ReadOnly = True
        Box.Width += 10
        Assert.IsFalse(Box.Controls("Button").Enabled, "a read-only box cannot be browsed")
    End Sub

End Class

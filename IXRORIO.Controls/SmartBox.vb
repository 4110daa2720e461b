' Wraps a TextBox and a side button into one input control that filters keystrokes, reformats text
' and validates it according to BoxType: free text with casing rules, folder paths picked through
' a dialog, or numeric, time and hours values. Text written from outside and focus changes both go
' through Display, which trims, recases or number-formats the inner TextBox and copies the result
' back to the control's Text. The Displaying flag stops that copy from re-entering OnTextChanged.
' Validation runs from the Validating event and from ProcessCmdKey. In both cases InputIsValid
' reformats first and then checks required entry, range and minutes, showing a message box on
' failure. Property values set in the designer are only pushed into the inner TextBox when Load
' runs, or through Setup.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Text
Imports System.Text.RegularExpressions


''' <summary>
''' A designer-backed user control whose settings live in m_ fields and are pushed into the child
''' TextBox and Button by Load, Resize and the property setters.
''' </summary>
<Designer(GetType(SmartBoxDesigner))> Public Class SmartBox

#Region "Declarations"

    ''' <summary>
    ''' Chooses the branch taken in KeyPress, Display, SmartBox_Resize, Button_Click and
    ''' InputIsValid.
    ''' </summary>
    Dim m_BoxType As Enums.SmartBoxInputType
    Dim m_FocusColor As Color
    Dim m_NormalColor As Color
    Dim m_MaxLength As Integer
    Dim m_DecimalPlaces As Integer
    ''' <summary>
    ''' Zero means no explicit maximum. InputIsValid then derives one from MaxLength and
    ''' DecimalPlaces, or uses Decimal.MaxValue when MaxLength is also zero.
    ''' </summary>
    Dim m_MaximumValue As Decimal
    Dim m_MinimumValue As Decimal
    Dim m_ShowZero As Boolean
    Dim m_PadLeadingZeros As Boolean
    Dim m_MustMakeEntry As Boolean
    Dim m_HideButton As Boolean
    Dim m_Warn50Mins As Boolean
    Dim m_ReadOnly As Boolean
    Dim m_Multiline As Boolean
    Dim m_ScrollBars As ScrollBars
    Dim m_UseSystemPasswordChar As Boolean
    Dim m_BrowserTitle As String
    Dim m_ShowNewFolderButton As Boolean
    Dim m_CharacterCasing As Enums.SmartBoxCharacterCasing
    Dim m_TextAlign As HorizontalAlignment

    ''' <summary>
    ''' The TextBox text captured on Enter, which Escape puts back.
    ''' </summary>
    Dim OriginalValue As String
    ''' <summary>
    ''' The casing currently applied by Display and shown on the button, held as an Integer. Button
    ''' clicks step it away from CharacterCasing, and DisplayImage(True) resets it.
    ''' </summary>
    Dim CurrentCasing As Integer
    ''' <summary>
    ''' True while Display rewrites the text, so that OnTextChanged does not reformat again when
    ''' Display assigns Me.Text.
    ''' </summary>
    Dim Displaying As Boolean


#End Region

#Region "Events"
    Public Event CrPressed As EventHandler
    ''' <summary>
    ''' The worker thread that hosts the folder dialog, because the dialog needs an STA thread.
    ''' </summary>
    Dim FolderBrowserThread As System.Threading.Thread
    ''' <summary>
    ''' Used with BeginInvoke so that SelectAll runs after the current focus message is handled
    ''' rather than inside it.
    ''' </summary>
    Public Delegate Sub SelectAllDelegate(ByVal txtBox As TextBox)
    ''' <summary>
    ''' Lets SetText marshal a value from the folder-browser thread back onto the UI thread.
    ''' </summary>
    Public Delegate Sub SetTextCallback(ByVal [text] As String)
#End Region

#Region "SmartBox_Load"
    ''' <summary>
    ''' Copies the stored property values into the inner TextBox, because most setters only store
    ''' them. Then it lays out the button, sets the starting casing and icon, and enables
    ''' validation.
    ''' </summary>
    Private Sub SmartBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not [ReadOnly] Then
            TextBox.BackColor = NormalColor
        End If
        Me.BackColor = Color.Transparent
        TextBox.MaxLength = MaxLength
        TextBox.RightToLeft = Me.RightToLeft
        TextBox.TextAlign = TextAlign
        TextBox.Text = Me.Text
        TextBox.TabIndex = Me.TabIndex
        TextBox.Multiline = Multiline
        TextBox.ScrollBars = ScrollBars
        TextBox.UseSystemPasswordChar = UseSystemPasswordChar
        ' Lays out the control now, so the button and the TextBox width match BoxType and
        ' HideButton before the first paint.
        SmartBox_Resize(sender, e)
        ' Starts the toggle cycle at the configured casing; DisplayImage(True) on the next line
        ' does the same and picks the matching icon.
        CurrentCasing = CharacterCasing
        DisplayImage(True)
        MyBase.CausesValidation = True
    End Sub
#End Region

#Region "Properties"

#Region "Shadowed Properties"

#Region "Text"
    ''' <summary>
    ''' Permit access to the Text of the smartbox.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Always), Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), Bindable(True), _
     Description("The Text In The Box"), Category("SmartBox Properties")> _
    Public Overrides Property [Text]() As String
        Get
            ' The inner TextBox holds the only copy of the text, so reading Text never goes stale.
            Return Me.TextBox.Text
        End Get
        Set(ByVal value As String)
            TextBox.Text = value
            ' Raising TextChanged makes the OnTextChanged override format the new value through
            ' Display unless Display itself is writing.
            Me.OnTextChanged(EventArgs.Empty)
        End Set
    End Property
#End Region

#Region "TextAlign"
    <Category("SmartBox Properties"), Description("The Type Of Alignment In The Box")> _
    Public Property TextAlign() As HorizontalAlignment
        Get
            Return m_TextAlign
        End Get
        Set(ByVal value As HorizontalAlignment)
            ' Only stored here. The inner TextBox receives it in Load and in Setup.
            m_TextAlign = value
        End Set
    End Property
#End Region

#Region "CharacterCasing"
    <Category("SmartBox Properties"), Description("The Type Of Character Casing To Use When 'BoxType'=StringBox/FolderBox And 'CharacterCasing'=Normal")> _
    Public Property CharacterCasing() As Enums.SmartBoxCharacterCasing
        Get
            Return m_CharacterCasing
        End Get
        Set(ByVal value As Enums.SmartBoxCharacterCasing)
            m_CharacterCasing = value
            ' Re-lays out because the button is enabled only for a StringBox whose casing is
            ' Normal.
            SmartBox_Resize(Nothing, Nothing)
        End Set
    End Property
#End Region

#Region "CausesValidation"
    <Browsable(False)> _
    Public Shadows Property CausesValidation() As Boolean
        Get
            Return MyBase.CausesValidation
        End Get
        Set(ByVal value As Boolean)
            MyBase.CausesValidation = value
        End Set
    End Property
#End Region
#End Region

#Region "BoxType"
    <Category("SmartBox Properties"), Description("The Type Of Data The Box Contains")> _
    Public Property BoxType() As Enums.SmartBoxInputType
        Get
            Return m_BoxType
        End Get
        Set(ByVal value As Enums.SmartBoxInputType)
            m_BoxType = value
            ' A FolderBox needs its browse button, so choosing it clears HideButton. A later
            ' HideButton assignment can still hide the button again.
            If m_BoxType = Enums.SmartBoxInputType.FolderBox Then
                m_HideButton = False
            End If
            SmartBox_Resize(Nothing, Nothing)
        End Set
    End Property
#End Region

#Region "BackColor"
    ''' <summary>
    ''' Disallow access to the backcolor of the the control, control colors via Focuscolor & NormalColor.
    ''' </summary>
    <Browsable(False)> _
    Public Overloads Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property
#End Region

#Region "FocusColor"
    <Category("SmartBox Properties"), Description("The Background Color When The Box Has The Focus")> _
    Public Property FocusColor() As Color
        Get
            Return m_FocusColor
        End Get
        Set(ByVal value As Color)
            m_FocusColor = value
        End Set
    End Property
#End Region

#Region "NormalColor"
    <Category("SmartBox Properties"), Description("The Normal Background Color When The Box Doesnt Have The Focus")> _
    Public Property NormalColor() As Color
        Get
            Return m_NormalColor
        End Get
        Set(ByVal value As Color)
            m_NormalColor = value
            ' Applied at once, replacing whatever background the TextBox currently shows.
            TextBox.BackColor = value
        End Set
    End Property
#End Region

#Region "MaxLength"
    <Category("SmartBox Properties"), Description("The Maximum Characters That Can Be Entered In The Box (0=Unlimited)")> _
    Public Property MaxLength() As Integer
        Get
            Return m_MaxLength
        End Get
        Set(ByVal value As Integer)
            m_MaxLength = value
            ' Kept in step with the inner TextBox so that typing is limited as well as the
            ' formatting in Display.
            TextBox.MaxLength = m_MaxLength
        End Set
    End Property
#End Region

#Region "DecimalPlaces"
    <Category("SmartBox Properties"), Description("The Number Of Decimal Places When 'BoxType'=NumberBox/TimeBox/HoursBox")> _
    Public Property DecimalPlaces() As Integer
        Get
            Return m_DecimalPlaces
        End Get
        Set(ByVal value As Integer)
            ' Used in three places: the F format in Display, allowing "." in KeyPress, and the
            ' derived maximum in InputIsValid.
            m_DecimalPlaces = value
        End Set
    End Property
#End Region

#Region "MaximumValue"
    <Category("SmartBox Properties"), Description("The Maximum Allowed Value When 'BoxType'=NumberBox/TimeBox/HoursBox. 0=Maximum Allowed By 'MaxLength'")> _
    Public Property MaximumValue() As Decimal
        Get
            Return m_MaximumValue
        End Get
        Set(ByVal value As Decimal)
            m_MaximumValue = value
        End Set
    End Property
#End Region

#Region "MinimumValue"
    <Category("SmartBox Properties"), Description("The Minimum Allowed Value When 'BoxType'=NumberBox/TimeBox/HoursBox")> _
    Public Property MinimumValue() As Decimal
        Get
            Return m_MinimumValue
        End Get
        Set(ByVal value As Decimal)
            ' A negative minimum is what lets KeyPress accept the "-" key.
            m_MinimumValue = value
        End Set
    End Property
#End Region

#Region "ShowZero"
    <Category("SmartBox Properties"), Description("True=Show 0 If Value Is Zero, False=Show Empty")> _
    Public Property ShowZero() As Boolean
        Get
            Return m_ShowZero
        End Get
        Set(ByVal value As Boolean)
            ' Checked in Display after formatting, where a zero value becomes an empty box when
            ' this is False.
            m_ShowZero = value
        End Set
    End Property
#End Region

#Region "PadLeadingZeros"
    <Category("SmartBox Properties"), Description("True=Left Pad A NumberBox/TimeBox/HoursBox With Leading Zero's")> _
    Public Property PadLeadingZeros() As Boolean
        Get
            Return m_PadLeadingZeros
        End Get
        Set(ByVal value As Boolean)
            ' Only takes effect in Display when it formats with padding or the box is ReadOnly, so
            ' a box with focus shows the value unpadded.
            m_PadLeadingZeros = value
        End Set
    End Property
#End Region

#Region "HideButton"
    <Category("SmartBox Properties"), Description("True=Show A Button To The Right Of The StringBox To Toggle 'StringBox' Characters When 'CharacterCasing'=NormalFalse=Always Hide The Button And Use Full TextBox Width")> _
    Public Property HideButton() As Boolean
        Get
            Return m_HideButton
        End Get
        Set(ByVal value As Boolean)
            m_HideButton = value
            ' Re-lays out so that the TextBox takes the full width when the button is hidden.
            SmartBox_Resize(Nothing, Nothing)
        End Set
    End Property
#End Region

#Region "Warn50Mins"
    <Category("SmartBox Properties"), Description("True=Give A Reminder If .50 or .25 Entered In The Minutes When BoxType='HoursBox'. False=Dont Check")> _
    Public Property Warn50Mins() As Boolean
        Get
            Return m_Warn50Mins
        End Get
        Set(ByVal value As Boolean)
            m_Warn50Mins = value
        End Set
    End Property
#End Region

#Region "ReadOnly"
    <Category("SmartBox Properties"), Description("True=SmartBox Can't Be Edited")> _
    Public Shadows Property [ReadOnly]() As Boolean
        Get
            Return m_ReadOnly
        End Get
        Set(ByVal value As Boolean)
            ' Keeps the TextBox, the button and the background colour consistent. A read-only box
            ' uses the system control colour instead of NormalColor.
            m_ReadOnly = value
            TextBox.ReadOnly = value
            Button.Enabled = Not value
            If m_ReadOnly Then
                TextBox.BackColor = SystemColors.Control
            Else
                TextBox.BackColor = m_NormalColor
            End If
        End Set
    End Property
#End Region

#Region "Multiline"
    <Category("SmartBox Properties"), Description("True=Allow Multiple Lines When When BoxType='StringBox'. False=Just A Normal Single Line")> _
    Public Property Multiline() As Boolean
        Get
            Return m_Multiline
        End Get
        Set(ByVal value As Boolean)
            ' Only stored. The inner TextBox gets it in Load, and SmartBox_Resize reads it to
            ' decide which height follows which.
            m_Multiline = value
        End Set
    End Property
#End Region

#Region "UseSystemPasswordChar"
    <Category("SmartBox Properties"), Description("True=Dont Display Whats Being Typed, i.e a Login Password")> _
    Public Property UseSystemPasswordChar() As Boolean
        Get
            Return m_UseSystemPasswordChar
        End Get
        Set(ByVal value As Boolean)
            ' Only stored; pushed to the inner TextBox in Load.
            m_UseSystemPasswordChar = value
        End Set
    End Property
#End Region

#Region "ScrollBars"
    <Category("SmartBox Properties"), Description("Scrollbar Visibility When True=Allow Multiple Lines When When BoxType='StringBox' And Multiline='True'")> _
    Public Property ScrollBars() As ScrollBars
        Get
            Return m_ScrollBars
        End Get
        Set(ByVal value As ScrollBars)
            m_ScrollBars = value
            ' Unlike Multiline, this is pushed to the TextBox immediately.
            TextBox.ScrollBars = value
        End Set
    End Property
#End Region

#Region "BrowserTitle"
    <Category("SmartBox Properties"), Description("The Pop-Up Dialog Title When BoxType='FolderBox'")> _
    Public Property BrowserTitle() As String
        Get
            Return m_BrowserTitle
        End Get
        Set(ByVal value As String)
            m_BrowserTitle = value
        End Set
    End Property
#End Region

#Region "ShowNewFolderButton"
    <Category("SmartBox Properties"), Description("True=Allow The User To Create A New Folder When BoxType='FolderBox'")> _
    Public Property ShowNewFolderButton() As Boolean
        Get
            Return m_ShowNewFolderButton
        End Get
        Set(ByVal value As Boolean)
            ' Read by STAFolderBrowse each time the dialog opens.
            m_ShowNewFolderButton = value
        End Set
    End Property
#End Region

#Region "MustMakeEntry"
    <Category("SmartBox Properties"), Description("True=The User Cant Leave Blank If A StringBox, Or Leave As 0 For NumberBox/TimeBox/HoursBox. False=Blanks And Zero's Are Allowed")> _
    Public Property MustMakeEntry() As Boolean
        Get
            Return m_MustMakeEntry
        End Get
        Set(ByVal value As Boolean)
            ' Checked by InputIsValid. It rejects an empty string box, or a numeric box whose
            ' value parses as zero.
            m_MustMakeEntry = value
        End Set
    End Property
#End Region

#End Region

#Region "Event Handlers"

#Region "Resize"
    ''' <summary>
    ''' In the designer, repaints so the outline follows the TextBox size.
    ''' </summary>
    Private Sub TextBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox.Resize
        If Me.DesignMode Then
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Sizes the TextBox and, for string and folder boxes, places a square button at the right
    ''' edge. It also decides whether the button is enabled. Setters call it with Nothing arguments,
    ''' which it never reads.
    ''' </summary>
    Private Sub SmartBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        ' A multiline TextBox stretches to the control's height, while a single-line box forces
        ' the control down to the TextBox's own height.
        If Multiline Then
            TextBox.Height = Me.Height
        Else
            Me.Height = TextBox.Height
        End If

        ' Hidden first so that numeric, time and hours boxes, and boxes with HideButton set, end
        ' up without a button.
        Button.Visible = False

        Select Case BoxType
            Case Enums.SmartBoxInputType.NumberBox, Enums.SmartBoxInputType.TimeBox
                'Do Nothing Do Not Scale Width As Box Data Allignment Is Right

            Case Enums.SmartBoxInputType.HoursBox
                'No Button Required
            Case Else
                If HideButton = False Then
                    With Button
                        ' The button sits 1 pixel above the TextBox and is 2 pixels taller than
                        ' it, so it frames the box. It is square in single-line mode, and its
                        ' right edge extends 1 pixel past the control.
                        .Top = TextBox.Top - 1
                        If Not Multiline Then
                            .Height = TextBox.Height + 2
                            .Width = .Height
                        End If
                        .Left = Me.Width - .Width + 1
                        .Visible = True
                        ' Shown but disabled by default. Unless the box is ReadOnly, it is enabled
                        ' for FolderBox, and for StringBox only when CharacterCasing is Normal.
                        .Enabled = False
                        Select Case BoxType
                            Case Enums.SmartBoxInputType.StringBox
                                If CharacterCasing = Enums.SmartBoxCharacterCasing.Normal Then
                                    .Enabled = Not [ReadOnly]
                                End If

                            Case Enums.SmartBoxInputType.FolderBox
                                .Enabled = Not [ReadOnly]
                        End Select
                    End With
                End If
        End Select

        ' For example, a 120-wide control with a 20-high TextBox gets a 22x22 button at Left 99
        ' and a TextBox 99 wide. Without a button, the TextBox fills all 120.
        If Button.Visible Then
            'Scale Button Width To TextBox
            TextBox.Width = Me.Width - Button.Width + 1
        Else
            TextBox.Width = Me.Width
        End If

    End Sub

#End Region

#Region "Font"

    Private Sub SmartBox_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged
        'Set The Font Of The Components In The User Control To Equal The SmartControl Font Property

        TextBox.Font = Me.Font
        ' Font changes alter the TextBox height, which the single-line layout copies to the
        ' control's height.
        SmartBox_Resize(sender, e)

    End Sub

#End Region

#Region "Text Changed"
    ''' <summary>
    ''' Runs for every Text assignment. Outside Display, it resets the casing toggle and reformats
    ''' with padding. Display's own final Text assignment is skipped through the Displaying flag.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        MyBase.OnTextChanged(e)
        If Not Displaying Then
            TextBox.Text = Me.Text
            DisplayImage(True)
            Display(True)
        End If
    End Sub
#End Region

#Region "Button Click"
    Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button.Click
        Select Case BoxType
            Case Enums.SmartBoxInputType.StringBox
                ' Steps to the next casing. After the last member of SmartBoxCharacterCasing it
                ' wraps to 1, so clicking never returns to value 0. The icon and text then follow
                ' the new casing.
                CurrentCasing += 1
                If CurrentCasing >= [Enum].GetValues(GetType(Enums.SmartBoxCharacterCasing)).Length Then
                    CurrentCasing = 1
                End If
                DisplayImage(False)
                Display(True)
            Case Enums.SmartBoxInputType.FolderBox
                ' The dialog runs on its own STA thread and this handler returns at once. The
                ' chosen path comes back through SetText.
                FolderBrowserThread = New System.Threading.Thread(AddressOf Me.STAFolderBrowse)
                FolderBrowserThread.SetApartmentState(System.Threading.ApartmentState.STA)
                FolderBrowserThread.Start()
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It opens the dialog at the current text when that is an existing
    ''' directory, and otherwise at the root of C.
    ''' </summary>
    Private Sub STAFolderBrowse()
        Dim dlgFB As New FolderBrowserDialog
        With dlgFB
            .Description = BrowserTitle
            .ShowNewFolderButton = ShowNewFolderButton
            .RootFolder = System.Environment.SpecialFolder.Desktop

            Dim SelectPath As String = Me.Text
            If Not IO.Directory.Exists(SelectPath) Then SelectPath = "C:\"

            .SelectedPath = SelectPath
            If .ShowDialog() = DialogResult.OK Then
                ' The thread that created the control may differ from this one, so the new path
                ' goes through SetText.
                SetText(.SelectedPath)
            End If
        End With
        dlgFB = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Calls itself again through Invoke when on another thread, blocking until the UI thread has
    ''' set Text. Setting Text then triggers the normal formatting path.
    ''' </summary>
    Private Sub SetText(ByVal [text] As String)
        If Me.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf SetText)
            Me.Invoke(d, New Object() {[text]})
        Else
            Me.Text = [text]
        End If
    End Sub

#Region "TextBox Got Focus"
    Private Sub TextBox_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox.Enter
        ' Captured on every entry so that Escape restores the text present when focus arrived, not
        ' the last formatted value.
        OriginalValue = TextBox.Text
    End Sub

    Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox.GotFocus

        'Get The Color
        If Not [ReadOnly] Then
            ' A non-empty global focus colour overrides the control's own FocusColor. A global
            ' WARN50MINS value, when one is set, likewise overwrites Warn50Mins on every focus.
            If Common.FOCUSCOLOR <> Nothing Then
                TextBox.BackColor = Common.FOCUSCOLOR
            Else
                TextBox.BackColor = FocusColor
            End If
        End If

        'Check For Global Warn50Min Setting Change
        If Not (Common.WARN50MINS Is Nothing) Then Warn50Mins = Common.WARN50MINS.Value

        DisplayImage(True)
        ' Restores the configured casing and shows the value without leading-zero padding while
        ' editing; padding returns when validation calls Display(True).
        Display(False)

        ' Deferred through BeginInvoke so the whole text is selected after the focus change
        ' finishes.
        Me.BeginInvoke(New SelectAllDelegate(AddressOf SelectAll), New Object() {TextBox})
    End Sub

    Private Sub SelectAll(ByVal txtBox As TextBox)
        txtBox.SelectAll()
    End Sub

#End Region

#Region "LostFocus"

    Private Sub TextBox_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox.LostFocus
        ' The read-only background is left alone so it keeps the system control colour.
        If Not [ReadOnly] Then TextBox.BackColor = NormalColor
    End Sub

    Private Sub Button_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button.LostFocus
        ' Once focus leaves the button, the icon goes back to the configured casing even though
        ' the text keeps the toggled casing.
        DisplayImage(True)
    End Sub

#End Region

#Region "TextBox Validation Handlers"
    ''' <summary>
    ''' Cancelling keeps focus in the box until InputIsValid passes.
    ''' </summary>
    Private Sub TextBox_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBox.Validating

        'Reformat The SmartBox Value According To The BoxType
        If Not InputIsValid() Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Tab, Shift+Tab, Up, Down and Enter are checked before they move focus. Returning True
    ''' consumes the key, so an invalid entry stays where it is.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If (msg.Msg = Common.WM_KEYDOWN) Or (msg.Msg = Common.WM_SYSKEYDOWN) Then
            Select Case keyData

                Case Keys.Tab, Keys.Tab Or Keys.Shift, Keys.Up, Keys.Down, Keys.Enter
                    If Not InputIsValid() Then
                        Return True
                    End If

            End Select
        End If
        'No Errors Or Not Keydown Command
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Runs only for keys that ProcessCmdKey let through. For Enter, that means the input has
    ''' already passed validation.
    ''' </summary>
    Private Sub TextBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                If Multiline Then
                    'For Multiline Controls The Return/Enter Key Will Perform A New Line
                    RaiseEvent CrPressed(sender, e)
                Else
                    'For Single Line TextBox The Return/Enter Key Will Perform A Normal Tab
                    e.SuppressKeyPress = True
                    ' Single-line boxes treat Enter as Tab, moving focus to the next control.
                    SendKeys.Send("{tab}")
                End If
            Case Keys.Escape
                e.SuppressKeyPress = True
                ' Escape discards the edit back to the value on entry and reformats it without
                ' padding.
                TextBox.Text = OriginalValue
                Display(False)
        End Select
    End Sub

    ''' <summary>
    ''' Filters individual keystrokes. Text boxes are recased per character, and numeric boxes
    ''' reject anything outside the allowed character class, with a beep.
    ''' </summary>
    Private Sub TextBox_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox.KeyPress
        Dim VaildCharacters As String

        Select Case BoxType
            Case Enums.SmartBoxInputType.StringBox, Enums.SmartBoxInputType.FolderBox
                Select Case CharacterCasing
                    Case Enums.SmartBoxCharacterCasing.Normal
                        'Unrestricted Typing At KeyPress Level
                    Case Enums.SmartBoxCharacterCasing.Capitalise
                        'Normal TextBox
                    Case Enums.SmartBoxCharacterCasing.Upper
                        'UpperCase
                        e.KeyChar = Char.ToUpper(e.KeyChar)
                    ' Upper and Lower are enforced while typing. Normal and Capitalise pass keys
                    ' through, and Display applies Capitalise to whole words later.
                    Case Enums.SmartBoxCharacterCasing.Lower
                        'LowerCase
                        e.KeyChar = Char.ToLower(e.KeyChar)
                End Select


            ' Backspace (\x08) must be in the class because KeyPress also sees it. For example,
            ' DecimalPlaces 2 with MinimumValue -10 gives the class "[0-9\x08.-]", with "-" last
            ' so it is taken literally.
            Case Enums.SmartBoxInputType.NumberBox, Enums.SmartBoxInputType.TimeBox, Enums.SmartBoxInputType.HoursBox

                'Allow Backspace Key Manually
                VaildCharacters = "0-9\x08"

                'Allow Decimal Places
                If DecimalPlaces > 0 Then
                    VaildCharacters &= "."
                End If

                'Allow Negative Numbers
                If MinimumValue < 0 Then
                    VaildCharacters &= "-"
                End If

                ' Accepted characters can still be placed anywhere, such as two dots. Such text
                ' fails to parse in Display and is treated as zero.
                If Not System.Text.RegularExpressions.Regex.IsMatch(e.KeyChar, "[" & VaildCharacters & "]") Then
                    e.Handled = True
                    My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Beep)
                End If

        End Select

    End Sub
#End Region

#End Region

#Region "Switch Box Display Type"

#Region "Setup"
    ''' <summary>
    ''' Applies a whole configuration in one call, through the property setters. The order matters:
    ''' HideButton comes after BoxType, so it overrides the button that BoxType forces on for a
    ''' FolderBox.
    ''' </summary>
    Public Sub Setup(ByVal struct As SmartBoxStructure)

        With Me
            .BoxType = struct.BoxType
            .CharacterCasing = struct.CharacterCasing
            .RightToLeft = struct.RightToLeft
            .TextAlign = struct.TextAlign
            .MaxLength = struct.MaxLength
            .DecimalPlaces = struct.DecimalPlaces
            .MaximumValue = struct.MaximumValue
            .MinimumValue = struct.MinimumValue
            .MustMakeEntry = struct.MustMakeEntry
            .HideButton = struct.HideButton
            .PadLeadingZeros = struct.PadLeadingZeros
            .ShowZero = struct.ShowZero
            .Warn50Mins = struct.Warn50Mins
            .ReadOnly = struct.ReadOnly
            .FocusColor = struct.FocusColor
            .NormalColor = struct.NormalColor
            .Multiline = struct.Multiline
            .ScrollBars = struct.ScrollBars
            .UseSystemPasswordChar = struct.UseSystemPasswordChar
            .BrowserTitle = struct.BrowserTitle
            .ShowNewFolderButton = struct.ShowNewFolderButton
        End With

        ' TextAlign and RightToLeft are not passed to the inner TextBox by their setters, so they
        ' are applied to it directly here.
        With Me.TextBox
            .MaxLength = struct.MaxLength
            .RightToLeft = struct.RightToLeft
            .TextAlign = struct.TextAlign
        End With

        Me.Warn50Mins = struct.Warn50Mins


    End Sub
#End Region

#Region "Display"
    ''' <summary>
    ''' Normalises the text for the current BoxType and writes it back to Me.Text. The formatText
    ''' argument controls leading-zero padding. Every path first trims spaces and cuts the text to
    ''' MaxLength.
    ''' </summary>
    Private Sub Display(ByVal formatText As Boolean)
        'Display Text According To The Type Of BoxType And Set The Value
        Displaying = True 'Stop The OnTextChanged Override From Reformatting

        ' Trims only spaces before the MaxLength cut, so the number of visible characters is what
        ' gets counted.
        TextBox.Text = TextBox.Text.Trim(" "c)
        If MaxLength > 0 Then
            TextBox.Text = Strings.Left(TextBox.Text, MaxLength)
        End If
        Select Case BoxType
            Case Enums.SmartBoxInputType.FolderBox, Enums.SmartBoxInputType.StringBox
                ' Switches on CurrentCasing rather than CharacterCasing, so a casing chosen with
                ' the button takes effect.
                Select Case CurrentCasing
                    Case Enums.SmartBoxCharacterCasing.Normal
                        'Leave The Text Alone
                    Case Enums.SmartBoxCharacterCasing.Upper
                        TextBox.Text = TextBox.Text.ToUpper.Trim
                    Case Enums.SmartBoxCharacterCasing.Lower
                        TextBox.Text = TextBox.Text.ToLower.Trim
                    Case Enums.SmartBoxCharacterCasing.Capitalise
                        ' Words are runs of word characters and apostrophes. The text is
                        ' lowercased first, and then CapText capitalises each word: "o'neil
                        ' mcdonald" becomes "O'Neil McDonald".
                        Dim RE As New Regex("\b(\w|['])+\b")
                        TextBox.Text = TextBox.Text.ToLowerInvariant.Trim
                        TextBox.Text = RE.Replace(TextBox.Text, New MatchEvaluator(AddressOf CapText))
                End Select

            Case Enums.SmartBoxInputType.NumberBox, Enums.SmartBoxInputType.TimeBox, Enums.SmartBoxInputType.HoursBox

                Dim Value As Decimal
                ' Text that does not parse (empty, "1.2.3", "--") leaves Value at 0, which is then
                ' formatted as zero.
                Decimal.TryParse(TextBox.Text, Value)

                Dim sb As New StringBuilder(16)
                ' Builds a composite format that right-aligns the value to a MaxLength width with
                ' DecimalPlaces decimals. For example, MaxLength 6 and DecimalPlaces 2 give
                ' "{0,6:F2}", which turns "7" into "  7.00"; the Trim drops the alignment spaces.
                Dim FormatString As String = "{0," & MaxLength & ":F" & DecimalPlaces & "}"

                sb.Insert(0, String.Format(FormatString, Value))
                TextBox.Text = sb.ToString.Trim

                'Pad Leading Zeros If Required
                If formatText Or [ReadOnly] Then
                    ' Pads to MaxLength with zeros, counting every character: "12.35" with
                    ' MaxLength 6 becomes "012.35", and "-5" with MaxLength 4 becomes "-005".
                    If PadLeadingZeros And TextBox.Text.Length < MaxLength Then
                        TextBox.Text = TextBox.Text.Insert(If(Value < 0, 1, 0), New String("0"c, MaxLength - TextBox.Text.Length))
                    End If
                End If

                'Clear If Zero Is Not Required
                If Value = 0 Then
                    ' Runs after padding, so a zero value is blanked even if it was padded, for
                    ' example "000.00".
                    If Not ShowZero Then
                        TextBox.Text = ""
                    End If
                End If

        End Select

        'Set The Control Text After Formatting
        Me.Text = TextBox.Text

        'Let Code Set SmartBox Value Again
        Displaying = False
    End Sub


    ''' <summary>
    ''' Capitalises a matched word. For words longer than three characters that start with "Mc" or
    ''' "O'", it also capitalises the third character; "Mcdonald" becomes "McDonald".
    ''' </summary>
    Private Function CapText(ByVal m As Match) As String
        ' Return word with first letter uppercase.
        Dim Result As String = m.ToString()

        If Char.IsLower(Result.Chars(0)) Then
            Result = Char.ToUpper(Result.Chars(0)) + _
                     Result.Substring(1, Result.Length - 1)
        End If

        If Result.Length > 3 AndAlso (Result.StartsWith("Mc") Or _
          Result.StartsWith("O'")) Then
            Result = Result.Substring(0, 2) + _
              Result.Substring(2, 1).ToUpper() + _
              Result.Substring(3)
        End If

        Return Result
    End Function

#End Region

#Region "Display Image"
    ''' <summary>
    ''' Sets the button icon and tooltip. With setDefault it first drops any toggled casing back to
    ''' CharacterCasing. The StringBox icon is looked up by the CurrentCasing number, so the image
    ''' list order must follow the casing values.
    ''' </summary>
    Private Sub DisplayImage(ByVal setDefault As Boolean)
        If setDefault = True Then
            CurrentCasing = CharacterCasing
        End If
        If HideButton = False Then
            ' A Static local in an instance method gives each SmartBox one tooltip, created on the
            ' first call and reused afterwards.
            Static ButtonToolTip As New System.Windows.Forms.ToolTip
            ButtonToolTip.ShowAlways = True
            ButtonToolTip.ReshowDelay = 0
            ButtonToolTip.AutomaticDelay = 0
            ' Mono times a shown tip with AutoPopDelay, and a timer takes no interval of 0.
            If Common.OnMono Then ButtonToolTip.AutoPopDelay = 5000
            Select Case BoxType
                Case Enums.SmartBoxInputType.StringBox
                    Button.Image = ButtonImageList.Images(CurrentCasing)
                    ButtonToolTip.SetToolTip(Button, Common.TXTClickToToggle)

                Case Enums.SmartBoxInputType.FolderBox
                    Button.Image = ButtonImageList.Images("BoxBrowse.png")
                    ButtonToolTip.SetToolTip(Button, Common.TXTClickToBrowse)
            End Select
        End If
    End Sub

#End Region

#Region "InputIsValid"
    ''' <summary>
    ''' Reformats with padding and then applies the checks for the box type. It shows a message and
    ''' returns False on the first failure. Branches that show a message and do not return fall
    ''' through to the function's default of False. A read-only box passes once formatted.
    ''' </summary>
    Private Function InputIsValid() As Boolean

        'Check And Set The Value
        Dim Value As Decimal

        ' The checks run on the formatted text, so range tests see the value after parsing,
        ' rounding to DecimalPlaces and MaxLength truncation.
        Display(True)

        'Perform TextBox Checks
        If [ReadOnly] Then Return True
        Select Case BoxType
            Case Enums.SmartBoxInputType.StringBox, Enums.SmartBoxInputType.FolderBox
                If MustMakeEntry AndAlso TextBox.Text.Length = 0 Then
                    ' Empty text in a required string or folder box fails. Everything else in this
                    ' branch passes.
                    MsgBox(Common.TXTTextRequired, vbCritical, Common.OEMNAME)
                Else
                    Return True
                End If
            Case Else
                ' Unparseable or blank text counts as 0, so it is caught by MustMakeEntry or by a
                ' positive MinimumValue.
                Decimal.TryParse(TextBox.Text, Value)

                If Value = 0 AndAlso MustMakeEntry Then
                    MsgBox(Common.TXTValueRequired, vbCritical, Common.OEMNAME)
                ElseIf Value < MinimumValue Then
                    MsgBox(TextBox.Text & " " & Common.TXTValueIsLess & " " & MinimumValue, vbCritical, Common.OEMNAME)
                Else
                    Dim MaxValue As Decimal = MaximumValue

                    'If There Is No Maximum Allowed Value Specified Use The TextBox MaxLength Instead
                    If MaximumValue = 0 AndAlso MaxLength = 0 Then
                        ' With neither an explicit maximum nor a length limit, any decimal is
                        ' accepted.
                        MaxValue = Decimal.MaxValue
                    ElseIf MaximumValue = 0 Then
                        ' Derives the largest value that fits MaxLength characters. For example,
                        ' MaxLength 6 with DecimalPlaces 2 gives 999.99 for a NumberBox and 999.59
                        ' for time and hours boxes, where minutes stop at 59. With no decimals,
                        ' MaxLength 4 gives 9999.
                        Dim TmpVal As String
                        If DecimalPlaces = 0 Then
                            TmpVal = New String("9"c, MaxLength)
                        Else
                            ' Here MaxLength must exceed DecimalPlaces, because New String throws
                            ' ArgumentOutOfRangeException on a negative count.
                            TmpVal = New String("9"c, MaxLength - DecimalPlaces - 1) & "."
                            If BoxType = Enums.SmartBoxInputType.TimeBox Or BoxType = Enums.SmartBoxInputType.HoursBox Then
                                TmpVal &= "5" & New String("9"c, DecimalPlaces - 1)
                            Else
                                TmpVal &= New String("9"c, DecimalPlaces)
                            End If
                        End If
                        Decimal.TryParse(TmpVal, MaxValue)
                    End If

                    ' The message shows the formatted text and the limit used, whether that limit
                    ' was explicit or derived.
                    If Value > MaxValue Then
                        MsgBox(TextBox.Text & " " & Common.TXTValueIsGreater & " " & MaxValue, vbCritical, Common.OEMNAME)
                    Else
                        If BoxType = Enums.SmartBoxInputType.TimeBox Or BoxType = Enums.SmartBoxInputType.HoursBox Then

                            'Remove The HH- From HH.MM If Entered
                            Dim ModValue As Decimal = Value - System.Math.Truncate(Value)

                            ' The fraction is read as minutes in HH.MM, so 2.75 is rejected
                            ' because 75 minutes exceeds 59. Abs handles negative values such as
                            ' -2.75.
                            If System.Math.Abs(ModValue) > 0.59D Then
                                MsgBox(TextBox.Text & " " & Common.TXTInvalidMinutes, vbCritical, Common.OEMNAME)
                                Return False
                            Else
                                'Maybe Not Needed But Helps Operators Enter Minutes As Decimals Rather Than As HH.MM Minutes!
                                If BoxType = Enums.SmartBoxInputType.HoursBox AndAlso _
                                            Warn50Mins AndAlso _
                                            (System.Math.Abs(ModValue) = 0.25D Or _
                                            System.Math.Abs(ModValue) = 0.5D) Then

                                    ' Rewrites a likely decimal-hours entry as HH.MM. For example,
                                    ' 3.5 offers "3.30" and 3.25 offers "3.15"; -3.5 becomes
                                    ' "-3.30" because Truncate keeps the sign.
                                    Dim Hours As String = System.Math.Truncate(Value).ToString
                                    If System.Math.Abs(ModValue) = 0.25D Then Hours &= ".15"
                                    If System.Math.Abs(ModValue) = 0.5D Then Hours &= ".30"

                                    If MsgBox("This Is A Reminder That Hours & Minutes Are Stored In HH.MM Format (Not Decimal Minutes)" & ControlChars.Cr & ControlChars.Cr & _
                                              "Your Entered Value Of " & Me.TextBox.Text & " Indicates You May Have Actually Intended " & Hours.Trim & " Hours " & ControlChars.Cr & ControlChars.Cr & _
                                              "Do You Want To Change It To " & Hours & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton2, _
                                              Common.OEMNAME) = vbYes Then

                                        ' Accepting the suggestion replaces the text and reformats
                                        ' it. The value still counts as valid, since 15 and 30
                                        ' minutes are in range.
                                        Me.TextBox.Text = Hours
                                        Display(True)

                                    End If

                                End If

                            End If

                        End If

                        ' Reached once the minimum, maximum and minute checks pass, including
                        ' after the optional reminder dialog.
                        Return True

                    End If

                End If
        End Select

    End Function

#End Region

#End Region


End Class

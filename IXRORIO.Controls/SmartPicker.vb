' Extends DateTimePicker into a date field that can be blank, where an unchecked picker stands for
' DBNull. PickerType selects both the CustomFormat, taken from Common.CUL.DateFormatStr, and the
' width that SetPickerWidth gives the control, with extra width for the checkbox and glyph.
' Display loads a value, and Save writes back a formatted string or DBNull. OnEnter snapshots the
' value with Save so that Escape can restore it through Display, and Return moves focus on the way
' Tab does. Gaining focus swaps in the focus color, and losing focus restores the original
' background.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Design

<Designer(GetType(SmartPickerDesigner))> Public Class SmartPicker
    Inherits DateTimePicker

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.Format = DateTimePickerFormat.Custom
        Me.BackColor = Color.FromKnownColor(KnownColor.Window)
        ' Remembered so OnLostFocus can restore the unfocused background.
        Me.OriginalBackColor = Me.BackColor
    End Sub

#Region "Private Declarations"

    Private m_PickerType As Enums.SmartPickerInputType
    Private m_BackColor As Color
    Private m_FocusColor As Color
    Private m_ShowGlyph As Boolean
    ''' <summary>
    ''' Value saved by Save on entry, a formatted string or DBNull; Escape restores it.
    ''' </summary>
    Private OriginalValue As Object
    Private OriginalBackColor As Color


    ''' <summary>
    ''' Pixel widths for each display format; SetPickerWidth adds the checkbox and glyph widths on
    ''' top.
    ''' </summary>
    Private Const SMP_BLANKWIDTH As Int32 = 38
    Private Const SMP_DATEWIDTH As Int32 = 89
    Private Const SMP_TIMEWIDTH As Int32 = 120
    Private Const SMP_FULLWIDTH As Int32 = 136
    Private Const SMP_MONTHWIDTH As Int32 = 72
    Private Const SMP_CHECKBOXWIDTH As Int32 = 15
    Private Const SMP_GLYPHWIDTH As Int32 = 16

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Reads and writes only m_BackColor; the base picker's BackColor is not assigned here.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            BackColor = m_BackColor
        End Get
        Set(ByVal Value As Color)
            m_BackColor = Value
        End Set
    End Property

    <CategoryAttribute("SmartPicker Properties"), _
    DescriptionAttribute("The Type Of Data The Picker Contains")> _
    Public Property PickerType() As Enums.SmartPickerInputType
        Get
            PickerType = m_PickerType
        End Get
        Set(ByVal Value As Enums.SmartPickerInputType)
            m_PickerType = Value
            ' Display reapplies the current value, which also resets the format and width for the
            ' new type.
            Display()
        End Set
    End Property

    <CategoryAttribute("SmartPicker Properties"), _
DescriptionAttribute("The Background Color When The Box Has The Focus")> _
    Public Property FocusColor() As Color
        Get
            FocusColor = m_FocusColor
        End Get
        Set(ByVal Value As Color)
            m_FocusColor = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overloads Property Format() As DateTimePickerFormat
        Get
            Format = MyBase.Format
        End Get
        Set(ByVal Value As DateTimePickerFormat)
            MyBase.Format = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Overloads Property CustomFormat() As String
        Get
            CustomFormat = MyBase.CustomFormat
        End Get
        Set(ByVal Value As String)
            MyBase.CustomFormat = Value
        End Set
    End Property

    Public Overloads Property ShowCheckBox() As Boolean
        Get
            ShowCheckBox = MyBase.ShowCheckBox
        End Get
        Set(ByVal Value As Boolean)
            MyBase.ShowCheckBox = Value
            Display()
        End Set
    End Property

    <CategoryAttribute("SmartPicker Properties"), _
    DescriptionAttribute("True=Display A Wider CheckBox That Includes The Small Calendar Graphic'. False=Show The Smaller CheckBox")> _
    Public Property ShowGlyph() As Boolean
        Get
            ShowGlyph = m_ShowGlyph
        End Get
        Set(ByVal Value As Boolean)
            m_ShowGlyph = Value
            Display()
        End Set
    End Property

#End Region

#Region "Overridden Methods"

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)
        Save(OriginalValue)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        ' Comparing a Color with Nothing tests for Color.Empty, so a shared Common.FOCUSCOLOR,
        ' when set, wins over this control's FocusColor.
        If Common.FOCUSCOLOR <> Nothing Then
            Me.BackColor = Common.FOCUSCOLOR
            Me.CalendarMonthBackground = Common.FOCUSCOLOR
        Else
            Me.BackColor = Me.FocusColor
            Me.CalendarMonthBackground = Me.FocusColor
        End If
        SetPickerWidth()
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        Me.BackColor = OriginalBackColor
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Without a checkbox the picker cannot be blank, so a click checks it.
        If Me.ShowCheckBox = False Then Me.Checked = True
        If Me.Checked = True Then
            ' A field that was blank on entry gets the current time, and OriginalValue becomes
            ' that Date, so a later Escape returns to it rather than to blank.
            If OriginalValue Is DBNull.Value Then
                Me.Value = System.DateTime.Now
                OriginalValue = Me.Value
            End If
        End If
        SetPickerWidth()
    End Sub

    Protected Overrides Sub OnValueChanged(ByVal e As EventArgs)
        MyBase.OnValueChanged(e)
        ' Checking or unchecking raises ValueChanged, so the width follows the checkbox.
        SetPickerWidth()
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        ' Mono's picker ticks its checkbox on Space without raising ValueChanged.
        If Common.OnMono AndAlso e.KeyChar = " "c Then SetPickerWidth()
    End Sub

    ''' <summary>
    ''' Example: ddMMMyyyyHHmm gives 120 pixels, 135 with the checkbox and 151 with the glyph as
    ''' well; unchecked with a checkbox, the picker shrinks to 38. CustomFormat changes only while
    ''' checked.
    ''' </summary>
    Private Sub SetPickerWidth()
        If Me.Checked = False Then
            If ShowCheckBox = True Then
                Me.Width = SMP_BLANKWIDTH
            Else
                Me.Width = 23
            End If
        Else
            Select Case Me.PickerType
                Case Enums.SmartPickerInputType.ddMMMyyyy
                    Me.CustomFormat = Common.CUL.DateFormatStr(1)
                    Me.Width = SMP_DATEWIDTH
                Case Enums.SmartPickerInputType.ddMMMyyyyHHmm
                    Me.CustomFormat = Common.CUL.DateFormatStr(2)
                    Me.Width = SMP_TIMEWIDTH
                Case Enums.SmartPickerInputType.ddMMMyyyyHHmmss
                    Me.CustomFormat = Common.CUL.DateFormatStr(3)
                    Me.Width = SMP_FULLWIDTH
                Case Enums.SmartPickerInputType.MMMyyyy
                    Me.CustomFormat = Common.CUL.DateFormatStr(13)
                    Me.Width = SMP_MONTHWIDTH
            End Select
            If Me.ShowCheckBox = True Then Me.Width = Me.Width + SMP_CHECKBOXWIDTH
            ' Without the checkbox the width is 3 pixels narrower, for example 86 for ddMMMyyyy.
            If Me.ShowCheckBox = False Then Me.Width = Me.Width - 3
            If m_ShowGlyph = True Then Me.Width = Me.Width + SMP_GLYPHWIDTH
        End If
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            Case Keys.Return
                e.SuppressKeyPress = True
                ' Return is swallowed and sent on as Tab, moving focus to the next control.
                SendKeys.Send("{tab}")
            Case Keys.Escape
                e.SuppressKeyPress = True
                ' Escape restores the value saved on entry, or blanks the picker if that value was
                ' DBNull.
                Me.Display(OriginalValue)
        End Select
    End Sub
#End Region


#Region ">>> Implementation <<<"

    ''' <summary>
    ''' Each of the first three assignments calls Display, so format and width are recomputed as
    ''' each setting arrives; the colors are reset last.
    ''' </summary>
    Public Sub Setup(ByVal [struct] As SmartPickerStructure)
        Me.PickerType = [struct].PickerType
        Me.ShowCheckBox = [struct].ShowCheckBox
        Me.ShowGlyph = [struct].ShowGlyph
        Me.FocusColor = [struct].FocusColor
        Me.Format = DateTimePickerFormat.Custom
        Me.BackColor = Color.FromKnownColor(KnownColor.Window)
        Me.OriginalBackColor = Me.BackColor
    End Sub

    Private Sub Display()
        Display(Me.Value)
    End Sub

    Public Sub Display(ByVal value As Object)
        If IsDate(value) Then
            ' Parsing the ToString text means a Date passes through the current culture's format
            ' and back.
            Dim dt As Date = Date.Parse(value.ToString)
            ' Example: Date.MinValue has year 1, so it leaves the picker unchecked while Value
            ' stays as it was.
            If dt.Year >= 1900 Then
                Me.Value = dt
                Me.Checked = True
            Else ' Avoids problem with a zero date being assigned
                Me.Checked = False
            End If
        Else
            Me.Checked = False
        End If
        SetPickerWidth()
    End Sub

    ''' <summary>
    ''' Passed ByRef so that OnEnter can fill OriginalValue directly.
    ''' </summary>
    Public Sub Save(ByRef target As Object)
        If Me.Checked Then
            target = Strings.Format(Me.Value, Me.CustomFormat)
        Else
            target = DBNull.Value
        End If
    End Sub

#End Region

End Class

Public Class SmartPickerDesigner
    Inherits System.Windows.Forms.Design.ControlDesigner

    ''' <summary>
    ''' Defaults given to a picker when it is added in the designer.
    ''' </summary>
    Public Overrides Sub OnSetComponentDefaults()
        CType(Me.Component, SmartPicker).PickerType = Enums.SmartPickerInputType.ddMMMyyyy
        CType(Me.Component, SmartPicker).BackColor = Color.FromKnownColor(KnownColor.Window)
        CType(Me.Component, SmartPicker).Format = DateTimePickerFormat.Custom
        CType(Me.Component, SmartPicker).ShowCheckBox = True
    End Sub

End Class

<StructLayout(LayoutKind.Auto)> _
Public Structure SmartPickerStructure
    Public PickerType As Enums.SmartPickerInputType
    Public ShowCheckBox As Boolean
    Public ShowGlyph As Boolean
    Public FocusColor As Color

    Public Sub New(ByVal pickerType As Enums.SmartPickerInputType, ByVal showCheckBox As Boolean)
        ' Nothing as a Color is Color.Empty, so the shorter overloads leave FocusColor empty.
        Me.New(pickerType, showCheckBox, False, Nothing)
    End Sub

    Public Sub New(ByVal pickerType As Enums.SmartPickerInputType, ByVal showCheckBox As Boolean, ByVal showGlyph As Boolean)
        Me.New(pickerType, showCheckBox, showGlyph, Nothing)
    End Sub

    Public Sub New(ByVal pickerType As Enums.SmartPickerInputType, ByVal showCheckBox As Boolean, ByVal showGlyph As Boolean, ByVal focusColor As Color)
        Me.PickerType = pickerType
        Me.ShowCheckBox = showCheckBox
        Me.ShowGlyph = showGlyph
        Me.FocusColor = focusColor
    End Sub
End Structure

' An owner-drawn combo box that either lists plain items or, when bound to a DataTable, draws each
' dropdown row as side-by-side columns described by its column collection; it can also fill itself
' with known color names and paint a swatch beside each. Setup, or SetupSpecial which calls it,
' must run after the items or DataSource are in place: it sizes the dropdown, builds the columns
' from a four-wide array, clears the selection and records the back color that OnLeave restores.
' OnEnter and OnLeave swap that color with FocusColor, and the key handlers give first-letter
' matching unless AllowInput is set. A designer class applies default colors and heights.
Imports System.ComponentModel
Imports System.Windows.Forms.Design

<Designer(GetType(IXRORIOComboBoxDesigner))> Public Class IXRORIOComboBox

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Variable owner draw is what makes OnMeasureItem and OnDrawItem run; the shadowed
        ' DrawMode property below keeps it from being changed afterwards.
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawVariable
        ' DropDown gives an editable text portion, but OnKeyPress still swallows typed characters
        ' unless AllowInput is True.
        Me.DropDownStyle = ComboBoxStyle.DropDown
    End Sub

    ' non-listed properties
    Private m_Columns As New IXRORIOComboBoxColumnCollection

    ' listed properties
    Private m_ListRowHeight As Integer
    ''' <summary>
    ''' Used as the control's back color while it has focus and, through BrushFocusColor, as the
    ''' background of unselected dropdown rows.
    ''' </summary>
    Private m_FocusColor As Color
    Private m_ColumnSeparators As Boolean
    Private m_AllowInput As Boolean
    ''' <summary>
    ''' Set only by SetupSpecial; WebColors and AllColors fill the list with color names and turn
    ''' off the focus color swap.
    ''' </summary>
    Private m_SpecialFill As SpecialFill

    ' constants
    Private LeftAlignFlag As TextFormatFlags = TextFormatFlags.NoPrefix Or _
        TextFormatFlags.VerticalCenter
    ''' <summary>
    ''' Back colors whose HSL brightness is below this get white text, the rest black, in
    ''' OnSelectedIndexChanged.
    ''' </summary>
    Private BrightnessLimit As Single = 0.6F

    ' other
    Private NormalBackColor As Color = New Color
    ''' <summary>
    ''' Rebuilt each time FocusColor is set; OnDrawItem fills row backgrounds and the swatch strip
    ''' with it.
    ''' </summary>
    Private BrushFocusColor As SolidBrush

    '=== non-listed properties ===
    <Description("The Background Color When The Box Has The Focus"), _
        CategoryAttribute("IXRORIOComboBox Properties"), _
        Browsable(False), EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Public ReadOnly Property Columns() As IXRORIOComboBoxColumnCollection
        Get
            ' Filled only by Setup when a column array is passed, so a bound list draws no columns
            ' until then.
            Return m_Columns
        End Get
    End Property

    '=== listed properties ===
    <CategoryAttribute("IXRORIOComboBox Properties"), _
        Description("The Height Of Each Row In The Dropdown List")> _
        Public Property ListRowHeight() As Integer
        Get
            Return m_ListRowHeight
        End Get
        Set(ByVal Value As Integer)
            m_ListRowHeight = Value
            ' The dropdown height is rows times row height, so it is recomputed whenever the row
            ' height changes.
            SetDropDownHeight()
        End Set
    End Property

    <CategoryAttribute("IXRORIOComboBox Properties"), _
    Description("The Background Color When The Box Has The Focus")> _
    Public Property FocusColor() As Color
        Get
            Return m_FocusColor
        End Get
        Set(ByVal Value As Color)
            m_FocusColor = Value
            ' Keeps the cached brush in step with the color, so OnDrawItem never paints with a
            ' stale one.
            BrushFocusColor = New SolidBrush(Value)
        End Set
    End Property

    <CategoryAttribute("IXRORIOComboBox Properties"), _
        Description("Show A Vertical Line Between Adjacent Columns In The DropDown List")> _
        Public Property ColumnSeparators() As Boolean
        Get
            Return m_ColumnSeparators
        End Get
        Set(ByVal Value As Boolean)
            m_ColumnSeparators = Value
        End Set
    End Property

    <CategoryAttribute("IXRORIOComboBox Properties"), _
        Description("True=Allow Input Rather Than Keypress Matching")> _
        Public Property AllowInput() As Boolean
        Get
            Return m_AllowInput
        End Get
        Set(ByVal Value As Boolean)
            m_AllowInput = Value
        End Set
    End Property

    <BrowsableAttribute(False), EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Public Shadows Property DrawMode() As DrawMode

        Get
            ' Always reports OwnerDrawVariable and the setter ignores the value passed, so
            ' designer code cannot switch off owner drawing.
            Return Windows.Forms.DrawMode.OwnerDrawVariable
        End Get

        Set(ByVal Value As DrawMode)
            MyBase.DrawMode = Windows.Forms.DrawMode.OwnerDrawVariable
        End Set

    End Property

    <BrowsableAttribute(False), _
        EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Public Shadows Property DropDownStyle() As ComboBoxStyle

        Get
            Return MyBase.DropDownStyle
        End Get

        Set(ByVal Value As ComboBoxStyle)
            MyBase.DropDownStyle = Value
        End Set

    End Property

    Public Shadows Property MaxDropDownItems() As Integer
        Get
            Return MyBase.MaxDropDownItems
        End Get
        Set(ByVal Value As Integer)
            MyBase.MaxDropDownItems = Value
            ' Recomputed here because the height is MaxDropDownItems times ListRowHeight plus 2.
            SetDropDownHeight()
        End Set
    End Property

    <BrowsableAttribute(False), _
        EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Public Shadows Property DropDownHeight() As Integer

        Get
            Return MyBase.DropDownHeight
        End Get

        Set(ByVal Value As Integer)
            MyBase.DropDownHeight = Value
        End Set

    End Property

    <BrowsableAttribute(False), _
        EditorBrowsableAttribute(EditorBrowsableState.Never)> _
    Public Shadows Property DropDownWidth() As Integer

        Get
            Return MyBase.DropDownWidth
        End Get

        Set(ByVal Value As Integer)
            ' The list is never narrower than the box: with Width 120, a request of 80 becomes 120
            ' while 200 is kept.
            If Value < Me.Width Then
                Value = Me.Width
            End If
            MyBase.DropDownWidth = Value
        End Set

    End Property


    '----- events -----
    Protected Overrides Sub OnEnter(ByVal e As EventArgs)
        MyBase.OnEnter(e)
        ' Color-name modes keep the back color set by OnSelectedIndexChanged instead of the focus
        ' color.
        Select Case m_SpecialFill
            Case SpecialFill.WebColors, SpecialFill.AllColors
                'do nothing
            Case Else
                Me.BackColor = Me.FocusColor
        End Select
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)
        MyBase.OnLeave(e)
        Select Case m_SpecialFill
            Case SpecialFill.WebColors, SpecialFill.AllColors
                'do nothing
            Case Else
                ' NormalBackColor is captured at the end of Setup; before Setup runs it holds an
                ' empty Color.
                Me.BackColor = NormalBackColor
        End Select
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        Select Case m_SpecialFill
            Case SpecialFill.WebColors, SpecialFill.AllColors
                ' In color modes the box previews the chosen color: its back color becomes the
                ' named color, or white when the text is empty.
                Select Case Me.Text
                    Case ""
                        Me.BackColor = Color.White
                    Case Else
                        Me.BackColor = Color.FromName(Me.Text)
                End Select
                ' Text color follows brightness so the name stays readable: Navy (about 0.25) gets
                ' white text, LightYellow (about 0.94) gets black.
                If Me.BackColor.GetBrightness < BrightnessLimit Then
                    Me.ForeColor = Color.White
                Else
                    Me.ForeColor = Color.Black
                End If
        End Select
    End Sub

    '-- process keys
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.KeyCode
            ' Escape and Delete go back to the first item, index 0, when there is one.
            Case Keys.Escape, Keys.Delete
                If Items.Count > 0 Then SelectedIndex = 0
                ' Marking the key handled stops the default handling of Escape and Delete.
                e.Handled = True
        End Select
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        ' Unless AllowInput is set, a typed character jumps to an item starting with it instead of
        ' entering text.
        If m_AllowInput = False Then 'default to keypress matching
            ' FindString searches from just after the given index and wraps around, so repeated
            ' presses of one letter cycle through the matching items; with SelectedIndex -1 the
            ' search starts at the top.
            Dim idx As Integer = Me.FindString(e.KeyChar.ToString, SelectedIndex)
            If idx <> -1 Then
                SelectedIndex = idx
            End If
            ' Handled is set even when nothing matches, so the character never reaches the text
            ' portion.
            e.Handled = True
        End If
    End Sub

    '-- measure
    Protected Overrides Sub OnMeasureItem(ByVal e As System.Windows.Forms.MeasureItemEventArgs)
        ' Every row gets the same height, the same value SetDropDownHeight multiplies by the
        ' visible row count.
        e.ItemHeight = m_ListRowHeight
    End Sub

    '-- drawing
    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Try
            ' Nothing is drawn in the designer.
            If Me.DesignMode Then
                Exit Sub
            End If
            MyBase.OnDrawItem(e)
            If e.Index = -1 Then Exit Sub 'skip when drawing the textbox

            ' DrawBackground paints the selection highlight for selected rows; unselected rows are
            ' painted over below.
            e.DrawBackground()
            Dim rct As Rectangle = e.Bounds
            Select Case m_SpecialFill
                Case SpecialFill.WebColors, SpecialFill.AllColors
                    ' Color modes reserve a 25-pixel strip on the left: a 20-wide swatch inset by
                    ' 2 pixels, outlined in black and filled with the item's named color; the text
                    ' then starts 25 pixels further right.
                    e.Graphics.FillRectangle(BrushFocusColor, rct.X, rct.Y, 25, rct.Height)
                    Dim rct2 As Rectangle = New Rectangle(rct.X + 2, rct.Y + 2, 20, rct.Height - 4)
                    e.Graphics.DrawRectangle(Pens.Black, rct2)
                    Dim clrFill As Color = Color.FromName(Me.Items(e.Index).ToString)
                    Using sb As New SolidBrush(clrFill)
                        e.Graphics.FillRectangle(sb, rct2)
                    End Using
                    rct.X = rct.X + 25
            End Select

            Dim TextBackColor As Color
            ' Unselected rows are filled with the focus color and get black text; selected rows
            ' keep the highlight and get white text.
            If (e.State And DrawItemState.Selected) = 0 Then
                TextBackColor = Color.Black
                e.Graphics.FillRectangle(BrushFocusColor, rct)
            Else
                TextBackColor = Color.White
            End If

            ' An unbound list draws each item's string; a bound list needs a DataTable as
            ' DataSource, and the item index is used directly as the row index.
            If DataSource Is Nothing Then
                TextRenderer.DrawText(e.Graphics, Me.Items(e.Index).ToString, Me.Font, rct, TextBackColor, LeftAlignFlag)
            Else
                Dim dr As DataRow = CType(DataSource, DataTable).Rows(e.Index)
                Dim sVal As String = ""
                Dim xVal As Integer = 0
                Dim p As Pen = New Pen(SystemColors.GrayText)

                Dim colCnt As Integer
                ' Columns are laid side by side from x = 0 in collection order at their set
                ' widths; widths 50 and 80 give spans 0–50 and 50–130.
                For colCnt = 0 To m_Columns.Count - 1
                    sVal = dr.Item(m_Columns.Item(colCnt).Name).ToString
                    ' A non-empty format string is applied by the column's data type: dates only
                    ' when the text parses as a date, numbers after Val, anything else as a
                    ' string.
                    If m_Columns.Item(colCnt).FormatStr <> "" Then
                        Dim dDataType As Type = dr.Table.Columns(m_Columns.Item(colCnt).Name).DataType
                        If dDataType = GetType(Date) Then
                            If IsDate(sVal) Then
                                sVal = Strings.Format(CType(sVal, Date), m_Columns.Item(colCnt).FormatStr)
                            End If
                        ElseIf dDataType = GetType(Decimal) _
                                Or dDataType = GetType(Double) _
                                Or dDataType = GetType(Single) _
                                Or dDataType = GetType(Short) _
                                Or dDataType = GetType(Integer) _
                                Or dDataType = GetType(Long) Then
                            ' A numeric zero is drawn blank rather than formatted: 0 with format
                            ' "0.00" shows nothing, while 3 shows 3.00.
                            If Val(sVal) = 0 Then
                                sVal = ""
                            Else
                                sVal = Strings.Format(Val(sVal), m_Columns.Item(colCnt).FormatStr)
                            End If
                        Else
                            sVal = Strings.Format(sVal, m_Columns.Item(colCnt).FormatStr)
                        End If
                    End If

                    rct.X = xVal
                    rct.Width = m_Columns.Item(colCnt).Width
                    xVal = rct.Right
                    TextRenderer.DrawText(e.Graphics, sVal, Me.Font, rct, TextBackColor, _
                        m_Columns.Item(colCnt).TextAlign)

                    ' With separators on, a gray line is drawn at each column's right edge.
                    If m_ColumnSeparators AndAlso colCnt < m_Columns.Count Then
                        e.Graphics.DrawLine(p, rct.Right, rct.Top, rct.Right, rct.Bottom)
                    End If
                Next
                ' The pen is created once per row and released after all columns are drawn.
                p.Dispose()
            End If
        Catch ex As Exception
            ' Any drawing error is rethrown as a plain Exception whose message is prefixed with
            ' the method name; the original is not attached as the inner exception.
            Throw New Exception("IXRORIOComboBox.OnDrawItem() " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' None draws plain text rows; WebColors lists known colors that are not system colors;
    ''' AllColors lists every known color except Transparent.
    ''' </summary>
    Public Enum SpecialFill
        None
        WebColors
        AllColors
    End Enum

    Public Sub SetupSpecial(ByVal specialFill As SpecialFill)

        m_SpecialFill = specialFill
        Select Case m_SpecialFill
            Case SpecialFill.WebColors, SpecialFill.AllColors
                Me.Items.Clear()
                For Each scolor As System.Drawing.KnownColor In System.Enum.GetValues(GetType(System.Drawing.KnownColor))
                    If scolor <> KnownColor.Transparent Then
                        Dim the_color As System.Drawing.Color = System.Drawing.Color.FromKnownColor(scolor)
                        ' The empty Then branch skips system colors in WebColors mode.
                        If m_SpecialFill = SpecialFill.WebColors AndAlso the_color.IsSystemColor Then
                        Else
                            Me.Items.Add(scolor.ToString())
                        End If
                    End If
                Next
        End Select
        ' Calling Setup with no columns measures the new names to size the dropdown and clears the
        ' selection.
        Me.Setup()  'set the width
    End Sub

    ''' <summary>
    ''' colVals holds one row per column: the DataTable column name, the width in pixels, a
    ''' HorizontalAlignment and a format string. Nothing means plain items sized by their widest
    ''' text.
    ''' </summary>
    Public Sub Setup(Optional ByVal colVals As Object(,) = Nothing)
        Dim listWidth As Integer = 0
        Dim i As Integer
        If colVals Is Nothing Then
            For i = 0 To Items.Count - 1
                Dim nameWidth As Integer
                nameWidth = TextRenderer.MeasureText(Me.Items(i).ToString, Me.Font).Width
                If nameWidth > listWidth Then
                    listWidth = nameWidth
                End If
            Next

            ' Adds 3 pixels of padding. The scroll bar width is added only when there are more
            ' items than visible rows and the padded width plus the scroll bar exceeds the box;
            ' otherwise DropDownWidth's box-width minimum already leaves room. Example with a
            ' 17-pixel bar: box 150, widest text 100 gives 103, and 120 fits, so 103 is later
            ' raised to 150.
            listWidth += 3
            If Items.Count > Me.MaxDropDownItems Then
                If (listWidth + SystemInformation.VerticalScrollBarWidth) > Me.Width Then
                    listWidth = listWidth + SystemInformation.VerticalScrollBarWidth
                End If
            End If

        Else

            ' The columns are rebuilt from scratch on each call, so a repeated call replaces them
            ' instead of adding to them.
            m_Columns.Clear()
            Dim totalWidth As Integer = 0
            For i = 0 To colVals.GetUpperBound(0)
                Dim column As New IXRORIOComboBoxColumn
                Dim iWidth As Integer = 0
                ' A width that fails to parse stays 0.
                Integer.TryParse(colVals(i, 1).ToString, iWidth)
                column.Name = colVals(i, 0).ToString
                column.Width = iWidth
                column.TextAlign = SetTextAlign(colVals(i, 2))
                column.FormatStr = colVals(i, 3).ToString
                totalWidth += iWidth
                m_Columns.Add(column)
            Next

            listWidth = totalWidth
            ' DataSource must already be a DataTable here; the scroll bar allowance is added when
            ' it has more rows than MaxDropDownItems.
            If CType(DataSource, System.Data.DataTable).Rows.Count > MaxDropDownItems Then
                listWidth += System.Windows.Forms.SystemInformation.VerticalScrollBarWidth
            End If
            ' Any shortfall goes to the last column: box 200 with columns 60 and 80 (total 140)
            ' makes the last column 140, so the columns total 200.
            If listWidth < Me.Width Then
                'stretch to the combobox width
                Dim mIdx As Integer = m_Columns.Count - 1
                Dim size_t As Integer = m_Columns.Item(mIdx).Width
                size_t = size_t + Me.Width - listWidth
                m_Columns.Item(mIdx).Width = size_t
            End If
        End If

        Me.DropDownWidth = listWidth
        Me.SetDropDownHeight()

        ' Starts with nothing selected and empty text, then records the current back color as the
        ' one OnLeave restores.
        Me.SelectedIndex = -1
        Me.Text = ""
        NormalBackColor = Me.BackColor
    End Sub

    Public Overloads Function Find(ByVal findStr As String) As Integer
        ' A Nothing column name makes the bound search use ValueMember.
        Return Find(findStr, Nothing)
    End Function

    ''' <summary>
    ''' Returns the index of the first match, or -1. An unbound list uses an exact text match; a
    ''' bound list filters the DataTable with an equality expression on the column and maps the
    ''' first hit back to its row position.
    ''' </summary>
    Public Overloads Function Find(ByVal findStr As String, ByVal colName As String) As Integer
        Dim reNum As Integer = -1
        Try
            If Me.DataSource Is Nothing Then
                reNum = Me.FindStringExact(findStr)
            Else
                If colName Is Nothing Then
                    colName = Me.ValueMember
                End If
                Dim dt As DataTable = CType(Me.DataSource, DataTable)
                ' Single quotes are doubled so the value stays inside the quoted filter literal
                ' (O'Neil becomes O''Neil); Nothing is treated as an empty string.
                Dim filterValue As String = If(findStr, "").Replace("'", "''")
                Dim rws() As DataRow = dt.Select(colName & "='" & filterValue & "'")
                If rws.Length Then
                    reNum = dt.Rows.IndexOf(rws(0))
                End If
            End If
        Catch ex As Exception
            Throw New Exception("IXRORIOComboBox.Find() " & ex.Message)
        End Try
        Return reNum
    End Function

    Private Sub SetDropDownHeight()
        ' Common.MonoListRowHeight is called first with the row height. The height is then one
        ' row, or MaxDropDownItems rows, plus 2 pixels: 16 rows of 19 give 306.
        Common.MonoListRowHeight(Me, m_ListRowHeight)
        If Items.Count = 0 Then
            MyBase.DropDownHeight = 1 * m_ListRowHeight + 2
        Else
            MyBase.DropDownHeight = MyBase.MaxDropDownItems * m_ListRowHeight + 2
        End If
    End Sub

    Private Function SetTextAlign(ByVal horizAlign As Object) As TextFormatFlags
        ' The value must unbox to HorizontalAlignment; Left and any other value give left
        ' alignment, and every result disables & prefix handling and centers text vertically.
        Select Case DirectCast(horizAlign, HorizontalAlignment)
            Case HorizontalAlignment.Right
                Return TextFormatFlags.NoPrefix Or TextFormatFlags.Right Or _
                    TextFormatFlags.VerticalCenter
            Case HorizontalAlignment.Center
                Return TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or _
                    TextFormatFlags.VerticalCenter
            Case Else
                Return TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter
        End Select
    End Function


End Class

Public Class IXRORIOComboBoxDesigner
    Inherits ControlDesigner

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Defaults applied when the control is placed on a form: focus color equal to the window
    ''' color, item height 15, dropdown rows of 19 pixels and 16 visible rows.
    ''' </summary>
    Public Overrides Sub OnSetComponentDefaults()
        Dim pCCB As IXRORIOComboBox = CType(Me.Component, IXRORIOComboBox)

        pCCB.FocusColor = SystemColors.Window

        pCCB.ItemHeight = 15
        pCCB.ListRowHeight = 19
        pCCB.MaxDropDownItems = 16
    End Sub

End Class


''' <summary>
''' One dropdown column: the DataTable column name it reads, its pixel width, its text flags and a
''' format string, where empty means unformatted.
''' </summary>
Public Class IXRORIOComboBoxColumn

    Public Sub New()

    End Sub

    Public Sub New(name As String, width As Integer, textAlign As TextFormatFlags, formatStr As String)
        Me.Name = name
        Me.Width = width
        Me.TextAlign = textAlign
        Me.FormatStr = formatStr
    End Sub

    Public Property Name As String

    Public Property Width As Integer

    Public Property TextAlign As TextFormatFlags

    Public Property FormatStr As String
End Class

''' <summary>
''' An array that grows by one slot on each Add, with names kept unique; Count, not the array
''' length, bounds the loops.
''' </summary>
Public Class IXRORIOComboBoxColumnCollection
    Public Default ReadOnly Property Item(index As Integer) As IXRORIOComboBoxColumn
        Get
            ' The index must be below Count; after Clear the array is Nothing, so any index fails.
            Return m_Item(index)
        End Get
    End Property

    Public Default ReadOnly Property Item(name As String) As IXRORIOComboBoxColumn
        Get
            For i As Integer = 0 To m_Count - 1
                If m_Item(i).Name = name Then
                    Return m_Item(i)
                End If
            Next
            ' An unknown name throws instead of returning Nothing.
            Throw New Exception("Column: " & name & " Is Not A Valid Column")
        End Get
    End Property

    Public Sub Add(column As IXRORIOComboBoxColumn)
        If Contains(column) Then
            Throw New Exception("Column Collection Already Contains A Column Named:" & column.Name)
        End If
        ' Each Add copies the array into one a slot longer.
        ReDim Preserve m_Item(m_Count)
        m_Item(m_Count) = column
        m_Count += 1
    End Sub

    Public Function Contains(column As IXRORIOComboBoxColumn) As Boolean
        For i As Integer = 0 To Count - 1
            If m_Item(i).Name = column.Name Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub Clear()
        m_Count = 0
        m_Item = Nothing
    End Sub

    Private m_Item As IXRORIOComboBoxColumn() = Nothing
    Public ReadOnly Property Count As Integer
        Get
            Return m_Count
        End Get
    End Property
    Dim m_Count As Integer = 0
End Class

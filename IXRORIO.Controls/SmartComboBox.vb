''' <summary>
''' Two owner-drawn combo box controls and a structure that carries setup arguments. Setup(struct)
''' applies the display settings first. It then calls Setup(dt, colVals) directly, or goes through
''' Setup(specialFill), which builds a table with Vbl.FillTable. Setup(dt, colVals) copies and binds
''' the table and turns each row of the two-dimensional colVals array into a column descriptor
''' (name, width, alignment, format). OnDrawItem then paints every list row column by column from
''' those descriptors and the private DataView. SmartFileName is a separate combo that shows only
''' the file name in its edit area and sizes its dropdown to the widest item each time it gains
''' focus.
''' </summary>
Public Structure SmartComboBoxStructure
	Public DataTable As DataTable
	Public ColVals As Object(,)
	Public ColumnSeparators As Boolean
	Public SpecialFill As Enums.FillWith
	Public ControlWidth As Integer
	Public DisplayMember As String

	Public Sub New(specialFill As Enums.FillWith)
		' Used for the fixed-content fills: no table and no column definitions, separators off,
		' width 0 and an empty display member.
		Me.New(Nothing, Nothing, False, specialFill, 0, "")
	End Sub

	Public Sub New(dataTable As DataTable)
		Me.New(dataTable, Nothing, False, Enums.FillWith.Normal, 0, "")
	End Sub

	Public Sub New(dataTable As DataTable, colVals As Object(,))
		Me.New(dataTable, colVals, False, Enums.FillWith.Normal, 0, "")
	End Sub

	Public Sub New(dataTable As DataTable, colVals As Object(,), columnSeparators As Boolean, specialFill As Enums.FillWith, controlWidth As Integer, displayMember As String)
		' Me.New() gives every field its default value first, so the structure is fully assigned
		' before the fields below are set.
		Me.New()
		Me.DataTable = dataTable
		Me.ColVals = colVals
		Me.ColumnSeparators = columnSeparators
		Me.SpecialFill = specialFill
		Me.ControlWidth = controlWidth
		Me.DisplayMember = displayMember
	End Sub
End Structure

<System.ComponentModel.Designer(GetType(SmartComboBoxDesigner))>
Public Class SmartComboBox

	''' <summary>
	''' Threshold on Color.GetBrightness, which runs 0 to 1. Darker colours get white text and the
	''' rest get black. For example, Navy (0,0,128) has brightness (128+0)/2/255 = 0.25, so its text
	''' is drawn white.
	''' </summary>
	Private m_BrightnessLimit As Single = 0.6
	<System.ComponentModel.Browsable(False)>
	Public ReadOnly Property BrightnessLimit() As Single
		Get
			Return Me.m_BrightnessLimit
		End Get
	End Property

	''' <summary>
	''' Rebuilt by each Setup call. Descriptor i describes table column i, and OnDrawItem depends on
	''' that positional match.
	''' </summary>
	Private m_Columns As New SmartComboBoxColumnCollection
	<System.ComponentModel.Browsable(False)>
	Public ReadOnly Property Columns() As SmartComboBoxColumnCollection
		Get
			Return m_Columns
		End Get
	End Property

	Private m_ColumnSeparators As Boolean
	<System.ComponentModel.Description("Show A Vertical Line Between Adjacent Columns"),
	 System.ComponentModel.Category("SmartComboBox Properties")>
	Public Property ColumnSeparators() As Boolean
		Get
			Return Me.m_ColumnSeparators
		End Get
		Set(value As Boolean)
			Me.m_ColumnSeparators = value
		End Set
	End Property

	'force the draw mode
	<System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property DrawMode() As DrawMode
		Get
			Return System.Windows.Forms.DrawMode.OwnerDrawVariable 'required
		End Get
		Set(value As DrawMode)
			' The assigned value is ignored. The base control always stays OwnerDrawVariable, so
			' OnMeasureItem and OnDrawItem are always used.
			MyBase.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
		End Set
	End Property

	''' <summary>
	''' Private copy of the table passed to Setup. Changes to the caller's table after Setup are not
	''' seen here.
	''' </summary>
	Private m_DataTable As DataTable
	''' <summary>
	''' Row lookups by list index (Item, OnDrawItem) go through this view, so after Sort the indexes
	''' follow the sorted order.
	''' </summary>
	Private m_DataView As DataView

	Private m_FocusColor As Color
	<System.ComponentModel.Description("The Background Color When The Box Has The Focus"),
	 System.ComponentModel.Category("SmartComboBox Properties")>
	Public Property FocusColor() As Color
		Get
			Return Me.m_FocusColor
		End Get
		Set(value As Color)
			Me.m_FocusColor = value
		End Set
	End Property

	Default Public Property Item(name As String) As Object
		Get
			Try
				If Me.SelectedIndex < 0 Then
					Return Nothing
				End If
				' Reads through the view rather than the table, so the selected index maps to the
				' right row after sorting. Any error is rethrown as a plain Exception carrying
				' only the original message.
				Return Me.m_DataView(SelectedIndex).Row.Item(name)
			Catch ex As Exception
				Throw New Exception("SmartComboBob.Item().Get: " & ex.Message)
			End Try
		End Get
		Set(value As Object)
			Try
				Me.m_DataView(Me.SelectedIndex).Row.Item(name) = value
			Catch ex As Exception
				Throw New Exception("SmartComboBox.Item().Set" & ex.Message)
			End Try
		End Set
	End Property

	Private m_SpecialFill As Enums.FillWith
	<System.ComponentModel.Description("Used For Special Types Of Fills, i.e Colors, Printers"),
	 System.ComponentModel.Category("SmartComboBox Properties")>
	Public Property SpecialFill() As Enums.FillWith
		Get
			Return Me.m_SpecialFill
		End Get
		Set(value As Enums.FillWith)
			Me.m_SpecialFill = value
		End Set
	End Property

	''' <summary>
	''' Used by OnMeasureItem for each list row and by SetDropDownHeight. Setting it recalculates
	''' the dropdown height at once.
	''' </summary>
	Private m_ListRowHeight As Int32
	Public Property ListRowHeight() As Integer
		Get
			Return Me.m_ListRowHeight
		End Get
		Set(value As Integer)
			Me.m_ListRowHeight = value
			Me.SetDropDownHeight()
		End Set
	End Property

	Public Overloads Property MaxDropDownItems() As Integer
		Get
			Return MyBase.MaxDropDownItems
		End Get
		Set(value As Integer)
			MyBase.MaxDropDownItems = value
			Me.SetDropDownHeight()
		End Set
	End Property

	''' <summary>
	''' Stays False while Setup rebinds the data. OnSelectedIndexChanged then returns before calling
	''' the base method, so SelectedIndexChanged is not raised during binding.
	''' </summary>
	Private m_IsReady As Boolean

	Private m_AllowInput As Boolean
	<System.ComponentModel.Description("True=Allow Input Rather Than Keypress Matching"),
	 System.ComponentModel.Category("SmartComboBox Properties")>
	Public Property AllowInput() As Boolean
		Get
			Return Me.m_AllowInput
		End Get
		Set(value As Boolean)
			Me.m_AllowInput = value
		End Set
	End Property

	Private m_InputUpperCase As Boolean
	<System.ComponentModel.Description("True=If AllowInput=True Then Force Entry Into Upper Case"),
	 System.ComponentModel.Category("SmartComboBox Properties")>
	Public Property InputUpperCase() As Boolean
		Get
			Return Me.m_InputUpperCase
		End Get
		Set(value As Boolean)
			Me.m_InputUpperCase = value
		End Set
	End Property

	Private m_DescInNextColumn As Boolean

	<System.ComponentModel.Description("True=If When Hosted In A Grid Put The Code In The Column & The Description In The Next"),
	 System.ComponentModel.Category("SmartComboBox Properties")>
	Public Property DescInNextColumn() As Boolean
		Get
			Return Me.m_DescInNextColumn
		End Get
		Set(value As Boolean)
			Me.m_DescInNextColumn = value
		End Set
	End Property

	Protected Overrides Sub OnEnter(e As EventArgs)
		'set the background color of the drop down
		MyBase.OnEnter(e)
		' In colour-fill mode the background shows the selected colour set in
		' OnSelectedIndexChanged, so the focus colour must not overwrite it.
		If Me.m_SpecialFill = Enums.FillWith.KnownColors Then
			Return
		End If

		' A non-empty global Common.FOCUSCOLOR takes precedence over this control's FocusColor.
		If Common.FOCUSCOLOR <> Nothing Then
			Me.BackColor = Common.FOCUSCOLOR
		Else
			Me.BackColor = Me.FocusColor
		End If
	End Sub

	Protected Overrides Sub OnLeave(e As EventArgs)
		'set the background color of the drop down
		MyBase.OnLeave(e)
		If Me.m_SpecialFill = Enums.FillWith.KnownColors Then
			Return
		End If
		Me.BackColor = Color.White
	End Sub

	Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
		'add functionality to clear the last selection
		MyBase.OnKeyDown(e)
		Select Case e.KeyCode
			' Escape and Delete select the first row, index 0, rather than clearing the
			' selection. An empty list has no row to select.
			Case Keys.Escape, Keys.Delete
				' Setting the index here raises OnSelectedIndexChanged like any other selection.
				If Me.Items.Count > 0 Then Me.SelectedIndex = 0
				e.Handled = True
		End Select
	End Sub

	Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
		'this function allows true input it just replaces the key that was pressed with the first character that was found
		MyBase.OnKeyPress(e)
		If Me.m_AllowInput Then 'let it type
			If Me.m_InputUpperCase Then 'only string data allowed in this one can be problematic in some instances
				' Replacing KeyChar changes the character that reaches the edit text, so typed
				' input arrives already upper-cased.
				e.KeyChar = Char.ToUpper(e.KeyChar)
			End If
		Else 'find the first letter that matches
			' FindString is case-insensitive, searches from the item after SelectedIndex and wraps
			' around. With items Apple, Avocado, Banana and Apple selected, pressing "a" selects
			' Avocado, and pressing it again wraps back to Apple.
			Dim index As Integer = Me.FindString(e.KeyChar.ToString, Me.SelectedIndex)
			If index <> -1 Then
				Me.SelectedIndex = index
			End If
			' Marking the key handled keeps the typed character out of the edit text, so in this
			' mode keys only move the selection.
			e.Handled = True
		End If
	End Sub

	Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
		'set the background color to the selected color
		If Me.m_IsReady = False Then
			Return
		End If
		MyBase.OnSelectedIndexChanged(e)
		Select Case Me.m_SpecialFill
			Case Enums.FillWith.KnownColors
				' In colour-fill mode the control's own background and text colour follow the
				' selected colour name.
				Select Case Me.Text
					Case ""
						Me.BackColor = Color.White
					Case Else
						' This text is the row object's type name, which appears when the display
						' text does not resolve to a column value. It is not a colour name, so no
						' recolouring is done.
						If Me.Text = "System.Data.DataRowView" Then
							Return
						End If
						Me.BackColor = Color.FromName(Me.Text)
						If Me.BackColor.GetBrightness < Me.m_BrightnessLimit Then
							Me.ForeColor = Color.White
						Else
							Me.ForeColor = Color.Black
						End If
				End Select
		End Select
	End Sub

	Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
		Try
			If Me.DesignMode Then
				Return
			End If
			MyBase.OnDrawItem(e)
			e.DrawBackground()
			' The row comes from the view, so drawing order matches Sort. The index is used
			' without a range check.
			Dim dr As DataRow = Me.m_DataView(e.Index).Row
			Dim r As Rectangle = e.Bounds
			Dim XCoord As Integer = 0
			Dim fColor As Color
			Dim p As New Pen(SystemColors.GrayText)
			Dim sb As New SolidBrush(Me.m_FocusColor)
			' An unselected row is filled with the focus colour, or with its own colour in
			' colour-fill mode, and gets black text. A selected row keeps the highlight painted by
			' DrawBackground and gets white text.
			If (e.State And DrawItemState.Selected) = 0 Then
				fColor = Color.Black
				If Me.m_SpecialFill = Enums.FillWith.KnownColors Then
					'don't draw background or add separators if in colorfill mode
					Dim c As Color = Color.FromName(dr.Item(0).ToString)
					sb.Dispose()
					sb = New SolidBrush(c)
					If c.GetBrightness < Me.m_BrightnessLimit Then
						fColor = Color.White
					End If
				End If
				e.Graphics.FillRectangle(sb, r)
			Else
				fColor = Color.White
			End If
			' One pass per descriptor. Table column i is read for descriptor i, so colVals must
			' list columns in table order and must not have more rows than the table has columns.
			For i As Integer = 0 To Me.m_Columns.Count - 1
				Dim s As String = dr.Item(i).ToString
				If Not (Me.m_Columns(i).FormatStr = "") Then
					' A format string is applied by column type. Dates are formatted only if the
					' text parses as a date, numeric types are formatted through Val, and anything
					' else goes straight to Strings.Format.
					If Me.m_DataTable.Columns(i).DataType Is GetType(Date) Then
						If IsDate(s) Then
							s = Strings.Format(CDate(s), Me.m_Columns(i).FormatStr)
						End If
					ElseIf Me.m_DataTable.Columns(i).DataType Is GetType(Decimal) Or
					 Me.m_DataTable.Columns(i).DataType Is GetType(Double) Or
					 Me.m_DataTable.Columns(i).DataType Is GetType(Single) Or
					 Me.m_DataTable.Columns(i).DataType Is GetType(Short) Or
					 Me.m_DataTable.Columns(i).DataType Is GetType(Integer) Or
					 Me.m_DataTable.Columns(i).DataType Is GetType(Long) Then
						' A numeric value of zero is shown blank rather than formatted. Val also
						' returns 0 for text that doesn't start with a number, so that text is
						' blanked as well. For example, 1234.5 with "#,##0.00" shows "1,234.50",
						' while 0 shows nothing.
						If Val(s) = 0 Then
							s = ""
						Else
							s = Strings.Format(Val(s), Me.m_Columns(i).FormatStr)
						End If
					Else
						s = Strings.Format(s, Me.m_Columns(i).FormatStr)
					End If
				End If
				' Columns are laid left to right from x = 0 using the cumulative widths. Widths 60
				' and 180 give cells spanning 0–60 and 60–240.
				r.X = XCoord
				r.Width = Me.m_Columns(i).Width
				XCoord = r.Right
				TextRenderer.DrawText(e.Graphics, s, Me.Font, r, fColor, Me.m_Columns(i).TextAlign)
				If Me.m_ColumnSeparators Then
					' A separator is drawn only between columns, never after the last one.
					If i < Me.m_Columns.Count - 1 Then
						e.Graphics.DrawLine(p, r.Right, r.Top, r.Right, r.Bottom)
					End If
				End If
			Next
			p.Dispose()
			sb.Dispose()
		Catch ex As Exception
			Throw New Exception("SmartComboBox.OnDrawItem() " & ex.Message)
		End Try
	End Sub

	Protected Overrides Sub OnMeasureItem(e As MeasureItemEventArgs)
		e.ItemHeight = Me.m_ListRowHeight
	End Sub

	''' <summary>
	''' Fixed presentation values are applied first: edit height 15, list rows 19 high and 16 rows
	''' visible. DisplayMember is assigned before the data setup, so Setup(dt, colVals) only picks a
	''' default when it is still empty.
	''' </summary>
	Public Overloads Sub Setup(struct As SmartComboBoxStructure)
		Me.ColumnSeparators = struct.ColumnSeparators
		Me.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
		Me.DropDownStyle = ComboBoxStyle.DropDown
		Me.ItemHeight = 15
		Me.ListRowHeight = 19
		Me.MaxDropDownItems = 16
		Me.SetDropDownHeight()
		Me.SpecialFill = struct.SpecialFill
		Me.Width = struct.ControlWidth
		Me.DisplayMember = struct.DisplayMember

		' Only the Normal fill uses the structure's table and column values. Every other fill
		' builds its own table and ignores them.
		Select Case Me.SpecialFill
			Case Enums.FillWith.Normal
				Me.Setup(struct.DataTable, struct.ColVals)
			Case Else
				Me.Setup(struct.SpecialFill)
		End Select
	End Sub

	Public Overloads Sub Setup(specialFill As Enums.FillWith)
		' Stored before filling because CreateColValsFromTable reads m_SpecialFill (printer
		' columns are widened to 300). Normal does nothing here.
		Me.m_SpecialFill = specialFill
		Select Case specialFill
			Case Enums.FillWith.InstalledPrinters
				Me.Setup(Vbl.FillTable(Enums.FillWith.InstalledPrinters), Nothing)
			Case Enums.FillWith.KnownColors
				Me.Setup(Vbl.FillTable(Enums.FillWith.KnownColors), Nothing)
			Case Enums.FillWith.EmailMethod
				Me.Setup(Vbl.FillTable(Enums.FillWith.EmailMethod), Nothing)
			Case Enums.FillWith.SMTPDeliveryMethod
				Me.Setup(Vbl.FillTable(Enums.FillWith.SMTPDeliveryMethod), Nothing)
			Case Enums.FillWith.SQLAuthentication
				Me.Setup(Vbl.FillTable(Enums.FillWith.SQLAuthentication), Nothing)
			Case Enums.FillWith.SQLServerNames
				Me.Setup(Vbl.FillTable(Enums.FillWith.SQLServerNames), Nothing)
			Case Enums.FillWith.Countries
				Me.Setup(Vbl.FillTable(Enums.FillWith.Countries), Nothing)
			Case Enums.FillWith.CurrencyCodes
				Me.Setup(Vbl.FillTable(Enums.FillWith.CurrencyCodes), Nothing)
			Case Enums.FillWith.Normal
				'do nothing
		End Select
	End Sub

	Public Overloads Sub Setup(dt As DataTable)
		Me.Setup(dt, Nothing)
	End Sub

	Public Overloads Sub Setup(dt As DataTable, colVals As Object(,))
		' A missing table returns at once, leaving the previous binding and column descriptors in
		' place.
		If dt Is Nothing Then
			Return
		End If
		' Descriptors are cleared before the checks below, so a disabled control with empty input
		' has no descriptors left.
		Me.Columns.Clear()
		If colVals Is Nothing Then
			colVals = Me.CreateColValsFromTable(dt)
		End If

		Me.Enabled = True
		' Length counts every element of the array. No column definitions or no rows disables the
		' control, and the previous DataSource stays bound.
		If colVals.Length = 0 Or dt.Rows.Count = 0 Then
			Me.Enabled = False
			Return
		End If

		' Blocks selection-change handling while DataSource is replaced.
		Me.m_IsReady = False
		Me.m_DataTable = dt.Copy
		Me.m_DataView = New DataView(Me.m_DataTable) 'used for sorting
		' The list binds to the table itself; only Sort switches it to the view.
		Me.DataSource = Me.m_DataTable

		'the first value in the array is the value member, the second element is the display member
		'if there is only 1 element then that is both the value & display member
		If Me.DisplayMember = "" Then
			' An upper bound of 0 means a single definition row, which serves as both value and
			' display member.
			If colVals.GetUpperBound(0) = 0 Then
				Me.DisplayMember = colVals(0, 0).ToString
			Else
				Me.DisplayMember = colVals(1, 0).ToString
			End If
		End If
		Me.ValueMember = colVals(0, 0).ToString

		'fill the column collections
		Dim totWidth As Integer = 0
		' Each colVals row is (name, width, alignment, format), so the second dimension needs at
		' least four entries. A width that does not parse leaves the column at 0.
		For i As Integer = 0 To colVals.GetUpperBound(0)
			Dim column As New SmartComboBoxColumn()
			column.Name = colVals(i, 0).ToString
			Integer.TryParse(colVals(i, 1).ToString, column.Width)
			column.TextAlign = Me.SetTextAlign(colVals(i, 2))
			column.FormatStr = colVals(i, 3).ToString
			totWidth += column.Width
			Me.Columns.Add(column)
		Next

		'set the dropdownwidth attribute
		Me.DropDownWidth = totWidth
		' With more rows than fit in the visible list, the vertical scroll bar takes width, so
		' that width is added.
		If Me.m_DataTable.Rows.Count > Me.MaxDropDownItems Then
			'account for vertical scroll bar
			Me.DropDownWidth += SystemInformation.VerticalScrollBarWidth
		End If
		' The last column is widened by the shortfall so the columns span the control. For
		' example, a control width of 250 and a total of 240 adds 10 to the last column.
		If Me.DropDownWidth < Me.Width Then
			'account for a width difference between the drop down and the contoool
			Me.Columns(Me.Columns.Count - 1).Width += Me.Width - Me.DropDownWidth
		End If

		Me.SetDropDownHeight()
		' The ready flag is set before clearing the selection, so the handler runs for -1. In
		' colour-fill mode, with empty text, that resets the background to white.
		Me.m_IsReady = True
		Me.SelectedIndex = -1
	End Sub

	Public Sub Sort(sortColumn As Int32)
		' Sorts by the name of the table column at sortColumn and rebinds the list to the view.
		' This needs a prior successful Setup, because the view and table fields are only created
		' there.
		Me.m_DataView.Sort = Me.m_DataTable.Columns(sortColumn).ColumnName
		Me.DataSource = Me.m_DataView
	End Sub

	''' <summary>
	''' Height is visible rows × row height + 2. With 16 items at 19 pixels this gives 306, and an
	''' empty list gets room for one row, 21. The base MaxDropDownItems is read directly.
	''' </summary>
	Private Sub SetDropDownHeight()
		Common.MonoListRowHeight(Me, Me.m_ListRowHeight)
		If Me.Items.Count = 0 Then
			Me.DropDownHeight = (1 * Me.m_ListRowHeight) + 2
		Else
			Me.DropDownHeight = (MyBase.MaxDropDownItems * Me.m_ListRowHeight) + 2
		End If
	End Sub

	''' <summary>
	''' Maps a HorizontalAlignment value, held in colVals as an Object, to TextRenderer flags.
	''' NoPrefix keeps "&amp;" literal, every case centres vertically, and anything other than Right
	''' or Center draws left-aligned.
	''' </summary>
	Private Function SetTextAlign(horizAlign As Object) As TextFormatFlags
		Select Case CType(horizAlign, HorizontalAlignment)
			Case System.Windows.Forms.HorizontalAlignment.Right
				Return System.Windows.Forms.TextFormatFlags.NoPrefix Or System.Windows.Forms.TextFormatFlags.VerticalCenter Or System.Windows.Forms.TextFormatFlags.Right
			Case System.Windows.Forms.HorizontalAlignment.Center
				Return System.Windows.Forms.TextFormatFlags.NoPrefix Or System.Windows.Forms.TextFormatFlags.VerticalCenter Or System.Windows.Forms.TextFormatFlags.HorizontalCenter
			Case Else
				Return System.Windows.Forms.TextFormatFlags.NoPrefix Or System.Windows.Forms.TextFormatFlags.VerticalCenter
		End Select
	End Function

	''' <summary>
	''' Builds default column definitions from the column types. Dates are 75 wide, right-aligned,
	''' with the culture date format. Decimal, Double and Single are 75 wide, right-aligned, with
	''' "#,##0.00". Integer types are 60 wide, right-aligned, unformatted. Everything else is
	''' left-aligned.
	''' </summary>
	Private Function CreateColValsFromTable(dt As DataTable) As Object(,)
		If dt Is Nothing Then
			Throw New Exception("CreateColValsFromTable: Datatable Cannot Be Nothing")
		End If

		Dim colVals As Object(,) = New Object(dt.Columns.Count - 1, 3) {}
		For i As Integer = 0 To dt.Columns.Count - 1
			colVals(i, 0) = dt.Columns(i).ColumnName
			If dt.Columns(i).DataType Is GetType(Date) Then
				colVals(i, 1) = 75
				colVals(i, 2) = System.Windows.Forms.HorizontalAlignment.Right
				colVals(i, 3) = Common.CUL.DateFormatStr(1)
			ElseIf dt.Columns(i).DataType Is GetType(Decimal) Or
			 dt.Columns(i).DataType Is GetType(Double) Or
			 dt.Columns(i).DataType Is GetType(Single) Then
				colVals(i, 1) = 75
				colVals(i, 2) = System.Windows.Forms.HorizontalAlignment.Right
				colVals(i, 3) = "#,##0.00"
			ElseIf dt.Columns(i).DataType Is GetType(Integer) Or
			 dt.Columns(i).DataType Is GetType(Short) Or
			 dt.Columns(i).DataType Is GetType(Long) Then
				colVals(i, 1) = 60
				colVals(i, 2) = System.Windows.Forms.HorizontalAlignment.Right
				colVals(i, 3) = ""
			Else
				colVals(i, 1) = 60
				' For a table with code and name text columns, the first is 60 and the second 180.
				' A single-column table gets 180. Printer lists override either case with 300.
				If i > 0 Or colVals.GetUpperBound(0) = 0 Then
					colVals(i, 1) = 180
				End If
				If Me.m_SpecialFill = Enums.FillWith.InstalledPrinters Then
					colVals(i, 1) = 300
				End If
				colVals(i, 2) = System.Windows.Forms.HorizontalAlignment.Left
				colVals(i, 3) = ""
			End If
		Next
		Return colVals
	End Function
End Class

''' <summary>
''' Values assigned when the control is first placed on a design surface. Unlike
''' SmartComboBox.Setup, the style is DropDownList, so no free typing is possible.
''' </summary>
Public Class SmartFileNameDesigner
	Inherits System.Windows.Forms.Design.ControlDesigner
	Public Overrides Sub OnSetComponentDefaults()
		Dim control As SmartFileName = CType(MyBase.Component, SmartFileName)
		control.DropDownStyle = ComboBoxStyle.DropDownList
		control.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
		control.ItemHeight = 15
		control.ListRowHeight = 19
		control.MaxDropDownItems = 16
		control.Width = 180
	End Sub
End Class

<System.ComponentModel.Designer(GetType(SmartFileNameDesigner))>
Public Class SmartFileName

	Private m_ListRowHeight As Int32
	<System.ComponentModel.Description("The Height Of Each Row In The Dropdown List"),
	 System.ComponentModel.Category("SmartFileName Properties")>
	Public Property ListRowHeight() As Integer
		Get
			Return Me.m_ListRowHeight
		End Get
		Set(value As Integer)
			Me.m_ListRowHeight = value
			Me.SetDropDownHeight()
		End Set
	End Property

	Private m_FocusColor As Color
	<System.ComponentModel.Description("The Background Color When The Box Has The Focus"),
	 System.ComponentModel.Category("SmartFileName Properties")>
	Public Property FocusColor() As Color
		Get
			Return Me.m_FocusColor
		End Get
		Set(value As Color)
			Me.m_FocusColor = value
		End Set
	End Property

	''' <summary>
	''' Flags shared by every item drawn: ampersands stay literal and text is centred vertically.
	''' </summary>
	Private TA As TextFormatFlags = Windows.Forms.TextFormatFlags.NoPrefix Or Windows.Forms.TextFormatFlags.VerticalCenter

	Private ButtonArea As Rectangle = New Rectangle

	<System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property Enabled() As Boolean
		Get
			Return MyBase.Enabled
		End Get
		Set(value As Boolean)
			' Background follows the enabled state: white when enabled, the system control colour
			' when disabled.
			MyBase.Enabled = value
			If value Then
				Me.BackColor = Color.White
			Else
				Me.BackColor = SystemColors.Control
			End If
		End Set
	End Property

	'force the draw mode
	<System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property DrawMode() As DrawMode
		Get
			Return System.Windows.Forms.DrawMode.OwnerDrawVariable 'required
		End Get
		Set(value As DrawMode)
			MyBase.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
		End Set
	End Property

	Public Overloads Property MaxDropDownItems() As Integer
		Get
			Return MyBase.MaxDropDownItems
		End Get
		Set(value As Integer)
			MyBase.MaxDropDownItems = value
			Me.SetDropDownHeight()
		End Set
	End Property

	<System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property DropDownStyle() As ComboBoxStyle
		Get
			Return MyBase.DropDownStyle
		End Get
		Set(value As ComboBoxStyle)
			MyBase.DropDownStyle = value
		End Set
	End Property

	<System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property DropDownHeight() As Integer
		Get
			Return MyBase.DropDownHeight
		End Get
		Set(value As Integer)
			MyBase.DropDownHeight = value
		End Set
	End Property

	<System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
	Public Overloads Property DropDownWidth() As Integer
		Get
			Return MyBase.DropDownWidth
		End Get
		Set(value As Integer)
			' Never narrower than the control. OnEnter's measured width is raised to Width when it
			' is smaller.
			If value < Me.Width Then
				'account for a width difference between the drop down and the contoool
				value = Me.Width
			End If
			MyBase.DropDownWidth = value
		End Set
	End Property

	Protected Overrides Sub OnEnter(e As EventArgs)
		'set the background color of the drop down
		MyBase.OnEnter(e)
		Dim maxLength As Integer = 0
		' Recomputed on every entry, so items added after creation are measured too.
		For i As Integer = 0 To Me.Items.Count - 1
			Dim testWidth As Integer = TextRenderer.MeasureText(Me.Items(i).ToString, Me.Font).Width
			If testWidth > maxLength Then
				maxLength = testWidth
			End If
		Next
		maxLength += 3 'for buffer
		' The scroll bar width is added only when the list scrolls and the widened list would
		' still exceed the control. For example, a widest text of 200 pixels gives 203 after the
		' buffer, and with 20 items, room for 16 and a width of 180, the scroll bar width is added
		' on top.
		If Me.Items.Count > Me.MaxDropDownItems Then
			If maxLength + SystemInformation.VerticalScrollBarWidth > Me.Width Then
				maxLength += SystemInformation.VerticalScrollBarWidth
			End If
		End If
		Me.DropDownWidth = maxLength

		Me.SetDropDownHeight()

		If Common.FOCUSCOLOR <> Nothing Then
			Me.BackColor = Common.FOCUSCOLOR
		Else
			Me.BackColor = Me.FocusColor
		End If
	End Sub

	Protected Overrides Sub OnLeave(e As EventArgs)
		MyBase.OnLeave(e)
		Me.BackColor = Color.White
	End Sub

	Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
		Try
			MyBase.OnDrawItem(e)
			If Me.DesignMode Then
				Return
			End If
			' Index -1 has no item to draw.
			If e.Index = -1 Then
				Return
			End If
			e.DrawBackground()

			Dim r As Rectangle = e.Bounds
			Dim fColor As Color = Me.ForeColor
			Dim p As New Pen(SystemColors.GrayText)
			Dim sb As New SolidBrush(Me.m_FocusColor)
			Dim s As String = Me.Items(e.Index).ToString

			' Same scheme as SmartComboBox: an unselected row is filled with the focus colour, and
			' a selected row keeps the system highlight with white text.
			If (e.State And DrawItemState.Selected) = 0 Then
				e.Graphics.FillRectangle(sb, r)
			Else
				fColor = Color.White
			End If

			'multiline
			' Windows draws the edit area at y=3; Mono marks it ComboBoxEdit.
			If r.Y = 3 OrElse (e.State And DrawItemState.ComboBoxEdit) <> 0 Then
				' Only the edit area is shortened to the file name, so "C:\data\report.txt" shows
				' as "report.txt" there while the list shows the full path.
				s = System.IO.Path.GetFileName(s)
			End If
			TextRenderer.DrawText(e.Graphics, s, Me.Font, r, fColor, Me.TA)
			p.Dispose()
			sb.Dispose()
		Catch ex As Exception
			Throw New Exception("SmartFileName.OnDrawItem() " & ex.Message)
		End Try
	End Sub

	Protected Overrides Sub OnMeasureItem(e As MeasureItemEventArgs)
		e.ItemHeight = Me.m_ListRowHeight
	End Sub

	''' <summary>
	''' Same calculation as in SmartComboBox: visible items × row height + 2, with one row's height
	''' when the list is empty.
	''' </summary>
	Private Sub SetDropDownHeight()
		Common.MonoListRowHeight(Me, Me.m_ListRowHeight)
		If Me.Items.Count = 0 Then
			Me.DropDownHeight = (1 * Me.m_ListRowHeight) + 2
		Else
			Me.DropDownHeight = (MyBase.MaxDropDownItems * Me.m_ListRowHeight) + 2
		End If
	End Sub

End Class

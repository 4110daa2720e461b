Imports System.ComponentModel
Imports System.Drawing
Imports Itp.WinForms.ListControls
Imports System.Windows.Forms
Imports System.IO
Imports Itp.WinForms.Data
Imports Itp.WinForms.Drawing

''' <summary>
''' Lists file paths, showing the file name and sizing the drop-down to fit the full paths.
''' </summary>
Public Class ItFileNameCombo

  Public Sub New()
    MyBase.New()

    'This call is required by the Component Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
    Me.DropDownAutoResizeMethod = ListDropDownAutoResizeMethod.ListWidthGreatest

  End Sub

  ''' <summary>
  ''' Used on enter only when Common.FOCUSCOLOR equals the default Color value.
  ''' </summary>
  Private m_FocusColor As Color
  <CategoryAttribute("ItcColorCombo Properties"), DescriptionAttribute("The Background Color When The Control Has The Focus")> _
  Public Property FocusColor() As Color
    Get
      Return m_FocusColor
    End Get
    Set(ByVal NewValue As Color)
      m_FocusColor = NewValue
    End Set
  End Property

  Private m_NormalColor As Color
  <CategoryAttribute("ItcColorCombo Properties"), DescriptionAttribute("The Normal Background Color When The Control Doesnt Have The Focus")> _
  Public Property NormalColor() As Color
    Get
      Return m_NormalColor
    End Get
    Set(ByVal NewValue As Color)
      m_NormalColor = NewValue
    End Set
  End Property

  ''' <summary>
  ''' Hidden from the designer and from IntelliSense because CalcDropDownWidth sets it after each
  ''' Fill.
  ''' </summary>
  <Browsable(False)> _
  <EditorBrowsable(EditorBrowsableState.Never)> _
  Public Overloads Property DropDownWidth() As Integer
    Get
      Return MyBase.DropDownWidth
    End Get
    Set(ByVal NewValue As Integer)
      ' The drop-down is never narrower than the control, so with Width 150 a request for 120
      ' becomes 150.
      If NewValue < Me.Width Then NewValue = Me.Width
      MyBase.DropDownWidth = NewValue
    End Set
  End Property

  Protected Overrides Sub OnEnter(ByVal e As EventArgs)
    MyBase.OnEnter(e)
    ' A Color compared with Nothing tests against the default empty colour, so the shared colour
    ' overrides this control's own FocusColor whenever it has been set.
    If Common.FOCUSCOLOR = Nothing Then
      Me.BackColor = FocusColor
    Else
      Me.BackColor = Common.FOCUSCOLOR
    End If
  End Sub

  Protected Overrides Sub OnLeave(ByVal e As EventArgs)
    MyBase.OnLeave(e)
    Me.BackColor = Me.NormalColor
  End Sub

  ''' <summary>
  ''' Builds a two-column table of file name and full path from the array and hands it to the
  ''' DataTable overload. An empty array gives an empty table, and any error is shown in a message
  ''' box rather than passed to the caller.
  ''' </summary>
  Public Overloads Sub Fill(ByVal arr() As String, ByVal sort As Boolean)
    Try
      Dim dt As New DataTable
      dt.Columns.Add("File Name", System.Type.GetType("System.String"))
      dt.Columns.Add("Full Path Name", System.Type.GetType("System.String"))
      Dim dr As DataRow
      For intIndex As Integer = 0 To arr.GetUpperBound(0)
        dr = dt.NewRow
        dr("File Name") = Path.GetFileName(arr(intIndex))
        dr("Full Path Name") = arr(intIndex)
        dt.Rows.Add(dr)
      Next

      ' The DataTable overload does the clearing, binding, sizing and sorting.
      Fill(dt, sort)

    Catch ex As Exception
      MsgBox(ex.ToString, MsgBoxStyle.Critical, Common.OEMNAME)
    End Try
  End Sub

  ''' <summary>
  ''' Clears the existing rows and columns and reapplies the list settings on every call, so
  ''' repeated fills do not stack rows. The DataSource must be assigned before MakeUnbound, and
  ''' columns must exist before CalcDropDownWidth touches Columns(0) and Columns(1).
  ''' </summary>
  Public Overloads Sub Fill(ByVal dt As DataTable, ByVal sort As Boolean)
    Me.SuspendLayout()
    Me.Clear()
    Me.Columns.Clear()
    Me.CheckedList = False
    Me.CustomPainting = True
    Me.DropDownStyle = ComboBoxStyle.DropDownList
    Me.ColumnHeaders = True
    Me.HeaderHeight = 21
    Me.PreferredRowHeight = 17
    Me.ListRows = 16
    Me.BorderStyle = BorderStyle.Fixed3D
    Me.FocusRectangle = False
    Me.UseCompatibleTextRendering = False
    Me.AutoSizeColumns = False
    Me.DropDownAutoResizeMethod = ListDropDownAutoResizeMethod.ListWidthGreatest

    'Assign The DataSource
    Me.DataSource = dt

    'Make Unbound
    Me.MakeUnbound()

    'Force The Column Sizes
    CalcDropDownWidth(dt)

    ' Sort is skipped on an empty list. Column 0 holds the file name, so the list is ordered by
    ' name rather than by path.
    If sort AndAlso Me.Rows > 0 Then
      Me.Sort(0, True, False)
      Me.Columns(0).SortIndicator = SortIndicator.Ascending
    End If
    Me.ResumeLayout()

  End Sub

  ''' <summary>
  ''' Measures every full path in the current font and keeps the widest, which sets both the path
  ''' column and the drop-down width.
  ''' </summary>
  Private Sub CalcDropDownWidth(ByVal dt As DataTable)
    Dim iMaxLen As Integer = 0
    For index As Integer = 0 To dt.Rows.Count - 1
      Dim iWidth As Integer = TextRenderer.MeasureText(dt.Rows(index)("Full Path Name").ToString, Me.Font).Width
      If iWidth > iMaxLen Then
        iMaxLen = iWidth
      End If
    Next

    ' Example: a widest path of 200 px gives 203 for the path column.
    iMaxLen += 3
    ' A width of 0 hides the file-name column, so only full paths show in the list.
    Me.Columns(0).Width = 0
    Me.Columns(1).Width = iMaxLen
    ' A scrollbar appears only when there are more rows than ListRows (16). Its width is added
    ' only if the padded list would then be wider than the control, because a narrower list is
    ' widened to the control's width anyway.
    If dt.Rows.Count > Me.ListRows Then
      'Is There Room For A Scrollbar ?
      If iMaxLen + SystemInformation.VerticalScrollBarWidth > Me.Width Then
        iMaxLen += SystemInformation.VerticalScrollBarWidth
      End If
    End If
    ' Example: 203 px with 20 rows, a 17 px scrollbar and a 150 px control gives 220, then 223
    ' here. The DropDownWidth setter still clamps it to at least the control width.
    Me.DropDownWidth = iMaxLen + 3
  End Sub
End Class

''' <summary>
''' Multi-select combo whose list rows carry check boxes. Column 0 is the key, and an optional
''' "(All)" row is added to the bound table.
''' </summary>
Public Class ItCheckedCombo

  Public Sub New()
    MyBase.New()
    'This call is required by the Component Designer.
    InitializeComponent()
    'Add any initialization after the InitializeComponent() call
  End Sub

  ''' <summary>
  ''' Parsed only in Fill, where each value is read with Val and taken as pixels.
  ''' </summary>
  Private m_ColWidths As String
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("The Default Column Widths Separated By A Semi-Colon, i.e '80;120'")> _
  Public Property ColWidths() As String
    Get
      Return m_ColWidths
    End Get
    Set(ByVal NewValue As String)
      m_ColWidths = NewValue
    End Set
  End Property

  Private m_AllowSelectAll As Boolean
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("Stores The Items That Have Been Checked (Separated By Commas)")> _
  Public ReadOnly Property AllowSelectAll() As Boolean
    Get
      Return m_AllowSelectAll
    End Get
  End Property

  ''' <summary>
  ''' Written by OnRowStateChanged as column 0 values joined by ",", which is the same separator
  ''' CheckItems splits on.
  ''' </summary>
  Private m_CheckedItems As String
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("Stores The Items That Have Been Checked (Separated By Commas)")> _
  Public ReadOnly Property CheckedItems() As String
    Get
      Return m_CheckedItems
    End Get
  End Property

  ''' <summary>
  ''' Fill resets this to 0 when it is beyond the last column. For example, 3 with a two-column
  ''' table becomes 0.
  ''' </summary>
  Private m_DisplayColumn As Integer
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("The Column To Display In The ComboBox Text With Individual Values Separated By Commas.")> _
  Public Property DisplayColumn() As Integer
    Get
      Return m_DisplayColumn
    End Get
    Set(ByVal NewValue As Integer)
      If NewValue < 0 Then
        Throw New System.ArgumentException("DisplayColumn Must Be >=0")
      End If
      m_DisplayColumn = NewValue
    End Set
  End Property

  ''' <summary>
  ''' 0 means no limit. 1 turns the list into a single choice: checking a row clears the others.
  ''' </summary>
  Private m_MaxCheckedItems As Integer
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("The Maximum Number Of Items That Can Be Checked (0=Unlimited)")> _
  Public Property MaxCheckedItems() As Integer
    Get
      Return m_MaxCheckedItems
    End Get
    Set(ByVal NewValue As Integer)
      If NewValue < 0 Then
        Throw New System.ArgumentException("MaxCheckedItems Must Be >=0")
      End If
      m_MaxCheckedItems = NewValue
    End Set
  End Property

  Private m_FocusColor As Color
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("The Background Color When The Control Has The Focus")> _
  Public Property FocusColor() As Color
    Get
      Return m_FocusColor
    End Get
    Set(ByVal NewValue As Color)
      m_FocusColor = NewValue
    End Set
  End Property

  Private m_NormalColor As Color
  <CategoryAttribute("ItcCheckedCombo Properties"), DescriptionAttribute("The Normal Background Color When The Control Doesnt Have The Focus")> _
  Public Property NormalColor() As Color
    Get
      Return m_NormalColor
    End Get
    Set(ByVal NewValue As Color)
      m_NormalColor = NewValue
    End Set
  End Property

  ''' <summary>
  ''' Set by Fill from the table name and used to find the "(All)" row by its text in column 1.
  ''' </summary>
  Private AllDescription As String

  ''' <summary>
  ''' When select-all is on and the base supplies no text, the "(All)" description is written to
  ''' both the drawn text and the Text property, so they agree.
  ''' </summary>
  Protected Overrides Sub OnDrawComboEdit(ByVal e As DrawComboEditEventArgs)
    'NOTE: We Have To Do It Here As Well As In The Fill Event Because
    'The OnDrawComboEdit Event Is Raised Again When The Designer Of The ComboBox
    'Loses Focus And We Revert To The Standard Designer Interface

    'Check If We Selected The Top Item In The Checkboxes "(All)"
    'No Need To Check AmountOfCheckedItems vs MaxCheckedItems As AmountOfCheckedItems Will Always Be 1 Here
    If AllowSelectAll = True And e.Text Is Nothing Then
      'Insert The All Description
      e.Text = AllDescription
      Me.Text = AllDescription
    End If
    MyBase.OnDrawComboEdit(e)

  End Sub

  Protected Overrides Sub OnEnter(ByVal e As EventArgs)
    MyBase.OnEnter(e)
    If Common.FOCUSCOLOR = Nothing Then
      Me.BackColor = FocusColor
    Else
      Me.BackColor = Common.FOCUSCOLOR
    End If
  End Sub

  Protected Overrides Sub OnLeave(ByVal e As EventArgs)
    MyBase.OnLeave(e)
    Me.BackColor = Me.NormalColor
  End Sub

  ''' <summary>
  ''' Decides each check change before the base raises it. Setting e.Cancel keeps the old state.
  ''' </summary>
  Protected Overrides Sub OnRowCheckStateChanging(ByVal e As Itp.WinForms.ListControls.ListRowCheckStateChangingEventArgs)
    If AllowSelectAll Then
      'Check If We Are On The "All" Row
      Dim AllRow As Integer = Me.Find(1, AllDescription, CompareMethod.EqualTo, False)
      ' Find returns -1 when no row holds the description, so this branch is taken only when the
      ' "(All)" row exists.
      If e.Row = AllRow Then
        'We Are On The "All " Row
        If e.NewState = CheckState.Checked Then
          ' Checking "(All)" clears every other check. Unchecking it directly is refused, so it
          ' clears only when another row is checked.
          Me.ClearRowCheckState()
        Else
          e.Cancel = True
        End If
      Else
        'Not On The All Row
        If e.NewState = CheckState.Checked Then
          'Uncheck The All Row
          Me.SetCheckState(AllRow, CheckState.Unchecked)
          'Check If There Is A Limit On The Amount Of Checked Items
          Select Case Me.MaxCheckedItems
            ' No limit: the check goes ahead unchanged.
            Case 0
            ' Single choice: everything is cleared and the clicked row is checked here, so the
            ' list ends with just this row checked.
            Case 1
              'Uncheck The Rest
              ClearRowCheckState()
              Me.SetCheckState(e.Row, CheckState.Checked)
            ' Example: with a limit of 3 and 3 rows already checked, a fourth check is cancelled.
            Case Else
              If Me.CheckedCount >= Me.MaxCheckedItems Then
                e.Cancel = True
              End If
          End Select
        Else
          'Unchecking An Item
          If Me.CheckedCount = 1 Then
            ' Unchecking the last checked item falls back to "(All)", so the selection is never
            ' empty.
            Me.SetCheckState(AllRow, CheckState.Checked)
          End If
        End If
      End If
    Else
      'No Select All
      Select Case e.NewState
        ' Same limit rules as the select-all branch, but with no "(All)" row to clear.
        Case CheckState.Checked
          'Check If There Is A Limit On The Amount Of Checked Items
          Select Case Me.MaxCheckedItems
            Case 0
            Case 1
              'Uncheck The Rest
              ClearRowCheckState()
              Me.SetCheckState(e.Row, CheckState.Checked)
            Case Else
              If Me.CheckedCount >= Me.MaxCheckedItems Then
                e.Cancel = True
              End If
          End Select
        Case Else
          ' Without an "(All)" row, the last checked item cannot be unchecked, so at least one
          ' stays checked.
          If Me.CheckedCount = 1 Then
            e.Cancel = True
          End If
      End Select
    End If

    MyBase.OnRowCheckStateChanging(e)

  End Sub

  ''' <summary>
  ''' While the list is open, clicks on a check box and key presses do not move the selection, so
  ''' only the check state changes.
  ''' </summary>
  Protected Overrides Sub OnSelectedIndexChanging(ByVal e As ListSelectedIndexChangingEventArgs)
    If Me.DroppedDown Then
      If e.UserAction = ListUserAction.MouseClick Then
        If Me.HitTest.Element = ListElement.CheckBox Then
          'Ignore The Mouseclick On The CheckBox
          e.Cancel = True
        End If
      End If
      If e.UserAction = ListUserAction.KeyPress Then
        e.Cancel = True
      End If
    End If

    MyBase.OnSelectedIndexChanging(e)
  End Sub

  ''' <summary>
  ''' Rebuilds the edit text from DisplayColumn joined by ", " and CheckedItems from the key column
  ''' joined by ",". The empty-list case leaves both unchanged.
  ''' </summary>
  Protected Overrides Sub OnRowStateChanged(ByVal e As ListRowStateChangedEventArgs)
    'The DataSource Of The ComboBox Is The Columns That Were Selected
    'The DataSource Of The Dropdownlist Is The Source DataTable
    If Me.Rows > 0 Then
      'Export The Contents Of The Rows To The Comboboxtext
      Me.Text = Me.Export(ExportOptions.ActualText, Me.DisplayColumn, 0, Me.DisplayColumn, -1, Nothing, Nothing, Nothing, Nothing, ", ", Nothing)
      'Export The Contents Of The Rows (Colummn=0) (Actuals) To The m_CheckedItems Variable
      Me.m_CheckedItems = Me.Export(ExportOptions.ActualText, 0, 0, 0, -1, Nothing, Nothing, Nothing, Nothing, ",", Nothing)
    End If
    ' Also reached from CheckItems with a null argument, which the code above never reads.
    MyBase.OnRowStateChanged(e)
  End Sub

  ''' <summary>
  ''' Binds the table, optionally adds an "(All)" row, applies column widths, sorts by key and
  ''' checks the given comma-separated keys.
  ''' </summary>
  Public Overloads Sub Fill(ByVal dt As DataTable, ByVal checkedItems As String, ByVal allowSelectAll As Boolean)
    Me.m_AllowSelectAll = allowSelectAll
    ' The "(All)" row puts its description in column 1, so tables with fewer than two columns get
    ' no select-all.
    If dt.Columns.Count < 2 Then Me.m_AllowSelectAll = False

    Me.SuspendLayout()
    Me.Clear()
    Me.CheckedList = True
    Me.CheckedListCol = 0
    Me.CustomPainting = True
    Me.DropDownStyle = ComboBoxStyle.DropDownList
    Me.ColumnHeaders = True
    Me.HeaderHeight = 21
    Me.PreferredRowHeight = 17
    Me.ListRows = 16
    Me.AutoSizeColumns = False
    Me.BorderStyle = BorderStyle.Fixed3D
    Me.FocusRectangle = False
    Me.UseCompatibleTextRendering = False
    Me.Columns(0).NullText = ""

    'Add All - We Use A Different Description For Each Table
    If Me.AllowSelectAll Then
      ' The row is added to the caller's table itself. A table named "Staff" gives "(All Staff)",
      ' and an unnamed table gives "(All)".
      Dim dr As DataRow = dt.NewRow
      If dt.TableName = "" Then
        Me.AllDescription = "(All)"
      Else
        Me.AllDescription = "(All " & dt.TableName & ")"
      End If
      ' A null key keeps the "(All)" row from matching any key that CheckItems looks up in column
      ' 0.
      dr(0) = DBNull.Value
      dr(1) = Me.AllDescription
      For index As Integer = 2 To dt.Columns.Count - 1
        dr(index) = DBNull.Value
      Next
      dt.Rows.Add(dr)
    End If

    'Assign The DataSource
    Me.DataSource = dt

    'Make Unbound
    Me.MakeUnbound()

    'Set The Default DisplayColumn If Is Bigger Than The Amount Of Columns
    If Me.DisplayColumn > (Me.Columns.Count - 1) Then
      Me.DisplayColumn = 0
    End If

    'Add ColWidths
    If Me.ColWidths <> "" Then
      'Split By ";"
      Dim strColWidths() As String = Split(Me.ColWidths, ";")
      'Set The Main Items
      For index As Integer = 0 To dt.Columns.Count - 1
        Me.Columns.Item(index).HeaderText = dt.Columns(index).ColumnName
        Me.Columns.Item(index).ItemLineAlignment = StringAlignment.Center
        Me.Columns.Item(index).NullText = ""
        ' Columns without a matching width entry keep their current width. For example, "80;120"
        ' on three columns sets only the first two, and a non-numeric entry becomes 0.
        If index <= strColWidths.GetUpperBound(0) Then
          'Alway Interpet As Pixels
          Me.Columns.Item(index).Width = CInt(Val(strColWidths(index)))
        End If
      Next
    End If

    ' Check states are applied after sorting, so Find in CheckItems works on the final row order.
    If Me.Rows > 0 Then
      'Always Sort Col 0 - The Key
      Me.Sort(0, True, False)
      Me.Columns(0).SortIndicator = SortIndicator.Ascending

      'Set The Checked Items
      Me.CheckItems(checkedItems)
    End If
    Me.ResumeLayout()
  End Sub

  ''' <summary>
  ''' Wraps plain strings in a one-column table named "Description" with select-all off, so each
  ''' string is both the key and the display text.
  ''' </summary>
  Public Overloads Sub Fill(ByVal arr() As String, ByVal checkedItems As String)
    Dim dt As New DataTable("Description")
    dt.Columns.Add("Description", System.Type.GetType("System.String"))
    Dim dr As DataRow
    For intIndex As Integer = 0 To arr.GetUpperBound(0)
      dr = dt.NewRow
      dr("Description") = arr(intIndex)
      dt.Rows.Add(dr)
    Next
    Fill(dt, checkedItems, False)
  End Sub

  ''' <summary>
  ''' Clears all checks, then checks each comma-separated key that is found in column 0, and finally
  ''' refreshes Text and CheckedItems.
  ''' </summary>
  Public Sub CheckItems(ByVal checkedItems As String)
    Me.ClearRowCheckState()
    If Me.Rows > 0 Then
      'Now Set The CheckedItems
      Dim strItems As String() = Split(checkedItems.ToString, ",")
      Dim index As Integer
      For intIndex As Integer = 0 To strItems.GetUpperBound(0)
        index = Me.Find(0, strItems(intIndex), CompareMethod.EqualTo, False)
        ' Keys that are not found are skipped silently.
        If index <> -1 Then
          'Found...Should Never Be Not Found
          If Me.MaxCheckedItems = 0 Then
            Me.SetCheckState(index, CheckState.Checked)
          Else
            ' Keys past the limit are dropped in list order. For example, a limit of 2 with
            ' "A,B,C" checks only A and B.
            If Me.CheckedCount < Me.MaxCheckedItems Then
              Me.SetCheckState(index, CheckState.Checked)
            End If
          End If
        End If
      Next

      'If No Work Items Checked Then Check The First "All" Row - We Dont Want Zero Work Items To Be Allowed
      If Me.CheckedCount = 0 Then
        ' When nothing got checked, the first row is checked so the selection is never empty.
        Me.SetCheckState(0, CheckState.Checked)
      End If
    End If

    'Force A Text Update
    'NOTE: We Need To Call This Explicitly Here As The ComboBox Doesnt Raise The Event..
    OnRowStateChanged(Nothing)

  End Sub

End Class

''' <summary>
''' Picker over every KnownColor value, drawing a colour swatch beside each name in the list and in
''' the edit area.
''' </summary>
Public Class ItColorCombo

  ''' <summary>
  ''' Serves as both layout and paint provider for the single colour column: the layout reserves a
  ''' square and the painter fills it.
  ''' </summary>
  Private Class ColorsColumnProvider
    Inherits ListColumnLayoutProviderBase
    Implements IListColumnPaintProvider

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Starts from the default layout, then carves a square swatch from the left of the content
    ''' area.
    ''' </summary>
    Public Overrides Sub SetItemLayout(itemLayout As ListItemLayout)
      itemLayout.SetDefaultLayout()

      'Insert The Widgets Here
      Dim rContent As Rectangle = itemLayout.ContentRectangle
      ' Example: a content height of 14 gives a 14 by 14 swatch at x 5. The text area then moves
      ' right by 20 and shrinks by 20.
      rContent.Width = rContent.Height
      rContent.X = 5
      itemLayout.CustomRectangle1 = rContent

      rContent = itemLayout.ContentRectangle
      rContent.X += rContent.Height + 6
      rContent.Width -= rContent.Height + 6
      itemLayout.ContentRectangle = rContent

    End Sub

    Public Sub DrawGroupHeader(e As DrawListGroupHeaderEventArgs) Implements IListColumnPaintProvider.DrawGroupHeader
    End Sub

    Public Sub DrawHeader(e As DrawListHeaderEventArgs) Implements IListColumnPaintProvider.DrawHeader
    End Sub

    ''' <summary>
    ''' Lets the default drawing render the row and name first, then paints the swatch over the
    ''' reserved square and marks the item handled.
    ''' </summary>
    Public Sub DrawItem(e As DrawListItemEventArgs) Implements IListColumnPaintProvider.DrawItem
      e.Draw()

      ' The underlying item is a KnownColor because Fill binds the enum's values.
      Dim aKnownColor As KnownColor = e.UnderlyingItem

      'Draw Our "Widgets" - Just A Simple Filled Rectangle
      Dim rTemp As Rectangle = e.Layout.CustomRectangle1

      ' Width and height less one keep the one-pixel outline inside the rectangle. The fill is
      ' then inset one pixel so it sits inside the outline.
      e.Graphics.DrawRectangle(Pens.Black, rTemp.Left, rTemp.Top, rTemp.Width - 1, rTemp.Height - 1)
      rTemp.Inflate(-1, -1)
      ' The brush comes from the paint manager's cache, so it is not disposed here.
      Dim br As Brush = e.PaintManager.SolidBrushFromCache(Color.FromKnownColor(aKnownColor))
      e.Graphics.FillRectangle(br, rTemp)
      e.Handled = True

    End Sub
  End Class

  Public Sub New()
    'This call is required by the Component Designer.
    InitializeComponent()
  End Sub

  Private m_FocusColor As Color
  <CategoryAttribute("ItcColorCombo Properties"), DescriptionAttribute("The Background Color When The Control Has The Focus")> _
  Public Property FocusColor() As Color
    Get
      Return m_FocusColor
    End Get
    Set(ByVal NewValue As Color)
      m_FocusColor = NewValue
    End Set
  End Property

  Private m_NormalColor As Color
  <CategoryAttribute("ItcColorCombo Properties"), DescriptionAttribute("The Normal Background Color When The Control Doesnt Have The Focus")> _
  Public Property NormalColor() As Color
    Get
      Return m_NormalColor
    End Get
    Set(ByVal NewValue As Color)
      m_NormalColor = NewValue
    End Set
  End Property

  ''' <summary>
  ''' Shown as the EditImage. Fill creates it, and the selection handler repaints it.
  ''' </summary>
  Private ColorBitmap As Bitmap

  Protected Overrides Sub OnEnter(ByVal e As EventArgs)
    MyBase.OnEnter(e)
    If Common.FOCUSCOLOR = Nothing Then
      Me.BackColor = FocusColor
    Else
      Me.BackColor = Common.FOCUSCOLOR
    End If
  End Sub

  Protected Overrides Sub OnLeave(ByVal e As EventArgs)
    MyBase.OnLeave(e)
    Me.BackColor = Me.NormalColor
  End Sub

  ''' <summary>
  ''' On each selection change, repaints the edit-area swatch into ColorBitmap. The brush and
  ''' graphics are disposed in Finally on every path, including the early exit.
  ''' </summary>
  Private Sub itcColors_RowStateChanged(ByVal sender As Object, ByVal e As Itp.WinForms.ListControls.ListRowStateChangedEventArgs) Handles Me.RowStateChanged
    If e.SelectedIndexChanged Then
      Dim g As Graphics = Nothing
      Dim sb As Brush = Nothing

      Try

        g = Graphics.FromImage(ColorBitmap)
        ' With no selection the swatch is cleared to transparent. Exit Try still runs Finally and
        ' the Invalidate below.
        If Me.SelectedIndex = -1 Then
          g.Clear(Color.Transparent)
          Exit Try
        End If

        ' Example: with Height 21 the bitmap is 16 by 16, the outline is 12 by 12 at (1,2), and
        ' the fill is 11 by 11 at (2,3), so both fit inside it.
        sb = New System.Drawing.SolidBrush(Drawing.Color.FromKnownColor(CType(Me.GetSelectedItem(0), Drawing.KnownColor)))
        g.DrawRectangle(Drawing.Pens.Black, 1, 2, Me.Height - 9, Me.Height - 9)
        g.FillRectangle(sb, 2, 3, Me.Height - 10, Me.Height - 10)

      Finally

        If sb IsNot Nothing Then
          sb.Dispose()
        End If

        If g IsNot Nothing Then
          g.Dispose()
        End If

      End Try

      ' Invalidate makes the edit area redraw with the updated bitmap.
      Me.Invalidate()

    End If
  End Sub

  ''' <summary>
  ''' Binds every KnownColor value, optionally removes Transparent, installs the swatch column
  ''' provider and sets up the edit bitmap. Any failure is reported in a message box that carries
  ''' the control name.
  ''' </summary>
  Public Sub Fill(ByVal includeTransparent As Boolean)
    Try
      Me.SuspendLayout()

      'SimpleIListBinding
      Me.SimpleIListBinding = True

      'Assign The DataSource
      Me.DataSource = [Enum].GetValues(GetType(KnownColor))

      'Make Unbound
      Me.MakeUnbound()

      ' The row is located by the colour's name in column 0. A missing row is left alone.
      If Not includeTransparent Then
        Dim index As Integer = Me.Find(0, Color.Transparent.Name, CompareMethod.EqualTo, False)
        If index <> -1 Then
          Me.RemoveRowsAt(index, 1)
        End If
      End If

      ' The same provider instance does both layout and painting, so the reserved square and the
      ' painted swatch stay aligned.
      Dim col As ListColumn = Me(0)
      Dim cp As New ColorsColumnProvider
      col.CustomLayoutProvider = cp
      col.CustomPaintProvider = cp
      col.ItemAlignment = StringAlignment.Near
      col.ItemLineAlignment = StringAlignment.Center
      col.HeaderAlignment = StringAlignment.Near
      col.HeaderSortUIText = True
      col.HeaderText = Common.TXTColorName

      'Set CueText
      Me.CueText = Common.TXTSelectColor

      'Set Bitmap
      If ColorBitmap IsNot Nothing Then ColorBitmap.Dispose()
      ' Each Fill disposes the previous bitmap and sizes the new one to the current control
      ' height, five pixels smaller.
      ColorBitmap = New Bitmap(Me.Height - 5, Me.Height - 5)

      'Set Sensible Defaults
      Me.AutoFindMethod = ListAutoFindMethod.StartsWith
      Me.CueTextForeColor = SystemColors.Highlight
      Me.ColumnHeaders = True
      Me.CustomPainting = True
      Me.LimitToList = True
      Me.DropDownStyle = ComboBoxStyle.DropDownList
      Me.UseCompatibleTextRendering = False
      Me.HeaderHeight = 21
      Me.ListRows = 16
      ' Row height follows the control height, so the list swatches match the one in the edit
      ' area.
      Me.PreferredRowHeight = Me.Height - 4
      Me.FocusRectangle = False
      Me.EditImage = ColorBitmap
      ' Sorts by colour name, then selects the first row.
      Me.Sort(0, True, True)
      Me.CurrentRow = 0

      Me.ResumeLayout()

    Catch ex As Exception
      MsgBox(Me.Name & vbCr & vbCr & ex.ToString, MsgBoxStyle.Critical, Common.OEMNAME)
    End Try
  End Sub

End Class

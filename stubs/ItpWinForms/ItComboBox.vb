' Stand-in for the Itp.WinForms list-control library: the multi-column drop-down that
' IXRORIO.LorraNix fills and derives its combos from (itCombo is the same control under the name its
' designers use). Only the members that IXRORIO.LorraNix calls are here.
Imports System.ComponentModel

Namespace ListControls

    ''' <summary>
    ''' An edit area showing the selected row's EditCol text (or Text), with a drop-down list of the
    ''' columns: a header row when ColumnHeaders, check boxes when CheckedList, and each column's
    ''' layout and paint providers when CustomPainting.
    ''' </summary>
    Public Class ItComboBox
        Inherits ListControlBase

        Private ReadOnly DropDown As New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .StartPosition = FormStartPosition.Manual, .TopMost = True}
        Private ReadOnly ListPanel As New DropDownPanel(Me)
        Private ReadOnly Painter As New Drawing.PaintManager
        Private m_DropDownWidth As Integer

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
            BackColor = SystemColors.Window
            ListPanel.Dock = DockStyle.Fill
            DropDown.Controls.Add(ListPanel)
            ' The list closes when the user clicks away from it.
            AddHandler DropDown.Deactivate, Sub() DropDown.Hide()
        End Sub

        Protected Overrides ReadOnly Property DefaultSize As Size
            Get
                Return New Size(121, 21)
            End Get
        End Property

        Public Property DropDownStyle As ComboBoxStyle = ComboBoxStyle.DropDown
        Public Property BorderStyle As BorderStyle = BorderStyle.Fixed3D
        Public Property CustomPainting As Boolean
        Public Property ColumnHeaders As Boolean
        Public Property HeaderHeight As Integer = 20
        Public Property PreferredRowHeight As Integer = 17
        Public Property ListRows As Integer = 8
        Public Property FocusRectangle As Boolean = True
        Public Property UseCompatibleTextRendering As Boolean
        Public Property AutoSizeColumns As Boolean
        Public Property DropDownAutoResizeMethod As ListDropDownAutoResizeMethod
        Public Property ScrollOnSort As Boolean
        Public Property LimitToList As Boolean
        Public Property CueText As String = ""
        Public Property CueTextForeColor As Color = SystemColors.GrayText
        Public Property AutoFindMethod As ListAutoFindMethod
        Public Property EditImage As Image

        ''' <summary>
        ''' The list's width; it is never narrower than the control, and with an auto-resize method
        ''' it widens to the columns.
        ''' </summary>
        Public Property DropDownWidth As Integer
            Get
                Return Math.Max(m_DropDownWidth, Width)
            End Get
            Set(ByVal value As Integer)
                m_DropDownWidth = value
            End Set
        End Property

        <Browsable(False)>
        Public Property DroppedDown As Boolean
            Get
                Return DropDown.Visible
            End Get
            Set(ByVal value As Boolean)
                If value = DropDown.Visible Then Return
                If Not value Then
                    DropDown.Hide()
                    Invalidate()
                    Return
                End If
                Dim ListWidth As Integer = DropDownWidth
                If DropDownAutoResizeMethod <> ListDropDownAutoResizeMethod.None Then ListWidth = Math.Max(ListWidth, Columns.Sum(Function(c) c.Width) + SystemInformation.VerticalScrollBarWidth + 2)
                DropDown.Bounds = New Rectangle(PointToScreen(New Point(0, Height)), New Size(ListWidth, If(ColumnHeaders, HeaderHeight, 0) + Math.Max(1, Math.Min(Rows, ListRows)) * PreferredRowHeight + 2))
                ListPanel.ShowRow(CurrentRow)
                DropDown.Show(FindForm())
                Invalidate()
            End Set
        End Property

        Protected Overridable Sub OnDrawComboEdit(ByVal e As DrawComboEditEventArgs)
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            g.Clear(BackColor)
            If BorderStyle = BorderStyle.Fixed3D Then
                ControlPaint.DrawBorder3D(g, ClientRectangle, Border3DStyle.Sunken)
            ElseIf BorderStyle = BorderStyle.FixedSingle Then
                ControlPaint.DrawBorder(g, ClientRectangle, SystemColors.WindowFrame, ButtonBorderStyle.Solid)
            End If
            Dim ButtonWidth As Integer = SystemInformation.VerticalScrollBarWidth
            ControlPaint.DrawComboButton(g, New Rectangle(Width - ButtonWidth - 2, 2, ButtonWidth, Height - 4), If(DroppedDown, ButtonState.Pushed, ButtonState.Normal))
            Dim TextArea As New Rectangle(3, 2, Width - ButtonWidth - 7, Height - 4)
            If EditImage IsNot Nothing Then
                g.DrawImage(EditImage, TextArea.X, TextArea.Y + (TextArea.Height - EditImage.Height) \ 2)
                TextArea.X += EditImage.Width + 2
                TextArea.Width -= EditImage.Width + 2
            End If
            Dim Args As New DrawComboEditEventArgs(g, If(Text = "", Nothing, Text))
            OnDrawComboEdit(Args)
            Dim Format As New StringFormat With {.LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
            If String.IsNullOrEmpty(Args.Text) Then
                g.DrawString(CueText, Font, Painter.SolidBrushFromCache(CueTextForeColor), TextArea, Format)
            Else
                g.DrawString(Args.Text, Font, Painter.SolidBrushFromCache(ForeColor), TextArea, Format)
            End If
            If FocusRectangle AndAlso Focused Then ControlPaint.DrawFocusRectangle(g, TextArea)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            DroppedDown = Not DroppedDown
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Return keyData = Keys.Up OrElse keyData = Keys.Down OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            Select Case e.KeyCode
                Case Keys.F4
                    DroppedDown = Not DroppedDown
                Case Keys.Down
                    If SelectedIndex < Rows - 1 Then SelectRow(SelectedIndex + 1, ListUserAction.KeyDown)
                Case Keys.Up
                    If SelectedIndex > 0 Then SelectRow(SelectedIndex - 1, ListUserAction.KeyDown)
            End Select
        End Sub

        ''' <summary>
        ''' With AutoFindMethod StartsWith, a key selects the next row whose EditCol text starts with
        ''' it, wrapping to the top.
        ''' </summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If AutoFindMethod <> ListAutoFindMethod.StartsWith OrElse Char.IsControl(e.KeyChar) Then Return
            For i As Integer = 1 To Rows
                Dim Row As Integer = (SelectedIndex + i) Mod Rows
                If Columns(EditCol).CellText(Row, Data.ExportOptions.DisplayText).StartsWith(e.KeyChar.ToString, StringComparison.OrdinalIgnoreCase) Then
                    SelectRow(Row, ListUserAction.KeyPress)
                    Exit For
                End If
            Next
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            MyBase.OnGotFocus(e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            MyBase.OnLostFocus(e)
            Invalidate()
        End Sub

        ''' <summary>
        ''' Draws the list from row topRow: the header row, then each row's check box and cells.
        ''' </summary>
        Friend Sub DrawList(ByVal g As Graphics, ByVal area As Rectangle, ByVal topRow As Integer)
            g.Clear(SystemColors.Window)
            Dim Y As Integer = area.Top
            If ColumnHeaders Then
                Dim X As Integer = area.Left
                For Each Column As KeyValuePair(Of ListColumn, Integer) In VisibleColumns(area)
                    Dim Cell As New Rectangle(X, Y, Column.Value, HeaderHeight)
                    Dim e As New DrawListHeaderEventArgs(g, Cell)
                    If CustomPainting AndAlso Column.Key.CustomPaintProvider IsNot Nothing Then Column.Key.CustomPaintProvider.DrawHeader(e)
                    If Not e.Handled Then
                        ControlPaint.DrawButton(g, Cell, ButtonState.Flat)
                        g.DrawString(Column.Key.HeaderText, Font, SystemBrushes.ControlText, Rectangle.Inflate(Cell, -3, 0), New StringFormat With {.Alignment = Column.Key.HeaderAlignment, .LineAlignment = StringAlignment.Center, .FormatFlags = StringFormatFlags.NoWrap})
                    End If
                    X += Column.Value
                Next
                Y += HeaderHeight
            End If
            For Row As Integer = topRow To Rows - 1
                If Y >= area.Bottom Then Exit For
                Dim RowBounds As New Rectangle(area.Left, Y, area.Width, PreferredRowHeight)
                Dim Selected As Boolean = (Row = SelectedIndex)
                If Selected Then g.FillRectangle(SystemBrushes.Highlight, RowBounds)
                Dim X As Integer = area.Left
                For Each Column As KeyValuePair(Of ListColumn, Integer) In VisibleColumns(area)
                    Dim Cell As New Rectangle(X, Y, Column.Value, PreferredRowHeight)
                    If CheckedList AndAlso Column.Key Is Columns(CheckedListCol) Then
                        ControlPaint.DrawCheckBox(g, CheckBoxBounds(Cell), If(IsChecked(Row), ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat)
                        Cell = New Rectangle(Cell.X + Cell.Height, Cell.Y, Cell.Width - Cell.Height, Cell.Height)
                    End If
                    DrawCell(g, Column.Key, Row, Cell, If(Selected, SystemColors.HighlightText, SystemColors.WindowText))
                    X += Column.Value
                Next
                Y += PreferredRowHeight
            Next
        End Sub

        Private Sub DrawCell(ByVal g As Graphics, ByVal column As ListColumn, ByVal row As Integer, ByVal cell As Rectangle, ByVal color As Color)
            Dim Layout As New ListItemLayout(cell)
            If CustomPainting AndAlso column.CustomLayoutProvider IsNot Nothing Then column.CustomLayoutProvider.SetItemLayout(Layout)
            Dim Format As New StringFormat With {.Alignment = column.ItemAlignment, .LineAlignment = column.ItemLineAlignment, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
            Dim e As New DrawListItemEventArgs(g, Layout, UnderlyingItem(row), Painter, column.CellText(row, Data.ExportOptions.DisplayText), Font, color, Format)
            If CustomPainting AndAlso column.CustomPaintProvider IsNot Nothing Then column.CustomPaintProvider.DrawItem(e)
            If Not e.Handled Then e.Draw()
        End Sub

        ''' <summary>
        ''' The columns that are shown (Width above 0) with the width each is drawn at: the last one
        ''' takes what is left of the list's width.
        ''' </summary>
        Private Function VisibleColumns(ByVal area As Rectangle) As List(Of KeyValuePair(Of ListColumn, Integer))
            Dim Shown As List(Of KeyValuePair(Of ListColumn, Integer)) = Columns.Where(Function(c) c.Width > 0).Select(Function(c) New KeyValuePair(Of ListColumn, Integer)(c, c.Width)).ToList
            If Shown.Count > 0 Then
                Dim Rest As Integer = area.Width - Shown.Sum(Function(c) c.Value) + Shown.Last.Value
                If Rest > Shown.Last.Value Then Shown(Shown.Count - 1) = New KeyValuePair(Of ListColumn, Integer)(Shown.Last.Key, Rest)
            End If
            Return Shown
        End Function

        Private Shared Function CheckBoxBounds(ByVal cell As Rectangle) As Rectangle
            Dim Side As Integer = Math.Min(13, cell.Height - 2)
            Return New Rectangle(cell.X + (cell.Height - Side) \ 2, cell.Y + (cell.Height - Side) \ 2, Side, Side)
        End Function

        ''' <summary>
        ''' A click in the list at a point: on a check box it asks to toggle that row's check,
        ''' elsewhere on a row it selects the row and closes the list (a checked list stays open).
        ''' </summary>
        Friend Sub ListClick(ByVal area As Rectangle, ByVal topRow As Integer, ByVal location As Point)
            Dim Y As Integer = location.Y - area.Top - If(ColumnHeaders, HeaderHeight, 0)
            If Y < 0 Then
                SetHitTest(ListElement.Header, -1)
                Return
            End If
            Dim Row As Integer = topRow + Y \ PreferredRowHeight
            If Row >= Rows Then
                SetHitTest(ListElement.None, -1)
                Return
            End If
            Dim OnCheckBox As Boolean = False
            If CheckedList Then
                Dim X As Integer = area.Left
                For Each Column As KeyValuePair(Of ListColumn, Integer) In VisibleColumns(area)
                    If Column.Key Is Columns(CheckedListCol) Then
                        OnCheckBox = location.X >= X AndAlso location.X < X + PreferredRowHeight
                    End If
                    X += Column.Value
                Next
            End If
            SetHitTest(If(OnCheckBox, ListElement.CheckBox, ListElement.Item), Row)
            Dim Moved As Boolean = SelectRow(Row, ListUserAction.MouseClick)
            If OnCheckBox Then
                UserToggleCheck(Row)
            ElseIf Moved AndAlso Not CheckedList Then
                DroppedDown = False
            End If
            ListPanel.Invalidate()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then DropDown.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

    ''' <summary>
    ''' The same control as ItComboBox, under the name its designers derive from.
    ''' </summary>
    Public Class itCombo
        Inherits ItComboBox
    End Class

    ''' <summary>
    ''' The list shown when an ItComboBox drops down, with a scroll bar when it has more rows than
    ''' ListRows.
    ''' </summary>
    Friend Class DropDownPanel
        Inherits Control

        Private ReadOnly Owner As ItComboBox
        Private ReadOnly ScrollBar As New VScrollBar With {.Dock = DockStyle.Right, .Visible = False}

        Public Sub New(ByVal owner As ItComboBox)
            Me.Owner = owner
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            Controls.Add(ScrollBar)
            AddHandler ScrollBar.ValueChanged, Sub() Invalidate()
        End Sub

        Private ReadOnly Property ListArea As Rectangle
            Get
                Return New Rectangle(1, 1, Width - 2 - If(ScrollBar.Visible, ScrollBar.Width, 0), Height - 2)
            End Get
        End Property

        ''' <summary>
        ''' Sets up the scroll bar for the owner's rows and scrolls so that row shows.
        ''' </summary>
        Public Sub ShowRow(ByVal row As Integer)
            ScrollBar.Visible = Owner.Rows > Owner.ListRows
            ScrollBar.Maximum = Math.Max(0, Owner.Rows - 1)
            ScrollBar.LargeChange = Math.Max(1, Owner.ListRows)
            ScrollBar.Value = Math.Max(0, Math.Min(row, Owner.Rows - Owner.ListRows))
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Owner.DrawList(e.Graphics, ListArea, ScrollBar.Value)
            ControlPaint.DrawBorder(e.Graphics, ClientRectangle, SystemColors.WindowFrame, ButtonBorderStyle.Solid)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            If e.Button = MouseButtons.Left Then Owner.ListClick(ListArea, ScrollBar.Value, e.Location)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If ScrollBar.Visible Then ScrollBar.Value = Math.Max(0, Math.Min(ScrollBar.Value - Math.Sign(e.Delta) * 3, ScrollBar.Maximum - ScrollBar.LargeChange + 1))
        End Sub
    End Class

End Namespace

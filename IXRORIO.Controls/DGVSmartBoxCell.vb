' Lets a DataGridView edit cells with a SmartPicker or a SmartBox. DGVSmartBoxColumn builds its
' cells from a DGVSmartBoxCell template. When such a cell enters edit mode, the grid creates the
' editor type named by EditType, and InitializeEditingControl configures it from the column's Tag
' and copies the cell value in as text. While editing, each editor marks the current cell dirty on
' change and hands its value back through GetEditingControlFormattedValue. The picker editor also
' writes straight into the grid cell at the current column and its stored row whenever
' EditingControlValueChanged is set, using DBNull for an unchecked picker.
Imports System
Imports System.Windows.Forms
Imports System.Drawing

''' <summary>
''' Editing control that a DataGridView hosts for DGVSmartPickerColumn cells. Values pass as strings
''' in CustomFormat, and an unchecked picker means DBNull.
''' </summary>
Friend Class DGVSmartPickerEditingControl
    Inherits SmartPicker
    Implements IDataGridViewEditingControl

#Region "Class Level Declarations"

    ''' <summary>
    ''' Assigned by the grid through EditingControlDataGridView and used to write values back into
    ''' cells.
    ''' </summary>
    Private dataGridViewControl As DataGridView
    ''' <summary>
    ''' Raised by OnValueChanged; the grid reads and resets it through EditingControlValueChanged.
    ''' </summary>
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

#End Region

    Public Sub New()
        MyBase.New()
        Me.Format = DateTimePickerFormat.Custom
    End Sub

    Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' Returns the formatted date even while unchecked; GetEditingControlFormattedValue, by
            ' contrast, returns DBNull in that case.
            Return Strings.Format(Me.Value, Me.CustomFormat)
        End Get
        Set(ByVal value As Object)
            ' Only date-parsable input changes Value; anything else, DBNull included, leaves the
            ' picker as it is, and parse failures are swallowed.
            Try
                If IsDate(value) Then
                    Me.Value = Date.Parse(CType(value, String))
                End If
            Catch
                'Do nothing
            End Try
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        If Me.Checked Then
            Return Strings.Format(Me.Value, Me.CustomFormat)
        Else
            Return DBNull.Value
        End If
    End Function

    ''' <summary>
    ''' Only the font and the drop-down calendar colors follow the cell style.
    ''' </summary>
    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Me.Font = dataGridViewCellStyle.Font
        Me.CalendarForeColor = dataGridViewCellStyle.ForeColor
        Me.CalendarMonthBackground = dataGridViewCellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal value As Integer)
            rowIndexNum = value
        End Set
    End Property

    Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Let the DateTimePicker handle the keys listed.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Up, Keys.Down, Keys.Right, _
                Keys.Home, Keys.End, Keys.PageDown, Keys.PageUp
                Return True
            Case Else
                ' Other keys stay with the picker unless the grid wants them.
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        ' Mono's grid focuses only its own TextBox editor.
        If Common.OnMono Then Focus()
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' The editor keeps its position when the value changes.
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal value As DataGridView)
            dataGridViewControl = value
        End Set
    End Property

    Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(ByVal value As Boolean)
            ' Writes into the grid cell at the current column and this editor's row before storing
            ' the flag, so the cell gets the formatted string or DBNull whichever way the flag is
            ' set.
            Dim index As Integer = Me.dataGridViewControl.CurrentCellAddress.X
            If Me.Checked Then
                dataGridViewControl(index, rowIndexNum).Value = Me.EditingControlFormattedValue
            Else
                ' Setting DBNull here leaves the picker's Value unchanged, because the
                ' formatted-value setter ignores anything that is not a date.
                Me.EditingControlFormattedValue = DBNull.Value
                dataGridViewControl(index, rowIndexNum).Value = DBNull.Value
            End If
            valueIsChanged = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            ' The editing panel shows the picker's own cursor.
            Return MyBase.Cursor
        End Get
    End Property

    Protected Overrides Sub OnValueChanged(ByVal eventargs As EventArgs)
        ' Notify the DataGridView that the contents of the cell have changed.
        valueIsChanged = True
        EditingControlDataGridView.NotifyCurrentCellDirty(True)
        MyBase.OnValueChanged(eventargs)
    End Sub

End Class

#Region "Column Cell"

Public Class DGVSmartBoxColumn
    Inherits DataGridViewColumn

    Public Sub New()
        ' The cell passed here is the template from which every new cell in this column is cloned.
        MyBase.New(New DGVSmartBoxCell)
    End Sub

    Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(ByVal value As DataGridViewCell)
            'Ensure that the cell used for the template is a DGVSmartBoxCell.
            If value IsNot Nothing AndAlso _
                Not value.[GetType]().IsAssignableFrom(GetType(DGVSmartBoxCell)) Then
                Throw New InvalidCastException("Must be a DGVSmartBoxCell")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property

End Class

#End Region

''' <summary>
''' Text cell whose editor is a SmartBox set up from the SmartBoxStructure in the column's Tag.
''' </summary>
Public Class DGVSmartBoxCell
    Inherits DataGridViewTextBoxCell

    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)
        ' The base text-cell setup runs only when Common.MonoEditingControl returns False for this
        ' grid.
        If Not Common.MonoEditingControl(DataGridView) Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)

        ' The cast holds because EditType makes the grid host a DGVSmartBoxEditingControl.
        Dim Ctl As DGVSmartBoxEditingControl = CType(DataGridView.EditingControl, DGVSmartBoxEditingControl)
        ' Settings come from the column Tag, set from SmartGrid.Setup entry 4.
        If TypeOf OwningColumn.Tag Is SmartBoxStructure Then
            Ctl.Setup(CType(OwningColumn.Tag, SmartBoxStructure))
        End If
        ' Null and DBNull cells open with the empty default text.
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Ctl.Text = CStr(DefaultNewRowValue)
        Else
            Ctl.Text = CStr(Value)
        End If
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            ' The grid creates, or reuses, an editor of this type for the cell.
            Return GetType(DGVSmartBoxEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            ' Cell values are strings, matching the text the editor hands back.
            Return GetType(String)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            Return ""
        End Get
    End Property

End Class

''' <summary>
''' The SmartBox that a DataGridView hosts while a DGVSmartBoxCell is edited. Its text goes back to
''' the cell.
''' </summary>
Friend Class DGVSmartBoxEditingControl
    Inherits SmartBox
    Implements IDataGridViewEditingControl

    Private dataGridViewControl As DataGridView
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

    Public Property EditingControlFormattedValue() As Object Implements IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            ' The text goes back as it is, with no conversion to another type.
            Return Me.Text
        End Get
        Set(ByVal value As Object)
            Me.Text = CStr(value)
        End Set
    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As DataGridViewDataErrorContexts) As Object Implements IDataGridViewEditingControl.GetEditingControlFormattedValue
        Return Me.Text
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As DataGridViewCellStyle) Implements IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        ' Only the font follows the cell style.
        Me.Font = dataGridViewCellStyle.Font
    End Sub

    Public Property EditingControlRowIndex() As Integer Implements IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal value As Integer)
            rowIndexNum = value
        End Set
    End Property

    Public Function EditingControlWantsInputKey(ByVal key As Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Caret keys stay in the box. Other keys go to the grid only when the grid asks for them.
        Select Case key And Keys.KeyCode
            Case Keys.Left, Keys.Right, Keys.Home, Keys.End
                Return True
            Case Else
                Return Not dataGridViewWantsInputKey
        End Select
    End Function

    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit
        ' TextBox is the SmartBox's inner text box, so selection and focus go to it rather than to
        ' the outer control.
        If selectAll Then TextBox.SelectAll()
        If Common.OnMono Then TextBox.Focus()
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView() As DataGridView Implements IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal value As DataGridView)
            dataGridViewControl = value
        End Set
    End Property

    Public Property EditingControlValueChanged() As Boolean Implements IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(ByVal value As Boolean)
            ' Only stores the flag; unlike the picker editor, it does not write into the grid
            ' cell.
            valueIsChanged = value
        End Set
    End Property

    Public ReadOnly Property EditingPanelCursor() As Cursor Implements IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    ''' <summary>
    ''' Typing changes the inner TextBox, so its changes mark the cell dirty for the grid to commit.
    ''' </summary>
    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBox.TextChanged
        valueIsChanged = True
        ' The check skips the notification while no grid is assigned.
        If dataGridViewControl IsNot Nothing Then dataGridViewControl.NotifyCurrentCellDirty(True)
    End Sub

End Class

' Hosts a SmartComboBox as the in-place editor of a DataGridView column. The column accepts only
' DGVSmartComboBoxCell templates, and each cell names DGVSmartComboBoxEditingControl as its
' editor. When editing starts, the cell configures the editor from a SmartComboBoxStructure kept
' in the column's Tag and loads the cell's text into it. While editing, each text change marks the
' grid's current cell dirty. When the grid asks for the formatted value, the control writes its
' text straight into the grid, and for known-colour lists it recolours the cell.
Option Explicit On
Option Strict On

Imports IXRORIO.Controls.Enums

Public Class DGVSmartComboBoxColumn
    Inherits DataGridViewColumn

    Public Sub New()
        ' The base column is given a fresh DGVSmartComboBoxCell, so new rows get the smart editor
        ' without any template being set.
        MyBase.New(New DGVSmartComboBoxCell)
    End Sub

    Public Overrides Property CellTemplate() As DataGridViewCell
        Get
            Return MyBase.CellTemplate
        End Get
        Set(ByVal value As DataGridViewCell)
            'Ensure That The Cell Used For The Template Is A DGVSmartComboBoxCell
            If (value IsNot Nothing) AndAlso Not GetType(DGVSmartComboBoxCell).IsAssignableFrom(value.GetType()) Then
                ' Subclasses of DGVSmartComboBoxCell pass this check, and Nothing is handed on to
                ' the base without a type check.
                Throw New InvalidCastException("Must be a DGVSmartComboBoxCell")
            End If
            MyBase.CellTemplate = value
        End Set
    End Property

End Class

''' <summary>
''' Text cell that stores a string and is edited through DGVSmartComboBoxEditingControl.
''' </summary>
Public Class DGVSmartComboBoxCell
    Inherits DataGridViewTextBoxCell

    Public Sub New()
    End Sub

    ' Override The InitializeEditingControl Method So That The Column Setup Can Be
    ' Passed To The Editing Control's Setup Method.
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, ByVal initialFormattedValue As Object, ByVal dataGridViewCellStyle As DataGridViewCellStyle)

        ' The base initialization is skipped when Common.MonoEditingControl reports true for this
        ' grid; the setup below runs in either case.
        If Not Common.MonoEditingControl(DataGridView) Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)
        With DataGridView
            Dim Ctl As DGVSmartComboBoxEditingControl = CType(.EditingControl, DGVSmartComboBoxEditingControl)
            ' The editor is set up only when the current column's Tag holds a
            ' SmartComboBoxStructure; otherwise it keeps whatever setup and text it already had.
            If TypeOf (.Columns(.CurrentCellAddress.X).Tag) Is SmartComboBoxStructure Then
                Dim ControlStruct As SmartComboBoxStructure = CType(.Columns(.CurrentCellAddress.X).Tag, SmartComboBoxStructure)
                ' The width is read from the column each time editing begins, so resizing the
                ' column takes effect on the next edit.
                ControlStruct.ControlWidth = .Columns(.CurrentCellAddress.X).Width
                Ctl.Setup(ControlStruct)
                ' An empty or null cell starts with DefaultNewRowValue, which is an empty string.
                If (Value Is Nothing) OrElse IsDBNull(Value) Then
                    Ctl.Text = CStr(DefaultNewRowValue)
                Else
                    Ctl.Text = CStr(Value)
                End If
            End If
        End With
    End Sub

    Public Overrides ReadOnly Property EditType() As Type
        Get
            ' Return The Type Of The Editing Contol That DGVSmartComboBoxCell Uses.
            Return GetType(DGVSmartComboBoxEditingControl)
        End Get
    End Property

    Public Overrides ReadOnly Property ValueType() As Type
        Get
            ' Return The Type Of The Value That DGVSmartComboBoxCell Contains.
            Return GetType(String)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultNewRowValue() As Object
        Get
            ' Use An Empty String As The Default Value When A New Row Is Created.
            Return ""
        End Get
    End Property
End Class

Class DGVSmartComboBoxEditingControl
    Inherits SmartComboBox
    Implements IDataGridViewEditingControl

    ''' <summary>
    ''' Grid hosting this editor, assigned through EditingControlDataGridView; the cell writes and
    ''' dirty notices below go through it.
    ''' </summary>
    Dim DataGridViewControl As DataGridView
    ''' <summary>
    ''' Set on every text change and reported through EditingControlValueChanged, where the grid can
    ''' also reset it.
    ''' </summary>
    Dim ValueIsChanged As Boolean = False
    Dim RowIndexNum As Integer

    Public Property EditingControlFormattedValue() As Object Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlFormattedValue

        Get
            Return Text.ToString
        End Get

        Set(ByVal value As Object)
            ' A Nothing value makes ToString throw; the exception is caught and the editor shows
            ' empty text instead.
            Try
                Text = value.ToString
            Catch
                Text = ""
            End Try
        End Set

    End Property

    Public Function GetEditingControlFormattedValue(ByVal context As System.Windows.Forms.DataGridViewDataErrorContexts) As Object Implements System.Windows.Forms.IDataGridViewEditingControl.GetEditingControlFormattedValue
        With DataGridViewControl
            ' The cell in the current column at the assigned row is written directly, rather than
            ' leaving the store to the grid.
            .Item(.CurrentCellAddress.X, RowIndexNum).Value = Text
            ' With more than one list column, the selected value goes into the grid column
            ' immediately to the left of the edited one, so the grid layout must put that column
            ' there.
            If (Columns.Count > 1) Then .Item(.CurrentCellAddress.X - 1, RowIndexNum).Value = SelectedValue
            ' For known-colour lists the cell is painted in the chosen colour, or white when
            ' nothing is chosen.
            If (SpecialFill = FillWith.KnownColors) Then
                If Text = "" Then
                    .CurrentCell.Style.BackColor = Color.White
                Else
                    .CurrentCell.Style.BackColor = Color.FromName(Text)
                End If
                ' GetBrightness runs from 0 to 1. Navy (0,0,128) gives about 0.25, so it gets
                ' white text against any limit above that, while white at 1.0 gets black.
                If .CurrentCell.Style.BackColor.GetBrightness < BrightnessLimit Then
                    .CurrentCell.Style.ForeColor = Color.White
                Else
                    .CurrentCell.Style.ForeColor = Color.Black
                End If
            End If
        End With
        Return Text
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As System.Windows.Forms.DataGridViewCellStyle) Implements System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Font = dataGridViewCellStyle.Font
        ForeColor = dataGridViewCellStyle.ForeColor
        ' Font and colours follow the style the grid passes in, so the editor matches the cell it
        ' covers.
        BackColor = dataGridViewCellStyle.BackColor
    End Sub

    Public Property EditingControlRowIndex() As Integer Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return RowIndexNum
        End Get
        Set(ByVal value As Integer)
            RowIndexNum = value
        End Set
    End Property

    Public Function EditingControlWantsInputKey(ByVal key As System.Windows.Forms.Keys, ByVal dataGridViewWantsInputKey As Boolean) As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Every key is claimed, including arrows and paging keys, so the grid does not move the
        ' current cell on them while this editor is active.
        Return True
    End Function

    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean) Implements System.Windows.Forms.IDataGridViewEditingControl.PrepareEditingControlForEdit
        ' No Preparation Needs To Be Done.
    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            ' The editor keeps its position and size when its text changes.
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView() As System.Windows.Forms.DataGridView Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return DataGridViewControl
        End Get
        Set(ByVal value As System.Windows.Forms.DataGridView)
            DataGridViewControl = value
        End Set
    End Property

    Public Property EditingControlValueChanged() As Boolean Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return ValueIsChanged
        End Get
        Set(ByVal value As Boolean)
            ValueIsChanged = value
        End Set
    End Property

    ReadOnly Property EditingPanelCursor() As Cursor Implements System.Windows.Forms.IDataGridViewEditingControl.EditingPanelCursor
        Get
            Return MyBase.Cursor
        End Get
    End Property

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' The flag is set before the notice, so the grid sees a changed value when it reacts to
        ' the dirty cell and later commits the edit.
        ValueIsChanged = True
        EditingControlDataGridView.NotifyCurrentCellDirty(True)
        MyBase.OnTextChanged(e)
    End Sub

End Class

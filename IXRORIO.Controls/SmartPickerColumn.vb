' A DataGridView column whose cells hold Date values and edit through
' DGVSmartPickerEditingControl. When the grid begins an edit, the cell configures that editor from
' a SmartPickerStructure kept in the column's Tag and then shows the cell's current value. A
' DBNull from the editor bypasses the base parser, and new rows start at the current date and
' time.
Option Explicit On
Option Infer On
Option Strict Off

Imports System.Windows.Forms

Public Class DGVSmartPickerColumn : Inherits DataGridViewColumn

  Public Sub New()
    MyBase.New(New DGVSmartPickerCell())
  End Sub

  Public Overrides Property CellTemplate() As DataGridViewCell
    Get
      Return MyBase.CellTemplate
    End Get
    Set(ByVal value As DataGridViewCell)
      ' Nothing is allowed, and so is any cell type derived from DGVSmartPickerCell; any other
      ' cell type throws.
      If value IsNot Nothing AndAlso Not GetType(DGVSmartPickerCell).IsAssignableFrom(value.[GetType]()) Then
        Throw New InvalidCastException("Must be a DGVSmartPickerCell")
      End If
      MyBase.CellTemplate = value
    End Set
  End Property
End Class

Public Class DGVSmartPickerCell : Inherits DataGridViewTextBoxCell

  Public Sub New()
  End Sub

  Public Overrides Sub InitializeEditingControl(rowIndex As Integer, initialFormattedValue As Object, dataGridViewCellStyle As DataGridViewCellStyle)
    ' The base initialisation runs only when Common.MonoEditingControl returns False; the Setup
    ' and Display calls below run either way.
    If Not Common.MonoEditingControl(DataGridView) Then MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle)

    Dim richText = CType(DataGridView.EditingControl, DGVSmartPickerEditingControl)
    ' The column comes from the grid's current cell, and its Tag must hold a SmartPickerStructure
    ' or the CType cast fails.
    Dim vals As SmartPickerStructure = CType(DataGridView.Columns(DataGridView.CurrentCellAddress.X).Tag, SmartPickerStructure)
    ' Setup runs before Display, so the editor already has the column's settings when it shows the
    ' cell's value.
    richText.Setup(vals)
    richText.Display(Value)
  End Sub

  ''' <summary>
  ''' An unchecked picker gives DBNull, which commits as it is.
  ''' </summary>
  Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As System.ComponentModel.TypeConverter, valueTypeConverter As System.ComponentModel.TypeConverter) As Object
    If IsDBNull(formattedValue) Then Return DBNull.Value
    Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
  End Function

  Public Overrides ReadOnly Property EditType() As Type
    Get
      ' Return the type of the editing contol that DGVSmartPickerCell uses.
      Return GetType(DGVSmartPickerEditingControl)
    End Get
  End Property

  Public Overrides ReadOnly Property ValueType() As Type
    Get
      ' Return the type of the value that DGVSmartPickerCell contains.
      Return GetType(Date)
    End Get
  End Property

  Public Overrides ReadOnly Property DefaultNewRowValue() As Object
    Get
      ' Use the current date and time as the default value.
      Return DateTime.Now
    End Get
  End Property
End Class

' A DataGridView button column whose cells can be shown disabled. Each cell carries an Enabled
' flag; when it is false, the cell paints its own background, border, a disabled push button and
' gray text instead of the normal button. The column only installs this cell as its template, so
' its new cells carry the flag, and Clone copies it.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Public Class DGVDisableButtonColumn
    Inherits DataGridViewButtonColumn
    Public Sub New()
        ' New cells in the column are copied from this template, so they all support the Enabled
        ' flag.
        Me.CellTemplate = New DGVDisableButtonCell()
    End Sub
End Class

Public Class DGVDisableButtonCell
    Inherits DataGridViewButtonCell

    Private enabledValue As Boolean
    Public Property Enabled As Boolean
        Get
            Return enabledValue
        End Get
        Set(value As Boolean)
            enabledValue = value
        End Set
    End Property

    Public Sub New()
        ' Cells start enabled and paint exactly like the base button cell until the flag is
        ' cleared.
        Me.enabledValue = True
    End Sub

    Public Overrides Function Clone() As Object
        Dim dataGridViewCell As DGVDisableButtonCell = CType(MyBase.Clone(), DGVDisableButtonCell)
        ' The grid creates cells by cloning, so the flag is carried across to keep each copy's
        ' state.
        dataGridViewCell.Enabled = Me.Enabled
        Return dataGridViewCell
    End Function

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal elementState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        If Not Me.enabledValue Then
            ' Only the paint parts requested are drawn, matching the grid's partial repaints.
            If (paintParts And DataGridViewPaintParts.Background) = DataGridViewPaintParts.Background Then
                Dim cellBackground As New SolidBrush(cellStyle.BackColor)
                graphics.FillRectangle(cellBackground, cellBounds)
                cellBackground.Dispose()
            End If
            If (paintParts And DataGridViewPaintParts.Border) = DataGridViewPaintParts.Border Then
                Me.PaintBorder(graphics, clipBounds, cellBounds, cellStyle, advancedBorderStyle)
            End If

            ' The button fills the cell less the border widths, so it sits inside the drawn
            ' border.
            Dim buttonArea As Rectangle = cellBounds
            Dim buttonAdjustment As Rectangle = Me.BorderWidths(advancedBorderStyle)
            buttonArea.X += buttonAdjustment.X
            buttonArea.Y += buttonAdjustment.Y
            buttonArea.Height -= buttonAdjustment.Height
            buttonArea.Width -= buttonAdjustment.Width
            ButtonRenderer.DrawButton(graphics, buttonArea, VisualStyles.PushButtonState.Disabled)

            ' Text is drawn only when the formatted value is a string, in gray.
            If TypeOf Me.FormattedValue Is String Then
                TextRenderer.DrawText(graphics, CStr(Me.FormattedValue), Me.DataGridView.Font, buttonArea, SystemColors.GrayText)
            End If
        Else
            MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, elementState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)
        End If
    End Sub
End Class

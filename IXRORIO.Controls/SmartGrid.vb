Option Explicit On
Option Infer On
Option Strict Off
Imports System.Windows.Forms.DataGridViewContentAlignment
''' <summary>
''' SmartGrid: Inherits from DataGridView.  Adds integration of the Smart controls.
''' It also includes workarounds for known Microsoft issues with the DataGridView functionality.
''' </summary>
Public Class SmartGrid : Inherits DataGridView

  ''' <summary>
  ''' Entering a cell of an enabled grid starts editing at once. Combo editors are opened by sending
  ''' F2 through the keyboard queue instead of calling BeginEdit.
  ''' </summary>
  Protected Overrides Sub OnCellEnter(e As DataGridViewCellEventArgs)
  	MyBase.OnCellEnter(e)

  	' Cells with no editor, such as check box and button cells, return Nothing and are not put
  	' into edit mode.
  	If Enabled AndAlso Not IsNothing(Me(e.ColumnIndex, e.RowIndex).EditType) Then

  		' Matched by type name text, not by type.
  		If Me(e.ColumnIndex, e.RowIndex).EditType.ToString.Contains("DGVItComboEditingControl") Then
  			SendKeys.Send("{F2}")
  		ElseIf Me(e.ColumnIndex, e.RowIndex).EditType Is GetType(DGVSmartComboBoxEditingControl) Then
  			SendKeys.Send("{F2}")
  		Else
  			BeginEdit(True)
  		End If
  	End If
  End Sub

  Protected Overrides Sub OnCellLeave(e As DataGridViewCellEventArgs)
  	MyBase.OnCellLeave(e)
  End Sub

  ' ******************************************************************************************************************************************************************************** '
  ' ******************************************************************************************************************************************************************************** '
  'WORKAROUND FOR MICROSOFT DATAGRIDVIEW ERROR HANDLING**********************************************************************************************************************************
  ' ******************************************************************************************************************************************************************************** '

  'WORKAROUND FOR MICROSOFT DATAGRIDVIEW ERROR HANDLING
  ' THIS HANDLER PREVENTS A DIALOG BOX DISPLAYING WHEN AN INVALID VALUE IS ENTERED (ERROR SUPPRESSION)
  Private Sub DataGridView_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Me.DataError
  	' CLEAR THE BAD ENTRY THAT CAUSED THE ERROR
  	Rows(e.RowIndex).Cells(e.ColumnIndex).Value = ""
  	' Any handler on DataError stops the grid's default dialog. The bad entry has already been
  	' replaced with "".
  	e.Cancel = False
  End Sub

  ' ******************************************************************************************************************************************************************************** '
  ' ******************************************************************************************************************************************************************************** '
  'FIX FOR MICROSOFT DATAGRIDVIEW REFRESH********************************************************************************************************************************************************
  ' ******************************************************************************************************************************************************************************** '

  ' PREVENTS BLUE HIGHLIGHT STAYING ON SELECTED CELL(S) IN ABSENCE OF FOCUS.
  ' DataGridView does not automatically change the cell selection in its LostFocus event.
  Protected Overrides Sub OnLostFocus(e As EventArgs)
  	MyBase.OnLostFocus(e)
  	' Runs after the base so focus-loss handling completes first.
  	ClearSelection()
  End Sub

  ' ******************************************************************************************************************************************************************************* '
  ' ******************************************************************************************************************************************************************************* '
  'GRID FUNCTIONALITY     ***********************************************************************************************************************************************************
  ' ******************************************************************************************************************************************************************************* '
	''' <summary>GRIDVIEW CONTROL SETUP AND COLUMN SETUP IN ONE HIT. ROWS ARE ALSO ADDED ACCORDING TO PARAMETER VALUE 'ROWS'</summary>
	''' <param name="rowVals">Object, ,</param>
	''' <param name="rows">Integer</param>
	''' <param name="allowColResize">Boolean</param>
	''' <param name="specialOption">Special Formats</param>
  Public Sub Setup(rowVals As Object(,), rows As Int32, allowColResize As Boolean, specialOption As Enums.DGVSpecial)
    ' Disabled during the build so OnCellEnter starts no edits while columns and rows change the
    ' current cell.
    Enabled = False   'Turn Off So We Don't Get The Data Error Handler
    ' Mono makes a form's BindingContext when a control first asks for it, which a combo editor
    ' does as it binds, and then rebinds the grid: the edit ends and the current cell moves.
    If Common.OnMono Then BindingContext = New BindingContext
    AllowUserToAddRows = False
    AllowUserToAddRows = False
    AllowUserToDeleteRows = False
    AllowUserToResizeRows = False
    AllowUserToOrderColumns = False
    BorderStyle = BorderStyle.Fixed3D
    ColumnHeadersHeight = 22
    ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    SelectionMode = DataGridViewSelectionMode.CellSelect
    MultiSelect = False
    RowHeadersWidth = 24
    RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
    ' Rows are the same height as the 22-pixel header.
    RowTemplate.Height = ColumnHeadersHeight

    If Not rowVals Is Nothing Then
      Me.Rows.Clear()        'Clear The Grid & Column Headers
      Columns.Clear()

      ' Each row of rowVals describes one column: type name, alignment letter, width, header text,
      ' Tag and ReadOnly.
      For i = 0 To rowVals.GetUpperBound(0)           'Setup The Columns: .Setup(ColType, Align, Width, ColumnHdrText, Frmt, ReadOnly)
        Dim s As String = rowVals(i, 0).ToString      'Column type
        Select Case s
          Case Enums.DGVColumnType.SmartBox.ToString
            Dim col As New DGVSmartBoxColumn
            Columns.Add(col)
          ' FolderBox gets the same column class as SmartBox.
          Case Enums.DGVColumnType.FolderBox.ToString   'NOTE THAT SMARTBOX=FOLDERBOX
            Dim col As New DGVSmartBoxColumn
            Columns.Add(col)

          Case Enums.DGVColumnType.SmartPicker.ToString
            Dim col As New DGVSmartPickerColumn
            Columns.Add(col)
          Case Enums.DGVColumnType.CheckBox.ToString
            Dim col As New DataGridViewCheckBoxColumn
            Columns.Add(col)
          Case Enums.DGVColumnType.TextBox.ToString
            Dim col As New DataGridViewTextBoxColumn
            Columns.Add(col)
          Case Enums.DGVColumnType.SmartComboBox.ToString
            Dim col As New DGVSmartComboBoxColumn
            Columns.Add(col)
          Case Enums.DGVColumnType.DisableButton.ToString
            Dim col As New DGVDisableButtonColumn
            ' Entry 4 becomes the caption on every button in the column.
            If Not rowVals(i, 4) Is Nothing Then
              col.Text = rowVals(i, 4).ToString
              col.UseColumnTextForButtonValue = True
            End If
            Columns.Add(col)
          Case Else
            MsgBox("ERROR - Invalid Column Type '" & rowVals(i, 0).ToString & "' In SmartGrid.DgvSetup", MsgBoxStyle.Critical, Common.OEMNAME)
            Continue For
        End Select

        With columns(Columns.Count - 1)                'Set Col Aligmnt, Width, Caption, Format
          ' Letters other than L, C and R keep the default alignment.
          Select Case rowVals(i, 1).ToString          'Justification
            Case "L"
              .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
              .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            Case "C"
              .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
              .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Case "R"
              .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
              .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
          End Select

          ' A width of 0 hides the column instead of sizing it.
          If CInt(rowVals(i, 2)) = 0 Then           'Width
            .Visible = False
          Else
            .Width = CInt(rowVals(i, 2))    'Width
          End If

          .HeaderText = rowVals(i, 3).ToString
          ' Name is the header text, so name lookups use the caption.
          .Name = rowVals(i, 3).ToString      'Col text
          ' A picker column needs a SmartPickerStructure here, because its cell reads the Tag when
          ' editing starts.
          .Tag = rowVals(i, 4)                'Formatting Caption (Note Col(i, VarTp) Is Nothing For DGGComboEditingControl)
          .SortMode = DataGridViewColumnSortMode.NotSortable
          If allowColResize = False Then
            .Resizable = DataGridViewTriState.False
          End If
          ' Option Strict Off lets the Object convert to Boolean at run time.
          .ReadOnly = rowVals(i, 5)
        End With
      Next

      If rows <> 0 Then
        Me.Rows.Add(rows)                        'Add Rows With Initial Values
      End If

      Select Case specialOption 'SET UP VARIOUS ROW HEADER OPTIONS
        Case Enums.DGVSpecial.DayNamesInRowHeader
          'SMALL MUST MAKE ROW HEADER
          RowHeadersWidth = 60

        ' Writes captions for rows 0 to 2, so it needs rows of at least 3.
        Case Enums.DGVSpecial.RoundingGridHeaders
          RowHeadersWidth = 115
          RowHeadersVisible = True
          RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
          Me.Rows(0).HeaderCell.Value = "IN Clocking"
          Me.Rows(1).HeaderCell.Value = "OUT Clocking"
          Me.Rows(2).HeaderCell.Value = "Clocked Breaks"

        Case Enums.DGVSpecial.NumbersInRowHeaders
          RowHeadersWidth = 60
          RowHeadersVisible = True
          RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
          ' Example: rows are headed "#1", "#2", "#3".
          For i = 0 To Me.Rows.Count - 1
            Me.Rows(i).HeaderCell.Value = "#" + (i + 1).ToString
          Next i

        Case Enums.DGVSpecial.None
          'DO NOTHING

      End Select
      ClearSelection()

      ' Nudging the width forces a re-layout and leaves the net width unchanged.
      Width = Width + 1  'FIX FOR BUG IN DATAGRIDVIEW
      Width = Width - 1
    End If
    Enabled = True
  End Sub

End Class

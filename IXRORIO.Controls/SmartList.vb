Option Explicit On
Option Infer Off
Option Strict On
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' ListView whose column Tags hold format strings that drive both how values are shown and how they
''' sort. It keeps its own record of the last completed sort.
''' </summary>
Public Class SmartList
  ''' <summary>
  ''' Stays -1 until the first Sort finishes. The SortColumn property reports this value, not the
  ''' sorter's.
  ''' </summary>
  Private m_SortColumn As Int32 = -1
  Private m_SortOrder As SortOrder
  Private LvwColumnSorter As New ListViewColumnSorter

  Public Sub New()
    InitializeComponent()
  End Sub

#Region "Public Properties"
  Public ReadOnly Property SortColumn() As Int32
    Get
      Return m_SortColumn
    End Get
  End Property

  Public ReadOnly Property SortOrder() As SortOrder
    Get
      Return m_SortOrder
    End Get
  End Property
#End Region

  Protected Overrides Sub OnColumnClick(e As System.Windows.Forms.ColumnClickEventArgs)    'SORTING
    MyBase.OnColumnClick(e)
    ' Runs before the sorter's column changes, so the arrow is cleared from the previously sorted
    ' header.
    Me.DisplayGlyph(False)
    With Me.LvwColumnSorter
      ' Clicking the sorted column again flips direction; any other column starts ascending.
      If e.Column = .SortColumn Then  ' Reverse the current sort direction for this column.
        If .SortOrder = SortOrder.Ascending Then
          .SortOrder = SortOrder.Descending
        Else
          .SortOrder = SortOrder.Ascending
        End If
      Else
        .SortOrder = SortOrder.Ascending   ' Set the column number that is to be sorted; default to ascending.
      End If
      Me.Sort(e.Column, .SortOrder)  ' Perform the sort with these new sort options.
    End With
  End Sub

  ''' <summary>
  ''' colVals has one row per column with five entries: name, caption, width, alignment and format
  ''' string.
  ''' </summary>
  Public Sub Setup(colVals As Object(,), checkBoxes As Boolean)    'Initialises The Grid & Its Columns
    Items.Clear()  'Clear The Grid & Column Headers
    Columns.Clear()
    Me.CheckBoxes = checkBoxes
    View = View.Details
    FullRowSelect = True
    MultiSelect = False
    HideSelection = False
    ' A fresh sorter drops an old column index that may not exist in the new columns. Its sort
    ' type is unset, so assigning it below keeps insertion order.
    LvwColumnSorter = New ListViewColumnSorter
    ListViewItemSorter = LvwColumnSorter   'Sets the Col sorting
                                    'Setup The Columns: .Setup(Name, Caption, Width, Alignment, Formatting)
    For i As Int32 = 0 To colVals.GetUpperBound(0)
      Dim ch As New ColumnHeader()
      ch.Name = colVals(i, 0).ToString            'Column Name
      ch.Text = colVals(i, 1).ToString            'Column Heading/Caption
      Dim w As String = colVals(i, 2).ToString
      Dim n As Int32 = ch.Width
      If Int32.TryParse(w, n) Then ch.Width = n
      ch.TextAlign = DirectCast(colVals(i, 3), HorizontalAlignment)    'Column Alignment
      ' Tag is always a string, never Nothing, because Fill, FillEx and Sort call Tag.ToString on
      ' every column.
      If colVals(i, 4) Is Nothing Then ch.Tag = ""  'Column Formatting Type
      If Not colVals(i, 4) Is Nothing Then ch.Tag = colVals(i, 4).ToString  'Column Formatting Type
      Columns.Add(ch)
    Next
  End Sub

  ''' <summary>
  ''' Table columns are matched to list columns by position. Columns are built from the table only
  ''' when none exist yet.
  ''' </summary>
  Public Sub Fill(dt As DataTable)    'Populates The List
    If dt Is Nothing Then Exit Sub
    Items.Clear()
    If Columns.Count = 0 Then SetupFromDatatable(dt)
    For Each dr As DataRow In dt.Rows
      Dim s As String = dr(0).ToString
      ' The value goes through its text and back through CDate; a null date stays empty.
      If dr.Table.Columns(0).DataType Is GetType(Date) AndAlso IsDate(s) Then s = Format(CDate(s), Me.Columns(0).Tag.ToString)
      Dim lvi As New ListViewItem(s)
      For i As Int32 = 1 To dt.Columns.Count - 1
        ' An empty format shows the raw text, with no blanking of zeros.
        If Me.Columns(i).Tag.ToString = "" Then
          lvi.SubItems.Add(dr(i).ToString)
        ElseIf dr.Table.Columns(i).DataType Is GetType(Date) Then
          If IsDate(dr(i)) Then
            lvi.SubItems.Add(Format(CDate(dr(i)), Me.Columns(i).Tag.ToString))
          Else
            lvi.SubItems.Add(dr(i).ToString)
          End If
        ElseIf IsNumeric(dr(i)) Then
          ' A zero shows as blank rather than formatted. With Tag "#,##0.00", 1234.5 shows
          ' "1,234.50" and 0 shows "".
          If Val(dr(i)) = 0 Then
            lvi.SubItems.Add("")
          Else
            lvi.SubItems.Add(Format(Val(dr(i)), Me.Columns(i).Tag.ToString))
          End If
        Else
          lvi.SubItems.Add(dr(i).ToString)
        End If
      Next i
      Items.Add(lvi)
    Next dr
    ' Selecting the first row gives Scroll, GetValue(colNam) and RemoveSelectedRow a selected item
    ' to read.
    If Items.Count > 0 Then Items(0).Selected = True
  End Sub

  ''' <summary>
  ''' Table columns are matched by list column Name rather than position. A list column whose Name
  ''' is not in the table adds no subitem.
  ''' </summary>
  Public Sub FillEx(dt As DataTable)    'Populates The List with the DataTable
    If dt Is Nothing Then Exit Sub
    Try
      Items.Clear()                                                    'Clear List Items
      If Columns.Count = 0 Then SetupFromDatatable(dt)
      For Each dr As DataRow In dt.Rows                                'Search each datatable row
        Dim lvi As New ListViewItem(dr(0).ToString)                    'Fill Column(0)
        For i As Int32 = 1 To Columns.Count - 1
          If dr.Table.Columns.Contains(Columns(i).Name) Then           'Check the column name exists before accessing it
            Dim ord As Integer = dr.Table.Columns(Columns(i).Name).Ordinal
            If Columns(i).Tag.ToString = "" Then
              lvi.SubItems.Add(dr(ord).ToString)
            ElseIf dr.Table.Columns(ord).DataType Is GetType(Date) Then  'Date
              If IsDate(dr(ord)) Then
                lvi.SubItems.Add(Format(dr(ord), Columns(i).Tag.ToString))
              Else
                lvi.SubItems.Add(dr(ord).ToString)
              End If
            ElseIf IsNumeric(dr(ord)) Then        'Number
              If Val(dr(ord)) = 0 Then
                lvi.SubItems.Add("")
              Else
                lvi.SubItems.Add(Format(dr(ord), Columns(i).Tag.ToString))
              End If
            Else
              lvi.SubItems.Add(Format(dr(ord), Columns(i).Tag.ToString))
            End If
          End If
        Next i
        Items.Add(lvi)
      Next dr
      If Items.Count > 0 Then Items(0).Selected = True
    Catch ex As Exception
      ' Only the message is kept, prefixed with the method name. The original exception type is
      ' replaced.
      Throw New Exception("SmartList.FillEx: " + ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Callers must check for Nothing when no row is selected.
  ''' </summary>
  Public Function SelectedValue() As String    'RETURNS FIRST COL VALUE OF SELECTED ROW & NOTHING IF THERE ISN'T ONE
    If Me.SelectedItems.Count = 0 Then Return Nothing
    Return GetValue(Me.SelectedItems(0).Index, 0)
  End Function

  ''' <summary>
  ''' Requires a selected row; it reads the first selected item.
  ''' </summary>
  Public Function GetValue(colNam As String) As String    'RETURNS 'COLVAL OF STRING'
    Return GetValue(Me.SelectedItems(0).Index, Columns(colNam).Index)
  End Function

  Public Function GetValue(rowIdx As Int32, colNam As String) As String  'RETURNS 'COLVAL OF STRING'
    Return GetValue(rowIdx, Columns(colNam).Index)
  End Function

  Public Function GetValue(rowIdx As Int32, colIdx As Int32) As String 'RETURNS 'COLVAL OF STRING' (LIST ROW)
    Return Items(rowIdx).SubItems(colIdx).Text.ToString
  End Function

  ''' <summary>
  ''' FindItemWithText matches text starting with value, in any subitem, searching from row 0. value
  ''' must not be Nothing.
  ''' </summary>
  Public Function Find(value As Object) As Boolean  'SAME AS SEARCH BUT RETURNS A VALUE SO THAT YOU CAN STOP SEARCH ON TRUE
    If Items.Count = 0 Then Return False
    Dim it As ListViewItem = Me.FindItemWithText(value.ToString, True, 0)
    If it Is Nothing Then Return False
    ' MultiSelect is off (set in Setup), so this replaces the selection and SelectedItems(0) is
    ' the match.
    Items(it.Index).Selected = True
    Me.SelectedItems(0).EnsureVisible()
    Return True
  End Function

  ''' <summary>
  ''' The sort type comes from the column format. "dd/MM/yyyy" gives D, "#,##0.00" gives N, and ""
  ''' gives S. Integer columns built from a table have "" and so sort as text, with "10" before "9".
  ''' </summary>
  Public Sub Sort(column As Int32, order As SortOrder)  'SORTS A GIVEN COLUMN USING THE GIVEN ORDER (ASC OR DES)
    ' Clears the arrow on the old column before the sorter's column is replaced.
    Me.DisplayGlyph(False)
    With LvwColumnSorter
      .SortColumn = column
      .SortOrder = order
      If Columns(.SortColumn).Tag.ToString.Contains("yy") Then    'Day, month, date, year formats
        .SortType = "D"c
      ElseIf Columns(.SortColumn).Tag.ToString.Contains("#") Then  'Number formats
        .SortType = "N"c
      Else                        'Default is string
        .SortType = "S"c
      End If
      ' Uses ListViewItemSorter, which is this sorter once Setup has run.
      MyBase.Sort()
      ' Updated only after the sort completes.
      m_SortColumn = column
      m_SortOrder = order
      DisplayGlyph(True)
      If SelectedItems.Count > 0 Then Items(SelectedItems(0).Index).EnsureVisible()
    End With
  End Sub

  Public Sub EnsureSelectedVisible()    'CHECK VALIDITY ON THE SELECTED ITEM
    If Items.Count = 0 Then Exit Sub
    If Me.SelectedItems.Count = 0 Then Exit Sub
    Items(SelectedItems(0).Index).EnsureVisible()
  End Sub

  ''' <summary>
  ''' Requires a selected row. Selection moves to the item that took index x, which is the row
  ''' below, or to the new last row when the last was removed.
  ''' </summary>
  Public Sub RemoveSelectedRow()    'REMOVES GRID'S SELECTED ROW AND SELECTS THE NEXT ONE DOWN, SCROLLING IF NECCESSARY
    Dim x As Int32 = Me.SelectedItems(0).Index
    Items.RemoveAt(x)
    If Items.Count = 0 Then Exit Sub   'EXIT IF FINISHED
    If x > Items.Count - 1 Then     'SELEECT THE ROW ABOVE/LAST
      Items(Items.Count - 1).Selected = True
    Else                          'SELEECT THE ROW BELOW IF WE CAN
      Items(x).Selected = True
    End If
    Items(SelectedItems(0).Index).EnsureVisible()
  End Sub

  ''' <summary>
  ''' Returns False, after a message, for an empty list, for a move past either end, or for an
  ''' unsupported option. Requires a selection when items exist.
  ''' </summary>
  Public Function Scroll(scrollOpt As Enums.ToolOption) As Boolean     'SCROLL THROUGH THE LIST DATABLOCK BY FIRST/PRE/NEXT/LAST
    If Items.Count = 0 Then
      MsgBox("There Are No Records To Scroll", MsgBoxStyle.Information, Common.OEMNAME)
      Return False
    End If
    Dim Row As Int32 = SelectedItems(0).Index
    Select Case scrollOpt
      Case Enums.ToolOption.First, Enums.ToolOption.Prev
        ' First on row 0 is reported as already selected, the same as Prev.
        If Row = 0 Then
          MsgBox("The First Record Is Already Selected", MsgBoxStyle.Information, Common.OEMNAME)
          Return False
        ElseIf scrollOpt = Enums.ToolOption.First Then
          Row = 0
        Else
          Row -= 1
        End If

      Case Enums.ToolOption.Next, Enums.ToolOption.Last
        If Row = Items.Count - 1 Then
          MsgBox("The Last Record Is Already Selected", MsgBoxStyle.Information, Common.OEMNAME)
          Return False
        ElseIf scrollOpt = Enums.ToolOption.Last Then
          Row = Items.Count - 1
        Else
          Row += 1
        End If

      Case Else
        MsgBox("ERROR - Scroll Option Not Supported", MsgBoxStyle.Critical, Common.OEMNAME)
        Return False
    End Select

    Items(Row).Selected = True
    Items(Row).EnsureVisible()
    Return True
  End Function

  ''' <summary>
  ''' Prefix-matches any subitem, starting below the selected row. It wraps to the top once if the
  ''' user agrees.
  ''' </summary>
  Public Function Search(smbSearch As SmartBox) As Boolean    'SEARCH AND HIGHLIGHT A SEARCHTEXT MATCH STARTING FROM THE CURRENTLY SELECTED ROW
    If smbSearch.Text.Length = 0 Then
      MsgBox("You Must Enter Some Text To Search On", MsgBoxStyle.Information, Common.OEMNAME)
      smbSearch.Focus()
      Return False
    End If
    If Items.Count = 0 Then
      MsgBox("There Is Nothing To Search On", MsgBoxStyle.Information, Common.OEMNAME)
      Return False
    End If
    Dim r As Int32 = -1    'Current Index or failing that the top
    If Me.SelectedIndices.Count > 0 Then r = Me.SelectedIndices(0)

    Do
      ' From the last row there is nothing below, so go straight to the restart prompt.
      If r < Items.Count - 1 Then     'Search the Listview's items collection until we get to the end
        Dim it As ListViewItem = Me.FindItemWithText(smbSearch.Text, True, r + 1) 'Check for a match
        If Not it Is Nothing Then   'Match found
          Items(it.Index).Selected = True
          SelectedItems(0).EnsureVisible()
          Return True
        End If
      End If
      ' A pass that began at the top has covered every row.
      If r = -1 Then Exit Do   'Already been through from the top
      Dim Q As MsgBoxResult = MsgBox("'" & smbSearch.Text & "' Not Found, Re-Start From The Top?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Common.OEMNAME)
      If Q = MsgBoxResult.No Then Return False
      r = -1            'Set our next start from the top
    Loop
    MsgBox("'" & smbSearch.Text & "' Does Not Exist", MsgBoxStyle.Information, Common.OEMNAME)
    Return False
  End Function

  ''' <summary>
  ''' Every column gets width 100 and its own name as caption. Dates use the culture's date format,
  ''' floating and decimal columns use "#,##0.00", and integers are right-aligned but unformatted.
  ''' </summary>
  Private Sub SetupFromDatatable(dt As DataTable)  'CREATES A COLUMN STRUCTURE FROM THE DATATABLE
    Dim colVals(dt.Columns.Count - 1, 4) As Object
    For i As Int32 = 0 To dt.Columns.Count - 1
      colVals(i, 0) = dt.Columns(i).ColumnName
      colVals(i, 1) = dt.Columns(i).ColumnName
      colVals(i, 2) = 100
      If dt.Columns(i).DataType Is GetType(Date) Then
        colVals(i, 3) = HorizontalAlignment.Right
        colVals(i, 4) = Common.CUL.DateFormatStr(1)
      ElseIf dt.Columns(i).DataType Is GetType(Decimal) Or dt.Columns(i).DataType Is GetType(Double) Or dt.Columns(i).DataType Is GetType(Single) Then
        colVals(i, 3) = HorizontalAlignment.Right
        colVals(i, 4) = "#,##0.00"
      ElseIf dt.Columns(i).DataType Is GetType(Int32) Or dt.Columns(i).DataType Is GetType(Int16) Or dt.Columns(i).DataType Is GetType(Int64) Then
        colVals(i, 3) = HorizontalAlignment.Right
        colVals(i, 4) = ""
      Else
        colVals(i, 3) = HorizontalAlignment.Left
        colVals(i, 4) = ""
      End If
    Next i
    Setup(colVals, False)
  End Sub

  ''' <summary>
  ''' Sets the header item format through the native header control, for the sorter's current column
  ''' only.
  ''' </summary>
  Private Sub DisplayGlyph(ByVal showGlyph As Boolean)    'THIS WRITES THE GLYPH SORT INDICATOR IN THE CLICKED COLUMN'S HEADER, ADAPATED TO THE SMARTLIST.
    Const LVM_GETHEADER As Integer = &H1000 + 31
    Dim glyphOrder As SortOrder = SortOrder.None

    If showGlyph Then glyphOrder = LvwColumnSorter.SortOrder
    'Column Header
    Dim columnHeader As IntPtr = Api32.SendMessage(Handle, CType(LVM_GETHEADER, UInteger), IntPtr.Zero, IntPtr.Zero)
    'COL HEADER
    Dim columnHeaderItem As Api32.HDITEM
    columnHeaderItem.mask = 4    'FORMAT
    'SET DEFAULT JUSTIFICATION
    Select Case Columns(LvwColumnSorter.SortColumn).TextAlign
      Case HorizontalAlignment.Left
        columnHeaderItem.fmt = 20480
      Case HorizontalAlignment.Center
        columnHeaderItem.fmt = 20482
      Case HorizontalAlignment.Right
        columnHeaderItem.fmt = 16385
    End Select
    'SET SORT ORDER
    Select Case glyphOrder
      Case SortOrder.Ascending
        columnHeaderItem.fmt = columnHeaderItem.fmt Or 1024 'Pointing Up
      Case SortOrder.Descending
        columnHeaderItem.fmt = columnHeaderItem.fmt Or 512  'Pointing Down
      Case SortOrder.None
        columnHeaderItem.iImage = -2
    End Select   'Send the message
    ' wParam carries the column index.
    Api32.SendMessage(columnHeader, CType(4620, UInteger), New IntPtr(LvwColumnSorter.SortColumn), columnHeaderItem)
  End Sub


End Class

'This class is an implementation of the 'IComparer' interface.
Public Class ListViewColumnSorter : Implements IComparer
	'Public Variables
	Public Property SortColumn() As Int32
		Get
			Return m_SortColumn
		End Get        'Specifies the column to be sorted
		Set(value As Int32)
			m_SortColumn = value
		End Set
	End Property
	Public Property SortType() As Char
		Get
			Return m_SortType
		End Get        'Specifies the type of sort to be performed
		Set(value As Char)
			m_SortType = value
		End Set
	End Property
	Public Property SortOrder() As SortOrder
		Get
			Return m_SortOrder
		End Get        'Specifies the order in which to sort
		Set(value As SortOrder)
			m_SortOrder = value
		End Set
	End Property        'Private Variables

  ''' <summary>
  ''' Compare reads these three, which SmartList.Sort sets before every sort.
  ''' </summary>
  Private m_SortColumn As Int32 = 0
  Private m_SortOrder As SortOrder = SortOrder.None
  Private m_SortType As Char = Nothing
  Private ObjectCompare As New CaseInsensitiveComparer()

	'This method is inherited from the IComparer interface. It compares the two objects passed using a case insensitive comparison.
	Function Compare(ByVal x As Object, ByVal y As Object) As Int32 Implements IComparer.Compare
    ' With no sort type every pair is equal, so assigning the sorter does not reorder items.
    If m_SortType = Nothing Then Return 0  'NO SORT TYPE SET

    ' Compares the displayed text, not the source values, parsed back in the current culture.
    Dim xx As String = DirectCast(x, ListViewItem).SubItems(m_SortColumn).Text     'CONVERT TO ACTUAL VALUE TYPE
    Dim yy As String = DirectCast(y, ListViewItem).SubItems(m_SortColumn).Text

    Dim C As Int32  'RESULT FOR LESS THAN/GREATER THAN TEST
    Dim D As Boolean = False
    If m_SortType = "D"c Then  'DATE
      ' Only when both sides parse; otherwise the pair falls back to case-insensitive text. A
      ' blank zero against "1,234.50" compares as text, and the blank comes first.
      If IsDate(xx) And IsDate(yy) Then
        C = Date.Compare(Date.Parse(xx), Date.Parse(yy))
        D = True
      End If
    ElseIf m_SortType = "N"c Then  'NUMBER
      If IsNumeric(xx) And IsNumeric(yy) Then
        C = Decimal.Compare(Decimal.Parse(xx), Decimal.Parse(yy))
        D = True
      End If
    End If
    If Not D Then C = ObjectCompare.Compare(xx, yy) 'COMPARE AS STRING
    Select Case m_SortOrder
      Case SortOrder.Ascending
        Return C
      Case SortOrder.Descending
        Return -C
      Case Else
        ' SortOrder.None leaves items in their current order.
        Return 0
    End Select
  End Function
End Class
